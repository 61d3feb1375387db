''' <summary>
''' Checks the object list of the shared laser core: adding files by extension and by explicit type,
''' reading and changing position, size, rotation, repetitions, pens and names, reordering and
''' deleting, and converting between millimetres, pixels and bits. Every test works on the one Banco
''' fixture that xUnit hands to each class in the "Core" collection. That fixture's job survives
''' from test to test, so each test first calls NuovoJob or NuovoJobConDisegno. The assertions then
''' index objects in the order the test itself added them.
''' </summary>
<Collection("Core")>
Public Class OggettiTests
    ''' <summary>
    ''' Shared fixture: B.Laser keeps its state across tests and across the classes of the
    ''' collection.
    ''' </summary>
    Private ReadOnly B As Banco
    Private ReadOnly mm As UnitaMisura = UnitaMisura.Millimetri

    Public Sub New(ByVal banco As Banco)
        B = banco
    End Sub

    <Fact>
    Public Sub NuovoOggettoSecondoEstensioneETipo()
        ' The handler below fills this with the array the event last raised: per the asserts, one
        ' row per object, column 0 its file name and column 1 an Icon.
        Dim lista(,) As Object = Nothing
        Dim h As Global.DS4Core.DS4Core.ModificataListaOggettiEventHandler = Sub(items) lista = items
        ' The handler is removed in Finally, so that later events on the shared Laser never write
        ' into this test's closed-over local.
        AddHandler B.Laser.ModificataListaOggetti, h
        Try
            With B.Laser
                .NuovoJob()
                .NuovoOggetto(B.Dato("rettangolo.plt"))
                .NuovoOggetto(B.Immagine("figura.png", 8, 4))
                .NuovoOggetto(B.Immagine("figura.bmp", 6, 3, Imaging.ImageFormat.Bmp))
                ' The 8-bit BMP is added with an explicit type instead of the one its extension
                ' would give.
                .NuovoOggetto(B.Bmp8bit("grande.bmp", 5, 3), TipoOggetto.BigRaster)
                ' A .txt file adds nothing: the count just below stays at 4, and the later BMP
                ' lands at index 4.
                .NuovoOggetto(B.Dato("rettangolo.plt").Replace(".plt", ".txt"))
                Assert.Equal(4, lista.GetLength(0))
                ' Only bare file names appear in the list, without the fixture's folder.
                Assert.Equal({"rettangolo.plt", "figura.png", "figura.bmp", "grande.bmp"}, Enumerable.Range(0, 4).Select(Function(i) lista(i, 0)))
                Assert.All(Enumerable.Range(0, 4), Sub(i) Assert.IsType(Of Icon)(lista(i, 1)))
                Assert.Equal(TipoOggetto.Vettoriale, .Tipo(0))
                Assert.Equal(TipoOggetto.Raster, .Tipo(1))
                Assert.Equal(8.0, .Larghezza(1, UnitaMisura.Pixels))
                Assert.Equal(3.0, .Altezza(2, UnitaMisura.Pixels))
                ' The 8-bit BMP is read as it streams: 3780 pixels per metre.
                Assert.Equal(5.0, .Larghezza(3, UnitaMisura.Pixels))
                ' Worked: 5 px / 3780 px/m = 0.0013228 m, about 1.3228 mm.
                Assert.Equal(5 * 1000 / 3780, .Larghezza(3, mm), 6)
                ' One that gives no resolution is read at 96 DPI.
                .NuovoOggetto(B.Bmp8bit("senzadpi.bmp", 5, 3, 0), TipoOggetto.BigRaster)
                ' Worked: 5 px at 96 DPI is 5 × 25.4 / 96, about 1.3229 mm; index 4, because the
                ' .txt was never added.
                Assert.Equal(5 * 25.4 / 96, .Larghezza(4, mm), 6)
            End With
        Finally
            RemoveHandler B.Laser.ModificataListaOggetti, h
        End Try
    End Sub

    <Fact>
    Public Sub PosizioneDimensioniEPenneDellOggetto()
        B.NuovoJobConDisegno()
        With B.Laser
            ' ShiftObj is relative: two shifts of (2.5, -1) mm add up to a centre at (5, -2).
            .ShiftObj(0, 2.5, -1, mm)
            .ShiftObj(0, 2.5, -1, mm)
            Assert.Equal(5.0, .PosizioneX(0, mm), 6)
            Assert.Equal(-2.0, .PosizioneY(0, mm), 6)
            ' With the 20 x 10 mm drawing centred at (5, -2), its left edge is 5 - 10 = -5 and its
            ' top is -2 + 5 = 3, so Y grows upward.
            Assert.Equal(-5.0, .PosizioneX(0, mm, TipoCentro.TopLeft), 6)
            Assert.Equal(3.0, .PosizioneY(0, mm, TipoCentro.TopLeft), 6)
            ' 5 mm gives 1000 bits, i.e. 200 bits per millimetre.
            Assert.Equal(1000.0, .PosizioneX(0, UnitaMisura.Bits), 6)
            ' Setting the top-left X to 0 moves the centre to half the 20 mm width, 10.
            .PosizioneX(0, mm, TipoCentro.TopLeft) = 0
            Assert.Equal(10.0, .PosizioneX(0, mm), 6)
            .Rotazione(0) = 45
            ' ShiftObjRot adds to the current angle: 45 + 30 = 75.
            .ShiftObjRot(0, 30)
            Assert.Equal(75.0, .Rotazione(0))
            ' Proportions are locked: the 20 x 10 mm drawing keeps its ratio.
            .Altezza(0, mm) = 20
            Assert.Equal(40.0, .Larghezza(0, mm), 6)
            ' A 50 percent rescale takes the 40 x 20 mm object back to 20 x 10.
            .RiscalaDimensioneObj(0, 50)
            Assert.Equal(20.0, .Larghezza(0, mm), 6)
            Assert.Equal(10.0, .Altezza(0, mm), 6)
            .Ripetizioni(0) = 4
            Assert.Equal(4UI, .Ripetizioni(0))
            .AbilitaPenna(0, 0) = False
            Assert.False(.AbilitaPenna(0, 0))
            .NomeObj(0) = "logo"
            Assert.Equal("logo", .NomeObj(0))
            ' Index 3 does not exist: the getters give "" and 0 rather than throwing.
            Assert.Equal("", .NomeObj(3))
            Assert.Equal(0.0, .PosizioneX(3, mm))

            ' A 96 DPI picture brought to 192 DPI halves its size.
            .NuovoOggetto(B.Immagine("dpi.png", 10, 10))
            Dim larghezza As Double = .Larghezza(1, mm)
            ' 96 to 192 DPI doubles the pixel density, so each side takes half the millimetres.
            .RidimensionaDaDPIObj(1, 192, 192)
            Assert.Equal(larghezza / 2, .Larghezza(1, mm), 6)
            Assert.Equal(larghezza / 2, .Altezza(1, mm), 6)
        End With
    End Sub

    <Fact>
    Public Sub OrdineEdEliminazioneDegliOggetti()
        With B.Laser
            .NuovoJob()
            For Each nome As String In {"a.png", "b.png", "c.png"}
                .NuovoOggetto(B.Immagine(nome, 4, 4))
            Next
            ' Missing indices give "", so this string just shortens as objects are deleted.
            Dim Nomi As Func(Of String) = Function() .NomeObj(0) & .NomeObj(1) & .NomeObj(2)
            .ObjectSelected = 2
            ' SpostaSu swaps the selected object with the one before it, and the selection follows
            ' it to index 1.
            .SpostaSu()
            Assert.Equal("a.pngc.pngb.png", Nomi())
            Assert.Equal(1, .ObjectSelected)
            .SpostaGiu()
            Assert.Equal("a.pngb.pngc.png", Nomi())
            Assert.Equal(2, .ObjectSelected)
            ' SpostaOggetto(0) moves the selected c.png to the front, shifting the others down;
            ' the selection follows it.
            .SpostaOggetto(0)
            Assert.Equal("c.pnga.pngb.png", Nomi())
            Assert.Equal(0, .ObjectSelected)
            ' The first object cannot go up: it stays first and selected.
            .SpostaSu()
            Assert.Equal("c.pnga.pngb.png", Nomi())
            Assert.Equal(0, .ObjectSelected)
            ' After deleting index 0, a.png becomes index 0 and is the selected object.
            .EliminaObj(0)
            Assert.Equal("a.pngb.png", Nomi())
            Assert.Equal("a.png", .GetObjSelected.Nome)
            .EliminaObj(1)
            ' Index 5 is out of range; nothing changes and nothing is thrown.
            .EliminaObj(5)
            Assert.Equal("a.png", Nomi())
            Assert.Equal(0, .ObjectSelected)
            ' A drawing whose file is missing is added empty, and can be deleted.
            .NuovoOggetto(B.Dato("manca.plt"))
            .EliminaObj(1)
            Assert.Equal("a.png", Nomi())
        End With
    End Sub

    <Fact>
    Public Sub PosizioneEDimensioniInBit()
        Dim bit As UnitaMisura = UnitaMisura.Bits
        ' Index 0 is the fixture's drawing, index 1 the 40 x 20 px picture added next; the loops
        ' cover both vector and raster.
        B.NuovoJobConDisegno()
        With B.Laser
            .NuovoOggetto(B.Immagine("bit.png", 40, 20))
            ' 200 bits a millimetre: a corner in bits is the corner in millimetres, converted.
            Dim InBit = Sub(millimetri As Double, bits As Double) Assert.InRange(bits, millimetri * 200 - 1, millimetri * 200 + 1)
            For i As Integer = 0 To 1
                .PosizioneX(i, mm) = 10
                .PosizioneY(i, mm) = -20
                ' InBit allows ±1 bit for rounding between the two units.
                InBit(.PosizioneX(i, mm, TipoCentro.TopLeft), .PosizioneX(i, bit, TipoCentro.TopLeft))
                InBit(.PosizioneY(i, mm, TipoCentro.TopLeft), .PosizioneY(i, bit, TipoCentro.TopLeft))
                ' Putting the top-left corner at 0 bits puts the centre half a width right and
                ' half a height below the origin.
                .PosizioneX(i, bit, TipoCentro.TopLeft) = 0
                .PosizioneY(i, bit, TipoCentro.TopLeft) = 0
                Assert.Equal(.Larghezza(i, mm) / 2, .PosizioneX(i, mm), 6)
                Assert.Equal(-.Altezza(i, mm) / 2, .PosizioneY(i, mm), 6)
            Next
            ' The 40 x 20 pixel picture keeps its proportions.
            .Larghezza(1, bit) = 4000
            ' 4000 bits = 20 mm wide; the 2:1 picture follows with 10 mm high.
            Assert.Equal(20.0, .Larghezza(1, mm), 6)
            Assert.Equal(10.0, .Altezza(1, mm), 6)
            ' 1000 bits = 5 mm high, so the width drops to 10 mm.
            .Altezza(1, bit) = 1000
            Assert.Equal(10.0, .Larghezza(1, mm), 6)
            For i As Integer = 0 To 1
                .ObjectSelected = i
                ' Both objects have a 2:1 ratio and end at 20 x 10 mm, i.e. 4000 bits wide and
                ' 2000 high.
                .GetObjSelected.Dimensione(bit) = New DimensioneObj(2000, 4000)
                Assert.Equal(20.0, .Larghezza(i, mm), 6)
                Assert.Equal(10.0, .Altezza(i, mm), 6)
            Next
            ' With the axis locked, a raster's corners lie on its centre line, in bits too.
            Dim raster As DS4Raster = CType(.GetObjSelected, DS4Raster)
            raster.BloccaAsse = True
            Assert.All(raster.Angoli(bit).Concat(raster.AngoliAccelerazione(bit)), Sub(p) Assert.Equal(.PosizioneY(1, bit), p.Y, 6))
            ' The first acceleration corner's X, read in both units, must differ by the 200
            ' bits/mm factor.
            InBit(raster.AngoliAccelerazione(mm)(0).X, raster.AngoliAccelerazione(bit)(0).X)
        End With
    End Sub
End Class
