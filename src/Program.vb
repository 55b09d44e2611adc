' Starts the app: shows a splash form for about 1.2 seconds, disposes it, then runs the main form.
Imports System.Windows.Forms

Module Program
    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Using splash As New SplashForm()
            splash.Show()
            splash.Refresh()
            Application.DoEvents()
            Threading.Thread.Sleep(1200)
        End Using
        Application.Run(New MainForm())
    End Sub
End Module
