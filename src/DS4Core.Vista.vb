' Connects the editing view to the objects of the selected layer. Indexed properties read and
' write an object's size, rotation, type and pens, raise the matching change events and repaint.
' The paint handler translates the picture box to the ShiftPlane origin, then draws the axes,
' lines linking object centres in list order, each bounding box, and a live preview while
' dragging. The mouse handlers form a small state machine: MouseDown sets EnableShiftObj,
' EnableResizeObj with TipoResize, or EnableShiftPlane; MouseMove updates DistancePointClick and
' repaints; DrawResize builds the _AngResize preview; MouseUp commits it to the object and clears
' the flags. Each handler runs only when its *Rep flag is set and marks itself busy with its
' *InCorso flag.
Imports System.Drawing
Imports System.Windows.Forms
Imports DS4Core.globali
Imports DS4Core.DS4components

Partial Public NotInheritable Class DS4Core

    ''' <summary>
    ''' Height of the object at indiceObj in the selected layer, in the requested unit. When
    ''' CheckIndexObj fails, the getter falls through and returns 0, the default for Double. The
    ''' setter raises ModificataAltezza, and also ModificataLarghezza when BloccaProporzioni is set,
    ''' so listeners reread both sizes. It then repaints.
    ''' </summary>
    Public Property Altezza(ByVal indiceObj As Integer, ByVal unita As UnitaMisura) As Double
        Get
            If CheckIndexObj(indiceObj) Then
                Return Layers(_LayerSelected).Oggetti(indiceObj).Altezza(unita)
            End If
        End Get
        Set(ByVal value As Double)
            If CheckIndexObj(indiceObj) Then
                Layers(_LayerSelected).Oggetti(indiceObj).Altezza(unita) = value
                RaiseEvent ModificataAltezza(indiceObj)
                If Layers(_LayerSelected).Oggetti(indiceObj).BloccaProporzioni Then
                    RaiseEvent ModificataLarghezza(indiceObj)
                End If
                RefreshGraphics()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mirror of Altezza for width. The setter raises ModificataLarghezza first, then
    ''' ModificataAltezza if BloccaProporzioni is set, and finally repaints.
    ''' </summary>
    Public Property Larghezza(ByVal indiceObj As Integer, ByVal unita As UnitaMisura) As Double
        Get
            If CheckIndexObj(indiceObj) Then
                Return Layers(_LayerSelected).Oggetti(indiceObj).Larghezza(unita)
            End If
        End Get
        Set(ByVal value As Double)
            If CheckIndexObj(indiceObj) Then
                Layers(_LayerSelected).Oggetti(indiceObj).Larghezza(unita) = value
                RaiseEvent ModificataLarghezza(indiceObj)
                If Layers(_LayerSelected).Oggetti(indiceObj).BloccaProporzioni Then
                    RaiseEvent ModificataAltezza(indiceObj)
                End If
                RefreshGraphics()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting this raises ModificateRipetizioni but does not call RefreshGraphics, because the
    ''' value plays no part in the drawing code below.
    ''' </summary>
    Public Property Ripetizioni(ByVal indiceObj As Integer) As UInteger
        Get
            Return Layers(_LayerSelected).Oggetti(indiceObj).Ripetizioni
        End Get
        Set(ByVal value As UInteger)
            Layers(_LayerSelected).Oggetti(indiceObj).Ripetizioni = value
            RaiseEvent ModificateRipetizioni(indiceObj)
        End Set
    End Property

    ''' <summary>
    ''' Rotation as stored by the object. DrawResize, MouseUp and ClickOnObject pass it to
    ''' RuotaPunto, so a change here moves both the drawn outline and the hit area. An index
    ''' rejected by CheckIndexObj reads as 0.
    ''' </summary>
    Public Property Rotazione(ByVal indiceObj As Integer) As Double
        Get
            If CheckIndexObj(indiceObj) Then
                Return Layers(_LayerSelected).Oggetti(indiceObj).Rotazione
            End If
        End Get
        Set(ByVal value As Double)
            If CheckIndexObj(indiceObj) Then
                Layers(_LayerSelected).Oggetti(indiceObj).Rotazione = value
                RaiseEvent ModificataRotazione(indiceObj)
                RefreshGraphics()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns TipoOggetto.Nessuno for an index rejected by CheckIndexObj. DrawObject treats that
    ''' value as an error and throws.
    ''' </summary>
    Public ReadOnly Property Tipo(ByVal indiceObj As Integer) As TipoOggetto
        Get
            If CheckIndexObj(indiceObj) Then
                Return Layers(_LayerSelected).Oggetti(indiceObj).Tipo
            End If
            Return TipoOggetto.Nessuno
        End Get
    End Property

    ''' <summary>
    ''' Turns a single pen of the object on or off and repaints. No change event is raised, and
    ''' IndicePenna is passed straight to Penna without a check here.
    ''' </summary>
    Public Property AbilitaPenna(ByVal indiceObj As Integer, ByVal IndicePenna As Integer) As Boolean
        Get
            If CheckIndexObj(indiceObj) Then
                Return Layers(_LayerSelected).Oggetti(indiceObj).Penna(IndicePenna).Abilitata
            End If
        End Get
        Set(ByVal value As Boolean)
            If CheckIndexObj(indiceObj) Then
                Layers(_LayerSelected).Oggetti(indiceObj).Penna(IndicePenna).Abilitata = value
                RefreshGraphics()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Moves the selected object one place toward the start of the list. DrawAll draws the linking
    ''' lines in list order and gives index 0 a thicker box, so the order is visible on screen.
    ''' </summary>
    Public Sub SpostaSu()
        ' At index 0 the object is already first, so nothing happens.
        If ObjectSelected > 0 Then
            Layers(_LayerSelected).SpostaObj(ObjectSelected, Layers(_LayerSelected).ObjectSelected - 1)
            ' The selection goes to one less than the layer's selected index so it follows the
            ' object into its new slot; for example, 3 becomes 2.
            ObjectSelected = Layers(_LayerSelected).ObjectSelected - 1
            AggiornaOggettiLayer()
        End If
    End Sub

    Public Sub SpostaGiu()
        ' ObjCount - 1 is the last index, so the last object cannot move further down.
        If ObjectSelected < Layers(_LayerSelected).ObjCount - 1 Then
            Layers(_LayerSelected).SpostaObj(ObjectSelected, Layers(_LayerSelected).ObjectSelected + 1)
            ObjectSelected = Layers(_LayerSelected).ObjectSelected + 1
            AggiornaOggettiLayer()
        End If
    End Sub

    ''' <summary>
    ''' Moves the selected object to any position. Because it is removed before being inserted,
    ''' IndiceDestinazione indexes the list without the object. Example: with five objects and the
    ''' selected one at 1, a destination of 3 removes it (leaving four), inserts it at 3, and the
    ''' selection becomes 3.
    ''' </summary>
    Public Sub SpostaOggetto(ByVal IndiceDestinazione As Integer)
        Dim Oggetto As DS4obj = GetObjSelected
        Layers(_LayerSelected).Oggetti.Remove(Oggetto)
        Layers(_LayerSelected).Oggetti.Insert(IndiceDestinazione, Oggetto)
        ObjectSelected = IndiceDestinazione
        AggiornaOggettiLayer()
    End Sub

    ''' <summary>
    ''' Scala is a percentage: 50 halves the object and 200 doubles it. Zero or negative values are
    ''' ignored. Example: 200 x 100 mm at Scala 50 gives 100 x 50 mm.
    ''' </summary>
    Public Sub RiscalaDimensioneObj(ByVal Indice As Integer, ByVal Scala As Double)
        If Scala > 0 Then
            Scala /= 100
            Dim Blocca As Boolean = Layers(_LayerSelected).Oggetti(Indice).BloccaProporzioni
            ' The lock is cleared so that each of the two setters below changes only its own
            ' dimension. The original value is put back afterwards.
            Layers(_LayerSelected).Oggetti(Indice).BloccaProporzioni = False
            Dim Dimensione As Double = Altezza(Indice, UnitaMisura.Millimetri)
            ' Going through the Altezza and Larghezza properties, rather than the object, raises
            ' the change events and repaints after each dimension.
            Altezza(Indice, UnitaMisura.Millimetri) = Dimensione * Scala
            Dimensione = Larghezza(Indice, UnitaMisura.Millimetri)
            Larghezza(Indice, UnitaMisura.Millimetri) = Dimensione * Scala
            Layers(_LayerSelected).Oggetti(Indice).BloccaProporzioni = Blocca
        End If
    End Sub

    ''' <summary>
    ''' Resizes a raster object so its pixels match new resolutions. Each size is multiplied by
    ''' current DPI / new DPI. Example: 100 mm wide at DPIx 300, with a new DPIx of 600, gives a
    ''' factor of 0.5 and a width of 50 mm. The object must be a DS4Raster, or the CType fails.
    ''' </summary>
    Public Sub RidimensionaDaDPIObj(ByVal Indice As Integer, ByVal DPIx As Double, ByVal DPIy As Double)
        Dim Blocca As Boolean = Layers(_LayerSelected).Oggetti(Indice).BloccaProporzioni
        ' With the lock cleared, changing the width does not also drag the height along. The
        ' height gets its own factor from DPIy.
        Layers(_LayerSelected).Oggetti(Indice).BloccaProporzioni = False
        Dim Fattore As Double = CType(Layers(_LayerSelected).Oggetti(Indice), DS4Raster).DPIx / DPIx
        ' The compound assignment calls the getter and then the setter, so the change events fire
        ' and the view repaints.
        Larghezza(Indice, UnitaMisura.Millimetri) *= Fattore
        Fattore = CType(Layers(_LayerSelected).Oggetti(Indice), DS4Raster).DPIy / DPIy
        Altezza(Indice, UnitaMisura.Millimetri) *= Fattore
        Layers(_LayerSelected).Oggetti(Indice).BloccaProporzioni = Blocca
    End Sub

    'Tutti gli eventi Ricevuti
