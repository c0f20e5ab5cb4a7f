Imports System.Text
Imports ActiveFile

Public Class UploadTests
    Private Shared ReadOnly Hello As Byte() = Encoding.ASCII.GetBytes("hello")

    ''' <summary>
    ''' Runs Post.Upload with False as its third argument and returns the inputs keyed by form input
    ''' name. A Post passed in keeps the limits the caller set on it.
    ''' </summary>
    Private Shared Function Upload(folder As String, method As Post.AF_UPLOAD_TYPE, Optional post As Post = Nothing) As cFormInput
        If post Is Nothing Then post = New Post()
        post.Upload(folder, method, False)
        Return post.FormInputsCLR
    End Function

    <Fact>
    Public Sub UseTempSavesTheUploadUnderANewName()
        Dim folder = Site.NewFolder("up")
        Site.BeginPost({("t", "x")}, {("FILE", "a.txt", Hello)})
        ' With USETEMP, File.FileName is a new .tmp name, File.Name is the saved path, and Value
        ' still holds the client's name, a.txt.
        Dim f = Upload(folder, Post.AF_UPLOAD_TYPE.AF_UPLOAD_USETEMP)("FILE")
        Assert.EndsWith(".tmp", f.File.FileName)
        Assert.Equal("hello", IO.File.ReadAllText(f.File.Name))
        Assert.Equal("a.txt", f.Value.Item())
    End Sub

    ''' <summary>The folder as a virtual path of the site.</summary>
    Private Shared Function Virtual(folder As String) As String
        ' For example, Root & "up-1a2b3c4d" becomes "/up-1a2b3c4d", which Site's Worker.MapPath
        ' maps back under Root.
        Return "/" & IO.Path.GetFileName(folder)
    End Function

    <Fact>
    Public Sub OverwriteReplacesTheFile()
        Dim folder = Site.NewFolder("up")
        IO.File.WriteAllText(folder & "/a.txt", "old content")
        Site.BeginPost({}, {("FILE", "a.txt", Hello)})
        Dim f = Upload(Virtual(folder), Post.AF_UPLOAD_TYPE.AF_UPLOAD_OVERWRITE)("FILE")
        Assert.Equal("hello", IO.File.ReadAllText(folder & "/a.txt"))
        Assert.Equal("a.txt", f.File.FileName)
        Assert.Equal(5, f.File.Size)
        Assert.Equal("FILE", f.Name)
        ' text/plain is expected even though BeginPost sends every file part as
        ' application/octet-stream.
        Assert.Equal("text/plain", f.ContentType)
    End Sub

    <Fact>
    Public Sub MakeVersionsNumbersTheNewFile()
        Dim folder = Site.NewFolder("up")
        IO.File.WriteAllText(folder & "/a.txt", "old")
        Site.BeginPost({}, {("FILE", "a.txt", Hello)})
        Dim f = Upload(folder, Post.AF_UPLOAD_TYPE.AF_UPLOAD_MAKEVERSIONS)("FILE")
        ' With MAKEVERSIONS the existing a.txt is left alone, and the upload is saved beside it as
        ' a(1).txt.
        Assert.Equal("a(1).txt", f.File.FileName)
        Assert.Equal("old", IO.File.ReadAllText(folder & "/a.txt"))
        Assert.Equal("hello", IO.File.ReadAllText(folder & "/a(1).txt"))
    End Sub

    <Fact>
    Public Sub ErrorIfExistsSavesANewFileAndRaises9029ForAnExistingOne()
        Dim folder = Site.NewFolder("up")
        Site.BeginPost({}, {("FILE", "a.txt", Hello)})
        Upload(Virtual(folder), Post.AF_UPLOAD_TYPE.AF_UPLOAD_ERRORIFEXISTS)
        Assert.Equal("hello", IO.File.ReadAllText(folder & "/a.txt"))
        Site.BeginPost({}, {("FILE", "a.txt", Encoding.ASCII.GetBytes("new"))})
        ' The second upload uses the same name, so it raises 9029 and the first file keeps its
        ' content.
        Assert.Equal(9029, Site.ErrorNumber(Sub() Upload(Virtual(folder), Post.AF_UPLOAD_TYPE.AF_UPLOAD_ERRORIFEXISTS)))
        Assert.Equal("hello", IO.File.ReadAllText(folder & "/a.txt"))
    End Sub

    <Fact>
    Public Sub InMemoryKeepsTheBytesAndDownloadsThem()
        Dim folder = Site.NewFolder("up")
        Dim context = Site.BeginPost({}, {("FILE", "a.txt", Hello)})
        ' With INMEMORY nothing is written to the folder; the 5 bytes stay on the File object.
        Dim f = Upload(folder, Post.AF_UPLOAD_TYPE.AF_UPLOAD_INMEMORY)("FILE").File
        Assert.True(f.InMemory)
        Assert.Equal(5, f.Size)
        Assert.Empty(IO.Directory.GetFiles(folder))
        f.DownloadCLR()
        ' The response is flushed so that the downloaded bytes reach Site.Output before it is
        ' read.
        context.Response.Flush()
        Assert.Equal("hello", Site.Output.ToString())
    End Sub

    <Fact>
    Public Sub SizeLimitsRaise9029AndRemoveTheSavedFiles()
        Dim folder = Site.NewFolder("up")
        ' New Byte(99) holds 100 bytes, over the limit of 50. A, at 5 bytes, fits on its own but
        ' must be gone afterward too.
        Site.BeginPost({}, {("A", "a.txt", Hello), ("B", "b.txt", New Byte(99) {})})
        Dim p As New Post() With {.MaxFileSize = 50}
        Assert.Equal(9029, Site.ErrorNumber(Sub() Upload(folder, Post.AF_UPLOAD_TYPE.AF_UPLOAD_OVERWRITE, p)))
        Assert.Empty(IO.Directory.GetFiles(folder))

        Site.BeginPost({}, {("A", "a.txt", Hello), ("B", "b.txt", Hello)})
        ' Each 5-byte file fits on its own, but together they make 10 bytes, over the total limit
        ' of 8.
        p = New Post() With {.MaxTotalFileSize = 8}
        Assert.Equal(9029, Site.ErrorNumber(Sub() Upload(folder, Post.AF_UPLOAD_TYPE.AF_UPLOAD_OVERWRITE, p)))
        Assert.Empty(IO.Directory.GetFiles(folder))
    End Sub

    <Fact>
    Public Sub ARequestThatIsNotMultipartRaises9002()
        ' A URL-encoded body is not multipart, so Upload raises 9002.
        Site.Begin(Encoding.ASCII.GetBytes("a=b"), "application/x-www-form-urlencoded")
        Assert.Equal(9002, Site.ErrorNumber(Sub() Upload(Site.NewFolder("up"), Post.AF_UPLOAD_TYPE.AF_UPLOAD_OVERWRITE)))
    End Sub

    <Fact>
    Public Sub TheUploadFolderIsCreatedWhenMissing()
        ' As the archive page names it: a drive folder of the working folder, two levels new.
        Dim top = "c:\new-" & Guid.NewGuid().ToString("N")
        ' "c:" becomes a folder in the working folder, so the backslash path below resolves under
        ' it.
        IO.Directory.CreateDirectory("c:")
        Site.BeginPost({}, {("FILE", "a.txt", Hello)})
        ' Neither the top folder nor inner exists yet; the upload has to create both levels.
        Upload(top & "\inner\", Post.AF_UPLOAD_TYPE.AF_UPLOAD_OVERWRITE)
        Assert.Equal("hello", IO.File.ReadAllText(top.Replace("\", "/") & "/inner/a.txt"))
        IO.Directory.Delete(top.Replace("\", "/"), True)
    End Sub

    <Fact>
    Public Sub InputsThatShareANameAreOneMultiValuedInput()
        ' The two "c" fields merge into one input, so Count is 2, not 3.
        Site.BeginPost({("c", "a"), ("c", "b"), ("t", "x")}, {})
        Dim inputs = Upload(Site.NewFolder("up"), Post.AF_UPLOAD_TYPE.AF_UPLOAD_OVERWRITE)
        Assert.Equal(2, inputs.Count)
        ' Item() with no index joins the values with ", ", and Item(2) is the second value, so
        ' indexes start at 1.
        Assert.Equal("a, b", inputs("c").Value.Item())
        Assert.Equal("b", inputs("c").Value.Item(2))
        Assert.Equal("x", inputs("t").Value.Item())
    End Sub

    <Fact>
    Public Sub FormInputsIsReadOnly()
        Site.BeginPost({}, {})
        ' Assigning FormInputsCLR raises 9010.
        Assert.Equal(9010, Site.ErrorNumber(Sub() CType(New Post(), Post).FormInputsCLR = New cFormInput()))
    End Sub

    <Fact>
    Public Sub SettingsTakeEffect()
        Dim folder = Site.NewFolder("up")
        ' A MacBinary file: 128-byte header naming a 5-byte data fork and a resource fork.
        Dim mac(128 + 5 + 4 - 1) As Byte
        ' The array is 137 bytes: the 128-byte header, then the 5 data bytes and 4 resource bytes.
        mac(1) = 5
        Encoding.ASCII.GetBytes("a.txt").CopyTo(mac, 2)
        mac(86) = 5
        mac(90) = 4
        Hello.CopyTo(mac, 128)
        Dim context = Site.BeginPost({("n", "caf" & ChrW(&HE9))}, {("FILE", "a.txt", mac)})
        ' A page reads the form before the library runs.
        Assert.Equal("caf" & ChrW(&HE9), context.Request.Form("n"))
        Dim bar As New ProgressBar() With {.AppPrefix = "UPLOAD"}
        Dim id = bar.GetID()
        Dim dump As New File(), trace As New File()
        dump.Name = folder & "/dump.bin"
        trace.Name = folder & "/trace.log"
        ' The trace file records each input and file, and the dump file records the request body.
        Dim p As New Post() With {.ProgressBarID = id, .DumpFile = dump, .TraceFile = trace, .CodePage = 28591}
        p.Upload(folder, Post.AF_UPLOAD_TYPE.AF_UPLOAD_OVERWRITE, True)
        Dim inputs = p.FormInputsCLR

        ' Only the 5-byte data fork lands in a.txt; the header and the resource fork are left out.
        Assert.Equal("hello", IO.File.ReadAllText(folder & "/a.txt"))
        ' The dump is as long as the whole request body.
        Assert.Equal(context.Request.TotalBytes, IO.File.ReadAllBytes(folder & "/dump.bin").Length)
        Dim log = IO.File.ReadAllText(folder & "/trace.log")
        Assert.Contains("Input n", log)
        Assert.Contains("File FILE", log)
        ' The UTF-8 bytes of "é" read as ISO-8859-1 are two characters.
        Assert.Equal("caf" & ChrW(&HC3) & ChrW(&HA9), inputs("n").Value.Item())
        ' A reader with only the ID set sees what the upload reported.
        Dim reader As New ProgressBar() With {.ProgressBarID = id}
        Assert.Equal(context.Request.TotalBytes, reader.TotalBytes)
        Assert.Equal("a.txt", reader.CurrentFile)
        ' The file counts equal the raw 137 bytes sent, not the 5 bytes saved.
        Assert.Equal(mac.Length, reader.TotalFileBytes)
        Assert.Equal(mac.Length, reader.CurrentBytes)
    End Sub
End Class
