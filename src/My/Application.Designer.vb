Namespace My

    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.关联网页弹窗屏蔽工具.systemupdate
        End Sub
    End Class
End Namespace
