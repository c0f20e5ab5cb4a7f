Imports System.IO.Compression
Imports ActiveFile

Public Class ArchiveTests
    <Fact>
    Public Sub CreateArchiveZipsTheFolderWithoutItself()
        Site.Begin()
        Dim folder = Site.NewFolder("zip")
        IO.File.WriteAllText(folder & "/a.txt", "aaaa")
        IO.File.WriteAllText(folder & "/b.txt", "bbbbbbbb")
        Dim archive As New Archive()
        ' The archive is created inside the very folder being zipped; CreateArchive compares full
        ' paths to skip it, so only the two text files become entries.
        archive.CreateArchive(folder, folder & "\myzip.zip")
        Dim entries = archive.Entries(folder & "/myzip.zip")
        Assert.Equal(2, entries.Count)
        ' UnCompressedSize is the entry's uncompressed Length, the byte count written: 4 for
        ' "aaaa" and 8 for "bbbbbbbb".
        Assert.Equal(4, entries("a.txt").UnCompressedSize)
        Assert.Equal(8, entries("b.txt").UnCompressedSize)
        Assert.False(entries("b.txt").IsDirectory)
        Assert.True(entries("b.txt").CompressedSize > 0)
        ' Entry paths are bare file names, because CreateArchive names each entry with
        ' Path.GetFileName.
        Assert.Equal("b.txt", entries("b.txt").Path)
    End Sub

    <Fact>
    Public Sub AddCLRAddsToAnArchiveAndCloseArchiveWritesIt()
        Site.Begin()
        Dim folder = Site.NewFolder("zip")
        IO.File.WriteAllText(folder & "/a.txt", "aaaa")
        IO.File.WriteAllText(folder & "/c.txt", "cc")
        Dim archive As New Archive()
        Dim sZip = folder & "/new.zip", sFile = folder & "/a.txt"
        ' Level 6 maps to CompressionLevel.Optimal. With no TempDirectory the zip is opened in
        ' place, and CloseArchive writes it out.
        archive.AddCLR(sZip, sFile, False, False, 6, False)
        archive.CloseArchive()

        ' The upload page's way: worked on in a new temp folder, closed afterwards.
        archive = New Archive()
        Dim sTemp = folder
        ' CreateTempDir makes its new folder under the zip folder, so that folder then holds
        ' exactly one subfolder.
        archive.TempDirectory = archive.CreateTempDir(sTemp)
        Assert.Equal(archive.TempDirectory.TrimEnd("/"c), Assert.Single(IO.Directory.GetDirectories(folder)))
        sFile = folder & "/c.txt"
        ' Level 0 stores c.txt uncompressed. The existing new.zip is copied into the temp folder
        ' and extended there. On close it is copied back and the work copy is removed, which the
        ' entry list and the empty temp folder confirm.
        archive.AddCLR(sZip, sFile, False, False, 0, False)
        archive.CloseArchive()
        Using z = ZipFile.OpenRead(sZip)
            Assert.Equal({"a.txt", "c.txt"}, z.Entries.Select(Function(e) e.FullName).ToArray())
        End Using
        Assert.Empty(IO.Directory.GetFiles(archive.TempDirectory))
    End Sub

    <Fact>
    Public Sub AddCLRFlagsDeleteKeepPathAndClose()
        Site.Begin()
        Dim folder = Site.NewFolder("zip")
        IO.File.WriteAllText(folder & "/a.txt", "first")
        Dim archive As New Archive()
        Dim sZip = folder & "/flags.zip", sFile = folder & "/a.txt"
        ' DeleteSource removes a.txt once it is archived. IncludePath keeps the folders in the
        ' entry name, without a drive letter or leading slash. CloseAfterAdd writes the archive at
        ' once, so the next AddCLR call reopens it.
        archive.AddCLR(sZip, sFile, True, True, 9, True)
        Assert.False(IO.File.Exists(folder & "/a.txt"))
        IO.File.WriteAllText(folder & "/a.txt", "second")
        ' The same entry name comes again, so AddCLR deletes the old entry first; one entry
        ' remains, holding the 6 bytes of "second".
        archive.AddCLR(sZip, sFile, False, True, 9, True)
        Dim entry = Assert.Single(archive.Entries(sZip).Cast(Of ArchiveEntry)())
        Assert.Equal((folder & "/a.txt").TrimStart("/"c), entry.Path)
        Assert.Equal(6, entry.UnCompressedSize)
    End Sub
End Class
