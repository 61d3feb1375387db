' Builds the command text queued for the marking controller: each command method formats an
' XML-like element and hands it to addComando, and the motion methods first convert coordinates
' through ToBit. Jump-and-fire calls depend on fields that InitJumpAndFireList sets, so it must
' run before StartJumpAndFireList and the point calls. Service messages (interlock, suspend,
' resume, abort) are sent at once through _ECsession.sendPriorityData, and only while connected.
' The Esegui methods check limits and interlock, show a wait indicator, then run marking on a
' background thread that wraps each object's Execute with macros, BeginJob/EndJob and
' ApplicationEvent markers.
Option Explicit On
Imports System.Threading
Imports DS4Core.DS4components
Imports MathNet.Iridium
Imports System.Math
Imports LANMARKControls

Partial Public NotInheritable Class DS4Core

    Public Sub PipelineDelay(ByVal Delay As UInt32)
        Dim lClock As Integer
        ' Delay is divided by _DefLaserTick/1000 and rounded to nearest, then clamped to 0..4095;
        ' e.g. with _DefLaserTick 500, Delay 100 gives 100/0.5 = 200 ticks.
        lClock = RoundInt(Delay / (_DefLaserTick / 1000), TipoArrotondamento.Matematico)
        If lClock < 0 Then
            lClock = 0
        ElseIf lClock > 4095 Then
            lClock = 4095
        End If
        addComando("<set id='LaserPipelineDelay'>" & lClock.ToString & "</set>" & vbCr)
    End Sub
#Region "Wait"
    Private Sub WaitStart(Optional ByVal Segnale As TipoSegnale = TipoSegnale.FronteDiSalita)
        Dim SignalCode As Integer
        SignalCode = Segnale
        addComando("<WaitForIO>0," & SignalCode.ToString & ",0,0</WaitForIO>" & vbCr)
    End Sub
    Private Sub WaitUserIn(ByVal Signal As Integer, Optional ByVal _tipoSegnale As TipoSegnale = TipoSegnale.FronteDiSalita)

        ' Only user inputs 1 to 4 are accepted; any other number throws SegnaleNonRiconosciuto and
        ' nothing is queued.
        If Signal >= 1 And Signal <= 4 Then
            Dim SignalCode As Integer
            SignalCode = _tipoSegnale
            addComando("<WaitForIO>" & Signal.ToString & "," & SignalCode.ToString & ",0,0</WaitForIO>" & vbCr)
        Else
            Throw SegnaleNonRiconosciuto
        End If

    End Sub
#End Region
    ''' <summary>
    ''' BeginJob and EndJob only queue markers; the execution routines keep them paired around the
    ''' same scope, chosen by ModoStart in the continuous routine.
    ''' </summary>
    Private Sub BeginJob()
        addComando("<BeginJob/>" & vbCr)
    End Sub
    Private Sub EndJob()
        addComando("<EndJob/>" & vbCr)
    End Sub
    Private Sub ApplicationEvent(Tipo As TipoMessaggio, Data As Integer)
        ' Tipo is narrowed to Short, so the event code and Data go out as two decimal integers;
        ' the execution threads use this to tag layer and object boundaries with their indexes.
        addComando("<ApplicationEvent>" & CShort(Tipo).ToString() & "," & Data.ToString() & "</ApplicationEvent>" & vbCr)
    End Sub
    Public Sub OpenCOM()
    End Sub
    Public Sub CloseCOM()
    End Sub
    Public Sub WriteCOM()
    End Sub
    Public Sub ReadCOM()
    End Sub

