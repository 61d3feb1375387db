Imports System.Text.RegularExpressions

' Commands a caller streams directly: they go into the open packet, which ClosePacchetto sends.
<Collection("Core")>
Public Class ComandiTests
    Private ReadOnly B As Banco

    Public Sub New(ByVal banco As Banco)
        B = banco
    End Sub

    ''' <summary>
    ''' Returns only the board traffic that the given commands produce. The first Quiete lets
    ''' packets still queued by an earlier test arrive before the mark is taken. The second waits
    ''' for the packet that ClosePacchetto sends, so nothing from before or after leaks in.
    ''' </summary>
    Private Function Invia(ByVal comandi As Action) As String
        B.Quiete()
        Dim dal As Integer = B.Segno()
        comandi()
        B.Laser.ClosePacchetto()
        B.Quiete()
        Return B.Pacchetti(dal)
    End Function

    <Fact>
    Public Sub JumpEMarkInMillimetriEBit()
        With B.Laser
            Try
                ' In millimetres each unit is 200 bits, so JumpAbs(1, -2, 0) is sent as 200,-400.
                ' MarkAbs given in bits passes through unchanged.
                Assert.Contains("<JumpAbs>200,-400,0</JumpAbs><MarkAbs>100,-50,7</MarkAbs>", Invia(Sub()
                                                                                                        .JumpAbs(1, -2, 0)
                                                                                                        .MarkAbs(100, -50, 7, UnitaMisura.Bits)
                                                                                                    End Sub))
                ' Inversion, then rotation about the origin, then gain.
                .InvertiX = True
                .Rotazione = 90
                .GuadagnoY = 2
                ' Traced: 100,0 inverted in X is -100,0; turned 90 degrees it becomes 0,-100;
                ' doubled in Y it is 0,-200.
                Assert.Contains("<JumpAbs>0,-200,0</JumpAbs>", Invia(Sub() .JumpAbs(100, 0, 0, UnitaMisura.Bits)))
                ' The same path for 100 mm starts from 20000 bits and ends at Y = -40000. The core
                ' rejects this with its own GalvoYOutOfRange instance, hence Assert.Same rather
                ' than a message check.
                Assert.Same(.GalvoYOutOfRange, Assert.Throws(Of Exception)(Sub() .MarkAbs(100, 0, 0)))
                .InvertiX = False
                .Rotazione = 0
                .GuadagnoY = 1
                ' 164 mm is 32800 bits in X, which the core rejects as out of the X range.
                Assert.Same(.GalvoXOutOfRange, Assert.Throws(Of Exception)(Sub() .JumpAbs(164, 0, 0)))
                Assert.Same(.GalvoZOutOfRange, Assert.Throws(Of Exception)(Sub() .JumpAbs(0, 0, 40000, UnitaMisura.Bits)))
            Finally
                ' Restores the transform even when an assertion fails, since the core is shared
                ' with later tests. It also sends off whatever a failed step left in the open
                ' packet.
                .InvertiX = False
                .Rotazione = 0
                .GuadagnoY = 1
                .ClosePacchetto()
            End Try
        End With
    End Sub

    <Fact>
    Public Sub RitardiETempiLaserLimitati()
        With B.Laser
            Dim pacchetto As String = Invia(Sub()
                                                .LaserOnDelay(-40000)
                                                .LaserOffDelay(70000)
                                                .JumpDelay(-5)
                                                .MarkDelay(70000)
                                                .PolygonDelay(-1)
                                                .LaserTiming(50)
                                                .LaserTiming(2000)
                                                .LaserPulse(1, 50, 50)
                                                .LaserPulse(2, 50, 70000)
                                                .LaserStandby(2, 50, 100000)
                                                .LaserFPK(-40000000, 2000)
                                                .LaserModDelay(70000000)
                                                .LaserOn(-1)
                                                .LongDelay(90000000)
                                                .PipelineDelay(5000)
                                                .VariJumpDelay(0, 500, UnitaMisura.Bits)
                                            End Sub)
            ' Out-of-range arguments here are clamped rather than rejected: -40000 becomes -32768,
            ' 70000 becomes 65535, and -5 and -1 become 0. The match ends in </Data>, so these are
            ' the packet's last commands, in call order.
            Assert.Contains("<set id='LaserOnDelay'>-32768</set><set id='LaserOffDelay'>65535</set><set id='JumpDelay'>0</set><set id='MarkDelay'>65535</set><set id='PolyDelay'>0</set><set id='LaserTiming'>100</set><set id='LaserPulse'>1,12,50</set><set id='LaserStandby'>2,50000,65535</set><set id='LaserFPK'>-32768,2</set><set id='LaserModDelay'>65535</set><LaserOn>0</LaserOn><LongDelay>85899345</LongDelay><set id='LaserPipelineDelay'>4095</set><set id='VariJumpDelay'>0,500</set></Data>", pacchetto)
            ' Channels 3 and 0 throw instead of being clamped like the values above.
            Assert.Same(.CanaleModOutOfRange, Assert.Throws(Of Exception)(Sub() .LaserPulse(3, 50, 50)))
            Assert.Same(.CanaleModOutOfRange, Assert.Throws(Of Exception)(Sub() .LaserStandby(0, 50, 50)))
            ' VariJumpDelay takes its length in bits but not in pixels.
            Assert.Same(.UnitaMisuraNonSupportata, Assert.Throws(Of Exception)(Sub() .VariJumpDelay(10, 1, UnitaMisura.Pixels)))
        End With
    End Sub

    <Fact>
    Public Sub InitJumpAndFireListControllaPeriodoEVelocita()
        With B.Laser
            ' Both checks throw before anything is queued: a period of 2000000 is out of range,
            ' and a period of 15300 with a step of 1000 is over the galvo speed limit. Both are
            ' new exceptions, so they are compared by message.
            Assert.Equal("Periodo fuori range", Assert.Throws(Of Exception)(Sub() .InitJumpAndFireList(1, 2000000, 0, 10)).Message)
            Assert.Equal("Velocita' galvanometri oltre il limite impostato", Assert.Throws(Of Exception)(Sub() .InitJumpAndFireList(1, 15300, 0, 1000)).Message)
            Assert.Same(.CanaleModOutOfRange, Assert.Throws(Of Exception)(Sub() .InitJumpAndFireList(3, 15300, 0, 10)))
            ' A valid list first sets LaserPulse on its channel, then holds its points between
            ' Start and End; the point's power of 50 is written as 10.
            Assert.Contains("<set id='LaserPulse'>2,0,20</set><JumpAndFireList LaserOnTime='20' LaserOnDelay='10'><Pt>0,0,0,10</Pt></JumpAndFireList></Data>",
                            Invia(Sub()
                                      .InitJumpAndFireList(2, 20000, 1000, 10)
                                      .StartJumpAndFireList()
                                      .AddPtJumpAndFireList(0, 0, 0, 50)
                                      .EndJumpAndFireList()
                                  End Sub))
        End With
    End Sub

    <Fact>
    Public Sub IlPacchettoSiDivideANumeroComandi()
        ' NumeroComandi is 200: a packet holds 199 commands.
        Dim pacchetti As String = Invia(Sub()
                                            For i As Integer = 1 To 250
                                                B.Laser.JumpAbs(i, 0, 0, UnitaMisura.Bits)
                                            Next
                                        End Sub)
        ' Each packet is one line, so splitting on line feeds counts the packets: 250 jumps become
        ' 199 plus 51, and the second packet is closed by ClosePacchetto.
        Dim righe() As String = pacchetti.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, righe.Length)
        Assert.Equal(199, Regex.Matches(righe(0), "<JumpAbs>").Count)
        Assert.Equal(51, Regex.Matches(righe(1), "<JumpAbs>").Count)
        Assert.Contains("<JumpAbs>250,0,0</JumpAbs></Data>", righe(1))
    End Sub
End Class
