Imports System.Numerics
Public Class Fraction


#Region "PRIVATE INSTANCE VARIABLES"
    ' INSTANCE VARIABLES ARE PREFIXED WITH SMALL 'P'
    Private pNumerator As BigInteger
    Private pDenumerator As BigInteger
#End Region '  PRIVATE INSTANCE VARIABLES

#Region "PUBLIC CONSTRUCTORS"
    Public Sub New()
        Numerator = New BigInteger(0)
        Denumerator = New BigInteger(1)
    End Sub

    Public Sub New(d As Decimal)
        Dim f As New Fraction

        ' Check for Scale-property and save in integer s.
        Dim s As Integer = BitConverter.GetBytes(Decimal.GetBits(d)(3))(2)

        ' Fewer than six places: the value is scaled to a whole number, so 1.25 with scale 2 gives
        ' 125 over 100; these parts are stored without a call to MinFraction.
        If s < 6 Then
            ' Find Nominator
            f.Numerator = New BigInteger(Math.Round(Convert.ToDouble(d) * Math.Pow(10, s)))

            ' Find Denominator
            f.Denumerator = CInt(Math.Pow(10, s))
        Else
            ' 1: positive, -1: negative
            Dim ss = 1.0
            ' The sign is split off so the expansion only sees a non-negative value, then it is
            ' put back on the numerator.
            If d < 0 Then
                ss = -1.0
            End If

            f = GetFraction(Math.Abs(d))
            f.Numerator *= ss
        End If

        Numerator = f.Numerator
        Denumerator = f.Denumerator
    End Sub

    ''' <summary>
    ''' Each pass appends the integer part of d2, evaluates the convergent so far and stops once its
    ''' Double equals d as a Double; otherwise d2 becomes the reciprocal of its fractional part. A
    ''' zero fractional part throws on the division and ends the loop, and the counter ends it after
    ''' 21 terms. Example: 2.25 gives term 2, then 1/0.25 = 4, and [2; 4] = 9/4 = 2.25 stops the
    ''' loop.
    ''' </summary>
    Private Function GetFraction(ByVal d As Decimal) As Fraction

        Dim d2 As Decimal = d
        Dim AL As New List(Of BigInteger)
        Dim DoubleResult As Double
        Dim i As Integer = 0
        Do
            ' New BigInteger from a Decimal drops the fractional part, which for this non-negative
            ' input is the floor.
            AL.Add(New BigInteger(d2))
            DoubleResult = GetContinuedFraction(AL).ToDouble
            If Convert.ToDouble(d) = DoubleResult Then
                Exit Do
            End If
            Try
                d2 = Decimal.One / (d2 - Decimal.Truncate(d2))
            Catch ex As Exception

                Exit Do
            End Try
      
            i = i + 1
            If i > 20 Then
                Exit Do
            End If
        Loop
        Return GetContinuedFraction(AL)
    End Function
    ''' <summary>
    ''' Evaluates the terms from the last one backwards, replacing f with term + 1/f; for [2; 4], f
    ''' starts as 4/1 and becomes 2 + 1/4 = 9/4. A step is skipped while f has a zero denominator.
    ''' </summary>
    Private Function GetContinuedFraction(ByVal d As List(Of BigInteger)) As Fraction
        Dim f As New Fraction
        f.Numerator = d(d.Count - 1)
        f.Denumerator = New BigInteger(1)

        For i As Integer = d.Count - 2 To 0 Step -1
            If f.Denumerator <> 0 Then
                f = New Fraction(d(i), New BigInteger(1)) + (1.0 / f)
            End If
        Next
        Return f

    End Function
    ''' <summary>
    ''' A negative denominator has its sign moved to the numerator, so -3/-6 becomes 3/6, and
    ''' MinFraction then reduces it to 1/2.
    ''' </summary>
    Public Sub New(ByVal teller_value As BigInteger, ByVal nevner_value As BigInteger)

        Numerator = teller_value
        Denumerator = nevner_value
        If Denumerator < 0 Then
            Numerator *= -1
            Denumerator *= -1
        End If
        Dim f As New Fraction()
        f.Numerator = Numerator
        f.Denumerator = Denumerator
        f = MinFraction(f)
        Numerator = f.Numerator
        Denumerator = f.Denumerator
    End Sub
#End Region



    ''' <summary>
    ''' The setters assign as given, without reducing or fixing the sign.
    ''' </summary>
    Public Property Numerator As BigInteger
        Get
            Return pNumerator
        End Get
        Set(value As BigInteger)
            pNumerator = value
        End Set
    End Property
    Public Property Denumerator As BigInteger
        Get
            Return pDenumerator
        End Get
        Set(value As BigInteger)
            pDenumerator = value
        End Set
    End Property


