''' <summary>
''' Numeric helpers for engineering calculations, each called on its own by outside code. The matrix
''' routines share one pivoted LU factorisation: Inverse and Determinant both pass a copy of their
''' input to FormLU. FormLU reports a singular matrix by setting params.Kill, and Inverse then calls
''' BackSolve once per unit column. The remaining routines stand alone: Cardano's method for cubics,
''' which takes complex cube roots in polar form through ThetaC_3; matrix–vector products; rounding
''' that returns a boxed String or Double; Lagrange interpolation; vector normalisation; zero and
''' duplicate filtering; and parsing tab-delimited text into String or Double arrays.
''' </summary>
Public Module UtilityFunctions

    'Calculates the roots of a cubic equation.
    Public Function CubicSolver(a As Double, b As Double, c As Double) As Double(,)
        ' Each row holds one root of x^3 + a·x^2 + b·x + c; column 0 is the real part and column 1
        ' the imaginary part.
        Dim CubicRoots(2, 1) As Double
        Dim p As Double
        Dim q As Double
        Dim onethird As Double
        Dim realroot1 As Double
        Dim realroot2 As Double
        Dim realroot3 As Double
        Dim Y1 As Double
        Dim Y2 As Double
        Dim Y3 As Double
        Dim Delta As Double
        Dim Theta As Double
        Dim Value As Double
        Dim X(2) As Double

        ' Substituting x = t - a/3 gives the depressed cubic t^3 + p·t + q = 0. For example, a=0,
        ' b=-1, c=0 gives p=-1 and q=0.
        p = (1 / 3) * ((3 * b) - Math.Pow(a, 2))
        q = (1 / 27) * ((2 * Math.Pow(a, 3)) - (9 * a * b) + (27 * c))

        onethird = 1 / 3

        'Solve for the first cube root term.
        If Math.Pow(q, 2) / 4 + Math.Pow(p, 3) / 27 < 0 Then
            ' A negative discriminant makes -q/2 ± i·sqrt(|D|) complex. Its cube root is taken in
            ' polar form: the modulus Value to the power 1/3, at angle Arg/3. For p=-1, q=0:
            ' Value=0.19245 and Arg=pi/2, so realroot1=0.5 and realroot2=0.288675. Theta is never
            ' zero here, so ThetaC_3's zero-dY case never arises.
            Delta = -q / 2
            Theta = Math.Pow(Math.Abs(Math.Pow(q, 2) / 4 + Math.Pow(p, 3) / 27), 0.5)
            Value = Math.Pow(Math.Pow(Delta, 2) + Math.Pow(Theta, 2), 0.5)

            Dim Arg As Double = ThetaC_3(Delta, Theta)
            realroot1 = Math.Pow((Value), onethird) * Math.Cos(onethird * (Arg))
            realroot2 = Math.Pow((Value), (onethird)) * Math.Sin(onethird * (Arg))
        ElseIf Math.Pow(q, 2) / 4 + Math.Pow(p, 3) / 27 >= 0 Then
            ' With D >= 0 both cube-root terms are real. Sign times Abs^(1/3) is used because
            ' Math.Pow returns NaN for a negative base with a fractional exponent. For c=-8
            ' (a=b=0): Y1 = 4 + 4 = 8, so realroot1 = 2.
            Y1 = -q / 2 + Math.Pow(Math.Pow(q, 2) / 4 + Math.Pow(p, 3) / 27, 0.5)
            realroot1 = Math.Sign(Y1) * Math.Pow(Math.Abs(Y1), onethird)
            realroot2 = 0
        End If

        'Solve for the second cube root term.
        If Math.Pow(q, 2) / 4 + Math.Pow(p, 3) / 27 < 0 Then
            ' This is the conjugate, -q/2 - i·sqrt(|D|). Theta is negated, so Arg becomes -Arg and
            ' Y2 = -realroot2. In the p=-1 example, realroot3=0.5 and Y2=-0.288675.
            Delta = -q / 2
            Theta = -1 * Math.Pow(Math.Abs(Math.Pow(q, 2) / 4 + Math.Pow(p, 3) / 27), 0.5)
            Value = Math.Pow(Math.Pow(Delta, 2) + Math.Pow(Theta, 2), 0.5)

            Dim Arg As Double = ThetaC_3(Delta, Theta)
            realroot3 = Math.Pow((Value), onethird) * Math.Cos(onethird * (Arg))
            Y2 = Math.Pow(Value, onethird) * Math.Sin(onethird * Arg)
        ElseIf Math.Pow(q, 2) / 4 + Math.Pow(p, 3) / 27 >= 0 Then
            Y1 = -q / 2 - Math.Pow(Math.Pow(q, 2) / 4 + Math.Pow(p, 3) / 27, 0.5)
            realroot3 = Math.Sign(Y1) * Math.Pow(Math.Abs(Y1), onethird)
            Y2 = 0
        End If

        ' The first root is the sum of the two cube-root terms. In the p=-1 example this is 0.5 +
        ' 0.5 = 1.
        Y3 = realroot1 + realroot3

        ' The other two roots come from multiplying the cube-root terms by the complex cube roots
        ' of unity (-1/2 ± i·sqrt(3)/2). X holds the real parts and X(1) the imaginary part of the
        ' first root. In the p=-1 example, X(2) = -1 and X(0) = 0, giving the roots 1, -1 and 0.
        X(1) = realroot2 + Y2
        X(2) = (Math.Sqrt(3) * (Y2 - realroot2) - realroot1 - realroot3) / 2
        X(0) = (Math.Sqrt(3) * (realroot2 - Y2) - realroot1 - realroot3) / 2

        Dim Y(2) As Double
        ' These are the imaginary parts of the second and third roots. For c=-8 they are ±1.732,
        ' giving roots -1 ± 1.732i alongside the real root 2.
        Y(1) = (Math.Sqrt(3) * (realroot3 - realroot1) - realroot2 - Y2) / 2
        Y(2) = (Math.Sqrt(3) * (realroot1 - realroot3) - realroot2 - Y2) / 2

        ' Subtracting a/3 undoes the substitution; only the real parts shift.
        CubicRoots(0, 0) = Y3 - ((1 / 3) * a)
        CubicRoots(1, 0) = X(2) - ((1 / 3) * a)
        CubicRoots(2, 0) = X(0) - ((1 / 3) * a)
        CubicRoots(0, 1) = X(1)
        CubicRoots(1, 1) = Y(2)
        CubicRoots(2, 1) = Y(1)


        Return CubicRoots
    End Function

    'Calculates the angle of the point (dX, dY).
    Public Function ThetaC_3(dX As Double, dY As Double) As Double
        ' This is a four-quadrant angle in the range -pi to pi, computed from Atan plus a quadrant
        ' correction. When dX is 0 the result is ±pi/2 by the sign of dY, and 0 when both are 0.
        ' When dY is 0, the result is 0 for positive dX and pi for negative dX.
        Dim Pi As Double = 4 * Math.Atan(1)
        Dim Angle As Double

        If Math.Sign(dX) > 0 And Math.Sign(dY) > 0 Then
            Angle = Math.Atan(dY / dX)
        ElseIf Math.Sign(dX) < 0 And Math.Sign(dY) > 0 Then
            Angle = Math.Atan(dY / dX) + Pi
        ElseIf Math.Sign(dX) < 0 And Math.Sign(dY) < 0 Then
            Angle = Math.Atan(dY / dX) - Pi
        ElseIf Math.Sign(dX) > 0 And Math.Sign(dY) < 0 Then
            Angle = Math.Atan(dY / dX)
        ElseIf Math.Sign(dX) < 0 And Math.Sign(dY) = 0 Then
            Angle = Pi
        ElseIf Math.Sign(dX) = 0 Then
            Angle = Math.Sign(dY) * Pi / 2
        End If

        Return Angle
    End Function

    'Calculates the inverse of a matrix.
    Public Function Inverse(ByRef params As CalculationData.CalculationParameters, sourceMatrix As Double(,)) As Double(,)
        If UBound(sourceMatrix, 1) <> UBound(sourceMatrix, 2) Then Throw New Exception("Matrix must be square.")

        Dim n, i, j As Integer
        Dim dummy As Integer
        Dim sourceCopy(,) As Double
        Dim matrix2(,) As Double
        Dim X(), y() As Double
        Dim rowP(), colP() As Integer

        n = UBound(sourceMatrix, 1)
        ' The copy keeps the caller's matrix untouched. The swap count returned through dummy has
        ' no use when inverting.
        sourceCopy = sourceMatrix.Clone
        ReDim matrix2(n, n), X(n), y(n)
        ReDim rowP(n), colP(n)
        sourceCopy = FormLU(params, sourceCopy, rowP, colP, dummy)
        ' FormLU sets Kill and returns Nothing for a singular matrix. params is ByRef, so the
        ' caller sees the flag; a flag already set before the call also returns Nothing.
        If params.Kill Then Return Nothing
        ' If the factorised matrix's first element equals -1.0E+10, the unmodified input is
        ' returned instead of an inverse.
        If sourceCopy(0, 0) = -1.0E+10 Then Return sourceMatrix

        ' Column j of the inverse solves A·x = e_j. BackSolve adds into y during forward
        ' elimination, so every entry of y is zeroed after use, not just y(j).
        For j = 0 To n
            y(j) = 1.0#
            BackSolve(sourceCopy, y, X, rowP, colP)
            For i = 0 To n
                matrix2(i, j) = X(i)
                y(i) = 0.0#
            Next i
        Next j

        Return matrix2
    End Function

    'Calculates the determinant of a matrix.
    Public Function Determinant(ByRef params As CalculationData.CalculationParameters, sourceMatrix As Double(,)) As Double
        If UBound(sourceMatrix, 1) <> UBound(sourceMatrix, 2) Then Throw New Exception("Determinant only calculated for square matrices.")

        Dim n, i As Integer
        Dim dummy As Integer
        Dim sourceCopy(,) As Double
        Dim rowP(), colP() As Integer

        n = UBound(sourceMatrix, 1)
        ReDim rowP(n), colP(n), sourceCopy(n, n)

        ' Array.Copy on two-dimensional arrays copies elements in row-major order, so the copy
        ' keeps the same layout.
        Array.Copy(sourceMatrix, sourceCopy, sourceMatrix.Length)
        sourceCopy = FormLU(params, sourceCopy, rowP, colP, dummy)
        If sourceCopy Is Nothing Then Return 0.0#
        Determinant = 1.0#

        ' The determinant is the product of the U pivots. Rows and columns are never moved
        ' physically, so each pivot sits at (rowP(i), colP(i)).
        For i = 0 To n
            Determinant *= sourceCopy(rowP(i), colP(i))
        Next i

        ' Each row or column interchange flips the sign. For [[0,1],[1,0]], one column swap and a
        ' pivot product of 1 give -1.
        Determinant *= (-1.0#) ^ dummy

    End Function

    ''' <summary>
    ''' Performs Gaussian elimination with complete, row-scaled pivoting on a copy. Pivoting is
    ''' logical, through the rowPivots and colPivots permutations. Below-pivot entries are
    ''' overwritten with negated multipliers, which BackSolve later adds. rowsAndCols is incremented
    ''' from whatever the caller passes, so it must start at 0.
    ''' </summary>
    Private Function FormLU(ByRef params As CalculationData.CalculationParameters, sourceMatrix As Double(,), ByRef rowPivots() As Integer, ByRef colPivots() As Integer, ByRef rowsAndCols As Integer) As Double(,)
        Dim i, j, n As Integer
        Dim k, p, q, ni, nj, pivotRow, pivotCol As Integer
        Dim big, size, lastBig As Double
        Dim matrix2(,) As Double
        Dim scalingFactor() As Double

        n = UBound(sourceMatrix, 1)
        ' These are ByRef, so ReDim replaces the caller's pivot arrays with fresh identity
        ' permutations of the right length.
        ReDim matrix2(n, n), scalingFactor(n), rowPivots(n), colPivots(n)

        'Initialise.
        Array.Copy(sourceMatrix, matrix2, sourceMatrix.Length)
        For i = 0 To n
            rowPivots(i) = i
            colPivots(i) = i

            For j = 0 To n
                ' The absolute row sum scales pivot candidates, so a row's overall magnitude does
                ' not decide the pivot choice. An all-zero row makes the matrix singular.
                scalingFactor(i) += Math.Abs(matrix2(i, j))
            Next j

            'Check for singular matrix.
            If scalingFactor(i) = 0.0# Then
                params.Kill = True
                Return Nothing
            End If
        Next i

        For k = 0 To n - 1
            'Find the largest pivot element.
            big = 0.0#

            ' The search covers the whole remaining submatrix. p and q are positions within the
            ' pivot arrays, not matrix indices. With a strict > comparison, the first of equal
            ' candidates wins.
            For i = k To n
                ni = rowPivots(i)

                For j = k To n
                    nj = colPivots(j)
                    size = Math.Abs(matrix2(ni, nj)) / scalingFactor(ni)

                    If size > big Then
                        big = size
                        p = i
                        q = j
                    End If
                Next j
            Next i

            'Check for singular matrix.
            If big = 0.0# Then
                ' A zero largest pivot means the remaining submatrix is all zero. The flags are
                ' set and Nothing is returned instead of throwing.
                params.ExceptionRaised = True
                params.ExceptionType = "ConvertDensity: Inconsistent array dimensions"
                params.Kill = True
                Return Nothing
            ElseIf k > 1 AndAlso big < (1.0E-16 * lastBig) Then
                Throw New Exception("Non-invertible matrix used for LU.")
            End If

            lastBig = big

            'Interchange rows and columns to put the pivot element on the diagonal. The number of interchanges is recorded.
            If rowPivots(k) <> rowPivots(p) Then
                rowsAndCols += 1
                Swap(rowPivots(k), rowPivots(p))
            End If
            If colPivots(k) <> colPivots(q) Then
                rowsAndCols += 1
                Swap(colPivots(k), colPivots(q))
            End If

            'Eliminate the entries below the pivot element.
            pivotRow = rowPivots(k)
            pivotCol = colPivots(k)

            For i = k + 1 To n
                ni = rowPivots(i)
                ' The stored value is -a(i,k)/pivot, so the update below adds rather than
                ' subtracts. For example, with pivot 2 and entry 4 the stored value is -2, and a
                ' row entry of 5 with a pivot-row entry of 3 becomes 5 + (-2)(3) = -1.
                matrix2(ni, pivotCol) = (-matrix2(ni, pivotCol)) / matrix2(pivotRow, pivotCol)

                'Reduce the remaining matrix.
                For j = k + 1 To n
                    nj = colPivots(j)
                    matrix2(ni, nj) += (matrix2(ni, pivotCol) * matrix2(pivotRow, nj))
                Next j
            Next i
        Next k

        ' The loop stops at n-1, so the last pivot was never tested. It is checked here for zero,
        ' or for being negligibly small against the previous pivot.
        If matrix2(rowPivots(n), colPivots(n)) = 0.0# Then
            params.Kill = True
            Return Nothing
        ElseIf ((Math.Abs(matrix2(rowPivots(n), colPivots(n))) / scalingFactor(rowPivots(n))) < (1.0E-16 * lastBig)) Then
            params.Kill = True
            Return Nothing
        End If

        Return matrix2
    End Function

    Private Sub Swap(ByRef firstValue As Integer, ByRef secondValue As Integer)
        Dim temp As Integer = firstValue
        firstValue = secondValue
        secondValue = temp
    End Sub

    ''' <summary>
    ''' Solves A·x = b from FormLU's output, visiting rows in pivot order. rightHandSide is
    ''' overwritten in place.
    ''' </summary>
    Private Sub BackSolve(sourceMatrix(,) As Double, rightHandSide() As Double, solutions() As Double, ByRef rowPivots() As Integer, ByRef colPivots() As Integer)
        Dim i, j, n, l As Integer
        Dim k, m As Integer

        n = UBound(sourceMatrix, 1)

        ' Forward elimination applies each stored negated multiplier to the right-hand side,
        ' mirroring the updates in FormLU.
        For k = 0 To n - 1
            l = colPivots(k)

            For i = k + 1 To n
                m = rowPivots(i)
                rightHandSide(m) += sourceMatrix(m, l) * rightHandSide(rowPivots(k))
            Next i
        Next k

        ' Back substitution runs from the last pivot upward. Unknowns are indexed by column pivot
        ' because column swaps reorder the variables.
        For i = n To 0 Step -1
            l = colPivots(i)
            m = rowPivots(i)
            solutions(l) = rightHandSide(m)

            For j = (i + 1) To n
                solutions(l) -= sourceMatrix(m, colPivots(j)) * solutions(colPivots(j))
            Next j

            solutions(l) /= sourceMatrix(m, l)
        Next i
    End Sub


    'Matrix Multiplication. Input sizes to be NxN, Nx1.
    Public Function MatrixMultiplication_NxN_Nx1(MatrixA As Double(,), MatrixB() As Double) As Object

        Dim NoRowsA As Integer = MatrixA.GetLength(0) - 1
        ' This computes the column count as Length divided by the row count. The output length
        ' follows MatrixB, so MatrixA needs at least that many rows and columns.
        Dim NoColumnsA As Integer = (MatrixA.Length / (NoRowsA + 1)) - 1

        Dim Output(MatrixB.GetLength(0) - 1) As Double

        For I As Integer = 0 To MatrixB.GetLength(0) - 1
            Output(I) = 0
            For II As Integer = 0 To NoColumnsA
                Output(I) += MatrixA(II, I) * MatrixB(II)
            Next
        Next

        Return Output

    End Function

    Public Function MatrixMultiplication_NxN_Nx1_Fixed(MatrixA As Double(,), MatrixB() As Double) As Object

        Dim NoRowsA As Integer = MatrixA.GetLength(0) - 1
        Dim NoColumnsA As Integer = (MatrixA.Length / (NoRowsA + 1)) - 1

        Dim Output(MatrixB.GetLength(0) - 1) As Double

        For I As Integer = 0 To MatrixB.GetLength(0) - 1
            Output(I) = 0
            For II As Integer = 0 To NoColumnsA
                Output(I) += MatrixA(I, II) * MatrixB(II)
            Next
        Next

        Return Output

    End Function


    Public Function RoundNumber(ByVal Value As Double, ByVal SignficantFigures As Integer) As Object

        Dim tempValue As Double = Value
        Dim OutputValue As String
        ' A negative count is treated as positive. Values at or above CutOff, and all negative
        ' values, get SigFig decimal places: 3.14159 with 3 becomes "3.142". Positive values below
        ' CutOff use scientific notation with up to SigFig-1 optional decimals: 0.000012345 with 3
        ' becomes "1.23E-5".
        Dim SigFig As Integer = Math.Abs(SignficantFigures)

        Dim CutOff As Double = 10 ^ -SigFig

        If tempValue = 1 Or tempValue = 0 Then
            OutputValue = tempValue
        Else

            Dim NumberFormat As String = New String("0", SigFig) 'Create a number format in the form 0.00000, need the same number of 0's as significant figures required
            'Also need to append longer format if values are less than 1E-5, as this fails to give correct answer if just has the 0.00000 format
            Dim NumberFormat1 As String = New String("#", SigFig - 1)

            If tempValue > 0 And tempValue < CutOff Then
                OutputValue = tempValue.ToString("0." & NumberFormat1 & "E+0")
                OutputValue = String.Format("{0:0." & NumberFormat1 & "E+0}", OutputValue) 'Apply the correct formatting using this numerical format
            Else
                OutputValue = tempValue.ToString("0." & NumberFormat)
                OutputValue = String.Format("{0:0." & NumberFormat & "}", OutputValue) 'Apply the correct formatting using this numerical format
            End If

        End If

        ' The formatted string is parsed back to a Double so the carry check below can compare it
        ' numerically.
        tempValue = OutputValue

        ' This handles rounding that carried a value below 1 up to 1. Value is re-rounded with one
        ' more decimal place each pass, starting at SigFig and stopping before nine. For 0.99996
        ' with 4: 4 places give 1.0, and 5 places give 0.99996, which is returned.
        If Value < 1 And tempValue = 1 Then

            'Go to 9 decimal points and come back up, as soon as they have been reached, should have the correct
            'significant figures.
            Dim I As Integer = SigFig
            Do Until tempValue < 1 Or I = 9
                tempValue = Math.Round(Value, I)
                I += 1
            Loop

            'Special case of worst precision being 1, need to just force it to say something less
            If tempValue = 1 Then
                OutputValue = Math.Round(0.999999999, 9)
            Else
                OutputValue = tempValue
            End If

        End If

        Return OutputValue

    End Function

    Public Function IsOdd(ByVal iNum As Integer) As Boolean
        ' Integer division truncates toward zero, so the expression is non-zero only for odd
        ' values, including negatives. For -3: (-1)·2 - (-3) = 1.
        IsOdd = (0 <> (iNum \ 2) * 2 - iNum)
    End Function

    Public Function LagrangePolynomial(ByVal data As Double(,), ByVal x As Double)

        'where an Xi is an X value of a data point, and Yi the corresponding y value.
        'These are stored in a vector array with Xi at positon 0, and Yi at position 1
        'data is a 2 X n matrix of data where at position 0, n, " 0 " is an x value and " 1 " is the corresponding Y value, 
        'n is the index of a data point from array data and x is a chosen independant variable

        Dim y As Double = 0 'Becomes the final fitted value here
        Dim z As Double     'This stores the algebra values for the N Lagrange polynomials.

        ' Each data point's basis weight is the product of (x - xj)/(xi - xj) over the other
        ' points. For points (0,0), (1,1) and (2,4) at x=3, the weights are 1, -3 and 3, giving y
        ' = 9. Two points with equal x values make a denominator zero.
        Dim n As Double = data.GetLength(1) - 1

        For i As Double = 0 To n
            z = 1
            For j As Double = 0 To n
                If i <> j Then
                    z *= ((x - data(0, j)) / (data(0, i) - data(0, j)))
                End If
            Next
            y += (data(1, i) * z)
        Next

        Return y

    End Function

    'Normalise a vector so that Sum(Z)=1
    Public Function Normalise(z() As Double) As Double()

        ' The sum covers only non-negative entries. The array is changed in place, and the same
        ' reference is returned. For [2,-1,6], Norm is 8, giving [0.25,0,0.75]. An all-zero input
        ' stays all zero, because division happens only for positive entries.
        Dim Norm As Double = 0

        For i As Integer = 0 To z.Length - 1
            If z(i) >= 0 Then
                Norm += z(i)
            End If
        Next

        For i As Integer = 0 To z.Length - 1
            If z(i) > 0 Then
                z(i) = z(i) / Norm
            Else
                z(i) = 0
            End If
        Next

        Return z

    End Function

    'Normalise a vector so that Sum(Z)=Value
    Public Function NormaliseToValue(zNormalised() As Double, Value As Double) As Double()

        ' A new array is built here. Positive entries are scaled by Value and the rest become 0,
        ' so the sum equals Value only if the positive entries already sum to 1.
        Dim zDIM As Integer = zNormalised.Length - 1
        Dim z(zDIM) As Double

        For i As Integer = 0 To zDIM
            If zNormalised(i) > 0 Then
                z(i) = zNormalised(i) * Value
            Else
                z(i) = 0
            End If
        Next

        Return z

    End Function

    'Removes all zero or empty entries from a Double Array
    Public Function RemoveZeroEmpty_Double(Input() As Double) As Double()

        Dim Size As Integer = Input.GetLength(0) - 1

        Dim Value As Integer = -1
        For I As Integer = 0 To Size
            ' For a Double, Nothing compares as 0.0, so entries are kept exactly when they are
            ' non-zero. Value ends as the last index of the output.
            If (Input(I) <> 0) And (Input(I) <> Nothing) Then
                Value += 1
            End If
        Next

        ' When every entry is removed, a one-element array holding 0 is returned, not an empty
        ' one.
        If Value = -1 Then
            Dim OutputNull(0) As Double
            Return OutputNull

        Else

            Dim Output(Value) As Double
            Dim NewIndex As Integer
            For I As Integer = 0 To Size
                If (Input(I) <> 0) And (Input(I) <> Nothing) Then
                    Output(NewIndex) = Input(I)
                    NewIndex += 1
                End If
            Next

            Return Output

        End If

    End Function

    'Removes all zero or empty entries from a String Array
    Public Function RemoveZeroEmpty_String(Input() As String) As String()

        Dim Size As Integer = Input.GetLength(0) - 1

        Dim Value As Integer = -1
        For I As Integer = 0 To Size
            ' In string comparison Nothing matches both a null and an empty string, so entries
            ' that are null, empty or exactly "0" are dropped. An entry such as "0.0" is kept. If
            ' every entry is dropped, a one-element array holding Nothing is returned.
            If Input(I) <> Nothing And Input(I) <> "0" Then
                Value += 1
            End If
        Next

        If Value = -1 Then
            Dim OutputNull(0) As String
            Return OutputNull

        Else

            Dim Output(Value) As String
            Dim NewIndex As Integer
            For I As Integer = 0 To Size
                If Input(I) <> Nothing And Input(I) <> "0" Then
                    Output(NewIndex) = Input(I)
                    NewIndex += 1
                End If
            Next

            Return Output

        End If

    End Function

    'Function to remove all duplicated rows from input matrix and return a matrix of unique rows
    Public Function DeleteZeroOrDuplicateRows(Input As Double(,)) As Double(,)

        Dim nRowsTemp As Integer = Input.GetLength(0)
        Dim nColumnTemp As Integer = Input.GetLength(1)

        'Create a boolean array to monitor the duplicate rows of input matrix
        Dim AllowedRows(nRowsTemp - 1) As Boolean

        'Find all valid unique rows
        Dim Count As Integer = 0
        For I As Integer = 0 To nRowsTemp - 1

            ' Only the first column is tested. A row is dropped when that value is 0 or equals the
            ' previous input row's value, even if that earlier row was itself dropped. Only
            ' adjacent duplicates are caught, so input sorted on column 0 loses all of them. If
            ' every row is dropped, the result has zero rows.
            If Input(I, 0) <> Nothing And (I = 0 OrElse Input(I, 0) <> Input(I - 1, 0)) Then
                Count += 1
                AllowedRows(I) = True
            Else
                AllowedRows(I) = False
            End If

        Next

        'Copy good rows
        Dim Output(Count - 1, nColumnTemp - 1) As Double

        Dim OutputCount As Integer = 0
        For I As Integer = 0 To nRowsTemp - 1
            If AllowedRows(I) = True Then
                For II As Integer = 0 To nColumnTemp - 1
                    Output(OutputCount, II) = Input(I, II)
                Next
                OutputCount += 1
            End If
        Next

        Return Output

    End Function

    ''' <summary>
    ''' Returns Nothing for empty text. Otherwise it returns Double() or String() in single-column
    ''' mode, or the two-dimensional equivalents in range mode, boxed as Object.
    ''' </summary>
    Public Function ArrayReadIn(ByVal ObjectToRead As String, ByVal PropertyType As String, ByVal NumColumns As Integer, ByVal StartCol As Integer, ByVal NumRows As Integer, ByVal StartRow As Integer, ByVal NumericArray As Boolean) As Object

        'Read in from a text variable, with tab and line break delimiters, when determing the end of rows and columns
        'PropertyType is the search term for columns
        'NumColums and NumRows is the number of elements to look at in the 2D array (-1 is a flag for all)
        'StartCol and StartRow are the starting index to read from (e.g. When looking at a range, such as "A20:H60" StartRow = 20 and StartCol = 0) (-2 is a flag for all, and the flag indicates to read all from the search term)
        'NumberArray is a Boolean for returning a numerical array, or a String array.

        If ObjectToRead = "" Then Return Nothing

        Dim ColToStartFrom, i As Integer
        If NumColumns = -2 Then
            ColToStartFrom = StartRow - 1
            NumColumns = 0
        Else
            ColToStartFrom = 0
        End If

        Dim LineBreaks() As Char = {ControlChars.Cr, ControlChars.Lf}
        Dim ColSeparator() As Char = {Chr(9)}

        'Transfer to an array of strings, splitting lines.
        Dim LineData() As String = ObjectToRead.Split(LineBreaks, StringSplitOptions.RemoveEmptyEntries)

        If NumRows = -1 Then
            ' NumRows is a last-index offset, and the lines read are StartRow through StartRow +
            ' NumRows. With 10 lines and StartRow 1, NumRows becomes 8.
            NumRows = LineData.Length - 1 - StartRow
        End If

        If NumColumns = -1 Then
            NumColumns = LineData(0).Split(ColSeparator).Length - 1 - StartCol

            For II As Integer = StartRow To StartRow + NumRows
                If LineData(II).Split(ColSeparator).Length - 1 - StartCol > NumColumns Then
                    NumColumns = LineData(II).Split(ColSeparator).Length - 1 - StartCol
                End If
            Next
        End If

        Dim OutputStrings(NumRows) As String
        Dim OutputStrings2(NumRows, NumColumns) As String
        Dim OutputValues(NumRows) As Double
        Dim OutputValues2(NumRows, NumColumns) As Double

        If NumColumns = 0 Then 'Read out in a single column.
            Dim dataValue() As String = LineData(ColToStartFrom).Split(ColSeparator)

            'Find column number.
            Dim ColNumber As Integer
            ' This needs an exact trimmed header match. If none is found, the index runs past the
            ' row and throws.
            While dataValue(ColNumber).Trim <> PropertyType
                ColNumber += 1
            End While

            Dim Counter As Integer = 0
            For II As Integer = 0 To NumRows

                'Get line data, and find out where the column is.
                dataValue = LineData(II + StartRow).Split(ColSeparator)
                If NumericArray Then
                    ' A blank numeric cell shrinks the array by one and steps Counter back, so the
                    ' next value fills that slot. The cells "1", "", "3" yield [1,3]. In string
                    ' mode blanks are kept as "".
                    If dataValue(ColNumber).Trim = "" Then
                        'Resize array. (Avoids result always being a zero value.)
                        ReDim Preserve OutputValues(OutputValues.Length - 2)
                        Counter -= 1
                    Else
                        ' Numbers are parsed culture-invariant ("." decimal point); non-numeric text throws.
                        OutputValues(Counter) = Double.Parse(dataValue(ColNumber).Trim, Globalization.CultureInfo.InvariantCulture)
                    End If
                Else
                    OutputStrings(Counter) = dataValue(ColNumber).Trim
                End If
                Counter += 1

            Next

            If NumericArray Then
                Return OutputValues
            Else
                Return OutputStrings
            End If

        Else

            Dim dataValue() As String

            If StartCol = -2 Then
                'Find start column.
                StartCol = 0
                dataValue = LineData(0).Split(ColSeparator)
                While dataValue(StartCol).Trim <> PropertyType
                    StartCol += 1
                End While
            End If

            Dim ColumnCount As Double
            For II As Integer = 0 To NumRows
                dataValue = LineData(II + StartRow).Split(ColSeparator)
                ' A row with fewer fields fills only the cells it has, and the remaining cells
                ' keep their default 0 or Nothing. In this branch a blank numeric cell reaches
                ' the invariant-culture parse directly, which throws.
                If NumColumns > dataValue.Length - 1 - StartCol Then
                    ColumnCount = dataValue.Length - 1 - StartCol
                Else
                    ColumnCount = NumColumns
                End If
                For I = 0 To ColumnCount
                    If NumericArray Then
                        OutputValues2(II, I) = Double.Parse(dataValue(I + StartCol).Trim, Globalization.CultureInfo.InvariantCulture)
                    Else
                        OutputStrings2(II, I) = dataValue(I + StartCol).Trim
                    End If
                Next I

            Next

            If NumericArray Then
                Return OutputValues2
            Else
                Return OutputStrings2
            End If

        End If

    End Function


End Module
