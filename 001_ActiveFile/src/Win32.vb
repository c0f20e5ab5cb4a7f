Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Module Win32

    Public Const FORMAT_MESSAGE_IGNORE_INSERTS As Short = &H200
    Public Const FORMAT_MESSAGE_FROM_STRING As Short = &H400
    Public Const FORMAT_MESSAGE_FROM_HMODULE As Int16 = &H800
    Public Const FORMAT_MESSAGE_FROM_SYSTEM As Short = &H1000

    Public Const MAX_PATH As Short = 260
    Public Const ERROR_SUCCESS As Short = 0
    
    
    '//
    '//  Root Keys...
    '//
    Public Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Public Const HKEY_CURRENT_USER As Integer = &H80000001
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Public Const HKEY_USERS As Integer = &H80000003

    '//
    '//  Reserved invalid handle value (NT)...
    '//
    Public Const INVALID_HANDLE_VALUE As Short = -1

    '//
    '//  Error constants (NT)...
    '//
    Public Const ERROR_NO_MORE_FILES As Short = 24
    Public Const MAXDWORD As Short = -1
    ''' <summary>
    ''' The find, attribute and temp-file calls use the ANSI entry points, so WIN32_FIND_DATA text
    ''' fields are marshaled as single-byte strings and handles travel as 32-bit Integers.
    ''' </summary>
    Public Declare Function FindFirstFile Lib "kernel32" Alias "FindFirstFileA" (ByVal lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATA) As Integer
    Public Declare Function FindNextFile Lib "kernel32" Alias "FindNextFileA" (ByVal hFindFile As Integer, ByRef lpFindFileData As WIN32_FIND_DATA) As Integer
    Public Declare Function FindClose Lib "kernel32" Alias "FindClose" (ByVal hFindFile As Integer) As Integer
    Public Declare Function GetFileAttributes Lib "kernel32" Alias "GetFileAttributesA" (ByVal lpFileName As String) As Integer
    Public Declare Function SetFileAttributes Lib "kernel32" Alias "SetFileAttributesA" (ByVal lpFileName As String, ByVal dwFileAttributes As Integer) As Integer
    Public Declare Function GetTempFileName Lib "kernel32" Alias "GetTempFileNameA" (ByVal lpszPath As String, ByVal lpPrefixString As String, ByVal wUnique As Integer, ByVal lpTempFileName As String) As Integer

    '//
    '//  Return values for RegQueryValueEx and RegSetValueEx's lpType...
    '//
    Public Const REG_SZ As Integer = (1)        '  Unicode nul terminated string
    Public Const REG_DWORD As Integer = (4)     '32-bit number

    '//
    '//  Registry functions new for Win32...
    '//
    Public Declare Function RegQueryValue Lib "advapi32.dll" Alias "RegQueryValueA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal lpValue As String, ByRef lpcbValue As Integer) As Integer
    Public Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer


    Public Const ERROR_NONE As Short = 0
    Public Const ERROR_BADDB As Short = 1
    Public Const ERROR_BADKEY As Short = 2
    Public Const ERROR_CANTOPEN As Short = 3
    Public Const ERROR_CANTREAD As Short = 4
    Public Const ERROR_CANTWRITE As Short = 5
    Public Const ERROR_OUTOFMEMORY As Short = 6
    Public Const ERROR_INVALID_PARAMETER As Short = 7
    Public Const ERROR_ACCESS_DENIED As Short = 8
    Public Const ERROR_INVALID_PARAMETERS As Short = 87
    Public Const ERROR_NO_MORE_ITEMS As Short = 259

    Public Const KEY_ALL_ACCESS As Short = &H3F

    Public Const KEY_QUERY_VALUE As Short = &H1
    Public Const KEY_ENUMERATE_SUB_KEYS As Short = &H8
    Public Const KEY_NOTIFY As Short = &H10
    Public Const READ_CONTROL As Integer = &H20000
    Public Const STANDARD_RIGHTS_READ As Integer = (READ_CONTROL)
    Public Const SYNCHRONIZE As Integer = &H100000

    ''' <summary>
    ''' Read access is built from its parts: &amp;H20000 Or &amp;H1 Or &amp;H8 Or &amp;H10 gives
    ''' &amp;H20019, and masking off SYNCHRONIZE (&amp;H100000) leaves &amp;H20019 unchanged.
    ''' </summary>
    Public Const KEY_READ As Integer = ((STANDARD_RIGHTS_READ Or KEY_QUERY_VALUE Or KEY_ENUMERATE_SUB_KEYS Or KEY_NOTIFY) And (Not SYNCHRONIZE))
    Public Const REG_OPTION_NON_VOLATILE As Short = 0

    ''' <summary>
    ''' lpSource is passed by reference; SetModDate passes 0 for it and for Arguments, since it asks
    ''' only for system message text with inserts ignored.
    ''' </summary>
    Declare Function FormatMessage Lib "kernel32" Alias "FormatMessageA" (ByVal dwFlags As Integer, ByRef lpSource As Int64, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As String, ByVal nSize As Integer, ByRef Arguments As Integer) As Integer
    Declare Function GetLogicalDrives Lib "kernel32" () As Integer

    Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer
    Private Const GENERIC_WRITE As Integer = &H40000000

    Private Const OPEN_EXISTING As Short = 3
    Private Const FILE_SHARE_READ As Short = 1
    Private Const FILE_SHARE_WRITE As Short = 2

    ''' <summary>
    ''' Shared by both physical-path functions: it stays PATH_UNKNOWN (the enum's zero) until the
    ''' first absolute path is seen, then holds the registry setting for the rest of the process.
    ''' </summary>
    Public gPathSetting As PATH_SETTINGS
    Public Const gAFLocation As String = "SOFTWARE\Ellebex\ActiveFile"

    Declare Function MultiByteToWideChar Lib "kernel32" (ByVal CodePage As Integer, ByVal dwFlags As Integer, ByVal lpMultiByteStr As Integer, ByVal cchMultiByte As Integer, ByVal lpWideCharStr As Integer, ByVal cchWideChar As Integer) As Integer
    Public Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Public Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Public Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Public Declare Function RegCreateKeyEx Lib "advapi32.dll" Alias "RegCreateKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As String, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByVal lpSecurityAttributes As Integer, ByRef phkResult As Integer, ByRef lpdwDisposition As Integer) As Integer
    ''' <summary>
    ''' The same native RegQueryValueExA is declared three ways so the data argument can be a string
    ''' buffer, an Integer filled by reference, or a plain 0 pointer that asks only for the type and
    ''' size.
    ''' </summary>
    Public Declare Function RegQueryValueExString Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
    Public Declare Function RegQueryValueExLong Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer
    Public Declare Function RegQueryValueExNULL Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As Integer, ByRef lpcbData As Integer) As Integer
    Public Declare Function RegSetValueExString Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpValue As String, ByVal cbData As Integer) As Integer
    Public Declare Function RegSetValueExLong Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpValue As Integer, ByVal cbData As Integer) As Integer
    Public Declare Function FileTimeToDosDateTime Lib "kernel32" (ByRef lpFileTime As FILETIME, ByVal lpFatDate As Integer, ByVal lpFatTime As Integer) As Integer
    Public Declare Function FileTimeToLocalFileTime Lib "kernel32" (ByRef lpFileTime As FILETIME, ByRef lpLocalFileTime As FILETIME) As Integer
    Public Declare Function GetTimeZoneInformation Lib "kernel32" (ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As Integer

    ''' <summary>
    ''' Private: only SetModDate opens files this way, and it always closes the handle it gets.
    ''' </summary>
    Private Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Private Declare Function SetFileTime Lib "kernel32" (ByVal hFile As Integer, ByRef lpCreationTime As FILETIME, ByRef lpLastAccessTime As FILETIME, ByRef lpLastWriteTime As FILETIME) As Integer
    Private Declare Function SystemTimeToFileTime Lib "kernel32" (ByRef lpSystemTime As SYSTEMTIME, ByRef lpFileTime As FILETIME) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Private Declare Function LocalFileTimeToFileTime Lib "kernel32" (ByRef lpLocalFileTime As FILETIME, ByRef lpFileTime As FILETIME) As Integer
    Private Declare Function FileTimeToSystemTime Lib "kernel32" (ByRef lpFileTime As FILETIME, ByRef lpSystemTime As SYSTEMTIME) As Integer

    ''' <summary>
    ''' PATH_UNKNOWN means the AllowPaths setting has not yet been read; the other two values come
    ''' from the registry value "VirtualOnly" or anything else.
    ''' </summary>
    Public Enum PATH_SETTINGS
        PATH_UNKNOWN = 0
        PATH_ANY = 1
        PATH_VIRTUALONLY = 2
    End Enum

    ''' <summary>
    ''' Field order and 16-bit widths match the native SYSTEMTIME, which the date helpers below fill
    ''' and pass by reference.
    ''' </summary>
    Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure

    Structure WIN32_FIND_DATA
        Dim dwFileAttributes As Integer
        Dim ftCreationTime As FILETIME
        Dim ftLastAccessTime As FILETIME
        Dim ftLastWriteTime As FILETIME
        Dim nFileSizeHigh As Integer
        Dim nFileSizeLow As Integer
        Dim dwReserved0 As Integer
        Dim dwReserved1 As Integer
        ''' <summary>
        ''' Both names are marshaled as fixed inline character arrays of MAX_PATH and 14, so the
        ''' structure keeps the native size and the strings carry trailing padding after the name.
        ''' </summary>
        <VBFixedString(MAX_PATH), System.Runtime.InteropServices.MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)> Dim cFileName As String  ' * MAX_PATH
        <VBFixedString(14), System.Runtime.InteropServices.MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)> Dim cAlternate As String  ' * 14
    End Structure

    Structure FILETIME
        ' the time is expressed in elapsed time (in a 64 bit format)
        ' since 1/1/1601

        Dim dwLowDateTime As Integer
        ''' <summary>
        ''' Together with dwLowDateTime it forms one 64-bit count of 100-nanosecond intervals, split
        ''' into two 32-bit halves.
        ''' </summary>
        Dim dwHighDateTime As Integer
    End Structure


    Structure TIME_ZONE_INFORMATION
        Dim Bias As Integer
        <VBFixedArray(32)> Dim StandardName() As Short
        Dim StandardDate As SYSTEMTIME
        Dim StandardBias As Integer
        <VBFixedArray(32)> Dim DaylightName() As Short
        Dim DaylightDate As SYSTEMTIME
        Dim DaylightBias As Integer
        ''' <summary>
        ''' The two name arrays are Nothing until this runs, so it must be called before the
        ''' structure is passed to GetTimeZoneInformation.
        ''' </summary>
        Public Sub Initialize()
            ReDim StandardName(32)
            ReDim DaylightName(32)
        End Sub
    End Structure


    ''' <summary>
    ''' Writes one value under an already open key and returns the Win32 result code; other type
    ''' codes write nothing and return 0.
    ''' </summary>
    Public Function SetValueEx(ByVal hKey As Integer, ByRef sValueName As String, ByRef lType As Integer, ByRef vValue As Object) As Integer
        Dim lValue As Integer
        Dim lValueString As String
        Dim rtn As Integer = 0
        Select Case lType
            Case REG_SZ
                ' not currently used, but here
                ' to make this function more portable
                lValueString = vValue & Chr(0)
                ' The appended Chr(0) is counted by Len, so the stored byte count includes the
                ' terminator; for "abc" cbData is 4.
                rtn = RegSetValueExString(hKey, sValueName, 0, lType, lValueString, Len(lValueString))
            Case REG_DWORD
                lValue = CType(vValue, Integer)
                ' A DWORD is always sent as 4 bytes from an Integer passed by reference.
                rtn = RegSetValueExLong(hKey, sValueName, 0, lType, lValue, 4)
        End Select
        SetValueEx = rtn
    End Function
    ''' <summary>
    ''' Reads a value under an open key into vValue and returns 0 on success or the API result code;
    ''' -1 covers an unsupported type or a failed size probe.
    ''' </summary>
    Public Function QueryValueEx(ByVal lhKey As Integer, ByVal szValueName As String, ByRef vValue As Object) As Integer
        Dim cch, lrc, lType, lDataLR As Integer
        Dim sDataString As String
        On Error GoTo QueryTypeError
        ' Determine the size and type of data to be read
        lrc = RegQueryValueExNULL(lhKey, szValueName, 0&, lType, 0&, cch)

        ' The first call passes a null data pointer, so it only fills lType and cch; if the value
        ' is missing or the key handle is bad, Error 5 jumps to QueryTypeError and the function
        ' returns -1.
        If lrc <> ERROR_SUCCESS Then Error 5
        Select Case lType
            ' For strings
            Case REG_SZ
                ' The buffer is exactly cch characters, and cch counts the terminating null, so
                ' the text kept below still ends in Chr(0); callers in this module cut that last
                ' character off.
                sDataString = New String(Chr(0), cch)
                lrc = RegQueryValueExString(lhKey, szValueName, 0&, lType, sDataString, cch)
                If lrc = ERROR_SUCCESS Then
                    vValue = Left$(sDataString, cch)
                Else
                    vValue = Nothing
                End If
                ' For DWORDS
            Case REG_DWORD
                ' cch from the probe is passed back as the buffer size, which for a DWORD value is
                ' 4.
                lrc = RegQueryValueExLong(lhKey, szValueName, 0&, lType, lDataLR, cch)
                If lrc = ERROR_SUCCESS Then vValue = lDataLR
            ' vValue is left untouched here, so callers see whatever they held before.
            Case Else
                ' all other data types not supported
                lrc = -1
        End Select