#Region "Operators"
    ' Minus
    Public Shared Operator -(ByVal N1 As Fraction)
        Dim res As New Fraction(-1 * N1.Numerator, N1.Denumerator)
        res = MinFraction(res)
        Return res
    End Operator

    ' Add
    Public Shared Operator +(ByVal N1 As Fraction, ByVal N2 As Fraction)
        ' Both operands are brought to the product of the denominators: 1/2 + 1/3 becomes 3/6 +
        ' 2/6 = 5/6.
        Dim n_N1 As New Fraction
        Dim n_N2 As New Fraction
        n_N1.Numerator = N1.Numerator * N2.Denumerator
        n_N1.Denumerator = N1.Denumerator * N2.Denumerator
        n_N2.Numerator = N2.Numerator * N1.Denumerator
        n_N2.Denumerator = N2.Denumerator * N1.Denumerator

        Dim res As New Fraction(n_N1.Numerator + n_N2.Numerator, n_N1.Denumerator)
        res = MinFraction(res)
        Return res
    End Operator
    ''' <summary>
    ''' The whole number is written over N2's denominator, so 2 + 1/3 is 6/3 + 1/3 = 7/3.
    ''' </summary>
    Public Shared Operator +(ByVal N1 As BigInteger, ByVal N2 As Fraction)
        Dim n_N1 As New Fraction
        Dim n_N2 As New Fraction
        n_N1.Numerator = N1 * N2.Denumerator
        n_N1.Denumerator = N2.Denumerator
        n_N2.Numerator = N2.Numerator
        n_N2.Denumerator = N2.Denumerator

        Dim res As New Fraction(n_N1.Numerator + n_N2.Numerator, n_N1.Denumerator)
        res = MinFraction(res)
        Return res
    End Operator

    ' Power
    Public Shared Operator ^(ByVal N1 As Fraction, ByVal N2 As Integer)
        ' N1 is multiplied into 1/1 N2 times, so an exponent of zero or below leaves the result at
        ' 1.
        Dim res As New Fraction(1, 1)

        For i As Integer = 0 To N2 - 1
            res *= N1
        Next
        res = MinFraction(res)
        Return res
    End Operator

    ' Subtract
    Public Shared Operator -(ByVal N1 As Fraction, ByVal N2 As Fraction)
        ' Same common-denominator step as addition: 3/4 - 1/6 is 18/24 - 4/24 = 14/24, reduced to
        ' 7/12.
        Dim n_N1 As New Fraction
        Dim n_N2 As New Fraction
        n_N1.Numerator = N1.Numerator * N2.Denumerator
        n_N1.Denumerator = N1.Denumerator * N2.Denumerator
        n_N2.Numerator = N2.Numerator * N1.Denumerator
        n_N2.Denumerator = N2.Denumerator * N1.Denumerator

        Dim res As New Fraction(n_N1.Numerator - n_N2.Numerator, n_N1.Denumerator)
        res = MinFraction(res)
        Return res
    End Operator
    ''' <summary>
    ''' 2 - 1/3 becomes 6/3 - 1/3 = 5/3.
    ''' </summary>
    Public Shared Operator -(ByVal N1 As BigInteger, ByVal N2 As Fraction)
        Dim n_N1 As New Fraction
        Dim n_N2 As New Fraction
        n_N1.Numerator = N1 * N2.Denumerator
        n_N1.Denumerator = N2.Denumerator
        n_N2.Numerator = N2.Numerator
        n_N2.Denumerator = N2.Denumerator

        Dim res As New Fraction(n_N1.Numerator - n_N2.Numerator, n_N1.Denumerator)
        res = MinFraction(res)
        Return res
    End Operator

    Public Shared Operator -(ByVal N1 As Fraction, ByVal N2 As BigInteger)
        Dim n_N1 As New Fraction
        Dim n_N2 As New Fraction
        n_N1.Numerator = N1.Numerator
        n_N1.Denumerator = N1.Denumerator
        n_N2.Numerator = N2 * N1.Denumerator
        n_N2.Denumerator = N1.Denumerator

        Dim res As New Fraction(n_N1.Numerator - n_N2.Numerator, n_N1.Denumerator)
        res = MinFraction(res)
        Return res
    End Operator
    ' Multiply
    Public Shared Operator *(ByVal N1 As Fraction, ByVal N2 As Fraction)
        Dim res As New Fraction(N1.Numerator * N2.Numerator, N1.Denumerator * N2.Denumerator)
        res = MinFraction(res)
        Return res
    End Operator

    ' Divide
    Public Shared Operator /(ByVal N1 As Fraction, ByVal N2 As Fraction)
        ' N1 is multiplied by the reciprocal of N2; the sign of N2's numerator goes to the
        ' result's numerator, and the denominator uses its absolute value. Example: 1/2 divided by
        ' -3/4 gives -4/6, reduced to -2/3.
        Dim si As Integer = 1
        Dim dInteger As BigInteger = New BigInteger
        If N2.Numerator < 0 Then
            si = -1
            dInteger = N2.Numerator * -1
        Else
            dInteger = N2.Numerator
        End If

        Dim res As New Fraction(si * N1.Numerator * N2.Denumerator, N1.Denumerator * dInteger)
        Return res
    End Operator

    ''' <summary>
    ''' Reciprocal form that GetContinuedFraction calls as 1.0 / f: with f = 4/1 the result is 1/4.
    ''' </summary>
    Public Shared Operator /(ByVal N1 As Double, ByVal N2 As Fraction)
        Dim si As Integer = 1
        Dim dInteger As BigInteger = New BigInteger
        If N2.Numerator < 0 Then
            si = -1
            dInteger = N2.Numerator * -1
        Else
            dInteger = N2.Numerator
        End If

        Dim res As New Fraction(si * N1 * N2.Denumerator, dInteger)
        Return res
    End Operator

#End Region

    ' Private Shared func
    Private Shared Function MinFraction(ByVal FratNumber As Fraction) As Fraction
        ' Divides both parts by their greatest common divisor until it is 1, changing the passed
        ' instance and returning it: 6/4 has divisor 2 and becomes 3/2. The divisor is zero only
        ' when both parts are zero, which exits unchanged; 0/5 has divisor 5 and becomes 0/1.
        Dim gcd As BigInteger = New BigInteger
        Do
            gcd = BigInteger.GreatestCommonDivisor(FratNumber.Numerator, FratNumber.Denumerator)
            If gcd = 0 Then
                Exit Do
            End If
            FratNumber.Numerator /= gcd
            FratNumber.Denumerator /= gcd
            If gcd = 1 Then
                Exit Do
            End If
        Loop

        Return FratNumber
    End Function

    Public Function ToDouble() As Double
        Dim digits_numerator As Integer = GetNumberOfDigits(Numerator)
        Dim digits_denumerator As Integer = GetNumberOfDigits(Denumerator)
        ' MaxDigits is 307: Log10 of Double.MaxValue, about 308.25, rounded by CInt, less one.
        ' Parts with fewer digits convert to Double directly.
        Dim MaxDigits As Integer = CInt(Math.Log10(Double.MaxValue)) - 1
        Dim res As Double
        If (MaxDigits > digits_denumerator) And (MaxDigits > digits_numerator) Then
            res = CDbl(Numerator) / CDbl(Denumerator)
        Else
            ' Copies are scaled, so the fraction itself keeps every digit.
            Dim numerator_scaled As BigInteger = Numerator
            Dim denumerator_scaled As BigInteger = Denumerator
            Dim digits_n As Integer
            Dim digits_d As Integer
            ' Both parts too long: each is cut to 307 digits, and the ratio is scaled back by
            ' 10^(digits_n - digits_d).
            If MaxDigits < digits_numerator And MaxDigits < digits_denumerator Then
                digits_n = digits_numerator - MaxDigits
                digits_d = digits_denumerator - MaxDigits
                numerator_scaled = numerator_scaled / Math.Pow(10, digits_n)
                denumerator_scaled = denumerator_scaled / Math.Pow(10, digits_d)
                res = CDbl(numerator_scaled) / CDbl(denumerator_scaled)
                res *= Math.Pow(10, digits_n - digits_d)
            ElseIf MaxDigits < digits_denumerator Then
                digits_d = digits_denumerator - MaxDigits

                denumerator_scaled = denumerator_scaled / Math.Pow(10, digits_d)
                res = CDbl(numerator_scaled) / CDbl(denumerator_scaled)
                res /= Math.Pow(10, digits_d)
            ElseIf MaxDigits < digits_numerator Then
                ' A 310-digit numerator is divided by 10^3 before conversion, and the Double
                ' result is multiplied by 10^3.
                digits_n = digits_numerator - MaxDigits
                numerator_scaled = numerator_scaled / Math.Pow(10, digits_n)
                res = CDbl(numerator_scaled) / CDbl(denumerator_scaled)
                res *= Math.Pow(10, digits_n)

            End If
        End If

        Return res
    End Function
    ''' <summary>
    ''' The count is BigInteger.Log10 plus one, rounded by CInt: 1000 gives 3 + 1 = 4. The sign is
    ''' dropped first, and zero is handled apart because its logarithm is not finite.
    ''' </summary>
    Private Function GetNumberOfDigits(ByVal d As BigInteger) As Integer
        If d < 0 Then
            d *= -1
        End If

        If d = 0 Then
            Return 1
        Else
            Return CInt(BigInteger.Log10(d) + 1)
        End If

    End Function
    ''' <summary>
    ''' Zero prints as "0" whatever the denominator, a denominator of 1 prints the bare numerator,
    ''' and anything else prints as, for example, "3/4".
    ''' </summary>
    Public Overrides Function ToString() As String
        If Numerator = 0 Then
            Return "0"
        ElseIf Denumerator = 1 Then
            Return Numerator.ToString
        Else
            Return Numerator.ToString() & "/" & Denumerator.ToString()
        End If

    End Function

End Class
