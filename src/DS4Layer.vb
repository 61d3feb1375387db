Option Explicit On
Option Strict On

Public Class DS4Layer
    Public Oggetti As New List(Of DS4obj)
    Private _Nome As String
    Private _objSelected As Integer = -1
    ''' <summary>
    ''' The layer's default name is built from the number passed in, so New(3) starts as "Layer 3".
    ''' </summary>
    Public Sub New(ByVal Numero As Integer)
        _Nome = "Layer " & Numero.ToString
    End Sub
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            ' An empty string or Nothing compares equal to "" in VB, so either one leaves the
            ' previous name in place.
            If Not Value = "" Then _Nome = Value
        End Set
    End Property
    Public Property ObjectSelected() As Integer
        Get
            Return _objSelected
        End Get
        Set(ByVal value As Integer)
            If Not IsNothing(Oggetti) Then
                ' A value at or above Count is ignored and the previous selection is kept. For
                ' example, with 3 objects, setting 5 keeps the old index.
                If value < Oggetti.Count Then
                    _objSelected = value
                End If
            Else
                ' Oggetti is a public field and can be set to Nothing from outside; the selection
                ' then falls back to -1, meaning nothing is selected.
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
            ' Any stored index above -1 is read straight from Oggetti.
            If _objSelected > -1 Then
                Return Oggetti.Item(_objSelected)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Swaps the two entries rather than shifting the others: on [A,B,C], SpostaObj(0,2) gives
    ''' [C,B,A]. Nothing happens unless both indexes are within 0..Count-1.
    ''' </summary>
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
