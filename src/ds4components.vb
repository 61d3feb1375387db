' Holds the shared data types for a device program: enums that number controller I/O lines and
' give them logical roles, a plotter-style command record, image-size objects, per-pen marking
' parameters, and integer and double 3D points. DS4Penna reads its defaults and period limits from
' the DS4Core it is given and clones that core's default speed, so each pen owns its own
' DS4Velocita. DimensioneObj and ImageInfo keep the aspect ratio while their lock flag is on by
' scaling the other dimension whenever one is set. DS4Velocita turns a requested speed into a step
' time and a step size with a two-pass search. Point conversions from double to integer round with
' CInt.
Imports System.Drawing.Drawing2D

Public Class DS4components

   ''' <summary>
   ''' Created once when the class is first used; every read of this field returns the same
   ''' exception object.
   ''' </summary>
   Public Shared IndiceOutOfRange As Exception = New Exception("Indice fuori range")

#Region " Enum " ' ********************************************************************************

 ''' <summary>
 ''' Values run from 0 to 17 with no gaps, one per controller line, covering user outputs and status
 ''' lines as well as user inputs.
 ''' </summary>
 Public Enum DS4EC1000InputSignal
  UserIn1 = 0
  UserIn2 = 1
  UserIn3 = 2
  UserIn4 = 3
  StartMark = 4
  UserIn0 = 5
  Interlock1 = 6
  Interlock2 = 7
  Interlock3 = 8
  Interlock4 = 9
  UserOut1 = 10
  UserOut2 = 11
  UserOut3 = 12
  UserOut4 = 13
  JobActive = 14
  Errore = 15
  Busy = 16
  MarkInProgress = 17
 End Enum

 ''' <summary>
 ''' These values start at 1, so UserOut1 here is 1 while UserOut1 in DS4EC1000InputSignal is 10;
 ''' casting between the two enums does not map names to names.
 ''' </summary>
 Public Enum DS4EC1000OutputSignal
  UserOut1 = 1
  UserOut2 = 2
  UserOut3 = 3
  UserOut4 = 4
 End Enum

 ''' <summary>
 ''' Nessuno is -1 and marks a line with no role; the real roles use 0 to 7.
 ''' </summary>
 Public Enum SegnaliInput
  Nessuno = -1
  ShutterChiuso = 0
  ShutterAperto = 1
  PowerSupplyLaser = 2
  PowerSupplyGalvo = 3
  Emergenza = 4
  FrigoSpento = 5
  Reset = 6
  FaultLaser = 7
 End Enum

 Public Enum SegnaliOutput
  Nessuno = -1
  PowerSupplyLaser = 0
  ApriChiudiShutter = 1
 End Enum

 ''' <summary>
 ''' No explicit values, so Basso is 0 and FronteDiDiscesa is 3.
 ''' </summary>
 Public Enum TipoSegnale
  Basso
  Alto
  FronteDiSalita
  FronteDiDiscesa
 End Enum

 Public Enum ModoStart
  TriggerInizioJob = 0
  TriggerInizioLayer = 1
  TriggerInizioOggetto = 2
 End Enum

#End Region

#Region " Structures "

 ''' <summary>
 ''' Punto is typed As Object so it can carry any point class, and TipoComando is an Integer, so
 ''' values outside ComandiPLT are not rejected.
 ''' </summary>
 Public Structure Comando
  Dim TipoComando As Integer
  Dim Punto As Object

  Public Enum ComandiPLT
   PenUp = 0
   PenDown = 1
   SelectPen = 2
  End Enum
 End Structure

#End Region

