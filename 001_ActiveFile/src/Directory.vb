' Wraps one folder on disk for script callers. It keeps the caller's path, `mvarPath`, and a
' mapped physical path, `mvarPhysicalName`, which always ends in "\" after any setter or create
' call. `List` fills a `cFiles` collection with one `File` per name that matches `Mask`, sorting
' it when `SortOrder` asks. ACL entries are loaded lazily into `cACE`. Each call that changes the
' wrapped folder (`Path`, `Create`, `CreateTemp`, `Rename_Renamed`, `Delete`) puts in a new `cACE`
' and clears `mvarACEsInited`, so the next `ACEs` read loads again. Most public methods trap
' errors and re-raise them with the same number and description.
Option Explicit On

<System.Runtime.InteropServices.ProgIdAttribute("Directory_NET.Directory")> Public Class Directory

	''' <summary>
	''' Caller-facing path. It keeps the caller's separator style and ends in "\" or "/".
	''' </summary>
	Private mvarPath As String
	Private mvarFiles As cFiles
	''' <summary>
	''' True once `List` has completed. The `files` getter lists the folder on first read when this
	''' is False.
	''' </summary>
	Private mvarInited As Boolean
	''' <summary>
	''' Handle from `TraceLogOpen`. `List` passes it to each `File` it creates.
	''' </summary>
	Private mvarTraceHandle As Short
	Private mvarMask As String
	Private mvarTraceFile As File
    Private mvarSortOrder As AF_SORT_TYPE
	Private mvarPhysicalName As String
	Private mvarAttributes As Integer
	Private mvarOwner As String
	Private mvarOwnerInitialized As Boolean

	''' <summary>
	''' False means `mvarACEs` has not been loaded for the current folder. The `ACEs` getter loads
	''' it once and sets this.
	''' </summary>
	Private mvarACEsInited As Boolean
	Private mvarACEs As cACE

	Public ReadOnly Property ACEs() As cACE
		Get
			' Lazy load. Each of `Path`, `Refresh` and the create, rename and delete methods puts
			' in a new `cACE` and clears the flag, so the next read here loads the entries of the
			' folder that is current at that point.
			If Not mvarACEsInited Then
				mvarACEs.fLoad(mvarPhysicalName, True, Me)
				mvarACEsInited = True
			End If
			ACEs = mvarACEs
		End Get
	End Property

	''' <summary>
	''' Empties the cached entries in place by removing item 1 until `Count` is zero. This runs
	''' between the two `fSetLoadInProgress` calls. The flag is cleared first, so the next `ACEs`
	''' read loads again.
	''' </summary>
	Friend Sub fResetACEs()
		mvarACEsInited = False
		mvarACEs.fSetLoadInProgress(True)
		While mvarACEs.Count
			mvarACEs.Remove(1)
		End While
		mvarACEs.fSetLoadInProgress(False)
	End Sub

	Public Property Attributes() As Integer
		Get
			mvarAttributes = CInt(GetAttr(mvarPhysicalName))
			Attributes = mvarAttributes
		End Get
		Set(ByVal Value As Integer)
			' `GetAttr` on a folder includes the Directory bit. It is masked out here so a value
			' read from the getter can be written straight back. The cached field keeps the
			' unmasked value.
			SetAttr(mvarPhysicalName, Value And Not (FileAttribute.Directory))
			mvarAttributes = Value
		End Set
	End Property

    Public Enum AF_SORT_TYPE
        AF_SORT_NAME = 0
        AF_SORT_SIZE = AF_SORT_NAME + 1
        AF_SORT_MODIFIED = AF_SORT_SIZE + 1
        AF_SORT_EXTENSION = AF_SORT_MODIFIED + 1
        AF_SORT_FILETYPE = AF_SORT_EXTENSION + 1
        AF_SORT_MIMETYPE = AF_SORT_FILETYPE + 1
        AF_SORT_NONE = AF_SORT_MIMETYPE + 1
    End Enum

	Public Property Mask() As String
		Get
			Mask = mvarMask
		End Get
		Set(ByVal Value As String)
			mvarMask = Value
		End Set
	End Property

	Public Property files() As cFiles
		Get
			If Not mvarInited Then
				List()
			End If
			files = mvarFiles
		End Get
		Set(ByVal Value As cFiles)
			'Can't set collection, give an error
			Dim msg As String
			msg = "Directory.SetFiles - The Files Collection is readonly."
			' Any assignment to `files` fails with error 9004. The collection can only be rebuilt
			' through `List`.
			Err.Raise(9004,  , msg)
		End Set
	End Property

	Public Property Path() As String
		Get
			Path = mvarPath
		End Get

		'Set (Assign) the value.
		Set(ByVal strPath As String)
			' The physical name is mapped from the raw argument before any separator is appended
			' to `mvarPath`. For example, "/docs" becomes "/docs/" and "C:\data" becomes
			' "C:\data\".
			mvarPhysicalName = Win32.GetPhysicalPath(strPath, True)
			If Not (Right(strPath, 1) = "\" Or Right(strPath, 1) = "/") Then
				If Left(strPath, 1) = "/" Then
					mvarPath = strPath & "/"
				Else
					mvarPath = strPath & "\"
				End If
			Else
				mvarPath = strPath
			End If
			If Right(mvarPhysicalName, 1) <> "\" Then
				mvarPhysicalName = mvarPhysicalName & "\"
			End If

			' Changing the folder empties a listed collection and clears the flags. The next
			' `files` or `ACEs` read then reflects the new folder.
			If mvarInited Then
				While (mvarFiles.Count <> 0)
					mvarFiles.Remove(1)
				End While
			End If
			mvarInited = False
			mvarACEs = New cACE
			mvarACEsInited = False
		End Set
	End Property

	' Value to be used as string in active-server-pages
	Public Property SortOrder() As Object
		Get
			SortOrder = mvarSortOrder
		End Get
		Set(ByVal Value As Object)
			' The value comes in as `Object` for script callers and is converted to the enum. The
			' folder is listed again at once in the new order.
			mvarSortOrder = CType(Value, AF_SORT_TYPE)
			List()
		End Set
	End Property

	Public Property TraceFile() As File
		Get
			TraceFile = mvarTraceFile
		End Get
		Set(ByVal Value As File)
			mvarTraceFile = Value
			' Opens the trace log named by the given `File`. Later listings pass this handle to
			' every `File` they create.
			mvarTraceHandle = TraceLogOpen(Value.Name)
		End Set
	End Property

	''' <summary>
	''' Indirect comb sort. `A` holds the sort keys and `B` holds indexes into `A`; only `B` is
	''' reordered. The gap shrinks by 1.3 each pass, and 9 or 10 is bumped to 11. For example, 13
	''' items give gaps 10→11, 8, 6, 4, 3, 2, 1. Passes at gap 1 repeat until one makes no swap.
	''' </summary>
	Private Sub CombSort(ByRef A() As Object, ByRef B() As Integer, ByVal Lb As Integer, ByVal Ub As Integer)
		Dim Gap As Integer, I As Integer, J As Integer, t As Integer, Switch As Boolean
		Dim Size As Integer

		Size = Ub - Lb + 1
		Gap = Ub - Lb + 1
		If Gap < 2 Then Exit Sub
		Do
			Gap = CInt(Fix(Gap / 1.3))
			If Gap = 0 Then
				Gap = 1
			ElseIf Gap = 9 Or Gap = 10 Then
				Gap = 11
			End If
			Switch = False
			For I = Lb To Size - Gap
				J = I + Gap
				' Keys are compared with late-bound `Object` ">". Names compare as upper-case
				' strings, while sizes and dates compare as their own types.
				If A(B(I)) > A(B(J)) Then
					t = B(I)
					B(I) = B(J)
					B(J) = t
					Switch = True
				End If
			Next I
		Loop Until Not Switch And Gap = 1
	End Sub

	''' <summary>
	''' Takes the middle index as pivot, parks its item at `Lb` and scans inward from both ends,
	''' swapping out-of-place indexes. It finally drops the pivot at `Up` and returns that position.
	''' Keys at or below it end up to its left.
	''' </summary>
	Private Function Partition(ByRef A() As Object, ByRef B() As Integer, ByVal Lb As Integer, ByVal Ub As Integer) As Integer
		Dim Pivot As Integer, PivotIndex As Integer, Up As Integer
		Dim Tmp As Integer, PivotVal As Object
		Dim PivotItem As Integer
		PivotIndex = Lb + ((Ub - Lb) \ 2)
		PivotVal = A(B(PivotIndex))
		PivotItem = B(PivotIndex)
		B(PivotIndex) = B(Lb)
		Pivot = Lb + 1
		Up = Ub
		Do
			While (Pivot < Up) AndAlso (PivotVal > A(B(Pivot)))
				Pivot = Pivot + 1
			End While
			While (Up >= Pivot) AndAlso (A(B(Up)) > PivotVal)
				Up = Up - 1
			End While
			If Pivot < Up Then
				Tmp = B(Pivot)
				B(Pivot) = B(Up)
				B(Up) = Tmp
				Up = Up - 1
				Pivot = Pivot + 1
			Else
				Exit Do
			End If
		Loop
		B(Lb) = B(Up)
		B(Up) = PivotItem
		Partition = Up
	End Function

	' Insertion sort on A()
	Sub InsertSort(ByRef A() As Object, ByRef B() As Integer, ByVal Lb As Integer, ByVal Ub As Integer)
		Dim I As Integer, J As Integer, Index As Integer
		Dim V As Object
		For I = Lb + 1 To Ub
			V = A(B(I))
			Index = B(I)
			For J = (I - 1) To Lb Step -1
				If A(B(J)) <= V Then Exit For
				B(J + 1) = B(J)
			Next J
			B(J + 1) = Index
		Next I
	End Sub

	' QuickSort on A(), call InsertSort for 13 or fewer rows
	Sub QuickSort(ByRef A() As Object, ByRef B() As Integer, ByVal Lb As Integer, ByVal Ub As Integer)
		Dim Q As Integer
		Do Until Lb >= Ub
			If (Ub - Lb) <= 12 Then
				InsertSort(A, B, Lb, Ub)
				Exit Sub
			Else
				Q = Partition(A, B, Lb, Ub)
				' Recurses into the smaller side and loops on the larger one. This keeps recursion
				' depth at about log2 of the row count.
				If (Q - Lb) <= (Ub - Q) Then
					QuickSort(A, B, Lb, Q - 1)
					Lb = Q + 1
				Else
					QuickSort(A, B, Q + 1, Ub)
					Ub = Q - 1
				End If
			End If
		Loop
	End Sub

	Friend Sub List()
		On Error GoTo Err_List
		Dim DI As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(mvarPhysicalName)
		Dim MyCount As Integer
		Dim fis() As System.IO.FileInfo
		Dim I As Integer
		Dim strName As String
		Dim objFile As File
		' A finished earlier listing is thrown away with a new collection. If the last listing
		' failed, the existing collection is added to.
		If mvarInited Then
			mvarFiles = New cFiles
		End If
		mvarInited = False
		fis = DI.GetFiles(mvarMask)
		TraceLog(mvarTraceHandle, "List " & mvarPhysicalName & mvarMask)
		' Files are added in reverse of the order `GetFiles` returned them. With `AF_SORT_NONE` or
		' a single file, that reversed order is what callers see.
		For I = fis.Length - 1 To 0 Step -1
			strName = fis(I).Name
			If Not (strName = "." Or strName = ".." Or strName = mvarPhysicalName) Then
				objFile = New File
				objFile.SetTrace(mvarTraceHandle)
				objFile.fSetName(mvarPhysicalName & strName)
				mvarFiles.Add(objFile, strName, 0, 0)
			End If
		Next I

		If mvarSortOrder <> AF_SORT_TYPE.AF_SORT_NONE And mvarFiles.Count > 1 Then
			Dim B() As Integer
			Dim A() As Object
			' The arrays are 1-based to match `cFiles.Item`; slot 0 is unused. `B(I) = I` starts
			' as the identity order, and sorting reorders only these indexes.
			ReDim B(mvarFiles.Count)
			ReDim A(mvarFiles.Count)
			For I = 1 To mvarFiles.Count
				B(I) = I
				Select Case mvarSortOrder
					Case AF_SORT_TYPE.AF_SORT_NAME
						A(I) = UCase(mvarFiles.Item(I).FileName)
					Case AF_SORT_TYPE.AF_SORT_SIZE
						A(I) = mvarFiles.Item(I).Size
					Case AF_SORT_TYPE.AF_SORT_MODIFIED
						A(I) = mvarFiles.Item(I).LastModified
					Case AF_SORT_TYPE.AF_SORT_EXTENSION
						A(I) = UCase(mvarFiles.Item(I).FileExtension)
					Case AF_SORT_TYPE.AF_SORT_FILETYPE
						A(I) = UCase(mvarFiles.Item(I).FileType)
					Case AF_SORT_TYPE.AF_SORT_MIMETYPE
						A(I) = UCase(mvarFiles.Item(I).MimeType)
				End Select
			Next I

			' After sorting, `B(1)` holds the index of the smallest key. A new collection is
			' filled in that order and replaces the old one.
			CombSort(A, B, 1, mvarFiles.Count)
			Dim objFiles As cFiles = New cFiles
			For I = 1 To mvarFiles.Count
				objFiles.Add(mvarFiles.Item(B(I)), mvarFiles.Item(B(I)).Name, 0, 0)
			Next I
			mvarFiles = objFiles
		End If
		' Set only on success. If an error occurs, the flag stays False and the next `files` read
		' lists again.
		mvarInited = True
		Exit Sub

Err_List:
		Dim objErrNumber As Integer
		Dim objErrDescription As String
		objErrNumber = Err.Number
		objErrDescription = Err.Description
		On Error GoTo 0
		' Re-raises with the original number and description. The error's source is not carried
		' over.
		Err.Raise(objErrNumber,  , objErrDescription)
	End Sub

	Friend Sub BuildFileTable(ByVal objTable As DataTable)
		Dim objDataCol As DataColumn
		' Dir Or File
		objDataCol = New DataColumn
		objDataCol.DataType = GetType(String)
		objDataCol.ColumnName = "FType"
		objTable.Columns.Add(objDataCol)
		' Extension
		objDataCol = New DataColumn
		objDataCol.DataType = GetType(String)
		objDataCol.ColumnName = "FExt"
		objTable.Columns.Add(objDataCol)
		' Name
		objDataCol = New DataColumn
		objDataCol.DataType = GetType(String)
		objDataCol.ColumnName = "FName"
		objTable.Columns.Add(objDataCol)
		' CreationTime
		objDataCol = New DataColumn
		objDataCol.DataType = GetType(String)
		objDataCol.ColumnName = "FDate"
		objTable.Columns.Add(objDataCol)
		' Size
		objDataCol = New DataColumn
		' File lengths are written here, as Int64 for files over 2 GB. Directory rows leave this
		' column DBNull.
		objDataCol.DataType = GetType(Int64)
		objDataCol.ColumnName = "FSize"
		objTable.Columns.Add(objDataCol)
	End Sub

	''' <summary>
	''' Builds a fresh table straight from the disk, independent of the cached `files` list.
	''' `objTypes` is matched without regard to case. "directories" or "files" selects one kind, and
	''' any other value gives directory rows first, then file rows. `sCriteria` is the search
	''' pattern for both.
	''' </summary>
	Public Function GetDataSource(ByVal objTypes As String, ByVal sCriteria As String) As DataTable
		Dim objDataTable As DataTable = New DataTable("FileList")
		Dim objDataRow As DataRow
		Dim i As Integer
		Dim DI As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(mvarPhysicalName)
		On Error GoTo Err_List
		BuildFileTable(objDataTable)
		Dim objErrNumber As Integer, objErrDescription As String
		Select Case LCase(objTypes)
			Case "directories"
				Dim objDirs() As System.IO.DirectoryInfo
				objDirs = DI.GetDirectories(sCriteria)
				For i = 0 To objDirs.Length - 1
					objDataRow = objDataTable.NewRow
					objDataRow.Item("FExt") = objDirs(i).Extension
					objDataRow.Item("FName") = objDirs(i).Name
					objDataRow.Item("FDate") = objDirs(i).CreationTimeUtc
					objDataRow.Item("FType") = "Directory"
					objDataTable.Rows.Add(objDataRow)
				Next
			Case "files"
				Dim objFiles() As System.IO.FileInfo
				objFiles = DI.GetFiles(sCriteria)
				For i = 0 To objFiles.Length - 1
					objDataRow = objDataTable.NewRow
					objDataRow.Item("FExt") = objFiles(i).Extension
					objDataRow.Item("FName") = objFiles(i).Name
					objDataRow.Item("FDate") = objFiles(i).CreationTimeUtc
					objDataRow.Item("FSize") = objFiles(i).Length
					objDataRow.Item("FType") = "File"
					objDataTable.Rows.Add(objDataRow)
				Next
			Case Else
				Dim objDirs() As System.IO.DirectoryInfo
				Dim objFiles() As System.IO.FileInfo
				objDirs = DI.GetDirectories(sCriteria)
				For i = 0 To objDirs.Length - 1
					objDataRow = objDataTable.NewRow
					objDataRow.Item("FExt") = objDirs(i).Extension
					objDataRow.Item("FName") = objDirs(i).Name
					objDataRow.Item("FDate") = objDirs(i).CreationTimeUtc
					objDataRow.Item("FType") = "Directory"
					objDataTable.Rows.Add(objDataRow)
				Next
				objDirs = Nothing
				objFiles = DI.GetFiles(sCriteria)
				For i = 0 To objFiles.Length - 1
					objDataRow = objDataTable.NewRow
					objDataRow.Item("FExt") = objFiles(i).Extension
					objDataRow.Item("FName") = objFiles(i).Name
					objDataRow.Item("FDate") = objFiles(i).CreationTimeUtc
					objDataRow.Item("FSize") = objFiles(i).Length
					objDataRow.Item("FType") = "File"
					objDataTable.Rows.Add(objDataRow)
				Next
				objFiles = Nothing
		End Select

		GetDataSource = objDataTable
		Exit Function

Err_List:
		objErrNumber = Err.Number
		objErrDescription = Err.Description
		On Error GoTo 0
		Err.Raise(objErrNumber,  , objErrDescription)

	End Function

	''' <summary>
	''' Lists again with the current mask and sort order, then drops the cached ACL entries.
	''' </summary>
	Public Sub Refresh()
		On Error GoTo Err_Refresh
		List()

		' Reset ACL
		mvarACEs = New cACE
		mvarACEsInited = False
		Exit Sub

