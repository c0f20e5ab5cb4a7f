Imports ActiveFile

Public Class ProgressBarTests
    <Fact>
    Public Sub IdsStartAtOneAndWrapAfterThePool()
        ' Each test opens its own request, but the ID counter is shared: a second ProgressBar
        ' continues the numbering instead of restarting it.
        Site.Begin()
        Dim bar As New ProgressBar()
        Assert.Equal("AFPROGRESSBAR1", bar.GetID())
        Assert.Equal("AFPROGRESSBAR2", bar.GetID())
        Assert.Equal("AFPROGRESSBAR3", New ProgressBar().GetID())
        ' A pool size of 10 is not kept; the pool stays at 500.
        bar.PoolSize = 10
        Assert.Equal(500, bar.PoolSize)
        ' Calls 4 through 500 use up the pool, so call 501 wraps back to 1.
        For i = 4 To 500
            bar.GetID()
        Next
        Assert.Equal("AFPROGRESSBAR1", bar.GetID())
    End Sub

    <Fact>
    Public Sub ValuesAreSharedAcrossRequestsById()
        Site.Begin()
        Dim bar As New ProgressBar() With {.AppPrefix = "SHARED"}
        Dim id = bar.GetID()
        Assert.Equal("SHARED1", id)
        bar.TimerStart = 11
        bar.TotalBytes = 1000
        bar.CurrentBytes = 400
        bar.CurrentFile = "a.txt"
        bar.CurrentFileBytes = 300
        bar.TotalFileBytes = 600

        ' A new request with only the ID set reads back all six values, so they are kept by ID
        ' across requests.
        Site.Begin()
        Dim poll As New ProgressBar() With {.ProgressBarID = id}
        Assert.Equal(11, poll.TimerStart)
        Assert.Equal(1000, poll.TotalBytes)
        Assert.Equal(400, poll.CurrentBytes)
        Assert.Equal("a.txt", poll.CurrentFile)
        Assert.Equal(300, poll.CurrentFileBytes)
        Assert.Equal(600, poll.TotalFileBytes)
    End Sub
End Class
