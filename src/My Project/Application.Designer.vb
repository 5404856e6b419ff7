Namespace My
    Partial Friend Class MyApplication
        ' Names the main form for the Sub Main that the compiler makes for MyType WindowsForms. The
        ' form's default instance is the running window, since allgemein reads it through main.
        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.QuaroNia.main
        End Sub
    End Class
End Namespace