Err_Refresh:
		Dim objErrNumber As Integer
		Dim objErrDescription As String
		objErrNumber = Err.Number
		objErrDescription = Err.Description
		On Error GoTo 0
		Err.Raise(objErrNumber,  , objErrDescription)
	End Sub

	Public Sub CreateTempCLR(ByRef Path As Object)
		On Error GoTo Err_CreateTempCLR
		' The given path is mapped first. If the registry value count is zero, no folder is
		' created and only this mapping is listed.
		mvarPhysicalName = Win32.GetPhysicalPath(CStr(Path), True)

		' #####
		' magically increase tempdir counter
		' #####
		Dim I As Integer
		Dim objKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot
		objKey = objKey.OpenSubKey("JalvoVik", True)
		' Reads a counter from a `ClassesRoot` subkey and creates "WFAS" plus the counter under
		' the mapped path. It then stores counter + 1, so the next call gets a new name. For
		' example, TempDir 7 creates "…\WFAS7" and stores 8.
		If objKey.ValueCount > 0 Then
			I = CInt(objKey.GetValue("TempDir"))
			mvarPhysicalName = System.IO.Directory.CreateDirectory(System.IO.Path.Combine(mvarPhysicalName, "WFAS" & I.ToString())).FullName & "\"
			mvarPath = mvarPhysicalName
			objKey.SetValue("TempDir", I + 1)
		End If
		objKey.Close()
		List()

		' Reset ACL
		mvarACEs = New cACE
		mvarACEsInited = False
		Exit Sub

