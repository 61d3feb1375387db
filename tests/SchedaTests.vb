' The laser board (through its stand-in): connection, a marking job, I/O and interlocks.
<Collection("Core")>
Public Class SchedaTests
    Private ReadOnly B As Banco

    Public Sub New(ByVal banco As Banco)
        B = banco
    End Sub

    <Fact>
    Public Sub ConnettiInviaLaConfigurazioneDiDefault()
        ' Connessioni records each connect (True) or disconnect (False) seen by the fixture.
        Assert.Contains(True, B.Connessioni)
        Assert.True(B.Laser.IsConnected)
        ' Only the first line of the first packet is checked: the configuration sent on connect.
        Dim primo As String = B.Pacchetti(0).Split({vbLf, vbCrLf}, StringSplitOptions.None)(0)
        ' It opens with the default laser timing and ends with a jump to the origin.
        Assert.StartsWith("<Data type='JobData' rev='2.0'><set id='LaserTiming'>50</set>", primo)
        Assert.EndsWith("<JumpAbs>0,0,0</JumpAbs></Data>", primo)
    End Sub

    <Fact>
    Public Sub DisconnettiERiconnette()
        Dim prima As Integer = B.Connessioni.Count
        Dim dal As Integer = B.Segno()
        B.Laser.Disconnetti()
        ' A dropped connection starts a new Connetti, which sends the default configuration again.
        Banco.Attendi(Function() B.Connessioni.Count >= prima + 2 AndAlso B.Pacchetti(dal).Contains("<set id='LaserTiming'>50</set>"))
        ' The two new entries are the drop (False) followed by the reconnect (True).
        Assert.Equal({False, True}, B.Connessioni.Skip(prima))
        Assert.True(B.Laser.IsConnected)
    End Sub

    <Fact>
    Public Sub EseguiJobMarcaIlDisegnoInBit()
        B.NuovoJobConDisegno()
        ' The drawing is 20 x 10 mm; 40 mm wide at (30, -20) mm, at 200 bit/mm.
        B.Laser.Larghezza(0, UnitaMisura.Millimetri) = 40
        B.Laser.PosizioneX(0, UnitaMisura.Millimetri) = 30
        B.Laser.PosizioneY(0, UnitaMisura.Millimetri) = -20
        Dim stati As New List(Of Boolean)
        Dim durata As TimeSpan = TimeSpan.Zero
        AddHandler B.Laser.CambiatoStatoBusy, Sub(s) stati.Add(s)
        AddHandler B.Laser.UltimoTempoEsecuzione, Sub(d) durata = d
        ' The packets B.Marca returns for the run are the ones searched below.
        Dim pacchetti As String = B.Marca(AddressOf B.Laser.EseguiJob)
        ' Busy goes True at the start and False at the end.
        Assert.Equal({True, False}, stati.Take(2))
        Assert.True(durata > TimeSpan.Zero)
        Assert.Contains("<BeginJob/><ApplicationEvent>4,0</ApplicationEvent>", pacchetti)
        ' Worked: 40 x 20 mm centred at (30, -20) spans x 10 to 50 mm and y -30 to -10 mm. At 200
        ' bit/mm that is 2000 to 10000 and -6000 to -2000. The mark starts at the bottom-left and
        ' goes right, up, left, then down to close.
        Assert.Contains("<JumpAbs>2000,-6000,0</JumpAbs><MarkAbs>10000,-6000,0</MarkAbs><MarkAbs>10000,-2000,0</MarkAbs><MarkAbs>2000,-2000,0</MarkAbs><MarkAbs>2000,-6000,0</MarkAbs>", pacchetti)
        Assert.Contains("<EndJob/>", pacchetti)
    End Sub

    <Fact>
    Public Sub IngressiEUsciteSecondoIlMapping()
        Try
            B.Laser.SetEC1000Output(DS4EC1000OutputSignal.UserOut2, True)
            ' UserIn1 is the laser's power supply in Config.xml's IO mapping.
            Environment.SetEnvironmentVariable("LECSESSION_INPUTS", "1")
            ' Each poll restarts the refresh and then reads the input back, until it reports the
            ' output set above.
            Banco.Attendi(Function()
                              B.Laser.StartRefreshIO()
                              Return B.Laser.GetEC1000Input(DS4EC1000InputSignal.UserOut2)
                          End Function)
            ' UserOut1 was never set and stays off.
            Assert.False(B.Laser.GetEC1000Input(DS4EC1000InputSignal.UserOut1))
            Assert.True(B.Laser.GetDS4Input(SegnaliInput.PowerSupplyLaser))
            ' The variable's value turns on the laser supply only; the galvo supply stays off.
            Assert.False(B.Laser.GetDS4Input(SegnaliInput.PowerSupplyGalvo))
            B.Laser.StopRefreshIO()
            ' After the refresh stops, PowerSupply stays False while the variable is still set,
            ' and turns True once it is cleared.
            Assert.False(B.Laser.PowerSupply())
            Environment.SetEnvironmentVariable("LECSESSION_INPUTS", Nothing)
            Assert.True(B.Laser.PowerSupply())
            ' A value outside the enum throws.
            Assert.Throws(Of Exception)(Function() B.Laser.GetDS4Input(CType(99, SegnaliInput)))
            ' A function is renamed on the input that holds it.
            B.Laser.SetDS4InputName(SegnaliInput.ShutterAperto, SegnaliInput.Nessuno)
            ' ShutterAperto sat on UserIn3, which now reports Nessuno; UserIn2 keeps its function.
            Assert.Equal("Nessuno", B.Laser.GetDS4InputFunction(DS4EC1000InputSignal.UserIn3))
            Assert.Equal("PowerSupplyGalvo", B.Laser.GetDS4InputFunction(DS4EC1000InputSignal.UserIn2))
        Finally
            ' The mapping and the variable are restored even on failure, because later tests share
            ' the same core.
            B.Laser.SetDS4InputName(SegnaliInput.Nessuno, SegnaliInput.ShutterAperto)
            Environment.SetEnvironmentVariable("LECSESSION_INPUTS", Nothing)
            B.Laser.StopRefreshIO()
        End Try
    End Sub

    <Fact>
    Public Sub InterlockFermaIlJobFinoAllAbort()
        B.NuovoJobConDisegno()
        Dim interlock As New List(Of String)
        Dim abort As Boolean = False
        AddHandler B.Laser.InterlockIntervenuto, Sub(i) interlock.Add(i)
        AddHandler B.Laser.AbortIntervenuto, Sub() abort = True
        Try
            ' Interlock1 is on and enabled (InterlockConfig 15): the job is refused.
            Environment.SetEnvironmentVariable("LECSESSION_INPUTS", "0x40")
            ' The refusal comes through InterlockIntervenuto, raised with "Emergenza".
            B.Laser.EseguiJob()
            Banco.Attendi(Function() interlock.Count > 0)
            Assert.Equal({"Emergenza"}, interlock)
            Environment.SetEnvironmentVariable("LECSESSION_INPUTS", Nothing)
            ' The interlock stays latched after the inputs clear: each run throws the same
            ' LaserInInterlock object until AbortEsecuzione.
            Assert.Same(B.Laser.LaserInInterlock, Assert.Throws(Of Exception)(Sub() B.Laser.EseguiJob()))
            B.Laser.AbortEsecuzione()
            Banco.Attendi(Function() abort)
            ' After the abort, the job marks normally again.
            B.Marca(AddressOf B.Laser.EseguiJob)
        Finally
            Environment.SetEnvironmentVariable("LECSESSION_INPUTS", Nothing)
        End Try
    End Sub
End Class
