Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.update.Form_升级
        End Sub
    End Class
End Namespace
