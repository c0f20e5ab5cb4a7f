Imports ActiveFile

Public Class ExpireTests
    <Fact>
    Public Sub TheTrialReminderEndsTheRequestAfterAMinuteOfTen()
        Dim context = Site.Begin()
        ' With this application value at 20, creating a FormInput writes the trial reminder into
        ' the response.
        context.Application("AFSCRIPTING_ID") = 20
        Dim first As New FormInput()
        context.Response.Flush()
        Assert.Contains("Trial Edition Reminder", Site.Output.ToString())
        ' A second request is checked for no reminder only outside minutes divisible by ten. The
        ' value is set back to 1 afterwards.
        If Minute(Now) Mod 10 <> 0 Then
            context = Site.Begin()
            Dim refresh As New FormInput()
            context.Response.Flush()
            Assert.DoesNotContain("Trial Edition Reminder", Site.Output.ToString())
        End If
        context.Application("AFSCRIPTING_ID") = 1
    End Sub
End Class
