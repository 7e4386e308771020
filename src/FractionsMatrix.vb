' Holds a rectangular grid of exact Fraction values and runs linear algebra on it: it solves a
' linear system by Gaussian elimination with row reordering, inverts by solving once per unit
' vector, and takes a determinant from the eliminated diagonal. It also provides scalar and matrix
' products and text output. The structure wraps an array reference, so copies made by assignment
' or ByVal passing share the same cells. As a result, the row sorting that SortByValue does inside
' GaussElimination and Det reorders the caller's data, and both then eliminate on a separate copy.
' Det tracks row swaps through one shared sign field.
Imports System.Math
Imports System.Numerics


Public Structure FractionsMatrix
    Dim Rows As Integer
    Dim Cols As Integer
    Private matrix(,) As Fraction
    ''' <summary>
    ''' There is one value for all instances: Det sets it to 1, the two-argument SortByValue negates
    ''' it on each row swap, and Det multiplies the diagonal product by it.
    ''' </summary>
    Private Shared DeterminantSign As Integer = 1

    ''' <summary>
    ''' Fills every cell with 0/1 so arithmetic, including the += in the product operator, starts
    ''' from zero; the parameterless default leaves the array unset.
    ''' </summary>
    Public Sub New(Rows As Integer, Cols As Integer)
        Me.Rows = Rows
        Me.Cols = Cols
        ReDim matrix(Rows - 1, Cols - 1)
        For I As Integer = 0 To Rows - 1
            For J As Integer = 0 To Cols - 1
                matrix(I, J) = New Fraction(BigInteger.Zero, BigInteger.One)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sorts rows index..Rows-1 by descending magnitude in column index, restarting at index after
    ''' each swap, and swaps the same rows in b so each equation keeps its right-hand side. The
    ''' arrays are the caller's, so both are reordered in place. Example for column [1, -3, 2] with
    ''' index 0: the first swap gives [-3, 1, 2], then rows 1 and 2 swap to give [-3, 2, 1], and -3
    ''' is returned. index must be at most Rows-2, because the body runs once before the test and
    ''' reads row J+1.
    ''' </summary>
    Public Shared Function SortByValue(ByVal A As FractionsMatrix, ByVal b As FractionsMatrix, ByVal index As Integer) As Fraction
        Dim m As Integer = A.Rows
        Dim J As Integer = index

        Do
            If Math.Abs(A(J, index).ToDouble) < Math.Abs(A(J + 1, index).ToDouble) Then
                A.SwapRows(J, J + 1)
                b.SwapRows(J, J + 1)
                J = index
            Else
                J += 1
            End If
        Loop Until J = m - 1

        Return A(index, index)
    End Function
    ''' <summary>
    ''' Does the same reordering without a right-hand side. Each swap negates DeterminantSign
    ''' because exchanging two rows flips the determinant's sign; in the [1, -3, 2] example, two
    ''' swaps leave the sign unchanged.
    ''' </summary>
    Public Shared Function SortByValue(ByVal A As FractionsMatrix, ByVal index As Integer) As Fraction
        Dim m As Integer = A.Rows

        Dim J As Integer = index
        Do
            If Math.Abs(A(J, index).ToDouble) < Math.Abs(A(J + 1, index).ToDouble) Then
                A.SwapRows(J, J + 1)
                DeterminantSign *= -1
                J = index
            Else
                J += 1
            End If
        Loop Until J = m - 1

        Return A(index, index)
    End Function
    ''' <summary>
    ''' The getter returns the stored Fraction as Object, so callers do arithmetic through late
    ''' binding. The setter turns Double, Decimal, Integer and BigInteger into a Fraction, with
    ''' integers placed over 1, and throws for any other type.
    ''' </summary>
    Default Public Property Item(Row As Integer, Col As Integer) As Object
        Get
            Return Me.matrix(Row, Col)
        End Get
        Set(value As Object)
            If TypeOf value Is Fraction Then
                matrix(Row, Col) = value
            ElseIf TypeOf value Is Double Then
                Dim temp As New Fraction(DirectCast(value, Double))
                matrix(Row, Col) = temp
            ElseIf TypeOf value Is Decimal Then
                Dim temp As New Fraction(DirectCast(value, Decimal))
                matrix(Row, Col) = temp
            ElseIf TypeOf value Is Integer Then
                Dim temp As New Fraction(CType(value, Integer), 1)
                matrix(Row, Col) = temp
            ElseIf TypeOf value Is System.Numerics.BigInteger Then
                Dim temp As New Fraction(DirectCast(value, BigInteger), 1)
                matrix(Row, Col) = temp
            Else
                Throw New Exception("Not supported value")
            End If

        End Set
    End Property

    ''' <summary>
    ''' Exchanges two whole rows across all Cols columns through Item; passing the same index twice
    ''' leaves the row unchanged.
    ''' </summary>
    Public Sub SwapRows(ByVal OldIndex As Integer, ByVal NewIndex As Integer)
        Dim tmp As New Fraction()
        For I As Integer = 0 To Cols - 1
            tmp = Me(NewIndex, I)
            Me(NewIndex, I) = Me(OldIndex, I)
            Me(OldIndex, I) = tmp
        Next
    End Sub

    ''' <summary>
    ''' Divides the scalar by each entry into a new matrix; b is left as it was.
    ''' </summary>
    Public Shared Operator /(a As Double, b As FractionsMatrix) As FractionsMatrix
        Dim result As New FractionsMatrix(b.Rows, b.Cols)
        Dim tempFrac As New Fraction(a)

        For I As Integer = 0 To b.Rows - 1
            For J As Integer = 0 To b.Cols - 1
                result(I, J) = tempFrac / b(I, J)
            Next
        Next

        Return result
    End Operator
    ''' <summary>
    ''' Builds the inverse one column at a time: column c is the solution x of Me·x = e_c, where e_c
    ''' has 1 in row c. The column loop runs over Rows, so a square matrix is assumed.
    ''' </summary>
    Public Function Inverse() As FractionsMatrix
        Dim result As New FractionsMatrix(Rows, Cols)

        For ColIndex As Integer = 0 To Rows - 1
            Dim ResultVector As New FractionsMatrix(Rows, 1)
            ResultVector(ColIndex, 0) = 1
            Dim ResultVectorMatrix As New FractionsMatrix
            Dim m As New FractionsMatrix(Rows, Cols)

            ' Elimination reorders the rows of the matrix it runs on, so each pass works on a new
            ' copy and Me keeps its row order.
            For Colc As Integer = 0 To Cols - 1
                For Rowc As Integer = 0 To Rows - 1
                    m(Rowc, Colc) = Me(Rowc, Colc)
                Next
            Next


            ResultVectorMatrix = m.GaussElimination(ResultVector)
            For RowIndex As Integer = 0 To Rows - 1
                result(RowIndex, ColIndex) = ResultVectorMatrix(RowIndex, 0)
            Next
        Next


        Return result
    End Function
    ''' <summary>
    ''' Solves Me·x = ResultingVector and returns x as a Rows×1 matrix. Forward elimination with
    ''' partial pivoting brings m to upper-triangular form while applying the same row operations to
    ''' resv, then back substitution fills x from the bottom row up.
    ''' </summary>
    Public Function GaussElimination(ByVal ResultingVector As FractionsMatrix) As FractionsMatrix

        ' Requires one right-hand-side row per variable and a single column; the empty branch
        ' accepts that case, and the checks below choose the error message.
        If Cols = ResultingVector.Rows And ResultingVector.Cols = 1 Then

        Else

            If Not Cols = ResultingVector.Rows And Not ResultingVector.Cols = 1 Then
                Throw New Exception("The number of columns (variables) is different form the number rows (number of equations), and there is too many columns in the ResultingVector matrix.")
            End If

            If Not Cols = ResultingVector.Rows Then
                Throw New Exception("The number of columns (variables) is different form the number rows (number of equations).")
            End If

            If Not ResultingVector.Cols = 1 Then
                Throw New Exception("There is too many columns in the ResultingVector matrix.")
            End If

        End If


        Dim m As New FractionsMatrix(Rows, Cols)
        ' Reorders Me and ResultingVector themselves, so the caller's matrices come back with
        ' sorted rows.
        For I As Integer = 0 To Me.Rows - 2
            SortByValue(Me, ResultingVector, I)
        Next

        For I As Integer = 0 To Rows - 1
            For J As Integer = 0 To Cols - 1
                m(I, J) = Me(I, J)
            Next
        Next

        Dim result As New FractionsMatrix(Rows, 1)
        Dim resv As New FractionsMatrix(Rows, 1)

        For I As Integer = 0 To Rows - 1
            resv(I, 0) = ResultingVector.Item(I, 0)
        Next


        Dim resta As New Fraction
        Dim restb As New Fraction
        Dim skipcycle As Boolean = False
        ' Each pass tries a different starting arrangement: pass 0 uses the sorted order, and pass
        ' J restores it and then moves row J to the top. The loop stops at the first pass whose
        ' pivots are all nonzero.
        For J As Integer = 0 To Rows - 1
            If J <> 0 Then
                For I As Integer = 0 To Rows - 1
                    For K As Integer = 0 To Cols - 1
                        m(I, K) = Me(I, K)
                    Next
                Next

                For I As Integer = 0 To Rows - 1
                    resv(I, 0) = ResultingVector(I, 0)
                Next

                m.SwapRows(0, J)
                resv.SwapRows(0, J)
                skipcycle = False
            End If

            For K As Integer = 0 To Rows - 2
                ' Pivots on the largest magnitude in column K. A zero return means the whole
                ' column from row K down is zero, so this arrangement is dropped.
                If SortByValue(m, resv, K).ToDouble = 0 Then
                    skipcycle = True
                    Exit For
                End If

                For I As Integer = K + 1 To Rows - 1
                    ' This multiplier clears m(I, K). For example, m(I,K)=6 and m(K,K)=-3 give -2,
                    ' and 6 - (-2)(-3) = 0.
                    resta = m(I, K) / m(K, K)

                    ' The columns run to Rows-1, which matches Cols only for a square system.
                    For L As Integer = 0 To Rows - 1
                        m(I, L) -= resta * m(K, L)
                    Next

                    resv(I, 0) -= resta * resv(K, 0)
                Next
            Next

            If Not skipcycle Then
                Exit For
            End If
        Next

        ' Computes x(I) = (resv(I) - sum of m(I,J)·x(J) for J > I) / m(I,I), using the values
        ' already solved below it.
        For I As Integer = Rows - 1 To 0 Step -1
            restb = New Fraction
            result(I, 0) = New Fraction
            For J As Integer = I + 1 To Rows - 1
                restb += m(I, J) * result(J, 0)
            Next
            result(I, 0) = (resv(I, 0) - restb) / m(I, I)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Triangulates the rows as GaussElimination does, then returns the diagonal product times
    ''' DeterminantSign as a Double. Adding a multiple of one row to another leaves the determinant
    ''' unchanged, so only swaps affect the sign.
    ''' </summary>
    Public Function Det() As Double
        DeterminantSign = 1
        If Not Cols = Rows Then
            Throw New Exception("The number of columns (variables) is different form the number rows (number of equations), and there is too many columns in the ResultingVector matrix.")
        End If

        ' A zero row or column makes the determinant 0, so that case returns before any sorting.
        If IsDetermenantZero(Me) Then
            Return 0
        End If

        Dim m As New FractionsMatrix(Rows, Cols)
        ' Sorts Me's own rows in place, counting each swap in DeterminantSign; m is then copied
        ' from the sorted Me.
        For I As Integer = 0 To Me.Rows - 2
            SortByValue(Me, I)
        Next

        For I As Integer = 0 To Rows - 1
            For J As Integer = 0 To Cols - 1
                m(I, J) = Me(I, J)
            Next
        Next

        Dim resta As New Fraction
        Dim skipcycle As Boolean = False

        For J As Integer = 0 To Rows - 1
            If J <> 0 Then

                For I As Integer = 0 To Rows - 1
                    For K As Integer = 0 To Cols - 1
                        m(I, K) = Me(I, K)
                    Next
                Next

                ' Moving row J to the top is one more swap, so the sign is negated.
                DeterminantSign *= -1
                m.SwapRows(0, J)
                skipcycle = False
            End If

            For K As Integer = 0 To Rows - 2
                If SortByValue(m, K).ToDouble = 0 Then
                    skipcycle = True
                    Exit For
                End If

                For I As Integer = K + 1 To Rows - 1
                    resta = m(I, K) / m(K, K)

                    For L As Integer = 0 To Rows - 1
                        m(I, L) -= resta * m(K, L)
                    Next
                Next
            Next


            If Not skipcycle Then
                Exit For
            End If
        Next

        Dim tmp As New Fraction(1, 1)

        ' For example, a triangular diagonal of 2, -3, 1 with one recorded swap gives
        ' 2·(-3)·1·(-1) = 6.
        For I As Integer = 0 To Cols - 1
            tmp *= m(I, I)
        Next

        Return tmp.ToDouble * DeterminantSign
    End Function


    ''' <summary>
    ''' Returns True when any column or any row of a is entirely zero, checking the columns first;
    ''' it reads only its argument, not Me. If no line is all zero, the final value is False,
    ''' because the last row scanned had a nonzero entry.
    ''' </summary>
    Public Function IsDetermenantZero(ByVal a As FractionsMatrix) As Boolean
        Dim result As Boolean = True


        For J As Integer = 0 To a.Cols - 1
            result = True

            For I As Integer = 0 To a.Rows - 1
                If a(I, J).todouble <> 0 Then
                    result = False
                End If
            Next
            If result Then
                Return result
            End If
        Next
        For I As Integer = 0 To a.Rows - 1
            result = True

            For J As Integer = 0 To a.Cols - 1
                If a(I, J).todouble <> 0 Then
                    result = False
                End If
            Next
            If result Then
                Return result
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Divides each entry by the scalar into a new matrix.
    ''' </summary>
    Public Shared Operator /(b As FractionsMatrix, a As Double) As FractionsMatrix
        Dim result As New FractionsMatrix(b.Rows, b.Cols)
        Dim tempFrac As New Fraction(a)

        For I As Integer = 0 To b.Rows - 1
            For J As Integer = 0 To b.Cols - 1
                result(I, J) = b(I, J) / tempFrac
            Next
        Next

        Return result
    End Operator
    ''' <summary>
    ''' Scales each entry into a new matrix; the other operand order below gives the same result.
    ''' </summary>
    Public Shared Operator *(a As Double, b As FractionsMatrix) As FractionsMatrix
        Dim result As New FractionsMatrix(b.Rows, b.Cols)
        Dim tempFrac As New Fraction(a)

        For I As Integer = 0 To b.Rows - 1
            For J As Integer = 0 To b.Cols - 1
                result(I, J) = tempFrac * b(I, J)
            Next
        Next

        Return result
    End Operator
    Public Shared Operator *(b As FractionsMatrix, a As Double) As FractionsMatrix
        Dim result As New FractionsMatrix(b.Rows, b.Cols)
        Dim tempFrac As New Fraction(a)

        For I As Integer = 0 To b.Rows - 1
            For J As Integer = 0 To b.Cols - 1
                result(I, J) = tempFrac * b(I, J)
            Next
        Next

        Return result

    End Operator
    ''' <summary>
    ''' result(I,J) sums a(I,K)·b(K,J) over K; for example, a 2×3 times a 3×1 gives a 2×1. The
    ''' zero-filled result lets += start from 0.
    ''' </summary>
    Public Shared Operator *(ByVal a As FractionsMatrix, ByVal b As FractionsMatrix) As FractionsMatrix
        If a.Cols <> b.Rows Then
            Throw New Exception("Matrices size Mismatch.")
        End If
        Dim result As New FractionsMatrix(a.Rows, b.Cols)

        For I As Integer = 0 To a.Rows - 1
            For J As Integer = 0 To b.Cols - 1
                For K As Integer = 0 To b.Rows - 1
                    result(I, J) += a(I, K) * b(K, J)
                Next
            Next
        Next
        Return result
    End Operator
    ''' <summary>
    ''' Writes each row as comma-separated entries inside one pair of parentheses. Each row's text
    ''' already ends in a newline, so the extra newline after the first and middle rows leaves blank
    ''' lines between them, and the closing parenthesis follows a newline.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim S As String = "("
        For I As Integer = 0 To Rows - 1

            Dim S1 As String = ""

            For J As Integer = 0 To Cols - 2
                S1 &= matrix(I, J).ToString + ", "
            Next

            S1 &= matrix(I, Cols - 1).ToString + vbNewLine
            ' The branches handle the first of several rows, the middle rows (indented by one
            ' space), and the last or only row, which adds the closing parenthesis.
            If Not (I = Rows - 1 OrElse I <> 0) Then
                S &= S1 + vbNewLine
            ElseIf Not (I = Rows - 1 OrElse I = 0) Then
                S &= " " + S1 + vbNewLine
            Else
                S &= " " + S1 + ")"
            End If

        Next

        Return S
    End Function
End Structure
