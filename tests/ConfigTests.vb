Imports System.IO

' Config\Config.xml: SaveConfig writes it and a new core's constructor (LoadConfig) reads it.
' The cores made here listen for remote commands on other loopback addresses than the bench's.
<Collection("Core")>
Public Class ConfigTests
    Private ReadOnly B As Banco

    Public Sub New(ByVal banco As Banco)
        B = banco
    End Sub

    <Fact>
    Public Sub SaveConfigELoadConfigRestituisconoGliStessiValori()
        ' This is the file the bench's own core was built from; it is rewritten here and put back
        ' in the Finally.
        Dim config As String = Path.Combine(B.Cartella, "Config", "Config.xml")
        Dim originale As String = File.ReadAllText(config)
        Try
            ' The board's address is left unset, and is saved as an empty element.
            File.WriteAllText(config, originale.Replace("<IPLocale>127.0.0.1<", "<IPLocale>127.0.0.2<").Replace("<IPScheda>127.0.0.1</IPScheda>", ""))
            Dim primo As New Global.DS4Core.DS4Core(New PictureBox)
            With primo
                .LocalIP = "127.0.0.3"
                .BoardPort = 6000
                .Kmm2BitXY = 250
                .InvertiY = True
                .GuadagnoX = 1.5
                .Rotazione = 90
                .DefaultLaserOnDelay(1000) = 120
                .DefaultLaserOffDelay(1000) = 80
                .DefaultPeriodo = 40
                .DutyMassimo = 0.8
                .DefaultVelocitaMark = New DS4Velocita(12, 34)
                .InterlockConfig = 3
                .ColoreAssi = Color.Green
                .ColoreBboxObj = Color.FromArgb(255, 18, 52, 86)
                .ModalitaStart = ModoStart.TriggerInizioLayer
                .SaveConfig()
            End With
            ' The second core reads, in its constructor, what the first one saved.
            Dim secondo As New Global.DS4Core.DS4Core(New PictureBox)
            With secondo
                Assert.Equal("127.0.0.3", .LocalIP)
                Assert.Null(.BoardIP)
                Assert.Equal(6000UI, .BoardPort)
                Assert.Equal(250.0, .Kmm2BitXY)
                Assert.Equal(300.0, .DimensioneAreaLavoroXY)
                Assert.True(.InvertiY)
                ' Settings not touched above come back at their defaults: X not inverted, red for
                ' the selected box, a jump step of 100, a rising-edge start trigger and
                ' Interlock2's function.
                Assert.False(.InvertiX)
                Assert.Equal(1.5, .GuadagnoX)
                Assert.Equal(90.0, .Rotazione)
                Assert.Equal(120, .DefaultLaserOnDelay(1000))
                Assert.Equal(80, .DefaultLaserOffDelay(1000))
                Assert.Equal(40UI, .DefaultPeriodo)
                Assert.Equal(0.8, .DutyMassimo)
                Assert.Equal(12, .DefaultVelocitaMark.StepTime)
                Assert.Equal(34, .DefaultVelocitaMark.StepSize)
                Assert.Equal(100, .DefaultVelocitaJump.StepSize)
                Assert.Equal(3, .InterlockConfig)
                Assert.Equal(Color.Green.ToArgb, .ColoreAssi.ToArgb)
                Assert.Equal(Color.Red.ToArgb, .ColoreBboxObjSel.ToArgb)
                Assert.Equal(Color.FromArgb(255, 18, 52, 86).ToArgb, .ColoreBboxObj.ToArgb)
                Assert.Equal(ModoStart.TriggerInizioLayer, .ModalitaStart)
                Assert.Equal(TipoSegnale.FronteDiSalita, .TriggerDiStart)
                Assert.Equal("FrigoSpento", .GetDS4InputFunction(DS4EC1000InputSignal.Interlock2))
            End With

            ' A version attribute other than 1.0.0 makes the constructor throw. No instance is
            ' left to read the expected exception from, so it is compared by message with the
            ' first core's.
            File.WriteAllText(config, originale.Replace("Versione=""1.0.0""", "Versione=""0.9"""))
            Dim errore As Exception = Assert.ThrowsAny(Of Exception)(Function() New Global.DS4Core.DS4Core(New PictureBox))
            Assert.Equal(primo.VersioneConfigFileNonCorretta.Message, errore.Message)
        Finally
            ' Puts the original file back for the bench and for any later test that builds a core.
            File.WriteAllText(config, originale)
        End Try
    End Sub
End Class
