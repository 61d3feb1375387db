' Models a grayscale image that a laser marks row by row. Pixels come from a GDI+ bitmap held in
' memory (Standard) or from an 8-bit uncompressed BMP that the nested BMPdecoder reads one row at
' a time (LoadOnStream). Each gray level from 0 to 255 indexes a pen whose Abilitata and Potenza
' decide whether a pixel fires and how strongly. All geometry derives from _posizione, the centre
' in millimetres, and _Info, the pixel counts and millimetre pitch, and points are rotated about
' the centre by Rotazione. Execute configures the laser and then, for each repetition and each
' row, emits unpowered run-in points followed by one powered point per pixel.
Imports DS4Core.globali
Imports DS4Core.DS4elab
Imports DS4Core.DS4components
Imports System.Xml
Imports System.IO

Partial Public Class DS4Raster
    Inherits DS4obj

    ''' <summary>
    ''' Standard decodes the whole file into _Image through GDI+ and also builds a preview.
    ''' LoadOnStream keeps the file open in a BMPdecoder and reads pixel rows on demand, with no
    ''' preview and no rescaling.
    ''' </summary>
    Public Enum DS4TipoRaster
        Standard
        LoadOnStream
    End Enum

    ''' <summary>
    ''' Only a horizontal direction exists, and the marking methods below always scan rows from left
    ''' to right.
    ''' </summary>
    Public Enum DS4DirezioneRaster
        Orizzontale
    End Enum

    ''' <summary>
    ''' Chooses the source that MyGetPixel reads: _Image for Standard, _BMPstream otherwise. Several
    ''' methods branch on it.
    ''' </summary>
    Private _TipoRaster As DS4TipoRaster
    ''' <summary>
    ''' Working bitmap sampled during marking. _Riscala replaces it with a fresh load of the file
    ''' each time it runs.
    ''' </summary>
    Private _Image As Bitmap
    ''' <summary>
    ''' 300 by 300 preview drawn by Draw. It is kept apart from _Image, so inverting colours changes
    ''' only the preview.
    ''' </summary>
    Private _ViewImage As Bitmap
    ''' <summary>
    ''' Pixel counts and pitch in millimetres per pixel. Width and height are counts times pitch,
    ''' and every marked point is offset from the top-left by column and row times pitch.
    ''' </summary>
    Private _Info As ImageInfo
    Private _BMPstream As BMPdecoder
    ''' <summary>
    ''' Multiplied by 255 to give the sample count that is passed to InitJumpAndFireList and used by
    ''' TM. For example, 60 gives 15300.
    ''' </summary>
    Private _EsposizioneMin As Integer
    Private _Precisione As Integer
    ''' <summary>
    ''' Number of unpowered run-in points placed to the left of each marked run.
    ''' </summary>
    Private _PixelAcc As Integer
    ''' <summary>
    ''' When set, runs of pixels whose pen is disabled are skipped instead of traversed.
    ''' </summary>
    Private _SaltaBianchi As Boolean
    ''' <summary>
    ''' When false, gray values are flipped to 255 minus the value before they index the pens, so
    ''' black selects pen 255.
    ''' </summary>
    Private _InvertiColori As Boolean
    ''' <summary>
    ''' When set, every row is placed on the object's horizontal centre line instead of stepping
    ''' down by the vertical pitch.
    ''' </summary>
    Private _BloccaAsse As Boolean
    Private _DirezioneRaster As DS4DirezioneRaster

    ''' <summary>
    ''' Loads the file through the chosen source and fills _Info, the default exposure and
    ''' precision, and a full 256-pen table. If the file does not exist, nothing beyond the base
    ''' object is set and no exception is raised. Any failure during loading releases what was built
    ''' and rethrows.
    ''' </summary>
    Public Sub New(ByRef Laser As DS4Core, ByVal nome As String, ByVal PathFile As String, ByVal Tipo As DS4TipoRaster)
        MyBase.New(Laser, nome, TipoOggetto.Raster)
        Try
            If My.Computer.FileSystem.FileExists(PathFile) Then
                _TipoRaster = Tipo
                ' For Standard, _Info is built from the loaded bitmap. CreaDrawImage then reloads
                ' _Image from the file as a side effect of _Riscala.
                If Tipo = DS4TipoRaster.Standard Then
                    _Image = LoadImageFromStream(PathFile)
                    _Info = New ImageInfo(_Image)
                    CreaDrawImage(PathFile)
                Else
                    ' The decoder accepts only an uncompressed 8-bit BMP, so _Info here takes its
                    ' counts and pitch from the header.
                    _BMPstream = New BMPdecoder(PathFile)
                    _Info = New ImageInfo(_BMPstream.PixelOrizzontali, _BMPstream.PixelVerticali, _BMPstream.DistanzaOrizzontale, _BMPstream.DistanzaVerticale)
                End If
                _posizione = New DS4pointDouble
                _PathFile = PathFile
                _EsposizioneMin = 60
                _Precisione = 0
                _PixelAcc = _laser.DefaultPixelAcc
                _Icona = globali.GetFileIcon(PathFile)

                ' One pen per gray level, so any value MyGetPixel can return for an 8-bit sample
                ' is a valid index.
                _Penne = New DS4Penna(0 To 255) {}
                For i As Integer = 0 To 255
                    _Penne(i) = New DS4Penna(i, TipoOggetto.Raster, _laser)
                    ' The exposure cancels out, leaving i / 255 * 100. Pen 0 gets 0, pen 128 about
                    ' 50.2, and pen 255 gets 100.
                    _Penne(i).Potenza = ((i * _EsposizioneMin) / (_EsposizioneMin * 255)) * 100
                Next
            End If
        Catch ex As Exception
            Me.Dispose()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds a raster from the children of an Oggetto element and stops at its end tag. Element
    ''' order matters: TipoRaster must come before PathFile, because PathFile chooses how the file
    ''' is opened. Distx, Disty, PixelX and PixelY must come before BloccaProporzioni, where the
    ''' image is resized and _Info is created. Text becomes numbers and booleans through Visual
    ''' Basic's implicit conversions, which follow the current culture, as ToString does in ToXML.
    ''' </summary>
    Public Sub New(ByRef Laser As DS4Core, ByVal Nome As String, ByRef reader As XmlReader)
        MyBase.New(Laser, Nome, TipoOggetto.Raster)

        Dim DistancexInverse As Double
        Dim DistanceyInverse As Double
        Dim pixelx As Integer
        Dim pixely As Integer

        Try
        reader.Read()
        ' Each simple case reads to its text node, takes the value, then reads onto the end tag.
        ' The shared Read at the bottom of the loop then steps past that tag. Whitespace and other
        ' nodes fall through both Selects and are skipped by the same Read.
        While Not (reader.NodeType = XmlNodeType.EndElement And reader.Name = "Oggetto")
            Select Case reader.NodeType
                Case XmlNodeType.Element
                    Select Case reader.Name
                        Case "TipoRaster"
                            reader.Read()
                            _TipoRaster = [Enum].Parse(GetType(DS4TipoRaster), reader.Value)
                        Case "PathFile"
                            reader.Read()
                            _PathFile = reader.Value
                            If _TipoRaster = DS4TipoRaster.Standard Then
                                _Image = LoadImageFromStream(_PathFile)
                                CreaDrawImage(_PathFile)
                            Else
                                _BMPstream = New BMPdecoder(_PathFile)
                            End If
                            _Icona = globali.GetFileIcon(_PathFile)
                            reader.Read()
                        Case "Posizione"
                            _posizione = New DS4pointDouble
                            ' Loops until the Posizione end tag. X, Y and Z may appear in any
                            ' order, and each is followed by a Read onto its end tag.
                            While Not (reader.NodeType = XmlNodeType.EndElement And reader.Name = "Posizione")
                                reader.Read()
                                If reader.NodeType = XmlNodeType.Element Then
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
                                    reader.Read()
                                End If
                            End While
                        Case "Dimensione"
                            While Not (reader.NodeType = XmlNodeType.EndElement And reader.Name = "Dimensione")
                                reader.Read()
                                If reader.NodeType = XmlNodeType.Element Then
                                    Select Case reader.Name
                                        Case "Distx"
                                            reader.Read()
                                            DistancexInverse = reader.Value
                                        Case "Disty"
                                            reader.Read()
                                            DistanceyInverse = reader.Value
                                        Case "PixelX"
                                            reader.Read()
                                            pixelx = reader.Value
                                        Case "PixelY"
                                            reader.Read()
                                            pixely = reader.Value
                                        Case "BloccaProporzioni"
                                            reader.Read()
                                            ' When the saved pixel counts differ from the file's,
                                            ' the bitmap is rebuilt from the file at the saved
                                            ' size. _Riscala has already replaced _Image with a
                                            ' fresh full-size load, and that load is what gets
                                            ' disposed here.
                                            If _TipoRaster = DS4TipoRaster.Standard AndAlso ((Not pixelx = _Image.Width) Or Not pixely = _Image.Height) Then
                                                Dim Riscalata As Bitmap = _Riscala(_PathFile, pixelx, pixely, DistancexInverse, DistanceyInverse, System.Drawing.Drawing2D.InterpolationMode.Bilinear)
                                                _Image.Dispose()
                                                _Image = Riscalata
                                            End If
                                            ' For both source types, the saved counts and pitch
                                            ' become the geometry, not the file's own values.
                                            _Info = New ImageInfo(pixelx, pixely, DistancexInverse, DistanceyInverse)
                                            _Info.BloccaProporzioni = reader.Value
                                    End Select
                                    reader.Read()
                                End If
                            End While
                        Case "Rotazione"
                            reader.Read()
                            _Rotazione = reader.Value
                            reader.Read()
                        Case "Ripetizioni"
                            reader.Read()
                            _Ripetizioni = reader.Value
                            reader.Read()
                        Case "Esposizione"
                            reader.Read()
                            _EsposizioneMin = reader.Value
                            reader.Read()
                        Case "PixelAcc"
                            reader.Read()
                            _PixelAcc = reader.Value
                            reader.Read()
                        Case "Precisione"
                            reader.Read()
                            _Precisione = reader.Value
                            reader.Read()
                        Case "SaltaBianchi"
                            reader.Read()
                            _SaltaBianchi = reader.Value
                            reader.Read()
                        Case "InvertiColori"
                            reader.Read()
                            _InvertiColori = reader.Value
                            reader.Read()
                        Case "BloccaAsse"
                            reader.Read()
                            _BloccaAsse = reader.Value
                            reader.Read()
                        Case "Penne"
                            ' ToXML writes the pen count, so subtracting one gives the highest
                            ' index. Counts from 1 to 256 are accepted.
                            Dim numpenne As Integer = reader("NumeroPenne") - 1
                            If numpenne < 0 OrElse numpenne > 255 Then
                                Throw New XmlException("Numero penne non valido: " & (numpenne + 1).ToString)
                            End If
                            _Penne = New DS4Penna(0 To numpenne) {}
                            Dim numeropenna As Integer
                            reader.Read()
                            ' Each pass handles one Penna element. The Numero attribute picks the
                            ' slot, the children are read until the Penna end tag, and a final
                            ' Read moves to the next Penna or to the Penne end tag. Slots with no
                            ' Penna element stay Nothing.
                            While Not (reader.NodeType = XmlNodeType.EndElement And reader.Name = "Penne")
                                numeropenna = reader("Numero")
                                If numeropenna < 0 OrElse numeropenna > numpenne Then
                                    Throw New XmlException("Numero penna non valido: " & numeropenna.ToString)
                                End If
                                _Penne(numeropenna) = New DS4Penna(numeropenna, TipoOggetto.Raster, _laser)
                                While Not (reader.NodeType = XmlNodeType.EndElement And reader.Name = "Penna")
                                    reader.Read()
                                    If reader.NodeType = XmlNodeType.Element Then
                                        Select Case reader.Name
                                            Case "Abilitata"
                                                reader.Read()
                                                _Penne(numeropenna).Abilitata = reader.Value
                                            Case "Potenza"
                                                reader.Read()
                                                _Penne(numeropenna).Potenza = reader.Value
                                        End Select
                                        reader.Read()
                                    End If
                                End While
                                reader.Read()
                            End While
                    End Select
            End Select
            reader.Read()
        End While
        Catch ex As Exception
            ' As in the other constructor, the image, the preview and the file are released.
            Me.Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Releases the full bitmap, the preview and the decoder's file, resets the remaining fields to
    ''' their defaults and calls the base Dispose. Both constructors also call it on failure, when
    ''' some of these objects may still be Nothing, so each is checked before disposal.
    ''' </summary>
    Public Overrides Sub Dispose()
        If Not IsNothing(_Image) Then
            _Image.Dispose()
        End If
        _Image = Nothing
        If Not IsNothing(_ViewImage) Then
            _ViewImage.Dispose()
        End If
        _ViewImage = Nothing
        If Not IsNothing(_BMPstream) Then
            _BMPstream.Dispose()
        End If
        _PathFile = Nothing
        _Image = Nothing
        _ViewImage = Nothing
        _Info = Nothing
        _SaltaBianchi = Nothing
        _EsposizioneMin = Nothing
        _Precisione = Nothing
        _PixelAcc = Nothing
        _InvertiColori = Nothing
        _BloccaAsse = Nothing
        _DirezioneRaster = Nothing
        MyBase.Dispose()
        ' Forcing a collection makes the runtime reclaim the released bitmaps right away instead
        ' of at its own pace.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Writes one Oggetto element in the order the XML constructor expects: TipoRaster before
    ''' PathFile, and the four dimension values before BloccaProporzioni. Numbers go through
    ''' ToString, which follows the current culture, the same culture the reader's implicit
    ''' conversions use.
    ''' </summary>
    Public Overrides Sub ToXML(ByRef writer As XmlWriter)
        writer.WriteStartElement("Oggetto")
        writer.WriteAttributeString("Nome", _Nome)
        writer.WriteAttributeString("Tipo", Tipo.ToString)

        writer.WriteElementString("TipoRaster", _TipoRaster.ToString)
        writer.WriteElementString("PathFile", PathFile)

        writer.WriteStartElement("Posizione")
        ' The position is always stored as the centre in millimetres, whatever unit the caller
        ' works in.
        writer.WriteElementString("X", Me.X(UnitaMisura.Millimetri, TipoCentro.CentroOggetto).ToString)
        writer.WriteElementString("Y", Me.Y(UnitaMisura.Millimetri, TipoCentro.CentroOggetto).ToString)
        writer.WriteElementString("Z", Me.Z(UnitaMisura.Millimetri, TipoCentro.CentroOggetto).ToString)
        writer.WriteEndElement()

        writer.WriteStartElement("Dimensione")
        writer.WriteElementString("Distx", _Info.DistanzaOrizzontale.ToString)
        writer.WriteElementString("Disty", _Info.DistanzaVerticale.ToString)
        writer.WriteElementString("PixelX", _Info.PixelOrizzontali.ToString)
        writer.WriteElementString("PixelY", _Info.PixelVerticali.ToString)
        writer.WriteElementString("BloccaProporzioni", _Info.BloccaProporzioni.ToString)
        writer.WriteEndElement()

        writer.WriteElementString("Rotazione", _Rotazione.ToString)
        writer.WriteElementString("Ripetizioni", _Ripetizioni.ToString)
        writer.WriteElementString("Esposizione", _EsposizioneMin.ToString)
        writer.WriteElementString("PixelAcc", _PixelAcc.ToString)
        writer.WriteElementString("Precisione", _Precisione.ToString)
        writer.WriteElementString("SaltaBianchi", _SaltaBianchi.ToString)
        writer.WriteElementString("InvertiColori", _InvertiColori.ToString)
        writer.WriteElementString("BloccaAsse", _BloccaAsse.ToString)

        writer.WriteStartElement("Penne")
        ' The count is written, not the highest index; the reader subtracts one.
        writer.WriteAttributeString("NumeroPenne", _Penne.Length.ToString)
        For i = 0 To _Penne.Length - 1
            writer.WriteStartElement("Penna")
            writer.WriteAttributeString("Numero", _Penne(i).Numero)

            writer.WriteElementString("Abilitata", _Penne(i).Abilitata.ToString)
            writer.WriteElementString("Potenza", _Penne(i).Potenza.ToString)
            writer.WriteEndElement()
        Next
        writer.WriteEndElement()
        writer.WriteEndElement() 'Chiusura tag oggetto
    End Sub

#Region "Metodi"
    ''' <summary>
    ''' Loads the laser's default timing, speeds and delays for raster work. Polygon and variable
    ''' jump delays and the laser on and off delays are set to zero. Execute calls it first, so
    ''' every later list command runs under these values.
    ''' </summary>
    Private Sub InitParamRaster()
        With _laser
            .LaserTiming(_laser.DefaultLaserTick)
            .LaserStandby(1, _laser.DutyPreionizzazione, _laser.PeriodoPreionizzazione)
            .LaserPulse(1, 0, _laser.PeriodoPreionizzazione)

            .JumpSpeed(_laser.DefaultVelocitaJump)
            .MarkSpeed(_laser.DefaultVelocitaMark)
            .JumpDelay(_laser.DefaultRitardoRitornoAcapo)
            .MarkDelay(_laser.DefaultMDelay)

            .VariJumpDelay(0, 0, UnitaMisura.Millimetri)
            .PolygonDelay(0)
            .VariPolyDelayFlag(False)

            .PipelineDelay(_laser.DefaultPipelineDelay)
            .LaserOnDelay(0)
            .LaserOffDelay(0)

            .LaserFPK(_laser.DefaultFPKposition, _laser.DefaultFPKDuration)
            .LaserEnableDelay(_laser.DefaultLaserEnableDelay)
            .LaserEnableTimeout(_laser.DefaultLaserEnableTimeout)
            .LaserModDelay(_laser.DefaultLaserModDelay)

        End With
    End Sub

    ''' <summary>
    ''' Runs the raster job: laser parameters first, then the list setup, then Ripetizioni passes
    ''' over the whole image. Each pass chooses between marking every pixel and skipping disabled
    ''' runs.
    ''' </summary>
    Public Overrides Sub Execute()
        InitParamRaster()
        Dim campioni As Integer = EsposizioneMinima * 255
        ' Sets up list 1 with the sample count, Precisione and the horizontal pitch converted to
        ' bits. With EsposizioneMinima at 60 and Precisione at 0, this passes 15300 and 0.
        _laser.InitJumpAndFireList(1, campioni, Precisione, _laser.mm2bitXY(_Info.DistanzaOrizzontale))
        ' Standby duty drops to 0 while marking and is restored to the preionization duty after
        ' the last repetition.
        _laser.LaserStandby(1, 0, _laser.PeriodoPreionizzazione)
        ' With Ripetizioni at 0 or below, no row is marked, but the parameter and standby commands
        ' are still sent.
        For i As Integer = 1 To _Ripetizioni
            If Not _SaltaBianchi Then
                EseguiModoNEW()
            Else
                EseguiSaltaBianchiNew()
            End If
        Next
        _laser.LaserStandby(1, _laser.DutyPreionizzazione, _laser.PeriodoPreionizzazione)
    End Sub

    ''' <summary>
    ''' Marks every pixel of every row. Each row gets a full run-in of _PixelAcc points that starts
    ''' at column minus _PixelAcc, with a jump to its first point, then EseguiRasterLine from column
    ''' 0 to the row end. SaltaBianchi is false on this path, so the line never stops early.
    ''' </summary>
    Private Sub EseguiModoNEW()
        With _laser
            Dim LaserStart As New DS4pointDouble(X(UnitaMisura.Millimetri, TipoCentro.TopLeft), Y(UnitaMisura.Millimetri, TipoCentro.TopLeft))
            Dim j As Integer


            For j = 0 To _Info.PixelVerticali - 1
                EseguiAccelerazione(LaserStart, 0, j, _PixelAcc, True)
                EseguiRasterLine(LaserStart, 0, j)
            Next
        End With
    End Sub

    ''' <summary>
    ''' Marks only runs of enabled pens, row by row, and the first run in a row gets a full run-in
    ''' with a jump. Later runs depend on the blank gap before them. A gap shorter than _PixelAcc
    ''' gets a run-in over the gap's own columns with no jump; a longer gap gets a full jump and
    ''' run-in. With _PixelAcc at 10, a 4-pixel gap gives 4 run-in points, and a 15-pixel gap jumps
    ''' to column i minus 10 and gives 10.
    ''' </summary>
    Private Sub EseguiSaltaBianchiNew()
        Dim LaserStart As New DS4pointDouble(X(UnitaMisura.Millimetri, TipoCentro.TopLeft), Y(UnitaMisura.Millimetri, TipoCentro.TopLeft))

        Dim PixelGrey As Integer
        Dim Bianco As Boolean
        Dim pixeliBianchi As Integer
        For j As Integer = 0 To Altezza(UnitaMisura.Pixels) - 1
            pixeliBianchi = 0
            Bianco = True
            For i As Integer = 0 To Larghezza(UnitaMisura.Pixels) - 1
                If _TipoRaster = DS4TipoRaster.Standard Then
                    PixelGrey = MyGetPixel(_Image, i, j)
                Else
                    PixelGrey = MyGetPixel(_BMPstream, i, j)
                End If
                If Not _InvertiColori Then
                    PixelGrey = 255 - PixelGrey
                End If
                If Penna(PixelGrey).Abilitata Then
                    If Bianco Then
                        Bianco = False
                        EseguiAccelerazione(LaserStart, i, j, _PixelAcc, True)
                        pixeliBianchi = 0
                    Else
                        If pixeliBianchi > 0 Then
                            If pixeliBianchi < _PixelAcc Then
                                EseguiAccelerazione(LaserStart, i, j, pixeliBianchi, False)
                            Else
                                EseguiAccelerazione(LaserStart, i, j, _PixelAcc, True)
                            End If
                            pixeliBianchi = 0
                        End If
                    End If
                    ' i is passed by reference, so on return it holds either the column of the
                    ' disabled pixel that ended the run or the row width. Next then moves past
                    ' that column, which is therefore not counted in pixeliBianchi.
                    EseguiRasterLine(LaserStart, i, j)
                Else
                    pixeliBianchi += 1
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Places nPixAcc unpowered run-in points on row i_Y, at columns i_X minus nPixAcc through i_X
    ''' minus 1, so the last one sits one pitch before the first marked pixel. The run-in is sent as
    ''' its own jump-and-fire list; standby is at the preionization duty during it and returns to 0
    ''' afterwards. With nPixAcc at 0, no list is built, and the method only jumps to the pixel
    ''' itself when Salta is set.
    ''' </summary>
    Private Sub EseguiAccelerazione(ByVal inizio As DS4pointDouble, ByVal i_X As Integer, ByVal i_Y As Integer, ByVal nPixAcc As Integer, ByVal Salta As Boolean)
        Dim pAD As DS4pointDouble
        pAD = Nothing
        If nPixAcc > 0 Then
            With _laser
                .LaserStandby(1, _laser.DutyPreionizzazione, _laser.PeriodoPreionizzazione)
                For i As Integer = i_X - nPixAcc To i_X - 1
                    If Not BloccaAsse Then
                        ' Y grows upward, so row i_Y lies i_Y vertical pitches below the top-left.
                        ' The point is then rotated about the centre by Rotazione.
                        pAD = RuotaPunto(New DS4pointDouble(inizio.X + _Info.DistanzaOrizzontale * i, inizio.Y - _Info.DistanzaVerticale * i_Y), Centro(UnitaMisura.Millimetri), Rotazione)
                    Else
                        pAD = RuotaPunto(New DS4pointDouble(inizio.X + _Info.DistanzaOrizzontale * i, Y(UnitaMisura.Millimetri, TipoCentro.CentroOggetto)), Centro(UnitaMisura.Millimetri), Rotazione)
                    End If
                    ' Only the first run-in point makes the optional jump and opens the list; the
                    ' others are appended.
                    If i = i_X - nPixAcc Then
                        If Salta Then
                            .JumpAbs(pAD.X, pAD.Y, 0, UnitaMisura.Millimetri)
                        End If
                        .StartJumpAndFireList()
                    End If
                    ' Run-in points carry power 0.
                    .AddPtJumpAndFireList(pAD.X, pAD.Y, 0, 0, UnitaMisura.Millimetri)
                Next
                .EndJumpAndFireList()
                .LaserStandby(1, 0, _laser.PeriodoPreionizzazione)
            End With
        Else
            If Not BloccaAsse Then
                pAD = RuotaPunto(New DS4pointDouble(inizio.X + _Info.DistanzaOrizzontale * i_X, inizio.Y - _Info.DistanzaVerticale * i_Y), Centro(UnitaMisura.Millimetri), Rotazione)
            Else
                pAD = RuotaPunto(New DS4pointDouble(inizio.X + _Info.DistanzaOrizzontale * i_X, Y(UnitaMisura.Millimetri, TipoCentro.CentroOggetto)), Centro(UnitaMisura.Millimetri), Rotazione)
            End If
            If Salta Then
                _laser.JumpAbs(pAD.X, pAD.Y, 0, UnitaMisura.Millimetri)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends one powered point per pixel, from column i_X onward along row i_Y, each with its
    ''' pen's Potenza, and closes the list at the row end. With SaltaBianchi set, it also closes at
    ''' the first disabled pen. i_X is ByRef and is left on the column where the line stopped, which
    ''' EseguiSaltaBianchiNew relies on.
    ''' </summary>
    Private Sub EseguiRasterLine(ByVal inizio As DS4pointDouble, ByRef i_X As Integer, ByVal i_Y As Integer)
        Dim cont As Boolean
        Dim PixelGrey As Integer
        Dim p As DS4pointDouble = Nothing
        cont = True
        With _laser
            .StartJumpAndFireList()
            While cont
                If i_X < _Info.PixelOrizzontali Then
                    If _TipoRaster = DS4TipoRaster.Standard Then
                        PixelGrey = MyGetPixel(_Image, i_X, i_Y)
                    Else
                        PixelGrey = MyGetPixel(_BMPstream, i_X, i_Y)
                    End If
                Else
                    .EndJumpAndFireList()
                    cont = False
                    Exit While
                End If
                ' Uses the same inversion as EseguiSaltaBianchiNew, so both pick the same pen for
                ' a given pixel.
                If Not InvertiColori Then
                    PixelGrey = 255 - PixelGrey
                End If
                If Not BloccaAsse Then
                    p = RuotaPunto(New DS4pointDouble(inizio.X + i_X * _Info.DistanzaOrizzontale, inizio.Y - _Info.DistanzaVerticale * i_Y), Centro(UnitaMisura.Millimetri), Rotazione)
                Else
                    p = RuotaPunto(New DS4pointDouble(inizio.X + _Info.DistanzaOrizzontale * i_X, Y(UnitaMisura.Millimetri, TipoCentro.CentroOggetto)), Centro(UnitaMisura.Millimetri), Rotazione)
                End If
                If SaltaBianchi Then
                    If Penna(PixelGrey).Abilitata = True Then
                        .AddPtJumpAndFireList(p.X, p.Y, 0, _Penne(PixelGrey).Potenza, UnitaMisura.Millimetri)
                        i_X += 1
                    Else
                        .EndJumpAndFireList()
                        cont = False
                    End If
                Else
                    ' Without SaltaBianchi, Abilitata is not consulted, and every pixel is sent
                    ' with its pen's power.
                    .AddPtJumpAndFireList(p.X, p.Y, 0, _Penne(PixelGrey).Potenza, UnitaMisura.Millimetri)
                    i_X += 1
                End If
            End While
        End With
    End Sub

    ''' <summary>
    ''' Traces the outline by jumping at the outline speed through the four rotated corners from
    ''' Angoli, then closes the packet. With BloccaAsse, the corners collapse onto the two ends of
    ''' the centre line.
    ''' </summary>
    Public Overrides Sub Ingombro()
        With _laser

            .JumpSpeed(_laser.DefaultVelocitaIngombro)

            Dim Angolo_() As DS4pointDouble = Nothing
            Angolo_ = Me.Angoli(UnitaMisura.Millimetri, True)
            For i As Integer = 0 To 3
                .JumpAbs(Angolo_(i).X, Angolo_(i).Y, 0, UnitaMisura.Millimetri)
            Next
            .ClosePacchetto()
        End With
    End Sub

    ''' <summary>
    ''' Estimates marking time from the same sample count that Execute uses. tempoestrazione rounds
    ''' (samples + Precisione) / 1000 to one decimal by excess and subtracts 0.1. Each row costs
    ''' that plus 9.4 per run-in and image pixel. The jump between rows spans the diagonal from a
    ''' row's end to the next row's start, counted in laser steps rounded up, plus the return delay.
    ''' For example, exposure 60 and Precisione 0 give 15.2, and 100 pixels with 10 run-in give t1 =
    ''' 24.6 * 110 = 2706 per row.
    ''' </summary>
    Public Overrides Function TM() As Double
        Dim t1 As Double 'tempo accelerazione completa
        Dim tempoestrazione As Double
        Dim tv As Double
        Dim tj As Double 'tempo di JUMP
        Dim nv As Integer
        Dim campione As Integer = EsposizioneMinima * 255
        tempoestrazione = Round((campione + Precisione) / 1000, 1, TipoArrotondamento.Eccesso) - 0.1
        t1 = ((tempoestrazione + 9.4) * (_PixelAcc + _Info.PixelOrizzontali))
        tv = Math.Sqrt(((_Info.DistanzaOrizzontale * (_Info.PixelOrizzontali + _PixelAcc - 1)) ^ 2) + (_Info.DistanzaVerticale ^ 2))
        tv = _laser.mm2bitXY(tv)
        'Cerco n ticks per raggiungere velocità costante
        nv = RoundInt(tv / (_laser.DefaultVelocitaJump.StepSize), TipoArrotondamento.Eccesso)
        tj = _laser.DefaultVelocitaJump.StepTime * nv + _laser.DefaultRitardoRitornoAcapo 'tempo di JUMP
        TM = (t1 * _Info.PixelVerticali + tj * (_Info.PixelVerticali - 1)) / 1000000
    End Function

#Region "Definizione Elemento"
    ''' <summary>
    ''' Height is rows times vertical pitch. The setter keeps the pixel count and changes only the
    ''' pitch, so 100 rows set to 25 mm give 0.25 mm per row. Values at or below zero are ignored,
    ''' and Pixels cannot be set. As the default property, it lets callers write obj(unit) for the
    ''' height.
    ''' </summary>
    Default Public Overrides Property Altezza(ByVal unita As globali.UnitaMisura) As Double
        Get
            Dim Pixel As Integer = _Info.PixelVerticali
            Select Case unita
                Case UnitaMisura.Bits
                    Return _laser.mm2bitXY(Pixel * _Info.DistanzaVerticale)
                Case UnitaMisura.Millimetri
                    Return Pixel * _Info.DistanzaVerticale
                Case UnitaMisura.Pixels
                    Return Pixel
            End Select
        End Get
        Set(ByVal value As Double)
            If value > 0 Then
                Dim Pixel As Integer = _Info.PixelVerticali
                Select Case unita
                    Case UnitaMisura.Bits
                        _Info.DistanzaVerticale = _laser.bit2mmXY(value) / Pixel
                    Case UnitaMisura.Millimetri
                        _Info.DistanzaVerticale = value / Pixel
                    Case UnitaMisura.Pixels
                        Throw New Exception("Implementare nuovi pixels")
                End Select
            End If
        End Set
    End Property

    Public Overrides Property BloccaProporzioni() As Boolean
        Get
            Return _Info.BloccaProporzioni
        End Get
        Set(ByVal value As Boolean)
            _Info.BloccaProporzioni = value
        End Set
    End Property

    ''' <summary>
    ''' Width works like Altezza but on the horizontal pitch, and its setter applies whatever value
    ''' it is given.
    ''' </summary>
    Public Overrides Property Larghezza(ByVal unita As globali.UnitaMisura) As Double
        Get
            Dim Pixel As Integer = _Info.PixelOrizzontali
            Select Case unita
                Case UnitaMisura.Bits
                    Return _laser.mm2bitXY(Pixel * _Info.DistanzaOrizzontale)
                Case UnitaMisura.Millimetri
                    Return Pixel * _Info.DistanzaOrizzontale
                Case UnitaMisura.Pixels
                    Return Pixel
            End Select
        End Get
        Set(ByVal value As Double)
            Dim Pixel As Integer = _Info.PixelOrizzontali
            Select Case unita
                Case UnitaMisura.Bits
                    _Info.DistanzaOrizzontale = _laser.bit2mmXY(value) / Pixel
                Case UnitaMisura.Millimetri
                    _Info.DistanzaOrizzontale = value / Pixel
                Case UnitaMisura.Pixels
                    Throw New Exception("Implementare nuovi pixels")
            End Select
        End Set
    End Property

    ''' <summary>
    ''' The setter applies the height first and then the width, each through its own property.
    ''' </summary>
    Public Overrides Property Dimensione(ByVal unita As UnitaMisura) As DimensioneObj
        Get
            Return New DimensioneObj(Altezza(unita), Larghezza(unita))
        End Get
        Set(ByVal value As DimensioneObj)
            'Effettuo setaggio dell'altezza
            Me.Altezza(unita) = value.Altezza
            'Effetto setaggio larghezza
            Me.Larghezza(unita) = value.Larghezza
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the centre or, for TopLeft, the centre minus half the width; a 0 mm
    ''' centre with a 40 mm width gives -20. The setter converts bits to millimetres first and then
    ''' works back to the centre.
    ''' </summary>
    Public Overrides Property X(ByVal unita As globali.UnitaMisura, Optional ByVal tipo As TipoCentro = TipoCentro.CentroOggetto) As Double
        Get
            Dim centro As Double = 0
            Select Case tipo
                Case TipoCentro.CentroOggetto
                    centro = _posizione.X
                Case TipoCentro.TopLeft
                    centro = _posizione.X - (Larghezza(UnitaMisura.Millimetri) / 2)
            End Select
            Select Case unita
                Case UnitaMisura.Bits
                    centro = _laser.mm2bitXY(centro)
                Case UnitaMisura.Millimetri
                Case UnitaMisura.Pixels
                    Throw New Exception("Unità di misura non supportata")
            End Select
            Return centro
        End Get
        Set(ByVal Value As Double)
            Dim v_ As Double = Value
            Select Case unita
                Case UnitaMisura.Bits
                    v_ = _laser.bit2mmXY(v_)
                Case UnitaMisura.Millimetri
                Case UnitaMisura.Pixels
                    Throw New Exception("Unità di misura non supportata")
            End Select
            Select Case tipo
                Case TipoCentro.CentroOggetto
                    _posizione.X = v_
                Case TipoCentro.TopLeft
                    _posizione.X = v_ + (Larghezza(UnitaMisura.Millimetri) / 2)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Y grows upward, so the top edge is the centre plus half the height: a 0 mm centre with a 20
    ''' mm height gives TopLeft 10. The setter subtracts half the height to recover the centre.
    ''' </summary>
    Public Overrides Property Y(ByVal unita As globali.UnitaMisura, Optional ByVal tipo As TipoCentro = TipoCentro.CentroOggetto) As Double
        Get
            Dim centro As Double = 0
            Select Case tipo
                Case TipoCentro.CentroOggetto
                    centro = _posizione.Y
                Case TipoCentro.TopLeft
                    centro = _posizione.Y + (Altezza(UnitaMisura.Millimetri) / 2)
            End Select
            Select Case unita
                Case UnitaMisura.Bits
                    centro = _laser.mm2bitXY(centro)
                Case UnitaMisura.Millimetri
                Case UnitaMisura.Pixels
                    Throw New Exception("Unità di misura non supportata")
            End Select
            Return centro
        End Get
        Set(ByVal value As Double)
            Dim v_ As Double = value
            Select Case unita
                Case UnitaMisura.Bits
                    v_ = _laser.bit2mmXY(v_)
                Case UnitaMisura.Millimetri
                Case UnitaMisura.Pixels
                    Throw New Exception("Unità di misura non supportata")
            End Select
            Select Case tipo
                Case TipoCentro.CentroOggetto
                    _posizione.Y = v_
                Case TipoCentro.TopLeft
                    _posizione.Y = v_ - (Altezza(UnitaMisura.Millimetri) / 2)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Z has only a centre value, and TopLeft throws in both the getter and the setter.
    ''' </summary>
    Public Overrides Property Z(ByVal unita As globali.UnitaMisura, Optional ByVal tipo As TipoCentro = TipoCentro.CentroOggetto) As Double
        Get
            Dim centro As Double = 0
            Select Case tipo
                Case TipoCentro.CentroOggetto
                    centro = _posizione.Z
                Case TipoCentro.TopLeft
                    Throw New Exception("Centro non supportato")
            End Select
            Select Case unita
                Case UnitaMisura.Bits
                    centro = _laser.mm2bitXY(centro)
                Case UnitaMisura.Millimetri
                Case UnitaMisura.Pixels
                    Throw New Exception("Unità di misura non supportata")
            End Select
            Return centro
        End Get
        Set(ByVal value As Double)
            Dim v_ As Double = value
            Select Case unita
                Case UnitaMisura.Bits
                    v_ = _laser.bit2mmXY(v_)
                Case UnitaMisura.Millimetri
                Case UnitaMisura.Pixels
                    Throw New Exception("Unità di misura non supportata")
            End Select
            Select Case tipo
                Case TipoCentro.CentroOggetto
                    _posizione.Z = v_
                Case TipoCentro.TopLeft
                    Throw New Exception("Centro non supportato")
            End Select
        End Set
    End Property

    ''' <summary>
    ''' All three coordinates are taken as centres in the given unit.
    ''' </summary>
    Public Overrides Property Posizione(ByVal unita As UnitaMisura) As DS4pointDouble
        Get
            Return New DS4pointDouble(Me.X(unita), Me.Y(unita), Me.Z(unita))
        End Get
        Set(ByVal value As DS4pointDouble)
            Me.X(unita) = value.X
            Me.Y(unita) = value.Y
            Me.Z(unita) = value.Z
        End Set
    End Property

    ''' <summary>
    ''' Rotation pivot for every point this class emits; Z is left out.
    ''' </summary>
    Public Overrides ReadOnly Property Centro(ByVal unita As globali.UnitaMisura) As DS4pointDouble
        Get
            Return New DS4pointDouble(Me.X(unita), Me.Y(unita))
        End Get
    End Property

    ''' <summary>
    ''' Returns the corners clockwise from the top-left: top-left, top-right, bottom-right,
    ''' bottom-left. They are rotated about the centre when Ruota is set and Rotazione is not 0.
    ''' With BloccaAsse, the rectangle collapses onto the centre line, and the last two corners
    ''' repeat the first two in reverse order.
    ''' </summary>
    Public Overrides Function Angoli(ByVal unita As globali.UnitaMisura, Optional ByVal Ruota As Boolean = True) As DS4pointDouble()
        Dim PosInizialeX As Double = Me.X(unita, TipoCentro.TopLeft)
        Dim PosInizialeY As Double = Me.Y(unita, TipoCentro.TopLeft)
        Dim larg As Double = Me.Larghezza(unita)

        Dim Altez As Double = Me.Altezza(unita)
        Dim Punti(0 To 3) As DS4pointDouble
        'Angoli
        If Not _BloccaAsse Then
            Punti(0) = New DS4pointDouble(PosInizialeX, PosInizialeY) 'Aniziale
            Punti(1) = New DS4pointDouble(PosInizialeX + larg, PosInizialeY) 'aF2
            Punti(2) = New DS4pointDouble(PosInizialeX + larg, PosInizialeY - Altez) 'ap2
            Punti(3) = New DS4pointDouble(PosInizialeX, PosInizialeY - Altez) 'ap1
        Else
            Punti(0) = New DS4pointDouble(PosInizialeX, Me.Y(unita, TipoCentro.CentroOggetto))
            Punti(1) = New DS4pointDouble(PosInizialeX + larg, Me.Y(unita, TipoCentro.CentroOggetto))

            Punti(2) = New DS4pointDouble(Punti(1).X, Punti(1).Y)
            Punti(3) = New DS4pointDouble(Punti(0).X, Punti(0).Y)
        End If
        'Se ruota, applico la rotazione
        If Ruota And Not Me.Rotazione = 0 Then
            For j As Integer = 0 To 3
                Punti(j) = RuotaPunto(Punti(j), New DS4pointDouble(Me.X(unita, TipoCentro.CentroOggetto), Me.Y(unita, TipoCentro.CentroOggetto)), Me.Rotazione)
            Next
        End If

        Return Punti
    End Function

    ''' <summary>
    ''' Indexed by gray level from 0 to GetPenCount minus 1. Slots not read from XML are Nothing.
    ''' </summary>
    Public Overrides Property Penna(ByVal indicePenna As Integer) As DS4Penna
        Get
            Return _Penne(indicePenna)
        End Get
        Set(ByVal value As DS4Penna)
            _Penne(indicePenna) = value
        End Set
    End Property

    Public Overrides ReadOnly Property GetPenCount() As Integer
        Get
            Return _Penne.Length
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Builds the 300 by 300 preview at a 0.3 mm pitch and makes it partly transparent through
    ''' globali.ImageTrasparent. Because _Riscala reloads _Image from the file, _Image is also
    ''' replaced by a fresh load.
    ''' </summary>
    Private Sub CreaDrawImage(ByVal PathFile As String)
        _ViewImage = Me._Riscala(PathFile, 300, 300, 0.3, 0.3, System.Drawing.Drawing2D.InterpolationMode.Bilinear)
        _ViewImage = globali.ImageTrasparent(_ViewImage, 0.8)
    End Sub

    ''' <summary>
    ''' Only Standard rasters have a preview; LoadOnStream rasters draw nothing. Graphics.DrawImage
    ''' with a point array maps the image's upper-left, upper-right and lower-left corners onto the
    ''' first three points.
    ''' </summary>
    Public Overrides Sub Draw(ByRef e As System.Drawing.Graphics, ByVal Ang() As DS4pointInteger)
        If _TipoRaster = DS4TipoRaster.Standard Then
            e.DrawImage(ViewImg, DS4pointInteger.ToArrayPoint(Ang))
        End If
    End Sub

#End Region

#Region "Proprietà"

    ''' <summary>
    ''' Nothing for LoadOnStream rasters.
    ''' </summary>
    Public ReadOnly Property Img() As Bitmap
        Get
            Return _Image
        End Get
    End Property

    Public ReadOnly Property ViewImg() As Bitmap
        Get
            Return _ViewImage
        End Get
    End Property

    ''' <summary>
    ''' Clamped to at least 1, so the sample count never falls below 255.
    ''' </summary>
    Public Property EsposizioneMinima() As Integer
        Get
            Return _EsposizioneMin
        End Get
        Set(ByVal value As Integer)
            If value < 1 Then value = 1
            _EsposizioneMin = value
        End Set
    End Property

    Public Property Precisione() As Integer
        Get
            Return _Precisione
        End Get
        Set(ByVal value As Integer)
            _Precisione = value
        End Set
    End Property

    Public Property PixelAccelerazione() As Integer
        Get
            Return _PixelAcc
        End Get
        Set(ByVal value As Integer)
            _PixelAcc = value
        End Set
    End Property

    ''' <summary>
    ''' For Standard rasters, changing the value inverts the preview. _Image stays as loaded, and
    ''' the inversion is applied per pixel while marking.
    ''' </summary>
    Public Property InvertiColori() As Boolean
        Get
            Return _InvertiColori
        End Get
        Set(ByVal value As Boolean)
            If _TipoRaster = DS4TipoRaster.Standard AndAlso Not value = _InvertiColori Then
                _ViewImage = InvertiColoriImmmagine(_ViewImage)
            End If
            _InvertiColori = value
        End Set
    End Property

    Public Property SaltaBianchi() As Boolean
        Get
            SaltaBianchi = _SaltaBianchi
        End Get
        Set(ByVal Value As Boolean)
            _SaltaBianchi = Value
        End Set
    End Property

    Public ReadOnly Property DPIx() As Double
        Get
            Return _Info.DPIOrizzontali
        End Get
    End Property

    Public ReadOnly Property DPIy() As Double
        Get
            Return _Info.DPIVerticali
        End Get
    End Property

    ''' <summary>
    ''' Resamples the Standard bitmap to new DPI values while keeping its physical size. Each pixel
    ''' count is the size divided by the pitch for that DPI, rounded to an integer on assignment,
    ''' and the pitches are then recomputed from the counts. For example, a 50 mm width whose DPI
    ''' gives a 0.1 mm pitch yields 500 pixels at 0.1 mm. _Info is rebuilt from the new bitmap with
    ''' BloccaProporzioni kept; with no bitmap, nothing changes and the result is False.
    ''' </summary>
    Public Function Riscala(ByVal DPIx As Double, ByVal DPIy As Double, ByVal Algoritmo As System.Drawing.Drawing2D.InterpolationMode) As Boolean
        Riscala = False
        If Not IsNothing(_Image) Then
            Dim BloccaProp As Boolean
            Dim DistanceX, DistanceY As Double
            Dim PX As Integer = Me.Larghezza(UnitaMisura.Millimetri) / (Costanti.KPollice2mm / DPIx)
            Dim PY As Integer = Me.Altezza(UnitaMisura.Millimetri) / (Costanti.KPollice2mm / DPIy)
            DistanceX = Me.Larghezza(UnitaMisura.Millimetri) / PX
            DistanceY = Me.Altezza(UnitaMisura.Millimetri) / PY
            Dim Riscalata As Bitmap = _Riscala(_PathFile, PX, PY, DistanceX, DistanceY, Algoritmo)
            ' _Riscala leaves the file's full-size bitmap in _Image: it is released here.
            _Image.Dispose()
            _Image = Riscalata
            BloccaProp = _Info.BloccaProporzioni
            _Info = New ImageInfo(_Image)
            _Info.BloccaProporzioni = BloccaProp
            Riscala = True
        End If
    End Function

    ''' <summary>
    ''' Reloads _Image from path and disposes the old one, so each resize starts from the file's own
    ''' pixels instead of an earlier result. The new bitmap's resolution matches the requested
    ''' pitches, and the whole source is drawn into it. On return, _Image holds the full-size
    ''' reload, which the caller may dispose. Returns Nothing for LoadOnStream.
    ''' </summary>
    Private Function _Riscala(ByVal path As String, ByVal PixelX As Integer, ByVal PixelY As Integer, ByVal DistanzaX As Double, _
                            ByVal DistanzaY As Double, ByVal Algoritmo As System.Drawing.Drawing2D.InterpolationMode) As Drawing.Bitmap
        If _TipoRaster = DS4TipoRaster.Standard Then
            _Image.Dispose()
            _Image = LoadImageFromStream(path)
            'Inserisco info su nuova immagine
            Dim Img As Drawing.Bitmap = New Drawing.Bitmap(PixelX, PixelY)
            Img.SetResolution(Costanti.KPollice2mm / DistanzaX, Costanti.KPollice2mm / DistanzaY)

            'Ricostruisco immagine ridimensionata
            Dim ig As Drawing.Graphics = Drawing.Graphics.FromImage(Img)
            ig.InterpolationMode = Algoritmo
            ig.SmoothingMode = Drawing.Drawing2D.SmoothingMode.HighQuality
            ig.DrawImage(_Image, New Drawing.Rectangle(0, 0, PixelX, PixelY), 0, 0, _Image.Width, _Image.Height, GraphicsUnit.Pixel)
            ig.Dispose()
            ig = Nothing
            Return Img
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Performs the same resize from an image already in memory. The source rectangle is sized from
    ''' _Image, so Img is expected to have _Image's dimensions.
    ''' </summary>
    Private Function _Riscala(ByVal Img As Drawing.Image, ByVal PixelX As Integer, ByVal PixelY As Integer, ByVal DistanzaX As Double, _
                            ByVal DistanzaY As Double, ByVal Algoritmo As System.Drawing.Drawing2D.InterpolationMode) As Drawing.Bitmap
        If _TipoRaster = DS4TipoRaster.Standard Then
            'Inserisco info su nuova immagine
            Dim nImg As Drawing.Bitmap = New Drawing.Bitmap(PixelX, PixelY)
            nImg.SetResolution(Costanti.KPollice2mm / DistanzaX, Costanti.KPollice2mm / DistanzaY)

            'Ricostruisco immagine ridimensionata
            Dim ig As Drawing.Graphics = Drawing.Graphics.FromImage(nImg)
            ig.InterpolationMode = Algoritmo
            ig.SmoothingMode = Drawing.Drawing2D.SmoothingMode.HighQuality
            ig.DrawImage(Img, New Drawing.Rectangle(0, 0, PixelX, PixelY), 0, 0, _Image.Width, _Image.Height, GraphicsUnit.Pixel)
            ig.Dispose()
            ig = Nothing
            Return nImg
        End If
        Return Nothing
    End Function

    Public Property BloccaAsse() As Boolean
        Get
            Return _BloccaAsse
        End Get
        Set(ByVal value As Boolean)
            _BloccaAsse = value
        End Set
    End Property

    Public Property DirezioneRaster() As DS4DirezioneRaster
        Get
            Return _DirezioneRaster
        End Get
        Set(ByVal value As DS4DirezioneRaster)
            _DirezioneRaster = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the run-in strip to the left of the image, _PixelAcc horizontal pitches wide and as
    ''' tall as the image, in the same corner order as Angoli. With _PixelAcc at 10 and a 0.1 mm
    ''' pitch, the strip is 1 mm wide. Unlike Angoli, it rotates whenever Ruota is set.
    ''' </summary>
    Public Function AngoliAccelerazione(ByVal unita As globali.UnitaMisura, Optional ByVal Ruota As Boolean = True) As DS4pointDouble()
        Dim PosInizialeX As Double = Me.X(unita, TipoCentro.TopLeft)
        Dim PosInizialeY As Double = Me.Y(unita, TipoCentro.TopLeft)
        Dim Altez As Double = Me.Altezza(unita)
        Dim Angoli(0 To 3) As DS4pointDouble
        Dim calc As Double
        calc = (_Info.DistanzaOrizzontale * _PixelAcc)
        If unita = UnitaMisura.Bits Then calc = _laser.mm2bitXY(calc)
        'Angoli
        Angoli(0) = New DS4pointDouble(PosInizialeX - calc, PosInizialeY) 'Aniziale
        Angoli(1) = New DS4pointDouble(PosInizialeX, PosInizialeY) 'aF2
        Angoli(2) = New DS4pointDouble(PosInizialeX, PosInizialeY - Altez) 'ap2
        Angoli(3) = New DS4pointDouble(PosInizialeX - calc, PosInizialeY - Altez) 'ap1
        If BloccaAsse Then
            Angoli(0) = New DS4pointDouble(PosInizialeX - calc, Me.Y(unita, TipoCentro.CentroOggetto))
            Angoli(1) = New DS4pointDouble(PosInizialeX, Me.Y(unita, TipoCentro.CentroOggetto))

            Angoli(2) = Angoli(1)
            Angoli(3) = Angoli(0)
        End If
        'Se ruota, applico la rotazione
        If Ruota Then
            For j As Integer = 0 To 3
                Angoli(j) = RuotaPunto(Angoli(j), New DS4pointDouble(Me.X(unita, TipoCentro.CentroOggetto), Me.Y(unita, TipoCentro.CentroOggetto)), Me.Rotazione)

            Next
        End If
        Return Angoli
    End Function

#End Region

#Region "utility"

    ''' <summary>
    ''' Reads the whole file into memory and decodes the image from a MemoryStream, so the file is
    ''' closed once it has been read. GDI+ needs the source stream for the image's lifetime, so the
    ''' MemoryStream stays open on success. On failure, every stream is closed and the error is
    ''' rethrown.
    ''' </summary>
    Private Function LoadImageFromStream(ByVal FileName As String) As Bitmap

        Dim stream As FileStream = Nothing
        Dim reader As BinaryReader = Nothing
        Dim imagestream As MemoryStream = Nothing
        Dim bytesimage() As Byte

        Try
            stream = New FileStream(FileName, FileMode.Open, FileAccess.Read)
            reader = New BinaryReader(stream)
            bytesimage = reader.ReadBytes(stream.Length)
            reader.Close()

            imagestream = New MemoryStream(bytesimage)
            LoadImageFromStream = Image.FromStream(imagestream)
        Catch ex As Exception
            If Not IsNothing(stream) Then
                stream.Close()
                stream.Dispose()
            End If
            stream = Nothing
            If Not IsNothing(reader) Then
                reader.Close()
            End If
            reader = Nothing
            If Not IsNothing(imagestream) Then
                imagestream.Close()
                imagestream.Dispose()
            End If
            imagestream = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Encodes the bitmap as BMP bytes and returns them as Base64; StringToImage reverses this.
    ''' </summary>
    Private Shared Function ImageToString(ByVal image As Bitmap) As String
        Try
            Using ms As New System.IO.MemoryStream()
                image.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)
                Dim arrImage() As Byte = ms.ToArray
                Return Convert.ToBase64String(arrImage)
            End Using
        Catch ex As Exception
            'rethrow error
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The MemoryStream stays open because the returned image keeps reading from it.
    ''' </summary>
    Private Shared Function StringToImage(ByVal str As String) As Bitmap
        Try
            Dim arrImage() As Byte = Convert.FromBase64String(str)
            Dim ms As IO.MemoryStream = New IO.MemoryStream(arrImage, 0, arrImage.Length)
            Return Image.FromStream(ms, True)
        Catch ex As Exception
            'rethrow error
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the red channel when all three channels are equal. Otherwise it returns 0.3 red plus
    ''' 0.59 green plus 0.11 blue, rounded by CUInt, so (200, 100, 0) gives 60 + 59 + 0 = 119. The
    ''' weights add up to 1, so the result stays within 0 to 255 and always indexes the pen table.
    ''' </summary>
    Private Function MyGetPixel(ByRef _img As Bitmap, ByVal x As Integer, ByVal y As Integer) As UInt32
        Dim _c As Color = _img.GetPixel(x, y)
        If _c.R = _c.G AndAlso _c.G = _c.B Then
            'monochrome gray tone bitmap, return one byte per pixel
            Return _c.R
        Else
            'convert each pixel to a grayscale value (8 bits per pixel)
            Return CUInt((_c.R * 0.3 + _c.G * 0.59 + _c.B * 0.11))
        End If
    End Function

    ''' <summary>
    ''' Returns the stored 8-bit value as is, with no palette lookup.
    ''' </summary>
    Private Function MyGetPixel(ByRef _img As BMPdecoder, ByVal x As Integer, ByVal y As Integer) As UInt32
        Return _img.GetPixel(x, y)
    End Function

#End Region

#Region "BMP Decoder"
    ''' <summary>
    ''' Reads pixels from an uncompressed 8-bit BMP without loading the whole image. The header is
    ''' parsed once, the stream stays open, and GetPixel reads and caches one row at a time. The
    ''' owner must call Dispose to close the file.
    ''' </summary>
    Private Class BMPdecoder

        ''' <summary>
        ''' BMP Header structure
        ''' </summary>
        ''' <remarks></remarks>
        Structure bmp_file_header

            ''' <summary>
            ''' Fields follow the 14-byte file header and the 40-byte info header in file order.
            ''' 32-bit values are widened into UInt64 or Long as they are read.
            ''' </summary>
            Dim type As UInt16 ' header             /* Magic identifier            */
            Dim size As UInt64 ' file_size          /* File size in bytes          */
            Dim reserved As UInt64 ' reserved
            Dim bitmap_offset As Long ' data_offset     /* Offset to image data in bytes from beginning of file */

            Dim header_size As Long ' data_size      /* BITMAPINFOHEADER size */
            Dim width As Long ' width
            Dim height As Long ' height
            Dim planes As UInt16 ' colour_planes   /* Must be 1        */
            Dim bits_per_pixel As UInt16 ' colour_depth    /* Bits per pixel        */
            Dim compression As UInt64 ' compression_type
            Dim bitmap_size As UInt64 ' image_size
            Dim horizontal_resolution As Long ' h_res Pixels/metre 11811 per pollice
            Dim vertical_resolution As Long ' v_res Pixels/metre
            Dim num_colors As UInt64 ' palette_size             /* Number of colours         */
            Dim num_important_colors As UInt64 ' important_colour_count /* Only if < num_colours    */
            'BMP Header


        End Structure

        ''' <summary>
        ''' _stride is the size of a row in the file, rounded up to 4 bytes, and _padding is the
        ''' number of spare bytes at the end of each row.
        ''' </summary>
        Private _header As New bmp_file_header
        Private _fs As FileStream = Nothing
        Private _br As BinaryReader = Nothing
        Private _stride As Integer
        Private _padding As Integer

        ''' <summary>
        ''' File-order index of the row now held in _Line. The -1 start value matches no row, so the
        ''' first GetPixel always reads.
        ''' </summary>
        Private _LastLine As Integer = -1
        Private _Line() As Byte

        ''' <summary>
        ''' Opens the file, reads and checks the header, then moves to the pixel data. If the header
        ''' is rejected, the file is closed before the exception propagates.
        ''' </summary>
        Public Sub New(ByVal FileName As String)
            _fs = New FileStream(FileName, FileMode.Open, FileAccess.Read)
            _br = New BinaryReader(_fs)
            Try
                ReadHeader()
            Catch
                Dispose()
                Throw
            End Try
            _br.BaseStream.Position = _header.bitmap_offset
        End Sub

        ''' <summary>
        ''' Dots per inch, converted from the header's pixels per metre.
        ''' </summary>
        Public ReadOnly Property RisoluzioneVerticale() As Double
            Get
                Return DPIm2DPIinch(_header.vertical_resolution)
            End Get
        End Property

        Public ReadOnly Property RisoluzioneOrizzontale() As Double
            Get
                Return DPIm2DPIinch(_header.horizontal_resolution)
            End Get
        End Property

        ''' <summary>
        ''' A metre is about 39.37 inches, so 11811 pixels per metre comes to about 300 DPI.
        ''' </summary>
        Private Function DPIm2DPIinch(ByVal DPIm As Double) As Double
            Return DPIm / 39.370078740157481889763779527559
        End Function

        Public ReadOnly Property DistanzaVerticale() As Double
            Get
                ' 1000 divided by pixels per metre gives millimetres per pixel: 11811 gives about
                ' 0.0847 mm. A file that gives no resolution is read at 96 DPI.
                If _header.vertical_resolution = 0 Then Return Costanti.KPollice2mm / 96
                Return 1000 / _header.vertical_resolution
            End Get
        End Property

        Public ReadOnly Property DistanzaOrizzontale() As Double
            Get
                If _header.horizontal_resolution = 0 Then Return Costanti.KPollice2mm / 96
                Return 1000 / _header.horizontal_resolution
            End Get
        End Property

        Public ReadOnly Property PixelVerticali() As Double
            Get
                Return _header.height
            End Get
        End Property

        Public ReadOnly Property PixelOrizzontali() As Double
            Get
                Return _header.width
            End Get
        End Property

        ''' <summary>
        ''' With a positive height, BMP rows are stored bottom-up, so row y is read from file row
        ''' height minus 1 minus y. For example, with height 100 and stride 12, y 0 is read from
        ''' bitmap_offset + 99 * 12. Only width bytes are read, which leaves out the padding.
        ''' Repeated calls on the same row reuse the cached line.
        ''' </summary>
        Public Function GetPixel(ByVal i_x As Object, ByVal i_y As Object) As Integer

            i_y = (_header.height - 1) - i_y
            If _LastLine <> i_y Then
                _br.BaseStream.Position = _header.bitmap_offset + (i_y * _stride)
                _Line = _br.ReadBytes(_header.width)
                _LastLine = i_y
            End If
            Return _Line(i_x)

        End Function

        ''' <summary>
        ''' Reads the fields in the order of the file header and BITMAPINFOHEADER: magic, file size,
        ''' reserved, data offset, then info header size, width, height, planes, bit depth,
        ''' compression, image size, resolutions and colour counts. The palette that follows is not
        ''' read.
        ''' </summary>
        Private Sub ReadHeader()
            _header.type = read_u16(_br)
            _header.size = read_u32(_br)
            _header.reserved = read_u32(_br)
            _header.bitmap_offset = read_u32(_br)
            _header.header_size = read_u32(_br)
            _header.width = read_s32(_br)
            _header.height = read_s32(_br)
            _header.planes = read_u16(_br)
            _header.bits_per_pixel = read_u16(_br)
            _header.compression = read_u32(_br)
            _header.bitmap_size = read_u32(_br)
            _header.horizontal_resolution = read_s32(_br)
            _header.vertical_resolution = read_s32(_br)
            _header.num_colors = read_u32(_br)
            _header.num_important_colors = read_u32(_br)

            Dim lunghezzaFile As Long = _br.BaseStream.Length
            ' Every pixel takes at least one byte, so a width, height or data offset beyond the
            ' file length is rejected before any seek, as is any file but an uncompressed 8-bit one.
            If _header.bits_per_pixel <> 8 OrElse _header.compression <> 0 OrElse _header.width <= 0 OrElse _header.height <= 0 OrElse _header.width > lunghezzaFile OrElse _header.height > lunghezzaFile OrElse _header.bitmap_offset > lunghezzaFile Then
                Throw New InvalidDataException("Intestazione BMP non valida")
            End If

            'Lettura raster
            _stride = 0
            Dim i As Integer = 0
            ' where stride is a multiple of 4 bytes
            While (_stride < _header.width)
                _stride = i * 4
                i += 1
            End While
            _padding = _stride - _header.width
            ' The last row, read from its start for width bytes, must end within the file. For
            ' example, offset 1078, stride 12, height 100 and width 10 need 1078 + 1188 + 10 =
            ' 2276 bytes.
            If _header.bitmap_offset + CLng(_stride) * (_header.height - 1) + _header.width > lunghezzaFile Then
                Throw New InvalidDataException("Intestazione BMP non valida")
            End If
        End Sub

        ''' <summary>
        ''' Reads two bytes into a zeroed buffer and converts them with BitConverter in the
        ''' machine's byte order.
        ''' </summary>
        Private Function read_u16(ByVal br As BinaryReader) As UInt16
            Dim data As UInt16 = 0
            Dim buffer() As Byte = New Byte(0 To 1) {}
            br.Read(buffer, 0, 2)

            data = BitConverter.ToUInt16(buffer, 0)

            Return data
        End Function

        ''' <summary>
        ''' Does the same for four unsigned bytes and widens the result to UInt64.
        ''' </summary>
        Private Function read_u32(ByVal br As BinaryReader) As UInt64
            Dim data As UInt64 = 0
            Dim buffer() As Byte = New Byte(0 To 3) {}
            br.Read(buffer, 0, 4)

            data = BitConverter.ToUInt32(buffer, 0)

            Return data
        End Function

        ''' <summary>
        ''' Reads four bytes as a signed value, so a negative width or height stays negative and the
        ''' header check rejects it.
        ''' </summary>
        Private Function read_s32(ByVal br As BinaryReader) As Long
            Dim data As Long = 0
            Dim buffer() As Byte = New Byte(0 To 3) {}
            br.Read(buffer, 0, 4)

            data = BitConverter.ToInt32(buffer, 0)

            Return data
        End Function


        ''' <summary>
        ''' Called by DS4Raster.Dispose, and by the constructor when the header is rejected.
        ''' </summary>
        Public Sub Dispose()
            _fs.Close()
            _fs.Dispose()
            _fs = Nothing
            _br.Close()
            _br = Nothing
        End Sub

    End Class
#End Region
End Class