#Region "Jumps"
    Public Sub JumpDelay(ByVal Delay As Int32)
        ' Out-of-range values are saturated into 0..65535 rather than rejected; MarkDelay applies
        ' the same range.
        If Delay < 0 Then
            Delay = 0
        End If
        If Delay > 65535 Then
            Delay = 65535
        End If
        addComando("<set id='JumpDelay'>" & Delay.ToString & "</set>" & vbCr)
    End Sub
    Public Sub MarkDelay(ByVal Delay As Int32)
        If Delay < 0 Then
            Delay = 0
        End If
        If Delay > 65535 Then
            Delay = 65535
        End If
        addComando("<set id='MarkDelay'>" & Delay.ToString & "</set>" & vbCr)
    End Sub
    Public Sub JumpSpeed(ByVal Velocita As DS4Velocita)
        ' StepTime is sent before StepSize; MarkSpeed uses the same pair format for marking moves.
        addComando("<set id='JumpSpeed'>" & Velocita.StepTime.ToString & "," & Velocita.StepSize.ToString & "</set>" & vbCr)
    End Sub
    Public Sub MarkSpeed(ByVal Velocita As DS4Velocita)
        addComando("<set id='MarkSpeed'>" & Velocita.StepTime.ToString & "," & Velocita.StepSize.ToString & "</set>" & vbCr)
    End Sub
    Public Sub JumpAbs(ByVal X As Double,
                       ByVal Y As Double,
                       ByVal Z As Double,
                       Optional ByVal unita As UnitaMisura = UnitaMisura.Millimetri)
        ' Packs the coordinates into a point so conversion and range checks happen once, in the
        ' point overload.
        JumpAbs(New DS4pointDouble(X, Y, Z), unita)
    End Sub
    Public Sub JumpAbs(ByVal Punto As DS4pointDouble,
                       Optional ByVal unita As UnitaMisura = UnitaMisura.Millimetri)
        Dim pto As DS4pointInteger
        ' ToBit can throw before addComando runs, so an out-of-range target leaves the queue
        ' unchanged.
        pto = ToBit(Punto, unita)
        addComando("<JumpAbs>" & pto.X.ToString & "," & pto.Y.ToString & "," & pto.Z.ToString & "</JumpAbs>" & vbCr)
    End Sub
    Public Sub MarkAbs(ByVal X As Double,
                       ByVal Y As Double,
                       ByVal Z As Double,
                       Optional ByVal unita As UnitaMisura = UnitaMisura.Millimetri)
        MarkAbs(New DS4pointDouble(X, Y, Z), unita)
    End Sub
    Public Sub MarkAbs(ByVal Punto As DS4pointDouble,
                       Optional ByVal unita As UnitaMisura = UnitaMisura.Millimetri)
        Dim pto As DS4pointInteger
        pto = ToBit(Punto, unita)
        addComando("<MarkAbs>" & pto.X.ToString & "," & pto.Y.ToString & "," & pto.Z.ToString & "</MarkAbs>" & vbCr)
    End Sub
    ''' <summary>
    ''' Transforms are applied in a fixed order: axis inversion, rotation, per-axis gain, unit
    ''' conversion, range check. Because gain comes after rotation, unequal GuadagnoX and GuadagnoY
    ''' stretch the rotated point along the device axes, not along the drawing's own axes.
    ''' </summary>
    Private Function ToBit(ByVal Punto As DS4pointDouble, unita As UnitaMisura) As DS4pointInteger
        Dim valX, valY, valZ As Integer
        If _InvertiX Then
            Punto.X *= -1
        End If
        If _InvertiY Then
            Punto.Y *= -1
        End If
        If _InvertiZ Then
            Punto.Z *= -1
        End If
        ' Rotation is only applied when _Rotazione is non-zero, with a point built from (0, 0)
        ' passed as the second argument.
        If _Rotazione <> 0 Then
            Punto = RuotaPunto(Punto, New DS4pointDouble(0, 0), _Rotazione)
        End If
        Punto.X *= GuadagnoX
        Punto.Y *= GuadagnoY
        Punto.Z *= GuadagnoZ

        ' Bits values go through CInt, which rounds half to even (2.5 gives 2, 3.5 gives 4) and
        ' throws OverflowException outside the Integer range; Millimetri uses mm2bitXY for X and Y
        ' and mm2bitZ for Z.
        Select Case unita
            Case UnitaMisura.Bits
                valX = CInt(Punto.X)
                valY = CInt(Punto.Y)
                valZ = CInt(Punto.Z)
            Case UnitaMisura.Millimetri
                valX = mm2bitXY(Punto.X)
                valY = mm2bitXY(Punto.Y)
                valZ = mm2bitZ(Punto.Z)
            Case UnitaMisura.Pixels
                Throw New Exception("Erorre")
        End Select
        ' Each axis must end inside -32768..32767; X is checked first, then Y, then Z, so the
        ' first failing axis decides which exception is thrown.
        If valX < -32768 Or valX > 32767 Then
            Throw GalvoXOutOfRange
        End If
        If valY < -32768 Or valY > 32767 Then
            Throw GalvoYOutOfRange
        End If
        If valZ < -32768 Or valZ > 32767 Then
            Throw GalvoZOutOfRange
        End If
        Return New DS4pointInteger(valX, valY, valZ)
    End Function
#End Region
#Region "JumpAndFire"
    ''' <param name="LaserOnTime">LaserOnTime [us]</param>
    Public Sub InitJumpAndFireList(ByVal Canale As Integer,
                                   ByVal LaserOnTime As Integer,
                                   ByVal Precisione As Integer,
                                   ByVal DistanzaPixel As Integer)
        Dim lClick As Integer
        ' Only modulation channels 1 and 2 are accepted; any other channel throws
        ' CanaleModOutOfRange.
        If Canale = 1 Or Canale = 2 Then
            Dim PeriodoImpulso As Integer
            Dim PreWaitTime As Integer
            Dim ImpDuty As Integer
            ' The pulse period is rounded up: LaserOnTime 500 and Precisione 200 give 10700/1000 =
            ' 10.7, so 11.
            PeriodoImpulso = RoundInt((10000 + LaserOnTime + Precisione) / 1000, TipoArrotondamento.Eccesso)
            ' ImpDuty is also rounded up; when it exceeds the period, the excess becomes a
            ' pre-wait. E.g. ImpDuty 14 against period 11 gives PreWaitTime 3, which later adds
            ' 3000 to the stored delay.
            ImpDuty = RoundInt(LaserOnTime / DutyMassimo / 1000, TipoArrotondamento.Eccesso)
            If ImpDuty <= PeriodoImpulso Then
                PreWaitTime = 0
            Else
                PreWaitTime = ImpDuty - PeriodoImpulso
            End If

            ' The period must lie within PeriodoMinimo..PeriodoMassimo; otherwise the method
            ' throws before anything is queued or stored.
            If PeriodoImpulso < PeriodoMinimo Or PeriodoImpulso > PeriodoMassimo Then
                Throw New Exception("Periodo fuori range")
            End If

            ' "/" is floating-point division here: DistanzaPixel 100 over period 11 is about 9.09
            ' per period. That rate must not exceed the default jump speed's StepSize/StepTime, or
            ' the method throws.
            If (DistanzaPixel / PeriodoImpulso) > (DefaultVelocitaJump.StepSize / DefaultVelocitaJump.StepTime) Then
                Throw New Exception("Velocita' galvanometri oltre il limite impostato")
            End If
            ' LaserOnTime is rounded up, divided by _DefLaserTick and rounded to nearest to get
            ' the pulse length in ticks.
            lClick = RoundInt(RoundInt(LaserOnTime, TipoArrotondamento.Eccesso) / _DefLaserTick, TipoArrotondamento.Matematico)
            ' A tick count outside 0..65535 returns silently: LaserPulse is not queued, and the
            ' two stored fields keep their previous values for later Start and AddPt calls.
            If lClick < 0 Or lClick > 65535 Then Exit Sub
            addComando("<set id='LaserPulse'>" & Canale.ToString & ",0," & lClick.ToString & "</set>" & vbCr)
            ' These two fields are the state read by StartJumpAndFireList and
            ' AddPtJumpAndFireList; the pre-wait is scaled by 1000 to match Precisione's units.
            _LaserOnTimeJumpAndFireList = LaserOnTime
            _PrecisioneJumpAndFireList = Precisione + PreWaitTime * 1000

        Else
            Throw CanaleModOutOfRange
        End If

    End Sub
    Public Sub StartJumpAndFireList()
        ' Both stored values are divided by 1000 and rounded up, so on-time 500 becomes 1 and
        ' delay 3200 becomes 4. The element is left open until EndJumpAndFireList closes it.
        addComando("<JumpAndFireList LaserOnTime='" & RoundInt(_LaserOnTimeJumpAndFireList / 1000, TipoArrotondamento.Eccesso).ToString & "' LaserOnDelay='" & RoundInt(_PrecisioneJumpAndFireList / 1000, TipoArrotondamento.Eccesso).ToString & "'>" & vbCr)
    End Sub
    Public Sub AddPtJumpAndFireList(ByVal X As Double,
                                    ByVal Y As Double,
                                    ByVal Z As Double,
                                    ByVal Power As Double,
                                    Optional ByVal unita As UnitaMisura = UnitaMisura.Millimetri)
        AddPtJumpAndFireList(New DS4pointDouble(X, Y, Z), Power, unita)
    End Sub
    Public Sub AddPtJumpAndFireList(ByVal Punto As DS4pointDouble,
                                    ByVal Power As Double,
                                    Optional ByVal unita As UnitaMisura = UnitaMisura.Millimetri)
        Dim pto As DS4pointInteger
        pto = ToBit(Punto, unita)
        Dim lClick As Integer
        ' Power is a percentage of the stored on-time: Power 50, on-time 500 and _DefLaserTick 10
        ' give 50/100*500/10 = 25 ticks.
        lClick = RoundInt(Power / 100 * _LaserOnTimeJumpAndFireList / _DefLaserTick, TipoArrotondamento.Matematico)
        ' When fewer than ten command slots remain, the open list is closed, the packet is closed
        ' and reinitialised, and a new list is opened with the same attributes. A long list can
        ' therefore span packets, with each packet holding a complete element.
        If i_Comando + 10 >= nComandi Then
            EndJumpAndFireList()
            ClosePacchetto()
            InitPacchetto()
            StartJumpAndFireList()
        End If
        addComando("<Pt>" & pto.X.ToString & "," & pto.Y.ToString & "," & pto.Z.ToString & "," & lClick.ToString & "</Pt>" & vbCr)
    End Sub
    Public Sub EndJumpAndFireList()
        addComando("</JumpAndFireList>" & vbCr)
    End Sub
    Public Sub LaserOn(ByVal Duration As Int32)
        ' Duration is clamped to 0..85899345 before queuing; LongDelay applies the same range.
        If Duration < 0 Then
            Duration = 0
        End If
        If Duration > 85899345 Then
            Duration = 85899345
        End If
        addComando("<LaserOn>" & Duration.ToString & "</LaserOn>" & vbCr)
    End Sub
    Public Sub LongDelay(ByVal Duration As Int32)
        If Duration < 0 Then
            Duration = 0
        End If
        If Duration > 85899345 Then
            Duration = 85899345
        End If
        addComando("<LongDelay>" & Duration.ToString & "</LongDelay>" & vbCr)
    End Sub

