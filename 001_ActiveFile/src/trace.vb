' Writes time-stamped trace lines to a text file opened for output, addressed by the file number
' TraceLogOpen returns.
Option Strict Off
Option Explicit On
Module Trace
	
	
    'trace LOGGING
	Public Sub TraceLog(ByRef iTraceHandle As Short, ByRef sMessage As String)
		' A zero handle skips writing, so callers can leave tracing off.
		If iTraceHandle Then
			
            PrintLine(iTraceHandle, CStr(TimeOfDay) & " - " & sMessage)
			
		End If
		
	End Sub

	Public Function TraceLogOpen(ByRef sName As String) As Short
		
		TraceLogOpen = FreeFile
        FileOpen(TraceLogOpen, sName, OpenMode.Output)
		
	End Function

	Public Sub TraceLogClose(ByRef iTraceHandle As Short)
		
		On Error GoTo OnError
        If iTraceHandle Then
            FileClose(iTraceHandle)
        End If
		
OnError: 
		
	End Sub
End Module
