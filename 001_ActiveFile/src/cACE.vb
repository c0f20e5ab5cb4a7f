' Holds the access entries of one file or folder as ACE objects keyed by trustee name, and keeps
' them in step with the file system. fLoad binds the collection to a path and an owner object and
' fills it from FileIO.GetAccess while mvarLoadInProgress is set, so adds made during the load
' skip the owner's fResetACEs call. Outside a load, Add tells the owner to reset its entries.
' Remove first revokes the trustee's access on disk through FileIO, then drops the entry and
' resets the owner.
Imports System.Runtime.InteropServices
Imports Ellebex

<ProgId("cACE_NET.cACE")> _
Public Class cACE : Implements IEnumerable

    'local variable to hold collection
    Private mCol As Collection
    Private mvarFileName As String
    Private mvarLoadInProgress As Boolean
    Private mvarIsDir As Boolean
    Private mvarDirObj As Directory
    Private mvarFileObj As File

    ''' <summary>
    ''' Probes the keyed item and treats any error, including a missing key, as absent; no error is
    ''' raised to the caller.
    ''' </summary>
    Public Function Exists(ByRef UserName As Object) As Boolean
        On Error Resume Next
        Dim sTestBuff As String
        Dim iResult As Integer
        sTestBuff = mCol.Item(UserName).TrusteeName
        iResult = Err.Number
        On Error GoTo 0
        If iResult <> 0 Then
            Exists = False
            Exit Function
        End If
        Exists = True
    End Function

    Friend Sub fSetFileName(ByRef FileName As String)
        mvarFileName = FileName
    End Sub

    Friend Sub fSetIsDir(ByRef bDir As Boolean)
        mvarIsDir = bDir
    End Sub

    Friend Sub fSetDirObj(ByRef DirObj As Object)
        mvarDirObj = DirObj
    End Sub

    Friend Sub fSetFileObj(ByRef FileObj As Object)
        mvarFileObj = FileObj
    End Sub

    Friend Sub fSetLoadInProgress(ByRef LoadInProgress As Boolean)
        mvarLoadInProgress = LoadInProgress
    End Sub

    ''' <summary>
    ''' Binds the collection to its file or folder and owner, and fills it with the entries that
    ''' FileIO reports for that path, without writing back.
    ''' </summary>
    Friend Sub fLoad(ByVal FileName As String, ByVal bDir As Boolean, ByVal Owner As Object)
        Dim oConvert As New ACE
        Dim oEntry As AccessEntry
        fSetFileName(FileName)
        fSetIsDir(bDir)
        If bDir Then fSetDirObj(Owner) Else fSetFileObj(Owner)
        ' While the flag is set, Add passes it to each new ACE and skips the owner reset. It is
        ' cleared only after the loop, so if GetAccess or Add raises, the flag stays set.
        fSetLoadInProgress(True)
        For Each oEntry In New FileIO().GetAccess(mvarFileName)
            ' Add returns the new ACE, so the trustee type read from disk overwrites the
            ' AF_TRUSTEE_IS_UNKNOWN that Add assigns. The access mask is converted twice, once
            ' into permissions and once into inheritance.
            Add(oEntry.TrusteeName, oConvert.NTPermissionsToAF(oEntry.AccessMask), oConvert.NTInheritanceToAF(oEntry.AccessMask)).fSetTrusteeType(oEntry.TrusteeType)
        Next
        fSetLoadInProgress(False)
    End Sub

    ''' <summary>
    ''' The entry is keyed by trustee name, so a second Add for the same trustee raises the
    ''' Collection's duplicate-key error before any property is set. The ACE receives the current
    ''' load flag before Inheritance and Permissions are assigned, and the flag is reset to False
    ''' only afterwards. An omitted inheritance becomes AF_INHERIT_ALL for a folder and
    ''' AF_INHERIT_NONE for a file. Outside a load, the owner set by fLoad or by
    ''' fSetDirObj/fSetFileObj must exist, because its fResetACEs is called.
    ''' </summary>
    Public Function Add(ByRef TrusteeName As String, ByRef Permissions As ACE.AF_PERMISSIONS, Optional ByRef Inheritance As Object = Nothing) As ACE
        Dim NewACE As New ACE
        NewACE.fSetLoadInProgress(mvarLoadInProgress)
        mCol.Add(NewACE, TrusteeName)
        NewACE.fSetTrusteeName(TrusteeName)
        NewACE.fSetTrusteeType(ACE.AF_TRUSTEETYPE.AF_TRUSTEE_IS_UNKNOWN)
        NewACE.fSetFileName(mvarFileName)
        NewACE.fSetIsDir(mvarIsDir)
        If IsNothing(Inheritance) = True Then
            If mvarIsDir Then
                NewACE.Inheritance = ACE.AF_INHERITS.AF_INHERIT_ALL
            Else
                NewACE.Inheritance = ACE.AF_INHERITS.AF_INHERIT_NONE
            End If
        Else
            NewACE.Inheritance = Inheritance
        End If
        NewACE.Permissions = Permissions
        If mvarLoadInProgress = False Then
            If mvarIsDir Then
                mvarDirObj.fResetACEs()
            Else
                mvarFileObj.fResetACEs()
            End If
        End If
        NewACE.fSetLoadInProgress(False)
        Add = NewACE
    End Function

    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As ACE
        Get
            Item = mCol.Item(vntIndexKey)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        GetEnumerator = mCol.GetEnumerator
    End Function

    ''' <summary>
    ''' Outside a load, access is revoked on disk before the entry leaves the collection; if
    ''' RevokeAccess raises, the handler re-raises and the entry stays. Negative error numbers are
    ''' cut to their low 16 bits, as in Add's callers.
    ''' </summary>
    Public Sub Remove(ByRef vntIndexKey As Object)
        Dim iError As Integer
        Dim sDescription As String
        Dim ThisACE As ACE
        Dim fio As New FileIO
        On Error GoTo vbErrHandler
        ThisACE = mCol.Item(vntIndexKey)
        If mvarLoadInProgress = False Then
            fio.RevokeAccess(mvarFileName, ThisACE.TrusteeName)
        End If
        mCol.Remove(vntIndexKey)
        ' Outside a load the owner is told to reset its entries, as in Add.
        If mvarLoadInProgress = False Then
            If mvarIsDir = True Then
                mvarDirObj.fResetACEs()
            Else
                mvarFileObj.fResetACEs()
            End If
        End If
        Exit Sub
vbErrHandler:   ' Error-handling routines.
        iError = Err.Number
        If iError < 0 Then iError = iError And &HFFFF
        sDescription = Err.Description
        On Error GoTo 0
        Err.Raise(iError, , sDescription)
    End Sub

#Region "Class Events"
    Private Sub Class_Initialize()
        'creates the collection when this class is created
        mCol = New Collection
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    Private Sub Class_Terminate()
        'destroys collection when this class is terminated
        mCol = Nothing
    End Sub
#End Region

    Public Function OnStartPage(ByRef myScriptingContext) As Object
        Expire.CheckExpire(myScriptingContext)
    End Function
End Class
