' Loads a plotter command file (PU, PD, PA, SP separated by semicolons) into a list of pen-up,
' pen-down and pen-select commands centred on the origin, and replays that list to the laser or
' onto the screen. LoadPLT fills _vect, records the drawing's extents in _dimensioneIniziale and
' builds one pen per pen number used. Execute and calcolaDraw both scale each point by the current
' size over those extents, then rotate it about the object's centre. The position is kept as the
' centre in millimetres, and X, Y, Z convert it to top-left or bits on demand. ToXML writes the
' elements that the XmlReader constructor reads back, so both must keep the same element names.
Imports System.Drawing
Imports System.Xml

Public Class DS4Vector
    Inherits DS4obj

#Region "Messaggi di Errore"
    ''' <summary>
    ''' One shared instance, thrown by LoadPLT whenever relative coordinates (PR) appear, alone or
    ''' inside a PD command.
    ''' </summary>
    Dim ErroreParsingPLT As New Exception("Errore nel parsing del PLT")
#End Region

#Region "Membri privati"
    ''' <summary>
    ''' Centred command list returned by LoadPLT, replayed in order by Execute and calcolaDraw;
    ''' stays Nothing when the file did not exist.
    ''' </summary>
    Private _vect As List(Of DS4components.Comando)
    ''' <summary>
    ''' Extents of the drawing as loaded, in file units divided by 40; every scale factor divides
    ''' the current size or screen side by these values.
    ''' </summary>
    Dim _dimensioneIniziale As DS4components.DimensioneObj
    ''' <summary>
    ''' Cached screen polylines, one per stroke begun by a pen-up, rebuilt by calcolaDraw only when
    ''' the screen corners change.
    ''' </summary>
    Private _vc As New List(Of List(Of Point))
    ''' <summary>
    ''' Pens for the polylines in _vc; each pen-up appends the pen current at that moment, so entry
    ''' i is normally the pen of polyline i.
    ''' </summary>
    Private _vcpen As New List(Of Pen)
    ''' <summary>
    ''' Screen corners used for the last calcolaDraw, compared by Draw to decide whether the cache
    ''' is still valid.
    ''' </summary>
    Private _oldAng() As DS4components.DS4pointInteger

#End Region

#Region "Costruttori"
    ''' <summary>
    ''' Builds the object from a file path; when the file is missing, the base is still constructed
    ''' but position, size and commands stay Nothing.
    ''' </summary>
    Public Sub New(ByRef Laser As DS4Core, ByVal nome As String, ByVal PathFile As String)
        MyBase.New(Laser, nome, TipoOggetto.Vettoriale)
        If My.Computer.FileSystem.FileExists(PathFile) Then
            _posizione = New DS4components.DS4pointDouble
            ' _dimensione must exist before LoadPLT runs, because LoadPLT writes Altezza and
            ' Larghezza through it; the 50 x 50 values are replaced there.
            _dimensione = New DS4components.DimensioneObj(50, 50)
            _PathFile = PathFile
            _vect = LoadPLT(PathFile)
            _Icona = GetFileIcon(PathFile)
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds an object from the XML written by ToXML, starting with the reader on the Oggetto
    ''' start element and stopping at its end element.
    ''' </summary>
    Public Sub New(ByRef Laser As DS4Core, ByVal Nome As String, ByRef reader As System.Xml.XmlReader)
        MyBase.New(Laser, Nome, TipoOggetto.Vettoriale)
        ' Steps past the Oggetto start element so the loop below sees only its children.
        reader.Read()
        ' Each child element is handled in the Select, and the Read at the bottom moves on; the
        ' loop ends on the closing Oggetto tag.
        While Not(reader.NodeType = Xml.XmlNodeType.EndElement And reader.Name = "Oggetto")
            Select Case reader.NodeType
                Case Xml.XmlNodeType.Element
                    Select Case reader.Name
                        Case "PathFile"
                            ' Moves onto the text node, so Value holds the path; the second Read
                            ' below lands on the closing PathFile tag.
                            reader.Read()
                            ' Created before LoadPLT for the same reason as in the file
                            ' constructor; LoadPLT also rebuilds _Penne, which a later Penne
                            ' element replaces.
                            _dimensione = New DS4components.DimensioneObj(0, 0)
                            _PathFile = reader.Value
                            _vect = LoadPLT(PathFile)
                            _Icona = GetFileIcon(PathFile)
                            reader.Read()
                        Case "Posizione"
                            _posizione = New DS4components.DS4pointDouble
                            ' Reads until the closing Posizione tag; each X, Y or Z element is
                            ' read as text and converted implicitly to Double, using the current
                            ' culture, as ToString wrote it.
                            While Not (reader.NodeType = Xml.XmlNodeType.EndElement And reader.Name = "Posizione")

                                reader.Read()
                                If reader.NodeType = Xml.XmlNodeType.Element Then
                                    Select Case reader.Name
                                        Case "X"
                                            reader.Read()
                                            _posizione.X = reader.Value
                                        Case "Y"
                                            reader.Read()
                                            _posizione.Y = reader.Value
                                        Case "Z"
                                            reader.Read()
                                            _posizione.Z = reader.Value
                                    End Select
                                    ' Moves from the text node to the child's closing tag, so the
                                    ' next Read reaches the following sibling.
                                    reader.Read()
                                End If
                            End While
                        Case "Dimensione"
                            ' Turns the proportion lock off while both sides are assigned, the
                            ' same order LoadPLT uses; a stored BloccaProporzioni element then
                            ' sets the final value.
                            _dimensione.BloccaProporzioni = False
                            While Not (reader.NodeType = Xml.XmlNodeType.EndElement And reader.Name = "Dimensione")
                                reader.Read()
                                If reader.NodeType = Xml.XmlNodeType.Element Then
                                    Select Case reader.Name
                                        Case "Altezza"
                                            reader.Read()
                                            _dimensione.Altezza = reader.Value
                                        Case "Larghezza"
                                            reader.Read()
                                            _dimensione.Larghezza = reader.Value
                                        Case "BloccaProporzioni"
                                            reader.Read()
                                            _dimensione.BloccaProporzioni = reader.Value
                                    End Select
                                    reader.Read()
                                End If
                            End While
                        Case "Rotazione"
                            reader.Read()
                            _Rotazione = reader.Value
                            reader.Read()
                        ' Both spellings are accepted; ToXML writes "Ripetizione".
                        Case "Ripetizioni", "Ripetizione"
                            reader.Read()
                            _Ripetizioni = reader.Value
                            reader.Read()
                        Case "Penne"
                            ' Sizes the pen array from the NumeroPenne attribute, so a count of 3
                            ' gives indices 0 to 2 and the loop below fills them in order.
                            ReDim _Penne(reader.Item("NumeroPenne") - 1)
                            reader.Read()
                            Dim IndicePenna As Integer = -1
                            ' Runs once per Penna element; the reader must be on the Penna start
                            ' tag when the loop body begins, because the pen number is read from
                            ' its attribute.
                            Do Until (reader.NodeType = Xml.XmlNodeType.EndElement And reader.Name = "Penne")
                                IndicePenna += 1
                                ' Each pen starts with default settings for its number, and the
                                ' child elements below override them one by one.
                                _Penne(IndicePenna) = New DS4components.DS4Penna(reader.Item("Numero"), TipoOggetto.Vettoriale, _laser)
                                Do Until (reader.NodeType = Xml.XmlNodeType.EndElement And reader.Name = "Penna")
                                    reader.Read()
                                    If reader.NodeType = Xml.XmlNodeType.Element Then
                                        Select Case reader.Name
                                            Case "Abilitata"
                                                reader.Read()
                                                _Penne(IndicePenna).Abilitata = reader.Value
                                            Case "Potenza"
                                                reader.Read()
                                                _Penne(IndicePenna).Potenza = reader.Value
                                            Case "Periodo"
                                                reader.Read()
                                                _Penne(IndicePenna).Periodo = reader.Value
                                            Case "VelocitaMark"
                                                ' VelocitaMark has its own children, so it gets a
                                                ' nested loop that stops on its closing tag before
                                                ' the outer pen loop continues.
                                                Do Until (reader.NodeType = Xml.XmlNodeType.EndElement And reader.Name = "VelocitaMark")
                                                    reader.Read()
                                                    If reader.NodeType = Xml.XmlNodeType.Element Then
                                                        Select Case reader.Name
                                                            Case "StepTime"
                                                                reader.Read()
                                                                _Penne(IndicePenna).VelocitaMark.StepTime = reader.Value
                                                            Case "StepSize"
                                                                reader.Read()
                                                                _Penne(IndicePenna).VelocitaMark.StepSize = reader.Value
                                                        End Select
                                                        reader.Read()
                                                    End If
                                                Loop
                                        End Select
                                        reader.Read()
                                    End If
                                Loop
                                reader.Read() 'colma l'end element
                            Loop
                    End Select
            End Select
            ' Advances past whatever node the Select left the reader on, including the closing tag
            ' of a single-value element.
            reader.Read()
        End While
    End Sub
