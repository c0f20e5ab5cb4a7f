Option Strict Off
Option Explicit On

Module Expire

    Public Const iExpireHours As Short = 1
    Public Const NextError As Short = 9037 'Next cumulative error number
    Public Const bTrialVersion As Boolean = True  'This one is IMPORTANT

    ''' <summary>
    ''' GMTTime is ByRef but only read here; the result is the parsed time shifted by the local time
    ''' zone bias.
    ''' </summary>
    Public Function ConvertToLocal(ByRef GMTTime As String) As Date
        Dim iRet As Integer
        Dim TZinfo As Win32.TIME_ZONE_INFORMATION

        iRet = Win32.GetTimeZoneInformation(TZinfo)
        ' Mid skips the first five characters and takes 20, so "Tue, 15 Nov 1994 08:12:31 GMT"
        ' parses as "15 Nov 1994 08:12:31". Bias is UTC minus local in minutes, so a Bias of
        ' -60 adds one hour. In daylight saving time (the call returns 2) DaylightBias adds to it.
        If iRet = 2 Then TZinfo.Bias = TZinfo.Bias + TZinfo.DaylightBias
        ' CDate raises an exception if the 20-character slice is not a date the current culture
        ' can parse.
        ConvertToLocal = DateAdd(DateInterval.Minute, -TZinfo.Bias, CDate(Mid(GMTTime, 6, 20)))
    End Function

    ''' <summary>
    ''' myScriptingContext is never read; all objects come from HttpContext.Current, so this must
    ''' run inside an ASP.NET request.
    ''' </summary>
    Public Sub CheckExpire(Optional ByRef myScriptingContext As Object = Nothing)

        ' The branches below reach the response and application state through these shared
        ' ScriptContext fields.
        ScriptContext.gScriptingContext = System.Web.HttpContext.Current
        ScriptContext.gResponse = System.Web.HttpContext.Current.Response
        ScriptContext.gRequest = System.Web.HttpContext.Current.Request
        ScriptContext.gServer = System.Web.HttpContext.Current.Server
        ScriptContext.gApplication = System.Web.HttpContext.Current.ApplicationInstance

        ' Application state holds one value per application: a minute number from 0 to 59. Nothing
        ' means no request has stored one yet.
        If IsNothing(ScriptContext.gApplication.Application.Item("AFSCRIPTING_ID")) Then
            ScriptContext.gApplication.Application.Item("AFSCRIPTING_ID") = Minute(Now)
            ' A first request shows the reminder only when it arrives at minute 0, 10, 20, 30, 40
            ' or 50.
            If Minute(Now) Mod 10 = 0 Then
                ' Clearing buffered output drops anything already queued, so the reminder page is
                ' sent alone.
                If ScriptContext.gResponse.Buffer = True Then
                    ScriptContext.gResponse.Clear()
                End If
                ScriptContext.gResponse.Write("<HTML><HEAD><TITLE>ASFT File.Transfer CS  Trial Edition Reminder</TITLE></HEAD>")
                ScriptContext.gResponse.Write("<H1>ASFT File.Transfer CS Trial Edition Reminder</H1>")
                ScriptContext.gResponse.Write("<P>This is just a reminder that this Application is using the trial edition of ASFT File.Transfer CS.")
                ScriptContext.gResponse.Write(" REFRESH BROWSER TO CONTINUE.")
                ScriptContext.gResponse.Write("<P>For information on how to purchase the retail version of ASFT File.Transfer CS")
                ScriptContext.gResponse.Write(" visit the ASFT File.Transfer CS home page at <A HREF=http://www.filetransfer-vendor.example/activefile/>http://www.filetransfer-vendor.example/activefile/</A>.")
                ' Response.End stops the rest of the request, so the page that called this never
                ' runs its own output.
                ScriptContext.gResponse.End()

            End If

        ElseIf ScriptContext.gApplication.Application.Item("AFSCRIPTING_ID") Mod 10 = 0 Then
            ScriptContext.gApplication.Application.Item("AFSCRIPTING_ID") = Minute(Now)
            If ScriptContext.gResponse.Buffer = True Then
                ScriptContext.gResponse.Clear()
            End If
            ScriptContext.gResponse.Write("<HTML><HEAD><TITLE>ASFT File.Transfer CS  Trial Edition Reminder</TITLE></HEAD>")
            ScriptContext.gResponse.Write("<H1>ASFT File.Transfer CS Trial Edition Reminder</H1>")
            ScriptContext.gResponse.Write("<P>This is just a reminder that this Application is using the trial edition of ASFT File.Transfer CS.")
            ScriptContext.gResponse.Write(" REFRESH BROWSER TO CONTINUE.")
            ScriptContext.gResponse.Write("<P>For information on how to purchase the retail version of ASFT File.Transfer CS")
            ScriptContext.gResponse.Write(" visit the ASFT File.Transfer CS home page at <A HREF=http://www.filetransfer-vendor.example/activefile/>http://www.filetransfer-vendor.example/activefile/</A>.")
            ' This ends the request the same way as the first-request branch.
            ScriptContext.gResponse.End()
        End If
    End Sub

End Module
