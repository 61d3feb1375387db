' Stand-in for MathNet.Iridium's MathNet.Numerics.Trig, which no registry serves (the served
' MathNet.Numerics names these Sin and Cos). Only the members that globali.RuotaPunto calls.
Namespace MathNet.Numerics
    Public Module Trig
        Public Function DegreeToRadian(ByVal degree As Double) As Double
            Return degree * Math.PI / 180
        End Function

        Public Function Sine(ByVal radian As Double) As Double
            Return Math.Sin(radian)
        End Function

        Public Function Cosine(ByVal radian As Double) As Double
            Return Math.Cos(radian)
        End Function
    End Module
End Namespace
