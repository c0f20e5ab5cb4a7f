Option Explicit On
Imports System.Data.OleDb
Imports Microsoft.Win32

''' <summary>
''' Wraps one server file. Name holds the resolved disk path; an in-memory upload keeps its bytes
''' here instead of on disk. Size and dates are read from disk on first use after Name is set or
''' Refresh is called.
''' </summary>
<System.Runtime.InteropServices.ProgIdAttribute("File_NET.File")> Public Class File

    Private mvarName As String
    Private mvarSize As Integer
    Private mvarLastModified As Date
    Private mvarInfoRead As Boolean
    Private mvarInMemory As Boolean
    Private mvarFileData() As Byte
    Private mvarTraceHandle As Short

    Private mvarACEsInited As Boolean
    Private mvarACEs As New cACE

    Public Property Name() As String
        Get
            Name = mvarName
        End Get
        Set(ByVal Value As String)
            fSetName(Win32.GetPhysicalPath(Value, False))
        End Set
    End Property

    ''' <summary>
    ''' Takes a physical name that the library resolved itself, made full: where there are no
    ''' drives, a drive path is relative to the working folder.
    ''' </summary>
    Friend Sub fSetName(ByVal sPhysicalName As String)
        mvarName = System.IO.Path.GetFullPath(sPhysicalName)
        mvarInfoRead = False
        mvarACEs = New cACE
        mvarACEsInited = False
    End Sub

    Public ReadOnly Property FileName() As String
        Get
            FileName = System.IO.Path.GetFileName(Replace(mvarName, "\", "/"))
        End Get
    End Property

    ''' <summary>The extension with its dot, or "" when the name has none.</summary>
    Public ReadOnly Property FileExtension() As String
        Get
            Dim iPos As Integer = InStrRev(FileName, ".")
            If iPos = 0 Then
                FileExtension = ""
            Else
                FileExtension = Mid(FileName, iPos)
            End If
        End Get
    End Property

    Public ReadOnly Property Size() As Integer
        Get
            If mvarInMemory Then
                If mvarFileData Is Nothing Then Return 0
                Return mvarFileData.Length
            End If
            If Not mvarInfoRead Then Refresh()
            Size = mvarSize
        End Get
    End Property

    Public ReadOnly Property LastModified() As Date
        Get
            If Not mvarInfoRead Then Refresh()
            LastModified = mvarLastModified
        End Get
    End Property

    ''' <summary>The description that the registry gives the extension's file class.</summary>
    Public ReadOnly Property FileType() As String
        Get
            Dim oKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(FileExtension)
            If Not oKey Is Nothing Then oKey = Registry.ClassesRoot.OpenSubKey(CStr(oKey.GetValue("")))
            If oKey Is Nothing Then
                FileType = ""
            Else
                FileType = CStr(oKey.GetValue(""))
            End If
        End Get
    End Property

    Public ReadOnly Property MimeType() As String
        Get
            MimeType = Post.GetMimeType(mvarName)
        End Get
    End Property

    Public ReadOnly Property Exists() As Boolean
        Get
            Exists = System.IO.File.Exists(mvarName)
        End Get
    End Property

    Public Property InMemory() As Boolean
        Get
            InMemory = mvarInMemory
        End Get
        Set(ByVal Value As Boolean)
            mvarInMemory = Value
        End Set
    End Property

    Public ReadOnly Property ACEs() As cACE
        Get
            If Not mvarACEsInited Then
                mvarACEs.fLoad(mvarName, False, Me)
                mvarACEsInited = True
            End If
            ACEs = mvarACEs
        End Get
    End Property

    Public Function IsDirectory() As Boolean
        IsDirectory = System.IO.Directory.Exists(mvarName)
    End Function

    Public Sub Delete()
        Kill(mvarName)
        mvarInfoRead = False
    End Sub

    ''' <summary>Creates a new, uniquely named, empty file in the folder and takes its name.</summary>
    Public Sub CreateTemp(ByRef Path As Object)
        Dim fio As New Ellebex.FileIO
        Dim sTemp As String
        sTemp = fio.GetTempFileName(Win32.GetPhysicalPath(CStr(Path), True), "AF")
        fSetName(Left(sTemp, Len(sTemp) - 1))
    End Sub

    Public Sub Refresh()
        On Error GoTo Err_Refresh
        mvarSize = 0
        mvarLastModified = Nothing
        mvarSize = CInt(FileLen(mvarName))
        mvarLastModified = FileDateTime(mvarName)
