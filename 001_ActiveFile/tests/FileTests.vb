Imports ActiveFile

Public Class FileTests
    <Fact>
    Public Sub AListedFileReportsItsParts()
        Site.Begin()
        Dim folder = Site.NewFolder("file")
        IO.File.WriteAllText(folder & "/photo.jpg", "12345678")
        IO.File.SetLastWriteTime(folder & "/photo.jpg", New Date(2021, 3, 4, 5, 6, 7))
        Dim d As New ActiveFile.Directory()
        d.Path = folder
        ' files(1) is the one file in the folder; its Name is the full path that the listing
        ' built.
        Dim f = d.files(1)
        Assert.Equal(folder & "/photo.jpg", f.Name)
        Assert.Equal("photo.jpg", f.FileName)
        Assert.Equal(".jpg", f.FileExtension)
        Assert.Equal(8, f.Size)
        Assert.Equal(New Date(2021, 3, 4, 5, 6, 7), f.LastModified)
        Assert.Equal("image/jpeg", f.MimeType)
        ' FileType follows the registry chain from .jpg to its class, so this expects that class
        ' to be described as "JPEG Image".
        Assert.Equal("JPEG Image", f.FileType)
        Assert.True(f.Exists)
        Assert.False(f.IsDirectory())
        IO.File.AppendAllText(folder & "/photo.jpg", "9")
        ' Size is cached after the first read. Refresh rereads it from disk, so the appended byte
        ' shows as 9.
        f.Refresh()
        Assert.Equal(9, f.Size)
        f.Delete()
        Assert.False(f.Exists)
    End Sub

    <Fact>
    Public Sub AnUnknownExtensionIsApplicationUnknown()
        Site.Begin()
        Dim f As New File()
        ' An extension with no registry class gives an empty FileType, and MimeType answers
        ' "application/unknown".
        f.Name = Site.Root & "x.unknownext"
        Assert.Equal("application/unknown", f.MimeType)
        Assert.Equal("", f.FileType)
    End Sub

    <Fact>
    Public Sub CreateTempMakesANewEmptyFile()
        Site.Begin()
        Dim folder = Site.NewFolder("file")
        Dim a As New File(), b As New File()
        a.CreateTemp(folder)
        b.CreateTemp(folder)
        ' Each CreateTemp makes its own empty file, so two calls leave two distinct files and
        ' names.
        Assert.NotEqual(a.Name, b.Name)
        Assert.True(a.Exists)
        Assert.Equal(0, a.Size)
        Assert.Equal(2, IO.Directory.GetFiles(folder).Length)
    End Sub

    <Fact>
    Public Sub DownloadWritesTheBytesAndTheContentType()
        Dim context = Site.Begin()
        Dim folder = Site.NewFolder("file")
        IO.File.WriteAllText(folder & "/page.htm", "<p>hi</p>")
        Dim f As New File()
        f.Name = folder & "/page.htm"
        ' A chunk size of 4 sends the 9-byte page in three flushed writes (4, 4 and 1). The
        ' download name with True adds an attachment Content-Disposition header.
        f.DownloadCLR(Nothing, "page.htm", True, 4)
        ' As UploadDB's download goes on: the file is deleted and the page redirects.
        f.Delete()
        ' Every chunk was already flushed, so neither the deletion nor the redirect removes the
        ' bytes. Any exception from Redirect is ignored.
        Record.Exception(Sub() context.Response.Redirect("AFDBase.aspx", False))
        Assert.StartsWith("<p>hi</p>", Site.Output.ToString())
        ' ContentType was Nothing, so the response takes the MimeType of .htm.
        Assert.Equal("text/html", context.Response.ContentType)
    End Sub
End Class
