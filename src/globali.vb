Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports DS4Core.DS4components
Imports System.Math
Imports System.IO
Imports System.Xml

''' <summary>
''' Shared helpers for the job objects: point rotation, polygon and segment geometry, GDI+
''' colour-matrix image transforms, a simple XML value lookup and rounding to a step.
''' </summary>
Public Module globali
    Public Structure Costanti
        Private Nulla As Integer
        ''' <summary>
        ''' Millimetres per inch.
        ''' </summary>
        Public Const KPollice2mm As Double = 25.4
    End Structure
    Public Enum UnitaMisura
        Millimetri
        Bits
        Pixels
    End Enum
    Public Enum TipoCentro
        CentroOggetto
        TopLeft
    End Enum
    Public Enum TipoArrotondamento
        Matematico
        Eccesso
        Difetto
    End Enum
    ''' <summary>
    ''' Shifts Punto so centro is the origin, rotates it and shifts it back. Because the angle is
    ''' negated, the formulas work out to a standard rotation by +Angolo degrees. Example: Punto
    ''' (1,0), centro (0,0), Angolo 90 gives radians -π/2, srY = -1, srX = 0, so X = 0 and Y = 1,
    ''' giving (0,1). With screen Y pointing down, this looks clockwise.
    ''' </summary>
    Public Function RuotaPunto(ByVal Punto As DS4pointDouble, ByVal centro As DS4pointDouble, ByVal Angolo As Double) As DS4pointDouble
        Dim tempoX As Double, tempoy As Double, srX As Double, srY As Double, Result As New DS4pointDouble(Punto.X - centro.X, Punto.Y - centro.Y)
        Dim radAngolo As Double = MathNet.Numerics.Trig.DegreeToRadian(-Angolo)
        With Result
            srY = MathNet.Numerics.Trig.Sine(radAngolo)
            srX = MathNet.Numerics.Trig.Cosine(radAngolo)
            tempoX = .X : tempoy = .Y
            .X = (tempoX * srX) + (tempoy * srY) '* la formula originale ha il seno del cos --> -sin
            .Y = (-tempoX * srY) + (tempoy * srX) '* la formula originale ha il seno del cos --> -sin
        End With
        Result.X += centro.X : Result.Y += centro.Y
        Return Result
    End Function
    ''' <summary>
    ''' Colour matrix negates R, G and B and adds 1, so each channel c becomes 1 - c and alpha is
    ''' unchanged (red becomes cyan). The result is a new Bitmap that the caller must dispose.
    ''' </summary>
    Public Function InvertiColoriImmmagine(ByVal originalImg As Image) As Image
        Dim newImg As New Bitmap(originalImg.Width, originalImg.Height)
        'create the negative color matrix
        Dim colorMatrix As ColorMatrix = New ColorMatrix(New Single()() _
            {New Single() {-1, 0, 0, 0, 0}, _
             New Single() {0, -1, 0, 0, 0}, _
             New Single() {0, 0, -1, 0, 0}, _
             New Single() {0, 0, 0, 1, 0}, _
             New Single() {1, 1, 1, 0, 1}})

        'create some image attributes
        Dim attributes As ImageAttributes = New ImageAttributes
        ' The Finally block releases the ImageAttributes even when drawing throws.
        Try
            'set the color matrix attribute
            attributes.SetColorMatrix(colorMatrix)
            'draw the original image on the new image
            'using the image attributes
            Using g As Graphics = Graphics.FromImage(newImg)
                g.DrawImage(originalImg, New Rectangle(0, 0, originalImg.Width, originalImg.Height), _
                    0, 0, originalImg.Width, originalImg.Height, GraphicsUnit.Pixel, attributes)
            End Using
        Finally : attributes.Dispose()
        End Try
        Return newImg
    End Function
    ''' <summary>
    ''' Works in place: the image is drawn onto itself, with each channel set to 0.3R + 0.59G +
    ''' 0.11B and alpha kept. Example: pure red 255 becomes about 76 in all three channels.
    ''' Graphics.FromImage raises an exception for indexed-pixel-format images, and that exception
    ''' is rethrown.
    ''' </summary>
    Public Sub ToScalaDiGrigi(ByRef originalImg As Image)
        'create a color matrix object 
        Dim grayMatrix As ColorMatrix
        Dim attributes As ImageAttributes = Nothing
        Dim g As Graphics = Nothing
        Dim bound As Rectangle
        Try
            grayMatrix = New ColorMatrix(New Single()() _
                {New Single() {0.3, 0.3, 0.3, 0, 0}, _
                 New Single() {0.59, 0.59, 0.59, 0, 0}, _
                 New Single() {0.11, 0.11, 0.11, 0, 0}, _
                 New Single() {0, 0, 0, 1, 0}, _
                 New Single() {0, 0, 0, 0, 0}})
            'create some image attributes
            attributes = New ImageAttributes
            'set the color matrix attribute
            attributes.SetColorMatrix(grayMatrix)
            ' Bounds are taken in pixels so the destination rectangle covers the whole image.
            bound = Rectangle.Round(originalImg.GetBounds(GraphicsUnit.Pixel))
            g = Graphics.FromImage(originalImg)
            'draw the original image on the new image
            'using the gray scale color matrix
            g.DrawImage(originalImg, bound, 0, 0, originalImg.Width, originalImg.Height, GraphicsUnit.Pixel, attributes)
            g.Dispose()
            attributes.Dispose()
        Catch ex As Exception
            grayMatrix = Nothing
            attributes.Dispose()
            bound = Nothing
            If g IsNot Nothing Then g.Dispose()
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Multiplies alpha by Opacity and leaves colour alone: 0.5 halves every pixel's alpha, and 0
    ''' makes the image fully transparent. Returns a new Bitmap.
    ''' </summary>
    Public Function ImageTrasparent(ByVal originalImg As Image, ByVal Opacity As Double) As Image
        Dim newImg As New Bitmap(originalImg.Width, originalImg.Height)
        'create the opacity color matrix
        Dim colorMatrix As ColorMatrix = New ColorMatrix(New Single()() _
            {New Single() {1, 0, 0, 0, 0}, _
             New Single() {0, 1, 0, 0, 0}, _
             New Single() {0, 0, 1, 0, 0}, _
             New Single() {0, 0, 0, CType(Opacity, Single), 0}, _
             New Single() {0, 0, 0, 0, 1}})

        'create some image attributes
        Dim attributes As ImageAttributes = New ImageAttributes
        Try
            'set the color matrix attribute
            attributes.SetColorMatrix(colorMatrix)
            'draw the original image on the new image
            'using the image attributes
            Using g As Graphics = Graphics.FromImage(newImg)
                g.DrawImage(originalImg, New Rectangle(0, 0, originalImg.Width, originalImg.Height), _
                    0, 0, originalImg.Width, originalImg.Height, GraphicsUnit.Pixel, attributes)
            End Using
        Finally : attributes.Dispose()
        End Try
        Return newImg
    End Function
    ''' <summary>
    ''' Even-odd ray casting. For each edge (j,i) that straddles the horizontal line through p, it
    ''' finds the X where the edge crosses that line and toggles c if that X is left of p; an odd
    ''' count means inside. Because the test uses &lt; on one end and &gt;= on the other, horizontal
    ''' edges never reach the division. Example: square (0,0),(2,0),(2,2),(0,2) with p (1,1) toggles
    ''' only on the edge at x=0, so the result is True. An empty array returns False.
    ''' </summary>
    Public Function InsidePolygon(ByVal Polygon() As DS4pointDouble, ByVal p As DS4pointDouble) As Boolean
        Dim i, j As Integer, c As Boolean = False
        Dim n As Integer = Polygon.Length
        j = n - 1
        For i = 0 To n - 1
            If ((Polygon(i).Y < p.Y AndAlso Polygon(j).Y >= p.Y) OrElse (Polygon(j).Y < p.Y AndAlso Polygon(i).Y >= p.Y)) Then
                If (Polygon(i).X + (p.Y - Polygon(i).Y) / (Polygon(j).Y - Polygon(i).Y) * (Polygon(j).X - Polygon(i).X) < p.X) Then c = Not (c)
            End If
            j = i
        Next i
        InsidePolygon = c
    End Function
    ''' <summary>
    ''' Treats the segments parametrically: ua and ub are the fractions along a and b where their
    ''' lines meet. Example: a (0,0)-(2,2) and b (0,2)-(2,0) give denominator -8, ua = ub = 0.5, so
    ''' the result is (1,1).
    ''' </summary>
    Public Function IntersectSegment(ByVal a1 As DS4pointDouble, _
                                     ByVal a2 As DS4pointDouble, _
                                     ByVal b1 As DS4pointDouble, _
                                     ByVal b2 As DS4pointDouble) As DS4pointDouble
        Dim Result As New DS4pointDouble
        Dim Ua_numerator As Double, Ub_numerator As Double, denominator As Double
        'vedi wikipedia
        denominator = ((b2.Y - b1.Y) * (a2.X - a1.X)) - ((b2.X - b1.X) * (a2.Y - a1.Y))
        Ua_numerator = ((b2.X - b1.X) * (a1.Y - b1.Y)) - ((b2.Y - b1.Y) * (a1.X - b1.X))
        Ub_numerator = ((a2.X - a1.X) * (a1.Y - b1.Y)) - ((a2.Y - a1.Y) * (a1.X - b1.X))

        ' For parallel or collinear segments, and for lines that meet outside either segment, the
        ' returned point is the one left by the parameterless constructor.
        If denominator = 0 Then Return Result 'parallel lines or on same lines
        Dim ua As Double = Ua_numerator / denominator
        Dim ub As Double = Ub_numerator / denominator

        If ua >= 0 And ua <= 1 And ub >= 0 And ub <= 1 Then
            'Get the intersection point.
            Result.X = a1.X + (ua * (a2.X - a1.X))
            Result.Y = a1.Y + (ua * (a2.Y - a1.Y))
        End If
        Return Result
    End Function
    Public Function DistanzaTraPunti(ByVal pos1 As DS4pointDouble, ByVal pos2 As DS4pointDouble) As Double
        Return Sqrt((Pow(pos2.X - pos1.X, 2)) + (Pow(pos2.Y - pos1.Y, 2)))
    End Function

    ''' <summary>
    ''' Path is ignored; the stock WinLogo icon is always returned.
    ''' </summary>
    Public Function GetFileIcon(ByVal Path As String) As Icon
        Return SystemIcons.WinLogo
    End Function
    ''' <summary>
    ''' Streams pstrData and counts elements named strSearchElement. Once the count reaches
    ''' iElementSkipCount (0 or 1 both select the first), it returns the named attribute's value if
    ''' that attribute exists, and otherwise the first text node that follows. The scan also stops
    ''' at an end tag with the searched name. strOutString stays empty when nothing matches.
    ''' </summary>
    Public Sub ReadFromXML(ByVal pstrData As String, _
                           ByVal iElementSkipCount As Integer, _
                           ByVal strSearchElement As String, _
                           ByVal strSearchAttribute As String, _
                           ByRef strOutString As String)
        strOutString = ""
        If pstrData.Length = 0 Then Exit Sub
        Dim stringReader As New System.IO.StringReader(pstrData)
        Dim objXML As New XmlTextReader(stringReader)
        Dim boolContinue As Boolean = True
        Dim boolFound As Boolean = False
        Dim iElementCounter As Integer = 0
        While (boolContinue)
            ' The first pass sees NodeType None, before any Read, and just falls through to Read.
            Select Case objXML.NodeType
                Case Xml.XmlNodeType.Element
                    ' il nome del tag corrisponde con quello cercato search tag
                    If (objXML.Name = strSearchElement) Then
                        ' verifica se il numero di tag deve essere sipped
                        iElementCounter += 1
                        If iElementCounter >= iElementSkipCount Then
                            boolFound = True
                            If strSearchAttribute Is Nothing Then
                            ElseIf (objXML.AttributeCount <> 0) Then
                                If objXML.MoveToAttribute(strSearchAttribute) Then
                                    boolContinue = False
                                    ' If the attribute value has several parts, each one
                                    ' overwrites strOutString, so the last part wins.
                                    Do While objXML.ReadAttributeValue()
                                        strOutString = objXML.Value
                                    Loop
                                End If
                            End If
                            ' An empty element has no text node, so the scan stops here, keeping
                            ' any attribute value already read.
                            If objXML.IsEmptyElement Then
                                ' There no text node.
                                boolContinue = False
                            End If
                        End If
                    End If
                Case XmlNodeType.Text
                    If boolFound Then
                        boolContinue = False
                        strOutString = objXML.Value
                    End If
                Case XmlNodeType.EndElement
                    If (objXML.Name = strSearchElement) Then
                        boolContinue = False
                    End If
            End Select
            If Not (objXML.Read()) Then
                Exit While
            End If
        End While
    End Sub
    ''' <summary>
    ''' Rounds valore to a multiple of arrotondamento. Example: 7.3 with step 0.5 gives v = 14.6, so
    ''' Difetto gives 7.0 and Eccesso and Matematico give 7.5. Math.Round rounds halves to even:
    ''' 1.25 with step 0.5 gives v = 2.5, which rounds to 2, so the result is 1.0.
    ''' </summary>
    Public Function Round(ByVal valore As Double, ByVal arrotondamento As Double, Optional ByVal direzione As TipoArrotondamento = TipoArrotondamento.Matematico) As Double
        Dim v As Double = valore / arrotondamento
        ' Exact multiples come back as the untouched input, with no multiply and so no
        ' floating-point drift.
        If Math.Floor(v) = v Then Return valore
        Select Case direzione
            Case TipoArrotondamento.Difetto : v = Math.Floor(v)
            Case TipoArrotondamento.Eccesso : v = Math.Ceiling(v)
            Case TipoArrotondamento.Matematico : v = Math.Round(v)
        End Select
        Return v * arrotondamento
    End Function
    ''' <summary>
    ''' Same rules with a step of 1: with Matematico, 2.5 gives 2 (round half to even), while
    ''' Eccesso gives 3. A result outside the Integer range makes CInt raise an OverflowException.
    ''' </summary>
    Public Function RoundInt(ByVal valore As Double, Optional ByVal direzione As TipoArrotondamento = TipoArrotondamento.Matematico) As Integer
        Dim v As Double = valore
        If Math.Floor(v) = v Then Return CInt(valore)
        Select Case direzione
            Case TipoArrotondamento.Difetto : v = Math.Floor(v)
            Case TipoArrotondamento.Eccesso : v = Math.Ceiling(v)
            Case TipoArrotondamento.Matematico : v = Math.Round(v)
        End Select
        Return CInt(v)
    End Function
End Module