#End Region

#Region "Funzioni e Procedure pubbliche"

    ''' <summary>
    ''' Drops the references held by this object, including each command in _vect, before the base
    ''' class releases its own state.
    ''' </summary>
    Public Overrides Sub Dispose()
        _posizione = Nothing
        _dimensione = Nothing
        _PathFile = Nothing
        ' A drawing whose file was missing has no commands.
        If Not IsNothing(_vect) Then
            For i As Integer = 0 To _vect.Count - 1
                _vect(i) = Nothing
            Next
        End If
        _vect = Nothing
        _dimensioneIniziale = Nothing
        _Icona = Nothing
        MyBase.Dispose()
    End Sub
    ''' <summary>
    ''' Writes one Oggetto element with the path, centre position in millimetres, size, rotation,
    ''' repetitions and every pen, in the layout the XmlReader constructor expects.
    ''' </summary>
    Public Overrides Sub ToXML(ByRef writer As System.Xml.XmlWriter)
        writer.WriteStartElement("Oggetto")
        writer.WriteAttributeString("Nome", _Nome)
        writer.WriteAttributeString("Tipo", Me.Tipo.ToString)
        writer.WriteElementString("PathFile", Me.PathFile)
        writer.WriteStartElement("Posizione")
        ' The centre is written, not the top-left corner, matching how _posizione is stored and
        ' read back.
        writer.WriteElementString("X", Me.X(UnitaMisura.Millimetri, TipoCentro.CentroOggetto).ToString)
        writer.WriteElementString("Y", Me.Y(UnitaMisura.Millimetri, TipoCentro.CentroOggetto).ToString)
        writer.WriteElementString("Z", Me.Z(UnitaMisura.Millimetri, TipoCentro.CentroOggetto).ToString)
        writer.WriteEndElement()

        writer.WriteStartElement("Dimensione")
        writer.WriteElementString("Larghezza", _dimensione.Larghezza.ToString)
        writer.WriteElementString("Altezza", _dimensione.Altezza.ToString)
        writer.WriteElementString("BloccaProporzioni", _dimensione.BloccaProporzioni.ToString)
        writer.WriteEndElement()

        writer.WriteElementString("Rotazione", _Rotazione.ToString)
        ' Written as "Ripetizione"; the reader accepts this and "Ripetizioni".
        writer.WriteElementString("Ripetizione", _Ripetizioni.ToString)

        writer.WriteStartElement("Penne")
        ' The reader uses this count to size the pen array before reading any Penna element.
        writer.WriteAttributeString("NumeroPenne", _Penne.Length.ToString)
        For i As Integer = 0 To _Penne.Length - 1
            writer.WriteStartElement("Penna")
            writer.WriteAttributeString("Numero", _Penne(i).Numero)
            writer.WriteElementString("Abilitata", _Penne(i).Abilitata.ToString)
            writer.WriteElementString("Periodo", _Penne(i).Periodo.ToString)
            writer.WriteElementString("Potenza", _Penne(i).Potenza.ToString)

            writer.WriteStartElement("VelocitaMark")
            writer.WriteElementString("StepSize", _Penne(i).VelocitaMark.StepSize.ToString)
            writer.WriteElementString("StepTime", _Penne(i).VelocitaMark.StepTime.ToString)
            writer.WriteEndElement()

            writer.WriteEndElement()
        Next
        writer.WriteEndElement()

        writer.WriteEndElement()
    End Sub
    ''' <summary>
    ''' Loads the laser's default timing, speed and delay settings; Execute calls it before any
    ''' command so each run starts from the same state.
    ''' </summary>
    Private Sub InitParamVector()

        With _laser
            .LaserTiming(_laser.DefaultLaserTick)
            .LaserStandby(1, _laser.DutyPreionizzazione, _laser.PeriodoPreionizzazione)
            ' Power 0 is passed in the position where Execute later passes a pen's Potenza, with
            ' the preionization period.
            .LaserPulse(1, 0, _laser.PeriodoPreionizzazione)
            .JumpSpeed(_laser.DefaultVelocitaJump)
            .MarkSpeed(_laser.DefaultVelocitaMark)
            .JumpDelay(_laser.DefaultJDelay)
            .MarkDelay(_laser.DefaultMDelay)
            .VariJumpDelay(_laser.DefaultVariJumpMinimumDelay, _laser.DefaultVariJumpLengthLimit, UnitaMisura.Millimetri)
            .PolygonDelay(_laser.DefaultPolygonDelay)
            .VariPolyDelayFlag(_laser.DefaultVariPolygonDelay)
            .PipelineDelay(_laser.DefaultPipelineDelay)
            .LaserOnDelay(_laser(1000))
            .LaserOffDelay(_laser(1000))
            .LaserFPK(_laser.DefaultFPKposition, _laser.DefaultFPKDuration)
            .LaserEnableDelay(_laser.DefaultLaserEnableDelay)
            .LaserEnableTimeout(_laser.DefaultLaserEnableTimeout)
            .LaserModDelay(_laser.DefaultLaserModDelay)
        End With

    End Sub
    ''' <summary>
    ''' Replays the command list _Ripetizioni times; a value of 0 or less sends no moves.
    ''' </summary>
    Public Overrides Sub Execute()
        ' False until a pen-select finds an enabled pen; while false, points are still computed
        ' but no jump or mark is sent. The flag is kept across repetitions.
        Dim PrimoJump As Boolean = False
        Call InitParamVector()
        With _laser
            ' Centre and sizes are read once in millimetres, so resizing during the run does not
            ' affect it.
            Dim centro As DS4components.DS4pointDouble = Me.Centro(UnitaMisura.Millimetri)
            Dim CurPoint As New DS4components.DS4pointDouble
            ' Me(...) is the default property Altezza.
            Dim Altezza As Double = Me(UnitaMisura.Millimetri)
            Dim LarghezzaOggetto As Double = Me.Larghezza(UnitaMisura.Millimetri)
            ' Example: loaded width 20 and current width 40 give newscaleX 2, so the drawing is
            ' stretched to the object's current size.
            Dim newscaleX As Double = LarghezzaOggetto / _dimensioneIniziale.Larghezza
            Dim newscaleY As Double = Altezza / _dimensioneIniziale.Altezza
            Dim AngoloRotazione As Double = Rotazione

            ' Each repetition resends the whole list from its first command.
            For r As Integer = 1 To _Ripetizioni
                For i As Integer = 0 To _vect.Count - 1

                    Select Case _vect(i).TipoComando
                        Case DS4components.Comando.ComandiPLT.PenUp
                            ' Example: centre (100, 50), scale 2 on both axes and point (5, -3)
                            ' give (110, 44) before rotation about the centre by AngoloRotazione.
                            CurPoint.X = centro.X + (_vect(i).Punto.x * newscaleX)
                            CurPoint.Y = centro.Y + (_vect(i).Punto.Y * newscaleY)
                            CurPoint = RuotaPunto(CurPoint, centro, AngoloRotazione)
                            If PrimoJump Then
                                .JumpAbs(CurPoint.X, CurPoint.Y, 0, UnitaMisura.Millimetri)
                            End If
                        Case DS4components.Comando.ComandiPLT.PenDown
                            CurPoint.X = centro.X + (_vect(i).Punto.x * newscaleX)
                            CurPoint.Y = centro.Y + (_vect(i).Punto.Y * newscaleY)
                            CurPoint = RuotaPunto(CurPoint, centro, AngoloRotazione)
                            If PrimoJump Then
                                .MarkAbs(CurPoint.X, CurPoint.Y, 0, UnitaMisura.Millimetri)
                            End If


                        ' Looks the pen up by the number stored in Punto; an enabled pen loads its
                        ' power, period, mark speed and on/off delays into the laser.
                        Case DS4components.Comando.ComandiPLT.SelectPen
                            If Me.PennaDaNumero(_vect(i).Punto).Abilitata Then
                                .LaserPulse(1, Me.PennaDaNumero(_vect(i).Punto).Potenza, Me.PennaDaNumero(_vect(i).Punto).Periodo)
                                .MarkSpeed(Me.PennaDaNumero(_vect(i).Punto).VelocitaMark)
                                .LaserOnDelay(Me._laser(Me.PennaDaNumero(_vect(i).Punto).VelocitaMark(Me._laser.Kmm2BitXY)))
                                .LaserOffDelay(Me._laser.DefaultLaserOffDelay(Me.PennaDaNumero(_vect(i).Punto).VelocitaMark(Me._laser.Kmm2BitXY)))
                                PrimoJump = True
                            Else
                                ' A disabled pen suppresses every move until an enabled pen is
                                ' selected.
                                PrimoJump = False
                            End If
                    End Select
                Next
            Next
        End With
    End Sub
    ''' <summary>
    ''' Traces the object's rotated bounding box with jumps only, at the laser's outline speed and
    ''' with power 0, so nothing is marked.
    ''' </summary>
    Public Overrides Sub Ingombro()
        With _laser
            .LaserTiming(100)

            ' Uses the period of the pen at index 0 of the pen array.
            Dim Periodo As Double = Me.Penna(0).Periodo
            .JumpSpeed(_laser.DefaultVelocitaIngombro)
            Dim Angoli() As DS4components.DS4pointDouble
            .LaserPulse(1, 0, Periodo)
            Angoli = Me.Angoli(UnitaMisura.Millimetri)
            ' Visits corners 0 to 3 in the order Angoli builds them, without returning to corner
            ' 0.
            For i As Integer = 0 To 3
                .JumpAbs(Angoli(i).X, Angoli(i).Y, 0, UnitaMisura.Millimetri)
            Next
            ' Closes the packet after the four jumps.
            .ClosePacchetto()

        End With
    End Sub
    ''' <summary>
    ''' Always returns 0 for this object type.
    ''' </summary>
    Public Overrides Function TM() As Double
        Return 0
    End Function


