Option Explicit On
Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Builds and extends zip archives. AddCLR keeps the archive open until CloseArchive; with a
''' TempDirectory set, the archive is worked on as a copy there and moved into place on close.
''' </summary>
<System.Runtime.InteropServices.ProgIdAttribute("Archive_NET.Archive")> Public Class Archive

    Private mvarTempDirectory As String
    Private mvarArchiveName As String
    Private mvarWorkName As String
    Private mvarZip As ZipArchive

    Public Property TempDirectory() As String
        Get
            TempDirectory = mvarTempDirectory
        End Get
        Set(ByVal Value As String)
            mvarTempDirectory = Value
        End Set
    End Property

    ''' <summary>Zips the folder's files into a new archive, leaving the archive itself out.</summary>
    Public Sub CreateArchive(ByVal Folder As String, ByVal ArchiveName As String)
        Dim sArchive As String = Win32.GetPhysicalPath(ArchiveName, False)
        Dim sFile As String
        Using oZip As New ZipArchive(New FileStream(sArchive, FileMode.CreateNew), ZipArchiveMode.Create)
            For Each sFile In System.IO.Directory.GetFiles(Win32.GetPhysicalPath(Folder, True))
                If Path.GetFullPath(sFile) <> Path.GetFullPath(sArchive) Then
                    AddEntry(oZip, sFile, Path.GetFileName(Replace(sFile, "\", "/")), CompressionLevel.Optimal)
                End If
            Next
        End Using
    End Sub

    Private Sub AddEntry(ByVal oZip As ZipArchive, ByVal sFile As String, ByVal sEntry As String, ByVal eLevel As CompressionLevel)
        Using oIn As Stream = System.IO.File.OpenRead(sFile), oOut As Stream = oZip.CreateEntry(sEntry, eLevel).Open()
            oIn.CopyTo(oOut)
        End Using
    End Sub

    ''' <summary>Creates a new, uniquely named folder under Path and returns its path.</summary>
    Public Function CreateTempDir(ByRef Path As String) As String
        Dim oDir As New Directory
        oDir.CreateTemp(Path)
        CreateTempDir = oDir.Path
    End Function

    ''' <summary>
    ''' Adds the file to the archive, creating the archive when it does not exist. An entry of the
    ''' same name is replaced. DeleteSource removes the file once it is in the archive, IncludePath
    ''' keeps its folders in the entry name, Level is 0 (stored) to 9 (smallest), and
    ''' CloseAfterAdd finishes the archive at once.
    ''' </summary>
    Public Sub AddCLR(ByRef ArchiveName As String, ByRef FileName As String, ByRef DeleteSource As Boolean, _
                      ByRef IncludePath As Boolean, ByVal Level As Integer, ByVal CloseAfterAdd As Boolean)
        Dim sFile As String = Win32.GetPhysicalPath(FileName, False)
        Dim sEntry As String
        Dim eLevel As CompressionLevel

        If mvarZip Is Nothing Then
            mvarArchiveName = Path.GetFullPath(Win32.GetPhysicalPath(ArchiveName, False))
            mvarWorkName = mvarArchiveName
            If mvarTempDirectory <> "" Then
                mvarWorkName = Win32.GetPhysicalPath(mvarTempDirectory, True).TrimEnd("\"c, "/"c) & Path.DirectorySeparatorChar & Path.GetFileName(Replace(mvarArchiveName, "\", "/"))
                If System.IO.File.Exists(mvarArchiveName) Then System.IO.File.Copy(mvarArchiveName, mvarWorkName, True)
            End If
            mvarZip = New ZipArchive(New FileStream(mvarWorkName, FileMode.OpenOrCreate), ZipArchiveMode.Update)
        End If

        If IncludePath Then
            sEntry = Replace(sFile, "\", "/")
            If Mid(sEntry, 2, 1) = ":" Then sEntry = Mid(sEntry, 3)
            sEntry = sEntry.TrimStart("/"c)
        Else
            sEntry = Path.GetFileName(Replace(sFile, "\", "/"))
        End If
        If Level <= 0 Then
            eLevel = CompressionLevel.NoCompression
        ElseIf Level < 6 Then
            eLevel = CompressionLevel.Fastest
        Else
            eLevel = CompressionLevel.Optimal
        End If

        While Not mvarZip.GetEntry(sEntry) Is Nothing
            mvarZip.GetEntry(sEntry).Delete()
        End While
        AddEntry(mvarZip, sFile, sEntry, eLevel)
        If DeleteSource Then Kill(sFile)
        If CloseAfterAdd Then CloseArchive()
    End Sub

    ''' <summary>Writes out the archive that AddCLR opened.</summary>
    Public Sub CloseArchive()
        If mvarZip Is Nothing Then Exit Sub
        mvarZip.Dispose()
        mvarZip = Nothing
        If mvarWorkName <> mvarArchiveName Then
            System.IO.File.Copy(mvarWorkName, mvarArchiveName, True)
            Kill(mvarWorkName)
        End If
    End Sub

    ''' <summary>The archive's entries, keyed by their path.</summary>
    Public Function Entries(ByRef ArchiveName As String) As cArchiveEntry
        Dim oEntries As New cArchiveEntry
        Dim oEntry As ArchiveEntry
        Dim oZipEntry As ZipArchiveEntry
        Using oZip As ZipArchive = ZipFile.OpenRead(Win32.GetPhysicalPath(ArchiveName, False))
            For Each oZipEntry In oZip.Entries
                oEntry = New ArchiveEntry
                oEntry.FSetPath(oZipEntry.FullName)
                oEntry.FSetCompressedSize(CInt(oZipEntry.CompressedLength))
                oEntry.FSetUnCompressedSize(CInt(oZipEntry.Length))
                oEntry.FSetIsDirectory(oZipEntry.FullName.EndsWith("/"))
                oEntries.Add(oEntry, oZipEntry.FullName)
            Next
        End Using
        Entries = oEntries
    End Function

    Public Function OnStartPage(ByRef myScriptingContext As Object) As Object
        Expire.CheckExpire(myScriptingContext)
    End Function

    Public Sub New()
        MyBase.New()
        Expire.CheckExpire(Nothing)
    End Sub
End Class
