Imports System.Numerics
Imports Xunit

Public Class FractionTests

    <Fact>
    Public Sub ArithmeticIsExactAndReduced()
        Dim half As New Fraction(1, 2)
        Dim third As New Fraction(1, 3)

        Assert.Equal("5/6", (half + third).ToString())
        Assert.Equal("1/6", (half - third).ToString())
        Assert.Equal("1/6", (half * third).ToString())
        Assert.Equal("3/2", (half / third).ToString())
        Assert.Equal("8/27", (New Fraction(2, 3) ^ 3).ToString())
        ' 6/4 reduces by 2 to 3/2, and 8/2 reduces to a denominator of 1, which ToString prints as
        ' a bare whole number.
        Assert.Equal("3/2", New Fraction(6, 4).ToString())
        Assert.Equal("4", New Fraction(8, 2).ToString())
        Assert.Equal(0.625, New Fraction(5, 8).ToDouble())
        Assert.Equal(1.25, New Fraction(1.25D).ToDouble())
        Assert.Equal(-0.75, New Fraction(-0.75).ToDouble())
        Assert.Equal(30000.12345, New Fraction(30000.12345).ToDouble())
        ' Parts past 307 digits are scaled down for the Double only; the fraction keeps them.
        Dim big As New Fraction(3 * BigInteger.Pow(10, 320) + 1, BigInteger.Pow(10, 320))
        Assert.Equal(3.0, big.ToDouble())
        ' The numerator comes back unchanged because 3·10^320+1 is odd and does not end in 0 or 5,
        ' so it shares no factor with 10^320.
        Assert.Equal(3 * BigInteger.Pow(10, 320) + 1, big.Numerator)
    End Sub

    <Fact>
    Public Sub ManyDecimalPlacesGiveTheExactFraction()
        ' 2.7182818 has seven decimal places, giving 27182818/10^7, which reduces by 2 to
        ' 13591409/5000000; 1234567 shares no factor with 10^7, so it stays as it is.
        Assert.Equal("13591409/5000000", New Fraction(2.7182818D).ToString())
        Assert.Equal("-1234567/10000000", New Fraction(-0.1234567D).ToString())
    End Sub

    <Fact>
    Public Sub SignsMoveToTheNumerator()
        Assert.Equal("-1/2", New Fraction(2, -4).ToString())
        ' (1/2)/(-3/4) is 4/(-6), which reduces to -2/3 with the sign moved up to the numerator.
        Assert.Equal("-2/3", (New Fraction(1, 2) / New Fraction(-3, 4)).ToString())
        Assert.Equal("-1/3", (-New Fraction(1, 3)).ToString())
        Assert.Equal("0", New Fraction(BigInteger.Zero, New BigInteger(7)).ToString())
    End Sub

End Class
