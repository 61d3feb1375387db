Option Explicit On
Option Strict On
Imports DS4Core.DS4Core
Imports DS4Core.DS4components
Imports System.IO
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing

Partial Public NotInheritable Class DS4Core
    ''' <summary>
    ''' Signatures for the events this class raises; each indiceObj is an index into the object list
    ''' of the currently selected layer.
    ''' </summary>
    Public Delegate Sub ModificatoObjSelEventHandler(ByVal indiceObj As Integer)
    Public Delegate Sub ModificataPosizioneXEventHandler(ByVal indiceObj As Integer)
    Public Delegate Sub ModificataPosizioneYEventHandler(ByVal indiceObj As Integer)
    Public Delegate Sub ModificataPosizioneZEventHandler(ByVal indiceObj As Integer)
    Public Delegate Sub ModificataLarghezzaEventHandler(ByVal indiceObj As Integer)
    Public Delegate Sub ModificataAltezzaEventHandler(ByVal indiceObj As Integer)
    Public Delegate Sub ModificataRotazioneEventHandler(ByVal indiceObj As Integer)
    Public Delegate Sub ModificateRipetizioniEventHandler(ByVal indiceObj As Integer)
    Public Delegate Sub WaitEventHandler(ByVal Message As String)
    Public Delegate Sub FinishWaitEventHandler()
    Public Delegate Sub ConnectionEventEventHandler(ByVal Stato As Boolean)
    Public Delegate Sub CambiatoStatoBusyEventHandler(ByVal Stato As Boolean)
    Public Delegate Sub ModificataListaLayerEventHandler(ByVal items() As Object)
    Public Delegate Sub ModificataListaOggettiEventHandler(ByVal items(,) As Object)
    Public Delegate Sub NewJOBEventHandler()
    Public Delegate Sub CaricatoJOBEventHandler(ByVal path As String)
    Public Delegate Sub SalvatoJOBEventHandler(ByVal Path As String)
    Public Delegate Sub InterlockIntervenutoEventHandler(ByVal Interlock As String)
    Public Delegate Sub AbortIntervenutoEventHandler()
    Public Delegate Sub UltimoTempoEsecuzioneEventHandler(ByVal Durata As TimeSpan)
    Private Delegate Sub SetBarBufferCircDelegate(ByVal value As Integer)

    ''' <summary>
    ''' Starts the server setup on its own thread, so the caller returns without waiting for
    ''' ListenAndAccept.
    ''' </summary>
    Private Sub EnableRemoteTCP()
        Dim tmp As New System.Threading.Thread(AddressOf _EnableRemoteTCP)
        tmp.Start()
    End Sub
    Private Sub _EnableRemoteTCP()
        _srvTCP = New TCP.TCPserver(LocalIP, _PortRemoteTCPCommand)
        _srvTCP.ListenAndAccept()
    End Sub
    Private Sub DisableRemoteTCP()
        _srvTCP.Disconnect()
    End Sub
    ''' <summary>
    ''' A command is comma-separated: field 0 is echoed back unchanged, field 1 is the integer
    ''' command code and any further fields are arguments. Every reply ends with ",@". For example,
    ''' "7,3" for an Echo code gets "7,3,@".
    ''' </summary>
    Private Sub SmistamentoComandiRemotiTCP(ByVal comando As String) Handles _srvTCP.RemoteCommandReceived 'smista i comandi inviati al LaserClient
        Dim SeparatoreCampi() As Char = {","c}
        Dim campi() As String = comando.Split(SeparatoreCampi)
        Dim Risposta As String = ""
        Try
            ' A missing field 1 or a non-numeric code throws here, and the Catch replies with
            ' whatever of the first two fields exists plus the error message.
            Select Case CInt(campi(1))
                Case LaserEchoProtocol.CmdCode.CreazioneNuovoJOB
                    If DebugMode Then Console.WriteLine("Ricevuto Nuovo Job")
                    NuovoJob()
                    Risposta = campi(0) & "," & campi(1) 'echo comando
                Case LaserEchoProtocol.CmdCode.CaricamentoJOB
                    If DebugMode Then Console.WriteLine("Ricevuto Carica Job: " & campi(2))
                    CaricaJob(campi(2), True)
                    Risposta = campi(0) & "," & campi(1) 'echo comando
                Case LaserEchoProtocol.CmdCode.AddLayer
                    If DebugMode Then Console.WriteLine("Ricevuto Add Layer: " & campi(3))
                    ' Forward slashes in the path are turned into backslashes before the layer
                    ' file is loaded.
                    campi(3) = campi(3).Replace("/"c, "\"c)
                    _addLayerDaFile(CInt(campi(2)), campi(3))
                    Dim tempoEsecuzione As Double = 0
                    ' The reply's third field is the sum of TM over every object in the selected
                    ' layer after the add, not only over the objects just loaded.
                    For jj As Integer = 0 To Layers(_LayerSelected).ObjCount - 1
                        tempoEsecuzione += Layers(_LayerSelected).Oggetti(jj).TM
                    Next
                    Risposta = campi(0) & "," & campi(1) & "," & tempoEsecuzione.ToString
                Case LaserEchoProtocol.CmdCode.Esecuzione
                    If DebugMode Then Console.WriteLine("Abilita marcatura da start esterno")
                    EseguiJobContinuo()
                    Risposta = campi(0) & "," & campi(1) 'echo comando
                Case LaserEchoProtocol.CmdCode.Reset
                    If DebugMode Then Console.WriteLine("Abort Reset")
                    AbortEsecuzione()
                    Risposta = campi(0) & "," & campi(1) 'echo comando
                Case LaserEchoProtocol.CmdCode.Echo
                    If DebugMode Then Console.WriteLine("Echo")
                    Risposta = campi(0) & "," & campi(1) 'echo comando
                Case Else 'Comando non riconosciuto
                    ' Unknown codes are thrown so that they go through the same error reply as
                    ' failed commands.
                    Throw New Exception("Comando non trovato")
            End Select
            If DebugMode Then Console.WriteLine("Risposto: " & Risposta)
            _srvTCP.SendRemoteCommandResponse(Risposta & ",@")
        Catch ex As Exception
            ' Take(2) copes with a message that has fewer than two fields, so the error reply can
            ' still be sent.
            _srvTCP.SendRemoteCommandResponse(String.Join(",", campi.Take(2)) & "," & ex.Message & ",@")
        End Try
    End Sub
    Private Enum VersioneProtocollo
        Ver_1_0 = 0
        Ver_2_0 = 1
    End Enum
    Private Enum TipoEvento
        Busy = &H41
        Free = &H42
        ApplicationEvent = &H5040
    End Enum
    Private Enum TipoMessaggio
        BeginObject = 2
        EndObject = 3
        BeginLayer = 4
        EndLayer = 5
        MarkProgress = 6
        CycleProgress = 7
        FixDataProcessed = 15
        CmdProcException = &HA678
        InterlockException = &H233D
        AbortException = &H2329
    End Enum
    ''' <summary>
    ''' Values 1 to 4 must keep the corner order top-left, top-right, bottom-right, bottom-left,
    ''' because ClickOnObject turns corner index idx into the value idx+1.
    ''' </summary>
    Private Enum TipoViewBound
        Nessuno = 0
        TopLeft = 1
        TopRight = 2
        BottomRight = 3
        BottomLeft = 4
        MiddelTop = 5
        MiddleBottom = 6
        MiddleRight = 7
        MiddelLeft = 8
    End Enum

    ''' <summary>
    ''' Converts without rounding; mm2bitXY rounds, so a millimetre value that goes to bits and back
    ''' can come out slightly changed.
    ''' </summary>
    Public Function bit2mmXY(ByVal bit As Integer) As Double
        Return (bit / _Kmm2BitXY)
    End Function
    Public Function mm2bitXY(ByVal mm As Double) As Integer
        ' XY uses Eccesso rounding while Z uses Matematico, so the same millimetre value can give
        ' different bit counts on the two axes.
        Return RoundInt(mm * _Kmm2BitXY, TipoArrotondamento.Eccesso)
    End Function
    Public Function bit2mmZ(ByVal bit As Integer) As Double
        Return (bit / _Kmm2BitZ)
    End Function
    Public Function mm2bitZ(ByVal mm As Double) As Integer
        Return RoundInt(mm * _Kmm2BitZ, TipoArrotondamento.Matematico)
    End Function
    ''' <summary>
    ''' Both the base scale and the zoom apply: with _Kmm2Pix 4 and _Kzoom 1.5, 10 mm gives 60 px.
    ''' </summary>
    Private Function mm2pix(ByVal value As Double) As Integer
        Return RoundInt(value * _Kmm2Pix * _Kzoom, TipoArrotondamento.Matematico)
    End Function
    ''' <summary>
    ''' Y is negated because screen Y grows downward while millimetre Y grows upward; with a
    ''' combined factor of 6, (10, 5) mm becomes (60, -30).
    ''' </summary>
    Private Sub mm2pix(ByRef p As DS4pointDouble)
        p.X = mm2pix(p.X)
        p.Y = -mm2pix(p.Y)
    End Sub
    ''' <summary>
    ''' Converts the array in place, so the caller's points are overwritten with pixel values.
    ''' </summary>
    Private Sub mm2pix(ByRef p() As DS4pointDouble)
        For i As Integer = 0 To p.Length - 1
            p(i).X = mm2pix(p(i).X)
            p(i).Y = -mm2pix(p(i).Y)
        Next
    End Sub
    ''' <summary>
    ''' Exact inverse of the scalar mm2pix without its rounding, so a pixel count can give a
    ''' fractional millimetre value.
    ''' </summary>
    Private Function pix2mm(ByVal value As Double) As Double
        Return value / (_Kmm2Pix * _Kzoom)
    End Function
    ''' <summary>
    ''' Negates Y again, which undoes the flip made by mm2pix on a point.
    ''' </summary>
    Private Sub pix2mm(ByRef p As DS4pointDouble)
        p.X = pix2mm(p.X)
        p.Y = -pix2mm(p.Y)
    End Sub
End Class