#End Region

#Region "MOTF"

    ''' <param name="Velocita">Velocita' in mm/s</param>
    Public Sub MOTFinit(ByVal Direzione As MOTFdirezione,
                        ByVal Velocita As Double,
                        ByVal MOTFPuntoAttesa As DS4pointDouble,
                        Optional ByVal unita As UnitaMisura = UnitaMisura.Millimetri)
        ' Turns MOTF mode on and sends the direction as its enum integer before the calibration
        ' and offset settings.
        addComando("<set id='MotfMode'>1</set>" & vbCr)
        addComando("<set id='MotfDirection'>" & CInt(Direzione).ToString & "</set>" & vbCr)

        Dim CalFactor As Double
        ' Formatted with the invariant culture, so the decimal separator is always a dot whatever
        ' the machine locale; e.g. Velocita 100 with _Kmm2BitXY 2000 gives 0.2.
        CalFactor = Velocita * _Kmm2BitXY / 1000000
        addComando("<set id='MotfCalFactor'>" & CalFactor.ToString(Globalization.CultureInfo.InvariantCulture) & "</set>" & vbCr)
        ' FieldOffset takes the wait point's X and Y exactly as given, without ToBit's inversion,
        ' rotation, gain or unit conversion; the JumpAbs that follows does go through ToBit.
        addComando("<set id='FieldOffset'>" & MOTFPuntoAttesa.X.ToString(Globalization.CultureInfo.InvariantCulture) & "," & MOTFPuntoAttesa.Y.ToString(Globalization.CultureInfo.InvariantCulture) & "</set>" & vbCr)
        JumpAbs(MOTFPuntoAttesa, unita)
    End Sub
    Public Sub MOTFStart(Optional ByVal Segnale As TipoSegnale = TipoSegnale.FronteDiSalita)
        ' Enable is sent off and then on, so the sequence starts from a disabled state before the
        ' wait for count 0 is queued.
        addComando("<MotfEnable>0</MotfEnable>" & vbCr)
        addComando("<MotfEnable>1</MotfEnable>" & vbCr)
        addComando("<MotfWaitForCount>0</MotfWaitForCount>" & vbCr)
    End Sub

    Public Sub MOTFStop(ByVal MOTFPuntoAttesa As DS4pointDouble,
                        ByVal Delay As Integer,
                        Optional ByVal unita As UnitaMisura = UnitaMisura.Millimetri)
        Dim pto As DS4pointInteger
        ' ToBit runs before Delay is clamped, so an out-of-range wait point throws before anything
        ' is queued; Delay is saturated into 0..65535.
        pto = ToBit(MOTFPuntoAttesa, unita)
        If Delay < 0 Then
            Delay = 0
        End If
        If Delay > 65535 Then
            Delay = 65535
        End If
        addComando("<MotfResetJump>" & pto.X.ToString & "," & pto.Y.ToString & "," & pto.Z.ToString & "," & Delay.ToString & "</MotfResetJump>" & vbCr)
    End Sub

#End Region

    Public Function SetInterlock(ByVal IntLock As Integer) As APIresponse
        If IsConnected() Then
            ' IntLock is written as uppercase hex with a 0x prefix (10 becomes 0xA) and sent
            ' immediately, not queued. When not connected, the function returns APIresponse's
            ' default value.
            Dim msg As String = "<Data type='ServiceData' rev='1.1'> <Msg id='SetInterlockEnable'>0x" & Convert.ToString(IntLock, 16).ToUpper() & "</Msg> </Data>"
            Return _ECsession.sendPriorityData(msg, 5)
        End If
    End Function

    Private Function _PausaEsecuzione() As APIresponse
        If IsConnected() Then
            ' Suspend goes out on the same priority path as the other service messages; nothing is
            ' sent when disconnected.
            Dim msg As String = "<Data type='ServiceData'> <Msg id='Suspend'/> </Data>"
            Return _ECsession.sendPriorityData(msg, 5)
        End If
    End Function

    Private Function _RiprendiEsecuzione() As APIresponse
        If IsConnected() Then
            Dim msg As String = "<Data type='ServiceData'> <Msg id='Resume'/> </Data>"
            Return _ECsession.sendPriorityData(msg, 5)
        End If
    End Function
    Private Function _AbortLaser() As APIresponse
        If IsConnected() Then
            Dim msg As String = "<Data type='ServiceData' rev='1.0'> <Msg id='Abort' reason='Job'/> </Data>"
            _AbortLaser = _ECsession.sendPriorityData(msg, 5)
            ' The interlock flag is cleared only after an abort was actually sent, that is, only
            ' when connected.
            _IsInterlocked = False
        End If
    End Function

#Region "INPUT Output"
    Public Sub StartRefreshIO()
        ' The flag is cleared before refresh is enabled, so the loop below waits for fresh
        ' register data rather than a stale result.
        _IOaggiornati = False
        _EnableRefreshIO = True
        GetRegisterData()
        ' Blocks the calling thread, polling every 10 ms, until _IOaggiornati becomes true; the
        ' loop itself has no timeout.
        While IOaggiornati() = False
            System.Threading.Thread.Sleep(10)
        End While
    End Sub
    Public Sub StopRefreshIO()
        _EnableRefreshIO = False
        _IOaggiornati = False
    End Sub
    Public Function GetEC1000Input(ByVal Signal As DS4EC1000InputSignal) As Boolean
        Dim bit As Integer
        bit = CInt(Signal)
        ' Only bits 0 to 17 of _DIO are readable; any other enum value throws
        ' SegnaleNonRiconosciuto.
        If bit >= 0 And bit <= 17 Then
            Return Binary.ReadBit(_DIO, bit)
        Else
            Throw SegnaleNonRiconosciuto
        End If
    End Function
    ''' <summary>
    ''' Legge lo stato del segnale
    ''' </summary>
    ''' <param name="Signal">Segnale da leggere</param>
    Public Function GetDS4Input(ByVal Signal As SegnaliInput) As Boolean
        Dim bit As Integer
        ' The first _Input entry mapped to the logical function decides which _DIO bit is read. No
        ' match and an invalid bit both throw the same exception.
        For Each S As DS4InputSignal In _Input
            If S.Funzione = Signal Then
                bit = S.EC1000Signal
                If bit >= 0 And bit <= 17 Then
                    Return Binary.ReadBit(_DIO, bit)
                Else
                    Throw SegnaleNonRiconosciuto
                End If
            End If
        Next
        Throw SegnaleNonRiconosciuto
    End Function
    ''' <summary>
    ''' Legge la funzione del segnale
    ''' </summary>
    ''' <param name="Signal">Segnale da leggere</param>
    Public Function GetDS4InputFunction(ByVal Signal As DS4EC1000InputSignal) As String
        Dim Output As String
        ' This text is returned when no entry maps to Signal; otherwise the first matching entry's
        ' function name is returned.
        Output = "Segnale non trovato"
        For I As Integer = 0 To _Input.Length - 1
            If Signal = _Input(I).EC1000Signal Then
                Output = _Input(I).Funzione.ToString
                Exit For
            End If
        Next
        Return Output
    End Function
    Public Sub SetDS4InputName(ByVal Signal As SegnaliInput,
                               ByVal NewSignal As SegnaliInput)

        ' Only the first entry with the old function is renamed. If NewSignal is already used by
        ' another entry, the lookups above stop at whichever comes first.
        For I As Integer = 0 To _Input.Length - 1
            If Signal = _Input(I).Funzione Then
                _Input(I).Funzione = NewSignal
                Exit For
            End If
        Next

    End Sub
    Public Sub SetDS4Output(ByVal Signal As SegnaliOutput, ByVal Value As Boolean)
        Dim B As Integer
        For Each S As DS4OutputSignal In _Output
            If S.Funzione = Signal Then
                B = S.EC1000Signal
                If B >= 1 And B <= 4 Then
                    addComando("<WriteDigital>" & B.ToString & "," & IIf(Value, "1", "0") & "</WriteDigital>" & vbCr)
                    ClosePacchetto()
                End If
            End If
        Next
    End Sub
    Public Sub SetEC1000Output(ByVal Signal As DS4EC1000OutputSignal, ByVal Value As Boolean)
        Dim bit As Integer
        bit = CInt(Signal)
        ' Lines outside 1..4 are ignored without an exception, unlike the input readers.
        If bit >= 1 And bit <= 4 Then
            addComando("<WriteDigital>" & bit.ToString & "," & IIf(Value, "1", "0") & "</WriteDigital>" & vbCr)
            ClosePacchetto()
        End If
    End Sub

    Private Function IOaggiornati() As Boolean
        Return _IOaggiornati
    End Function

#End Region

#Region "Proprieta'"

    ''' <summary>
    ''' The continuous execution routine passes this edge type to WaitStart.
    ''' </summary>
    Public Property TriggerDiStart As TipoSegnale
        Get
            Return _TriggerDiStart
        End Get
        Set(ByVal value As TipoSegnale)
            _TriggerDiStart = value
        End Set
    End Property
    ''' <summary>
    ''' In the continuous routine, this selects whether the trigger wait and BeginJob/EndJob wrap
    ''' the whole job, each layer, or each object.
    ''' </summary>
    Public Property ModalitaStart As ModoStart
        Get
            Return _ModoStart
        End Get
        Set(ByVal value As ModoStart)
            _ModoStart = value
        End Set
    End Property