#Region " Classes "

 ''' <summary>
 ''' Pairs a physical input line with a logical role; a new instance starts at UserIn1 and
 ''' ShutterChiuso (both 0), not at Nessuno.
 ''' </summary>
 Public Class DS4InputSignal
  Dim _sig As DS4EC1000InputSignal
  Dim _funzione As SegnaliInput

  Property EC1000Signal() As DS4EC1000InputSignal
   Get
    Return _sig
   End Get
   Set(ByVal Value As DS4EC1000InputSignal)
    _sig = Value
   End Set
  End Property

  Property Funzione() As SegnaliInput
   Get
    Return _funzione
   End Get
   Set(ByVal Value As SegnaliInput)
    _funzione = Value
   End Set
  End Property
 End Class

 ''' <summary>
 ''' A new instance starts at 0 for both fields: 0 is not a member of DS4EC1000OutputSignal, and 0
 ''' is PowerSupplyLaser in SegnaliOutput.
 ''' </summary>
 Public Class DS4OutputSignal
  Dim _sig As DS4EC1000OutputSignal
  Dim _funzione As SegnaliOutput

  Property EC1000Signal() As DS4EC1000OutputSignal
   Get
    Return _sig
   End Get
   Set(ByVal Value As DS4EC1000OutputSignal)
    _sig = Value
   End Set
  End Property

  Property Funzione() As SegnaliOutput
   Get
    Return _funzione
   End Get
   Set(ByVal Value As SegnaliOutput)
    _funzione = Value
   End Set
  End Property
 End Class

#End Region

