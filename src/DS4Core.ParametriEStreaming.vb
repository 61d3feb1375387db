' Holds the controller's tuning values, the machine macros stored as files, and the layer list,
' and turns laser and timing settings into XML commands queued for the board. Command methods such
' as LaserPulse scale their inputs into ticks, clamp or check them, and append a set element
' through addComando into the Comandi packet array. A full packet is closed, joined into one
' string and stored in the circular buffer bufferCirc, and _invioStreaming, running on its own
' thread, takes packets out and sends them with _ECsession.sendStreamData. The producer and the
' sender share i_DaInviare and i_Inviato, and each side advances only its own index. Board events
' update the busy flag, the interlock state and the cached digital I/O word, and an interlock
' aborts streaming and runs the interrupt macro.
Imports MathNet.Iridium
Imports System.Xml

Partial Public NotInheritable Class DS4Core

#Region "Parametri Laser"

    Property PeriodoPreionizzazione() As Double
        Get
            Return _PeriodoPreionizzazione
        End Get
        Set(ByVal value As Double)
            _PeriodoPreionizzazione = value
        End Set
    End Property

    Property DutyPreionizzazione() As Double
        Get
            Return _DutyPreionizzazione
        End Get
        Set(ByVal value As Double)
            _DutyPreionizzazione = value
        End Set
    End Property

    ''' <summary>
    ''' Fraction in the range (0, 1] that LaserPulse multiplies into every on time, so 0.8 caps the
    ''' real duty at 80% of what the caller asks for. Any value outside that range is rejected with
    ''' ValoreErrato and the old value stays.
    ''' </summary>
    Property DutyMassimo() As Double
        Get
            Return _DutyMassimo
        End Get
        Set(ByVal value As Double)
            If value > 0 And value <= 1 Then
                _DutyMassimo = value
            Else
                Throw ValoreErrato
            End If
        End Set
    End Property
#End Region

#Region "Interlock"
    Property InterlockConfig() As Integer
        Get
            Return _InterlockConfig
        End Get
        Set(ByVal value As Integer)
            _InterlockConfig = value
        End Set
    End Property
#End Region

#Region "Calibrazione Assi"

    Property Kmm2BitXY() As Double
        Get
            Return _Kmm2BitXY
        End Get
        Set(ByVal value As Double)
            _Kmm2BitXY = value
        End Set
    End Property

    Property Kmm2BitZ() As Double
        Get
            Return _Kmm2BitZ
        End Get
        Set(ByVal value As Double)
            _Kmm2BitZ = value
        End Set
    End Property

    Property InvertiX() As Boolean
        Get
            Return _InvertiX
        End Get
        Set(ByVal value As Boolean)
            _InvertiX = value
        End Set
    End Property

    Property InvertiY() As Boolean
        Get
            Return _InvertiY
        End Get
        Set(ByVal value As Boolean)
            _InvertiY = value
        End Set
    End Property

    Property InvertiZ() As Boolean
        Get
            Return _InvertiZ
        End Get
        Set(ByVal value As Boolean)
            _InvertiZ = value
        End Set
    End Property

    Property GuadagnoX() As Double
        Get
            Return _GuadagnoX
        End Get
        Set(ByVal value As Double)
            _GuadagnoX = value
        End Set
    End Property

    Property GuadagnoY() As Double
        Get
            Return _GuadagnoY
        End Get
        Set(ByVal value As Double)
            _GuadagnoY = value
        End Set
    End Property

    Property GuadagnoZ() As Double
        Get
            Return _GuadagnoZ
        End Get
        Set(ByVal value As Double)
            _GuadagnoZ = value
        End Set
    End Property

    Property Rotazione() As Double
        Get
            Return _Rotazione
        End Get
        Set(ByVal value As Double)
            _Rotazione = value
        End Set
    End Property

    Property DimensioneAreaLavoroXY() As Double
        Get
            Return _AreaLavoroXY
        End Get
        Set(ByVal value As Double)
            _AreaLavoroXY = value
        End Set
    End Property

#End Region

#Region "Parametri Macchina"

    ''' <summary>
    ''' Each macro property reads or writes a whole text file whose path is _dirMacro joined
    ''' directly to the macro's file name, so the two parts must carry the separator between them. A
    ''' read of a missing file throws, and a write overwrites the file instead of appending.
    ''' </summary>
    Property MacroPrimaConnessione() As String
        Get
            Return My.Computer.FileSystem.ReadAllText(_dirMacro & _Mcr_PrimaConnessione)
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(_dirMacro & _Mcr_PrimaConnessione, value, False)
        End Set
    End Property

    Property MacroDopoConnessione() As String
        Get
            Return My.Computer.FileSystem.ReadAllText(_dirMacro & _Mcr_DopoConnessione)
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(_dirMacro & _Mcr_DopoConnessione, value, False)
        End Set
    End Property

    Property MacroPrimaDisconnessione() As String
        Get
            Return My.Computer.FileSystem.ReadAllText(_dirMacro & _Mcr_PrimaDisconnessione)
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(_dirMacro & _Mcr_PrimaDisconnessione, value, False)
        End Set
    End Property


    Property MacroDopoDisconnessione() As String
        Get
            Return My.Computer.FileSystem.ReadAllText(_dirMacro & _Mcr_DopoDisconnessione)
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(_dirMacro & _Mcr_DopoDisconnessione, value, False)
        End Set
    End Property

    Property MacroPrimaMark() As String
        Get
            Return My.Computer.FileSystem.ReadAllText(_dirMacro & _Mcr_PrimaMark)
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(_dirMacro & _Mcr_PrimaMark, value, False)
        End Set
    End Property

    Property MacroDopoMark() As String
        Get
            Return My.Computer.FileSystem.ReadAllText(_dirMacro & _Mcr_DopoMark)
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(_dirMacro & _Mcr_DopoMark, value, False)
        End Set
    End Property

    Property MacroPrimaJob() As String
        Get
            Return My.Computer.FileSystem.ReadAllText(_dirMacro & _Mcr_PrimaJob)
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(_dirMacro & _Mcr_PrimaJob, value, False)
        End Set
    End Property

    Property MacroDopoJob() As String
        Get
            Return My.Computer.FileSystem.ReadAllText(_dirMacro & _Mcr_DopoJob)
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(_dirMacro & _Mcr_DopoJob, value, False)
        End Set
    End Property

    Property MacroPrimaLayer() As String
        Get
            Return My.Computer.FileSystem.ReadAllText(_dirMacro & _Mcr_PrimaLayer)
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(_dirMacro & _Mcr_PrimaLayer, value, False)
        End Set
    End Property

    Property MacroDopoLayer() As String
        Get
            Return My.Computer.FileSystem.ReadAllText(_dirMacro & _Mcr_DopoLayer)
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(_dirMacro & _Mcr_DopoLayer, value, False)
        End Set
    End Property

    Property MacroPrimaObj() As String
        Get
            Return My.Computer.FileSystem.ReadAllText(_dirMacro & _Mcr_PrimaObj)
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(_dirMacro & _Mcr_PrimaObj, value, False)
        End Set
    End Property

    Property MacroDopoObj() As String
        Get
            Return My.Computer.FileSystem.ReadAllText(_dirMacro & _Mcr_DopoObj)
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(_dirMacro & _Mcr_DopoObj, value, False)
        End Set
    End Property

    Property MacroOnInterrupt() As String
        Get
            Return My.Computer.FileSystem.ReadAllText(_dirMacro & _Mcr_OnInterrupt)
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(_dirMacro & _Mcr_OnInterrupt, value, False)
        End Set
    End Property

    Property MacroAccendiMacchina() As String
        Get
            Return My.Computer.FileSystem.ReadAllText(_dirMacro & _Mcr_AccendiMacchina)
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(_dirMacro & _Mcr_AccendiMacchina, value, False)
        End Set
    End Property

    Property MacroSpegniMacchina() As String
        Get
            Return My.Computer.FileSystem.ReadAllText(_dirMacro & _Mcr_SpegniMacchina)
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(_dirMacro & _Mcr_SpegniMacchina, value, False)
        End Set
    End Property

    ''' <summary>
    ''' Passes the text of the power-on macro file to Execute, together with this core instance.
    ''' </summary>
    Sub AccendiMacchina()
        Execute(MacroAccendiMacchina, Me)
    End Sub

    Sub SpegniMacchina()
        Execute(MacroSpegniMacchina, Me)
    End Sub

    ''' <summary>
    ''' Turns I/O refreshing on only for the length of one input read, then returns the inverted
    ''' level of the laser power-supply input and echoes it to the console.
    ''' </summary>
    Public Function PowerSupply() As Boolean
        StartRefreshIO()
        PowerSupply = Not GetDS4Input(SegnaliInput.PowerSupplyLaser)
        StopRefreshIO()
        Console.WriteLine(PowerSupply.ToString)
    End Function

#End Region

#Region "Parametri di Default"
    Property DefaultLaserTick() As Integer
        Get
            Return _DefLaserTick
        End Get
        Set(ByVal value As Integer)
            _DefLaserTick = value
        End Set
    End Property

    Property DefaultPotenza() As Double
        Get
            Return _DefPotenza
        End Get
        Set(ByVal value As Double)
            _DefPotenza = value
        End Set
    End Property

    Property DefaultPeriodo() As UInteger
        Get
            Return _DefPeriodo
        End Get
        Set(ByVal value As UInteger)
            _DefPeriodo = value
        End Set
    End Property

    Property DefaultVelocitaMark() As DS4Velocita
        Get
            Return _DefVelocitaMark
        End Get
        Set(ByVal value As DS4Velocita)
            _DefVelocitaMark = value
        End Set
    End Property

    Property DefaultVelocitaJump() As DS4Velocita
        Get
            Return _DefVelocitaJump
        End Get
        Set(ByVal value As DS4Velocita)
            _DefVelocitaJump = value
        End Set
    End Property

    Property DefaultVelocitaIngombro() As DS4Velocita
        Get
            Return _DefVelocitaIngombro
        End Get
        Set(ByVal value As DS4Velocita)
            _DefVelocitaIngombro = value
        End Set
    End Property

    Property DefaultJDelay() As Integer
        Get
            Return _DefJDelay
        End Get
        Set(ByVal value As Integer)
            _DefJDelay = value
        End Set
    End Property

    Property DefaultMDelay() As Integer
        Get
            Return _DefMDelay
        End Get
        Set(ByVal value As Integer)
            _DefMDelay = value
        End Set
    End Property

    Property DefaultPolygonDelay() As Integer
        Get
            Return _DefPolygonDelay
        End Get
        Set(ByVal value As Integer)
            _DefPolygonDelay = value
        End Set
    End Property

    Property DefaultVariPolygonDelay() As Boolean
        Get
            Return _DefVariPolyDelayFlag
        End Get
        Set(ByVal value As Boolean)
            _DefVariPolyDelayFlag = value
        End Set
    End Property

    ''' <summary>
    ''' Default indexed property, so core(speed) returns a laser-on delay that changes linearly with
    ''' speed: base minus (speed minus reference speed) times slope. With base 100, reference 1000
    ''' and slope 0.05, a speed of 1500 gives 100 - 500 * 0.05 = 75. The setter stores only the base
    ''' delay and leaves the reference speed as it was.
    ''' </summary>
    Default Property DefaultLaserOnDelay(ByVal Velocita As Double) As Integer
        Get
            ' Rounded to one decimal and then stored in the Integer result, so the caller gets a
            ' whole number.
            DefaultLaserOnDelay = Round(_DefLaserOnDelay - ((Velocita - _DefLaserOnDelayVelocita) * _DefLaserOnDelayPendenza), 1, TipoArrotondamento.Matematico)
        End Get
        Set(ByVal value As Integer)
            _DefLaserOnDelay = value
        End Set
    End Property

    Property DefaultLaserOnPendenza() As Double
        Get
            Return _DefLaserOnDelayPendenza
        End Get
        Set(ByVal value As Double)
            _DefLaserOnDelayPendenza = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same linear rule as DefaultLaserOnDelay, but with the off-delay base, reference
    ''' speed and slope.
    ''' </summary>
    Property DefaultLaserOffDelay(ByVal Velocita As Double) As Integer
        Get
            DefaultLaserOffDelay = Round(_DefLaserOffDelay - ((Velocita - _DefLaserOffDelayVelocita) * _DefLaserOffDelayPendenza), 1, TipoArrotondamento.Matematico)
        End Get
        Set(ByVal Delay As Integer)
            ' Unlike the on-delay setter, the index passed with the assignment becomes the
            ' reference speed, so setting core.DefaultLaserOffDelay(1000) = 50 means 50 is the
            ' delay at speed 1000.
            _DefLaserOffDelayVelocita = Velocita
            _DefLaserOffDelay = Delay
        End Set
    End Property

    Property DefaultLaserOffPendenza() As Double
        Get
            Return _DefLaserOffDelayPendenza
        End Get
        Set(ByVal Pendenza As Double)
            _DefLaserOffDelayPendenza = Pendenza
        End Set
    End Property

    Property DefaultFPKposition() As Integer
        Get
            Return _DefFPKposition
        End Get
        Set(ByVal value As Integer)
            _DefFPKposition = value
        End Set
    End Property

    Property DefaultFPKDuration() As Integer
        Get
            Return _DefFPKduration
        End Get
        Set(ByVal value As Integer)
            _DefFPKduration = value
        End Set
    End Property

    Property DefaultLaserEnableDelay() As Integer
        Get
            Return _DefLaserEnableDelay
        End Get
        Set(ByVal value As Integer)
            _DefLaserEnableDelay = value
        End Set
    End Property

    Property DefaultLaserEnableTimeout() As Integer
        Get
            Return _DefLaserEnableTimeout
        End Get
        Set(ByVal value As Integer)
            _DefLaserEnableTimeout = value
        End Set
    End Property

    Property DefaultLaserModDelay() As Integer
        Get
            Return _DefLaserModDelay
        End Get
        Set(ByVal value As Integer)
            _DefLaserModDelay = value
        End Set
    End Property

    Property DefaultVariJumpMinimumDelay() As Integer
        Get
            Return _DefVariJumpMinimumDelay
        End Get
        Set(ByVal value As Integer)
            _DefVariJumpMinimumDelay = value
        End Set
    End Property

    Property DefaultVariJumpLengthLimit() As Double
        Get
            Return _DefVariJumpLengthLimit
        End Get
        Set(ByVal value As Double)
            _DefVariJumpLengthLimit = value
        End Set
    End Property

    Property DefaultPipelineDelay() As Integer
        Get
            Return _DefPipelineDelay
        End Get
        Set(ByVal value As Integer)
            _DefPipelineDelay = value
        End Set
    End Property

    Property DefaultPixelAcc() As UInteger
        Get
            Return _DefPixelAcc
        End Get
        Set(ByVal value As UInteger)
            _DefPixelAcc = value
        End Set
    End Property

    Property DefaultRitardoRitornoAcapo() As UInteger
        Get
            Return _DefRitardoRitornoAcapo
        End Get
        Set(ByVal value As UInteger)
            _DefRitardoRitornoAcapo = value
        End Set
    End Property

#End Region

#Region "Layer"

    ''' <summary>
    ''' Index of the current layer. Out-of-range values are ignored without an error, and a valid
    ''' value reloads the layer's objects, reports that layer's selected object and redraws.
    ''' </summary>
    Public Property LayerSelected As Integer
        Get
            Return _LayerSelected
        End Get
        Set(ByVal value As Integer)
            If value >= 0 And value < Layers.Count Then
                _LayerSelected = value

                AggiornaOggettiLayer()
                RaiseEvent ModificatoObjSel(Layers(value).ObjectSelected)

                RefreshGraphics()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the name of the current layer without checking the index.
    ''' </summary>
    Public Property NomeLayerSelected As String
        Get
            Return Layers(_LayerSelected).Nome
        End Get
        Set(ByVal value As String)
            Layers(_LayerSelected).Nome = value
        End Set
    End Property

    ''' <summary>
    ''' Moves the current layer by removing it and then inserting it, so IndiceDestinazione counts
    ''' positions in the list after the removal. With three layers, destination 2 puts the selected
    ''' layer last, and the moved layer stays selected.
    ''' </summary>
    Sub SpostaLayer(ByVal IndiceDestinazione As Integer)
        Dim tmp As DS4Layer
        tmp = Layers(_LayerSelected)
        Layers.Remove(tmp)
        Me.Layers.Insert(IndiceDestinazione, tmp)
        _LayerSelected = IndiceDestinazione
        AggiornaListaLayer()
        AggiornaOggettiLayer()
    End Sub

    Public Sub AddLayer(ByVal IndicePosizione As Integer)
        ' The new layer is built with IndicePosizione + 1 and becomes the selection, with no
        ' object selected inside it.
        Me.Layers.Insert(IndicePosizione, New DS4Layer(IndicePosizione + 1))
        _LayerSelected = IndicePosizione
        Layers(_LayerSelected).ObjectSelected = -1
        RaiseEvent ModificatoObjSel(Layers(_LayerSelected).ObjectSelected)
        AggiornaListaLayer()
        AggiornaOggettiLayer()

    End Sub

    ''' <summary>
    ''' Never removes the last remaining layer. After a removal, index 0 or 1 leaves layer 0
    ''' selected, and any higher index k selects k - 1.
    ''' </summary>
    Public Sub RemoveLayer()
        If Layers.Count > 1 Then
            Layers.RemoveAt(_LayerSelected)
            If _LayerSelected > 1 Then
                _LayerSelected -= 1
            Else
                _LayerSelected = 0
            End If
            AggiornaListaLayer()
            AggiornaOggettiLayer()
            ObjectSelected = -1
        End If
    End Sub

    ''' <summary>
    ''' Sends the full list of layer names, in list order, to listeners as an Object array and then
    ''' redraws.
    ''' </summary>
    Private Sub AggiornaListaLayer()
        Dim tmp(Layers.Count - 1) As Object
        For i As Integer = 0 To Layers.Count - 1
            tmp(i) = Layers(i).Nome
        Next
        RaiseEvent ModificataListaLayer(tmp)
        RefreshGraphics()
    End Sub
#End Region

#Region "Lettura Eventi"

    ''' <summary>
    ''' On a disconnect the busy state is also cleared, so the interface does not stay locked while
    ''' waiting for a Free event that will never arrive.
    ''' </summary>
    Private Sub OnConnectionEvent(ByVal BoardAddress As String, ByVal Connected As Boolean)
        SetConnected(Connected)
        If Connected = False Then
            SetBusy(False)
        End If
    End Sub

    ''' <summary>
    ''' Decodes a board message. High packs two 16-bit fields, the event kind read first and the
    ''' application message kind second, while Low carries the object number, layer number or
    ''' interlock bit mask.
    ''' </summary>
    Private Sub OnMessageEvent(ByVal High As UInteger, ByVal Low As UInteger)
        Dim TipoEvento As TipoEvento = Binary.ReadBits(High, 0, 16)
        Dim TipoMessaggio As TipoMessaggio = Binary.ReadBits(High, 16, 16)
        Dim t As Integer
        Select Case TipoEvento
            Case DS4Core.TipoEvento.Busy
                ' The Busy time is stored so that the later Free event can report how long the
                ' execution took.
                t_inizioMark = Now
                SetBusy(True)
                If DebugMode Then
                    Console.WriteLine(" Busy")
                End If
            Case DS4Core.TipoEvento.Free
                ' The wait state is released here only when the execution thread has already
                ' ended.
                If Not thr_Esecuzione.IsAlive Then
                    _FinishWait()
                End If
                SetBusy(False)
                RaiseEvent UltimoTempoEsecuzione(Now.Subtract(t_inizioMark))

                If DebugMode Then
                    Console.WriteLine(" Free")
                End If
            Case DS4Core.TipoEvento.ApplicationEvent
                Select Case TipoMessaggio
                    Case DS4Core.TipoMessaggio.BeginObject
                        If DebugMode Then
                            Console.WriteLine("Iniziato Oggetto: " & Low.ToString)
                        End If
                    Case DS4Core.TipoMessaggio.EndObject
                        If DebugMode Then
                            Console.WriteLine("Finito Oggetto: " & Low.ToString)
                        End If
                    Case DS4Core.TipoMessaggio.BeginLayer
                        If DebugMode Then
                            Console.WriteLine("Iniziato Layer: " & Low.ToString)
                        End If
                    Case DS4Core.TipoMessaggio.EndLayer
                        If DebugMode Then
                            Console.WriteLine("Finito Layer: " & Low.ToString)
                        End If
                    Case DS4Core.TipoMessaggio.AbortException
                        SetBusy(False)
                        RaiseEvent AbortIntervenuto()
                        If DebugMode Then
                            Console.WriteLine("Abort")
                        End If
                    ' Each of the four low bits of Low stands for one interlock input, and bit t
                    ' maps to input function 6 + t, so a mask of 5 reports inputs 6 and 8.
                    Case DS4Core.TipoMessaggio.InterlockException
                        SetBusy(False)
                        For t = 0 To 3
                            If Binary.ReadBit(Low, t) Then
                                RaiseEvent InterlockIntervenuto(GetDS4InputFunction(6 + t))
                            End If
                        Next
                        If DebugMode Then
                            Console.WriteLine("Interlock " & Low.ToString)
                        End If
                        ' The interlock flag is set before streaming is aborted and before the
                        ' interrupt macro runs, so code reached from those calls already sees the
                        ' interlocked state.
                        _IsInterlocked = True
                        _AbortStreaming()
                        Execute(MacroOnInterrupt, Me)
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Only data block 3 is handled. Its DIO field is parsed as hexadecimal into _DIO, so "1A"
    ''' gives 26.
    ''' </summary>
    Private Sub OnDataEvent(ByVal DataID As UInteger, ByVal ErrorCode As UInteger, ByVal Data As String) Handles _ECsession.OnDataEvent
        If DataID = 3 Then
            Dim tmp = ""

            ReadFromXML(Data, 0, "DIO", "", tmp)
            _DIO = CUInt("&H" & tmp)
            _IOaggiornati = True
            ' Each register reply requests the next one while _EnableRefreshIO is on, so this
            ' handler and GetRegisterData form a polling loop that ends when the flag is cleared.
            If _EnableRefreshIO Then
                GetRegisterData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks the board for its registers on the priority channel. The reply comes back later through
    ''' OnDataEvent.
    ''' </summary>
    Public Function GetRegisterData() As APIresponse
        Dim Data As String = "<Data type='ServiceData'> <Msg id='GetRegisters'/> </Data>"
        GetRegisterData = _ECsession.sendPriorityData(Data, 5)
    End Function

