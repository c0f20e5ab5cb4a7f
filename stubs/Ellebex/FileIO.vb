' Stand-in for the maker's FileIO COM component (Windows file security, logons and temp names),
' which does not exist off Windows. Access entries are kept per full path in this process only.
Imports System.Collections.Generic
Imports System.IO
Imports Mono.Unix

Public Enum AF_ACCESS_MODE
    AF_SET_ACCESS = 2
End Enum

''' <summary>One access entry of a path: the mask carries the generic (inheritance) bits too.</summary>
Public Class AccessEntry
    Public TrusteeName As String
    Public AccessMask As Integer
    Public TrusteeType As Integer
End Class

Public Class FileIO

    ' ACE.Inheritance writes the generic bits with this mode.
    Private Const SET_INHERITANCE As Integer = 9
    Private Const GENERIC_BITS As Integer = &HF0000000
    Private Shared ReadOnly Entries As New Dictionary(Of String, List(Of AccessEntry))

    Public Function GetTempFileName(ByVal Path As String, ByVal Prefix As String) As String
        ' The path as this machine writes it: Mono makes no folder from a "\" path.
        Path = Path.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
        If Not Path.EndsWith(System.IO.Path.DirectorySeparatorChar) Then Path = Path & System.IO.Path.DirectorySeparatorChar
        Dim rnd As New Random()
        Do
            Dim sName As String = Path & Prefix & Hex(rnd.Next(1, &HFFFF)) & ".tmp"
            Try
                Using New FileStream(sName, FileMode.CreateNew)
                End Using
                ' The Windows call's buffer ends with the terminating null.
                Return sName & Chr(0)
            Catch ex As IOException When System.IO.File.Exists(sName)
            End Try
        Loop
    End Function

    Private Shared Function Key(ByVal FileName As String) As String
        Return System.IO.Path.GetFullPath(FileName.Replace("\", "/")).TrimEnd("/"c)
    End Function

    Private Function Find(ByVal FileName As String, ByVal TrusteeName As String, ByVal bCreate As Boolean) As AccessEntry
        Dim list As List(Of AccessEntry) = Nothing
        If Not Entries.TryGetValue(Key(FileName), list) Then
            list = New List(Of AccessEntry)
            Entries(Key(FileName)) = list
        End If
        Dim e As AccessEntry = list.Find(Function(x) String.Equals(x.TrusteeName, TrusteeName, StringComparison.OrdinalIgnoreCase))
        If e Is Nothing And bCreate Then
            e = New AccessEntry With {.TrusteeName = TrusteeName, .TrusteeType = TrusteeTypeOf(TrusteeName)}
            list.Add(e)
        End If
        Return e
    End Function

    ' 1 for a local user, 2 for a local group, 0 when neither is known here.
    Private Shared Function TrusteeTypeOf(ByVal TrusteeName As String) As Integer
        Try
            Dim u As New UnixUserInfo(TrusteeName)
            Return 1
        Catch ex As ArgumentException
        End Try
        Try
            Dim g As New UnixGroupInfo(TrusteeName)
            Return 2
        Catch ex As ArgumentException
        End Try
        Return 0
    End Function

    Public Sub SetAccess(ByVal FileName As String, ByVal TrusteeName As String, ByVal AccessMask As Integer, ByVal Mode As Integer)
        SyncLock Entries
            Dim e As AccessEntry = Find(FileName, TrusteeName, True)
            If Mode = SET_INHERITANCE Then
                e.AccessMask = (e.AccessMask And Not GENERIC_BITS) Or (AccessMask And GENERIC_BITS)
            Else
                e.AccessMask = (e.AccessMask And GENERIC_BITS) Or (AccessMask And Not GENERIC_BITS)
            End If
        End SyncLock
    End Sub

    ' A deny of everything leaves the trustee no permission bits.
    Public Sub DenyAccess(ByVal FileName As String, ByVal TrusteeName As String)
        SyncLock Entries
            Dim e As AccessEntry = Find(FileName, TrusteeName, True)
            e.AccessMask = e.AccessMask And GENERIC_BITS
        End SyncLock
    End Sub

    Public Sub RevokeAccess(ByVal FileName As String, ByVal TrusteeName As String)
        SyncLock Entries
            Dim e As AccessEntry = Find(FileName, TrusteeName, False)
            If Not e Is Nothing Then Entries(Key(FileName)).Remove(e)
        End SyncLock
    End Sub

    Public Function GetAccess(ByVal FileName As String) As AccessEntry()
        SyncLock Entries
            Dim list As List(Of AccessEntry) = Nothing
            If Not Entries.TryGetValue(Key(FileName), list) Then Return New AccessEntry() {}
            Return list.ToArray()
        End SyncLock
    End Function

    ' A logon is a sign-in service: this switches the process's effective user to the local
    ' account. The password cannot be checked here and is not used.
    Public Sub Impersonate(ByVal Domain As String, ByVal User As String, ByVal Password As String, ByVal LoginType As Integer)
        Dim u As UnixUserInfo
        Try
            u = New UnixUserInfo(User)
        Catch ex As ArgumentException
            Throw New UnauthorizedAccessException("Logon failure: unknown user name " & User)
        End Try
        If Native.Syscall.seteuid(CUInt(u.UserId)) <> 0 Then Throw New UnauthorizedAccessException("Logon failure: " & Native.Stdlib.GetLastError().ToString())
    End Sub

    Public Sub EndImpersonate()
        Native.Syscall.seteuid(Native.Syscall.getuid())
    End Sub
End Class
