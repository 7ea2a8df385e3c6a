' Adds the one member of PdfCopy that iTextSharp.LGPLv2.Core lacks: AddDocument(PdfReader).
Namespace Global.iTextSharp
    Public Module PdfCopyExtensions
        <Runtime.CompilerServices.Extension>
        Public Sub AddDocument(copier As text.pdf.PdfCopy, reader As text.pdf.PdfReader)
            For page As Integer = 1 To reader.NumberOfPages
                copier.AddPage(copier.GetImportedPage(reader, page))
            Next
        End Sub
    End Module
End Namespace
