Namespace My

    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.DataReader_to_Fetch_OUTPUT_Parms.Form1
        End Sub
    End Class
End Namespace
