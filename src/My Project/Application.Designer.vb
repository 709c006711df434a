Namespace My

    'The start: the compiler's Sub Main runs MyApplication, which opens the TrayManager form.
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.TrayManager.TrayManager
        End Sub
    End Class

End Namespace
