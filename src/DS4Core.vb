Imports System.IO               'libreria per la gestione di I/O da file
Imports LanmarkControls.LECSession    'libreria per gestire la connesione tcp/ip nel protocollo LNK
Imports System.Threading        'libreria di gestione dei processi concorenti
Imports System.Text             'libreria di gestione del testo
Imports Microsoft.VisualBasic

Partial Public NotInheritable Class DS4Core



#Region "ATTRIBUTI"

#Region "Variabili"

    Private DebugMode As Boolean = False
    Private DebugModeStreaming As Boolean = False
    ''' <summary>
    ''' While this is True, _Connetti never logs in to the board and never sends the default
    ''' configuration. It only hooks the picture box events and clears the wait state.
    ''' </summary>
    Private DebugNoBoard As Boolean = False
    Private DebugNoRemoteTCP As Boolean = False


    'Variabili di configurazione dell'area
#Region "Variabili di configurazione"
    Private _Kmm2BitXY As Double 'Kmm2Bit per gli assi X e Y
    Private _AreaLavoroXY As Double 'In Mm, Max 600mm quindi Double
    Private _Kmm2BitZ As Double 'Kmm2Bit per l'asse z, Indica lo spostamento dal piano focale
    Private _FocalLenght As Double 'In mm è la distanza del piano di lavoro dal piano focale, su direzione Z=0
    Private _EnableZ As Boolean
    Private _InvertiX As Boolean 'Se True il sistema inverte l'asse X
    Private _InvertiY As Boolean 'Se True il sistema inverte l'asse Y
    Private _InvertiZ As Boolean 'Se True il sistema inverte l'asse Z
    Private _GuadagnoX As Double 'Guadagno per l'asse X
    Private _GuadagnoY As Double 'Guadagno per l'asse Y
    Private _GuadagnoZ As Double 'Guadagno per l'asse Z
    Private _Rotazione As Double 'Rotazione del DST1 SX rispetto al nostro sistema di riferimento
    Private _InterlockConfig As Integer 'Rappresenta la configurazione attuale degli interlocks della macchina
    Private _PassoAssi As Double

    Private _TriggerDiStart As DS4components.TipoSegnale 'Norm true = canTriggerUp o canTriggerDown rileva on fronte (rilevatore di variazioni di segnale)
    Private _ModoStart As DS4components.ModoStart 'Modo con cui deve partire il sistema: Automatico o Manuale. In automatico è sempre sul trigger, in manuale chiede la pressione di un tasto
    'In Hardware, significa che parte come vuole lui, in manuale parte solo se gliecsession ha dato il pemesso su un apposito canale che è appunto il tasto start
#End Region

