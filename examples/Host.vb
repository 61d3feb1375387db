' Example host: a form with a PictureBox that DS4Core draws on. It connects to the board and
' imports each file named on the command line (.plt drawings, bitmaps).
Public Class Host
    Inherits Form

    Private ReadOnly Vista As New PictureBox With {.Dock = DockStyle.Fill}
    Private Laser As DS4Core.DS4Core

    Public Sub New()
        Text = "DS4Core"
        ClientSize = New Drawing.Size(600, 600)
        Controls.Add(Vista)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Laser = New DS4Core.DS4Core(Vista)
        Laser.Connetti()
        For Each file As String In Environment.GetCommandLineArgs().Skip(1)
            Laser.NuovoOggetto(IO.Path.GetFullPath(file))
        Next
    End Sub

    Public Shared Sub Main()
        Application.Run(New Host)
    End Sub
End Class
