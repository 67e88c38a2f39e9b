Imports MAINInterface.TB.Math

Public Class ModMathTests
    ' Bases 10 and 4 with legs 5 and 5 give height 4, area 28 and base angles of 53.13°.
    ' 1500 Hz with one digit shows 1.5 KHz.
    <Fact>
    Public Sub TrapezoidAndHzToKhzMhz_GiveExactValues()
        Dim Trapezoid As New modMath.MathTrapezoidClass(10, 4, 5, 5)
        Assert.Equal(28.0, Trapezoid.GetSquare(), 6)
        Assert.Equal(53.13, Trapezoid.GetLeftBaseDegreeAngle())
        Assert.Equal(53.13, Trapezoid.GetRightBaseDegreeAngle())

        Assert.Equal(String.Format("{0:0.0}KHz", 1.5), modMath.HzToKhzMhz(1500))
    End Sub
End Class
