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

    ' Bases 10 and 4, left leg 5 leaning outwards (offset -3, height 4): the left angle is obtuse.
    ' Bases 7 and 4 with legs 5 and 4: the right leg stands upright.
    <Fact>
    Public Sub Trapezoid_ObtuseAndRightAngles()
        Dim Obtuse As New modMath.MathTrapezoidClass(10, 4, 5, System.Math.Sqrt(97))
        Assert.Equal(126.87, Obtuse.GetLeftBaseDegreeAngle(), 2)
        Dim Upright As New modMath.MathTrapezoidClass(7, 4, 5, 4)
        Assert.Equal(90.0, Upright.GetRightBaseDegreeAngle(), 2)
        Assert.Equal(53.13, Upright.GetLeftBaseDegreeAngle(), 2)
    End Sub

    <Fact>
    Public Sub IsLarger_LongerStringWithSamePrefix_IsLarger()
        Assert.True(modMath.IsLarger("ab", "a"))
        Assert.False(modMath.IsLarger("a", "ab"))
    End Sub

    <Fact>
    Public Sub KHzMhzToHz_ReadsAUnitAfterASpace()
        Assert.Equal(10000000.0F, modMath.kHzMhzToHz("10 MHz"))
    End Sub
End Class