#End Region

#Region "Gestione Thread"

    ''' <summary>
    ''' Every change of the busy state goes through here so that listeners hear about it.
    ''' </summary>
    Private Sub SetBusy(ByVal State As Boolean)
        _Busy = State
        RaiseEvent CambiatoStatoBusy(_Busy)
    End Sub

    Private Function IsInterlocked() As Boolean
        IsInterlocked = _IsInterlocked
    End Function

    ''' <summary>
    ''' Stops the mouse and paint handlers from running again, then spins in 1 ms steps until any
    ''' handler already running has finished, so no handler overlaps the wait. Only after that does
    ''' it redraw and raise Wait. With DebugNoBoard set, nothing happens.
    ''' </summary>
    Private Sub _Wait(ByVal Message As String, Optional ByVal Style As ProgressBarStyle = ProgressBarStyle.Marquee, Optional ByRef Stato As Double = 0)
        If Not DebugNoBoard Then
            MouseDownRep = False
            MouseUpRep = False
            MouseMoveRep = False
            PaintRep = False
            While (MouseDownInCorso Or MouseUpInCorso Or MouseMoveInCorso Or PaintInCorso)
                Threading.Thread.Sleep(1)
            End While
            RefreshGraphics()
            RaiseEvent Wait(Message)
        End If
    End Sub

    ''' <summary>
    ''' Reverses _Wait: turns the handlers back on, raises FinishWait and redraws.
    ''' </summary>
    Private Sub _FinishWait()
        If Not DebugNoBoard Then
            MouseDownRep = True
            MouseUpRep = True
            MouseMoveRep = True
            PaintRep = True
            RaiseEvent FinishWait()
            RefreshGraphics()
        End If
    End Sub

#End Region

#Region "Invio Streaming"

    ''' <summary>
    ''' Sender loop that runs forever on its own thread and begins by starting a fresh packet. While
    ''' connected it blocks until a packet is queued and sends it, and while disconnected it checks
    ''' again every 100 ms.
    ''' </summary>
    Private Sub _invioStreaming()

        Dim StartTime As DateTime

        Dim Response As APIresponse = APIresponse.Success
        Dim i_Test As Integer = 0
        InitPacchetto()
        While True
            If _IsConnected Then
                StartTime = Now

                Dim str As String = GetBufferCircolare()
                If DebugModeStreaming Then
                    My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\Log\" & "Packet_" & i_Test.ToString & ".xml", str, True, System.Text.Encoding.ASCII)
                    i_Test += 1
                End If

                ' The API response is written only to the debug log, and a failed send is not
                ' retried.
                Response = _ECsession.sendStreamData(str, 0)

                If DebugModeStreaming Then
                    Console.WriteLine("Inviato pacchetto Numero: " & i_Inviato.ToString & " ApiResponse: " & Response.ToString & " Tempo di Invio: " & Now.Subtract(StartTime).TotalMilliseconds.ToString & " Lunghezza Pacchetto: " & str.Length.ToString)
                End If

            Else
                Threading.Thread.Sleep(100)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Slot 0 of Comandi holds the header and slot nComandi holds the closing tag, so commands fill
    ''' slots 1 to nComandi - 1. When those are full, the packet is closed and queued before this
    ''' command starts a new one.
    ''' </summary>
    Private Sub addComando(ByVal Str As String)
        If (i_Comando >= nComandi) Then
            ClosePacchetto()
            InitPacchetto()
        End If
        Comandi(i_Comando) = Str
        i_Comando += 1
    End Sub

    ''' <summary>
    ''' Clears all nComandi + 1 slots, writes the header for the active protocol version into slot 0
    ''' and points the next command at slot 1.
    ''' </summary>
    Public Sub InitPacchetto()
        Array.Clear(Comandi, 0, nComandi + 1)
        i_Comando = 1
        If _Versione = VersioneProtocollo.Ver_1_0 Then
            Comandi(0) = "<Data type='JobData' rev='1.0'>" & vbCr
        Else
            Comandi(0) = "<Data type='JobData' rev='2.0'>" & vbCr
        End If
    End Sub

    ''' <summary>
    ''' Empty slots are Nothing, and String.Concat treats them as empty, so a partly filled packet
    ''' still joins into one header, its commands and the closing tag. addBufferCirc may block while
    ''' the buffer is full.
    ''' </summary>
    Public Sub ClosePacchetto()
        Comandi(nComandi) = "</Data>"
        addBufferCirc(String.Concat(Comandi))
        InitPacchetto()
    End Sub

    ''' <summary>
    ''' bufferCirc has dimBufferCirc + 1 slots, and i_DaInviare points at the last slot written.
    ''' Before writing the next slot, the producer sleeps while that slot equals i_Inviato, which
    ''' keeps one slot free so that a full buffer is never mistaken for an empty one.
    ''' </summary>
    Private Sub addBufferCirc(ByVal str As String)
        ' The write wraps around. From the last index dimBufferCirc the next slot is 0, so the
        ' producer waits while the reader still has 0 as its last-read index.
        If i_DaInviare + 1 > dimBufferCirc Then
            While (i_Inviato = 0)
                Threading.Thread.Sleep(1)
            End While
            bufferCirc(0) = str
            i_DaInviare = 0
        Else
            While (i_Inviato = i_DaInviare + 1)
                Threading.Thread.Sleep(1)
            End While
            bufferCirc(i_DaInviare + 1) = str
            i_DaInviare += 1
        End If
        If DebugModeStreaming Then
            Console.WriteLine("Pacchetto pronto numero: " & i_DaInviare.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Consumer side of the ring. Equal indexes mean the ring is empty, so it sleeps in 1 ms steps,
    ''' then takes the slot after i_Inviato, wrapping from dimBufferCirc to 0, and clears it to
    ''' release the string.
    ''' </summary>
    Private Function GetBufferCircolare() As String
        'Si blocca se non è pronto il buffer circolare
        While (i_Inviato = i_DaInviare)
            Threading.Thread.Sleep(1)
        End While
        If i_Inviato < dimBufferCirc Then
            GetBufferCircolare = bufferCirc(i_Inviato + 1)
            bufferCirc(i_Inviato + 1) = Nothing
            i_Inviato += 1
        Else
            GetBufferCircolare = bufferCirc(0)
            bufferCirc(0) = Nothing
            i_Inviato = 0
        End If
    End Function

    ''' <summary>
    ''' Drops the packet being built and every queued packet by moving the write index onto the read
    ''' index, so the ring reads as empty and the old strings are overwritten later.
    ''' </summary>
    Private Sub SvuotaBuffer()
        InitPacchetto()
        i_DaInviare = i_Inviato
        If DebugModeStreaming Then
            Console.WriteLine("Svuotato Buffer di invio")
        End If
    End Sub

    ''' <summary>
    ''' Samples both indexes every 50 ms and shows the share of the ring in use, as a percentage of
    ''' its dimBufferCirc + 1 slots.
    ''' </summary>
    Private Sub _BarBufferCirc()
        Dim valore As Integer
        Dim Start, [Stop] As Integer
        Do
            'Campionamento
            Start = i_Inviato
            [Stop] = i_DaInviare
            If [Stop] >= Start Then
                valore = Round(([Stop] - Start) / (dimBufferCirc + 1) * 100, 1, TipoArrotondamento.Matematico)
            Else
                ' Wrapped case. With dimBufferCirc 9, Start 8 and Stop 2, the result is (10 - 8 +
                ' 2) / 10 * 100 = 40%.
                valore = Round((dimBufferCirc + 1 - Start + [Stop]) / (dimBufferCirc + 1) * 100, 1, TipoArrotondamento.Matematico)
            End If
            SetBarBufferCirc(valore)
            Threading.Thread.Sleep(50)
        Loop

    End Sub

    ''' <summary>
    ''' Called from the sampling thread, so the update is passed to the progress bar's own thread
    ''' through Invoke.
    ''' </summary>
    Sub SetBarBufferCirc(ByVal value As Integer)
        If _Bar.InvokeRequired Then
            Dim d As New SetBarBufferCircDelegate(AddressOf SetBarBufferCirc)
            _Bar.Invoke(d, New Object() {value})
        Else
            _Bar.Value = value
        End If
    End Sub

    ''' <summary>
    ''' Ignores Nothing and any control whose runtime type is not exactly ProgressBar, and rejects
    ''' subclasses too. It then starts a background thread that updates the bar until the process
    ''' ends.
    ''' </summary>
    Sub BarraBufferCircolare(ByRef Bar As ProgressBar)
        If IsNothing(Bar) Then Exit Sub
        If Bar.GetType.ToString <> "System.Windows.Forms.ProgressBar" Then Exit Sub
        _Bar = Bar

        thr_BarBufferCirc = New System.Threading.Thread(AddressOf _BarBufferCirc)
        thr_BarBufferCirc.IsBackground = True
        thr_BarBufferCirc.Start()
    End Sub

    ''' <summary>
    ''' The tick is divided by 20 and rounded down, and the command is sent only for results from 5
    ''' to 500. A tick of 99 gives 4 and sends nothing, while 100 gives 5.
    ''' </summary>
    Sub LaserTiming(ByVal LaserTick As Integer)
        Dim valore As Integer = RoundInt(LaserTick / 20, TipoArrotondamento.Difetto)
        If valore >= 5 And valore <= 500 Then
            addComando("<set id='LaserTiming'>" & valore.ToString & "</set>" & vbCr)
        End If
    End Sub

    ''' <summary>
    ''' Sent unscaled and clamped to the signed 16-bit range, so negative delays are allowed.
    ''' </summary>
    Sub LaserOnDelay(ByVal Delay As Integer)

        If Delay < -32768 Then Delay = -32768
        If Delay > 32767 Then Delay = 32767
        addComando("<set id='LaserOnDelay'>" & Delay.ToString & "</set>" & vbCr)
    End Sub

    ''' <summary>
    ''' Sent unscaled and clamped to the unsigned 16-bit range.
    ''' </summary>
    Sub LaserOffDelay(ByVal Delay As Integer)

        If Delay < 0 Then Delay = 0
        If Delay > 65535 Then Delay = 65535
        addComando("<set id='LaserOffDelay'>" & Delay.ToString & "</set>" & vbCr)
    End Sub

    Sub LaserEnableDelay(ByVal Delay As Integer)

        If Delay < 0 Then Delay = 0
        If Delay > 65535 Then Delay = 65535
        addComando("<set id='LaserEnableDelay'>" & Delay.ToString & "</set>" & vbCr)
    End Sub

    Sub LaserEnableTimeout(ByVal Timeout As Integer)

        If Timeout < 0 Then Timeout = 0
        If Timeout > 65535 Then Timeout = 65535
        addComando("<set id='LaserEnableTimeout'>" & Timeout.ToString & "</set>" & vbCr)
    End Sub

    ''' <summary>
    ''' The period is converted to ticks by dividing Periodo by one thousandth of _DefLaserTick, and
    ''' the on time is that count times DutyCycle percent times _DutyMassimo, rounded down. With
    ''' Periodo 20, tick 500, duty 50 and maximum 0.8, the period is 40 ticks and the on time 16, so
    ''' "1,16,40" is sent. The third field is the whole period in ticks. Values outside 0 to 65535
    ''' drop the command without an error, and channels other than 1 and 2 throw.
    ''' </summary>
    Sub LaserPulse(ByVal Canale As UInteger, ByVal DutyCycle As Double, ByVal Periodo As UInteger)

        If Canale = 1 Or Canale = 2 Then
            Dim Ton As Integer
            Dim Toff As Integer

            Toff = RoundInt(Periodo / (_DefLaserTick / 1000), TipoArrotondamento.Matematico)
            Ton = RoundInt(Toff * (DutyCycle / 100) * _DutyMassimo, TipoArrotondamento.Difetto)

            If Ton >= 0 And Ton <= 65535 And Toff >= 0 And Toff <= 65535 Then
                addComando("<set id='LaserPulse'>" & Canale.ToString & "," & Ton.ToString & "," & Toff.ToString & "</set>" & vbCr)
            End If
        Else
            Throw CanaleModOutOfRange
        End If
    End Sub

    ''' <summary>
    ''' Converts like LaserPulse, but the on time ignores _DutyMassimo and is rounded to nearest,
    ''' and out-of-range values are clamped to 0 to 65535 instead of dropping the command.
    ''' </summary>
    Sub LaserStandby(ByVal Canale As Integer, ByVal DutyCycle As Double, ByVal Periodo As Double)

        If Canale = 1 Or Canale = 2 Then
            Dim Toff As Integer
            Dim Ton As Integer

            Toff = RoundInt(Periodo / (_DefLaserTick / 1000), TipoArrotondamento.Matematico)
            Ton = RoundInt(Toff * (DutyCycle / 100), TipoArrotondamento.Matematico)

            If Toff < 0 Then Toff = 0
            If Toff > 65535 Then Toff = 65535

            If Ton < 0 Then Ton = 0
            If Ton > 65535 Then Ton = 65535

            addComando("<set id='LaserStandby'>" & Canale.ToString & "," & Ton.ToString & "," & Toff.ToString & "</set>" & vbCr)

        Else
            Throw CanaleModOutOfRange
        End If
    End Sub

    ''' <summary>
    ''' Position and duration are divided by _DefLaserTick, so 1000 with a tick of 500 becomes 2.
    ''' The position may be negative within the signed 16-bit range, and the duration is clamped to
    ''' 0 to 65535.
    ''' </summary>
    Sub LaserFPK(ByVal Position As Integer, ByVal Duration As Integer)

        Dim Pos As Integer
        Dim Durat As Integer

        Pos = RoundInt(Position / _DefLaserTick, TipoArrotondamento.Matematico)
        Durat = RoundInt(Duration / _DefLaserTick, TipoArrotondamento.Matematico)

        If Pos < -32768 Then Pos = -32768
        If Pos > 32767 Then Pos = 32767
        If Durat < 0 Then Durat = 0
        If Durat > 65535 Then Durat = 65535

        addComando("<set id='LaserFPK'>" & Pos.ToString & "," & Durat.ToString & "</set>" & vbCr)
    End Sub

    ''' <summary>
    ''' The delay is expressed in ticks, rounded to nearest and clamped to 0 to 65535. A delay of
    ''' 1250 with a tick of 500 sends 3.
    ''' </summary>
    Sub LaserModDelay(ByVal Delay As Integer)

        Dim tmp As Integer
        tmp = RoundInt(Delay / _DefLaserTick, TipoArrotondamento.Matematico)

        If tmp < 0 Then tmp = 0
        If tmp > 65535 Then tmp = 65535

        addComando("<set id='LaserModDelay'>" & tmp.ToString & "</set>" & vbCr)
    End Sub

    ''' <summary>
    ''' Sent unscaled and clamped to 0 to 65535.
    ''' </summary>
    Sub PolygonDelay(ByVal Delay As Integer)

        If Delay < 0 Then Delay = 0
        If Delay > 65535 Then Delay = 65535
        addComando("<set id='PolyDelay'>" & Delay.ToString & "</set>" & vbCr)
    End Sub

    ''' <summary>
    ''' The flag is written as the text Boolean.ToString gives.
    ''' </summary>
    Sub VariPolyDelayFlag(ByVal value As Boolean)
        addComando("<set id='VariPolyDelayFlag'>" & value.ToString & "</set>" & vbCr)
    End Sub

    ''' <summary>
    ''' The length limit is converted to bits, passed through directly for Bits and converted with
    ''' mm2bitXY for Millimetri, while Pixels throws. The minimum delay is expressed in ticks. The
    ''' limit is clamped to at least 1 and the delay to at least 0, both to at most 65535.
    ''' </summary>
    Sub VariJumpDelay(ByVal MinimumDelay As Integer, _
                      ByVal JumpLengthLimit As Double, _
                      Optional ByVal unita As UnitaMisura = UnitaMisura.Millimetri)

        Dim Limit As Integer
        Select Case unita
            Case UnitaMisura.Bits
                Limit = JumpLengthLimit
            Case UnitaMisura.Millimetri
                Limit = mm2bitXY(JumpLengthLimit)
            Case UnitaMisura.Pixels
                Throw UnitaMisuraNonSupportata
        End Select

        Dim Delay As Integer
        Delay = RoundInt(MinimumDelay / _DefLaserTick, TipoArrotondamento.Matematico)

        If Limit < 1 Then Limit = 1
        If Limit > 65535 Then Limit = 65535
        If Delay < 0 Then Delay = 0
        If Delay > 65535 Then Delay = 65535

        addComando("<set id='VariJumpDelay'>" & Delay.ToString & "," & Limit.ToString & "</set>" & vbCr)
    End Sub

#End Region

End Class
