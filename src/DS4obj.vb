Imports System.Drawing
Imports DS4Core.DS4Core
Imports DS4Core.DS4components
Imports System.Xml
Imports System.Math


''' <summary>
''' Abstract base for a job object: it holds the state shared by every subclass (core reference,
''' name, type, icon, position, size, rotation, repetition count, pen array, file path), while
''' geometry, drawing, timing and XML output are left to the subclasses.
''' </summary>
Public MustInherit Class DS4obj 'classe primitiva di un generico oggetto del JOB
    Protected _laser As DS4Core
    Protected _Nome As String
    Private _Tipo As TipoOggetto
    Protected _Icona As Icon 'icona dell'oggetto
    Protected _posizione As DS4pointDouble
    Protected _dimensione As DimensioneObj
    Protected _Rotazione As Double
    ''' <summary>
    ''' Starts at 1, so a new object runs once unless Ripetizioni is changed.
    ''' </summary>
    Protected _Ripetizioni As Integer = 1
    Protected _Penne() As DS4Penna
    Protected _PathFile As String

    ''' <summary>
    ''' Laser is passed ByRef but is only stored, so the object keeps its own reference to the
    ''' caller's core.
    ''' </summary>
    Public Sub New(ByRef Laser As DS4Core, ByVal Nome As String, ByVal Tipo As TipoOggetto)
        _laser = Laser
        _Nome = Nome
        _Tipo = Tipo
    End Sub
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            _Nome = Value
        End Set
    End Property
    Public ReadOnly Property Tipo() As TipoOggetto
        Get
            Return _Tipo
        End Get
    End Property
    ''' <summary>
    ''' No type is declared, so the property is typed Object.
    ''' </summary>
    Public ReadOnly Property PathFile()
        Get
            Return _PathFile
        End Get
    End Property
    Public Property Rotazione() As Double
        Get
            Return _Rotazione
        End Get
        Set(ByVal value As Double)
            _Rotazione = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as Integer but exposed as UInteger; a value above Integer.MaxValue makes CInt raise
    ''' an OverflowException in the setter.
    ''' </summary>
    Public Property Ripetizioni() As UInteger
        Get
            Return CUInt(_Ripetizioni)
        End Get
        Set(ByVal value As UInteger)
            If value >= 0 Then
                _Ripetizioni = CInt(value)
            Else
                _Ripetizioni = 0
            End If
        End Set
    End Property
    Public ReadOnly Property Icona() As Icon
        Get
            Return _Icona
        End Get
    End Property

    ''' <summary>
    ''' Value-type fields set to Nothing go back to their defaults, so after this call Ripetizioni
    ''' reads 0, Rotazione 0 and Tipo the first TipoOggetto member; the icon is dropped, not
    ''' disposed.
    ''' </summary>
    Public Overridable Sub Dispose()
        _laser = Nothing
        _Nome = Nothing
        _Tipo = Nothing
        _Icona = Nothing
        _posizione = Nothing
        _dimensione = Nothing
        _Rotazione = Nothing
        _Ripetizioni = Nothing
        _Penne = Nothing
        _PathFile = Nothing
    End Sub

    'metodi dichiarati
    Public MustOverride Sub Execute()
    Public MustOverride Sub Ingombro()

    ''' <summary>
    ''' As the Default property, obj(unit) reads or writes the size in the requested unit.
    ''' </summary>
    Default Public MustOverride Property Dimensione(ByVal unita As UnitaMisura) As DimensioneObj
    Public MustOverride Property Posizione(ByVal unita As UnitaMisura) As DS4pointDouble
    Public MustOverride ReadOnly Property Centro(ByVal unita As UnitaMisura) As DS4pointDouble
    Public MustOverride Function TM() As Double
    Public MustOverride Sub ToXML(ByRef writer As XmlWriter)

    ''' <summary>
    ''' The TipoCentro argument picks the reference point for the coordinate, the object centre
    ''' unless TopLeft is passed.
    ''' </summary>
    Public MustOverride Property X(ByVal unita As UnitaMisura, Optional ByVal tipo As TipoCentro = TipoCentro.CentroOggetto) As Double
    Public MustOverride Property Y(ByVal unita As UnitaMisura, Optional ByVal tipo As TipoCentro = TipoCentro.CentroOggetto) As Double
    Public MustOverride Property Z(ByVal unita As UnitaMisura, Optional ByVal tipo As TipoCentro = TipoCentro.CentroOggetto) As Double
    Public MustOverride Property Larghezza(ByVal unita As UnitaMisura) As Double
    Public MustOverride Property Altezza(ByVal unita As UnitaMisura) As Double
    Public MustOverride Property BloccaProporzioni() As Boolean
    ''' <summary>
    ''' Returns the corner points in the requested unit, rotated by the object's rotation unless
    ''' Ruota is False.
    ''' </summary>
    Public MustOverride Function Angoli(ByVal unita As UnitaMisura, Optional ByVal Ruota As Boolean = True) As DS4pointDouble()

    Public MustOverride Property Penna(ByVal indicePenna As Integer) As DS4Penna
    Public MustOverride ReadOnly Property GetPenCount() As Integer

    ''' <summary>
    ''' Receives the target Graphics and the corners already converted to integer points.
    ''' </summary>
    Public MustOverride Sub Draw(ByRef e As System.Drawing.Graphics, ByVal Ang() As DS4pointInteger)
End Class
