' Builds one PDF from the destination document's existing PDF attachment, if it has one, followed
' by every page of the source document's PDF attachment, and imports the result back into the
' destination as its electronic file. The activity class points the workflow at
' PdfMergeActivityModule, whose OnExecute does the merge and appends three values to the results
' list: an ActivityResults, the starting page count and the pages copied. ProcessResults on the
' activity then reads those positions back into its properties and forwards the collected messages
' to workflow tracking. A shared constructor hooks assembly resolution so the licensing library
' can be loaded from an embedded resource.
Imports Laserfiche.Custom.Activities
Imports LogicNP.CryptoLicensing
Imports LFSO90Lib
Imports System.IO
Imports iTextSharp
Imports DocumentProcessor90
Imports System.Workflow.ComponentModel
Imports System.Reflection

Public Class PdfMergeActivity
    Inherits CustomDoubleEntryTaskActivity

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Runs once before the type is first used, so the resolver is registered before any code needs
    ''' the licensing assembly.
    ''' </summary>
    Shared Sub New()
        AddHandler System.AppDomain.CurrentDomain.AssemblyResolve, AddressOf CurrentDomain_AssemblyResolve
    End Sub

    ''' <summary>
    ''' Acts only on requests whose name contains the licensing library name. It finds the first
    ''' embedded resource whose name ends with that DLL name, reads it into memory and loads the
    ''' assembly from those bytes. For any other assembly, or when no resource matches, it returns
    ''' Nothing and leaves resolution to the runtime.
    ''' </summary>
    Public Shared Function CurrentDomain_AssemblyResolve(sender As Object, args As ResolveEventArgs) As Assembly
        If (args.Name.Contains("LogicNP.CryptoLicensing")) Then
            For Each item As String In System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceNames()
                If (item.EndsWith("LogicNP.CryptoLicensing.dll")) Then
                    Dim stream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(item)
                    Dim buffer(stream.Length) As Byte
                    stream.Read(buffer, 0, buffer.Length)
                    Return System.Reflection.Assembly.Load(buffer)
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Set by ProcessResults to the destination PDF's page count before the merge; stays 0 when the
    ''' destination had no PDF attachment.
    ''' </summary>
    Private _startingPageCount As Integer = 0
    Public Property StartingPageCount() As Integer
        Get
            Return _startingPageCount
        End Get
        Set(value As Integer)
            _startingPageCount = value
        End Set
    End Property

    ''' <summary>
    ''' Set by ProcessResults to the number of pages appended from the source PDF.
    ''' </summary>
    Private _pagesAdded As Integer = 0
    Public Property PagesAdded() As Integer
        Get
            Return _pagesAdded
        End Get
        Set(value As Integer)
            _pagesAdded = value
        End Set
    End Property

    Private _licenseDialog As Object = String.Empty
    Public Property LicenseDialog As Object
        Get
            Return Me._licenseDialog
        End Get
        Set(value As Object)
            Me._licenseDialog = value
        End Set
    End Property

    ''' <summary>
    ''' When overridden in derived class, returns a type that represents the custom task module type.
    ''' </summary>
    ''' <value>The type of the task module.</value>
    Public Overrides ReadOnly Property TaskModuleType() As System.Type
        Get
            ' Links this activity to the module whose OnExecute performs the merge.
            Return GetType(PdfMergeActivityModule)
        End Get
    End Property


    ''' <summary>
    ''' When overridden in derived class, indicates whether the custom activity is long-running.
    ''' </summary>
    ''' <remarks>If the custom activity is not long-running, a thread will be created when calling CustomTaskModuleBase.OnExecute.
    ''' In effect, this means that each executing activity will hold a thread until is it has completed.</remarks>
    Protected Overrides ReadOnly Property IsLongRunning() As Boolean
        Get
            Return MyBase.IsLongRunning
        End Get
    End Property

    ''' <summary>
    ''' When overridden in derived class, sets custom task options.
    ''' </summary>
    ''' <param name="options">Custom task options</param>
    Protected Overrides Sub SetTaskOptions(ByVal executionContext As ActivityExecutionContext, ByVal options As CustomTaskOptions)
    End Sub

    ''' <summary>
    ''' When overridden in derived class, processes custom activity results.
    ''' </summary>
    ''' <param name="results">Custom task results</param>
    Protected Overrides Sub ProcessResults(ByVal executionContext As ActivityExecutionContext, ByVal results As CustomTaskResults)
        ' These indexes follow the order OnExecute appends: 0 is the ActivityResults, 1 the
        ' starting page count, 2 the pages copied. A change to either side needs the same change
        ' in the other.
        Me.StartingPageCount = CInt(results.ResultObjects(1))
        Me.PagesAdded = CInt(results.ResultObjects(2))
        ' Looked up by type rather than by index; when it is missing, a single generic error is
        ' tracked instead.
        Dim targetResults As ActivityResults = results.GetFirstResult(Of ActivityResults)()
        If targetResults IsNot Nothing Then

            For Each information As String In targetResults.InformationList
                Me.TrackInformation(information)
            Next

            For Each warning As String In targetResults.WarningList
                Me.TrackWarning(warning)
            Next

            For Each [error] As String In targetResults.ErrorList
                Me.TrackError([error])
            Next

        Else
            Me.TrackError("Unable to access activity results error object.")
        End If
    End Sub

    ''' <summary>
    ''' Custom PDF Merge workflow task module. Copy all pages from one PDF attachment to a target document.
    ''' </summary>
    Public Class PdfMergeActivityModule
        Inherits CustomTaskModuleBase
        ''' <summary>
        ''' Checks the license, requires both entries to be documents and the source to carry a PDF,
        ''' merges, then imports. Any exception becomes one message in the error list instead of
        ''' propagating, so the counts appended at the end keep whatever values they had reached.
        ''' For example, a failed license check reports 0 and 0.
        ''' </summary>
        Protected Overrides Sub OnExecute(ByVal options As CustomTaskOptions, ByVal results As System.Collections.Generic.List(Of Object))
            Dim targetDocument As LFDocument
            Dim sourceDocument As LFDocument
            Dim targetResults As New ActivityResults()
            Dim startingPageCount As Integer = 0
            Dim pagesCopied As Integer = 0

            Using connection As ConnectionWrapper = OpenConnection90(options.AuthenticationInformation)
                Dim database As ILFDatabase = connection.Database
                Dim myLicense As CryptoLicense = ActivityLicense.CreateLicense()
                Try
                    ' Throwing here jumps straight to the Catch, so no document is read or
                    ' changed.
                    If myLicense.Status <> LicenseStatus.Licensed Then
                        Throw New Exception("This activity is not licensed or the evaluation period is over.")
                    End If

                    If database.GetEntryByID(options.PrimaryEntry.Id).EntryType <> LFSO90Lib.Entry_Type.ENTRY_TYPE_DOCUMENT Then
                        Throw New Exception("Destination entry must be a document.")
                    End If
                    targetDocument = database.GetEntryByID(options.PrimaryEntry.Id)
                    If database.GetEntryByID(options.SecondEntry.Id).EntryType <> LFSO90Lib.Entry_Type.ENTRY_TYPE_DOCUMENT Then
                        Throw New Exception("Source entry must be a document.")
                    End If
                    sourceDocument = database.GetEntryByID(options.SecondEntry.Id)

                    ' The extension is compared without regard to case, so both "PDF" and "pdf"
                    ' pass.
                    If sourceDocument.ElectFile.IsEmpty Or Not String.Equals(sourceDocument.ElectFile.Extension, "pdf", StringComparison.OrdinalIgnoreCase) Then
                        Throw New Exception("Source document must have a PDF attachment.")
                    End If

                    Dim pdfBytes() As Byte
                    Using stream As New MemoryStream()
                        Using pdfDocument As New iTextSharp.text.Document(iTextSharp.text.PageSize.A4)
                            Using pdfSmartCopier = New iTextSharp.text.pdf.PdfSmartCopy(pdfDocument, stream)
                                pdfDocument.Open()

                                ' Destination pages are copied first so that source pages come
                                ' after them. Without a destination PDF, the output holds only the
                                ' source pages and startingPageCount stays 0. For example, a
                                ' 3-page destination and a 2-page source give a 5-page PDF,
                                ' reported as 3 and 2.
                                If Not targetDocument.ElectFile.IsEmpty AndAlso String.Equals(targetDocument.ElectFile.Extension, "pdf", StringComparison.OrdinalIgnoreCase) Then
                                    startingPageCount = CopyPDF(targetDocument, pdfSmartCopier)
                                End If
                                pagesCopied = CopyPDF(sourceDocument, pdfSmartCopier)
                                If pdfDocument IsNot Nothing Then
                                    ' Closing the document finishes writing the PDF into the
                                    ' stream, which must happen before ToArray reads the bytes.
                                    pdfDocument.Close()
                                End If

                                pdfBytes = stream.ToArray()
                            End Using
                        End Using
                    End Using

                    Dim docImporter As New DocumentImporter
                    ' The write lock is held while the import and Update replace the destination's
                    ' electronic file, and it is released afterwards.
                    targetDocument.LockObject(LFSO90Lib.Lock_Type.LOCK_TYPE_WRITE)
                    docImporter.Document = targetDocument
                    docImporter.ImportElectronicFileFromMemory(pdfBytes, "pdf")
                    targetDocument.Update()
                    targetDocument.UnlockObject()
                Catch ex As Exception
                    targetResults.ErrorList.Add(ex.Message)
                Finally
                    If targetDocument IsNot Nothing Then
                        targetDocument.Dispose()
                    End If
                    If sourceDocument IsNot Nothing Then
                        sourceDocument.Dispose()
                    End If
                    If myLicense IsNot Nothing Then
                        myLicense.Dispose()
                    End If
                End Try
            End Using
            ' Success depends only on whether any error message was recorded.
            targetResults.Success = targetResults.ErrorList.Count = 0
            results.Add(targetResults)
            results.Add(startingPageCount)
            results.Add(pagesCopied)
        End Sub

        ''' <summary>
        ''' Exports the document's electronic file and opens it with PdfReader. It appends every
        ''' page to the shared copier and returns the page count. The reader is disposed only after
        ''' AddDocument has taken its pages.
        ''' </summary>
        Private Function CopyPDF(ByRef sourceDocument As LFDocument, ByRef pdfCopier As iTextSharp.text.pdf.PdfSmartCopy) As Integer
            Dim pagesCopied As Integer = 0

            Dim docExporter As New DocumentExporter
            docExporter.Format = Document_Format.DOCUMENT_FORMAT_ELECTRONICFILE
            docExporter.SourceDocument = sourceDocument
            Using pdfReader As New iTextSharp.text.pdf.PdfReader(docExporter.Export())
                pagesCopied = pdfReader.NumberOfPages()
                pdfCopier.AddDocument(pdfReader)
            End Using
            Return pagesCopied
        End Function

    End Class
End Class