#Region "Variabili di Stato"
    ''' <summary>
    ''' The same timeout is passed to both loginSession and logoutSession.
    ''' </summary>
    Private Const LEC_TIMEOUT As UInteger = 5

#End Region
#End Region

#Region "Eventi"
    'Evento che si scatena quendo la connessione è attiva o disattiva
    Public Event ConnectionEvent As ConnectionEventEventHandler

    'Evento che si scatena quando bisogna mandare in stato di Wait l'interfaccia grafica
    Public Event Wait As WaitEventHandler

    'Evento che si scatena quando finisce lo stato di wait, quindi può eventulamente sbloccare un form che era in attesa
    Public Event FinishWait As FinishWaitEventHandler

    'EventoChe si scatena quando è stato creato un nuvo JOB
    Public Event NewJOB As NewJOBEventHandler

    'Evento che si scatena quando viene caricato un JOB da file
    Public Event CaricatoJOB As CaricatoJOBEventHandler

    'Evento che si scatena quando un JOB viene salvato su file
    Public Event SalvatoJOB As SalvatoJOBEventHandler

    'Evento che si scatena quando avviene cambiamenti nella lista degli oggetti
    Public Event ModificataListaOggetti As ModificataListaOggettiEventHandler

    'Evento che si scatena quando avviene cambiamenti nella lista dei layer
    Public Event ModificataListaLayer As ModificataListaLayerEventHandler

    'Evento che si scatena quando cambia l'oggetto selezionato
    Public Event ModificatoObjSel As ModificatoObjSelEventHandler

    'Evento che si scatena quando viene modificata la posizione x dell'oggetto selezionato
    Public Event ModificataPosizioneX As ModificataPosizioneXEventHandler

    'Evento che si scatena quando viene modificata la posizione y dell'oggetto selezionato
    Public Event ModificataPosizioneY As ModificataPosizioneYEventHandler

    'Evento che si scatena quando viene modificata la posizione z dell'oggetto selezionato
    Public Event ModificataPosizioneZ As ModificataPosizioneZEventHandler

    'Evento che si scatena quando viene modificata l'altezza dell'oggetto selezionato
    Public Event ModificataAltezza As ModificataAltezzaEventHandler

    'Evento che si scatena quando viene modificata la larghezza dell'oggetto selezionato
    Public Event ModificataLarghezza As ModificataLarghezzaEventHandler

    'Evento che si scatena quando viene modificata l'angolo di rotazione dell'oggetto selezionato
    Public Event ModificataRotazione As ModificataRotazioneEventHandler

    'Evento che si scatena quando vengono modificate le ripetizioni dell'oggetto selezionato
    Public Event ModificateRipetizioni As ModificateRipetizioniEventHandler

    'Evento che si scatena quando lo stato busy dell'oggetto DS4Core cambia
    Public Event CambiatoStatoBusy As CambiatoStatoBusyEventHandler

    'Evento che si scatena quando lo stato busy dell'oggetto DS4Core cambia, e restituisce l'ultimo tempo di esecuzione 
    'in millisecondi
    Public Event UltimoTempoEsecuzione As UltimoTempoEsecuzioneEventHandler

    'Evento che comunica che una delle condizione di interlock è intervenuta sulla sorgente laser
    Public Event InterlockIntervenuto As InterlockIntervenutoEventHandler

    'Evento che comunica che è intervenuto un abort
    Public Event AbortIntervenuto As AbortIntervenutoEventHandler

#End Region

#Region "Exceptions"
    ''' <summary>
    ''' Each of these is a single shared instance. Every Throw reuses the same object, so its stack
    ''' trace reflects only the most recent throw.
    ''' </summary>
    Public GalvoXOutOfRange As Exception = New Exception("Posizione del galvanometro X fuori range")
    Public GalvoYOutOfRange As Exception = New Exception("Posizione del galvanometro Y fuori range")
    Public GalvoZOutOfRange As Exception = New Exception("Posizione del galvanometro Z fuori range")
    Public CanaleModOutOfRange As Exception = New Exception("Canale di modulazione fuori range")
    Public UnitaMisuraNonSupportata As Exception = New Exception("Unità di misura non supportata in questo comando")
    Public IPAddressErrato As Exception = New Exception("Indirizzo IP non riconosciuto")
    Public ValoreErrato As Exception = New Exception("Valore Errato")
    Public TipoOggettoSconosciuto As Exception = New Exception("Tipo Oggetto non conosciuto")
    Public SegnaleNonRiconosciuto As Exception = New Exception("Segnale non riconosciuto")
    Public OggettoFuoriArea As Exception = New Exception("Oggetto fuori area di lavoro")
    Public LaserInInterlock As Exception = New Exception("Laser Interlocked, è necessario resettare l'interlock prima di eseguire nuove marcature")
    Public VersioneConfigFileNonCorretta As Exception = New Exception("La versione file di configurazione è precedente rispetto a quella attuale")
    Public VersioneJobFileNonCorretta As Exception = New Exception("La versione di questo Job è differente, non è possibile aprire il file")



#End Region


#Region "Oggetti DS4Core"

    ''' <summary>
    ''' WithEvents plus New gives a session at construction. _Connetti replaces it on each attempt.
    ''' </summary>
    Private WithEvents _ECsession As New LanmarkControls.LECSession.Session
    Private _strLocalAddress As String 'Indirizzo del Client
    Private _strBoardAddress As String 'Indirizzo LECTOR che esegue il server
    ''' <summary>
    ''' There is no range check on the value. It is narrowed to Integer only when the login is made.
    ''' </summary>
    Private _BoardPort As UInteger 'Porta del server sul LECTOR
    Private _strUserName As String 'Username per parlare con il LECTOR
    Private _strPassword As String 'Password per parlare con il LECTOR
    Private _IsConnected As Boolean = False 'Dice se la connessione è attiva o meno
    Private thr_connetti As Threading.Thread 'Thread che gestisce la connessione

    'Versione del file di configurazione attuale
    Private _VersioneConfigFile As String = "1.0.0"

    '*******************************************************
    '*******************************************************
    'Parametri di default della sorgente all avvio del sistema
    '*******************************************************
    '*******************************************************

    'Periodo e duty per la preionizzazione
    Private _PeriodoMinimo As Double
    Private _PeriodoMassimo As Double
    Private _DutyMassimo As Double
    Private _PeriodoPreionizzazione As Double
    Private _DutyPreionizzazione As Double

    'Cartella e nomi delle macro eseguite in concomitanza allo start del programma e ad alcuni eventi specifici
    Private _dirMacro As String = My.Application.Info.DirectoryPath & "\Config"
    ''' <summary>
    ''' _dirMacro ends without a path separator and each of these names carries a leading one.
    ''' </summary>
    Private _Mcr_PrimaConnessione As String = "\mcr_pc.txt"
    Private _Mcr_DopoConnessione As String = "\mcr_dc.txt"
    Private _Mcr_PrimaDisconnessione As String = "\mcr_pd.txt"
    Private _Mcr_DopoDisconnessione As String = "\mcr_dd.txt"
    Private _Mcr_PrimaMark As String = "\mcr_pm.txt"
    Private _Mcr_DopoMark As String = "\mcr_dm.txt"
    Private _Mcr_PrimaJob As String = "\mcr_pj.txt"
    Private _Mcr_DopoJob As String = "\mcr_dj.txt"
    Private _Mcr_PrimaLayer As String = "\mcr_pl.txt"
    Private _Mcr_DopoLayer As String = "\mcr_dl.txt"
    Private _Mcr_PrimaObj As String = "\mcr_po.txt"
    Private _Mcr_DopoObj As String = "\mcr_do.txt"
    Private _Mcr_OnInterrupt As String = "\mcr_int.txt"
    Private _Mcr_AccendiMacchina As String = "\mcr_am.txt"
    Private _Mcr_SpegniMacchina As String = "\mcr_sm.txt"

    'tick di clock del laser=nanosecondi
    Private _DefLaserTick As Integer

    'Parametri di default del laser
    Private _DefPotenza As Double
    Private _DefPeriodo As UInteger


    'Velocità dei mirrors
    Private _DefVelocitaMark As DS4components.DS4Velocita
    Private _DefVelocitaJump As DS4components.DS4Velocita
    Private _DefVelocitaIngombro As DS4components.DS4Velocita

    'Parametri di default di sincronismo tra mirrors e laser
    Private _DefJDelay As Integer
    Private _DefMDelay As Integer
    Private _DefPolygonDelay As Integer
    Private _DefVariPolyDelayFlag As Boolean
    Private _DefFPKduration As Integer
    Private _DefFPKposition As Integer

    'Parametri di default di sincronismo tra erogazione laser e mirrors
    Private _DefLaserOnDelay As Integer
    Private _DefLaserOnDelayVelocita As Double = 1000
    Private _DefLaserOnDelayPendenza As Double
    Private _DefLaserOffDelay As Integer
    Private _DefLaserOffDelayVelocita As Double = 1000
    Private _DefLaserOffDelayPendenza As Double

    'Parametri di default dei campi laser
    Private _DefLaserEnableDelay As Integer
    Private _DefLaserEnableTimeout As Integer

    'Ritardo di default del modulatore laser
    Private _DefLaserModDelay As Integer

    '*******************************************************
    '*******************************************************
    'Parametri di default della sorgente all avvio del sistema
    '*******************************************************
    '*******************************************************

    Private _DefVariJumpMinimumDelay As Integer
    Private _DefVariJumpLengthLimit As Double
    Private _DefPipelineDelay As Integer
    Private _DefPixelAcc As UInteger
    Private _DefRitardoRitornoAcapo As UInteger

    'Contiene tutte le informazioni sui vari layer del JOB
    Private WithEvents Layers As New List(Of DS4Layer)

    'Indice del layer selezionato
    Private _LayerSelected As Integer = 0

    'Timer relativo allo stato di busy del laser
    Private t_inizioMark As DateTime

    'Indice che definisce lo stato del device
    Private _Busy As Boolean

    'Indice che definisce lo stato dell'interlock trasmesso dalle sorgenti
    Private _IsInterlocked As Boolean
