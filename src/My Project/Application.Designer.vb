Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Bermuda_Game.GameForm
        End Sub
    End Class
End Namespace
