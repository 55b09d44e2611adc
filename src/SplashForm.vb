Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Shows a borderless, screen-centered 800x420 window on a dark blue background, filled either by a
''' stretched image from disk or by a gold text label, and is fully built in its constructor.
''' </summary>
Public Class SplashForm
    Inherits Form

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(800, 420)
        BackColor = Color.FromArgb(9, 30, 54)
        ' The image is optional. If Assets\Splash.png is not beside the executable, a text label
        ' is shown on the same background instead.
        Dim fileSplash = Path.Combine(AppContext.BaseDirectory, "Assets", "Splash.png")
        If File.Exists(fileSplash) Then
            Dim immagine = Image.FromFile(fileSplash)
            BackgroundImage = immagine
            ' Image.FromFile keeps the file locked and holds GDI+ resources until disposed, so the
            ' image is released together with the form.
            AddHandler Disposed, Sub() immagine.Dispose()
            BackgroundImageLayout = ImageLayout.Stretch
        Else
            ' Docked to Fill with middle-center alignment, the label covers the whole client area
            ' and centers its three lines.
            Controls.Add(New Label() With {
                .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleCenter,
                .ForeColor = Color.Gold,
                .Font = New Font("Segoe UI", 22, FontStyle.Bold),
                .Text = "TRANSPORTATION OPTIMIZER 1.0" & vbCrLf & "Metodo del trasporto" & vbCrLf & "Ing. Paolo Verdi"
            })
        End If
    End Sub
End Class
