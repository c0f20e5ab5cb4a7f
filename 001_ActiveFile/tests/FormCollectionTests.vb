Imports ActiveFile

Public Class FormCollectionTests
    <Fact>
    Public Sub InputsAreReachedByNameAndPosition()
        Site.BeginPost({("a", "1"), ("b", "2")}, {})
        Dim p As New Post()
        p.Upload(Site.NewFolder("form"), Post.AF_UPLOAD_TYPE.AF_UPLOAD_OVERWRITE, False)
        Dim inputs = p.FormInputsCLR
        Assert.Equal("2", inputs(2).Value.Item())
        Assert.Equal("b", inputs("b").Name)
        Dim names As New List(Of String)
        For Each f As FormInput In inputs
            names.Add(f.Name)
        Next
        Assert.Equal({"a", "b"}, names.ToArray())
        ' An unknown name returns an input of that name with an empty value. The count then reads
        ' 3, so the lookup added it.
        Dim unknown = inputs("missing")
        Assert.Equal("missing", unknown.Name)
        Assert.Equal("", unknown.Value.Item())
        Assert.Equal(3, inputs.Count)
        ' Position 9 is past the inputs and raises an error.
        Assert.NotEqual(0, Site.ErrorNumber(Sub() inputs.Item(9).Name.ToString()))
    End Sub

    <Fact>
    Public Sub ValuesAreJoinedByLinesUnlessMulti()
        Site.Begin()
        Dim v As New cFormValue()
        Assert.Equal("", v.Item())
        v.Add("a")
        v.Add("b")
        ' Item with no index joins all values with CRLF; an index returns that one value, counted
        ' from 1.
        Assert.Equal("a" & vbCrLf & "b", v.Item())
        Assert.Equal("b", v.Item(2))
        Assert.Equal(2, v.Count)
    End Sub

    <Fact>
    Public Sub AFormInputIsReadOnly()
        Site.Begin()
        Dim f As New FormInput()
        ' Each FormInput setter raises its own number: 9001 for File, 9008 for ContentType and
        ' 9009 for Name.
        Assert.Equal(9001, Site.ErrorNumber(Sub() f.File = New File()))
        Assert.Equal(9008, Site.ErrorNumber(Sub() f.ContentType = "x"))
        Assert.Equal(9009, Site.ErrorNumber(Sub() f.Name = "x"))
    End Sub
End Class