#End Region

#Region "Attributi per la gestione della pipeline di messagi"

    Private i_Inviato As Integer 'Indice degli elementi inviati
    Private i_DaInviare As Integer 'Indice degli elementi salvati nel buffer ma non ancora inviati
    Private dimBufferCirc As Integer
    Private bufferCirc() As String 'Buffer circolare che contiene la pipeline
    Private enableSend As Boolean = True 'la variabile flaggo consente l'invio dei messaggi pipeline.
    Private nComandi As Integer
    Private Comandi() As String
    Private i_Comando As Integer 'Indice dei comandi inviati
    Private _Bar As ProgressBar

    Private thr_BarBufferCirc As Threading.Thread

#End Region

#Region "Attributi che definiscono la configurazione del DS4 Core"
    Private _Versione As VersioneProtocollo = VersioneProtocollo.Ver_2_0
    Private _LaserOnTimeJumpAndFireList As Integer
    Private _PrecisioneJumpAndFireList As Integer
    Private _EnableRefreshIO As Boolean = False
    Private _DIO As UInteger
    Private _IOaggiornati As Boolean
    Private _Input(7) As DS4components.DS4InputSignal
    Private _Output(3) As DS4components.DS4OutputSignal
#End Region

#Region "Attributi relativi al multithreading dell'oggetto"
    ''' <summary>
    ''' A Thread object can be started only once. This instance is built when the object is created.
    ''' </summary>
    Private thr_Esecuzione As New Threading.Thread(AddressOf _eseguiJOB)

    'Comandi MOTF, gestiti tramite statndard IO
    Public direzioneMOTF As MOTFdirezione = MOTFdirezione._0
    Public velocitaMOTF As Double = 3000.0

    'Offset del field
    Public ptOffsetField As New DS4components.DS4pointDouble(0, 0, 0)

    'Versione del file JOB selezionato
    Private _VersionJobFile As String = "1.0.0"

#End Region

#Region "Attributi relativi al disegno del DS4Core al CAD"

    'Picture box sul quale effettueare il disegno
    Private WithEvents _pic As PictureBox

    'Offset dell'origine rispetto all'angolo sinistro della picturebox (Pixel)
    Private ShiftPlane As New DS4components.DS4pointInteger 'carry offset x ,y param.
    Private EnableShiftObj As Boolean
    Private EnableShiftPlane As Boolean
    Private EnableResizeObj As Boolean
    Private TipoResize As TipoViewBound 'Indica la direzione verso cui si verifica il resize
    'Rapporto di conversione tra un oggetto e il suo rappresentante grafico (mm -> Pixel)
    Private _Kmm2Pix As Double

    'Rapporto di rodimensionamento dello zoom
    Private _Kzoom As Double

    'Punto cliccato con il mouse di selezione dell'oggetto
    Private PointClick As New DS4components.DS4pointInteger
    Private DistancePointClick As New DS4components.DS4pointInteger

    'Array che contiene i punti dei 4 angoli per effettuare al resizing
    Private _AngResize() As DS4components.DS4pointDouble

    'Penna  utilizzata per la visualizzazione degli assi cartesiani X e Y
    Private PenAxis As Pen

    'Penna  utilizzata per la visualizzazione della BBOX dell'oggetto Selezionato
    Private PenBBoxObjSelected As Pen

    'Penna  utilizzata per la visualizzazione della BBOX degli oggetti in primo piano
    Private PenBBoxObj As Pen

    'Penna  utilizzata per la visualizzazione dei box degli angoli per il resize dell'oggetto selezionato
    Private PenBBoxAngoli As Pen

    'Pennello  utilizzato per la visualizzazione dei box degli angoli per il resize dell'oggetto selezionato
    Private BrushBBoxAngoli As Brush

    'Penna  utilizzata per disegnare la linea di congiunzione tra due oggetti collegati
    Private PenLineaCollegamento As Pen

    'Penna  utilizzata per cancellare gli oggetyi nella memoria video prima del refresh
    Private PenSfondo As New Pen(Color.White)

    'Variabili per evitare chiamate ricorsive ai delegate grafici e quindi ai threads grafici
    Private PaintInCorso As Boolean = False
    Private MouseDownInCorso As Boolean = False
    Private MouseMoveInCorso As Boolean = False
    Private MouseUpInCorso As Boolean = False
    Private PaintRep As Boolean = True
    Private MouseDownRep As Boolean = True
    Private MouseMoveRep As Boolean = True
    Private MouseUpRep As Boolean = True

#End Region


    '************************************************************************************************************************
    '****************************************ABILITAZIONE A COMANDI REMOTI ATTRAVERSO TCP/IP*********************************
    '************************************************************************************************************************

#Region "Attributi relativi alla gestione dei comandi remoti (tramite server TCP/IP)"
    Private WithEvents _srvTCP As TCP.TCPserver
    Private _PortRemoteTCPCommand As Integer = 50001
#End Region

#End Region

#Region "COSTRUTTORE"

    ''' <summary>
    ''' LoadConfig runs before anything else here. The buffers below are sized from dimBufferCirc
    ''' and nComandi as they stand once it returns.
    ''' </summary>
    Public Sub New(ByRef Pic As PictureBox)
        LoadConfig()

        _pic = Pic
        _pic.AllowDrop = True
        ' The drawing origin starts at the centre of the picture box, so an 800x600 box gives
        ' (400, 300). CInt rounds halves to even, so a width of 801 gives 400.
        ShiftPlane.X = CInt(_pic.Width / 2)
        ShiftPlane.Y = CInt(_pic.Height / 2)

        'Inizializzazione della pipeline
        ReDim bufferCirc(dimBufferCirc)
        ReDim Comandi(nComandi)
        i_Inviato = 0
        i_DaInviare = 0
        i_Comando = 0

        'Linea di collegamento tra oggetti
        ColoreLineaCollegamento = Color.Green
        PenLineaCollegamento.DashStyle = Drawing2D.DashStyle.Dot
        PenLineaCollegamento.DashPattern = New Single() {2, 2}
        PenLineaCollegamento.Width = 1

        'Thread di invio dello streaming
        Dim thr_Streaming As Threading.Thread
        ' The streaming thread runs at the highest priority and as a background thread, so it does
        ' not keep the process alive at exit. No reference to it is kept after the constructor.
        thr_Streaming = New Threading.Thread(AddressOf _invioStreaming)
        thr_Streaming.IsBackground = True
        thr_Streaming.Priority = ThreadPriority.Highest
        thr_Streaming.Start()

        NuovoJob()

        If Not DebugNoRemoteTCP Then
            EnableRemoteTCP()
        End If
    End Sub

#End Region

#Region "Connessione"

    ''' <summary>
    ''' Connecting runs on a background thread so the caller is not blocked by the endless retries.
    ''' The thread does not keep the application alive at exit.
    ''' </summary>
    Public Sub Connetti()
        thr_connetti = New Threading.Thread(AddressOf _Connetti)
        thr_connetti.IsBackground = True
        thr_connetti.Start()
    End Sub

    ''' <summary>
    ''' There are two retry levels. The inner loop retries the login every 1000 ms until
    ''' loginSession returns 0. Any exception, including one from InviaConfigDefault or the
    ''' after-connection macro, lands in the outer Catch. That restarts the whole sequence with the
    ''' before-connection macro and a brand new session. Neither loop has an attempt limit.
    ''' </summary>
    Private Sub _Connetti()
        If Not DebugNoBoard Then
            Dim res As UInteger
            ' The wait state stays up for the whole retry cycle and is cleared only after a
            ' successful connection.
            _Wait("Connessione in corso....", ProgressBarStyle.Marquee, 0)
            Do
                Try
                    Do
                        res = 0
                        DS4Compiler.Execute(MacroPrimaConnessione, Me)
                        ' A new Session object is created on every attempt. Its events are
                        ' attached here with AddHandler, not through the WithEvents field.
                        _ECsession = New LanmarkControls.LECSession.Session
                        AddHandler _ECsession.OnMessageEvent, AddressOf OnMessageEvent
                        AddHandler _ECsession.OnConnectionEvent, AddressOf OnConnectionEvent
                        ' Each RemoveHandler/AddHandler pair leaves exactly one subscription
                        ' however many times the loop runs. RemoveHandler on a handler that is not
                        ' attached does nothing.
                        RemoveHandler _pic.Paint, AddressOf _pic_Paint
                        AddHandler _pic.Paint, AddressOf _pic_Paint
                        RemoveHandler _pic.MouseDown, AddressOf MouseDown
                        AddHandler _pic.MouseDown, AddressOf MouseDown
                        RemoveHandler _pic.MouseMove, AddressOf MouseMove
                        AddHandler _pic.MouseMove, AddressOf MouseMove
                        RemoveHandler _pic.MouseUp, AddressOf MouseUp
                        AddHandler _pic.MouseUp, AddressOf MouseUp
                        ' CInt on the UInteger port throws OverflowException above
                        ' Integer.MaxValue. The outer Catch treats that like any other failure and
                        ' keeps retrying.
                        res = _ECsession.loginSession(_strLocalAddress, _strBoardAddress, CInt(_BoardPort), LEC_TIMEOUT)
                        If res = 0 Then
                            Exit Do
                        End If
                        Console.WriteLine("Errore in fase di Connessione aspetto 1000 ms e ritento")
                        Thread.Sleep(1000)
                    Loop
                    ' The default configuration is sent once per successful login, before the
                    ' after-connection macro runs.
                    InviaConfigDefault()
                    DS4Compiler.Execute(MacroDopoConnessione, Me)
                    Exit Do
                Catch ex As Exception
                    Console.WriteLine("Errore in fase di Connessione aspetto 1000 ms e ritento")
                    Thread.Sleep(1000)
                End Try
            Loop
            _FinishWait()
            RefreshGraphics()
        Else
            RemoveHandler _pic.Paint, AddressOf _pic_Paint
            AddHandler _pic.Paint, AddressOf _pic_Paint
            RemoveHandler _pic.MouseDown, AddressOf MouseDown
            AddHandler _pic.MouseDown, AddressOf MouseDown
            RemoveHandler _pic.MouseMove, AddressOf MouseMove
            AddHandler _pic.MouseMove, AddressOf MouseMove
            RemoveHandler _pic.MouseUp, AddressOf MouseUp
            AddHandler _pic.MouseUp, AddressOf MouseUp
            _FinishWait()
            RefreshGraphics()
        End If
    End Sub

    'Invia alla scheda la configurazione di default
    Public Sub InviaConfigDefault()
        ' Everything up to ClosePacchetto goes into one packet, and SetInterlock is sent after the
        ' packet is closed. LaserTiming comes first, ahead of the delays and periods that follow.
        ' The final JumpAbs moves the mirrors to the origin in bit units.
        With Me
            .LaserTiming(_DefLaserTick)
            .LaserOnDelay(_DefLaserOnDelay)
            .LaserModDelay(_DefLaserModDelay)
            .LaserOffDelay(_DefLaserOffDelay)
            .LaserFPK(_DefFPKposition, _DefFPKduration)
            .LaserEnableDelay(_DefLaserEnableDelay)
            .LaserEnableTimeout(_DefLaserEnableTimeout)
            .LaserStandby(1, DutyPreionizzazione, PeriodoPreionizzazione)
            .LaserPulse(1, 0, _DefPeriodo)
            .JumpDelay(_DefJDelay)
            .MarkDelay(_DefMDelay)
            .PolygonDelay(_DefPolygonDelay)
            .VariPolyDelayFlag(_DefVariPolyDelayFlag)
            .JumpSpeed(_DefVelocitaJump)
            .JumpAbs(0, 0, 0, globali.UnitaMisura.Bits)
            .ClosePacchetto()
            .SetInterlock(InterlockConfig)
        End With
    End Sub

    ''' <summary>
    ''' The after-disconnection macro and _FinishWait sit outside the Try, so they run even when
    ''' logoutSession or the before-disconnection macro throws. In that case res keeps its default
    ''' value, and that is what the debug line prints.
    ''' </summary>
    Public Sub Disconnetti()
        Dim res As APIresponse
        _Wait("Disconnessione in corso...", ProgressBarStyle.Marquee, 0)
        Try
            DS4Compiler.Execute(MacroPrimaDisconnessione, Me)
            res = CType(_ECsession.logoutSession(LEC_TIMEOUT), APIresponse)
        Catch ex As Exception
            ' The message box opens on whichever thread called Disconnetti.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Errore")
        End Try
        If DebugMode Then
            Console.WriteLine("Disconnessione API response: " & res.ToString())
        End If
        DS4Compiler.Execute(MacroDopoDisconnessione, Me)
        _FinishWait()
    End Sub

    Public Function IsConnected() As Boolean
        Return _IsConnected
    End Function

    ''' <summary>
    ''' ConnectionEvent is raised only when the state actually changes.
    ''' </summary>
    Private Sub SetConnected(ByVal StateConnect As Boolean)
        If _IsConnected <> StateConnect Then
            _IsConnected = StateConnect
            RaiseEvent ConnectionEvent(_IsConnected)
        End If
        ' thr_connetti is assigned only in Connetti, so this must not run before the first
        ' Connetti call. Whenever the previous connecting thread has ended, a new connection cycle
        ' is started.
        If Not thr_connetti.IsAlive Then
            Connetti()
        End If
    End Sub

    Public Property LocalIP() As String
        Get
            Return _strLocalAddress
        End Get
        Set(ByVal value As String)
            ' TryParse accepts both IPv4 and IPv6 text. The string is stored exactly as given, not
            ' normalised. An invalid value leaves the previous address untouched and throws the
            ' shared IPAddressErrato instance.
            Dim ip As System.Net.IPAddress = Nothing
            If System.Net.IPAddress.TryParse(value, ip) Then
                _strLocalAddress = value
            Else
                Throw IPAddressErrato
            End If
        End Set
    End Property

    Public Property BoardIP() As String
        Get
            Return _strBoardAddress
        End Get
        Set(ByVal value As String)
            Dim ip As System.Net.IPAddress = Nothing
            If System.Net.IPAddress.TryParse(value, ip) Then
                _strBoardAddress = value
            Else
                Throw IPAddressErrato
            End If
        End Set
    End Property

    Public Property BoardPort() As UInteger
        Get
            Return _BoardPort
        End Get
        Set(ByVal value As UInteger)
            _BoardPort = value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return _strUserName
        End Get
        Set(ByVal value As String)
            _strUserName = value
        End Set
    End Property

    Public Property PassWord() As String
        Get
            Return _strPassword
        End Get
        Set(ByVal value As String)
            _strPassword = value
        End Set
    End Property

#End Region

End Class
