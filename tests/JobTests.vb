Imports System.IO

<Collection("Core")>
Public Class JobTests
    Private ReadOnly B As Banco
    Private ReadOnly mm As UnitaMisura = UnitaMisura.Millimetri

    Public Sub New(ByVal banco As Banco)
        B = banco
    End Sub

    <Fact>
    Public Sub SalvaECaricaJobConDueLayer()
        With B.Laser
            .NuovoJob()
            .NuovoOggetto(B.Dato("rettangolo.plt"))
            .PosizioneX(0, mm) = 12.5
            .PosizioneY(0, mm) = -7.5
            .Rotazione(0) = 30
            .Larghezza(0, mm) = 40
            .Ripetizioni(0) = 3
            .AbilitaPenna(0, 0) = False
            .NomeLayerSelected = "Vettori"
            ' AddLayer(1) adds the second layer and selects it, so the next name and object go to
            ' that layer.
            .AddLayer(1)
            .NomeLayerSelected = "Immagini"
            .NuovoOggetto(B.Immagine("foto.png", 20, 10))
            .PosizioneX(0, mm) = -30
            .Ripetizioni(0) = 2
            .AbilitaPenna(0, 7) = False

            ' Saved in an existing folder with the job's name, the layers go under that folder.
            Dim cartella As String = Path.Combine(B.Cartella, "Lavori")
            If Directory.Exists(cartella) Then Directory.Delete(cartella, True)
            Directory.CreateDirectory(Path.Combine(cartella, "prova"))
            ' Written with backslashes, as the core writes its own paths.
            Dim job As String = B.Percorso("Lavori\prova\prova.job")
            ' The layers are saved under Layers\prova beneath the job's folder, each named after
            ' the job and the layer.
            .SalvaJob(job, True)
            Assert.True(File.Exists(Path.Combine(cartella, "prova", "Layers", "prova", "prova_Vettori.lay")))
            Assert.True(File.Exists(Path.Combine(cartella, "prova", "Layers", "prova", "prova_Immagini.lay")))

            ' Clears the job, so every value checked below must come from the file.
            .NuovoJob()
            Dim caricato As String = Nothing
            ' CaricatoJOB passes out the path of the job just loaded.
            AddHandler .CaricatoJOB, Sub(p) caricato = p
            .CaricaJob(job, True)
            Assert.Equal(job, caricato)

            .LayerSelected = 0
            Assert.Equal("Vettori", .NomeLayerSelected)
            Assert.Equal("rettangolo.plt", .NomeObj(0))
            Assert.Equal(TipoOggetto.Vettoriale, .Tipo(0))
            Assert.Equal(12.5, .PosizioneX(0, mm), 6)
            Assert.Equal(-7.5, .PosizioneY(0, mm), 6)
            Assert.Equal(30.0, .Rotazione(0), 6)
            Assert.Equal(40.0, .Larghezza(0, mm), 6)
            ' Only the width was set, yet the height reads 20: the drawing spans 4000 by 2000
            ' bits, so stretching it to 40 mm wide keeps the 2:1 ratio.
            Assert.Equal(20.0, .Altezza(0, mm), 6)
            Assert.Equal(3UI, .Ripetizioni(0))
            Assert.False(.AbilitaPenna(0, 0))

            .LayerSelected = 1
            Assert.Equal("Immagini", .NomeLayerSelected)
            Assert.Equal(TipoOggetto.Raster, .Tipo(0))
            Assert.Equal(-30.0, .PosizioneX(0, mm), 6)
            ' A picture 20 pixels wide at 96 dpi is 20 x 25.4 / 96 = 5.29 mm wide.
            Assert.Equal(20 * 25.4 / 96, .Larghezza(0, mm), 3)
            Assert.Equal(2UI, .Ripetizioni(0))
            Assert.False(.AbilitaPenna(0, 7))
            ' Only pen 7 was disabled, so pen 8 is still enabled after the round trip.
            Assert.True(.AbilitaPenna(0, 8))
        End With
    End Sub

    <Fact>
    Public Sub JobDiAltraVersioneRifiutato()
        Dim job As String = Path.Combine(B.Cartella, "vecchio.job")
        ' The job's version is 0.9, and its header claims two layers while it holds one.
        File.WriteAllText(job, "<?xml version=""1.0""?><JOB Versione=""0.9"" NumeroLayers=""2""><Layer Nome=""A"" Numero=""1"" NumeroOggetti=""0"" /></JOB>")
        B.NuovoJobConDisegno()
        Dim nuovo As Boolean = False
        Dim fine As Integer = 0
        Dim h As Global.DS4Core.DS4Core.FinishWaitEventHandler = Sub() fine += 1
        AddHandler B.Laser.NewJOB, Sub() nuovo = True
        AddHandler B.Laser.FinishWait, h
        Try
            ' A load that fails ends its wait, as does a save that fails; both show the error.
            Dim messaggi As Integer = B.Messaggi.Count
            B.Laser.CaricaJob(job, True)
            ' The rejected load still leaves a new, empty job: NewJOB is raised, object 0 has no
            ' name and the single layer is Layer 1.
            Assert.True(nuovo)
            Assert.Equal(1, fine)
            Assert.Equal("", B.Laser.NomeObj(0))
            Assert.Equal("Layer 1", B.Laser.NomeLayerSelected)
            ' Saving to a .txt path fails and also ends its wait. Each of the two failures adds
            ' one message, which the bench closes.
            B.Laser.SalvaJob(B.Percorso("vecchio.txt"), True)
            Assert.Equal(2, fine)
            Assert.Equal(messaggi + 2, B.Messaggi.Count)
        Finally
            RemoveHandler B.Laser.FinishWait, h
        End Try
    End Sub
End Class
