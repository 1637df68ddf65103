Namespace My

    ' The start: the application framework opens frmMain and ends when it closes.
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.EcAnagCnv.frmMain
        End Sub
    End Class

End Namespace
