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