#End Region

#Region "Proprieta Pubbliche"

    ''' <summary>
    ''' Default property: height stored in millimetres, returned in bits through the laser's
    ''' conversion; pixels throw.
    ''' </summary>
    Default Public Overrides Property Altezza(ByVal unita As UnitaMisura) As Double
        Get
            With _laser
                Select Case unita
                    Case UnitaMisura.Bits
                        Return _laser.mm2bitXY(_dimensione.Altezza)
                    Case UnitaMisura.Millimetri
                        Return _dimensione.Altezza
                    Case UnitaMisura.Pixels
                        Throw New Exception("Implementare pixels")
                End Select
            End With
        End Get
        Set(ByVal value As Double)
            With _laser
                Select Case unita
                    Case UnitaMisura.Bits
                        ' A value in bits is converted back to millimetres before storing, so
                        ' _dimensione always holds millimetres.
                        _dimensione.Altezza = _laser.bit2mmXY(value)
                    Case UnitaMisura.Millimetri
                        _dimensione.Altezza = value
                    Case UnitaMisura.Pixels
                        Throw New Exception("Implementare nuovi pixels")
                End Select
            End With

        End Set
    End Property
    ''' <summary>
    ''' Passes straight through to the size object; LoadPLT turns it off while setting both sides
    ''' and on afterwards.
    ''' </summary>
    Public Overrides Property BloccaProporzioni() As Boolean
        Get
            Return _dimensione.BloccaProporzioni
        End Get
        Set(ByVal value As Boolean)
            _dimensione.BloccaProporzioni = value
        End Set
    End Property
    ''' <summary>
    ''' Width stored in millimetres, converted to bits on demand; pixels throw in both directions.
    ''' </summary>
    Public Overrides Property Larghezza(ByVal unita As UnitaMisura) As Double
        Get
            With _laser
                Select Case unita
                    Case UnitaMisura.Bits
                        Return _laser.mm2bitXY(_dimensione.Larghezza)
                    Case UnitaMisura.Millimetri
                        Return _dimensione.Larghezza
                    Case UnitaMisura.Pixels
                        Throw New Exception("Implementare pixels")
                End Select
            End With
        End Get
        Set(ByVal value As Double)
            With _laser
                Select Case unita
                    Case UnitaMisura.Bits
                        _dimensione.Larghezza = _laser.bit2mmXY(value)
                    Case UnitaMisura.Millimetri
                        _dimensione.Larghezza = value
                    Case UnitaMisura.Pixels
                        Throw New Exception("Implementare nuovi pixels")
                End Select
            End With
        End Set
    End Property
    ''' <summary>
    ''' The getter builds a new object each call, with height first and width second, the argument
    ''' order LoadPLT also uses.
    ''' </summary>
    Public Overrides Property Dimensione(ByVal unita As UnitaMisura) As DS4components.DimensioneObj
        Get
            Return New DS4components.DimensioneObj(Altezza(unita), Larghezza(unita))
        End Get
        Set(ByVal value As DS4components.DimensioneObj)
            ' Both sides are given in unita.
            Altezza(unita) = value.Altezza
            Larghezza(unita) = value.Larghezza
        End Set
    End Property

#Region " Posizione e Centri"

    ''' <summary>
    ''' _posizione holds the centre in millimetres; TopLeft subtracts half the width, and the unit
    ''' conversion is applied after that offset.
    ''' </summary>
    Public Overrides Property X(ByVal unita As UnitaMisura, Optional ByVal tipo As TipoCentro = TipoCentro.CentroOggetto) As Double
        Get
            Dim value As Double = 0
            Select Case tipo
                Case TipoCentro.CentroOggetto
                    value = _posizione.X
                Case TipoCentro.TopLeft
                    ' Example: centre X 100 and width 40 give a left edge of 80.
                    value = _posizione.X - (Larghezza(UnitaMisura.Millimetri) / 2)
            End Select

            Select Case unita
                Case UnitaMisura.Bits
                    value = _laser.mm2bitXY(value)
                Case UnitaMisura.Millimetri
                Case UnitaMisura.Pixels
                    Throw New Exception("Unità di misura non supportata")
            End Select
            Return value
        End Get
        Set(ByVal value As Double)
            ' The setter converts to millimetres first, then turns a left edge back into a centre
            ' by adding half the width.
            Select Case unita
                Case UnitaMisura.Bits
                    value = _laser.bit2mmXY(value)
                Case UnitaMisura.Millimetri
                Case UnitaMisura.Pixels
                    Throw New Exception("Unità di misura non supportata")
            End Select
            Select Case tipo
                Case TipoCentro.CentroOggetto
                    _posizione.X = value
                Case TipoCentro.TopLeft
                    _posizione.X = value + (Larghezza(UnitaMisura.Millimetri) / 2)
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Y grows upward here, so the top edge is the centre plus half the height.
    ''' </summary>
    Public Overrides Property Y(ByVal unita As UnitaMisura, Optional ByVal tipo As TipoCentro = TipoCentro.CentroOggetto) As Double
        Get
            Dim value As Double = 0
            Select Case tipo
                Case TipoCentro.CentroOggetto
                    value = _posizione.Y
                Case TipoCentro.TopLeft
                    ' Example: centre Y 50 and height 20 give a top edge of 60.
                    value = _posizione.Y + (Altezza(UnitaMisura.Millimetri) / 2)
            End Select

            Select Case unita
                Case UnitaMisura.Bits
                    value = _laser.mm2bitXY(value)
                Case UnitaMisura.Millimetri
                Case UnitaMisura.Pixels
                    Throw New Exception("Unità di misura non supportata")
            End Select
            Return value
        End Get
        Set(ByVal value As Double)
            Select Case unita
                Case UnitaMisura.Bits
                    value = _laser.bit2mmXY(value)
                Case UnitaMisura.Millimetri
                Case UnitaMisura.Pixels
                    Throw New Exception("Unità di misura non supportata")
            End Select
            Select Case tipo
                Case TipoCentro.CentroOggetto
                    _posizione.Y = value
                Case TipoCentro.TopLeft
                    ' Setting a top edge stores the centre half a height below it.
                    _posizione.Y = value - (Altezza(UnitaMisura.Millimetri) / 2)
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Z has only a centre value; asking for TopLeft throws in both directions, as do pixels.
    ''' </summary>
    Public Overrides Property Z(ByVal unita As UnitaMisura, Optional ByVal tipo As TipoCentro = TipoCentro.CentroOggetto) As Double
        Get
            Dim value As Double = 0
            Select Case tipo
                Case TipoCentro.CentroOggetto
                    value = _posizione.Z
                Case TipoCentro.TopLeft
                    Throw New Exception("Centro non supportato")
            End Select

            Select Case unita
                Case UnitaMisura.Bits
                    value = _laser.mm2bitXY(value)
                Case UnitaMisura.Millimetri
                Case UnitaMisura.Pixels
                    Throw New Exception("Unità di misura non supportata")
            End Select
            Return value
        End Get
        Set(ByVal value As Double)
            Select Case unita
                Case UnitaMisura.Bits
                    value = _laser.bit2mmXY(value)
                Case UnitaMisura.Millimetri
                Case UnitaMisura.Pixels
                    Throw New Exception("Unità di misura non supportata")
            End Select
            Select Case tipo
                Case TipoCentro.CentroOggetto
                    _posizione.Z = value
                Case TipoCentro.TopLeft
                    Throw New Exception("Centro non supportato")
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the centre in the given unit by delegating to X, Y and Z one axis at a
    ''' time.
    ''' </summary>
    Public Overrides Property Posizione(ByVal unita As UnitaMisura) As DS4components.DS4pointDouble
        Get
            Return New DS4components.DS4pointDouble(X(unita, TipoCentro.CentroOggetto), Y(unita, TipoCentro.CentroOggetto), Z(unita, TipoCentro.CentroOggetto))
        End Get
        Set(ByVal value As DS4components.DS4pointDouble)
            X(unita, TipoCentro.CentroOggetto) = value.X
            Y(unita, TipoCentro.CentroOggetto) = value.Y
            Z(unita, TipoCentro.CentroOggetto) = value.Z
        End Set
    End Property
    ''' <summary>
    ''' Returns only X and Y of the centre; Z is left to the point's default.
    ''' </summary>
    Public Overrides ReadOnly Property Centro(ByVal unita As UnitaMisura) As DS4components.DS4pointDouble
        Get
            Return New DS4components.DS4pointDouble(X(unita, TipoCentro.CentroOggetto), Y(unita, TipoCentro.CentroOggetto))
        End Get
    End Property

    ''' <summary>
    ''' Returns the four corners in the given unit, starting from the top-left and going clockwise,
    ''' optionally rotated about the centre.
    ''' </summary>
    Public Overrides Function Angoli(ByVal unita As Global.DS4Core.globali.UnitaMisura, Optional ByVal Ruota As Boolean = True) As DS4components.DS4pointDouble()
        Dim PosInizialeX As Double = X(unita, TipoCentro.TopLeft)
        Dim PosInizialeY As Double = Y(unita, TipoCentro.TopLeft)
        Dim LarghezzaOggetto As Double = Larghezza(unita)
        Dim Altezza As Double = Me(unita)
        Dim Angolo(3) As DS4components.DS4pointDouble
        ' Example: top-left (80, 60), width 40 and height 20 give (80, 60), (120, 60), (120, 40)
        ' and (80, 40); Y drops because the box extends downward.
        Angolo(0) = New DS4components.DS4pointDouble(PosInizialeX, PosInizialeY)
        Angolo(1) = New DS4components.DS4pointDouble(PosInizialeX + LarghezzaOggetto, PosInizialeY)
        Angolo(2) = New DS4components.DS4pointDouble(PosInizialeX + LarghezzaOggetto, PosInizialeY - Altezza)
        Angolo(3) = New DS4components.DS4pointDouble(PosInizialeX, PosInizialeY - Altezza)
        If Ruota = True Then
            For i As Integer = 0 To 3
                ' Each corner is rotated by Rotazione about the centre in the same unit, the same
                ' pivot and angle that Execute uses.
                Angolo(i) = RuotaPunto(Angolo(i), New DS4components.DS4pointDouble(X(unita), Y(unita)), Rotazione)
            Next
        End If
        Return Angolo
    End Function
