Imports ActiveFile

Public Class DirectoryTests
    ' a.gif (10 bytes), b.txt (30) and c.htm (20), modified c, a, b from oldest.
    Private Shared Function ThreeFiles() As String
        Dim folder = Site.NewFolder("dir")
        ' Each tuple holds a name, a byte count and the day of the month used for its write time.
        For Each f In {("a.gif", 10, 2), ("b.txt", 30, 3), ("c.htm", 20, 1)}
            ' VB array bounds are upper indexes, so New Byte(n - 1) {} holds n zero bytes: 10, 30
            ' and 20 here.
            IO.File.WriteAllBytes(folder & "/" & f.Item1, New Byte(f.Item2 - 1) {})
            IO.File.SetLastWriteTime(folder & "/" & f.Item1, New Date(2020, 1, f.Item3))
        Next
        Return folder
    End Function

    ''' <summary>
    ''' Joins each listed file's FileName with commas in listing order, so an order check is a
    ''' single string compare.
    ''' </summary>
    Private Shared Function Names(d As ActiveFile.Directory) As String
        Dim list As New List(Of String)
        For Each f As File In d.files
            list.Add(f.FileName)
        Next
        Return String.Join(",", list)
    End Function

    ''' <summary>
    ''' By size (10, 20, 30) the order is a.gif, c.htm, b.txt, and by extension (.gif, .htm, .txt)
    ''' it is the same; the file type and MIME type orders expect that same string for these three
    ''' files.
    ''' </summary>
    <Theory>
    <InlineData(ActiveFile.Directory.AF_SORT_TYPE.AF_SORT_NAME, "a.gif,b.txt,c.htm")>
    <InlineData(ActiveFile.Directory.AF_SORT_TYPE.AF_SORT_SIZE, "a.gif,c.htm,b.txt")>
    <InlineData(ActiveFile.Directory.AF_SORT_TYPE.AF_SORT_MODIFIED, "c.htm,a.gif,b.txt")>
    <InlineData(ActiveFile.Directory.AF_SORT_TYPE.AF_SORT_EXTENSION, "a.gif,c.htm,b.txt")>
    <InlineData(ActiveFile.Directory.AF_SORT_TYPE.AF_SORT_FILETYPE, "a.gif,c.htm,b.txt")>
    <InlineData(ActiveFile.Directory.AF_SORT_TYPE.AF_SORT_MIMETYPE, "a.gif,c.htm,b.txt")>
    Public Sub ListsTheFolderInEachSortOrder(order As ActiveFile.Directory.AF_SORT_TYPE, expected As String)
        Site.Begin()
        Dim d As New ActiveFile.Directory()
        d.Path = ThreeFiles()
        d.SortOrder = order
        Assert.Equal(expected, Names(d))
    End Sub

    <Fact>
    Public Sub TheMaskSelectsTheFilesAndRefreshListsAgain()
        Site.Begin()
        Dim folder = ThreeFiles()
        Dim d As New ActiveFile.Directory()
        d.Path = folder
        ' Refresh follows the Mask setting, and the listing then holds only the .txt file.
        d.Mask = "*.txt"
        d.Refresh()
        Assert.Equal("b.txt", Names(d))
        ' d.txt is written after the first listing; after the next Refresh the mask matches two
        ' files.
        IO.File.WriteAllText(folder & "/d.txt", "")
        d.Refresh()
        Assert.Equal(2, d.files.Count)
        Assert.True(d.ExistsCLR())
    End Sub

    <Fact>
    Public Sub GetDataSourceListsFilesFoldersOrBoth()
        Site.Begin()
        Dim folder = ThreeFiles()
        IO.Directory.CreateDirectory(folder & "/sub")
        Dim d As New ActiveFile.Directory()
        d.Path = folder
        ' GetDataSource takes a kind and a mask; the kind is given here as "files", "Directories"
        ' and "all" in mixed case.
        Dim files = d.GetDataSource("files", "*")
        Assert.Equal(3, files.Rows.Count)
        Assert.All(files.Rows.Cast(Of DataRow)(), Sub(r) Assert.Equal("File", r("FType")))
        Dim dirs = d.GetDataSource("Directories", "*")
        Assert.Equal("sub", Assert.Single(dirs.Rows.Cast(Of DataRow)())("FName"))
        Dim all = d.GetDataSource("all", "*")
        ' "all" gives the three files plus sub, and its first row is the folder.
        Assert.Equal(4, all.Rows.Count)
        Assert.Equal("Directory", all.Rows(0)("FType"))
        ' FSize is compared as a Long (30L), which lets the file below report 3L << 30 =
        ' 3,221,225,472 bytes, past the range of Integer.
        Assert.Equal(30L, all.Select("FName = 'b.txt'")(0)("FSize"))
        ' A file over 2 GB, sparse on disk.
        Using big = IO.File.Create(folder & "/big.bin")
            big.SetLength(3L << 30)
        End Using
        Assert.Equal(3L << 30, d.GetDataSource("files", "big.*").Rows(0)("FSize"))
    End Sub

    <Fact>
    Public Sub FoldersAreCreatedRenamedAndDeleted()
        Site.Begin()
        Dim parent = Site.NewFolder("changes")
        Dim d As New ActiveFile.Directory()
        ' Create on a folder that already exists does not fail, and the second call lists the
        ' a.txt written in between.
        d.Create(parent & "/new", True)
        Assert.True(IO.Directory.Exists(parent & "/new"))
        IO.File.WriteAllText(parent & "/new/a.txt", "a")
        d.Create(parent & "/new", True)
        Assert.Equal("a.txt", d.files(1).FileName)
        ' Unlike Create, CreateOrg raises an error when the folder already exists.
        Assert.NotEqual(0, Site.ErrorNumber(Sub() d.CreateOrg(parent & "/new")))
        d.CreateOrg(parent & "/org")
        Assert.True(IO.Directory.Exists(parent & "/org"))

        d.Path = parent & "/new"
        ' Rename_Renamed moves the folder at Path and leaves d on the new name, since the Delete
        ' calls below act on renamed.
        d.Rename_Renamed(parent & "/renamed")
        Assert.True(IO.Directory.Exists(parent & "/renamed"))
        Assert.False(IO.Directory.Exists(parent & "/new"))
        ' The file system's own error, once its retry has failed too.
        Assert.IsAssignableFrom(Of IOException)(Record.Exception(Sub() d.Delete(False)))
        Assert.True(d.ExistsCLR())
        ' Delete(False) threw on the folder that still held a.txt; Delete(True) removes the folder
        ' with its contents.
        d.Delete(True)
        Assert.False(IO.Directory.Exists(parent & "/renamed"))
        d.Path = parent & "/org"
        d.Delete(False)
        Assert.False(IO.Directory.Exists(parent & "/org"))

        d.Path = ThreeFiles()
        Assert.Equal(3, d.files.Count)
        ' CreateTemp makes a new empty folder under parent and points d at it. The file count
        ' drops from 3 to 0, and parent gains that one folder and no files.
        d.CreateTemp(parent)
        Assert.Equal(0, d.files.Count)
        Assert.StartsWith(parent, d.Path)
        Assert.True(d.ExistsCLR())
        Assert.Single(IO.Directory.GetDirectories(parent))
        Assert.Empty(IO.Directory.GetFiles(parent))
        Dim t As New ActiveFile.Directory()
        t.CreateTempCLR(parent)
        Assert.True(t.ExistsCLR())
        ' Numbered by the registry's counter, under the given folder.
        Assert.Equal(parent, IO.Path.GetDirectoryName(t.Path.TrimEnd("\"c)))
        Assert.StartsWith("WFAS", IO.Path.GetFileName(t.Path.TrimEnd("\"c)))
    End Sub

    <Fact>
    Public Sub FoldersOnADrivePathAreMadeOnTheDrive()
        ' As the pages name them: a drive folder, here a folder "c:" of the working folder.
        Site.Begin()
        ' A GUID suffix keeps the top folder unique. onDisk is where the "c:" path lands once its
        ' backslashes become slashes and it is made full.
        Dim top = "c:\drive-" & Guid.NewGuid().ToString("N")
        Dim onDisk = IO.Path.GetFullPath(top.Replace("\", "/"))
        Dim d As New ActiveFile.Directory()
        d.Create(top & "\made", True)
        Assert.True(IO.Directory.Exists(onDisk & "/made"))
        d.CreateTemp(top)
        Assert.True(d.ExistsCLR())
        ' The full name that the library gives back is taken as a physical path again.
        Dim again As New ActiveFile.Directory()
        again.Path = d.Path
        Assert.True(again.ExistsCLR())
        d.Rename_Renamed(top & "\renamed")
        Assert.True(IO.Directory.Exists(onDisk & "/renamed"))
        d.Delete(True)
        ' Deleting the renamed temp folder leaves only made under top; the test then removes top
        ' itself.
        Assert.Equal({onDisk & "/made"}, IO.Directory.GetDirectories(onDisk))
        IO.Directory.Delete(onDisk, True)
    End Sub

    <Fact>
    Public Sub AttributesAreSetAndReadBack()
        Site.Begin()
        Dim d As New ActiveFile.Directory()
        d.Path = Site.NewFolder("attr")
        ' ReadOnly is read back with the Directory flag added, and setting Normal leaves only
        ' Directory.
        d.Attributes = FileAttribute.ReadOnly
        Assert.Equal(FileAttribute.Directory Or FileAttribute.ReadOnly, d.Attributes)
        d.Attributes = FileAttribute.Normal
        Assert.Equal(FileAttribute.Directory, d.Attributes)
    End Sub

    <Fact>
    Public Sub PathsArePhysicalOrVirtualAndVirtualOnlyRefusesPhysical()
        Site.Begin()
        IO.Directory.CreateDirectory(Site.Root & "docs")
        IO.File.WriteAllText(Site.Root & "docs/v.txt", "v")
        Dim d As New ActiveFile.Directory()
        ' "docs", "/docs" and the physical Site.Root path all reach the same folder, and a listed
        ' file's Name comes back as its physical path.
        d.Path = "docs"
        Assert.Equal(Site.Root & "docs/v.txt", d.files(1).Name)
        d.Path = "/docs"
        Assert.Equal("v.txt", d.files(1).FileName)
        d.Path = Site.Root & "docs"
        Assert.Equal("v.txt", d.files(1).FileName)
        ' A virtual folder keeps its trailing slash. With True, "c:\docs" is returned exactly as
        ' given.
        Assert.Equal("/docs/", Win32.GetDirectoryFromPath("/docs/v.txt", False))
        Assert.Equal("c:\docs", Win32.GetDirectoryFromPath("c:\docs", True))
        Try
            ' Under AllowPaths = VirtualOnly, setting a physical path raises 9030, while the
            ' virtual "docs" still lists its one file.
            Site.SetRegistryValue("AllowPaths", "VirtualOnly")
            Assert.Equal(9030, Site.ErrorNumber(Sub() d.Path = Site.Root & "docs"))
            d.Path = "docs"
            Assert.Equal(1, d.files.Count)
        Finally
            Site.SetRegistryValue("AllowPaths", Nothing)
        End Try
    End Sub
End Class
