Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
''' <summary>
''' Tracks one transfer's progress as a six-slot array kept in application state under
''' ProgressBarID, so other requests can read it by that ID.
''' </summary>
<System.Runtime.InteropServices.ProgId("ProgressBar_NET.ProgressBar")> Public Class ProgressBar
	
	''' <summary>
	''' Slot offsets added to the array's lower bound; the order must match the initial array built
	''' in Class_Initialize.
	''' </summary>
	Private Const PROGRESS_TIMERSTART As Short = 0 'timer start
	Private Const PROGRESS_TOTALBYTES As Short = 1 'total directory bytes
	Private Const PROGRESS_CURRENTBYTES As Short = 2 'current bytes sent
	Private Const PROGRESS_CURRENTFILE As Short = 3 'current file being transfered
	Private Const PROGRESS_CURRENTFILEBYTES As Short = 4 'current filefile being transfered
	Private Const PROGRESS_TOTALFILEBYTES As Short = 5 'current file total bytes being transfered
	Private Const PROGRESS_ARRSIZE As Short = 6 'size of array
	Private mvarTimerStart As Integer
	Private mvarTotalBytes As Integer
	Private mvarTotalFileBytes As Integer
	Private mvarCurrentBytes As Integer
	Private mvarCurrentFile As String
	Private mvarCurrentFileBytes As Integer
	Private mvarProgressBarID As String
	Private mvarAppPrefix As String
	Private mvarPoolSize As Integer
	Private mvarArr
	
	Public Property PoolSize() As Integer
        Get
            PoolSize = mvarPoolSize
        End Get
		Set(ByVal Value As Integer)
            'only allow max set to reset next
			If Value > mvarPoolSize Then
				' A smaller value is ignored, so the pool size never drops below 500 or an earlier
				' larger setting.
				mvarPoolSize = Value
			End If
		End Set
	End Property
	
	Public Property AppPrefix() As String
		Get
			AppPrefix = mvarAppPrefix
		End Get
		Set(ByVal Value As String)
			mvarAppPrefix = Value
		End Set
	End Property
	
	Public Property ProgressBarID() As String
		Get
			ProgressBarID = mvarProgressBarID
		End Get
		Set(ByVal Value As String)
			mvarProgressBarID = Value
		End Set
	End Property
	
	Public Property CurrentFileBytes() As Integer
		Get
			
            ' Reads the shared array on every get rather than the cached field, so values written
            ' by other requests are seen.
            mvarArr = ScriptContext.gApplication.Application.Item(mvarProgressBarID)
			
			'return the current value
            mvarCurrentFileBytes = mvarArr(LBound(mvarArr) + PROGRESS_CURRENTFILEBYTES)
			
			CurrentFileBytes = mvarCurrentFileBytes
		End Get
		Set(ByVal Value As Integer)
			
			'update the local variable
			mvarCurrentFileBytes = Value
			
            ' Setters read the array, change one slot and store the whole array back under the
            ' same ID.
            mvarArr = ScriptContext.gApplication.Application.Item(mvarProgressBarID)
            mvarArr(LBound(mvarArr) + PROGRESS_CURRENTFILEBYTES) = Value
			
            'reset application variable
            ScriptContext.gApplication.Application.Item(mvarProgressBarID) = mvarArr
			
		End Set
	End Property
	
	Public Property CurrentFile() As String
		Get
			
            mvarArr = ScriptContext.gApplication.Application.Item(mvarProgressBarID)
			
			'return the current value
            mvarCurrentFile = mvarArr(LBound(mvarArr) + PROGRESS_CURRENTFILE)
			
			CurrentFile = mvarCurrentFile
		End Get
		Set(ByVal Value As String)
			
			'update the local variable
			mvarCurrentFile = Value
			
            mvarArr = ScriptContext.gApplication.Application.Item(mvarProgressBarID)
            mvarArr(LBound(mvarArr) + PROGRESS_CURRENTFILE) = Value
			
            'reset application variable
            ScriptContext.gApplication.Application.Item(mvarProgressBarID) = mvarArr
			
		End Set
	End Property
	
	Public Property CurrentBytes() As Integer
		Get
			
            mvarArr = ScriptContext.gApplication.Application.Item(mvarProgressBarID)
			
			'return the current value
            mvarCurrentBytes = mvarArr(LBound(mvarArr) + PROGRESS_CURRENTBYTES)
			
			CurrentBytes = mvarCurrentBytes
		End Get
		Set(ByVal Value As Integer)
			
			'update the local variable
			mvarCurrentBytes = Value
			
            mvarArr = ScriptContext.gApplication.Application.Item(mvarProgressBarID)
            mvarArr(LBound(mvarArr) + PROGRESS_CURRENTBYTES) = Value
			
			'reset application variable
            ScriptContext.gApplication.Application.Item(mvarProgressBarID) = mvarArr

		End Set
	End Property
	
	Public Property TotalFileBytes() As Integer
		Get
			
            mvarArr = ScriptContext.gApplication.Application.Item(mvarProgressBarID)
			
			'return the current value
            mvarTotalFileBytes = mvarArr(LBound(mvarArr) + PROGRESS_TOTALFILEBYTES)
			
			TotalFileBytes = mvarTotalFileBytes
		End Get
		Set(ByVal Value As Integer)
			
			'update the local variable
			mvarTotalFileBytes = Value
			
            mvarArr = ScriptContext.gApplication.Application.Item(mvarProgressBarID)
            mvarArr(LBound(mvarArr) + PROGRESS_TOTALFILEBYTES) = Value
			
			'reset application variable
            ScriptContext.gApplication.Application.Item(mvarProgressBarID) = mvarArr

		End Set
	End Property
	
	Public Property TotalBytes() As Integer
		Get
			
            mvarArr = ScriptContext.gApplication.Application.Item(mvarProgressBarID)
			
			'return the current value
            mvarTotalBytes = mvarArr(LBound(mvarArr) + PROGRESS_TOTALBYTES)
			
			TotalBytes = mvarTotalBytes
		End Get
		Set(ByVal Value As Integer)
			
			'update the local variable
			mvarTotalBytes = Value
			
            mvarArr = ScriptContext.gApplication.Application.Item(mvarProgressBarID)
            mvarArr(LBound(mvarArr) + PROGRESS_TOTALBYTES) = Value
			
			'reset application variable
            ScriptContext.gApplication.Application.Item(mvarProgressBarID) = mvarArr

		End Set
	End Property
	
	''' <summary>
	''' Holds whatever integer the caller passes; no clock is read here.
	''' </summary>
	Public Property TimerStart() As Integer
		Get
			
            mvarArr = ScriptContext.gApplication.Application.Item(mvarProgressBarID)
			
			'return the current time
            mvarTimerStart = mvarArr(LBound(mvarArr) + PROGRESS_TIMERSTART)
			
			TimerStart = mvarTimerStart
		End Get
		Set(ByVal Value As Integer)
			
			'update the local variable
			mvarTimerStart = Value
			
            mvarArr = ScriptContext.gApplication.Application.Item(mvarProgressBarID)
            mvarArr(LBound(mvarArr) + PROGRESS_TIMERSTART) = Value
			
			'reset application variable
            ScriptContext.gApplication.Application.Item(mvarProgressBarID) = mvarArr

			mvarTimerStart = Value
		End Set
	End Property
	
    ''' <summary>
    ''' Hands out IDs prefix1 to prefixPoolSize in turn under the application lock, so concurrent
    ''' calls in one pass get distinct IDs.
    ''' </summary>
    Public Function GetID() As String

        'Application level variables should be locked when accessed
        ScriptContext.gApplication.Application.Lock()

        'reset poolsize every time class is instantiated
        ScriptContext.gApplication.Application.Item(mvarAppPrefix + "POOLSIZE") = PoolSize

        'if next id is empty set it to 1
        If IsNothing(ScriptContext.gApplication.Application.Item(mvarAppPrefix + "NEXT")) Then
            ScriptContext.gApplication.Application.Item(mvarAppPrefix + "NEXT") = 1
        ElseIf (ScriptContext.gApplication.Application.Item(mvarAppPrefix + "NEXT") > PoolSize) Then
            ' Wraps the counter: with PoolSize 500, the 501st call returns AFPROGRESSBAR1 again,
            ' reusing that slot.
            ScriptContext.gApplication.Application.Item(mvarAppPrefix + "NEXT") = 1
        End If

        'Get next available application buffer
        mvarProgressBarID = mvarAppPrefix & ScriptContext.gApplication.Application.Item(mvarAppPrefix + "NEXT")

        'increment next counter
        ScriptContext.gApplication.Application.Item(mvarAppPrefix + "NEXT") += 1

        'unlock application variables
        ScriptContext.gApplication.Application.UnLock()

        GetID = mvarProgressBarID

        'reset array
        mvarArr = New Object() {0, 0, 0, "", 0, 0}
        'reset application array
        ScriptContext.gApplication.Application.Item(mvarProgressBarID) = mvarArr

    End Function


    Public Function OnStartPage(ByRef myScriptingContext As Object)
        CheckExpire(myScriptingContext)
    End Function

	Private Sub Class_Initialize()
        ' Default pool of 500 IDs; PoolSize can only raise it.
        mvarPoolSize = 500
		mvarAppPrefix = "AFPROGRESSBAR"
		' Zero counters and an empty current-file name, in PROGRESS_* slot order.
		mvarArr = New Object() {0, 0, 0, "", 0, 0}
		CheckExpire(Nothing)
	End Sub
	Public Sub New()
		MyBase.New()
		' GetID stores mvarArr under the new ID, so the array must exist before GetID is called.
		Class_Initialize()
	End Sub
	
End Class