#End Region

#End Region

#Region " Penne"

    ''' <summary>
    ''' Indexes the pen array by position, starting at 0, not by pen number.
    ''' </summary>
    Public Overrides Property Penna(ByVal indicePenna As Integer) As DS4components.DS4Penna
        Get
            Return _Penne(indicePenna)
        End Get
        Set(ByVal value As DS4components.DS4Penna)
            _Penne(indicePenna) = value
        End Set
    End Property
    ''' <summary>
    ''' Finds a pen by its number rather than its position; the first match wins, and Nothing is
    ''' returned when no pen has that number.
    ''' </summary>
    Public ReadOnly Property PennaDaNumero(ByVal NumeroPenna As Integer) As DS4components.DS4Penna
        Get
            Dim PennaTrovata As DS4components.DS4Penna = Nothing
            For i As Integer = 0 To _Penne.Length - 1
                If NumeroPenna = _Penne(i).Numero Then
                    PennaTrovata = _Penne(i)
                    Exit For
                End If
            Next

            Return PennaTrovata

        End Get
    End Property
    ''' <summary>
    ''' Number of pens created from the file or read from XML.
    ''' </summary>
    Public Overrides ReadOnly Property GetPenCount() As Integer
        Get
            Return _Penne.Length
        End Get
    End Property


