Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SHARCrashAnalyzer.FrmMain
        End Sub
    End Class
End Namespace
