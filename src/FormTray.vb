''' <summary>
''' Starts the application with the default FormTray as its main form.
''' </summary>
Public Class FormTray
    <STAThread>
    Shared Sub Main()
        Application.Run(My.Forms.FormTray)
    End Sub
End Class