#End Region

#Region "Esecuzione"
    Public Function AbortEsecuzione() As APIresponse
        ' The streaming thread is stopped and the buffer emptied before the controller abort, so
        ' no further queued commands follow it. Resume, standby with the preionization settings,
        ' and ClosePacchetto come after; the result is the abort response.
        _AbortStreaming()
        AbortEsecuzione = _AbortLaser()
        _RiprendiEsecuzione()
        LaserStandby(1, DutyPreionizzazione, PeriodoPreionizzazione)
        ClosePacchetto()
    End Function
    Private Sub _AbortStreaming()
        ' Join waits for the worker to finish, including its Finally block, before the buffer is
        ' emptied. thr_Esecuzione must already hold a started thread.
        thr_Esecuzione.Abort()
        thr_Esecuzione.Join()
        SvuotaBuffer()
        _FinishWait()
    End Sub
    Public Sub EseguiJobContinuo()
        ' The limit check comes first, so an out-of-area job throws OggettoFuoriArea even while
        ' interlocked. Otherwise a high-priority background thread runs until it is aborted.
        If JobInLimit() Then
            'Job in limit
            If IsInterlocked() = False Then
                _Wait("Marcatura", System.Windows.Forms.ProgressBarStyle.Marquee, 0)
                thr_Esecuzione = New Thread(AddressOf _eseguiJOBcontinuo)
                thr_Esecuzione.IsBackground = True
                thr_Esecuzione.Priority = ThreadPriority.Highest
                thr_Esecuzione.Start()
            Else
                Throw LaserInInterlock
            End If
        Else
            'Job fuori limiti
            Throw OggettoFuoriArea
        End If
    End Sub
    Public Sub EseguiJob()
        'Eseguo il JOB senza WP logici (all'interno dello stesso job

        If JobInLimit() Then
            'Job in limit
            If IsInterlocked() = False Then
                _Wait("Marcatura", System.Windows.Forms.ProgressBarStyle.Marquee, 0)
                thr_Esecuzione = New Thread(AddressOf _eseguiJOB)
                thr_Esecuzione.IsBackground = True
                thr_Esecuzione.Priority = ThreadPriority.Highest
                thr_Esecuzione.Start()
            Else
                Throw LaserInInterlock
            End If
        Else
            'Job fuori limiti
            Throw OggettoFuoriArea
        End If
    End Sub
    Public Sub EseguiLayer(ByVal indiceLayer As Integer)
        If LayerInLimit(indiceLayer) Then
            If IsInterlocked() = False Then
                _Wait("Marcatura", System.Windows.Forms.ProgressBarStyle.Marquee, 0)
                thr_Esecuzione = New Thread(AddressOf _eseguiLAYER)
                thr_Esecuzione.IsBackground = True
                thr_Esecuzione.Priority = ThreadPriority.Highest
                ' The index is passed as Object through Thread.Start and converted back to Integer
                ' in _eseguiLAYER.
                thr_Esecuzione.Start(indiceLayer)
            Else
                Throw LaserInInterlock
            End If
        Else
            Throw OggettoFuoriArea
        End If
    End Sub
    Public Sub EseguiOggetto(ByVal indiceObj As Integer)
        ' A negative index does nothing, with no wait indicator and no exception; limits are
        ' checked against _LayerSelected.
        If indiceObj > -1 Then
            If ObjInLimit(_LayerSelected, indiceObj) Then
                If IsInterlocked() = False Then
                    _Wait("Marcatura", System.Windows.Forms.ProgressBarStyle.Marquee, 0)
                    thr_Esecuzione = New Thread(AddressOf _eseguiOBJ)
                    thr_Esecuzione.IsBackground = True
                    thr_Esecuzione.Priority = ThreadPriority.Highest
                    thr_Esecuzione.Start(indiceObj)
                Else
                    Throw LaserInInterlock
                End If
            Else
                Throw OggettoFuoriArea
            End If
        End If
    End Sub
    Public Sub EseguiOggettoMOTF(ByVal indiceObj As Integer)
        ' No limit or interlock checks run here, and the wait indicator appears even when the
        ' index is negative and no thread starts.
        _Wait("Marcatura", System.Windows.Forms.ProgressBarStyle.Marquee, 0)
        If indiceObj > -1 Then
            thr_Esecuzione = New Thread(AddressOf _eseguiOBJMOTF)
            thr_Esecuzione.IsBackground = True
            thr_Esecuzione.Priority = ThreadPriority.Highest
            thr_Esecuzione.Start(indiceObj)
        End If
    End Sub
    Private Sub _eseguiJOBcontinuo()
        Dim iLayer As Integer
        Dim iObj As Integer
        Try
            ' Runs until the thread is aborted or an exception escapes. Layers whose Oggetti is
            ' Nothing are skipped entirely, macros included; with a ModoStart other than the three
            ' trigger modes, no WaitStart, BeginJob or EndJob is queued.
            Do
                DS4Compiler.Execute(MacroPrimaMark, Me)
                DS4Compiler.Execute(MacroPrimaJob, Me)
                If _ModoStart = ModoStart.TriggerInizioJob Then
                    WaitStart(_TriggerDiStart)
                    BeginJob()
                End If
                For iLayer = 0 To Layers.Count - 1
                    If IsNothing(Layers(iLayer).Oggetti) = False Then
                        DS4Compiler.Execute(MacroPrimaLayer, Me)
                        If _ModoStart = ModoStart.TriggerInizioLayer Then
                            WaitStart(_TriggerDiStart)
                            BeginJob()
                        End If
                        ApplicationEvent(TipoMessaggio.BeginLayer, iLayer)
                        For iObj = 0 To Layers(iLayer).Oggetti.Count - 1
                            DS4Compiler.Execute(MacroPrimaObj, Me)
                            If _ModoStart = ModoStart.TriggerInizioOggetto Then
                                WaitStart(_TriggerDiStart)
                                BeginJob()
                            End If
                            ApplicationEvent(TipoMessaggio.BeginObject, iObj)
                            Layers(iLayer).Oggetti(iObj).Execute()
                            ApplicationEvent(TipoMessaggio.EndObject, iObj)
                            If _ModoStart = ModoStart.TriggerInizioOggetto Then
                                EndJob()
                            End If
                            DS4Compiler.Execute(MacroDopoObj, Me)
                        Next
                        ApplicationEvent(TipoMessaggio.EndLayer, iLayer)
                        If _ModoStart = ModoStart.TriggerInizioLayer Then
                            EndJob()
                        End If
                        DS4Compiler.Execute(MacroDopoLayer, Me)
                    End If
                Next
                If _ModoStart = ModoStart.TriggerInizioJob Then
                    EndJob()
                End If
                DS4Compiler.Execute(MacroDopoJob, Me)
                DS4Compiler.Execute(MacroDopoMark, Me)
            Loop
        Catch abrt As ThreadAbortException
            'aborted chiudi il pacchetto
            Exit Sub
        Catch ex As Exception
            ' Errors from macros or objects are shown in a message box from the worker thread and
            ' end the loop; Finally still closes the packet.
            MsgBox(ex.Message, _
                   MsgBoxStyle.Critical, "Errore")
            Exit Sub
        Finally
            ClosePacchetto()


        End Try
    End Sub
    Private Sub _eseguiJOB()
        Dim iLayer As Integer
        Dim iObj As Integer
        Try


            DS4Compiler.Execute(MacroPrimaMark, Me)
            DS4Compiler.Execute(MacroPrimaJob, Me)
            ' Unlike the continuous variant, BeginJob and EndJob always wrap the whole job and no
            ' start trigger is awaited, whatever ModoStart is.
            BeginJob()
            For iLayer = 0 To Layers.Count - 1
                If IsNothing(Layers(iLayer).Oggetti) = False Then
                    DS4Compiler.Execute(MacroPrimaLayer, Me)
                    ApplicationEvent(TipoMessaggio.BeginLayer, iLayer)
                    For iObj = 0 To Layers(iLayer).Oggetti.Count - 1
                        DS4Compiler.Execute(MacroPrimaObj, Me)

                        ApplicationEvent(TipoMessaggio.BeginObject, iObj)
                        Layers(iLayer).Oggetti(iObj).Execute()
                        ApplicationEvent(TipoMessaggio.EndObject, iObj)
                        DS4Compiler.Execute(MacroDopoObj, Me)
                    Next
                    ApplicationEvent(TipoMessaggio.EndLayer, iLayer)
                    DS4Compiler.Execute(MacroDopoLayer, Me)
                End If
            Next
            EndJob()
            DS4Compiler.Execute(MacroDopoJob, Me)
            DS4Compiler.Execute(MacroDopoMark, Me)
            ' On success ClosePacchetto runs here and again in Finally; after an abort or error
            ' only the Finally call runs.
            ClosePacchetto()
        Catch abrt As ThreadAbortException
            'aborted chiudi il pacchetto
        Catch ex As Exception
            MsgBox(ex.Message, _
                   MsgBoxStyle.Critical, "Errore")
        Finally
            ClosePacchetto()
        End Try
    End Sub
    Private Sub _eseguiLAYER(ByVal IndiceLayer As Object)
        Dim iLayer As Integer
        Dim iObj As Integer
        iLayer = CType(IndiceLayer, Integer)
        ' If the layer has no objects, nothing is queued, not even the macros. Per-object macros
        ' and object events are not emitted here, only the layer events.
        If IsNothing(Layers(iLayer).Oggetti) = False Then
            Try

                DS4Compiler.Execute(MacroPrimaMark, Me)
                DS4Compiler.Execute(MacroPrimaLayer, Me)
                BeginJob()
                ApplicationEvent(TipoMessaggio.BeginLayer, iLayer)
                For iObj = 0 To Layers(iLayer).Oggetti.Count - 1
                    Layers(iLayer).Oggetti(iObj).Execute()
                Next
                ApplicationEvent(TipoMessaggio.EndLayer, iLayer)
                EndJob()
                DS4Compiler.Execute(MacroDopoLayer, Me)
                DS4Compiler.Execute(MacroDopoMark, Me)
                ClosePacchetto()
            Catch abrt As ThreadAbortException
                'aborted chiudi il pacchetto
            Catch ex As Exception
                MsgBox(ex.Message, _
                       MsgBoxStyle.Critical, "Errore")
            Finally
                ClosePacchetto()
            End Try
        End If
    End Sub

#End Region

End Class
