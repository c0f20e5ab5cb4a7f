Option Explicit On

Imports System.Collections.Specialized
Imports System.Web
Imports System.IO
Imports Microsoft.Win32

<System.Runtime.InteropServices.ProgIdAttribute("Post_NET.Post")> Public Class Post

    Private mvarFormInputs As cFormInput

    Private mvarMaxFileSize As Integer

    Private mvarMaxTotalFileSize As Integer

    Private mvarDumpFile As ActiveFile.File

    Private mvarFileNumber As Integer

    Private mvarTraceFile As ActiveFile.File

    Private mvarTraceHandle As Short

    Private mvarDirectory As Directory

    Private mvarInited As Boolean

    Private mvarHeader As String

    Private mvarsData As String

    Private mvarLastRecordType As RecordType

    Private mvarlRemainingBytes As Integer

    Private mvarbPrimed As Boolean

    Private mvarDumpHandle As Short

    Private mvarCurrentFile As String

    Private mvarCodePage As Integer

    Private mvarProgressBarID As String

    Private mvarProgressBar As ProgressBar

    Private mvarUploadDirectory As String

    Private mvarbMacBinCheck As Boolean

    Private mvarbCheckMacBinary As Boolean

    Private mvarbIsMacBin As Boolean

    Private mvarlDataForkLength As Integer

    Private mvarbResourceFork As Boolean

    Private mvarbMacBinCheckLet As Boolean

    Private mvarFileMethod As AF_UPLOAD_TYPE

    Enum AF_UPLOAD_TYPE
        AF_UPLOAD_USETEMP
        AF_UPLOAD_OVERWRITE
        AF_UPLOAD_MAKEVERSIONS
        AF_UPLOAD_ERRORIFEXISTS
        AF_UPLOAD_INMEMORY
    End Enum

    Const cPostBufferSize As Short = 1024

    Private Enum RecordType
        None = 0
        Header = 1
        FormInput = 2
        FileAttachment = 3
        Data = 4
        ContentType = 5
        HeadSkip = 6
        LongData = 7
        EndOfRequest = -1
    End Enum

    Private Function ByteToString(ByRef Buffer As Byte) As String

        ByteToString = CStr(Buffer)

    End Function

    Public Property Directory() As Directory
        Get
            Directory = mvarDirectory
        End Get
        Set(ByVal Value As Directory)
            mvarDirectory = Value
        End Set
    End Property

    Public Property TraceFile() As ActiveFile.File
        Get

            TraceFile = mvarTraceFile

        End Get
        Set(ByVal Value As ActiveFile.File)

            mvarTraceFile = Value
            mvarTraceHandle = TraceLogOpen(Value.Name)

        End Set
    End Property

    Public Property DumpFile() As ActiveFile.File
        Get
            DumpFile = mvarDumpFile
        End Get
        Set(ByVal Value As ActiveFile.File)
            On Error GoTo ErrorHandler

            mvarDumpFile = Value
            mvarDumpHandle = FreeFile()
            FileOpen(mvarDumpHandle, mvarDumpFile.Name, OpenMode.Binary, OpenAccess.Write)
            Exit Property
