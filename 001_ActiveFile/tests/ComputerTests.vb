Imports ActiveFile

Public Class ComputerTests
    <Fact>
    Public Sub DrivesAndNamesAreThisMachines()
        Site.Begin()
        ' A folder literally named "Q:" is made in the working folder, and Drives is expected to
        ' report it as "Q:\".
        IO.Directory.CreateDirectory("Q:")
        Try
            Dim paths As New List(Of String)
            For Each d As ActiveFile.Directory In New Computer().Drives
                paths.Add(d.Path)
            Next
            Assert.Contains("Q:\", paths)
        Finally
            IO.Directory.Delete("Q:")
        End Try
        Dim c As New Computer()
        Assert.Equal(Environment.UserName, c.UserName)
        Assert.Equal(Net.Dns.GetHostName(), c.ComputerName)
    End Sub

    <Fact>
    Public Sub ImpersonateSwitchesTheUserAndEndImpersonateSwitchesBack()
        Site.Begin()
        Dim c As New Computer()
        Dim before = c.UserName
        ' Impersonate is called with an account name and two empty strings; UserName then reports
        ' that account until EndImpersonate.
        c.Impersonate("nobody", "", "")
        Try
            Assert.Equal("nobody", c.UserName)
        Finally
            c.EndImpersonate()
        End Try
        Assert.Equal(before, c.UserName)
        ' A failed impersonation raises a nonzero error number and leaves the current user as it
        ' was.
        Assert.NotEqual(0, Site.ErrorNumber(Sub() c.Impersonate("no-such-account", "x", "")))
        Assert.Equal(before, c.UserName)
    End Sub

    <Fact>
    Public Sub TheRegistryCanForbidImpersonation()
        Site.Begin()
        Try
            ' With the registry value AllowImpersonation set to False, both Impersonate and
            ' EndImpersonate raise 9033. Finally clears the value so later tests run without it.
            Site.SetRegistryValue("AllowImpersonation", "False")
            Assert.Equal(9033, Site.ErrorNumber(Sub() CType(New Computer(), Computer).Impersonate("nobody", "", "")))
            Assert.Equal(9033, Site.ErrorNumber(Sub() CType(New Computer(), Computer).EndImpersonate()))
        Finally
            Site.SetRegistryValue("AllowImpersonation", Nothing)
        End Try
    End Sub
End Class
