<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class NodeTests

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
        Using f As New fNode
            f.Show()
            Assert.Equal("ActiveTrack|Data engine", f.Text)
            Assert.True(Pump(Function() f.WindowState = FormWindowState.Minimized))
        End Using
    End Sub

    <Fact>
    Public Sub FeedbackPutsTheStampedMessageOnTop()
        Using f As New fNode
            f.Feedback("first")
            f.Feedback("second")
            Assert.Equal(2, f.lstFeedback.Items.Count)
            Assert.Matches("^\d\d:\d\d:\d\d" & vbTab & "second$", CStr(f.lstFeedback.Items(0)))
        End Using
    End Sub

End Class