#Region "EventiControlliRAD"

    ''' <summary>
    ''' Each colour setter builds a new Pen from the colour, and each getter reads the colour back
    ''' from the pen. None of them repaint, so a new colour appears at the next paint.
    ''' </summary>
    Public Property ColoreSfondo() As Color
        Get
            Return PenSfondo.Color
        End Get
        Set(ByVal value As Color)
            PenSfondo = New Pen(value)
        End Set
    End Property

    Public Property ColoreAssi() As Color
        Get
            Return PenAxis.Color
        End Get
        Set(ByVal value As Color)
            PenAxis = New Pen(value)
        End Set
    End Property

    ''' <summary>
    ''' The selected object's outline is dashed, 5 pixels on and 5 off. DrawResize uses the same pen
    ''' for the drag preview.
    ''' </summary>
    Public Property ColoreBboxObjSel() As Color
        Get
            Return PenBBoxObjSelected.Color
        End Get
        Set(ByVal value As Color)
            PenBBoxObjSelected = New Pen(value)
            PenBBoxObjSelected.DashStyle = Drawing2D.DashStyle.Dash
            PenBBoxObjSelected.DashPattern = New Single() {5, 5}
        End Set
    End Property

    ''' <summary>
    ''' The outline of objects that are not selected uses the same 5-on 5-off dash as the selected
    ''' pen, but in its own colour.
    ''' </summary>
    Public Property ColoreBboxObj() As Color
        Get
            Return PenBBoxObj.Color
        End Get
        Set(ByVal value As Color)
            PenBBoxObj = New Pen(value)
            PenBBoxObj.DashStyle = Drawing2D.DashStyle.Dash
            PenBBoxObj.DashPattern = New Single() {5, 5}
        End Set
    End Property

    ''' <summary>
    ''' The corner handles use one colour for both the pen that outlines them and the brush that
    ''' fills them in DrawBoundingBOX.
    ''' </summary>
    Public Property ColoreObjAngoli() As Color
        Get
            Return PenBBoxAngoli.Color
        End Get
        Set(ByVal value As Color)
            PenBBoxAngoli = New Pen(value)
            BrushBBoxAngoli = New SolidBrush(value)
        End Set
    End Property

    Public Property ColoreLineaCollegamento() As Color
        Get
            Return PenLineaCollegamento.Color
        End Get
        Set(ByVal value As Color)
            PenLineaCollegamento = New Pen(value)
        End Set
    End Property

    ''' <summary>
    ''' Stored only; setting it does not repaint.
    ''' </summary>
    Public Property Kmm2Pix() As Double
        Get
            Return _Kmm2Pix
        End Get
        Set(ByVal value As Double)
            _Kmm2Pix = value
        End Set
    End Property

    ''' <summary>
    ''' Callable from any thread. Off the UI thread it calls itself again through Invoke, which
    ''' waits for the call to finish, so Refresh always runs on the thread that owns the picture
    ''' box.
    ''' </summary>
    Public Sub RefreshGraphics()
        If _pic.InvokeRequired Then
            _pic.Invoke(New MethodInvoker(AddressOf RefreshGraphics))
        Else
            _pic.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' DrawAll translates every drawing by ShiftPlane, so this puts the axes' origin at the middle
    ''' of the picture box. CInt rounds halves to even: a width of 801 gives 400. It does not
    ''' repaint.
    ''' </summary>
    Public Sub Ricentra()
        ShiftPlane.X = CInt(_pic.Width / 2)
        ShiftPlane.Y = CInt(_pic.Height / 2)
    End Sub

    ''' <summary>
    ''' Resets the zoom factor to 1, shown as 100 by GetZoom. It does not repaint.
    ''' </summary>
    Public Sub AnnullaZoom()
        _Kzoom = 1
    End Sub

    ''' <summary>
    ''' Value is a percentage: 250 sets a factor of 2.5. Values of 5 or less leave the zoom
    ''' unchanged, but the view still repaints.
    ''' </summary>
    Public Sub SetZoom(ByVal Value As Single)
        If Value > 5 Then
            _Kzoom = Value / 100
        End If

        _pic.Refresh()

    End Sub

    ''' <summary>
    ''' Returns the zoom factor as a percentage rounded to one decimal in the Matematico mode. For
    ''' example, 1.25 reads as 125.
    ''' </summary>
    Public Function GetZoom() As Double

        Return Round(_Kzoom * 100, 1, TipoArrotondamento.Matematico)

    End Function

    ''' <summary>
    ''' Drawing runs only when PaintRep is set. PaintInCorso is true only while DrawAll is running.
    ''' </summary>
    Private Sub _pic_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs)

        If PaintRep Then
            PaintInCorso = True

            DrawAll(e)

            PaintInCorso = False
        Else
            PaintInCorso = False
        End If

    End Sub

    ''' <summary>
    ''' Draws the whole scene. Everything except the selected object is drawn in the loop. The
    ''' selected object is drawn afterwards, so its box, handles and drag preview end up on top.
    ''' </summary>
    Private Sub DrawAll(ByRef e As System.Windows.Forms.PaintEventArgs)

        Dim Angoli() As DS4pointDouble
        Dim APrecCentro As DS4pointDouble = Nothing
        Dim ACentro As DS4pointDouble = Nothing

        Dim myMatrix As New Drawing2D.Matrix

        ' From here on, (0,0) is the ShiftPlane point in the picture box. Every object coordinate
        ' goes through mm2pix and lands relative to that origin.
        myMatrix.Translate(ShiftPlane.X, ShiftPlane.Y)
        e.Graphics.Transform = myMatrix

        DrawAxis(e)

        For i = 0 To Layers(_LayerSelected).ObjCount - 1

            ' The first object only seeds the previous centre. Each later object draws a line from
            ' the previous centre to its own, so the lines trace the list order.
            If i = 0 Then
                APrecCentro = Layers(_LayerSelected).Oggetti(i).Centro(UnitaMisura.Millimetri)
                mm2pix(APrecCentro)
            Else
                ACentro = Layers(_LayerSelected).Oggetti(i).Centro(UnitaMisura.Millimetri)
                mm2pix(ACentro)
                e.Graphics.DrawLine(PenLineaCollegamento, APrecCentro.ToPointF, ACentro.ToPointF)
                ' The coordinates are copied field by field, so APrecCentro keeps its own values
                ' whether DS4pointDouble is a class or a structure.
                APrecCentro.X = ACentro.X
                APrecCentro.Y = ACentro.Y
            End If

            ' The selected object is skipped here and drawn after the loop.
            If Not ObjectSelected = i Then
                Angoli = Layers(_LayerSelected).Oggetti(i).Angoli(UnitaMisura.Millimetri, True)
                mm2pix(Angoli)
                DrawObject(i, DS4pointDouble.ToArrayDS4pointInteger(Angoli), e)
                ' Index 0 gets a 2-pixel outline to mark the first object. Because the width is
                ' set on the shared pen every time, later objects go back to 1.
                If i = 0 Then
                    PenBBoxObj.Width = 2
                Else
                    PenBBoxObj.Width = 1
                End If
                DrawBoundingBOX(DS4pointDouble.ToArrayDS4pointInteger(Angoli), PenBBoxObj, e)
            End If

        Next

        'disegno bordo rettangolo di selezione
        If CheckIndexObj(ObjectSelected) Then
            ' The selected object's corners are recomputed here. After drawing it, its box uses
            ' the selected pen, followed by the resize or move preview.
            Angoli = Layers(_LayerSelected).GetObjSelected.Angoli(UnitaMisura.Millimetri, True)
            mm2pix(Angoli)
            DrawObject(ObjectSelected, DS4pointDouble.ToArrayDS4pointInteger(Angoli), e)

            If ObjectSelected = 0 Then
                PenBBoxObjSelected.Width = 2
            Else
                PenBBoxObjSelected.Width = 1
            End If

            DrawBoundingBOX(DS4pointDouble.ToArrayDS4pointInteger(Angoli), PenBBoxObjSelected, e)

            ' The array passed here is built just for this call, so DrawResize can offset its
            ' points without touching the array used for the box.
            DrawResize(DS4pointDouble.ToArrayDS4pointInteger(Angoli), e)
        End If

    End Sub

    ''' <summary>
    ''' Dispatches drawing by object type. Vector and text objects receive all four corners. A
    ''' Nessuno type throws TipoOggettoSconosciuto.
    ''' </summary>
    Private Sub DrawObject(ByVal indiceObj As Integer, ByVal Angoli() As DS4pointInteger, ByRef e As System.Windows.Forms.PaintEventArgs)

        Select Case Layers(_LayerSelected).Oggetti(indiceObj).Tipo

            Case TipoOggetto.Raster
                ' Rasters receive three corners, 0, 1 and 3. Taken in the 0-top-left, 1-top-right,
                ' 2-bottom-right, 3-bottom-left order that ClickOnObject widens, these are the
                ' upper-left, upper-right and lower-left points that Graphics.DrawImage uses for a
                ' parallelogram.
                Dim a(2) As DS4pointInteger
                a(0) = Angoli(0)
                a(1) = Angoli(1)
                a(2) = Angoli(3)
                Layers(_LayerSelected).Oggetti(indiceObj).Draw(e.Graphics, a)

            Case TipoOggetto.Vettoriale, TipoOggetto.Testo
                Layers(_LayerSelected).Oggetti(indiceObj).Draw(e.Graphics, Angoli)
            Case TipoOggetto.Nessuno
                Throw TipoOggettoSconosciuto
        End Select

    End Sub

    Private Sub DrawBoundingBOX(ByVal Angoli() As DS4pointInteger, ByVal _pen As Pen, ByRef e As System.Windows.Forms.PaintEventArgs)
        Dim ppoint(3) As Point

        For i = 0 To 3
            ' Each handle is a 10-pixel circle centred on the corner, outlined and then filled.
            ' The four corners are then joined in the order given.
            e.Graphics.DrawEllipse(PenBBoxAngoli, Angoli(i).X - 5, Angoli(i).Y - 5, 10, 10)
            e.Graphics.FillEllipse(BrushBBoxAngoli, Angoli(i).X - 5, Angoli(i).Y - 5, 10, 10)
            ppoint(i) = Angoli(i).ToPoint
        Next

        e.Graphics.DrawPolygon(_pen, ppoint)

    End Sub

    ''' <summary>
    ''' Draws the drag preview. In move mode, the screen corners are shifted by the mouse delta. In
    ''' resize mode, the resized rectangle is built in the object's own frame, kept in _AngResize
    ''' for MouseUp, and drawn.
    ''' </summary>
    Private Sub DrawResize(ByVal Angoli() As DS4pointInteger, ByRef e As PaintEventArgs)
        Dim i As Integer

        If EnableShiftObj Then

            For i = 0 To Angoli.Length - 1
                ' The outline follows the mouse while the object stays where it is. MouseUp
                ' applies the shift.
                Angoli(i).Offset(DistancePointClick)
            Next

            e.Graphics.DrawPolygon(PenBBoxObjSelected, DS4pointInteger.ToArrayPoint(Angoli))


        ElseIf EnableResizeObj Then


            ' The corners are taken without rotation, in pixels, so resizing can move them along
            ' plain X and Y.
            _AngResize = Layers(_LayerSelected).GetObjSelected.Angoli(UnitaMisura.Millimetri, False)

            mm2pix(_AngResize)

            Dim Centro As DS4pointDouble

            Centro = Layers(_LayerSelected).GetObjSelected.Centro(UnitaMisura.Millimetri)

            mm2pix(Centro)

            Dim mmDist As DS4pointDouble = DistancePointClick.ToDS4pointDouble


            'l'oggetto è allineato con in coordinate assolute
            mmDist = RuotaPunto(mmDist, New DS4pointDouble(0, 0), Layers(_LayerSelected).GetObjSelected.Rotazione)

            If Layers(_LayerSelected).GetObjSelected.BloccaProporzioni Then

                Dim kAspectRatio As Double
                ' Height over width. Example: 100 x 50 mm gives 0.5.
                kAspectRatio = Layers(_LayerSelected).GetObjSelected.Altezza(UnitaMisura.Millimetri) / Layers(_LayerSelected).GetObjSelected.Larghezza(UnitaMisura.Millimetri)

                Select Case TipoResize

                    Case TipoViewBound.TopRight, TipoViewBound.BottomLeft
                        ' On these two corners, growing outward in X means moving the opposite way
                        ' in Y. With 0.5, dragging X by +20 gives Y -10.
                        mmDist.Y = -mmDist.X * kAspectRatio

                    Case TipoViewBound.TopLeft, TipoViewBound.BottomRight

                        ' On these two corners, X and Y move the same way. With 0.5, dragging X by
                        ' -20 gives Y -10, so both sides grow.
                        mmDist.Y = mmDist.X * kAspectRatio

                End Select
            End If


            ' The dragged corner moves by both components. Each of its two neighbours takes one
            ' component, which keeps the rectangle's sides parallel to the axes.
            Select Case TipoResize

                Case TipoViewBound.BottomRight
                    _AngResize(1).Offset(mmDist.X, 0, 0)
                    _AngResize(3).Offset(0, mmDist.Y, 0)
                    _AngResize(2).Offset(mmDist.X, mmDist.Y, 0)

                Case TipoViewBound.BottomLeft
                    _AngResize(0).Offset(mmDist.X, 0, 0)
                    _AngResize(2).Offset(0, mmDist.Y, 0)
                    _AngResize(3).Offset(mmDist.X, mmDist.Y, 0)

                Case TipoViewBound.TopLeft
                    _AngResize(1).Offset(0, mmDist.Y, 0)
                    _AngResize(3).Offset(mmDist.X, 0, 0)
                    _AngResize(0).Offset(mmDist.X, mmDist.Y, 0)

                Case TipoViewBound.TopRight
                    _AngResize(0).Offset(0, mmDist.Y, 0)
                    _AngResize(2).Offset(mmDist.X, 0, 0)
                    _AngResize(1).Offset(mmDist.X, mmDist.Y, 0)
            End Select

            'deve rimanere la forma generale del rettangolo
            If (_AngResize(1).X - _AngResize(0).X) <= 0 _
                Or (_AngResize(2).Y - _AngResize(1).Y) <= 0 _
            Then
                ' If the drag would make the width or height zero or negative, the preview goes
                ' back to the object's current corners.
                _AngResize = Layers(_LayerSelected).GetObjSelected.Angoli(UnitaMisura.Millimetri, False)
                mm2pix(_AngResize)
            End If

            ' The corners are rotated back about the pixel centre, using the same negative angle
            ' ClickOnObject uses, so the preview lies over the rotated object on screen.
            For i = 0 To 3
                _AngResize(i) = RuotaPunto(_AngResize(i), Centro, -Layers(_LayerSelected).GetObjSelected.Rotazione)
            Next
            ' A zero delta draws no preview at all, but leaves _AngResize turned back for MouseUp.
            If DistancePointClick.X = 0 And DistancePointClick.Y = 0 Then
                Exit Sub
            End If
            e.Graphics.DrawPolygon(PenBBoxObjSelected, DS4pointDouble.ToArrayPoint(_AngResize))
        End If

    End Sub

    ''' <summary>
    ''' Disegna assi
    ''' </summary>
    ''' <param name="e"></param>
    Private Sub DrawAxis(ByRef e As System.Windows.Forms.PaintEventArgs)

        ' Draws the square work area centred on the origin, its size label, both axes and tick
        ' marks every _PassoAssi millimetres.
        Dim Font = New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold, GraphicsUnit.Pixel)
        Dim Scala As Double
        Dim DimPix, PosizMoltAsse, PosizLatoAsseX, PosizLatoAsseY As Integer
        Dim i As Integer

        ' Scala is the tick spacing in pixels. DimPix is the side of the work area in pixels.
        ' PosizMoltAsse is the number of ticks on each half-axis. Example: if mm2pix gives 2
        ' px/mm, an area of 300 mm with a 10 mm step gives DimPix 600, Scala 20 and 15 ticks per
        ' half-axis.
        Scala = mm2pix(_PassoAssi)

        DimPix = mm2pix(Round(DimensioneAreaLavoroXY, 1, TipoArrotondamento.Difetto))
        PosizMoltAsse = RoundInt(DimPix / Scala / 2, TipoArrotondamento.Difetto)

        Dim rett As New Rectangle(-DimPix / 2, -DimPix / 2, DimPix, DimPix)


        ' The label goes 15 pixels above the top-left corner of the area. It is drawn before the
        ' fill, which does not reach above the rectangle.
        e.Graphics.DrawString(DimensioneAreaLavoroXY.ToString & " mm", Font, PenAxis.Brush, CInt(-DimPix / 2), CInt(-DimPix / 2 - 15))
        ' This local Pen hides the field of the same name. It is only used for its brush and is
        ' disposed right away.
        Dim PenSfondo As New Pen(ColoreSfondo)
        e.Graphics.FillRectangle(PenSfondo.Brush, rett)
        PenSfondo.Dispose()
        e.Graphics.DrawRectangle(PenAxis, rett)

        'AsseY
        e.Graphics.DrawLine(PenAxis, 0, CInt(DimPix / 2), 0, CInt(-(DimPix / 2)))
        e.Graphics.DrawString("Y", Font, PenAxis.Brush, 2, CInt(-DimPix / 2 - 16))
        For i = 1 To PosizMoltAsse
            ' The tick position is stored in an Integer, so a fractional Scala is rounded. Each
            ' tick is drawn on both sides of the origin and is 10 pixels long.
            PosizLatoAsseY = i * Scala
            e.Graphics.DrawLine(PenAxis, -5, PosizLatoAsseY, 5, PosizLatoAsseY)
            e.Graphics.DrawLine(PenAxis, -5, -PosizLatoAsseY, 5, -PosizLatoAsseY)
        Next


        'AsseX
        e.Graphics.DrawLine(PenAxis, CInt(DimPix / 2), 0, CInt(-(DimPix / 2)), 0)
        e.Graphics.DrawString("X", Font, PenAxis.Brush, CInt(DimPix / 2 + 5), 2)
        For i = 1 To PosizMoltAsse
            PosizLatoAsseX = i * Scala
            e.Graphics.DrawLine(PenAxis, 0 + PosizLatoAsseX, -5, 0 + PosizLatoAsseX, 5)
            e.Graphics.DrawLine(PenAxis, 0 - PosizLatoAsseX, -5, 0 - PosizLatoAsseX, 5)
        Next
        ' The font is created on every paint, so it is disposed here.
        Font.Dispose()

    End Sub

    ''' <summary>
    ''' Records the press point in PointClick as the origin for every drag. It then starts a move, a
    ''' resize or a pan depending on the button and on what was hit.
    ''' </summary>
    Private Sub MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Dim _bound As TipoViewBound

        If MouseDownRep Then
            MouseDownInCorso = True

            PointClick.X = e.X
            PointClick.Y = e.Y

            If e.Button = Windows.Forms.MouseButtons.Left Then

                ' With the left button, ClickOnObject also changes the selection. A press on empty
                ' space sets it to -1, so the refresh below shows the new selection.
                If ClickOnObject(e, _bound) > -1 Then

                    Select Case _bound

                        Case TipoViewBound.Nessuno
                            ' A hit on the body with no corner handle starts a move.
                            EnableShiftObj = True

                        Case TipoViewBound.TopLeft,
                            TipoViewBound.TopRight,
                            TipoViewBound.BottomRight,
                            TipoViewBound.BottomLeft

                            ' A hit on a corner handle starts a resize. TipoResize tells
                            ' DrawResize which corner the user is dragging.
                            EnableResizeObj = True
                            TipoResize = _bound

                    End Select

                End If

                RefreshGraphics()
                MouseDownInCorso = False
            End If

            If e.Button = Windows.Forms.MouseButtons.Middle Then
                ' The middle button pans the whole plane. MouseMove shifts ShiftPlane until
                ' MouseUp clears this flag.
                EnableShiftPlane = True
                _pic.Cursor = Cursors.Hand
                MouseDownInCorso = False
            End If

        Else
            MouseDownInCorso = False
        End If
    End Sub

    Private Sub MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim _bound As TipoViewBound

        If MouseMoveRep Then
            MouseMoveInCorso = True

            Select Case e.Button

                Case Windows.Forms.MouseButtons.Left

                    If EnableShiftObj Then

                        ' For a move, the delta is always measured from the press point, not from
                        ' the last move. The cursor and the repaint change only once the mouse has
                        ' actually moved.
                        DistancePointClick.X = e.X - PointClick.X
                        DistancePointClick.Y = e.Y - PointClick.Y

                        If Not DistancePointClick.X = 0 Or Not DistancePointClick.Y = 0 Then
                            _pic.Cursor = Cursors.SizeAll
                            _pic.Refresh()
                        End If

                    End If

                    If EnableResizeObj Then

                        ' For a resize, the view repaints on every move so DrawResize rebuilds
                        ' _AngResize from the current delta.
                        DistancePointClick.X = e.X - PointClick.X
                        DistancePointClick.Y = e.Y - PointClick.Y

                        _pic.Refresh()
                    End If


                Case Windows.Forms.MouseButtons.Middle

                    If EnableShiftPlane Then
                        ' Panning is incremental: ShiftPlane gets the step since the last event,
                        ' and PointClick is then reset to the current position.
                        ShiftPlane.Offset(e.X - PointClick.X, e.Y - PointClick.Y, 0)

                        PointClick.X = e.X
                        PointClick.Y = e.Y

                        _pic.Refresh()
                    End If

                Case Else

                    ' With no button held, this only sets the hover cursor. ClickOnObject changes
                    ' the selection only for the left button, so hovering leaves it alone.
                    If ClickOnObject(e, _bound) > -1 Then

                        Select Case _bound

                            Case TipoViewBound.TopLeft, TipoViewBound.BottomRight
                                _pic.Cursor = Cursors.SizeNWSE

                            Case TipoViewBound.TopRight, TipoViewBound.BottomLeft
                                _pic.Cursor = Cursors.SizeNESW

                            Case TipoViewBound.Nessuno
                                _pic.Cursor = Cursors.Hand

                        End Select

                    Else
                        _pic.Cursor = Cursors.Arrow
                    End If
            End Select

            MouseMoveInCorso = False

        Else
            MouseMoveInCorso = False
        End If

    End Sub

    ''' <summary>
    ''' Commits whatever the drag prepared, then clears the mode flags and the delta, so the next
    ''' paint shows no preview.
    ''' </summary>
    Private Sub MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        If MouseUpRep Then
            MouseUpInCorso = True

            If EnableShiftObj Then

                Dim ShiftX, ShiftY As Double

                ' The screen delta is turned into millimetres. Y is negated because screen Y grows
                ' downward, while the object's Y axis is the reverse.
                ShiftX = pix2mm(DistancePointClick.X)
                ShiftY = pix2mm(-DistancePointClick.Y)

                EnableShiftObj = False

                ' The delta is cleared before the object moves, so the repaint below draws no
                ' leftover preview offset.
                DistancePointClick.X = 0
                DistancePointClick.Y = 0

                ' A click without movement does not call ShiftObj.
                If Not ShiftX = 0 Or Not ShiftY = 0 Then
                    ShiftObj(Layers(_LayerSelected).ObjectSelected, ShiftX, ShiftY, UnitaMisura.Millimetri)
                End If

                _pic.Cursor = Cursors.Arrow
                _pic.Refresh()

            End If

            If EnableShiftPlane Then
                EnableShiftPlane = False
                _pic.Cursor = Cursors.Arrow
            End If

            If EnableResizeObj Then
                EnableResizeObj = False

                Dim Centro As New DS4pointDouble

                ' The centre of the preview is where its diagonals 3-1 and 0-2 cross. The corners
                ' are then rotated by the object's rotation about that centre, which undoes the
                ' rotation DrawResize applied, so the sides can be measured along X and Y.
                Centro = IntersectSegment(_AngResize(3), _AngResize(1), _AngResize(0), _AngResize(2))

                For i = 0 To 3
                    _AngResize(i) = RuotaPunto(_AngResize(i), Centro, Layers(_LayerSelected).GetObjSelected.Rotazione)
                Next

                ' The call converts Centro to millimetres in place, and the next line relies on
                ' that.
                pix2mm(Centro)

                Layers(_LayerSelected).GetObjSelected.Posizione(UnitaMisura.Millimetri) = New DS4pointDouble(Centro.X, Centro.Y)
                ' The width is the X distance from corner 0 to corner 1. The height, the Y
                ' distance from 0 to 3, is written only without the lock. With the lock on, the
                ' width setter is left to carry the height.
                Layers(_LayerSelected).GetObjSelected.Larghezza(UnitaMisura.Millimetri) = pix2mm(_AngResize(1).X - _AngResize(0).X)
                If Not Layers(_LayerSelected).GetObjSelected.BloccaProporzioni Then
                    Layers(_LayerSelected).GetObjSelected.Altezza(UnitaMisura.Millimetri) = pix2mm(_AngResize(3).Y - _AngResize(0).Y)

                End If

                ' The events are raised directly because these changes bypass the Altezza and
                ' Larghezza properties above.
                RaiseEvent ModificataPosizioneX(Layers(_LayerSelected).ObjectSelected)
                RaiseEvent ModificataPosizioneY(Layers(_LayerSelected).ObjectSelected)
                RaiseEvent ModificataAltezza(Layers(_LayerSelected).ObjectSelected)
                RaiseEvent ModificataLarghezza(Layers(_LayerSelected).ObjectSelected)

                TipoResize = TipoViewBound.Nessuno

                DistancePointClick.X = 0
                DistancePointClick.Y = 0

                RefreshGraphics()
            End If

            MouseUpInCorso = False

        Else
            MouseUpInCorso = False
        End If

    End Sub

    ''' <summary>
    ''' Hit test. It returns the index of the object under the mouse, or -1, and reports through
    ''' i_bound which corner handle was hit, if any.
    ''' </summary>
    Private Function ClickOnObject(ByVal e As MouseEventArgs, Optional ByRef i_bound As TipoViewBound = TipoViewBound.Nessuno) As Integer
        Dim IndiceObj As Integer = -1
        Dim AngoliO() As DS4pointDouble
        Dim Centro As DS4pointDouble
        Dim ClickPoint As New DS4pointInteger(e.Location.X, e.Location.Y)

        ' This undoes the ShiftPlane translation of DrawAll, so the click is compared in the same
        ' coordinates as the drawing.
        ClickPoint.X -= ShiftPlane.X
        ClickPoint.Y -= ShiftPlane.Y

        If IndiceObj = -1 And Layers.Count > 0 Then

            For i = 0 To Layers(_LayerSelected).ObjCount - 1

                AngoliO = Layers(_LayerSelected).Oggetti(i).Angoli(UnitaMisura.Millimetri, False)
                mm2pix(AngoliO)

                'Costruzione rettangolo dei punti del mouse
                AngoliO(0).X -= 5
                AngoliO(0).Y -= 5

                AngoliO(1).X += 5
                AngoliO(1).Y -= 5

                AngoliO(2).X += 5
                AngoliO(2).Y += 5

                AngoliO(3).X -= 5
                AngoliO(3).Y += 5

                Centro = Layers(_LayerSelected).Oggetti(i).Centro(UnitaMisura.Millimetri)
                mm2pix(Centro)

                'ruoto l'oggetto
                For idx = 0 To 3
                    ' The widened box is rotated the same way the drawing is, so the test matches
                    ' what is on screen.
                    AngoliO(idx) = RuotaPunto(AngoliO(idx), Centro, -Layers(_LayerSelected).Oggetti(i).Rotazione)
                Next

                If InsideObject(AngoliO, ClickPoint.ToDS4pointDouble) Then
                    ' The loop does not stop at a hit, so when objects overlap, the one with the
                    ' highest index wins. i_bound is reset for each object hit.
                    IndiceObj = i
                    i_bound = TipoViewBound.Nessuno
                    Dim a(3) As DS4pointDouble
                    a(0) = New DS4pointDouble
                    a(1) = New DS4pointDouble
                    a(2) = New DS4pointDouble
                    a(3) = New DS4pointDouble

                    ' A 10-pixel square is tested around each widened corner. The corner index
                    ' plus one becomes the TipoViewBound, so corner 0 maps to the member whose
                    ' value is 1.
                    For idx = 0 To 3
                        a(0).X = AngoliO(idx).X - 5
                        a(0).Y = AngoliO(idx).Y + 5

                        a(1).X = AngoliO(idx).X + 5
                        a(1).Y = AngoliO(idx).Y + 5

                        a(2).X = AngoliO(idx).X + 5
                        a(2).Y = AngoliO(idx).Y - 5

                        a(3).X = AngoliO(idx).X - 5
                        a(3).Y = AngoliO(idx).Y - 5

                        If InsideObject(a, ClickPoint.ToDS4pointDouble) Then
                            i_bound = CType(idx + 1, TipoViewBound)
                        End If


                    Next
                End If
            Next

        End If

        ' The selection changes only on a left click, so hovering and the middle button leave it
        ' alone. A left click on empty space clears it to -1.
        If Not ObjectSelected = IndiceObj And e.Button = Windows.Forms.MouseButtons.Left Then
            ObjectSelected = IndiceObj
        End If

        Return IndiceObj
    End Function

    Private Function InsideObject(ByVal Angoli() As DS4pointDouble, ByVal Punto As DS4pointDouble) As Boolean

        ' The first vertex is repeated as a fifth, so InsidePolygon gets a closed ring. ReDim
        ' builds a new array, so the caller's four-element array keeps its size.
        ReDim Preserve Angoli(4)
        Angoli(4) = Angoli(0)

        Return InsidePolygon(Angoli, Punto)

    End Function

#End Region

End Class
