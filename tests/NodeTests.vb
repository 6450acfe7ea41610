<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class NodeTests

    'The node that all tests run, as the program runs one: a form's cycle timer runs on after it closes
    Friend Shared ReadOnly Node As New fNode

    'Runs the message loop, as the program does, until the condition holds or the time is up
    Friend Shared Function Pump(condition As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        Do Until condition() OrElse Now > until
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Return condition()
    End Function

    <Fact>
    Public Sub StartShowsTheNodeTitledAndMinimised()
        Node.Show()
        Assert.Equal("ActiveTrack|Data engine", Node.Text)
        Assert.True(Pump(Function() Node.WindowState = FormWindowState.Minimized))
    End Sub

    <Fact>
    Public Sub FeedbackPutsTheStampedMessageOnTop()
        Node.Feedback("first")
        Node.Feedback("second")
        Assert.Matches("^\d\d:\d\d:\d\d" & vbTab & "second$", CStr(Node.lstFeedback.Items(0)))
        Assert.EndsWith(vbTab & "first", CStr(Node.lstFeedback.Items(1)))
    End Sub

End Class
