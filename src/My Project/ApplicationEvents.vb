Namespace My
    ' Events of the application (Startup, Shutdown, StartupNextInstance, UnhandledException).
    Partial Friend Class MyApplication
        ' The main form closes itself at the end of its Load. Its tray icon is taken away as it
        ' closes, while the window system is still there, rather than by the icon's finalizer
        ' after the window system has gone.
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            AddHandler FormMain.FormClosed, Sub(Aux_Form As Object, Aux_Event As FormClosedEventArgs) CType(Aux_Form, FormMain).NotifyIcon.Visible = False
        End Sub
    End Class
End Namespace
