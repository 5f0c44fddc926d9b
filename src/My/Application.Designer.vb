Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.WindowsApplication2.Form1
        End Sub

        ' Windows disposes the tray icon with Form1's components when the program ends. Mono's
        ' NotifyIcon does not join them, and its finalizer then keeps the process from ending,
        ' so the icon is disposed here.
        Protected Overrides Sub OnShutdown()
            My.Forms.m_Form1.NotifyIcon1.Dispose()
            MyBase.OnShutdown()
        End Sub
    End Class
End Namespace
