Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            ' The application starts by showing whatever form is assigned to MainForm here.
            Me.MainForm = Global.TELRIREL.frm0000Cancel
        End Sub
    End Class
End Namespace