Err_CreateTempCLR:
		Dim objErrNumber As Integer
		Dim objErrDescription As String
		objErrNumber = Err.Number
		If (objErrNumber < 0) Then
			' Negative numbers keep only their low 16 bits. For example, &H80070003 is raised as
			' 3.
			objErrNumber = objErrNumber And &HFFFF
		End If
		objErrDescription = Err.Description
		On Error GoTo 0
		Err.Raise(objErrNumber,  , objErrDescription)
	End Sub

	Public Sub CreateTemp(ByRef Path As Object)
		On Error GoTo Err_CreateTemp
		Dim fio As Ellebex.FileIO = New Ellebex.FileIO

		' Build path object
		If Not (Right(CStr(Path), 1) = "\" Or Right(CStr(Path), 1) = "/") Then
			If Left(CStr(Path), 1) = "/" Then
				mvarPath = CStr(Path & "/")
			Else
				mvarPath = CStr(Path & "\")
			End If
		Else
			mvarPath = CStr(Path)
		End If

		mvarPhysicalName = Win32.GetPhysicalPath(CStr(Path), True)

		' Create Unique TempDir
		Dim i As Short
		Dim objTemp As String
		On Error Resume Next
		' Up to 100 attempts to get a temp name. Each failure is cleared, and the 100th jumps to
		' the handler.
		For i = 1 To 100
			objTemp = fio.GetTempFileName(mvarPhysicalName, "WF")
			If Err.Number Then
				If i = 100 Then
					GoTo Err_CreateTemp
				Else
					Err.Clear()
				End If
			Else
				Exit For
			End If
		Next
		On Error GoTo 0

		' Remove TEMP extension
		objTemp = Mid(objTemp, 1, Len(objTemp) - 1)
		Dim objTempDir As String
		On Error Resume Next
		Kill(objTemp)
		Err.Clear()
		MkDir(objTemp)
		' If the folder cannot be made, "_1" through "_100" are tried in turn. If all fail, the
		' loop leaves `i` at 101, which sends control to the handler.
		If Err.Number Then
			For i = 1 To 100
				Err.Clear()
				objTempDir = objTemp & "_" & CStr(i)
				MkDir(objTempDir)
				If Err.Number = 0 Then
					objTemp = objTempDir
					Exit For

				End If
			Next
			If (i > 100) Then
				GoTo Err_CreateTemp
			End If
		End If
		' Both paths now name the created folder itself, not the given parent. `mvarPath` gets a
		' trailing separator by the same rule as the `Path` setter.
		mvarPhysicalName = objTemp & "\"
		mvarPath = objTemp
		If Not (Right(mvarPath, 1) = "\" Or Right(mvarPath, 1) = "/") Then
			If Left(mvarPath, 1) = "/" Then
				mvarPath = mvarPath & "/"
			Else
				mvarPath = mvarPath & "\"
			End If
		End If

		' Reset directory
		List()

		' Reset ACL
		mvarACEs = New cACE
		mvarACEsInited = False
		Exit Sub

Err_CreateTemp:
		Dim objErrNumber As Integer
		Dim objErrDescription As String
		objErrNumber = Err.Number
		If (objErrNumber < 0) Then
			objErrNumber = objErrNumber And &HFFFF
		End If
		objErrDescription = Err.Description
		On Error GoTo 0
		Err.Raise(objErrNumber,  , objErrDescription)
	End Sub

	''' <summary>
	''' Lists the folder with mask "*.*". Entries whose `IsDirectory` is true are deleted through a
	''' new `Directory`, others through `File.Delete`, and then the folder itself. On the first
	''' error, control waits via `DoEvents` and restarts from the listing once. `i` is local, so
	''' each nesting level gets its own single retry.
	''' </summary>
	Private Sub RecurseDelete(ByRef objDir As Directory)
		Dim i As Short
		On Error GoTo Err_Recurse_Delete
		Dim objFile As File
		Dim objSubDir As Directory
Recurse:
		objDir.Mask = "*.*"
		objDir.List()
		If objDir.files.Count Then
			For Each objFile In objDir.files
				If objFile.IsDirectory() Then
					objSubDir = New Directory
					objSubDir.Path = objFile.Name
					RecurseDelete(objSubDir)
				Else
					objFile.Delete()
				End If
			Next
		End If
		objDir.Delete(False)
		Exit Sub
Err_Recurse_Delete:
		If i = 0 Then
			i = i + 1
			System.Windows.Forms.Application.DoEvents()
			GoTo Recurse
		End If
		Dim objErrNumber As Integer
		Dim objErrDescription As String
		objErrNumber = Err.Number
		objErrDescription = Err.Description
		On Error GoTo 0
		Err.Raise(objErrNumber,  , objErrDescription)
	End Sub

	Public Sub Delete(ByRef Recurse As Boolean)
		Dim i As Integer
		On Error GoTo Err_Delete
Delete_Again:
		' Passes `Recurse` to `System.IO.Directory.Delete`. Without it, deleting a folder that is
		' not empty fails.
		If Recurse Then
			System.IO.Directory.Delete(mvarPhysicalName, True)
		Else
			System.IO.Directory.Delete(mvarPhysicalName)
		End If

		' Reset ACL
		mvarACEs = New cACE
		mvarACEsInited = False
		Exit Sub

Err_Delete:
		' On the first failure, pending messages are processed and the delete is tried once more.
		' A second failure is re-raised.
		If i = 0 Then
			i = i + 1
			System.Windows.Forms.Application.DoEvents()
			GoTo Delete_Again
		End If
		Dim objErrNumber As Integer = Err.Number
		Dim objErrDescription As String
		objErrDescription = Err.Description
		On Error GoTo 0
		Err.Raise(objErrNumber,  , objErrDescription)
	End Sub

	Public Sub Create(ByVal strPath As String, ByVal isDir As Boolean)
		On Error GoTo Err_Create
		mvarPath = strPath
		' Reads the `Path` property, which at this point returns the caller's `strPath` before a
		' separator is appended.
		mvarPhysicalName = Win32.GetPhysicalPath((Path), True)
		If Right(mvarPhysicalName, 1) <> "\" Then mvarPhysicalName = mvarPhysicalName & "\"
		' Paths ending with a separator are kept exactly as given.
		If Right(mvarPath, 1) = "\" Or Right(mvarPath, 1) = "/" Then
		Else
			' Add \ at end, or / to a path starting with /
			If Left(mvarPath, 1) = "/" Then
				mvarPath = mvarPath & "/"

			Else
				mvarPath = mvarPath & "\"
			End If
		End If

		' Existence is checked on `strPath` as given, while creation uses the mapped physical
		' name. An existing folder is left alone and just listed.
		If Not System.IO.Directory.Exists(strPath) Then
			System.IO.Directory.CreateDirectory(mvarPhysicalName)
		End If

		' Reset directory
		List()

		' Reset ACL
		mvarACEs = New cACE
		mvarACEsInited = False
		Exit Sub

Err_Create:
		Dim objErrNumber As Integer
		Dim objErrDescription As String
		objErrNumber = Err.Number
		objErrDescription = Err.Description
		On Error GoTo 0
		Err.Raise(objErrNumber,  , objErrDescription)
	End Sub

	Public Sub CreateOrg(ByRef Path As Object)
		On Error GoTo Err_Create
		' Build path object
		mvarPath = CStr(Path)
		mvarPhysicalName = Win32.GetPhysicalPath(CStr(Path), True)
		If Right(mvarPath, 1) = "\" Or Right(mvarPath, 1) = "/" Then
		Else
			If Left(mvarPath, 1) = "/" Then
				mvarPath = mvarPath & "/"

			Else
				mvarPath = mvarPath & "\"
			End If
		End If
		' `MkDir` runs on the mapped name before the trailing separator is added. It raises if the
		' folder already exists, and the handler passes that on.
		MkDir(mvarPhysicalName)
		If Right(mvarPhysicalName, 1) = "/" Then
			mvarPhysicalName = mvarPhysicalName & "/"

		Else
			mvarPhysicalName = mvarPhysicalName & "\"
		End If

		' Reset directory
		List()

		' Reset ACL
		mvarACEs = New cACE
		mvarACEsInited = False
		Exit Sub

Err_Create:
		Dim objErrNumber As Integer
		Dim objErrDescription As String
		objErrNumber = Err.Number
		objErrDescription = Err.Description
		On Error GoTo 0
		Err.Raise(objErrNumber,  , objErrDescription)
	End Sub

	Private Sub Class_Initialize()
		mvarMask = "*.*"
	End Sub

	''' <summary>
	''' Both collections are created before any call can reach them, so `files` and `ACEs` never
	''' return `Nothing`. The default mask is "*.*".
	''' </summary>
	Public Sub New()
		mvarFiles = New cFiles
		mvarACEs = New cACE
		Class_Initialize()
	End Sub

	Public Function ExistsCLR() As Boolean
		ExistsCLR = System.IO.Directory.Exists(mvarPhysicalName)
	End Function

	Public Function OnStartPage(ByRef myScriptingContext As Object) As Object
		' Passes the script context on to `Expire.CheckExpire`. No value is assigned to the
		' return.
		Call Expire.CheckExpire(myScriptingContext)
	End Function

	Public Sub Rename_Renamed(ByRef Path As Object)
		Dim i As Short
		On Error GoTo Err_Rename
Rename:
		Dim oldpath As String, newpath As String
		' The trailing "\" is removed from both names, so `Rename` gets bare folder paths.
		oldpath = Left(mvarPhysicalName, Len(mvarPhysicalName) - 1)
		newpath = Win32.GetPhysicalPath(CStr(Path), True)
		If Right(newpath, 1) = "\" Or Right(newpath, 1) = "/" Then
			newpath = Left(newpath, Len(newpath) - 1)
		End If
		Rename(oldpath, newpath)
		If Right(CStr(Path), 1) = "\" Or Right(CStr(Path), 1) = "/" Then
			mvarPath = CStr(Path)
		ElseIf Left(CStr(Path), 1) = "/" Then
			mvarPath = CStr(Path & "/")
		Else
			mvarPath = CStr(Path & "\")
		End If
		' After a successful rename, both paths point at the new name. The folder is listed again
		' and the ACL cache is dropped.
		mvarPhysicalName = newpath & "\"

		' Reset directory
		List()

		' Reset ACL
		mvarACEs = New cACE
		mvarACEsInited = False
		Exit Sub

Err_Rename:
		Dim objErrNumber As Integer = Err.Number
		Dim objErrDescription As String = Err.Description
		' One retry after `DoEvents`. `Err.Clear` resets the error so the second attempt starts
		' clean, and a second failure falls through to the re-raise.
		If i = 0 Then
			i = i + 1
			System.Windows.Forms.Application.DoEvents()
			Err.Clear()
			GoTo Rename
		End If
		If (objErrNumber < 0) Then
			objErrNumber = objErrNumber And &HFFFF
		End If
		On Error GoTo 0
		Err.Raise(objErrNumber,  , objErrDescription)
	End Sub

End Class
