<Collection("Core")>
Public Class VistaTests
    Private ReadOnly B As Banco

    Public Sub New(ByVal banco As Banco)
        B = banco
    End Sub

    <Fact>
    Public Sub AreaDiLavoroEAssiNeiColoriDiConfig()
        B.Laser.NuovoJob()
        B.Laser.AnnullaZoom()
        Dim bmp As Bitmap = B.Vista.Immagine()
        ' Config.xml: a 300 mm area at 1.5 px/mm, axes in Blue, centred in the 600 x 600 view.
        Assert.Equal(Color.Blue.ToArgb, bmp.GetPixel(300, 100).ToArgb)
        Assert.Equal(Color.Blue.ToArgb, bmp.GetPixel(100, 300).ToArgb)
        Assert.Equal(Color.Blue.ToArgb, bmp.GetPixel(75, 200).ToArgb)
        Assert.Equal(Color.Blue.ToArgb, bmp.GetPixel(200, 525).ToArgb)
        Assert.Equal(Color.White.ToArgb, bmp.GetPixel(200, 200).ToArgb)
        Assert.NotEqual(Color.Blue.ToArgb, bmp.GetPixel(40, 40).ToArgb)
    End Sub
End Class

<Collection("Core")>
Public Class VistaMouseTests
    Private ReadOnly B As Banco
    Private ReadOnly mm As UnitaMisura = UnitaMisura.Millimetri

    Public Sub New(ByVal banco As Banco)
        B = banco
    End Sub

    <Fact>
    Public Sub DisegnaOggettiCorniciEManiglie()
        B.NuovoJobConDisegno()
        B.Laser.NuovoOggetto(B.Immagine("vista.png", 40, 40))
        B.Laser.PosizioneX(1, mm) = -60
        B.Laser.ObjectSelected = 0
        Dim bmp As Bitmap = B.Vista.Immagine()
        ' The drawing (20 x 10 mm, 30 x 15 px, with its diagonal) in its pen's colour, with the
        ' selected frame and the corner handles; the picture at -60 mm with its own frame.
        Assert.Equal(Color.Black.ToArgb, bmp.GetPixel(300, 300).ToArgb)
        Assert.Equal(Color.Orange.ToArgb, bmp.GetPixel(318, 311).ToArgb)
        Assert.Equal(Color.Orange.ToArgb, bmp.GetPixel(282, 289).ToArgb)
        Assert.Contains(Color.Red.ToArgb, Enumerable.Range(290, 20).Select(Function(x) bmp.GetPixel(x, 292).ToArgb))
        Assert.Contains(Color.Gray.ToArgb, Enumerable.Range(200, 20).Select(Function(x) bmp.GetPixel(x, 292).ToArgb))
        Assert.Equal(Color.Orange.ToArgb, bmp.GetPixel(202 - 3, 292 - 3).ToArgb)
    End Sub

    <Fact>
    Public Sub TrascinaSpostaERidimensiona()
        B.NuovoJobConDisegno()
        Dim v As VistaDiProva = B.Vista
        ' A left drag on the body moves the drawing by 30 px = 20 mm each way.
        v.Mouse("Down", MouseButtons.Left, 300, 300)
        v.Mouse("Move", MouseButtons.Left, 330, 270)
        v.Mouse("Up", MouseButtons.Left, 330, 270)
        Assert.Equal(20.0, B.Laser.PosizioneX(0, mm), 6)
        Assert.Equal(20.0, B.Laser.PosizioneY(0, mm), 6)
        ' A drag on the bottom-right handle (the corner is at 345, 278 now) by 30 px widens it to
        ' 40 mm; the height follows, as proportions are locked. The view repaints between move
        ' and release.
        v.Mouse("Down", MouseButtons.Left, 348, 281)
        v.Mouse("Move", MouseButtons.Left, 378, 281)
        v.Immagine()
        v.Mouse("Up", MouseButtons.Left, 378, 281)
        Assert.Equal(40.0, B.Laser.Larghezza(0, mm), 0)
        Assert.Equal(20.0, B.Laser.Altezza(0, mm), 0)
        ' A left press on empty space drops the selection.
        v.Mouse("Down", MouseButtons.Left, 50, 50)
        v.Mouse("Up", MouseButtons.Left, 50, 50)
        Assert.Equal(-1, B.Laser.ObjectSelected)
    End Sub

    <Fact>
    Public Sub ManiglieDiOggettiRuotatiOCoperti()
        B.NuovoJobConDisegno()
        Dim v As VistaDiProva = B.Vista
        ' Turned by 180 degrees, the top-left handle shows at the bottom right: pressed and
        ' released there with no drag, it leaves the drawing as it was.
        B.Laser.Rotazione(0) = 180
        v.Mouse("Down", MouseButtons.Left, 318, 311)
        v.Immagine()
        v.Mouse("Up", MouseButtons.Left, 318, 311)
        Assert.Equal(20.0, B.Laser.Larghezza(0, mm), 6)
        Assert.Equal(10.0, B.Laser.Altezza(0, mm), 6)
        Assert.Equal(0.0, B.Laser.PosizioneX(0, mm), 6)
        B.Laser.Rotazione(0) = 0
        ' A picture over the drawing's top-left handle: a press there takes the picture, and a
        ' drag moves it by 30 px = 20 mm.
        B.Laser.NuovoOggetto(B.Immagine("sopra.png", 40, 40))
        B.Laser.PosizioneX(1, mm) = -10
        B.Laser.PosizioneY(1, mm) = 5
        Dim larghezza As Double = B.Laser.Larghezza(1, mm)
        v.Mouse("Down", MouseButtons.Left, 283, 290)
        v.Mouse("Move", MouseButtons.Left, 313, 290)
        v.Immagine()
        v.Mouse("Up", MouseButtons.Left, 313, 290)
        Assert.Equal(1, B.Laser.ObjectSelected)
        Assert.Equal(10.0, B.Laser.PosizioneX(1, mm), 6)
        Assert.Equal(larghezza, B.Laser.Larghezza(1, mm), 6)
        Assert.Equal(20.0, B.Laser.Larghezza(0, mm), 6)
    End Sub

    <Fact>
    Public Sub PanZoomERicentra()
        B.Laser.NuovoJob()
        B.Laser.AnnullaZoom()
        Dim v As VistaDiProva = B.Vista
        Try
            ' A middle drag pans the plane: the Y axis follows from x 300 to 350.
            v.Mouse("Down", MouseButtons.Middle, 100, 100)
            v.Mouse("Move", MouseButtons.Middle, 150, 120)
            v.Mouse("Up", MouseButtons.Middle, 150, 120)
            Assert.Equal(Color.Blue.ToArgb, v.Immagine().GetPixel(350, 200).ToArgb)
            ' Ricentra puts the origin back at the view's centre.
            B.Laser.Ricentra()
            Assert.Equal(Color.Blue.ToArgb, v.Immagine().GetPixel(300, 200).ToArgb)

            ' At 50% the 300 mm area is 225 px wide: its frame is at x 188.
            Assert.Equal(Color.White.ToArgb, v.Immagine().GetPixel(188, 250).ToArgb)
            B.Laser.SetZoom(50)
            B.Laser.SetZoom(5)
            Assert.Equal(50.0, B.Laser.GetZoom())
            Assert.Equal(Color.Blue.ToArgb, v.Immagine().GetPixel(188, 250).ToArgb)
        Finally
            B.Laser.AnnullaZoom()
        End Try
        Assert.Equal(100.0, B.Laser.GetZoom())
    End Sub

    <Fact>
    Public Sub BarraDelBufferCircolare()
        Dim barra As New ProgressBar With {.Value = 50}
        B.Laser.BarraBufferCircolare(barra)
        Banco.Attendi(Function() barra.Value = 0)
    End Sub
End Class