#End Region

#Region " Drawing Primitives"

    ''' <summary>
    ''' Converts the command list into screen polylines inside the four screen corners Ang, and
    ''' stores them with their pens in _vc and _vcpen.
    ''' </summary>
    Private Sub calcolaDraw(ByVal Ang() As DS4components.DS4pointInteger)
        _vc = New List(Of List(Of Point))
        ' Pens from the previous cache are disposed before the lists are replaced.
        _vcpen.ForEach(Sub(p) p.Dispose())
        _vcpen = New List(Of Pen)

        Dim tmp As New List(Of Point)
        Dim cur, old As New DS4components.DS4pointDouble
        Dim cpen As New Pen(Color.Black)
        Dim Intersezione As DS4components.DS4pointDouble = Nothing
        ' The crossing of the diagonals 0-2 and 1-3 is the box's centre on screen, used as the
        ' origin for the centred commands.
        Intersezione = globali.IntersectSegment(Ang(0).ToDS4pointDouble, Ang(2).ToDS4pointDouble, Ang(1).ToDS4pointDouble, Ang(3).ToDS4pointDouble)

        ' Side lengths are used rather than coordinate differences, so the scale stays correct
        ' when the box is rotated; rotation is applied separately below.
        Dim scaleX As Double = DistanzaTraPunti(Ang(0).ToDS4pointDouble, Ang(1).ToDS4pointDouble) / _dimensioneIniziale.Larghezza
        Dim scaleY As Double = DistanzaTraPunti(Ang(1).ToDS4pointDouble, Ang(2).ToDS4pointDouble) / _dimensioneIniziale.Altezza

        For i As Integer = 0 To _vect.Count - 1
            Select Case _vect(i).TipoComando
                Case DS4components.Comando.ComandiPLT.PenUp
                    old.X = Intersezione.X + (_vect(i).Punto.x * scaleX)
                    ' Y is subtracted because screen coordinates grow downward, while command
                    ' coordinates grow upward.
                    old.Y = Intersezione.Y - (_vect(i).Punto.Y * scaleY)
                    ' The angle is negated for the same flip of the Y axis, so the on-screen turn
                    ' matches the laser's.
                    old = RuotaPunto(old, Intersezione, -Rotazione)

                    ' A pen-up closes the stroke in progress; an empty list is not stored.
                    If tmp.Count > 0 Then
                        _vc.Add(tmp)
                    End If
                    tmp = New List(Of Point)
                    tmp.Add(old.ToPoint)
                    ' The pen is recorded when a stroke starts, so a later pen change affects only
                    ' strokes that begin after it.
                    _vcpen.Add(cpen)
                Case DS4components.Comando.ComandiPLT.PenDown
                    cur.X = Intersezione.X + (_vect(i).Punto.X * scaleX)
                    cur.Y = Intersezione.Y - (_vect(i).Punto.Y * scaleY)
                    cur = RuotaPunto(cur, Intersezione, -Rotazione)
                    tmp.Add(cur.ToPoint)
                    old.X = cur.X
                    old.Y = cur.Y
                ' A pen-select only changes the pen for following strokes and adds no point.
                Case DS4components.Comando.ComandiPLT.SelectPen
                    With Me
                        If .PennaDaNumero(_vect(i).Punto).Abilitata Then
                            cpen = New Pen(.PennaDaNumero(_vect(i).Punto).Colore)
                        Else
                            ' Strokes of disabled pens are drawn light gray instead of being left
                            ' out.
                            cpen = New Pen(Color.LightGray)
                        End If

                    End With

            End Select
        Next
        ' The last stroke has no following pen-up, so it is stored here.
        If tmp.Count > 0 Then
            _vc.Add(tmp)
        End If
        ' Records the corners that produced this cache for Draw's comparison.
        _oldAng = Ang
    End Sub
    ''' <summary>
    ''' Rebuilds the cached polylines only on the first call or when any corner moved, then draws
    ''' each polyline with its pen.
    ''' </summary>
    Public Overrides Sub Draw(ByRef e As System.Drawing.Graphics, ByVal Ang() As DS4components.DS4pointInteger)

        If IsNothing(_oldAng) Then
            calcolaDraw(Ang)
        Else
            For i As Integer = 0 To Ang.Length - 1
                ' Compares each corner with the one used last time; one difference is enough to
                ' recompute.
                If Ang(i).X <> _oldAng(i).X Or Ang(i).Y <> _oldAng(i).Y Then
                    calcolaDraw(Ang)
                    Exit For
                End If
            Next
        End If


        ' Strokes are drawn in file order with the pen at the same index.
        For i As Integer = 0 To _vc.Count - 1
            e.DrawLines(_vcpen(i), _vc(i).ToArray)
        Next

    End Sub
