Namespace My
    Partial Friend Class MyApplication
        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SDRPlay2RSS.SDRPlay2RSS
        End Sub
    End Class
End Namespace