ErrorHandler:
            Dim eNumber As Integer
            Dim eDesc As String

            eNumber = Err.Number
            eDesc = Err.Description
            On Error GoTo 0

            Err.Raise(eNumber, , eDesc)

        End Set
    End Property

    Public Property MaxTotalFileSize() As Integer
        Get
            MaxTotalFileSize = mvarMaxTotalFileSize
        End Get
        Set(ByVal Value As Integer)
            mvarMaxTotalFileSize = Value
        End Set
    End Property

    Public Property CodePage() As Integer
        Get
            CodePage = mvarCodePage
        End Get
        Set(ByVal Value As Integer)
            mvarCodePage = Value
        End Set
    End Property

    Public Property MaxFileSize() As Integer
        Get
            MaxFileSize = mvarMaxFileSize
        End Get
        Set(ByVal Value As Integer)
            mvarMaxFileSize = Value
        End Set
    End Property

    Public Property ProgressBarID() As String
        Get
            ProgressBarID = mvarProgressBarID

        End Get
        Set(ByVal Value As String)
            mvarProgressBarID = Value
            'instantiate a new ProgressBar object
            mvarProgressBar = New ProgressBar
            'set its ID
            mvarProgressBar.ProgressBarID = Value
            'initialize its TotalBytes to 0
            mvarProgressBar.TotalBytes = 0
        End Set
    End Property

    Private Function isMultiPartContentType(ByVal sContentType As String) As Boolean
        Dim saTemp() As String

        'validation
        saTemp = Split(sContentType, ";", , CompareMethod.Binary)

        If saTemp(0).ToString <> "multipart/form-data" Then
            isMultiPartContentType = False
        Else
            isMultiPartContentType = True
        End If

        saTemp = Nothing

    End Function

    Public Property FormInputsCLR() As cFormInput
        Get
            'This function retrieves the FormInputs from an HTML
            'form. Ordinary inputs are added with their values; inputs
            'of type="FILE" are saved to disk and assigned a File object.
            'A ContentType property returns the MIME type assigned to
            'the file upload. Inputs that share a name are marked as
            'multi-value inputs.

            Dim iPFH As Short
            Dim sCFKey As String
            Dim sName As String
            Dim sKey As String
            Dim sFiles() As String
            Dim sFormKeys() As String
            Dim bFirstLoop As Boolean
            Dim oFormInputs As NameValueCollection
            Dim oFiles As System.Web.HttpFileCollection
            Dim lFileNum As Short
            Dim lExtra As Integer = 1
            On Error GoTo ErrorHandler

            Dim lFileSize As Integer
            Dim lFormCount As Integer
            Dim lFileIndex As Integer
            Dim eNumber As Integer
            Dim lTotalFilesSize As Long
            Dim oFile As ActiveFile.File
            Dim f As FormInput
            Dim rType As RecordType
            Dim sValue As String
            Dim sError As String
            Dim sFileName As String
            Dim sInputValue As String
            Dim vTag As Object

            If Not mvarInited Then

                'the form information is examined only once
                mvarInited = True

                If isMultiPartContentType(ScriptContext.gRequest.ContentType) = False Then

                    'display the actual content type from the request
                    sError = "Post.GetFormInputs - Content type of request is " & _
                        """" & ScriptContext.gRequest.ServerVariables("CONTENT_TYPE") & """" & _
                        " instead of " & """multipart/form-data"""

                    Err.Raise(9002, , sError)

                End If

                mvarlRemainingBytes = -1

                'set the last recordtype to None
                rType = RecordType.None

                'iPFH - A handle for a file used to store submitted files on the server.
                iPFH = 0

                lTotalFilesSize = 0

                On Error Resume Next

                mvarlRemainingBytes = ScriptContext.gRequest.TotalBytes
                If Not mvarProgressBar Is Nothing Then mvarProgressBar.TotalBytes = mvarlRemainingBytes

                'the request object provides form inputs and file uploads
                'as collections, so no headers have to be parsed here.

                rType = RecordType.FormInput

                Do
                    Select Case rType

                        Case RecordType.FormInput
                            'form inputs are stored in the Request.Form collection.
                            oFormInputs = ScriptContext.gRequest.Form
                            If mvarCodePage <> 0 Then oFormInputs = CodePageForm()

                            sFormKeys = oFormInputs.AllKeys

                            'for each non-file upload input,
                            For lFormCount = 0 To sFormKeys.GetUpperBound(0)
                                sKey = sFormKeys(lFormCount)
                                For Each sInputValue In oFormInputs.GetValues(lFormCount)
                                TraceLog(mvarTraceHandle, "Input " & sKey)

                                If mvarFormInputs.fExists(sKey) Then
                                    'an input with the same name already exists,
                                    'so the form input has multiple values
                                    '(a multi form input), as with checkboxes.

                                    On Error Resume Next

                                    sFileName = mvarFormInputs.Item(sKey).File.Name

                                    eNumber = Err.Number

                                    On Error GoTo 0

                                    If eNumber = 0 Then
                                        Err.Raise(9035, , _
                                         "An Input element has the same name as the input element for the file")
                                    End If

                                    mvarFormInputs.Item(sKey).Value.fSetMulti(True)
                                    mvarFormInputs.Item(sKey).fSetValue(sInputValue)

                                Else

                                f = New FormInput()

                                f.fSetValue(sInputValue)

                                'add the non-file form input
                                'to the form inputs collection
                                mvarFormInputs.Add(f, sKey)

                                'set the form inputs name
                                f.fSetName(sKey)

                                End If
                                Next

                            Next

                            sName = sKey

                            rType = RecordType.FileAttachment

                        Case RecordType.FileAttachment
                            'get the form's file uploads here
                            oFiles = ScriptContext.gRequest.Files
                            'Place the file names in an array,
                            sFiles = oFiles.AllKeys

                            'cycle through the file uploads.
                            For lFileIndex = 0 To sFiles.GetUpperBound(0)
                                sKey = ScriptContext.gRequest.Files.Item(sFiles(lFileIndex)).FileName
                                'Remove the file path from the file name
                                sKey = Path.GetFileName(sKey)
                                sValue = sKey
                                'The ContentLength property returns the size of
                                'the file being uploaded
                                lFileSize = ScriptContext.gRequest.Files.Item(sFiles(lFileIndex)).ContentLength
                                vTag = ScriptContext.gRequest.Files.AllKeys(lFileIndex)

                                On Error GoTo ErrorHandler

                                If lFileSize > mvarMaxFileSize And mvarMaxFileSize <> -1 Then

                                    Cleanup()

                                    sError = "Post.GetFormInputs - MaxFileSize exceeded."
                                    Err.Raise(9029, , sError)

                                End If
                                'lTotalFilesSize is used to make sure that the total
                                'of the uploaded file sizes does not exceed the
                                'limit on total file size.
                                lTotalFilesSize += ScriptContext.gRequest.Files.Item(sFiles(lFileIndex)).ContentLength

                                If lTotalFilesSize > mvarMaxTotalFileSize And mvarMaxTotalFileSize <> -1 Then
                                    Cleanup()

                                    sError = "Post.GetFormInputs - MaxTotalFileSize exceeded"
                                    Err.Raise(9029, , sError)

                                End If

                                If mvarFormInputs.fExists(vTag) Then
                                    Err.Raise(9035, , _
                                     "An Input element has the same name as the input element for the file")

                                End If

                                f = New FormInput()

                                f.fSetName(vTag)


                                On Error Resume Next
                                sFileName = mvarDirectory.Path

                                If Err.Number <> 0 Then
                                    sError = "Post.GetFormInputs - Post.Directory not Set"
                                    On Error GoTo ErrorHandler
                                    Err.Raise(9007, , sError)
                                End If
                                System.IO.Directory.CreateDirectory(Win32.GetPhysicalPath(sFileName, True))


                                'create new file object
                                On Error GoTo ErrorHandler
                                oFile = New ActiveFile.File()

                                'set filename based on method requested.
                                sCFKey = sValue

                                If mvarFileMethod = AF_UPLOAD_TYPE.AF_UPLOAD_USETEMP Then
                                    'temp
                                    oFile.CreateTemp(mvarDirectory.Path)
                                    sCFKey = oFile.FileName
                                    ScriptContext.gRequest.Files(lFileIndex).SaveAs(oFile.Name)

                                ElseIf sCFKey <> "" Then
                                    If mvarFileMethod = AF_UPLOAD_TYPE.AF_UPLOAD_OVERWRITE Or _
                                           mvarFileMethod = AF_UPLOAD_TYPE.AF_UPLOAD_ERRORIFEXISTS Then
                                        oFile.Name = mvarDirectory.Path & sCFKey

                                        If oFile.Exists Then
                                            If mvarFileMethod = AF_UPLOAD_TYPE.AF_UPLOAD_ERRORIFEXISTS Then
                                                Cleanup()

                                                sError = "Post.GetFormInputs - File " & sKey & " exists."
                                                Err.Raise(9029, , sError)
                                            End If

                                            oFile.Delete()
                                        End If

                                        'write the contents of the upload to its final filename
                                        ScriptContext.gRequest.Files(lFileIndex).SaveAs(oFile.Name)
                                        ScriptContext.gRequest.Files(lFileIndex).InputStream.Close()

                                        'versions
                                    ElseIf mvarFileMethod <> AF_UPLOAD_TYPE.AF_UPLOAD_INMEMORY Then
                                        oFile.Name = mvarDirectory.Path & sCFKey

                                        lFileNum = 1

                                        'Create version
                                        'create new files, changing the name a little
                                        'with (lFileNum) before the extension.

                                        While oFile.Exists
                                            oFile.Name = mvarDirectory.Path & Left(sCFKey, sCFKey.Length - Len(oFile.FileExtension)) & _
                                                "(" & lFileNum & ")" & oFile.FileExtension
                                            lFileNum += 1

                                        End While

                                        sCFKey = oFile.Name
                                        ScriptContext.gRequest.Files(lFileIndex).SaveAs(sCFKey)

                                        ScriptContext.gRequest.Files(lFileIndex).InputStream.Close()

                                    End If

                                End If

                                If sCFKey <> "" Then
                                    'fSetFile is a friend function which doesn't
                                    'show as a property, yet can be used here.

                                    f.fSetFile(oFile)
                                    f.fSetValue(sValue)
                                    f.fContentType(GetMimeType(sCFKey))

                                    If mvarFileMethod <> AF_UPLOAD_TYPE.AF_UPLOAD_INMEMORY Then

                                        iPFH = FreeFile()
                                        f.File.InMemory = False
                                        If mvarbCheckMacBinary Then
                                            System.IO.File.WriteAllBytes(oFile.Name, MacBinDataFork(System.IO.File.ReadAllBytes(oFile.Name)))
                                        End If

                                    Else
                                        iPFH = 999
                                        lExtra = 1
                                        f.File.EmptyFileData()
                                        f.File.Name = sValue
                                        f.File.InMemory = True
                                        Dim bData(ScriptContext.gRequest.Files(lFileIndex).ContentLength - 1) As Byte
                                        ScriptContext.gRequest.Files(lFileIndex).InputStream.Read(bData, 0, bData.Length)
                                        f.File.fSetFileData(MacBinDataFork(bData))

                                    End If

                                    TraceLog(mvarTraceHandle, "File " & vTag & " saved as " & f.File.Name)
                                    If Not mvarProgressBar Is Nothing Then
                                        mvarProgressBar.CurrentFile = sValue
                                        mvarProgressBar.TotalFileBytes = lFileSize
                                        mvarProgressBar.CurrentFileBytes = lFileSize
                                        mvarProgressBar.CurrentBytes = lTotalFilesSize
                                    End If
                                    lFileSize = 0
                                    mvarFormInputs.Add(f, vTag)
                                    sName = CStr(vTag)

                                Else
                                    'no file selected on client
                                    iPFH = 0
                                    sName = ""

                                End If
                            Next

                            rType = RecordType.EndOfRequest

                        Case RecordType.Data, RecordType.LongData

                            ScriptContext.gRequest.Files(sName).SaveAs(sCFKey)

                            rType = RecordType.EndOfRequest

                        Case RecordType.ContentType
                            'set content type of the current form input

                            If sName <> "" Then
                                f = mvarFormInputs.Item(sName)
                                f.fContentType(sKey)
                            End If

                    End Select
                Loop While rType <> RecordType.EndOfRequest

                'end whatever file is open
                If iPFH <> 0 Then
                    If mvarFileMethod <> AF_UPLOAD_TYPE.AF_UPLOAD_INMEMORY Then
                        FileClose(iPFH)
                        f = mvarFormInputs.Item(sName)
                        f.File.Refresh()

                    End If

                    lExtra = 1
                    iPFH = 0

                End If

                bFirstLoop = False

            End If

            FormInputsCLR = mvarFormInputs

            If mvarDumpHandle <> 0 Then
                FilePut(mvarDumpHandle, RawBody())
                FileClose(mvarDumpHandle)
                mvarDumpHandle = 0
            End If


            'make sure our vars are nothing
            oFile = Nothing
            FileClose(iPFH)

            TraceLogClose(mvarTraceHandle)
            mvarTraceHandle = 0

            Exit Property

