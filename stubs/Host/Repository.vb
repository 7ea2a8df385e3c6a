' Stand-in for the repository server and its client libraries (LFSO90Lib, DocumentProcessor90):
' a repository is a folder, and entry id N is the item named N or N.ext in it. A folder is a
' folder entry; a file is a document whose electronic file is its bytes with the extension ext
' (no extension, or no bytes: empty).

Namespace Global.LFSO90Lib
    Public Enum Entry_Type
        ENTRY_TYPE_FOLDER
        ENTRY_TYPE_DOCUMENT
    End Enum

    Public Enum Lock_Type
        LOCK_TYPE_WRITE
    End Enum

    Public Interface ILFDatabase
        Function GetEntryByID(id As Integer) As LFEntry
    End Interface

    Public Class LFDatabase
        Implements ILFDatabase

        Private ReadOnly _folder As String

        Public Sub New(folder As String)
            _folder = folder
        End Sub

        Public Function GetEntryByID(id As Integer) As LFEntry Implements ILFDatabase.GetEntryByID
            Dim name As String = id.ToString()
            Dim item As String = Directory.EnumerateFileSystemEntries(_folder).FirstOrDefault(
                Function(entry) Path.GetFileName(entry) = name OrElse Path.GetFileNameWithoutExtension(entry) = name)
            If item Is Nothing Then Throw New ArgumentException("Entry " & name & " does not exist.")
            If Directory.Exists(item) Then Return New LFEntry(Entry_Type.ENTRY_TYPE_FOLDER)
            Return New LFDocument(item)
        End Function
    End Class

    Public Class LFEntry
        Implements IDisposable

        Public Sub New(entryType As Entry_Type)
            Me.EntryType = entryType
        End Sub

        Public ReadOnly Property EntryType As Entry_Type

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ElectronicFile
        Public Sub New(filePath As String)
            Extension = Path.GetExtension(filePath).TrimStart("."c)
            IsEmpty = Extension = "" OrElse New FileInfo(filePath).Length = 0
        End Sub

        Public ReadOnly Property Extension As String
        Public ReadOnly Property IsEmpty As Boolean
    End Class

    ''' <summary>A document: a write lock lets one object at a time stage a new file, which Update saves.</summary>
    Public Class LFDocument
        Inherits LFEntry

        Private Shared ReadOnly WriteLocks As New HashSet(Of String)
        Private ReadOnly _entryPath As String
        Private _locked As Boolean
        Friend FilePath As String
        Friend StagedFile As Byte()
        Friend StagedExtension As String

        Public Sub New(filePath As String)
            MyBase.New(Entry_Type.ENTRY_TYPE_DOCUMENT)
            Me.FilePath = filePath
            _entryPath = Path.Combine(Path.GetDirectoryName(filePath), Path.GetFileNameWithoutExtension(filePath))
        End Sub

        Public ReadOnly Property ElectFile As ElectronicFile
            Get
                Return New ElectronicFile(FilePath)
            End Get
        End Property

        Public Sub LockObject(lockType As Lock_Type)
            SyncLock WriteLocks
                If Not WriteLocks.Add(_entryPath) Then Throw New InvalidOperationException("The entry is locked.")
            End SyncLock
            _locked = True
        End Sub

        Public Sub UnlockObject()
            If Not _locked Then Return
            SyncLock WriteLocks
                WriteLocks.Remove(_entryPath)
            End SyncLock
            _locked = False
        End Sub

        Public Sub Update()
            If Not _locked Then Throw New InvalidOperationException("The entry must be locked to be updated.")
            If StagedFile Is Nothing Then Return
            File.Delete(FilePath)
            FilePath = _entryPath & "." & StagedExtension
            File.WriteAllBytes(FilePath, StagedFile)
            StagedFile = Nothing
        End Sub

        Public Overrides Sub Dispose()
            UnlockObject()
        End Sub
    End Class
End Namespace

Namespace Global.DocumentProcessor90
    Public Enum Document_Format
        DOCUMENT_FORMAT_ELECTRONICFILE
    End Enum

    Public Class DocumentExporter
        Public Property Format As Document_Format
        Public Property SourceDocument As LFDocument

        Public Function Export() As Byte()
            Return File.ReadAllBytes(SourceDocument.FilePath)
        End Function
    End Class

    Public Class DocumentImporter
        Public Property Document As LFDocument

        Public Sub ImportElectronicFileFromMemory(data As Byte(), extension As String)
            Document.StagedFile = data
            Document.StagedExtension = extension
        End Sub
    End Class
End Namespace
