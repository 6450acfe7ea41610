Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.WelleRia.fNode
        End Sub

    End Class

End Namespace
