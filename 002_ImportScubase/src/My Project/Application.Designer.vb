Namespace My
    ' The application framework (MyType WindowsForms) starts the wizard with Form1 as its main form.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.ImportScubase.Form1
        End Sub
    End Class
End Namespace