Err_Refresh:
        mvarInfoRead = True
    End Sub

    Public Sub EmptyFileData()
        mvarFileData = Nothing
    End Sub

    Friend Sub fSetFileData(ByVal Data() As Byte)
        mvarFileData = Data
    End Sub

    Friend Sub SetTrace(ByRef iTraceHandle As Short)
        mvarTraceHandle = iTraceHandle
    End Sub

    Friend Sub fResetACEs()
        mvarACEsInited = False
        mvarACEs.fSetLoadInProgress(True)
        While mvarACEs.Count
            mvarACEs.Remove(1)
        End While
        mvarACEs.fSetLoadInProgress(False)
    End Sub

    ''' <summary>
    ''' Sends the file through the current response. ContentType defaults to MimeType; a
    ''' DownloadName adds a Content-Disposition header, inline unless AsAttachment is True;
    ''' ChunkSize is how many bytes are sent to the client at a time (64 KB by default): each chunk
    ''' is flushed, so what the page does next (a redirect) cannot take it back.
    ''' </summary>
    Public Sub DownloadCLR(Optional ByRef ContentType As Object = Nothing, Optional ByRef DownloadName As Object = Nothing, _
                           Optional ByRef AsAttachment As Object = Nothing, Optional ByRef ChunkSize As Object = Nothing)
        Dim oResponse As System.Web.HttpResponse = ScriptContext.gResponse
        Dim bData() As Byte
        Dim lPos As Integer
        Dim lChunk As Integer = 65536

        If mvarInMemory Then
            bData = mvarFileData
            If bData Is Nothing Then bData = New Byte() {}
        Else
            bData = System.IO.File.ReadAllBytes(mvarName)
        End If
        TraceLog(mvarTraceHandle, "Download " & mvarName)

        If IsNothing(ContentType) Then
            oResponse.ContentType = MimeType
        Else
            oResponse.ContentType = CStr(ContentType)
        End If
        If Not IsNothing(DownloadName) Then
            oResponse.AddHeader("Content-Disposition", IIf(CBool(AsAttachment), "attachment", "inline") & "; filename=" & CStr(DownloadName))
        End If
        If Not IsNothing(ChunkSize) Then lChunk = CInt(ChunkSize)
        oResponse.AddHeader("Content-Length", CStr(bData.Length))
        Do While lPos < bData.Length
            oResponse.OutputStream.Write(bData, lPos, Math.Min(lChunk, bData.Length - lPos))
            oResponse.Flush()
            lPos += lChunk
        Loop
    End Sub

    ''' <summary>Writes the BLOB column of the reader's next row into the file at Name.</summary>
    Public Sub ExportCLR(ByRef Reader As OleDbDataReader)
        Dim bChunk(65535) As Byte
        Dim lRead As Long
        Dim lPos As Long
        If Reader.Read() Then
            Using oStream As New System.IO.FileStream(mvarName, System.IO.FileMode.Create)
                Do
                    lRead = Reader.GetBytes(0, lPos, bChunk, 0, bChunk.Length)
                    oStream.Write(bChunk, 0, CInt(lRead))
                    lPos += lRead
                Loop While lRead > 0
            End Using
        End If
        mvarInfoRead = False
    End Sub

    Public Function OnStartPage(ByRef myScriptingContext As Object) As Object
        Expire.CheckExpire(myScriptingContext)
    End Function

    Public Sub New()
        MyBase.New()
        Expire.CheckExpire(Nothing)
    End Sub
End Class