ErrorHandler:
            eNumber = Err.Number
            sError = Err.Description
            'CleanUp may be called with the err number set, which
            'would propagate the error again, so resume next is used
            'and the error is raised again when we are done.
            On Error Resume Next
            'close file handles
            If mvarDumpHandle <> 0 Then
                FileClose(mvarDumpHandle)
            End If

            If iPFH <> 0 And mvarFileMethod <> AF_UPLOAD_TYPE.AF_UPLOAD_INMEMORY Then
                FileClose(iPFH)
            End If

            TraceLogClose(mvarTraceHandle)
            mvarTraceHandle = 0
            On Error GoTo 0
            Err.Raise(eNumber, , sError)

        End Get

        Set(ByVal Value As cFormInput)
            Dim sError As String

            sError = "Post.SetFormInputs - FormInputs is readonly for Post Objects."

            Err.Raise(9010, , sError)

        End Set
    End Property


    Public Property CheckMacBinary() As Boolean
        Get
            CheckMacBinary = mvarbCheckMacBinary
        End Get
        Set(ByVal Value As Boolean)
            mvarbCheckMacBinary = Value
            mvarbMacBinCheckLet = True
        End Set
    End Property

    ''' <summary>
    ''' When CheckMacBinary is on and the bytes are a MacBinary file (a 128-byte header giving
    ''' the fork lengths), returns its data fork; otherwise the bytes as they are.
    ''' </summary>
    Private Function MacBinDataFork(ByVal bData() As Byte) As Byte()
        mvarbIsMacBin = False
        If mvarbCheckMacBinary And bData.Length >= 128 Then
            If bData(0) = 0 And bData(1) >= 1 And bData(1) <= 63 And bData(74) = 0 And bData(82) = 0 Then
                mvarlDataForkLength = (CInt(bData(83)) << 24) Or (CInt(bData(84)) << 16) Or (CInt(bData(85)) << 8) Or bData(86)
                mvarbResourceFork = (bData(87) Or bData(88) Or bData(89) Or bData(90)) <> 0
                mvarbIsMacBin = mvarlDataForkLength >= 0 And mvarlDataForkLength <= bData.Length - 128
            End If
        End If
        If Not mvarbIsMacBin Then Return bData
        Dim bFork(mvarlDataForkLength - 1) As Byte
        Array.Copy(bData, 128, bFork, 0, mvarlDataForkLength)
        Return bFork
    End Function

    ''' <summary>The request's body as the client sent it.</summary>
    Private Function RawBody() As Byte()
        Dim bBody(ScriptContext.gRequest.TotalBytes - 1) As Byte
        ScriptContext.gRequest.InputStream.Position = 0
        ScriptContext.gRequest.InputStream.Read(bBody, 0, bBody.Length)
        Return bBody
    End Function

    ''' <summary>
    ''' The text inputs of the multipart body, their values decoded with CodePage: a page has the
    ''' request's own Form decoded before the library runs. The parts are found in the body read as
    ''' ISO-8859-1, one character a byte.
    ''' </summary>
    Private Function CodePageForm() As NameValueCollection
        Dim oBytes As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)
        Dim sBody As String = oBytes.GetString(RawBody())
        Dim sPart As String
        Dim sHead As String
        CodePageForm = New NameValueCollection
        ' Each part follows the delimiter that opens the body, and ends before the CRLF of the next.
        For Each sPart In Split(vbCrLf & sBody, vbCrLf & Left(sBody, InStr(sBody, vbCrLf) - 1))
            sHead = Left(sPart, InStr(sPart, vbCrLf & vbCrLf))
            If sHead <> "" And InStr(sHead, "filename=") = 0 Then
                CodePageForm.Add(System.Text.RegularExpressions.Regex.Match(sHead, "name=""([^""]*)""").Groups(1).Value, _
                    System.Text.Encoding.GetEncoding(mvarCodePage).GetString(oBytes.GetBytes(Mid(sPart, Len(sHead) + 4))))
            End If
        Next
    End Function

    Private Sub Cleanup()

        On Error Resume Next

        Dim myFormInput As FormInput

        For Each myFormInput In mvarFormInputs
            If myFormInput.ContentType <> "" Then
                myFormInput.File.Delete()
            End If

        Next

    End Sub

    Public Sub Flush()
        On Error Resume Next

        If mvarlRemainingBytes <> 0 Then
            'use the Flush method to flush the Request.InputStream
            'if all bytes have not already been returned with the input stream
            ScriptContext.gRequest.InputStream.Flush()
            mvarlRemainingBytes = 0
        End If

    End Sub

    Public Function OnStartPage(ByRef myScriptingContext As Object)

    End Function

    Public Sub Upload(ByRef Path As String, ByRef FileMethod As Integer, ByRef CheckMacBinary As Boolean)

        If Not IsNothing(Path) Then

            mvarDirectory = New Directory()
            mvarDirectory.Path = Path
            mvarUploadDirectory = Path
        End If

        If Not IsNothing(FileMethod) Then
            mvarFileMethod = CType(FileMethod, AF_UPLOAD_TYPE)
        Else
            mvarFileMethod = Post.AF_UPLOAD_TYPE.AF_UPLOAD_MAKEVERSIONS
        End If


        If Not IsNothing(CheckMacBinary) Then
            mvarbCheckMacBinary = CheckMacBinary
        Else
            If Not mvarbMacBinCheckLet Then
                mvarbCheckMacBinary = True
            End If

        End If

        'set this to progress bar id so ID is actually used a the progress bar name
        If Not IsNothing(ProgressBarID) Then
            ProgressBarID = ProgressBarID
        End If

        'initialize by calling FormInputs.Count
        Dim i As Object
        i = FormInputsCLR.Count

    End Sub

    Private Sub Class_Initialize()

        mvarMaxFileSize = -1
        mvarMaxTotalFileSize = -1
        mvarbCheckMacBinary = True

        Dim oContext As HttpContext
        Expire.CheckExpire(oContext)
    End Sub

    Friend Shared Function GetMimeType(ByVal sFName As String) As String

        Dim oReg As RegistryKey
        Dim lLen As Integer
        Dim sExt As String
        Dim oTemp As RegistryKey
        Dim sType As String

        'extract extension.
        'Search from right because there may be
        '.'s in the directory names.
        oReg = Microsoft.Win32.Registry.ClassesRoot
        lLen = Len(sFName)

        Do While lLen >= 1

            If Mid(sFName, lLen, 1) = "." Then Exit Do
            If Mid(sFName, lLen, 1) = "/" Or Mid(sFName, lLen, 1) = "\" Then
                lLen = 0
                Exit Do
            End If

            lLen -= 1
        Loop

        sExt = Mid(sFName, lLen + 1)

        'get the mime type from the extension.
        oTemp = oReg.OpenSubKey("." & sExt)

        If oTemp Is Nothing Then
            sType = Nothing
        Else
            sType = CType(oTemp.GetValue("Content Type"), String)
            oTemp.Close()
        End If

        If sType = Nothing Then
            GetMimeType = "application/unknown"
        Else
            GetMimeType = sType
        End If
    End Function

    Public Sub New()

        MyBase.New()

        mvarFormInputs = New cFormInput()
        mvarFileNumber = 0
        mvarInited = False
        Class_Initialize()
    End Sub
End Class 'Post