QueryValueExExit:
        QueryValueEx = lrc
        Exit Function
QueryTypeError:
        lrc = -1
        Resume QueryValueExExit
    End Function

    ''' <summary>
    ''' Has the same split and mapping as GetPhysicalPath, but only the drive, backslash and ".."
    ''' forms count as physical, and a drive path is returned unchanged.
    ''' </summary>
    Public Function GetPhysicalPathCLR(ByRef InPath As String, ByRef IsDir As Boolean) As String
        Dim NewPath As String
        Dim hKey As Integer
        Dim rc As Integer
        Dim Pos As Integer
        Dim Pos1 As Integer
        Dim FileName As String
        Dim DirName As String

        If IsDir Then
            DirName = InPath
        Else
            ' Both separators are searched and the later one wins: for "a\b/c.txt" Pos is 4 and
            ' Pos1 is 2, so DirName is "a\b/" and FileName is "c.txt".
            Pos = InStrRev(InPath, "/")
            Pos1 = InStrRev(InPath, "\")

            If Pos <> 0 Or Pos1 <> 0 Then
                If Pos > Pos1 Then
                    DirName = Left(InPath, Pos)
                    FileName = Mid(InPath, Pos + 1)
                Else
                    DirName = Left(InPath, Pos1)
                    FileName = Mid(InPath, Pos1 + 1)
                End If
            Else
                DirName = ""
                FileName = InPath
            End If
        End If

        Dim sResult As Object
        ' A path counts as physical when it has a drive letter, starts with "\" or "..", or holds
        ' "/../" anywhere; only these paths consult the AllowPaths setting.
        If Mid(DirName, 2, 2) = ":\" Or Mid(DirName, 2, 2) = ":/" Or Left(DirName, 1) = "\" Or Mid(DirName, 1, 2) = ".." Or InStr(DirName, "/../") Then
            If gPathSetting = PATH_SETTINGS.PATH_UNKNOWN Then
                ' If the key cannot be opened, hKey stays 0, the query fails, and sResult stays
                ' Nothing, which VB compares as equal to "", so the mode falls to PATH_ANY.
                rc = RegOpenKeyEx(HKEY_LOCAL_MACHINE, gAFLocation, 0&, KEY_READ, hKey)
                rc = QueryValueEx(hKey, "AllowPaths", sResult)
                Call RegCloseKey(hKey)
                If sResult <> "" Then
                    ' Drops the terminating null that QueryValueEx leaves on REG_SZ text, so the
                    ' comparison with "VirtualOnly" below can match.
                    sResult = Mid(sResult, 1, Len(sResult) - 1)
                End If

                If sResult = "VirtualOnly" Then
                    gPathSetting = PATH_SETTINGS.PATH_VIRTUALONLY
                Else
                    gPathSetting = PATH_SETTINGS.PATH_ANY
                End If
            End If

            If gPathSetting = PATH_SETTINGS.PATH_VIRTUALONLY Then
                ' Cannot pass through absolute paths in VirtualOnly mode
                Err.Raise(9030, , "Only virtual directories may be used.")
            Else
                ' If everything is OK, set the NewPath to the InPath and return. Do not do further processing
                ' since the path is most likely an absolute path.
                GetPhysicalPathCLR = InPath
                ' The input is returned as given, with no mapping and, for files, no re-joining of
                ' the file name.
                Exit Function
            End If

        ElseIf Left(DirName, 1) = "/" Or Left(DirName, 2) = "./" Then
            ' A rooted virtual path or one already starting "./" is handed to
            ' ScriptContext.gServer.MapPath as it is.
            NewPath = ScriptContext.gServer.MapPath(DirName)
        Else
            ' Any other relative directory gets "./" in front, so "images/" maps as "./images/"
            ' and an empty DirName maps "./".
            NewPath = ScriptContext.gServer.MapPath("./" & DirName)
        End If
        If Not IsDir Then
            ' The mapped folder is joined back with the file name: "images/logo.gif" becomes the
            ' mapped "./images/" plus "\logo.gif".
            NewPath = NewPath & "\" & FileName
        End If

        GetPhysicalPathCLR = NewPath

    End Function

    ''' <summary>
    ''' Turns a virtual or relative path into a physical one, passes physical paths through unless
    ''' AllowPaths is "VirtualOnly", and raises error 9030 in that mode.
    ''' </summary>
    Public Function GetPhysicalPath(ByRef InPath As String, ByRef IsDir As Boolean) As String
        Dim NewPath As String
        Dim hKey As Integer
        Dim rc As Integer
        Dim Pos As Integer
        Dim Pos1 As Integer
        Dim FileName As String
        Dim DirName As String

        ' With IsDir set, the whole input is the directory and FileName stays empty, so nothing is
        ' appended at the end.
        If IsDir Then
            DirName = InPath
        Else
            Pos = InStrRev(InPath, "/")
            Pos1 = InStrRev(InPath, "\")

            If Pos <> 0 Or Pos1 <> 0 Then
                If Pos > Pos1 Then
                    DirName = Left(InPath, Pos)
                    FileName = Mid(InPath, Pos + 1)
                Else
                    DirName = Left(InPath, Pos1)
                    FileName = Mid(InPath, Pos1 + 1)
                End If
            Else
                DirName = ""
                FileName = InPath
            End If
        End If

        Dim sResult As Object
        ' A path below the site's folder, as MapPath gives it on a system with "/" paths, is physical too,
        ' and so is a drive path that was made full below.
        If Mid(DirName, 2, 2) = ":\" Or Mid(DirName, 2, 2) = ":/" Or Left(DirName, 1) = "\" Or Mid(DirName, 1, 2) = ".." Or InStr(DirName, "/../") _
            Or InStr(DirName & "/", ScriptContext.gRequest.PhysicalApplicationPath) = 1 Or InStr(DirName, ":/") > 0 Then
            ' The setting is read only on the first physical path and then cached in gPathSetting,
            ' so a change in the registry is not seen until the process restarts.
            If gPathSetting = PATH_SETTINGS.PATH_UNKNOWN Then
                rc = RegOpenKeyEx(HKEY_LOCAL_MACHINE, gAFLocation, 0&, KEY_READ, hKey)
                rc = QueryValueEx(hKey, "AllowPaths", sResult)
                Call RegCloseKey(hKey)
                If sResult <> "" Then
                    sResult = Mid(sResult, 1, Len(sResult) - 1)
                End If

                If sResult = "VirtualOnly" Then
                    gPathSetting = PATH_SETTINGS.PATH_VIRTUALONLY
                Else
                    gPathSetting = PATH_SETTINGS.PATH_ANY
                End If
            End If

            ' Raising here leaves gPathSetting cached, so each later physical path raises the same
            ' error without reading the registry again.
            If gPathSetting = PATH_SETTINGS.PATH_VIRTUALONLY Then
                ' Cannot pass through absolute paths in VirtualOnly mode
                Err.Raise(9030, , "Only virtual directories may be used.")
            Else
                ' If everything is OK, set the NewPath to the InPath and return. Do not do further processing
                ' since the path is most likely an absolute path.
                GetPhysicalPath = InPath
                ' Where there are no drives, a drive path is relative to the working folder: made full.
                If Mid(InPath, 2, 1) = ":" Then GetPhysicalPath = System.IO.Path.GetFullPath(Replace(InPath, "\", "/"))
                Exit Function
            End If

        ElseIf Left(DirName, 1) = "/" Or Left(DirName, 2) = "./" Then
            ' The mapped result comes back with "\" separators, onto which the file name is joined
            ' below.
            NewPath = ScriptContext.gServer.MapPath(DirName)
        Else
            NewPath = ScriptContext.gServer.MapPath("./" & DirName)
        End If
        If Not IsDir Then
            NewPath = NewPath & "\" & FileName
        End If

        GetPhysicalPath = NewPath

    End Function


    ''' <summary>
    ''' Uses the same last-separator split as the path functions but returns only the directory
    ''' part, with its trailing separator kept: for "a/b\c.txt" it returns "a/b\", and for "c.txt"
    ''' it returns "".
    ''' </summary>
    Public Function GetDirectoryFromPath(ByRef InPath As String, ByRef IsVDir As Boolean) As String
        Dim Pos As Integer
        Dim Pos1 As Integer
        Dim FileName As String
        Dim DirName As String

        ' When IsVDir is set, the input is returned whole as the directory.
        If IsVDir Then
            DirName = InPath
        Else
            ' Find position of last '/' in InPath string
            Pos = InStrRev(InPath, "/")
            Pos1 = InStrRev(InPath, "\")

            ' If '/' exists, store everything to specified
            ' position in DirName and everything after in FileName.
            ' Otherwise, all we have is one file name.

            If Pos <> 0 Or Pos1 <> 0 Then
                If Pos > Pos1 Then
                    DirName = Left(InPath, Pos)
                    FileName = Mid(InPath, Pos + 1)
                Else
                    DirName = Left(InPath, Pos1)
                    FileName = Mid(InPath, Pos1 + 1)
                End If
            Else
                DirName = ""
                FileName = InPath
            End If
        End If
        GetDirectoryFromPath = DirName
    End Function

    ''' <summary>
    ''' Returns False only when the AllowImpersonation value is exactly "False"; a missing key, a
    ''' missing value or any other text gives True.
    ''' </summary>
    Public Function CheckImpersonate() As Boolean
        Dim hKey As Integer
        Dim sResult As Object
        Dim rc As Integer
        rc = RegOpenKeyEx(HKEY_LOCAL_MACHINE, gAFLocation, 0&, KEY_READ, hKey)
        rc = QueryValueEx(hKey, "AllowImpersonation", sResult)
        Call RegCloseKey(hKey)
        If sResult <> "" Then
            ' Drops the terminating null left by QueryValueEx before the text is compared.
            sResult = Mid(sResult, 1, Len(sResult) - 1)
        End If

        If sResult = "False" Then
            CheckImpersonate = False
        Else
            CheckImpersonate = True
        End If
    End Function


    ' ================================================================
    '   SetModDate
    '   This function creates a handle to the file, then
    '   uses SetFileTime to set the file's modification time to our
    '   date. The API requires the date to be in the micro-soft 64 bit
    '   format called filetime.
    ' ================================================================
    Public Sub SetModDate(ByRef FileName As String, ByRef ModDate As Date)

        ' ModDate is taken as local time, made into a SYSTEMTIME, converted to UTC through a
        ' FILETIME, and written to an existing file.
        Dim hFile As Integer
        Dim RetVal As Integer
        Dim sBuffer As String
        Dim Error_Num As Integer
        Dim vbNullChar As String
        Dim UTCTime As FILETIME
        Dim LocalTime As FILETIME
        Dim SysTime As SYSTEMTIME

        SysTime.wYear = Year(ModDate)
        SysTime.wMonth = Month(ModDate)
        SysTime.wDay = Microsoft.VisualBasic.DateAndTime.Day(ModDate)
        ' Weekday counts Sunday as 1, while SYSTEMTIME counts Sunday as 0, so one is subtracted.
        SysTime.wDayOfWeek = Microsoft.VisualBasic.DateAndTime.Weekday(ModDate) - 1
        SysTime.wHour = Hour(ModDate)
        SysTime.wMinute = Minute(ModDate)
        SysTime.wSecond = Second(ModDate)
        SysTime.wMilliseconds = 0

        RetVal = SystemTimeToFileTime(SysTime, LocalTime)

        ' Done before the file is opened, so a conversion is always made even when opening then
        ' fails.
        Call LocalFileTimeToFileTime(LocalTime, UTCTime)

        ' OPEN_EXISTING means a missing file fails here instead of being created, and the share
        ' flags let other readers and writers keep the file open.
        hFile = CreateFile(FileName, GENERIC_WRITE, FILE_SHARE_READ Or FILE_SHARE_WRITE, 0, OPEN_EXISTING, 0, 0)

        If hFile = INVALID_HANDLE_VALUE Then
            Error_Num = Err.LastDllError
            vbNullChar = Chr(0)
            sBuffer = New String(Chr(0), 256)
            RetVal = FormatMessage(FORMAT_MESSAGE_FROM_SYSTEM Or FORMAT_MESSAGE_IGNORE_INSERTS, 0, Error_Num, 0, sBuffer, 255, 0)
            ' The buffer starts as 256 nulls, so cutting at the first null keeps only the message
            ' text; an empty message yields "".
            sBuffer = Left(sBuffer, InStr(sBuffer, vbNullChar) - 1)

            ' The raised error number is the Win32 code itself and the description is the system
            ' message, so callers see the native reason for the failure.
            Err.Raise(Error_Num, , sBuffer)
        End If

        ' Creation, last-access and last-write times are all set to the same UTC value.
        Call SetFileTime(hFile, UTCTime, UTCTime, UTCTime)
        Call CloseHandle(hFile)

    End Sub

    '========================================================
    'Get the UTC or GMT time.
    '========================================================
    Public Function GetUTCTime(ByRef LocalDate As Date) As Date
        ' Date to SYSTEMTIME to FILETIME, then from local to UTC, then back through SYSTEMTIME to
        ' a Date; the result is the same clock time shifted by the local offset.
        Dim FTime As FILETIME, LocalTime As FILETIME
        Dim GMTSystem As SYSTEMTIME
        Dim GMTDate As Date

        ' GMTSystem is freshly declared, so its milliseconds and weekday stay 0 because
        ' DateToSystemTime does not set them.
        Call DateToSystemTime(LocalDate, GMTSystem)

        Call SystemTimeToFileTime(GMTSystem, FTime)

        Call LocalFileTimeToFileTime(FTime, LocalTime)

        Call FileTimeToSystemTime(LocalTime, GMTSystem)

        Call SystemTimeToDate(GMTSystem, GMTDate)

        GetUTCTime = GMTDate

    End Function


    '========================================================
    'Convert server time to GMT time
    '========================================================
    Public Function ConvertToGMT(ByRef LocalTime As Date) As String
        ' Runs the same local-to-UTC chain as GetUTCTime, then formats the result as text instead
        ' of returning a Date.
        Dim FTime As FILETIME, LocalFTime As FILETIME
        Dim GMTSystem As SYSTEMTIME
        Dim GMTDate As Date

        Call DateToSystemTime(LocalTime, GMTSystem)

        Call SystemTimeToFileTime(GMTSystem, FTime)

        Call LocalFileTimeToFileTime(FTime, LocalFTime)

        Call FileTimeToSystemTime(LocalFTime, GMTSystem)

        Call SystemTimeToDate(GMTSystem, GMTDate)

        ' Builds the "ddd, dd MMM yyyy HH:mm:ss GMT" form used by HTTP date headers; HH gives a
        ' 24-hour clock.
        ConvertToGMT = Format(GMTDate, "ddd") & ", " & Format(GMTDate, "dd MMM yyyy") & " " & Format(GMTDate, "HH:mm:ss") & " GMT"

    End Function


    ''' <summary>
    ''' Copies only the date and clock fields; wDayOfWeek and wMilliseconds keep whatever the
    ''' caller's structure held.
    ''' </summary>
    Private Sub DateToSystemTime(ByVal the_date As Date, ByRef system_time As SYSTEMTIME)
        With system_time
            .wYear = Year(the_date)
            .wMonth = Month(the_date)
            .wDay = Microsoft.VisualBasic.DateAndTime.Day(the_date)
            .wHour = Hour(the_date)
            .wMinute = Minute(the_date)
            .wSecond = Second(the_date)
        End With
    End Sub

    Private Sub SystemTimeToDate(ByRef system_time As SYSTEMTIME, ByRef the_date As Date)
        ' Milliseconds and the weekday are ignored, so the Date is whole-second precise, and an
        ' out-of-range field makes the Date constructor throw.
        the_date = New Date(system_time.wYear, system_time.wMonth, system_time.wDay, system_time.wHour, system_time.wMinute, system_time.wSecond)
    End Sub
End Module