#Region "Oggetti per Settaggio Immagine "

 Public Class DimensioneObj
  Private _Altezza As Double
  Private _Larghezza As Double
  Private _BloccaProporzioni As Boolean

  ''' <summary>
  ''' The proportion lock starts on, so the first setter call already scales the other side.
  ''' </summary>
  Sub New(ByVal Altezza As Double, ByVal Larghezza As Double)
   _Altezza = Altezza
   _Larghezza = Larghezza
   _BloccaProporzioni = True
  End Sub

  Public Property Altezza() As Double
   Get
    Return _Altezza
   End Get
   Set(ByVal Value As Double)
    ' Example: height 10, width 20, set height 5, so width becomes 20 * 5 / 10 = 10. With a
    ' current height of 0 the ratio is Infinity, or NaN when Value is also 0, and the width takes
    ' that value.
    If _BloccaProporzioni Then
     _Larghezza *= Value / _Altezza
     _Altezza = Value
    Else
     _Altezza = Value
    End If
   End Set
  End Property

  Public Property Larghezza() As Double
   Get
    Return _Larghezza
   End Get
   Set(ByVal Value As Double)
    ' Mirror of the height setter: height is scaled by new width over old width before the width
    ' is stored.
    If _BloccaProporzioni Then
     _Altezza *= Value / _Larghezza
     _Larghezza = Value
    Else
     _Larghezza = Value
    End If
   End Set
  End Property

  ''' <summary>
  ''' Switching the lock only changes how later sets behave; the stored sizes stay as they are.
  ''' </summary>
  Public Property BloccaProporzioni() As Boolean
   Get
    Return _BloccaProporzioni
   End Get
   Set(ByVal Value As Boolean)
    _BloccaProporzioni = Value
   End Set
  End Property

 End Class

 ''' <summary>
 ''' Pixel counts are fixed at construction, while the per-pixel distances in mm can be changed; the
 ''' DPI values are always derived from those distances, not stored.
 ''' </summary>
 Public Class ImageInfo

  '-----
  Private _PixelOrizzontali As Integer
  Private _PixelVerticali As Integer
  Private _DistanzaOrizzontale As Double 'In Mm
  Private _DistanzaVerticale As Double 'In Mm
  Private _BloccaProporzioni As Boolean

  '----------

  Public Sub New()
   ' The distances start at 0. Until they are set, both DPI properties divide by zero and return
   ' Infinity. With the lock on, a distance set from 0 has no ratio to keep, so it is set alone.
   _BloccaProporzioni = True
   _DistanzaVerticale = 0
   _DistanzaOrizzontale = 0
  End Sub

  Public Sub New(ByVal Img As System.Drawing.Image)
   _BloccaProporzioni = True
   _PixelVerticali = Img.Height
   _PixelOrizzontali = Img.Width
   ' Each per-pixel distance is Costanti.KPollice2mm divided by the image's resolution, so the DPI
   ' properties give back the bitmap's own resolution.
   _DistanzaVerticale = Costanti.KPollice2mm / Img.VerticalResolution
   _DistanzaOrizzontale = Costanti.KPollice2mm / Img.HorizontalResolution
  End Sub

  Public Sub New(ByVal PixelOrizzontali As Integer, ByVal PixelVerticali As Integer, ByVal DistanzaOrizzontale As Double, ByVal DistanzaVerticale As Double)
   _BloccaProporzioni = True
   _DistanzaVerticale = DistanzaVerticale
   _DistanzaOrizzontale = DistanzaOrizzontale
   _PixelOrizzontali = PixelOrizzontali
   _PixelVerticali = PixelVerticali
  End Sub


  Public ReadOnly Property DPIOrizzontali() As Double
   Get
    ' Inverse of the image constructor: halving a distance doubles the DPI on that axis.
    Return Costanti.KPollice2mm / _DistanzaOrizzontale
   End Get
  End Property

  Public ReadOnly Property DPIVerticali() As Double
   Get
    Return Costanti.KPollice2mm / _DistanzaVerticale
   End Get
  End Property

  Public Property DistanzaVerticale() As Double
   Get
    Return _DistanzaVerticale
   End Get
   Set(ByVal Value As Double)
    ' The non-zero check avoids dividing by a zero distance. Example: lock on, vertical 0.1 and
    ' horizontal 0.2; setting vertical to 0.05 makes horizontal 0.1.
    If _BloccaProporzioni AndAlso _DistanzaVerticale <> 0 Then
     _DistanzaOrizzontale *= Value / _DistanzaVerticale
     _DistanzaVerticale = Value
    Else
     _DistanzaVerticale = Value
    End If
   End Set
  End Property

  Public Property DistanzaOrizzontale() As Double
   Get
    Return _DistanzaOrizzontale
   End Get
   Set(ByVal Value As Double)
    ' Same rule as the vertical setter with the axes swapped.
    If _BloccaProporzioni AndAlso _DistanzaOrizzontale <> 0 Then
     _DistanzaVerticale *= Value / _DistanzaOrizzontale
     _DistanzaOrizzontale = Value
    Else
     _DistanzaOrizzontale = Value
    End If
   End Set
  End Property

  ''' <summary>
  ''' The Integer field widens to Double, so callers get a whole-number Double.
  ''' </summary>
  Public ReadOnly Property PixelOrizzontali() As Double
   Get
    Return _PixelOrizzontali
   End Get
  End Property

  Public ReadOnly Property PixelVerticali() As Double
   Get
    Return _PixelVerticali
   End Get
  End Property

  Public Property BloccaProporzioni() As Boolean
   Get
    Return _BloccaProporzioni
   End Get
   Set(ByVal Value As Boolean)
    _BloccaProporzioni = Value
   End Set
  End Property

 End Class

#End Region

#Region " Oggetti per integrazione componenti M030led "

 Public Class DS4Penna

  Private _laser As DS4Core
  Private _Numero As Integer
  Private _Abilitata As Boolean
  Private _Potenza As Double
  Private _Periodo As Double
  Public VelocitaMark As DS4Velocita
  Private _Img As Bitmap
  Private _colore As Color

  ''' <summary>
  ''' _laser has to be stored first because the Periodo setter clamps against its limits. Potenza
  ''' and Periodo go through their setters, so the core's defaults are clamped too. The speed is
  ''' cloned, so changing this pen's VelocitaMark leaves the core default untouched. For any tipo
  ''' other than Raster or Vettoriale the pen has no image and an empty color.
  ''' </summary>
  Public Sub New(ByVal Numero As Integer, ByVal tipo As TipoOggetto, ByRef Laser As DS4Core)
   _laser = Laser
   _Numero = Numero
   _Abilitata = True
   Me.Potenza = _laser.DefaultPotenza
   Me.Periodo = _laser.DefaultPeriodo
   VelocitaMark = _laser.DefaultVelocitaMark.Clone
   If tipo = TipoOggetto.Raster Then
    _Img = CreateGray(Numero)
    _colore = CreateGrayColor(Numero)
   ElseIf tipo = TipoOggetto.Vettoriale Then
    _Img = CreateRGB(Numero)
    _colore = CreateRGBColor(Numero)
   End If
  End Sub

  ''' <summary>
  ''' Draws a 16x16 swatch at 50 dpi filled with the pen's gray. The Graphics is disposed here,
  ''' while the bitmap goes back to the caller to be kept as the pen's image.
  ''' </summary>
  Private Function CreateGray(ByVal indiceColore As Integer) As Bitmap
   Dim tmp As New Bitmap(16, 16)
   tmp.SetResolution(50, 50)
   Dim gfx As Graphics
   gfx = Graphics.FromImage(tmp)
   Using pennello As New SolidBrush(CreateGrayColor(indiceColore))
    gfx.FillRectangle(pennello, New Rectangle(0, 0, 16, 16))
   End Using
   gfx.Dispose()
   gfx = Nothing
   Return tmp
  End Function

  Private Function CreateRGB(ByVal indicePenna As Integer) As Bitmap
   Dim tmp As New Bitmap(16, 16)
   tmp.SetResolution(50, 50)
   Dim gfx As Graphics
   gfx = Graphics.FromImage(tmp)
   Using pennello As New SolidBrush(CreateRGBColor(indicePenna))
    gfx.FillRectangle(pennello, New Rectangle(0, 0, 16, 16))
   End Using
   gfx.Dispose()
   gfx = Nothing
   Return tmp
  End Function

  Private Function CreateGrayColor(ByVal indiceColore As Integer) As Color
   ' Gray level is 255 minus the index: pen 0 is white, pen 55 is (200,200,200) and pen 255 is
   ' black. An index outside 0 to 255 gives an invalid component, and Color.FromArgb throws
   ' ArgumentException.
   Return Color.FromArgb(255, 255 - indiceColore, 255 - indiceColore, 255 - indiceColore)
  End Function

  Private Function CreateRGBColor(ByVal indicePenna As Integer) As Color
   Dim c As Color
   ' Only pens 1 to 8 get distinct colors; every other number falls to black, the same as pen 1.
   Select Case indicePenna
    Case 1
     c = Color.Black
    Case 2
     c = Color.Red
    Case 3
     c = Color.Yellow
    Case 4
     c = Color.Green
    Case 5
     c = Color.LightBlue
    Case 6
     c = Color.Violet
    Case 7
     c = Color.Blue
    Case 8
     c = Color.Brown
    Case Else
     c = Color.Black
   End Select
   Return c
  End Function

  Property Potenza() As Double
   Get
    Return _Potenza
   End Get
   Set(ByVal Value As Double)
    ' Power is clamped to the range 0 to 100 rather than rejected.
    If Value < 0 Then
     _Potenza = 0
    ElseIf Value > 100 Then
     _Potenza = 100
    Else
     _Potenza = Value
    End If
   End Set
  End Property

  Property Periodo() As Double
   Get
    Return _Periodo
   End Get
   Set(ByVal Value As Double)
    ' Clamped against the core's limits as they are at the moment of the set; a later change to
    ' those limits does not re-clamp a stored period.
    If Value < _laser.PeriodoMinimo Then
     _Periodo = _laser.PeriodoMinimo
    ElseIf Value > _laser.PeriodoMassimo Then
     _Periodo = _laser.PeriodoMassimo
    Else
     _Periodo = Value
    End If
   End Set
  End Property

  Property Frequenza() As Integer
   Get
    ' Frequency is 1000000 / Periodo, rounded: a period of 20 gives 50000.
    Return RoundInt(1 / _Periodo * 1000000, TipoArrotondamento.Matematico)
   End Get
   Set(ByVal Value As Integer)
    ' The period is 1000000 / Value passed to Round with a step of 0.1, then clamped by Periodo:
    ' 30000 gives 33.33, stored as 33.3.
    Periodo = Round(1 / (Value / 1000000), 0.1, TipoArrotondamento.Matematico)
   End Set
  End Property

  Property Abilitata() As Boolean
   Get
    Return _Abilitata
   End Get
   Set(ByVal Value As Boolean)
    _Abilitata = Value
   End Set
  End Property

  ReadOnly Property Immagine() As Image
   Get
    ' Returns the pen's own bitmap, so disposing it through this property leaves the pen with a
    ' disposed image.
    Return _Img
   End Get
  End Property

  ReadOnly Property Numero() As Integer
   Get
    Return _Numero
   End Get
  End Property

  Property Colore() As Color
   Get
    Return _colore
   End Get
   Set(ByVal Value As Color)
    ' Setting the color does not redraw Immagine, so the swatch keeps its original fill.
    _colore = Value
   End Set
  End Property

 End Class

 ''' <summary>
 ''' Speed is StepSize divided by Kmm2BIT, over StepTime converted from µs to seconds; both fields
 ''' stay within their setter ranges.
 ''' </summary>
 Public Class DS4Velocita
  Private _StepTime As Integer 'µs
  Private _StepSize As Integer 'bit

  Public Sub New(ByVal UpdateTime As Integer, ByVal UpdateSize As Integer)
   ' Goes through the setters, so out-of-range arguments are clamped, not stored as given.
   StepTime = UpdateTime
   StepSize = UpdateSize
  End Sub

  Public Sub New(ByVal Velocita As Double, ByVal Kmm2bit As Double)
   ' Calls the default property setter, which searches for a step time and step size that reach
   ' the speed.
   Me.Velocita(Kmm2bit) = Velocita
  End Sub

  Property StepTime() As Integer
   Get
    Return _StepTime
   End Get
   Set(ByVal Value As Integer)
    ' Clamped to the range 10 to 65535.
    If Value < 10 Then
     _StepTime = 10
    ElseIf Value > 65535 Then
     _StepTime = 65535
    Else
     _StepTime = Value
    End If
   End Set
  End Property

  Property StepSize() As Integer
   Get
    Return _StepSize
   End Get
   Set(ByVal Value As Integer)
    ' Clamped to the range 1 to 65535.
    If Value < 1 Then
     _StepSize = 1
    ElseIf Value > 65535 Then
     _StepSize = 65535
    Else
     _StepSize = Value
    End If
   End Set
  End Property

  Default Property Velocita(ByVal Kmm2BIT As Double) As Double
   Get
    ' Example: StepSize 100, Kmm2BIT 1000, StepTime 100 gives 100 / 1000 / 0.0001 = 1000.
    Return _StepSize / Kmm2BIT / (_StepTime / 1000000)
   End Get
   Set(ByVal Value As Double)
    ' Two passes: first the smallest step time whose best step size comes within 5% of Value, then
    ' the largest step size within 5% at that time. If a pass finds nothing, that field keeps its
    ' previous value.
    Dim VelocitaCalcolata, Scarto, Precision As Double
    Dim maxStepSize, maxStepTime As Integer
    Dim SizeCorrente As Double
    Dim cntStepTime, cntStepSize As Integer

    maxStepSize = 65535
    maxStepTime = 65535
    Precision = 0.05

    'Trovo il primo asse dei tempi per il quale sono in grado di raggiungere la
    'velocità desiderata
    For cntStepTime = 10 To maxStepTime - 1
     Scarto = Double.MaxValue

     If 1 / Kmm2BIT / (cntStepTime / 1000000) < Value Then
      SizeCorrente = maxStepSize
      VelocitaCalcolata = SizeCorrente / Kmm2BIT / (cntStepTime / 1000000)
      ' Walks the size down from 65535 while the error keeps shrinking, so Scarto ends as the
      ' smallest error found. Example: Kmm2BIT 1000, Value 1000, time 10 gives 100 per size unit,
      ' and the walk stops with error 0 at size 10.
      While Math.Abs(Value - VelocitaCalcolata) < Scarto
       SizeCorrente -= 1
       Scarto = Math.Abs(Value - VelocitaCalcolata)
       VelocitaCalcolata = SizeCorrente / Kmm2BIT / (cntStepTime / 1000000)
      End While
     End If

     ' Accepts the first step time whose best error is under 5% of the target, so shorter step
     ' times always win.
     If Scarto < Value * Precision Then
      Me.StepTime = cntStepTime
      Exit For
     End If
    Next cntStepTime

    For cntStepSize = maxStepSize To 1 Step -1
     VelocitaCalcolata = cntStepSize / Kmm2BIT / (Me.StepTime / 1000000)

     ' Both bounds are strict and the search runs down from 65535, so the largest size inside the
     ' band wins; in the example above that is 10.
     If VelocitaCalcolata < (Value * (1 + Precision)) And VelocitaCalcolata > (Value * (1 - Precision)) Then
      Me.StepSize = cntStepSize
      Exit For
     End If
    Next cntStepSize
   End Set
  End Property

  Function Clone() As DS4Velocita
   ' Goes through the constructor setters, which clamp again; values that are already in range are
   ' copied unchanged.
   Return New DS4Velocita(_StepTime, _StepSize)
  End Function
 End Class

#End Region

#Region " Punti "

 Public Class DS4pointInteger
  Dim _x As Integer
  Dim _y As Integer
  Dim _z As Integer

  Sub New()
   _x = 0
   _y = 0
   _z = 0
  End Sub

  ''' <summary>
  ''' Z defaults to 0 for 2D points.
  ''' </summary>
  Sub New(ByVal x As Integer, ByVal y As Integer)
   _x = x
   _y = y
   _z = 0
  End Sub

  Sub New(ByVal x As Integer, ByVal y As Integer, ByVal z As Integer)
   _x = x
   _y = y
   _z = z
  End Sub

  Property X() As Integer
   Get
    Return _x
   End Get
   Set(ByVal Value As Integer)
    _x = Value
   End Set
  End Property

  Property Y() As Integer
   Get
    Return _y
   End Get
   Set(ByVal Value As Integer)
    _y = Value
   End Set
  End Property

  Property Z() As Integer
   Get
    Return _z
   End Get
   Set(ByVal Value As Integer)
    _z = Value
   End Set
  End Property

  Function ToPoint() As Point
   Return New Point(_x, _y)
  End Function

  Function ToPointf() As PointF
   ' Integer coordinates widen to Single, and Z is dropped.
   Return New PointF(_x, _y)
  End Function

  Function ToDS4pointDouble() As DS4pointDouble
   Return New DS4pointDouble(_x, _y, _z)
  End Function

  ''' <summary>
  ''' Moves the point in place; the parameters shadow the property names, so the additions use the
  ''' arguments.
  ''' </summary>
  Public Sub Offset(ByVal X As Integer, ByVal y As Integer, ByVal z As Integer)
   _x += X
   _y += y
   _z += z
  End Sub

  Public Sub Offset(ByVal Punto As DS4pointInteger)
   _x += Punto.X
   _y += Punto.Y
   _z += Punto.Z
  End Sub

  Public Shared Function ToArrayPoint(ByVal ArrayDS4pointInteger() As DS4pointInteger) As Point()
   ' An empty input gives an empty array, and a Nothing element throws when it is converted.
   Dim Tmp(ArrayDS4pointInteger.Length - 1) As Point
   For i As Integer = 0 To ArrayDS4pointInteger.Length - 1
    Tmp(i) = ArrayDS4pointInteger(i).ToPoint
   Next i
   Return Tmp
  End Function

  Public Shared Function ToArrayPointF(ByVal ArrayDS4pointInteger() As DS4pointInteger) As PointF()
   Dim Tmp(ArrayDS4pointInteger.Length - 1) As PointF
   For i As Integer = 0 To ArrayDS4pointInteger.Length - 1
    Tmp(i) = ArrayDS4pointInteger(i).ToPointf
   Next i
   Return Tmp
  End Function

  Public Shared Function ToArrayDS4pointDouble(ByVal ArrayDS4pointInteger() As DS4pointInteger) As DS4pointDouble()
   Dim Tmp(ArrayDS4pointInteger.Length - 1) As DS4pointDouble
   For i As Integer = 0 To ArrayDS4pointInteger.Length - 1
    Tmp(i) = ArrayDS4pointInteger(i).ToDS4pointDouble
   Next i
   Return Tmp
  End Function

 End Class

 Public Class DS4pointDouble
  Dim _x As Double
  Dim _y As Double
  Dim _z As Double

  Sub New()
   _x = 0
   _y = 0
   _z = 0
  End Sub

  Sub New(ByVal x As Double, ByVal y As Double)
   _x = x
   _y = y
   _z = 0
  End Sub

  Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
   _x = x
   _y = y
   _z = z
  End Sub

  Property X() As Double
   Get
    Return _x
   End Get
   Set(ByVal Value As Double)
    _x = Value
   End Set
  End Property

  Property Y() As Double
   Get
    Return _y
   End Get
   Set(ByVal Value As Double)
    _y = Value
   End Set
  End Property

  Property Z() As Double
   Get
    Return _z
   End Get
   Set(ByVal Value As Double)
    _z = Value
   End Set
  End Property

  Function ToPoint() As Point
   ' CInt rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4; values outside the Integer
   ' range throw OverflowException.
   Return New Point(CInt(_x), CInt(_y))
  End Function

  Function ToPointF() As PointF
   ' The narrowing to Single can lose precision on large or finely detailed coordinates.
   Return New PointF(CSng(_x), CSng(_y))
  End Function

  Function ToDS4pointInteger() As DS4pointInteger
   ' Z is rounded with the same CInt rule as X and Y.
   Return New DS4pointInteger(CInt(_x), CInt(_y), CInt(_z))
  End Function

  Public Sub Offset(ByVal X As Double, ByVal y As Double, ByVal z As Double)
   _x += X
   _y += y
   _z += z
  End Sub

  Public Sub Offset(ByVal Punto As DS4pointDouble)
   _x += Punto.X
   _y += Punto.Y
   _z += Punto.Z
  End Sub

  Public Shared Function ToArrayPoint(ByVal ArrayDS4pointDouble() As DS4pointDouble) As Point()
   ' Each element is converted with ToPoint, so the same rounding and overflow rules apply element
   ' by element.
   Dim Tmp(ArrayDS4pointDouble.Length - 1) As Point
   For i As Integer = 0 To ArrayDS4pointDouble.Length - 1
    Tmp(i) = ArrayDS4pointDouble(i).ToPoint
   Next i
   Return Tmp
  End Function

  Public Shared Function ToArrayPointF(ByVal ArrayDS4pointDouble() As DS4pointDouble) As PointF()
   Dim Tmp(ArrayDS4pointDouble.Length - 1) As PointF
   For i As Integer = 0 To ArrayDS4pointDouble.Length - 1
    Tmp(i) = ArrayDS4pointDouble(i).ToPointF
   Next i
   Return Tmp
  End Function

  Public Shared Function ToArrayDS4pointInteger(ByVal ArrayDS4pointDouble() As DS4pointDouble) As DS4pointInteger()
   Dim Tmp(ArrayDS4pointDouble.Length - 1) As DS4pointInteger
   For i As Integer = 0 To ArrayDS4pointDouble.Length - 1
    Tmp(i) = ArrayDS4pointDouble(i).ToDS4pointInteger
   Next i
   Return Tmp
  End Function

 End Class

#End Region

End Class
