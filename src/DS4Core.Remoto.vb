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
    ' ----------EVENTS ----------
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
    Private Delegate Sub SeBarBufferCircDelegate(ByVal value As Integer)
    '-----------------------------
    ' ----------REMOTE TCP----------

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
    Private Sub SmistamentoComandiRemotiTCP(ByVal comando As String) Handles _srvTCP.RemoteCommandReceived 'smista i comandi inviati al LaserClient
        Dim TeminatoreComando() As Char = {","c}
        Dim campi() As String = comando.Split(TeminatoreComando)
        Dim Risposta As String = ""
        Try
            Select Case CInt(campi(1))
                Case LaserEchoProtocol.CmdCode.CreazioneNuovoJOB
                    If DebugMode Then Console.WriteLine("Ricevuto Nuovo Job")
                    NuovoJob()
                    Risposta = campi(0) & "," & campi(1) 'echo comando
                Case LaserEchoProtocol.CmdCode.CaricamentoJOB
                    If DebugMode Then Console.WriteLine("Ricevuto Carica Job: " & campi(2).ToString)
                    CaricaJob(campi(2), True)
                    Risposta = campi(0) & "," & campi(1) 'echo comando
                Case LaserEchoProtocol.CmdCode.AddLayer
                    If DebugMode Then Console.WriteLine("Ricevuto Add Layer: " & campi(3).ToString)
                    campi(3) = campi(3).Replace("/"c, "\"c)
                    _addLayerDaFile(CInt(campi(2)), campi(3))
                    Dim tempoEsecuzione As Double = CDbl(0)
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
                    Throw New Exception("Comando non trovato")
            End Select
            If DebugMode Then Console.WriteLine("Risposto: " & Risposta.ToString)
            _srvTCP.SendRemoteCommandResponse(Risposta & ",@")
        Catch ex As Exception
            _srvTCP.SendRemoteCommandResponse(String.Join(",", campi.Take(2)) & "," & ex.Message.ToString & ",@")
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

    Public Function bit2mmXY(ByVal bit As Integer) As Double
        Return (bit / _Kmm2BitXY)
    End Function
    Public Function mm2bitXY(ByVal mm As Double) As Integer
        Return RoundInt(mm * _Kmm2BitXY, TipoArrotondamento.Eccesso)
    End Function
    Public Function bit2mmZ(ByVal bit As Integer) As Double
        Return (bit / _Kmm2BitZ)
    End Function
    Public Function mm2bitZ(ByVal mm As Double) As Integer
        Return RoundInt(mm * _Kmm2BitZ, TipoArrotondamento.Matematico)
    End Function
    Private Function mm2pix(ByVal value As Double) As Integer
        Return RoundInt(value * _Kmm2Pix * _Kzoom, TipoArrotondamento.Matematico)
    End Function
    Private Sub mm2pix(ByRef p As DS4pointDouble)
        p.X = mm2pix(p.X)
        p.Y = -mm2pix(p.Y)
    End Sub
    Private Sub mm2pix(ByRef p() As DS4pointDouble)
        For i As Integer = 0 To p.Length - 1
            p(i).X = mm2pix(p(i).X)
            p(i).Y = -mm2pix(p(i).Y)
        Next
    End Sub
    Private Function pix2mm(ByVal value As Double) As Double
        Return value / (_Kmm2Pix * _Kzoom)
    End Function
    Private Sub pix2mm(ByRef p As DS4pointDouble)
        p.X = pix2mm(p.X)
        p.Y = -pix2mm(p.Y)
    End Sub
End Class
Public Class DS4Layer
    Public Oggetti As New List(Of DS4obj)
    Private _Nome As String
    Private _objSelected As Integer = -1
    Public Sub New(ByVal Numero As Integer)
        _Nome = "Layer " & Numero.ToString
    End Sub
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            If Not Value = "" Then _Nome = Value
        End Set
    End Property
    Public Property ObjectSelected() As Integer
        Get
            Return _objSelected
        End Get
        Set(ByVal value As Integer)
            If Not IsNothing(Oggetti) Then
                If value < Oggetti.Count Then
                    _objSelected = value
                End If
            Else
                _objSelected = -1
            End If
        End Set
    End Property
    Public ReadOnly Property ObjCount() As Integer
        Get
            If IsNothing(Oggetti) Then
                Return 0
            Else
                Return Oggetti.Count
            End If
        End Get
    End Property
    Public ReadOnly Property GetObjSelected() As DS4obj
        Get
            If _objSelected > -1 Then
                Return Oggetti.Item(_objSelected)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public Sub SpostaObj(ByVal Origine As Integer, ByVal Destinazione As Integer)
        If Not IsNothing(Oggetti) Then
            If Origine < Oggetti.Count And Origine > -1 And Destinazione < Oggetti.Count And Destinazione > -1 Then
                Dim temp As DS4obj = Oggetti.Item(Origine)
                Oggetti.Item(Origine) = Oggetti.Item(Destinazione)
                Oggetti.Item(Destinazione) = temp
            End If
        End If
    End Sub
End Class

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DS4Core.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property DS4_5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DS4_5", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace

Namespace My

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "8.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.DS4Core.My.MySettings
            Get
                Return Global.DS4Core.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
