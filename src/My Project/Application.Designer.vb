Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.JK_Import_KiP3.Form1
        End Sub
    End Class
End Namespace
