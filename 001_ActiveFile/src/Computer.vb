' Exposes details of the local machine to callers: the logical drive roots, the current user and
' computer names, and impersonating another account through FileIO. Impersonate and EndImpersonate
' first pass a CheckImpersonate gate, then hand the work to FileIO and write a line to the trace
' log whose handle is held in mvarTraceHandle. That handle is set either by assigning TraceFile,
' which opens a log by the file's name, or by SetTrace from inside the assembly. Both
' impersonation methods use whichever handle is current.
Imports System.Runtime.InteropServices
Imports Ellebex

<ProgId("Computer_NET.Computer")> _
Public Class Computer

    ''' <summary>
    ''' Values passed as the logon type to FileIO.Impersonate; Impersonate uses AF_LOGIN_INTERACTIVE
    ''' (2) when the caller gives no type.
    ''' </summary>
    Public Enum AF_LOGINTYPE
        'NT Flags for Logons
        AF_LOGIN_INTERACTIVE = 2
        AF_LOGIN_NETWORK = 3
        AF_LOGIN_BATCH = 4
        AF_LOGIN_SERVICE = 5
        'AF_LOGIN_NTLM is ntdll.dll internal - so can't have it here.
    End Enum

    'local variable(s) to hold property value(s)
    Private mvarTraceHandle As Int16 'local copy
    Private mvarTraceFile As File 'local copy
    'local variable(s) to hold property value(s)
    Private mvarDrives As New cDirectories 'local copy
    'local variable(s) to hold property value(s)
    Private mvarDrivesInited As Boolean 'local copy
    ''' <summary>
    ''' The list is built once on first read and then cached: bit n of the mask from
    ''' GetLogicalDrives adds the root of letter A+n. For a mask of 13 (binary 1101) the list is
    ''' A:\, C:\ and D:\. Later reads return the same cDirectories instance, so drives attached
    ''' afterwards do not appear, and entries a caller removes stay removed.
    ''' </summary>
    Public ReadOnly Property Drives() As cDirectories
        Get
            Dim iLoopCount As Short
            Dim iMask As Integer
            If mvarDrivesInited = False Then
                iMask = GetLogicalDrives
                For iLoopCount = 0 To 25
                    If (iMask And (2 ^ iLoopCount)) Then
                        mvarDrives.Add(Chr(Asc("A") + iLoopCount) & ":\")
                    End If
                Next
                mvarDrivesInited = True
            End If
            Drives = mvarDrives
        End Get
    End Property

    Public Property TraceFile() As File
        Get
            TraceFile = mvarTraceFile
        End Get
        Set(ByVal vData As File)
            mvarTraceFile = vData
            ' The returned handle replaces any earlier one and is the one TraceLog receives in
            ' Impersonate and EndImpersonate.
            mvarTraceHandle = TraceLogOpen(vData.Name)
        End Set
    End Property

    Public ReadOnly Property UserName() As String
        Get
            Dim iResult As Integer
            Dim sBuffer As String
            ' The buffer is pre-filled with 256 NULs and 255 is passed as its size; the name is
            ' everything before the first NUL. If the call does not return 1, the property returns
            ' Nothing.
            sBuffer = New String(Chr(0), 256)
            iResult = GetUserName(sBuffer, 255)
            If iResult = 1 Then
                UserName = Left(sBuffer, InStr(sBuffer, Chr(0)) - 1)
                Exit Property
            End If
        End Get
    End Property

    Public ReadOnly Property ComputerName() As String
        Get
            Dim sBuffer As String
            Dim iRet As Integer
            ' This uses the same buffer scheme as UserName; a result other than 1 leaves the
            ' property as Nothing.
            sBuffer = New String(Chr(0), 256)
            iRet = GetComputerName(sBuffer, 255)
            If iRet = 1 Then
                ComputerName = Left(sBuffer, InStr(sBuffer, Chr(0)) - 1)
                Exit Property
            End If
        End Get
    End Property

    ''' <summary>
    ''' Lets other classes in the assembly share an already opened trace handle without opening a
    ''' file.
    ''' </summary>
    Friend Sub SetTrace(ByRef iTraceHandle As Int16)
        mvarTraceHandle = iTraceHandle
    End Sub

    Public Sub Impersonate(ByRef User As Object, ByRef Password As Object, ByRef Domain As Object, Optional ByRef LoginType As Object = Nothing)
        'dynamic binding introduces a significant performance overhead - avoid it!
        Dim objFileIO As New FileIO
        Dim sMessage As String
        ' The access check runs before the error handler is armed, so its 9033 error reaches the
        ' caller unchanged.
        If Not CheckImpersonate() Then
            Err.Raise(9033, , "Access Denied")
        End If
        On Error GoTo vbErrHandler
        Dim LoginTypeTemp As AF_LOGINTYPE
        If IsNothing(LoginType) Then
            LoginTypeTemp = AF_LOGINTYPE.AF_LOGIN_INTERACTIVE
        Else
            LoginTypeTemp = LoginType
        End If
        objFileIO.Impersonate(Domain, User, Password, LoginTypeTemp)
        TraceLog(mvarTraceHandle, "Impersonate " & User)
        Exit Sub
vbErrHandler:   ' Error-handling routines.
        Dim iResult As Integer
        iResult = Err.Number
        ' Negative error numbers are cut to their low 16 bits before being raised again with the
        ' original description, e.g. -2147024891 (&H80070005) becomes 5.
        If iResult < 0 Then iResult = iResult And &HFFFF
        sMessage = Err.Description
        On Error GoTo 0
        Err.Raise(iResult, , sMessage)
    End Sub

    Public Sub EndImpersonate()
        'dynamic binding introduces a significant performance overhead - avoid it!
        Dim objFileIO As New FileIO
        Dim sMessage As String
        If Not CheckImpersonate() Then
            Err.Raise(9033, , "Access Denied")
        End If
        On Error GoTo vbErrHandler
        objFileIO.EndImpersonate()
        TraceLog(mvarTraceHandle, "EndImpersonate")
        Exit Sub
vbErrHandler:   ' Error-handling routines.
        Dim iResult As Integer
        iResult = Err.Number
        ' This is the same re-raise as in Impersonate: a negative number keeps only its low 16
        ' bits.
        If iResult < 0 Then iResult = iResult And &HFFFF
        sMessage = Err.Description
        On Error GoTo 0
        Err.Raise(iResult, , sMessage)
    End Sub

    Public Function OnStartPage(ByRef myScriptingContext) As Object
        Expire.CheckExpire(myScriptingContext)
    End Function
End Class
