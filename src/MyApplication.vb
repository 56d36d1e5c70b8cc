Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            ' Uses frmMain's default instance, which Visual Basic creates on first access.
            Me.MainForm = Global.Data_Loader.frmMain
        End Sub
    End Class
End Namespace
