Imports ActiveFile

Public Class PermissionTests
    <Fact>
    Public Sub AFolderEntryIsAddedChangedAndRemoved()
        Site.Begin()
        Dim folder = Site.NewFolder("acl")
        Dim d As New ActiveFile.Directory()
        d.Path = folder
        ' Adding through d writes the entry to the folder itself, since a second Directory on the
        ' same path reads it back.
        d.ACEs.Add("nobody", ACE.AF_PERMISSIONS.AF_PERMIT_READ)

        Dim again As New ActiveFile.Directory()
        again.Path = folder
        Assert.True(again.ACEs.Exists("nobody"))
        Dim entry = again.ACEs("nobody")
        Assert.Equal(ACE.AF_PERMISSIONS.AF_PERMIT_READ, entry.Permissions)
        ' A plain account name is read back as a user trustee.
        Assert.Equal(ACE.AF_TRUSTEETYPE.AF_TRUSTEE_IS_USER, entry.TrusteeType)
        Assert.Equal("nobody", entry.TrusteeName)
        ' Changing Inheritance and Permissions on the entry changes the folder: after Refresh, the
        ' one entry read has no permissions.
        entry.Inheritance = ACE.AF_INHERITS.AF_INHERIT_READ Or ACE.AF_INHERITS.AF_INHERIT_WRITE
        entry.Permissions = ACE.AF_PERMISSIONS.AF_PERMIT_NONE

        again.Refresh()
        Dim count = 0
        For Each e As ACE In again.ACEs
            count += 1
            Assert.Equal(ACE.AF_PERMISSIONS.AF_PERMIT_NONE, e.Permissions)
        Next
        Assert.Equal(1, count)

        ' A removal reloads the entries, so one that another object added meanwhile shows.
        d.ACEs.Add("root", ACE.AF_PERMISSIONS.AF_PERMIT_READ)
        again.ACEs.Remove("nobody")
        Assert.Equal("root", Assert.Single(again.ACEs.Cast(Of ACE)()).TrusteeName)
        ' d is refreshed before the check, so it reflects the removal made through again.
        d.Refresh()
        Assert.False(d.ACEs.Exists("nobody"))
    End Sub

    <Fact>
    Public Sub InheritanceIsReadBackForFoldersAndNoneForFiles()
        Site.Begin()
        Dim folder = Site.NewFolder("acl")
        IO.File.WriteAllText(folder & "/a.txt", "a")
        Dim d As New ActiveFile.Directory()
        d.Path = folder
        d.ACEs.Add("root", ACE.AF_PERMISSIONS.AF_PERMIT_FULLCONTROL)
        d.files(1).ACEs.Add("root", ACE.AF_PERMISSIONS.AF_PERMIT_READ Or ACE.AF_PERMISSIONS.AF_PERMIT_WRITE)

        Dim again As New ActiveFile.Directory()
        again.Path = folder
        ' The folder's entry is read back inheriting to all, while the file's entry has no
        ' inheritance.
        Assert.Equal(ACE.AF_INHERITS.AF_INHERIT_ALL, again.ACEs(1).Inheritance)
        Assert.Equal(ACE.AF_PERMISSIONS.AF_PERMIT_FULLCONTROL, again.ACEs(1).Permissions)
        Dim fileEntry = again.files(1).ACEs("root")
        Assert.Equal(ACE.AF_INHERITS.AF_INHERIT_NONE, fileEntry.Inheritance)
        Assert.Equal(ACE.AF_PERMISSIONS.AF_PERMIT_READ Or ACE.AF_PERMISSIONS.AF_PERMIT_WRITE, fileEntry.Permissions)
        ' The file already has an entry for root, so adding root again raises an error.
        Assert.NotEqual(0, Site.ErrorNumber(Sub() again.files(1).ACEs.Add("root", ACE.AF_PERMISSIONS.AF_PERMIT_READ)))
    End Sub
End Class
