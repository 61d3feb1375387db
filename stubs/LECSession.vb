' Stand-in for the laser board's client library (LanmarkControls.LECSession) and for the board
' behind it: neither can be had here. It lets DS4Core run as it would against a board: it prints
' each streamed packet on the console, one line each, answers the commands DS4Core relies on and
' reports the board's callbacks from one thread of its own, in order.
' Its inputs (DIO bits 0..9) are off unless the environment variable LECSESSION_INPUTS holds them
' as a number (decimal, or hex with 0x), as the switches on a test bench would.
Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace LanmarkControls.LECSession
    Public Class Session
        Public Event OnConnectionEvent(ByVal BoardAddress As String, ByVal Connected As Boolean)
        Public Event OnMessageEvent(ByVal High As UInteger, ByVal Low As UInteger)
        Public Event OnDataEvent(ByVal DataID As UInteger, ByVal ErrorCode As UInteger, ByVal Data As String)

        Public Const VariabileIngressi As String = "LECSESSION_INPUTS"
        Private Const Busy As UInteger = &H41UI
        Private Const Free As UInteger = &H42UI
        Private Const ApplicationEvent As UInteger = &H5040UI
        Private Const AbortException As UInteger = &H2329UI
        Private Const InterlockException As UInteger = &H233DUI
        Private Const NotConnected As Integer = 3
        ' How long the head marks after the job's last packet has been taken, in ms.
        Private Const TempoMarcatura As Integer = 100

        Private Shared ReadOnly Comandi As New Regex("<(BeginJob|EndJob)/>|<(ApplicationEvent|WriteDigital)>(\d+),(\d+)</")
        Private ReadOnly _eventi As New BlockingCollection(Of Action)
        Private _board As String
        Private _connesso As Boolean
        Private _uscite As UInteger
        Private _mascheraInterlock As UInteger
        Private _inJob As Boolean
        Private _scartaJob As Boolean
        Private _generazione As Integer
        ' A board takes a packet whole: an Abort acts before or after it, never in its middle.
        Private ReadOnly _scheda As New Object

        Public Function loginSession(ByVal local As String, ByVal board As String, ByVal port As Integer, ByVal timeout As UInteger) As UInteger
            If Not _connesso Then
                _board = board
                _connesso = True
                Dim t As New Thread(AddressOf Notifica)
                t.IsBackground = True
                t.Start()
            End If
            ' As a board's library does, the connection is reported before login returns.
            Dim fatto As New ManualResetEventSlim
            _eventi.Add(Sub()
                            RaiseEvent OnConnectionEvent(_board, True)
                            fatto.Set()
                        End Sub)
            fatto.Wait()
            Return 0
        End Function

        Public Function logoutSession(ByVal timeout As UInteger) As Integer
            If Not _connesso Then Return NotConnected
            _connesso = False
            _eventi.Add(Sub() RaiseEvent OnConnectionEvent(_board, False))
            Return 0
        End Function

        Public Function sendStreamData(ByVal packet As String, ByVal n As Integer) As Integer
            If Not _connesso Then Return NotConnected
            SyncLock _scheda
                Console.WriteLine(packet.Replace(vbCr, "").Replace(vbLf, ""))
                For Each m As Match In Comandi.Matches(packet)
                    Select Case m.Groups(1).Value & m.Groups(2).Value
                        Case "BeginJob"
                            _inJob = True
                            Dim scattati As UInteger = _mascheraInterlock And ((Registro() >> 6) And &HFUI)
                            _scartaJob = scattati <> 0
                            If _scartaJob Then
                                Messaggio(InterlockException, scattati)
                            Else
                                Evento(Busy, 0)
                            End If
                        Case "EndJob"
                            _inJob = False
                            If _scartaJob Then
                                _scartaJob = False
                            Else
                                Dim generazione As Integer = _generazione
                                Dim dopo As Date = Now.AddMilliseconds(TempoMarcatura)
                                _eventi.Add(Sub()
                                                Dim attesa As Double = dopo.Subtract(Now).TotalMilliseconds
                                                If attesa > 0 Then Thread.Sleep(CInt(attesa))
                                                If generazione = _generazione Then RaiseEvent OnMessageEvent(Free, 0)
                                            End Sub)
                            End If
                        Case "ApplicationEvent"
                            If Not _scartaJob Then Messaggio(CUInt(m.Groups(3).Value), CUInt(m.Groups(4).Value))
                        Case "WriteDigital"
                            If Not _scartaJob Then
                                ' UserOut1..4 are DIO bits 10..13.
                                Dim bit As UInteger = 1UI << (9 + CInt(m.Groups(3).Value))
                                _uscite = If(m.Groups(4).Value = "1", _uscite Or bit, _uscite And Not bit)
                            End If
                    End Select
                Next
            End SyncLock
            Return 0
        End Function

        Public Function sendPriorityData(ByVal msg As String, ByVal n As Integer) As Integer
            If Not _connesso Then Return NotConnected
            Select Case Regex.Match(msg, "id='(\w+)'").Groups(1).Value
                Case "GetRegisters"
                    _eventi.Add(Sub()
                                    ' A board's round trip; it also keeps a refresh loop from spinning.
                                    Thread.Sleep(5)
                                    RaiseEvent OnDataEvent(3, 0, "<Data type='ServiceData'><DIO>" & Hex(Registro()) & "</DIO></Data>")
                                End Sub)
                Case "SetInterlockEnable"
                    _mascheraInterlock = Convert.ToUInt32(Regex.Match(msg, ">0x([0-9A-Fa-f]+)<").Groups(1).Value, 16)
                Case "Abort"
                    ' Drops the rest of the job being marked and a Free still to come.
                    SyncLock _scheda
                        _generazione += 1
                        _scartaJob = _inJob
                        _inJob = False
                        Messaggio(AbortException, 0)
                    End SyncLock
                Case "Suspend", "Resume"
                Case Else
                    Return 9
            End Select
            Return 0
        End Function

        Private Function Registro() As UInteger
            Dim ingressi As String = Environment.GetEnvironmentVariable(VariabileIngressi)
            Dim valore As UInteger = 0
            If Not String.IsNullOrEmpty(ingressi) Then
                valore = If(ingressi.StartsWith("0x"), Convert.ToUInt32(ingressi, 16), Convert.ToUInt32(ingressi))
            End If
            Return (valore And &H3FFUI) Or _uscite
        End Function

        Private Sub Messaggio(ByVal tipo As UInteger, ByVal dato As UInteger)
            Evento((tipo << 16) Or ApplicationEvent, dato)
        End Sub

        Private Sub Evento(ByVal high As UInteger, ByVal low As UInteger)
            _eventi.Add(Sub() RaiseEvent OnMessageEvent(high, low))
        End Sub

        Private Sub Notifica()
            For Each azione As Action In _eventi.GetConsumingEnumerable()
                Try
                    azione()
                Catch ex As Exception
                    Console.WriteLine("LECSession: " & ex.Message)
                End Try
            Next
        End Sub
    End Class
End Namespace
