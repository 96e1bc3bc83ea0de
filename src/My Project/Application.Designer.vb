Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.midaVo.midaVo
        End Sub
    End Class
End Namespace
