' Bit helpers on Object-typed values: single bits are set, cleared, read or flipped through a
' power-of-two mask. ToBinary builds the bit string that ComplementByte trims to eight bits, and
' CalcCheckSumSHS chains both to invert a value's low byte.
Imports System.Text

Public Module Binary
    Public Sub ClearBit(ByRef _Byte, ByVal nBit)
        Dim Mask As Integer = 2 ^ nBit
        _Byte = _Byte And Not (Mask)
    End Sub

    Public Function ReadBit(ByVal _Byte, ByVal nBit) As Boolean
        Dim Mask As Integer = 2 ^ nBit
        ReadBit = ((_Byte And Mask) > 0)
    End Function

    ''' <summary>
    ''' Example: ReadBits(180, 2, 3) masks bits 2 to 4 (28), leaving 20, shifted right to 5.
    ''' </summary>
    Public Function ReadBits(ByVal _Byte, ByVal StartBit, ByVal nBit) As Integer
        Dim Mask As Long = 0
        For n As Integer = StartBit To StartBit + nBit - 1
            Mask = Mask Or CLng(2 ^ n)
        Next
        Return (_Byte And Mask) >> StartBit
    End Function

    Public Sub SetBit(ByRef _Byte, ByVal nBit)
        Dim Mask As Integer = 2 ^ nBit
        _Byte = _Byte Or Mask
    End Sub

    ''' <summary>
    ''' Unlike the other helpers, MyBit counts from 1 here.
    ''' </summary>
    Public Sub ToggleBit(ByRef MyByte, ByVal MyBit)
        Dim Mask As Integer = 2 ^ (MyBit - 1)
        MyByte = MyByte Xor Mask
    End Sub

    Public Function ToBinary(ByVal Num As Decimal) As String
        Dim sb As New StringBuilder
        Dim Neg As Boolean = False
        ' Negatives are shown in two's complement: -1 becomes 0, whose inverted "1" is padded with
        ' ones to 32 characters.
        If Num < 0 Then Neg = True : Num = -Num - 1
        Do
            sb.Insert(0, IIf(Num / 2 <> Int(Num / 2), 1, 0))
            Num = Int(Num / 2)
        Loop While Num <> 0
        If Neg Then sb = sb.Replace("0", "_").Replace("1", "0").Replace("_", "1").Insert(0, "1", 32 - sb.Length)
        Return sb.ToString()
    End Function


    Public Sub ComplementByte(ByRef _Byte, ByVal nBit)
        _Byte = Not (_Byte)
        'converte in bit
        Dim strByte As String = ToBinary(_Byte)
        'cancella i bit eccedenti
        While strByte.Length > 8
            strByte = strByte.Remove(0, 1)
        End While
        'legge i 8 bit del Byte
        _Byte = Convert.ToInt32(strByte, 2)
    End Sub

    ''' <summary>
    ''' Example: 300 keeps its low byte 44, complemented to 211.
    ''' </summary>
    Public Function CalcCheckSumSHS(ByRef Value) As Integer
        CalcCheckSumSHS = Convert.ToUInt32(Right(ToBinary(Value), 8), 2)
        Dim MyValue As Object = CalcCheckSumSHS
        ComplementByte(MyValue, 8)
        CalcCheckSumSHS = MyValue
    End Function
End Module
