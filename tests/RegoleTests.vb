' The rules the jobs rest on: Binary (bits, checksums) and globali (geometry, rounding, XML,
' image filters).
Public Class RegoleTests
    <Fact>
    Public Sub BitEChecksum()
        ' v is changed in place by the Binary calls below.
        Dim v As Object = 0
        Binary.SetBit(v, 3)
        Binary.SetBit(v, 0)
        ' Bits 3 and 0 set: 8 + 1 = 9.
        Assert.Equal(9, v)
        Binary.ClearBit(v, 3)
        Binary.ToggleBit(v, 2)
        Assert.Equal(3, v)
        ' 180 is 10110100 in binary: bit 2 is 1, bit 0 is 0.
        Assert.True(Binary.ReadBit(180, 2))
        Assert.False(Binary.ReadBit(180, 0))
        ' Worked: 180 shifted right by 2 is 45 (101101); its low 3 bits, 101, give 5.
        Assert.Equal(5, Binary.ReadBits(180, 2, 3))
        ' A length of 0 reads nothing and gives 0.
        Assert.Equal(0, Binary.ReadBits(180, 2, 0))
        Assert.Equal(&H233D, Binary.ReadBits(&H233D5040UI, 16, 16))
        Assert.Equal("0", Binary.ToBinary(0))
        Assert.Equal("1101", Binary.ToBinary(13))
        ' -5 is shown as its 32-bit two's complement: 29 ones, then 011.
        Assert.Equal(New String("1"c, 29) & "011", Binary.ToBinary(-5))
        Dim b As Object = 60
        Binary.ComplementByte(b, 8)
        ' 60 is 00111100; complementing 8 bits gives 11000011 = 195.
        Assert.Equal(195, b)
        Assert.Equal(203, Binary.CalcCheckSumSHS(4660))
    End Sub

    <Fact>
    Public Sub GeometriaDeiPunti()
        ' Turning (2, 1) by 90 degrees about (1, 1) gives (1, 2): degrees, counter-clockwise with
        ' Y up.
        Dim p As DS4pointDouble = RuotaPunto(New DS4pointDouble(2, 1), New DS4pointDouble(1, 1), 90)
        Assert.Equal(1.0, p.X, 9)
        Assert.Equal(2.0, p.Y, 9)
        ' The square repeats its first point and the triangle below does not; both are tested.
        Dim quadrato() As DS4pointDouble = {New DS4pointDouble(0, 0), New DS4pointDouble(4, 0), New DS4pointDouble(4, 4), New DS4pointDouble(0, 4), New DS4pointDouble(0, 0)}
        Assert.True(InsidePolygon(quadrato, New DS4pointDouble(1, 3)))
        Assert.False(InsidePolygon(quadrato, New DS4pointDouble(5, 3)))
        Dim triangolo() As DS4pointDouble = {New DS4pointDouble(0, 0), New DS4pointDouble(4, 0), New DS4pointDouble(0, 4)}
        Assert.True(InsidePolygon(triangolo, New DS4pointDouble(1, 1)))
        Assert.False(InsidePolygon(triangolo, New DS4pointDouble(3, 3)))
        Dim x As DS4pointDouble = IntersectSegment(New DS4pointDouble(0, 0), New DS4pointDouble(4, 4), New DS4pointDouble(0, 4), New DS4pointDouble(4, 0))
        Assert.Equal({2.0, 2.0}, {x.X, x.Y})
        ' Parallel segments have no crossing, and the result is (0, 0).
        Dim parallele As DS4pointDouble = IntersectSegment(New DS4pointDouble(0, 0), New DS4pointDouble(4, 0), New DS4pointDouble(0, 1), New DS4pointDouble(4, 1))
        Assert.Equal({0.0, 0.0}, {parallele.X, parallele.Y})
        Assert.Equal(5.0, DistanzaTraPunti(New DS4pointDouble(0, 0), New DS4pointDouble(3, 4)))
    End Sub

    <Fact>
    Public Sub PassoDeiPixelConProporzioniBloccate()
        ' From zero there is no ratio to keep: each pitch is set alone, then they move together.
        Dim info As New ImageInfo
        info.DistanzaVerticale = 0.1
        info.DistanzaOrizzontale = 0.2
        ' A 0.1 mm pitch gives 25.4 / 0.1 = 254 DPI.
        Assert.Equal(254.0, info.DPIVerticali, 6)
        info.DistanzaVerticale = 0.2
        ' The vertical pitch doubled from 0.1 to 0.2, so the horizontal one doubles from 0.2 to
        ' 0.4.
        Assert.Equal(0.4, info.DistanzaOrizzontale, 9)
    End Sub

    <Fact>
    Public Sub ArrotondamentiELetturaXML()
        Assert.Equal(1.3, globali.Round(1.21, 0.1, TipoArrotondamento.Eccesso), 9)
        Assert.Equal(1.2, globali.Round(1.29, 0.1, TipoArrotondamento.Difetto), 9)
        ' A value already on the step stays as it is.
        Assert.Equal(1.5, globali.Round(1.5, 0.5))
        ' 2.5 gives 2 by default, not 3.
        Assert.Equal(2, RoundInt(2.5))
        Assert.Equal(3, RoundInt(2.1, TipoArrotondamento.Eccesso))
        ' Difetto goes down to -3 on negatives, not toward zero.
        Assert.Equal(-3, RoundInt(-2.1, TipoArrotondamento.Difetto))
        Dim valore As String = Nothing
        ' With an empty attribute name, the element's text is read; with a name, as below, that
        ' attribute's value is read.
        ReadFromXML("<Data><DIO>1F</DIO></Data>", 0, "DIO", "", valore)
        Assert.Equal("1F", valore)
        ReadFromXML("<a><b n='x'/></a>", 0, "b", "n", valore)
        Assert.Equal("x", valore)
        ' Empty XML yields "", overwriting the "x" left by the call before.
        ReadFromXML("", 0, "b", "", valore)
        Assert.Equal("", valore)
    End Sub

    <Fact>
    Public Sub FiltriDiImmagine()
        Using rosso As New Bitmap(2, 2)
            rosso.SetPixel(0, 0, Color.FromArgb(255, 0, 0))
            Dim negativo As Bitmap = CType(InvertiColoriImmmagine(rosso), Bitmap)
            Assert.Equal(Color.FromArgb(0, 255, 255).ToArgb, negativo.GetPixel(0, 0).ToArgb)
            Dim trasparente As Bitmap = CType(ImageTrasparent(rosso, 0.5), Bitmap)
            ' Half of 255 is 127.5, so the alpha may round either way.
            Assert.InRange(trasparente.GetPixel(0, 0).A, 126, 128)
            Dim grigio As Image = rosso
            ' The grey result is read back through the same variable.
            ToScalaDiGrigi(grigio)
            Dim c As Color = CType(grigio, Bitmap).GetPixel(0, 0)
            ' Pure red becomes a grey of about 0.3 × 255; the three channels are equal.
            Assert.InRange(c.R, 75, 77)
            Assert.Equal(c.R, c.G)
            Assert.Equal(c.G, c.B)
        End Using
    End Sub
End Class