#End Region

#Region "Funzioni Private"
    ''' <summary>
    ''' Parses the file into commands, merges runs of pen-ups, centres all points on the origin and
    ''' sets size, initial extents and pens from the result.
    ''' </summary>
    Private Function LoadPLT(ByVal StrFile As String) As List(Of DS4components.Comando)
        Dim Vector As New List(Of DS4components.Comando)
        Dim commands() As String
        Dim Items() As String
        Dim tmp As New DS4components.Comando
        Dim cX, cY, X, Y As Double
        Dim line As String
        Dim i As Integer
        Dim ContVer As Integer
        Dim PenneUsate() As Integer = Nothing
        Dim Trovato As Boolean

        Dim MarkState As Boolean = False
        Dim PlotContent As String = My.Computer.FileSystem.ReadAllText(StrFile)

        ' Each semicolon-separated piece is tested with Contains in the order PU, PD, PA, PR, SP,
        ' so the first matching code decides how the piece is read.
        commands = PlotContent.Split(";")
        For i = 0 To commands.Length - 1
            ' A pen-up takes only its first coordinate pair and also sets the mode for later bare
            ' PA pieces.
            If commands(i).Contains("PU") Then 'PENUP
                ' While True, coordinates in a bare PA piece become pen-ups; PD sets it back to
                ' False.
                MarkState = True
                line = commands(i).Remove(0, commands(i).IndexOf("PU") + 2)
                ' A PU with no coordinates only switches the mode.
                If line = "" Then Continue For
                ' When PA follows PU in the same piece, the text is cut again after PA, so only
                ' the numbers remain.
                If line.Contains("PA") Then 'punti assoluti
                    line = commands(i).Remove(0, commands(i).IndexOf("PA") + 2)
                ElseIf line.Contains("PR") Then 'punti relativi
                    ContVer = 0
                End If
                ' Pairs may be separated by commas or by spaces.
                If line.Contains(",") Then
                    Items = line.Split(",")
                ElseIf line.Contains(" ") Then
                    Items = line.Split(" ")
                Else 'parametro non riconosciuto
                End If
                ' Coordinates are divided by 40; example "PU400,800" gives the point (10, 20).
                X = Integer.Parse(Items(0)) / 40
                Y = Integer.Parse(Items(1)) / 40

                tmp = New DS4components.Comando
                tmp.TipoComando = DS4components.Comando.ComandiPLT.PenUp
                tmp.Punto = New DS4components.DS4pointDouble(X, Y)
                Vector.Add(tmp)
            ElseIf commands(i).Contains("PD") Then 'Pen down

                MarkState = False
                line = commands(i).Remove(0, commands(i).IndexOf("PD") + 2)
                If line = "" Then Continue For

                If line.Contains("PA") Then 'punti assoluti
                    line = commands(i).Remove(0, commands(i).IndexOf("PA") + 2)
                ElseIf line.Contains("PR") Then 'punti relativi
                    ' Relative coordinates are rejected inside a pen-down.
                    Throw ErroreParsingPLT
                End If
                If line.Contains(",") Then
                    Items = line.Split(",")
                ElseIf line.Contains(" ") Then
                    Items = line.Split(" ")
                Else 'parametro non riconosciuto
                End If

                ' Every pair becomes its own pen-down; example "PD400,800,1200,800" gives (10, 20)
                ' and (30, 20).
                For j As Integer = 0 To Items.Length - 1 Step 2
                    X = Integer.Parse(Items(j)) / 40
                    Y = Integer.Parse(Items(j + 1)) / 40
                    tmp = New DS4components.Comando
                    tmp.TipoComando = DS4components.Comando.ComandiPLT.PenDown
                    tmp.Punto = New DS4components.DS4pointDouble(X, Y)
                    Vector.Add(tmp)
                Next

            ElseIf commands(i).Contains("PA") Then

                ' A bare PA piece lists points whose type comes from the last PU or PD seen.
                line = commands(i).Remove(0, commands(i).IndexOf("PA") + 2)

                If line = "" Then Continue For

                If line.Contains(",") Then
                    Items = line.Split(",")
                ElseIf line.Contains(" ") Then
                    Items = line.Split(" ")
                Else 'parametro non riconosciuto
                End If
                For j As Integer = 0 To Items.Length - 1 Step 2
                    tmp = New DS4components.Comando
                    If MarkState = True Then
                        tmp.TipoComando = DS4components.Comando.ComandiPLT.PenUp
                    Else
                        tmp.TipoComando = DS4components.Comando.ComandiPLT.PenDown
                    End If
                    X = Double.Parse(Items(j) / 40)
                    Y = Double.Parse(Items(j + 1) / 40)
                    tmp.Punto = New DS4components.DS4pointDouble(X, Y)
                    Vector.Add(tmp)
                Next

            ElseIf commands(i).Contains("PR") Then
                ' A standalone relative-move piece stops parsing with the shared exception.
                Throw ErroreParsingPLT
            ElseIf commands(i).Contains("SP") Then 'Seleziona penna

                ' The text after SP is the pen number; a bare SP is ignored.
                line = commands(i).Remove(0, commands(i).IndexOf("SP") + 2)
                If line = "" Then Continue For

                'aggiorno il vettore delle penne usate
                If IsNothing(PenneUsate) Then
                    ' The first pen-select starts the list of pen numbers used.
                    ReDim PenneUsate(0)
                    PenneUsate(0) = line
                Else
                    Trovato = False
                    For j As Integer = 0 To PenneUsate.Length - 1

                        ' Marks the number as already known so it is added only once.
                        If PenneUsate(j) = CType(line, Double) Then
                            Trovato = True
                        End If
                    Next
                    If Trovato = False Then
                        ' Grows the array by one and appends the new number, keeping first-seen
                        ' order.
                        ReDim Preserve PenneUsate(PenneUsate.Length)
                        PenneUsate(PenneUsate.Length - 1) = CInt(line)
                    End If
                End If

                tmp = New DS4components.Comando
                tmp.TipoComando = DS4components.Comando.ComandiPLT.SelectPen
                ' The pen number is stored in Punto; Execute and calcolaDraw pass Punto to
                ' PennaDaNumero to find the pen.
                tmp.Punto = line
                Vector.Add(tmp)
            End If
        Next

        ' Second pass: copies the commands, but a run of pen-ups keeps only its last one, because
        ' only the final position before the next mark matters.
        Dim Base As New List(Of DS4components.Comando)
        Dim ind As Integer = -1

        For i = 0 To Vector.Count - 1
            With Vector(i)
                If Not .TipoComando = DS4components.Comando.ComandiPLT.SelectPen Then
                    tmp = New DS4components.Comando
                    tmp.Punto = CType(Vector(i).Punto, DS4components.DS4pointDouble)
                    tmp.TipoComando = Vector(i).TipoComando
                    ' ind points at the last stored pen-up; a following pen-up replaces it.
                    ' Example: PU(0,0), PU(10,10), PD(20,10) become PU(10,10), PD(20,10).
                    If ind > -1 And Vector(i).TipoComando = DS4components.Comando.ComandiPLT.PenUp Then
                        Base(ind) = tmp
                    Else
                        ind = -1
                        Base.Add(tmp)
                        If Vector(i).TipoComando = DS4components.Comando.ComandiPLT.PenUp Then
                            'E' un comando di pen up.
                            ind = Base.Count - 1 'prelevo l'indice tra i comandi giusti del vettore senza tutti quelli fuffa..
                        Else
                            'il comando e' pendown , quindi non aggiungo nulla
                            ind = -1
                        End If

                    End If
                Else
                    ' Pen-selects are copied without resetting ind, so pen-ups on both sides of a
                    ' selection still merge into the earlier slot.
                    Base.Add(Vector(i))
                End If

            End With
        Next
        'pulisco il vettore da eventuali penup residui alla fine del tracciato
        If Base(Base.Count - 1).TipoComando = DS4components.Comando.ComandiPLT.PenUp Then
            With Base(Base.Count - 1)
                ' Only a final pen-up to (0, 0) is dropped, so a closing return to the origin does
                ' not widen the extents.
                If .Punto.x = 0 And Base(Base.Count - 1).Punto.y = 0 Then
                    Base.RemoveAt(Base.Count - 1)
                End If
            End With

        End If
        ' Extents start at opposite limits so the first point sets both minimum and maximum.
        Dim MinX, MaxX, MinY, MaxY As Double
        ' Pen selections are skipped.
        MinX = Double.MaxValue
        MinY = Double.MaxValue
        MaxX = Double.MinValue
        MaxY = Double.MinValue
        'calcolo del centro:
        For i = 0 To Base.Count - 1
            If Not Base(i).TipoComando = DS4components.Comando.ComandiPLT.SelectPen Then
                X = Base(i).Punto.x
                Y = Base(i).Punto.y
                If X < MinX Then
                    MinX = X
                End If
                If X > MaxX Then
                    MaxX = X
                End If

                If Y < MinY Then
                    MinY = Y
                End If
                If Y > MaxY Then
                    MaxY = Y
                End If
            End If
        Next
        ' Midpoint of the extents; example X from 10 to 30 gives cX 20.
        cX = ((MaxX - MinX) / 2) + MinX
        cY = ((MaxY - MinY) / 2) + MinY
        ' l2 holds copies moved by the centre, so with the example above X now runs from -10 to
        ' 10.
        Dim l2 As New List(Of DS4components.Comando)

        For i = 0 To Base.Count - 1
            If Not Base(i).TipoComando = DS4components.Comando.ComandiPLT.SelectPen Then
                tmp = New DS4components.Comando
                tmp.Punto = CType(Base(i).Punto, DS4components.DS4pointDouble)
                tmp.Punto.x = tmp.Punto.x - cX
                tmp.Punto.y = tmp.Punto.y - cY
                tmp.TipoComando = Base(i).TipoComando
                l2.Add(tmp)
            Else
                l2.Add(Base(i))
            End If
        Next

        'Ora che ho il vettore centrato in 0 smisuro Larghezza e Altezza
        MinX = Double.MaxValue
        ' The extents are measured again on the centred copies; the width and height match the
        ' first measurement.
        MinY = Double.MaxValue
        MaxX = Double.MinValue
        MaxY = Double.MinValue
        'calcolo del centro:
        For i = 0 To l2.Count - 1
            If Not l2(i).TipoComando = DS4components.Comando.ComandiPLT.SelectPen Then
                X = l2(i).Punto.x
                Y = l2(i).Punto.y
                If X < MinX Then
                    MinX = X
                End If
                If X > MaxX Then
                    MaxX = X
                End If

                If Y < MinY Then
                    MinY = Y
                End If
                If Y > MaxY Then
                    MaxY = Y
                End If
            End If
        Next
        ' The lock is off while both sides are set and turned on after, so the loaded proportions
        ' are then kept.
        BloccaProporzioni = False
        Altezza(UnitaMisura.Millimetri) = MaxY - MinY
        Larghezza(UnitaMisura.Millimetri) = MaxX - MinX
        ' Stored with height first, like Dimensione; Execute and calcolaDraw divide by these
        ' values to scale.
        _dimensioneIniziale = New DS4components.DimensioneObj(MaxY - MinY, MaxX - MinX)
        BloccaProporzioni = True
        'creo l'array delle penne
        ReDim _Penne(PenneUsate.Length - 1)
        ' One default pen per distinct pen number, in the order first selected; this replaces any
        ' earlier pen array.
        For i = 0 To _Penne.Length - 1
            _Penne(i) = New DS4components.DS4Penna(PenneUsate(i), TipoOggetto.Vettoriale, _laser)
        Next

        Vector = Nothing
        Base = Nothing
        PenneUsate = Nothing
        commands = Nothing
        Items = Nothing

        ' The centred list becomes _vect in both constructors.
        Return l2
    End Function


#End Region

End Class
