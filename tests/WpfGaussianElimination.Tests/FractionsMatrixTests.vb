Imports Xunit

''' <summary>
''' Exercises FractionsMatrix with xUnit facts: Build copies a Double array into a new matrix
''' through its indexer. The facts then check elimination, the determinant, products, the inverse,
''' scalar operators and the types the indexer accepts. Size errors are checked by their exact
''' exception text.
''' </summary>
Public Class FractionsMatrixTests

    ''' <summary>
    ''' The matrix size comes from the array's two dimensions, so {{2},{3},{2}} becomes a 3-by-1
    ''' column.
    ''' </summary>
    Private Shared Function Build(rows As Double(,)) As FractionsMatrix
        Dim m As New FractionsMatrix(rows.GetLength(0), rows.GetLength(1))
        For I As Integer = 0 To rows.GetLength(0) - 1
            For J As Integer = 0 To rows.GetLength(1) - 1
                m(I, J) = rows(I, J)
            Next
        Next
        Return m
    End Function

    ' The matrix as MainWindow builds it: entries set as Double. Column 1 needs a row exchange
    ' after column 0 is eliminated.
    Private Shared Function WindowMatrix() As FractionsMatrix
        Return Build({{1, 1, 0}, {1, 1, 1}, {0, 1, 1}})
    End Function

    <Fact>
    Public Sub SolvesTheWindowsSystem()
        Dim b = Build({{2}, {3}, {2}})
        ' Subtracting row 0 from row 1 leaves 0, 0, 1, so column 1 has a zero pivot. The answer 1,
        ' 1, 1 satisfies 1+1=2, 1+1+1=3 and 1+1=2.
        Dim x = WindowMatrix().GaussElimination(b)
        Assert.Equal({"1", "1", "1"}, {x(0, 0).ToString(), x(1, 0).ToString(), x(2, 0).ToString()})
    End Sub

    <Fact>
    Public Sub DeterminantOfTheWindowsMatrix()
        ' Expanding along row 0 gives 1·(1−1) − 1·(1−0) = −1.
        Assert.Equal(-1.0, WindowMatrix().Det())
    End Sub

    <Fact>
    Public Sub ProductInverseAndScalars()
        Dim a = Build({{1, 2}, {3, 4}})
        ' The expected values are 1·5 + 2·6 = 17 and 3·5 + 4·6 = 39.
        Dim product = a * Build({{5}, {6}})
        Assert.Equal("17", product(0, 0).ToString())
        Assert.Equal("39", product(1, 0).ToString())

        Dim inv = Build({{2, 1}, {1, 1}}).Inverse()
        ' The expected text fixes ToString's layout: rows are separated by a blank line, and the
        ' closing parenthesis sits on its own line.
        Assert.Equal("(1, -1" & vbNewLine & vbNewLine & " -1, 2" & vbNewLine & ")", inv.ToString())

        Assert.Equal("3/2", (a * 0.5)(1, 0).ToString())
        Assert.Equal("8", (2.0 * a)(1, 1).ToString())
        Assert.Equal("2", (a / 2.0)(1, 1).ToString())
        ' 3.0 / a divides the scalar by each entry, so entry (0,1) is 3/2.
        Assert.Equal("3/2", (3.0 / a)(0, 1).ToString())
    End Sub

    <Fact>
    Public Sub IndexerTakesTheSupportedTypesOnly()
        Dim m As New FractionsMatrix(1, 5)
        m(0, 0) = New Fraction(1, 3)
        m(0, 1) = 0.5
        m(0, 2) = 0.25D
        m(0, 3) = 7
        m(0, 4) = New System.Numerics.BigInteger(9)
        ' 0.5 and 0.25D print as 5/10 and 25/100, so entries set from decimal values are not shown
        ' in lowest terms.
        Assert.Equal("( 1/3, 5/10, 25/100, 7, 9" & vbNewLine & ")", m.ToString())

        ' A Long is not among the accepted types, so the setter throws a plain Exception.
        Dim ex = Assert.Throws(Of Exception)(Sub() m(0, 0) = 5L)
        Assert.Equal("Not supported value", ex.Message)
    End Sub

    <Fact>
    Public Sub ProductRefusesMismatchedSizes()
        ' The inner sizes disagree: the left matrix has 3 columns but the right has 2 rows.
        Dim ex = Assert.Throws(Of Exception)(Function() New FractionsMatrix(2, 3) * New FractionsMatrix(2, 1))
        Assert.Equal("Matrices size Mismatch.", ex.Message)
    End Sub

    <Fact>
    Public Sub GaussEliminationChecksSizes()
        Dim a As New FractionsMatrix(3, 3)
        ' A 2-by-2 vector fails both the row check and the column check, so the message joins
        ' both.
        Assert.Contains("and there is too many columns",
                        Assert.Throws(Of Exception)(Function() a.GaussElimination(New FractionsMatrix(2, 2))).Message)
        Assert.Equal("The number of columns (variables) is different form the number rows (number of equations).",
                     Assert.Throws(Of Exception)(Function() a.GaussElimination(New FractionsMatrix(2, 1))).Message)
        Assert.Equal("There is too many columns in the ResultingVector matrix.",
                     Assert.Throws(Of Exception)(Function() a.GaussElimination(New FractionsMatrix(3, 2))).Message)
    End Sub

    <Fact>
    Public Sub DeterminantOfAZeroRowIsZero()
        ' A row of zeros makes the determinant 0.
        Assert.Equal(0.0, Build({{1, 2, 3}, {0, 0, 0}, {4, 5, 6}}).Det())
    End Sub

End Class
