Imports System.Text.RegularExpressions
Imports System.Threading

' The marking jobs and the commands they stream to the board.
<Collection("Core")>
Public Class MarcaturaTests
    Private ReadOnly B As Banco
    Private ReadOnly mm As UnitaMisura = UnitaMisura.Millimetri

    Public Sub New(ByVal banco As Banco)
        B = banco
    End Sub

    <Fact>
    Public Sub EseguiLayerEdEseguiOggetto()
        B.NuovoJobConDisegno()
        Dim layer As String
        ' The off delay follows the pen's speed: 100 - (10000 - 1000 mm/s) x 0.01 = 10.
        B.Laser.DefaultLaserOffPendenza = 0.01
        Try
            layer = B.Marca(Sub() B.Laser.EseguiLayer(0))
        Finally
            B.Laser.DefaultLaserOffPendenza = 0
        End Try
        Assert.Contains("<set id='LaserOffDelay'>10</set>", layer)
        Assert.Contains("<BeginJob/><ApplicationEvent>4,0</ApplicationEvent>", layer)
        Assert.DoesNotContain("<ApplicationEvent>2,0</ApplicationEvent>", layer)
        Assert.Contains("<JumpAbs>-2000,-1000,0</JumpAbs><MarkAbs>2000,-1000,0</MarkAbs>", layer)
        Dim oggetto As String = B.Marca(Sub() B.Laser.EseguiOggetto(0))
        Assert.Contains("<BeginJob/><ApplicationEvent>2,0</ApplicationEvent>", oggetto)
        Assert.Contains("<MarkAbs>2000,1000,0</MarkAbs><ApplicationEvent>3,0</ApplicationEvent><EndJob/>", oggetto)
    End Sub

    <Fact>
    Public Sub RasterMarcaListeJumpAndFireConLaPotenzaDellePenne()
        B.Laser.NuovoJob()
        ' Ten columns from black to white: black selects pen 255 (power 100), white pen 0.
        B.Laser.NuovoOggetto(B.Immagine("raster.png", 10, 12))
        Dim pacchetti As String = B.Marca(AddressOf B.Laser.EseguiJob)
        ' Exposure 60 gives 15300 samples: a 26 us period, 15 ticks of 1 us on.
        Assert.Contains("<set id='LaserPulse'>1,0,15</set>", pacchetti)
        Dim liste As MatchCollection = Regex.Matches(pacchetti, "<JumpAndFireList LaserOnTime='16' LaserOnDelay='5'>((<Pt>[-\d]+,[-\d]+,0,(\d+)</Pt>)+)</JumpAndFireList>")
        Dim potenze As List(Of String) = liste.Cast(Of Match).SelectMany(Function(m) m.Groups(3).Captures.Cast(Of Capture).Select(Function(c) c.Value)).ToList()
        ' Per row: 10 run-up points at power 0, then 10 pixels.
        Assert.Equal(12 * 20, potenze.Count)
        Assert.Equal(Enumerable.Repeat("0", 10).Concat({"15", "14", "12", "10", "9", "7", "5", "3", "2", "0"}), potenze.Take(20))
        ' A list does not run across packets: it is closed and opened again in the next one.
        Assert.Contains("</JumpAndFireList></Data>", pacchetti)

        ' A BMP read as it streams can be inverted too: its first row, grey levels 0 to 40, then
        ' gets little power.
        B.Laser.NuovoJob()
        B.Laser.NuovoOggetto(B.Bmp8bit("inverti.bmp", 5, 3), TipoOggetto.BigRaster)
        B.Laser.ObjectSelected = 0
        CType(B.Laser.GetObjSelected, DS4Raster).InvertiColori = True
        pacchetti = B.Marca(AddressOf B.Laser.EseguiJob)
        Assert.Matches("'>(<Pt>[-\d]+,[-\d]+,0,[012]</Pt>){5}</JumpAndFireList>", pacchetti)
    End Sub

    <Fact>
    Public Sub EseguiOggettoMOTFPreparaIlMOTF()
        B.NuovoJobConDisegno()
        Dim pacchetti As String
        ' The board reads a point as the decimal separator, whatever the machine's culture.
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("it-IT")
        Try
            pacchetti = B.Marca(Sub() B.Laser.EseguiOggettoMOTF(0))
        Finally
            Globalization.CultureInfo.DefaultThreadCurrentCulture = Nothing
        End Try
        Assert.Contains("<set id='MotfMode'>1</set><set id='MotfDirection'>0</set><set id='MotfCalFactor'>0.6</set><set id='FieldOffset'>0,0</set><JumpAbs>0,0,0</JumpAbs><MotfEnable>0</MotfEnable><MotfEnable>1</MotfEnable><MotfWaitForCount>0</MotfWaitForCount><BeginJob/>", pacchetti)
        Assert.Contains("<EndJob/><MotfResetJump>0,0,0,3500</MotfResetJump>", pacchetti)
    End Sub

    <Fact>
    Public Sub IngombroEJobContinuoFinoAllAbort()
        B.NuovoJobConDisegno()
        Dim dal As Integer = B.Segno()
        ' The outline: jumps to the four corners at the outline speed, until aborted.
        B.Laser.Ingombro()
        Banco.Attendi(Function() B.Pacchetti(dal).Contains("<JumpAbs>-2000,1000,0</JumpAbs><JumpAbs>2000,1000,0</JumpAbs><JumpAbs>2000,-1000,0</JumpAbs><JumpAbs>-2000,-1000,0</JumpAbs></Data>"))
        B.Laser.AbortEsecuzione()
        Thread.Sleep(300)
        dal = B.Segno()
        Thread.Sleep(300)
        Assert.DoesNotContain("<JumpAbs>", B.Pacchetti(dal))
        ' The next job marks on the configured laser tick again, not on the outline's.
        Dim job As String = B.Marca(AddressOf B.Laser.EseguiJob)
        job = job.Remove(job.IndexOf("<set id='LaserPulse'>"))
        Assert.Equal("50", Regex.Matches(job, "<set id='LaserTiming'>(\d+)<").Cast(Of Match).Last.Groups(1).Value)

        ' A continuous job with a drawing and a bitmap: once the board is quiet after an abort,
        ' the abort's own packet was the last and the core is not busy.
        B.Laser.NuovoOggetto(B.Immagine("abort.png", 20, 10))
        Dim stati As New List(Of Boolean)
        Dim h As Global.DS4Core.DS4Core.CambiatoStatoBusyEventHandler = Sub(stato)
                                                                           SyncLock stati
                                                                               stati.Add(stato)
                                                                           End SyncLock
                                                                       End Sub
        AddHandler B.Laser.CambiatoStatoBusy, h
        Try
            For giro As Integer = 1 To 4
                Dim inizio As Integer = B.Segno(), lavori As Integer = giro
                B.Laser.EseguiJobContinuo()
                Banco.Attendi(Function() Regex.Matches(B.Pacchetti(inizio), "<BeginJob/>").Count > lavori)
                B.Laser.AbortEsecuzione()
                B.Quiete()
                Assert.Matches("^<Data[^>]*><set id='LaserStandby'>1,0,50</set></Data>$", B.Pacchetti(inizio).TrimEnd().Split(CChar(vbLf)).Last.Trim())
                SyncLock stati
                    Assert.False(stati.Last)
                End SyncLock
            Next
        Finally
            RemoveHandler B.Laser.CambiatoStatoBusy, h
        End Try
    End Sub

    <Fact>
    Public Sub OggettoFuoriAreaRifiutatoPrimaDiInviare()
        B.NuovoJobConDisegno()
        B.Laser.PosizioneX(0, mm) = 145
        Dim dal As Integer = B.Segno()
        For Each avvio As Action In {AddressOf B.Laser.EseguiJob, Sub() B.Laser.EseguiLayer(0), Sub() B.Laser.EseguiOggetto(0), AddressOf B.Laser.EseguiJobContinuo, AddressOf B.Laser.Ingombro}
            Assert.Same(B.Laser.OggettoFuoriArea, Assert.Throws(Of Exception)(avvio))
        Next
        Thread.Sleep(200)
        Assert.Equal("", B.Pacchetti(dal))
    End Sub
End Class
