''' <summary>
''' Holds one access entry for a trustee on a file or directory, and converts between its own
''' permission and inheritance flags and Windows access-mask bits. Friend setters fill in the file
''' name, trustee name, trustee type and directory flag. While the load-in-progress flag is set, the
''' Permissions and Inheritance setters only store the value. Once that flag is cleared, each
''' assignment first sends the converted mask through Ellebex.FileIO and keeps the new value only if
''' that call does not raise. Errors are raised again, with negative numbers cut down to their low
''' 16 bits.
''' </summary>
<System.Runtime.InteropServices.ProgId("ACE_NET.ACE")> _
Public Class ACE
	Private mvarTrusteeName As String 'local copy
	Private mvarFileName As String 'local copy

	''' <summary>
	''' When True, the property setters skip every FileIO call, so the values filled in while
	''' loading are not written back to the file.
	''' </summary>
	Private mvarLoadInProgress As Boolean
	Private mvarPermissions As AF_PERMISSIONS 'local copy
	Private mvarInheritance As AF_INHERITS 'local copy
	Private mvarTrusteeType As AF_TRUSTEETYPE 'local copy

	''' <summary>
	''' Only directories push Inheritance changes to FileIO; for plain files the value is just
	''' stored.
	''' </summary>
	Private mvarIsDir As Boolean

	Public Enum AF_INHERITS
		AF_INHERIT_NONE = &H0
		AF_INHERIT_ALL = &H1
		AF_INHERIT_EXECUTE = &H2
		AF_INHERIT_WRITE = &H4
		AF_INHERIT_READ = &H8
	End Enum

	Private Enum NT_GENERIC
		NT_GENERIC_ALL = &H10000000
		NT_GENERIC_EXECUTE = &H20000000
		NT_GENERIC_WRITE = &H40000000
		NT_GENERIC_READ = &H80000000
	End Enum

	Private Enum NT_PERMISSIONS
		NT_SA_READ = &H120089
		NT_SA_WRITE = &H120116
		NT_SA_EXECUTE = &H1200A0
		NT_SA_DELETE = &H10000
		NT_SA_CPERM = &H40000
		NT_SA_TOWNER = &H80000
		NT_FULLACCESS = &H1F01FF
	End Enum

	Public Enum NT_ACCESS_MODE
		NT_ALLOW = 2
		NT_DENY = 3
	End Enum

	Public Enum AF_ACCESSMODE
		AF_NOT_USED_ACCESS = 0
		AF_GRANT_ACCESS = 1
		AF_SET_ACCESS = 2
		AF_DENY_ACCESS = 3
		AF_REVOKE_ACCESS = 4
		AF_SET_AUDIT_SUCCESS = 5
		AF_SET_AUDIT_FAILURE = 6
	End Enum

	Public Enum AF_PERMISSIONS
		AF_PERMIT_NONE = &H0
		AF_PERMIT_READ = &H1
		AF_PERMIT_WRITE = &H2
		AF_PERMIT_EXECUTE = &H4
		AF_PERMIT_DELETE = &H8
		AF_PERMIT_CHANGEPERMISSIONS = &H10
		AF_PERMIT_CHANGEOWNER = &H20
		AF_PERMIT_FULLCONTROL = &H3F
	End Enum

	Public Enum AF_TRUSTEETYPE
		AF_TRUSTEE_IS_UNKNOWN = 0
		AF_TRUSTEE_IS_USER = 1
		AF_TRUSTEE_IS_GROUP = 2
	End Enum

	''' <summary>
	''' The full-access mask is tested first and wins outright; otherwise each composite mask adds a
	''' flag only if all of its bits are present. Example: &amp;H130089 (read plus delete) gives
	''' READ Or DELETE = 9.
	''' </summary>
	Friend Function NTPermissionsToAF(ByRef lNTPerm As Integer) As AF_PERMISSIONS
		Dim nRtn As AF_PERMISSIONS

		nRtn = AF_PERMISSIONS.AF_PERMIT_NONE

		' The full mask also contains every partial mask, so this check must come before them or a
		' full mask would come out as a sum of partial flags instead of FULLCONTROL.
		If (lNTPerm And NT_PERMISSIONS.NT_FULLACCESS) = NT_PERMISSIONS.NT_FULLACCESS Then
			nRtn = AF_PERMISSIONS.AF_PERMIT_FULLCONTROL
		Else
			If (lNTPerm And NT_PERMISSIONS.NT_SA_READ) = NT_PERMISSIONS.NT_SA_READ Then
				nRtn = nRtn Or AF_PERMISSIONS.AF_PERMIT_READ
			End If

			If (lNTPerm And NT_PERMISSIONS.NT_SA_WRITE) = NT_PERMISSIONS.NT_SA_WRITE Then
				nRtn = nRtn Or AF_PERMISSIONS.AF_PERMIT_WRITE
			End If

			If (lNTPerm And NT_PERMISSIONS.NT_SA_EXECUTE) = NT_PERMISSIONS.NT_SA_EXECUTE Then
				nRtn = nRtn Or AF_PERMISSIONS.AF_PERMIT_EXECUTE
			End If

			If (lNTPerm And NT_PERMISSIONS.NT_SA_DELETE) = NT_PERMISSIONS.NT_SA_DELETE Then
				nRtn = nRtn Or AF_PERMISSIONS.AF_PERMIT_DELETE
			End If

			If (lNTPerm And NT_PERMISSIONS.NT_SA_TOWNER) = NT_PERMISSIONS.NT_SA_TOWNER Then
				nRtn = nRtn Or AF_PERMISSIONS.AF_PERMIT_CHANGEOWNER
			End If

			If (lNTPerm And NT_PERMISSIONS.NT_SA_CPERM) = NT_PERMISSIONS.NT_SA_CPERM Then
				nRtn = nRtn Or AF_PERMISSIONS.AF_PERMIT_CHANGEPERMISSIONS
			End If
		End If

		Return nRtn
	End Function

	''' <summary>
	''' This is the reverse of NTPermissionsToAF. Example: READ Or WRITE (3) gives &amp;H120089 Or
	''' &amp;H120116 = &amp;H12019F; FULLCONTROL (&amp;H3F) short-circuits to the full-access mask.
	''' </summary>
	Private Function AFPermissionsToNT(ByRef lAFTPerm As AF_PERMISSIONS) As Integer
		Dim nRtn As Integer

		nRtn = 0

		If (lAFTPerm And AF_PERMISSIONS.AF_PERMIT_FULLCONTROL) = AF_PERMISSIONS.AF_PERMIT_FULLCONTROL Then
			nRtn = NT_PERMISSIONS.NT_FULLACCESS
		Else
			If (lAFTPerm And AF_PERMISSIONS.AF_PERMIT_READ) = AF_PERMISSIONS.AF_PERMIT_READ Then
				nRtn = nRtn Or NT_PERMISSIONS.NT_SA_READ
			End If

			If (lAFTPerm And AF_PERMISSIONS.AF_PERMIT_WRITE) = AF_PERMISSIONS.AF_PERMIT_WRITE Then
				nRtn = nRtn Or NT_PERMISSIONS.NT_SA_WRITE
			End If

			If (lAFTPerm And AF_PERMISSIONS.AF_PERMIT_EXECUTE) = AF_PERMISSIONS.AF_PERMIT_EXECUTE Then
				nRtn = nRtn Or NT_PERMISSIONS.NT_SA_EXECUTE
			End If

			If (lAFTPerm And AF_PERMISSIONS.AF_PERMIT_DELETE) = AF_PERMISSIONS.AF_PERMIT_DELETE Then
				nRtn = nRtn Or NT_PERMISSIONS.NT_SA_DELETE
			End If

			If (lAFTPerm And AF_PERMISSIONS.AF_PERMIT_CHANGEOWNER) = AF_PERMISSIONS.AF_PERMIT_CHANGEOWNER Then
				nRtn = nRtn Or NT_PERMISSIONS.NT_SA_TOWNER
			End If

			If (lAFTPerm And AF_PERMISSIONS.AF_PERMIT_CHANGEPERMISSIONS) = AF_PERMISSIONS.AF_PERMIT_CHANGEPERMISSIONS Then
				nRtn = nRtn Or NT_PERMISSIONS.NT_SA_CPERM
			End If
		End If
		Return nRtn
	End Function

	''' <summary>
	''' Maps the generic-right bits to inheritance flags, and the all bit wins over the others. A
	''' mask with only the execute and read bits gives EXECUTE Or READ = 10.
	''' </summary>
	Friend Function NTInheritanceToAF(ByRef lNTPerm As Integer) As AF_INHERITS
		Dim nRtn As AF_INHERITS

		nRtn = AF_INHERITS.AF_INHERIT_NONE

		If (lNTPerm And NT_GENERIC.NT_GENERIC_ALL) = NT_GENERIC.NT_GENERIC_ALL Then
			nRtn = AF_INHERITS.AF_INHERIT_ALL
		Else
			If (lNTPerm And NT_GENERIC.NT_GENERIC_EXECUTE) = NT_GENERIC.NT_GENERIC_EXECUTE Then
				nRtn = nRtn Or AF_INHERITS.AF_INHERIT_EXECUTE
			End If

			If (lNTPerm And NT_GENERIC.NT_GENERIC_WRITE) = NT_GENERIC.NT_GENERIC_WRITE Then
				nRtn = nRtn Or AF_INHERITS.AF_INHERIT_WRITE
			End If

			If (lNTPerm And NT_GENERIC.NT_GENERIC_READ) = NT_GENERIC.NT_GENERIC_READ Then
				nRtn = nRtn Or AF_INHERITS.AF_INHERIT_READ
			End If
		End If

		Return nRtn
	End Function

	''' <summary>
	''' This is the reverse of NTInheritanceToAF; it returns 0 for AF_INHERIT_NONE.
	''' </summary>
	Private Function AFInheritanceToNT(ByRef lAFTPerm As AF_INHERITS) As Integer
		Dim nRtn As Integer

		nRtn = 0

		If (lAFTPerm And AF_INHERITS.AF_INHERIT_ALL) = AF_INHERITS.AF_INHERIT_ALL Then
			nRtn = NT_GENERIC.NT_GENERIC_ALL
		Else
			If (lAFTPerm And AF_INHERITS.AF_INHERIT_EXECUTE) = AF_INHERITS.AF_INHERIT_EXECUTE Then
				nRtn = nRtn Or NT_GENERIC.NT_GENERIC_EXECUTE
			End If

			If (lAFTPerm And AF_INHERITS.AF_INHERIT_WRITE) = AF_INHERITS.AF_INHERIT_WRITE Then
				nRtn = nRtn Or NT_GENERIC.NT_GENERIC_WRITE
			End If

			If (lAFTPerm And AF_INHERITS.AF_INHERIT_READ) = AF_INHERITS.AF_INHERIT_READ Then
				nRtn = nRtn Or NT_GENERIC.NT_GENERIC_READ
			End If
		End If

		Return nRtn
	End Function

	''' <summary>
	''' The loader sets this True before it assigns Permissions and Inheritance, and must clear it
	''' afterwards for later assignments to take effect on disk.
	''' </summary>
	Friend Sub fSetLoadInProgress(ByRef LoadInProgress As Boolean)
		mvarLoadInProgress = LoadInProgress
	End Sub

	Friend Sub fSetIsDir(ByVal vData As Boolean)
		mvarIsDir = vData
	End Sub

	Friend Sub fSetFileName(ByVal vData As String)
		mvarFileName = vData
	End Sub

	Friend Sub fSetTrusteeName(ByVal vData As String)
		mvarTrusteeName = vData
	End Sub

	Public ReadOnly Property TrusteeName() As String
		Get
			TrusteeName = mvarTrusteeName
		End Get
	End Property

	Public ReadOnly Property TrusteeType() As AF_TRUSTEETYPE
		Get
			TrusteeType = mvarTrusteeType
		End Get
	End Property

	Public Property Inheritance() As ActiveFile.ACE.AF_INHERITS
		Get
			Inheritance = mvarInheritance
		End Get
		Set(ByVal Value As ActiveFile.ACE.AF_INHERITS)
            On Error GoTo ErrHandler

            Dim fio As New Ellebex.FileIO

            ' Both conditions are needed: during loading, or for a non-directory, the setter only
            ' records the value.
            If Not mvarLoadInProgress And mvarIsDir Then
                fio.SetAccess(mvarFileName, mvarTrusteeName, AFInheritanceToNT(Value), 9)
            End If

            ' This runs only after SetAccess returns, because an error jumps to ErrHandler, so a
            ' failed write leaves the previous value in place.
            mvarInheritance = Value

            Exit Property

ErrHandler:
            Dim ErrorNumber As Integer
            Dim ErrorDescription As String

            ErrorNumber = Err.Number
            ' Negative numbers from failed calls are masked to their low 16 bits; for example
            ' &H80070005 becomes 5.
            If ErrorNumber < 0 Then
                ErrorNumber = ErrorNumber And 65535
            End If
            ErrorDescription = Err.Description

            ' The handler is turned off first so that Err.Raise goes out to the caller instead of
            ' jumping back into this handler.
            On Error GoTo 0
            Err.Raise(ErrorNumber, , ErrorDescription)
		End Set
	End Property

	Public Property Permissions() As ActiveFile.ACE.AF_PERMISSIONS
		Get
			Permissions = mvarPermissions
		End Get
		Set(ByVal Value As ActiveFile.ACE.AF_PERMISSIONS)
            On Error GoTo ErrHandler

            Dim fio As New Ellebex.FileIO

            If Not mvarLoadInProgress Then
                ' No permissions is not sent as an empty mask; it is sent as a DenyAccess call for
                ' the trustee.
                If Value = AF_PERMISSIONS.AF_PERMIT_NONE Then
                    fio.DenyAccess(mvarFileName, mvarTrusteeName)
                Else
                    fio.SetAccess(mvarFileName, mvarTrusteeName, AFPermissionsToNT(Value), Ellebex.AF_ACCESS_MODE.AF_SET_ACCESS)
                End If
            End If

            ' As in Inheritance, this is skipped when FileIO raises, so the stored permissions
            ' still match what was last applied without error.
            mvarPermissions = Value

            Exit Property

ErrHandler:
            Dim ErrorNumber As Integer
            Dim ErrorDescription As String

            ErrorNumber = Err.Number
            If ErrorNumber < 0 Then
                ErrorNumber = ErrorNumber And 65535
            End If
            ErrorDescription = Err.Description

            On Error GoTo 0
            Err.Raise(ErrorNumber, , ErrorDescription)
		End Set
	End Property

	Friend Sub fSetTrusteeType(ByVal vData As AF_TRUSTEETYPE)
		mvarTrusteeType = vData
	End Sub


	''' <summary>
	''' Passes the scripting context on to CheckExpire for each page that uses the object.
	''' </summary>
	Public Function OnStartPage(ByRef myScriptingContext As Object) As Object
		Call CheckExpire(myScriptingContext)
	End Function
End Class
