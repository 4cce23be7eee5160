Namespace My
    ' Starts the program through the Visual Basic application framework: the Dashboard window is
    ' the main form.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = New Dashboard()
        End Sub
    End Class
End Namespace
