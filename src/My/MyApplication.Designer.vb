Namespace My

    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.pSnowDodger2.frmMain
        End Sub
    End Class
End Namespace
