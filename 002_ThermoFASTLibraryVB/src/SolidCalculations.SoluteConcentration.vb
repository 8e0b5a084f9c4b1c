Imports System.Math
Partial Public Module SolidCalculations
    ''' <summary>
    ''' Searches the solute mole fraction between xLower and xUpper at the fixed Pressure. Each
    ''' trial fraction becomes an overall composition that is solved by
    ''' SolidRegionFinder_GibbsEnergyMinimisation with only the solute allowed to form a solid. The
    ''' transition temperature SoluteTransition picks into cell (0,1) is compared with Temperature. Bisection
    ''' narrows the bracket first, then Newton Raphson steps with a central-difference slope refine
    ''' it. params is ByRef and is changed by every trial: its active component arrays and
    ''' SolidCanForm flags are overwritten. The result is a String(,) returned as Object.
    ''' </summary>
    Public Function LocateMaximumSoluteConcentration(ByRef params As CalculationData.CalculationParameters, Temperature As Double, Pressure As Double, SolventComposition() As Double,
                           Solute As String, xUpper As Double, xLower As Double, Resolution As Double) As Object

        'Purpose: To find the maximum solute composition in the solvent, using bisection method. Finds the highest solute composition (for binary, solute molar composition, for multiphase- mole composition of all solutes combined) for which this mixture will undergo SLE at the given pressure and temperature

        '    Inputs:
        'Temperature- Temperature of interest
        'Pressure- Pressure of interest
        'SoluteComp- Solute Composition OR ratio (depending on if NComp=2 orNComp > 2)
        'SolventComp- If NComp > 2, array of solvent molar composition/ratio
        'Solute- (NComps>2 only)- name of solute
        'xupper and xlower
        '    Outputs:
        'String() array of solid region solutions and solute composition (x2)
        '       Array of Variables: String(0,0)- Solid Formed
        '                           String(0,1)- Transition Pressure
        '                           String(0,2)- Solute Composition
        '                           String(0,3)- Slope type
        '                           String(0,4)- equilibrium slope
        '
        'Declarations
        'Dimension variables
        Dim TransitionBoundaryArrays(3) As Double 'Multiple purposes- store transition pressures at boundaries of region. Initial values are the upper and lower boundaries
        'TransitionBoundaryArrays(0)- Transition pressure at the low end of the range
        'TransitionBoundaryArrays(1)- Transition pressure at the high end of the range
        Dim TransitionTwoCheck(3) As String 'Used to verify found solutions
        ' Has the same units as the transition values compared with Temperature. Bisection stops
        ' when the two end transitions are closer than this. Newton Raphson stops when the
        ' absolute TempDifference(2) is below it.
        Dim ResolutionTemp As Double 'Used to close temperature-pressure "loop" (and end iteration) if no exact solution is possible. If the resolution is exceeded by temp - pressure solution, then the transition pressures have converged as accurately as is possible
        ' x1(3) holds the raw Newton Raphson proposal before it is clamped and copied into x1(2).
        ' In Newton mode x1(0) and x1(1) stop being bracket ends and become the probe points x1(2)
        ' minus and plus NewtonRaphsonTitrator.
        Dim x1(3) As Double 'array of upper and lower boundaries to solute composition array. Initially contains the upperbound and lowerbound of the solute composition, arrays are populated/updated during the searching block.
        ' x1(0)- Solute composition at the lower end of the range
        ' x1(1)- Solute composition at the high end of the range
        ' x1(2)- Solute composition found at the given temperature
        Dim ModelDescriptions(2) As String 'A list of the Vapour, Liquid, and Solid model names.
        Dim SearchMethod As String 'Varibel determining the method used to search for the transition composition to match the temperature - either the intersection of the boundary functions or the Bisection method.
        Dim temp() As Double 'Values of the temperature at the solute composition boundaries
        Dim solutetemp() As Double 'Values of the solute compositions at the solute pressure boundaries
        ' Read only after the first pass, because Counter = 0 forces every index to be solved.
        ' Bisection clears indices 0 and 1 after each midpoint, since the midpoint's values are
        ' copied into the end they replace. The switch to Newton Raphson sets all of them True, so
        ' indices 0 to 2 are solved again on every later pass.
        Dim UpdateArray(3) As Boolean 'Determines if the current values at an index to be updated
        Dim TempDifference() As Double 'Difference between transition pressure and given pressure
        ' Both flags latch: nothing in this function resets them after initialisation, so the
        ' restart at the end of the Newton branch only needs each bound to have been hit once, not
        ' in the same step.
        Dim UpperBoundReached As Boolean 'Set when the Newton Raphson step is limited by the upper composition bound
        Dim LowerBoundReached As Boolean 'Set when the Newton Raphson step is limited by the lower composition bound
        Dim Completion As Boolean 'Completion variable
        Dim NewtonRaphsonTitrator As Double 'A titrator used to determine (for a given initial pressure) the range of pressures to be used in the liquid composition
        ' Serves two purposes: Counter = 0 forces both ends to be solved on the first pass and
        ' blocks convergence from being accepted on that pass, and a value above 100 ends the
        ' search.
        Dim Counter As Integer 'Counts for completion of an iteration
        Dim SolutionsInTemperatureIteration As Integer 'amount of solutions found in the current temperature iteration
        Dim ArraySizes As Integer 'sets the size of the array

        Dim OutputArrayBoundary As String(,) 'Shows the full list of variables at one pressure boundary
        Dim UpperBoundArray As String(,) 'Shows the full set of variables for solutions 0 and 3 (initial and final found, respectively)
        Dim FinalArray1 As Integer 'Final boundary array index

        Dim FinalArray2 As Integer 'Final boundary array index

        'Calculations
        ResolutionTemp = Resolution
        OutputArrayBoundary = Nothing
        Counter = 0
        'Initialize boundaries
        Dim SearchPressure As Double = Pressure
        ' Indexed by the saved component list, so SolventComposition must have at least
        ' Listed_NComps + 1 entries. Its entry for the solute is ignored because that slot is set
        ' to zero here.
        Dim OverallComp((params.Listed_NComps)) As Double
        For i As Integer = 0 To params.Listed_NComps
            If params.SaveList_CompName(i) <> Solute Then
                OverallComp(i) = SolventComposition(i)
            End If
            If params.SaveList_CompName(i) = Solute Then
                OverallComp(i) = 0
            End If
        Next
        ' Normalising after the solute slot is zeroed leaves only solvent proportions.
        ' OverallCompositionCalculator fills in the solute slot from each trial fraction.
        OverallComp = UtilityFunctions.Normalise(OverallComp)
        ' The solvent decides the transition compared: one below its bubble temperature is a liquid, and takes the freezing of the liquid.
        params.PopulateActiveComponentArrays_SpecificComposition(OverallComp)
        Dim LiquidSolvent As Boolean = Temperature < FindLowestSaturationTemperature(params, Pressure, UtilityFunctions.RemoveZeroEmpty_Double(OverallComp))(2)
        'Initialize the relevant arrays
        x1(0) = xLower
        x1(1) = xUpper
        ModelDescriptions(0) = ("VAP")
        ModelDescriptions(1) = ("LIQ")
        ModelDescriptions(2) = ("SOL")
        'Set to bisection method by default
        SearchMethod = ("Bisection")

        'Reset the boundary value arrays
        ReDim TempDifference(3)
        ReDim solutetemp(3)
        ReDim temp(3)

        'Transition not found by default
        Completion = False
        UpperBoundReached = False
        LowerBoundReached = False
        SolutionsInTemperatureIteration = 0
        UpperBoundArray = Nothing
        FinalArray1 = params.NComps
        'Repeats below block only if the values provided create a mixture which exhibits SLE.
        While Not Completion
            'Initialize array salues
            Dim StartValue As Integer
            If SearchMethod = ("Bisection") Then
                'If the search method is by bisection, then checks are done for the lower and upperbounds only
                StartValue = 1
            ElseIf SearchMethod = ("Newton Raphson") Then
                'If the search method is Newton Raphson, then the Limit is redefined, and a set of upper and lower bounds
                StartValue = 2
                ' Probe half-width is 0.1 % of the current estimate, with a floor of 1e-10. For
                ' example, x1(2) = 0.05 gives 5e-5, so the probes are at 0.04995 and 0.05005.
                NewtonRaphsonTitrator = x1(2) / 1000
                If NewtonRaphsonTitrator < 0.0000000001 Then
                    NewtonRaphsonTitrator = 0.0000000001
                End If
                x1(0) = x1(2) - NewtonRaphsonTitrator
                x1(1) = x1(2) + NewtonRaphsonTitrator
            End If
            'Find the temperatures corresponding to each composition boundary in the array found in the previous iteration
            Dim ArrayBoundaryChecks As String(,) = Nothing
            ' On the first pass, indices 0 to StartValue are all solved. Later passes solve only
            ' those flagged in UpdateArray, which lets bisection reuse the end values it already
            ' has.
            For i As Integer = 0 To StartValue
                If Counter = 0 Or UpdateArray(i) = True Then
                    'Keeping the boundary arrays from going to 1 will ensure that the solver for the EOS doesn't fail
                    If x1(i) = 1 Then
                        x1(i) = 0.99999999
                    End If
                    'Initialize compositions
                    Dim OverallCompSpecific() As Double = OverallCompositionCalculator(params, x1(i), Solute, OverallComp)
                    'Update the solid phases to be considered in the solver
                    params.PopulateActiveComponentArrays_SpecificComposition(OverallCompSpecific)
                    ' The active arrays are rebuilt from the full-length composition before the
                    ' zero entries are dropped. The SolidCanForm loop then runs over the active
                    ' range 0 to NComps, not the listed range.
                    OverallCompSpecific = UtilityFunctions.RemoveZeroEmpty_Double(OverallCompSpecific)
                    ' Only the solute may form a solid. Every other active component is marked
                    ' unable to, so the transition found is the solute's own solid.
                    For j As Integer = 0 To params.NComps
                        If Solute <> params.CompName(j) Then
                            params.SolidCanForm(j) = False
                        End If
                        If Solute = params.CompName(j) Then
                            params.SolidCanForm(j) = True
                        End If
                    Next

                    ' The fourth argument is True for trial points and False only for the final
                    ' re-solve. Cells come back as strings and are converted to Double on
                    ' assignment, so a non-numeric cell throws InvalidCastException.
                    ArrayBoundaryChecks = SoluteTransition(params, SearchPressure, OverallCompSpecific, LiquidSolvent)
                    TransitionBoundaryArrays(i) = ArrayBoundaryChecks(0, 1)
                    TransitionTwoCheck(i) = ArrayBoundaryChecks(0, 0)
                    solutetemp(i) = ArrayBoundaryChecks(0, 3)
                    temp(i) = ArrayBoundaryChecks(0, 4)

                    'Temperature difference (TDa)
                    TempDifference(i) = TransitionBoundaryArrays(i) - Temperature
                    'Store the output arrays
                    If (i = 0 And SearchMethod = ("Bisection")) Or (i = 2 And SearchMethod = ("Newton Raphson")) Then
                        OutputArrayBoundary = ArrayBoundaryChecks
                    ElseIf i = 1 Then 'used if no transition is found with the temperature using bisection
                        UpperBoundArray = ArrayBoundaryChecks
                        FinalArray1 = params.NComps
                    End If
                    SolutionsInTemperatureIteration += 1
                End If
            Next

            'Outside of bounds
            If (SearchMethod = ("Bisection") And (TransitionBoundaryArrays(0) > Temperature And TransitionBoundaryArrays(1) > Temperature _
                                                    Or TransitionBoundaryArrays(0) < Temperature And TransitionBoundaryArrays(1) < Temperature Or Abs(1 - x1(1) / x1(0)) < 0.0001)) Or Counter > 100 Then 'Outside of bounds (if the resolution is within 0.01)
                Completion = True
                'Three reasons for SLE not to be found: If a: A resolution can't be achieved within the resolution bounds given, b: the found temperatures are less than the actual temperature (in which case no solution is possible) or c: the iteration has gone for more than 100 times (in which something has gone wrong)
                If Abs(1 - x1(1) / x1(0)) < 0.0001 Then
                    ArraySizes = OutputArrayBoundary.GetLength(1) - 1
                    If ArraySizes > UpperBoundArray.GetLength(1) - 1 Then
                        ArraySizes = UpperBoundArray.GetLength(1) - 1
                    End If
                    FinalArray2 = OutputArrayBoundary.GetLength(0) - 1
                    For i As Integer = 0 To ArraySizes
                        OutputArrayBoundary(1, i) = OutputArrayBoundary(0, i)
                        If OutputArrayBoundary.GetLength(1) = UpperBoundArray.GetLength(1) Then
                            OutputArrayBoundary(0, i) = UpperBoundArray(0, i)
                        ElseIf i <= UpperBoundArray.GetLength(1) - 1 Then
                            OutputArrayBoundary(0, i) = UpperBoundArray(0, i)
                        End If
                    Next
                    OutputArrayBoundary(4, 1) = -1000
                ElseIf TransitionBoundaryArrays(1) > Temperature Then
                    OutputArrayBoundary(0, 0) = "Outside of Bounds"
                    OutputArrayBoundary(4, 1) = -2000
                ElseIf TransitionBoundaryArrays(1) < Temperature Then
                    OutputArrayBoundary(4, 1) = -2000
                    OutputArrayBoundary(0, 0) = "Input Temperature Too High"
                    TransitionBoundaryArrays(0) = TransitionBoundaryArrays(1)
                    OutputArrayBoundary(0, 1) = TransitionBoundaryArrays(0)
                    OutputArrayBoundary(0, 2) = TransitionBoundaryArrays(0)
                    OutputArrayBoundary(0, 3) = 0
                    OutputArrayBoundary(0, 4) = 0
                End If

            End If

            If Completion = False Then
                'Find the mid point of the difference between given temperature and the composition tat brackets the composition at the given temperature
                If TransitionBoundaryArrays(0) < Temperature And TransitionBoundaryArrays(1) > Temperature And SearchMethod = ("Bisection") Then
                    '(Bisection Method)
                    x1(2) = (x1(0) + x1(1)) / 2
                    Dim OverallCompSpecific() As Double = OverallCompositionCalculator(params, x1(2), Solute, OverallComp)
                    'Update the solid phases to be considered in the solver
                    params.PopulateActiveComponentArrays_SpecificComposition(OverallCompSpecific)
                    OverallCompSpecific = UtilityFunctions.RemoveZeroEmpty_Double(OverallCompSpecific)
                    For i As Integer = 0 To params.NComps
                        If Solute <> params.CompName(i) Then
                            params.SolidCanForm(i) = False
                        End If
                        If Solute = params.CompName(i) Then
                            params.SolidCanForm(i) = True
                        End If
                    Next

                    ArrayBoundaryChecks = SoluteTransition(params, SearchPressure, OverallCompSpecific, LiquidSolvent)
                    TransitionBoundaryArrays(2) = ArrayBoundaryChecks(0, 1)
                    TransitionTwoCheck(2) = ArrayBoundaryChecks(0, 0)
                    TempDifference(2) = TransitionBoundaryArrays(2) - Temperature
                    solutetemp(2) = ArrayBoundaryChecks(0, 3)
                    temp(2) = ArrayBoundaryChecks(0, 4)

                    'Counters and set the ArrayValue() value
                    UpdateArray(0) = False
                    ' Neither end needs re-solving next pass because the midpoint's results were
                    ' just copied into the end that was replaced.
                    UpdateArray(1) = False
                    SolutionsInTemperatureIteration += 1
                    If TransitionBoundaryArrays(2) < Temperature Then
                        ' The switch needs three things: the midpoint's transition label matches
                        ' the upper end's, the lower transition differs from the midpoint's, and
                        ' the two end differences are within 10 of each other. The two end
                        ' differences are measured before index 0 is overwritten below.
                        If TransitionTwoCheck(2) = TransitionTwoCheck(1) And TransitionBoundaryArrays(0) <> TransitionBoundaryArrays(2) And Abs((TempDifference(0) - TempDifference(1))) < 10 Then
                            SearchMethod = "Newton Raphson"
                        End If
                        x1(0) = x1(2)
                        TransitionBoundaryArrays(0) = TransitionBoundaryArrays(2)
                        TempDifference(0) = TempDifference(2)
                        TransitionTwoCheck(0) = TransitionTwoCheck(2)
                        solutetemp(0) = solutetemp(2)
                        temp(0) = solutetemp(2)
                        OutputArrayBoundary = ArrayBoundaryChecks

                    ElseIf TransitionBoundaryArrays(2) >= Temperature Then
                        ' Mirror of the lower-side test: the midpoint's label must match the lower
                        ' end's, and the end differences must be within 10, again measured before
                        ' index 1 is overwritten.
                        If TransitionTwoCheck(2) = TransitionTwoCheck(0) And Abs((TempDifference(0) - TempDifference(1))) < 10 Then
                            SearchMethod = "Newton Raphson"
                        End If
                        x1(1) = x1(2)
                        TransitionBoundaryArrays(1) = TransitionBoundaryArrays(2)
                        TempDifference(1) = TempDifference(2)
                        TransitionTwoCheck(1) = TransitionTwoCheck(2)
                        solutetemp(1) = solutetemp(2)
                        temp(1) = solutetemp(2)
                        UpperBoundArray = ArrayBoundaryChecks
                        FinalArray1 = params.NComps
                    End If
                    'Convert search method to Newton Raphson
                    If SearchMethod = "Newton Raphson" Then
                        ' The current bracket is saved as the clamp limits for Newton steps and as
                        ' the range for the restart below.
                        xUpper = x1(1)
                        xLower = x1(0)
                        Dim interpolateArray(1, 1) As Double
                        interpolateArray(0, 0) = TransitionBoundaryArrays(0)
                        interpolateArray(1, 0) = x1(0)
                        interpolateArray(0, 1) = TransitionBoundaryArrays(1)
                        interpolateArray(1, 1) = x1(1)
                        ' The first Newton estimate comes from LagrangePolynomial through the
                        ' (transition, composition) pairs of the two ends, evaluated at
                        ' Temperature. UpdateArray is then set so that the next pass probes around
                        ' this estimate.
                        x1(2) = UtilityFunctions.LagrangePolynomial(interpolateArray, Temperature)
                        For i As Integer = 0 To 3
                            UpdateArray(i) = True
                        Next
                    End If
                ElseIf SearchMethod = "Newton Raphson" Then
                    Dim Slope As Double 'Slope of line used to find the pressure transition when temperature is exceeded
                    'bisect the ends ((Newton Raphson Method))
                    Slope = (TempDifference(1) - TempDifference(0)) / (2 * NewtonRaphsonTitrator)
                    'Temperature difference (TDa)
                    x1(3) = x1(2) - TempDifference(2) / Slope
                    ' A zero slope makes the step infinite, so x1(3) is clamped to xLower or
                    ' xUpper and the matching flag latches.
                    If x1(3) < xLower Then
                        x1(3) = xLower
                        LowerBoundReached = True
                    ElseIf x1(3) > xUpper Then
                        x1(3) = xUpper
                        UpperBoundReached = True
                    End If
                    'Check for bounds
                    'Found transition if within range
                    If Abs(1 - x1(3) / x1(2)) < 0.00001 And Abs(TempDifference(2)) > ResolutionTemp Then
                        Completion = True
                        Dim ComplexTranstion As Double = Round(x1(1) * 1000000, 0)
                        If ComplexTranstion >= 1 And ComplexTranstion < 1000 Then
                            OutputArrayBoundary(0, 0) = ("Complex Transition at " & ComplexTranstion & "ppm")
                        ElseIf ComplexTranstion < 1 Then
                            OutputArrayBoundary(0, 0) = ("Complex Transition < 1 ppm")
                        Else
                            Dim complextransitionresult As Double = Round(x1(1), 4)
                            OutputArrayBoundary(0, 0) = ("Complex Transition at " & complextransitionresult & " mol mol⁻¹")
                        End If

                        ' This writes to (0,1), not to the (4,1) marker, so the output header
                        ' takes the branch that reports TransitionBoundaryArrays(0) and x1(0).
                        OutputArrayBoundary(0, 1) = -1000
                    End If
                    ' From here on, x1(2) is the new estimate, while TempDifference(2) still
                    ' belongs to the point solved at the start of this pass.
                    x1(2) = x1(3)
                    If LowerBoundReached And UpperBoundReached Then
                        'Both composition limits have been reached, so the full range is searched again
                        SearchMethod = "Bisection"
                        ' The end values are solved again on the next pass, so none is held until then.
                        TransitionBoundaryArrays(0) = Double.NaN
                        ' xLower and xUpper hold the bracket saved when Newton Raphson began, not
                        ' the limits the caller passed.
                        x1(0) = xLower
                        x1(1) = xUpper
                    End If
                End If
            End If
            ' Grouped as (bisection and ends closer than ResolutionTemp) or (Newton and the
            ' absolute TempDifference(2) below ResolutionTemp), and both groups require Counter <>
            ' 0. This guarantees at least one bisection step before any result is accepted.
            If (Abs(TransitionBoundaryArrays(0) - TransitionBoundaryArrays(1)) < ResolutionTemp And SearchMethod = ("Bisection") Or SearchMethod = "Newton Raphson" And Abs(TempDifference(2)) < ResolutionTemp) And Counter <> 0 Then
                'completion found when transition boundary pressures fall within 'Resolut' of one another, or the titrator for Brent's method creates a change in the difference between the liquid composition and vapour composition of less than resolution.
                Completion = True
                If SearchMethod = "Newton Raphson" Then
                    ' Index 0 is what the final re-solve and the output header read, so the Newton
                    ' result is moved there.
                    TransitionBoundaryArrays(0) = TransitionBoundaryArrays(2)
                    x1(0) = x1(2)
                    TransitionTwoCheck(0) = TransitionTwoCheck(2)
                End If
                'This system will cut out the solid iteration if no solid is found here. Make sure that this account is done if no solid or SLE is found at one boundary and the rest of the range.
                If TransitionTwoCheck(0) <> ("Liquid to SLE") Then
                    'Liquid composition is input, and the ambient temperature computation is given       The range of temperatures for these simluations is assumed to be around the transition temperature (lowerbound)
                    Dim OverallCompSpecific() As Double = OverallCompositionCalculator(params, x1(0), Solute, OverallComp)
                    'Update the solid phases to be considered in the solver
                    params.PopulateActiveComponentArrays_SpecificComposition(OverallCompSpecific)
                    OverallCompSpecific = UtilityFunctions.RemoveZeroEmpty_Double(OverallCompSpecific)
                    For i As Integer = 0 To params.NComps
                        If Solute <> params.CompName(i) Then
                            params.SolidCanForm(i) = False
                        End If
                        If Solute = params.CompName(i) Then
                            params.SolidCanForm(i) = True
                        End If
                    Next

                    OutputArrayBoundary = SolidRegionFinder_GibbsEnergyMinimisation(params, SearchPressure, OverallCompSpecific, False, False)
                End If
            Else
                ' Increments only when this pass did not converge, so it counts completed search
                ' passes toward the limit of 100.
                Counter = Counter + 1
            End If
        End While

        'Get the array dimensions
        Dim Solutionrows As Integer = 4 'Boundary array is 3 rows high
        ' Columns 0 to 4 are copied directly, then blocks of Listed_NComps + 1 columns follow.
        ' Example: Listed_NComps = 2 gives 13, with blocks at columns 5 to 7, 8 to 10 and 11 to
        ' 13.
        Dim ColumnCountSuccessful As Integer = 4 + 3 * (params.Listed_NComps + 1) 'Mixed with above, in that code, the maximium columns will occur only for successful computations
        'a (number of columns for FAILED comp if voltypes are different)
        If ColumnCountSuccessful < 3 + params.Listed_NComps + 2 Then
            ColumnCountSuccessful = 3 + params.Listed_NComps + 2 'For boundary failures, at least 3 columns are necessary (pressure and SLE type, along with composition and compositions (NComp+1)) 
        End If

        'Define the output arrays
        Dim SLELocatorOutputArray(Solutionrows + 1, ColumnCountSuccessful) As String

        ' The -1000 marker means the bracket collapsed, so both compositions are reported.
        ' Otherwise the header gives the lower transition and its composition.
        If CDbl(OutputArrayBoundary(4, 1)) = -1000 Then
            SLELocatorOutputArray(0, 0) = CStr(x1(0))
            SLELocatorOutputArray(0, 1) = CStr(x1(1))
        Else
            SLELocatorOutputArray(0, 0) = CStr(TransitionBoundaryArrays(0))
            SLELocatorOutputArray(0, 1) = CStr(x1(0))
        End If
        SLELocatorOutputArray(0, 2) = Solute

        'Find the overall comp corresponding to the lower boundary
        'Initialize the arrays
        Dim OverallCompSpec() As Double = OverallCompositionCalculator(params, x1(0), Solute, OverallComp)
        For i As Integer = 0 To params.Listed_NComps
            SLELocatorOutputArray(0, 3 + i) = OverallCompSpec(i)
        Next
        SLELocatorOutputArray(0, 3 + params.Listed_NComps + 1) = Temperature
        SLELocatorOutputArray(0, 3 + params.Listed_NComps + 2) = Pressure
        ' The solver orders its block columns by active CompName, with block width NComps + 1,
        ' while this output uses listed order. Each listed name is searched in CompName, and its
        ' source column is its index + 5 + k*(NComps + 1) for block k. A name missing from
        ' CompName gives 0. Example: Listed_NComps = 2 and NComps = 1, with column 9 naming
        ' CompName(0), copies column 7.
        For a As Integer = 0 To Solutionrows
            For b As Integer = 0 To ColumnCountSuccessful
                Dim citer As Integer
                If b > 4 Then
                    If b > 4 + 3 * (params.Listed_NComps + 1) Then 'corellates to Vt ('total' phase volume)
                        citer = 0
                        Do Until params.Listed_CompName(b - (5 + 3 * (params.Listed_NComps + 1))) = params.CompName(citer) Or citer = params.NComps
                            citer = citer + 1
                        Loop
                        If params.CompName(citer) = params.Listed_CompName(b - (5 + 3 * (params.Listed_NComps + 1))) Then 'If the component is found, find the location of the comp in the main param.CompName array
                            citer = citer + (5 + 3 * (params.NComps + 1))
                        Else
                            citer = -1000
                        End If
                    ElseIf b > 4 + 2 * (params.Listed_NComps + 1) Then 'corellates to the phase volume of the second phase
                        citer = 0
                        Do Until params.Listed_CompName(b - (5 + 2 * (params.Listed_NComps + 1))) = params.CompName(citer) Or citer = params.NComps
                            citer = citer + 1
                        Loop
                        If params.CompName(citer) = params.Listed_CompName(b - (5 + 2 * (params.Listed_NComps + 1))) Then 'If the component is found, find the location of the comp in the main param.CompName array
                            citer = citer + (5 + 2 * (params.NComps + 1))
                        Else
                            citer = -1000
                        End If
                    ElseIf b > 4 + 1 * (params.Listed_NComps + 1) Then 'corellates to the phase volume of the first phase
                        citer = 0
                        Do Until params.Listed_CompName(b - (5 + 1 * (params.Listed_NComps + 1))) = params.CompName(citer) Or citer = params.NComps
                            citer = citer + 1
                        Loop
                        If params.CompName(citer) = params.Listed_CompName(b - (5 + 1 * (params.Listed_NComps + 1))) Then 'If the component is found, find the location of the comp in the main param.CompName array
                            citer = citer + (5 + 1 * (params.NComps + 1))
                        Else
                            citer = -1000
                        End If
                    ElseIf b > 4 + 0 * (params.Listed_NComps + 1) Then 'corellates to the phase volume of the second phase
                        citer = 0
                        Do Until params.Listed_CompName(b - (5 + 0 * (params.Listed_NComps + 1))) = params.CompName(citer) Or citer = params.NComps
                            citer = citer + 1
                        Loop
                        If params.CompName(citer) = params.Listed_CompName(b - (5 + 0 * (params.Listed_NComps + 1))) Then 'If the component is found, find the location of the comp in the main param.CompName array
                            citer = citer + (5 + 0 * (params.NComps + 1))
                        Else
                            citer = -1000
                        End If
                    End If
                    If citer <> -1000 Then
                        SLELocatorOutputArray(a + 1, b) = OutputArrayBoundary(a, citer) 'Needed to normalize the comp (normalized by the root finder) to include the solute amount
                    Else
                        SLELocatorOutputArray(a + 1, b) = 0
                    End If
                Else
                    SLELocatorOutputArray(a + 1, b) = OutputArrayBoundary(a, b)
                End If
            Next
        Next

        ' A String(,) boxed as Object, so callers must cast it back before indexing.
        Return SLELocatorOutputArray
    End Function

    ''' <summary>
    ''' The solid region of a trial composition at Pressure as LocateMaximumSoluteConcentration
    ''' compares it: row 0 holds the first solid transition on cooling or, for a liquid solvent,
    ''' the freezing of the liquid ("Liquid to SLE") where the full table holds one.
    ''' </summary>
    Private Function SoluteTransition(ByRef params As CalculationData.CalculationParameters, ByVal Pressure As Double, ByVal Composition() As Double, ByVal LiquidSolvent As Boolean) As String(,)
        Dim Table(,) As String = SolidRegionFinder_GibbsEnergyMinimisation(params, Pressure, Composition, Not LiquidSolvent, False)
        For Row As Integer = 1 To Table.GetLength(0) - 1
            If LiquidSolvent And Table(Row, 0) = "Liquid to SLE" Then
                For Column As Integer = 0 To Table.GetLength(1) - 1 : Table(0, Column) = Table(Row, Column) : Next
            End If
        Next
        Return Table
    End Function

    ''' <summary>
    ''' Builds an overall composition in listed order from a solute fraction and solvent
    ''' proportions. The solvent entries are passed to NormaliseToValue with 1 - xSolute as the
    ''' target, then the solute's slot is overwritten with xSolute. The caller's array is only read,
    ''' because its entries are copied into OldCont first.
    ''' </summary>
    Public Function OverallCompositionCalculator(ByRef params As CalculationData.CalculationParameters, SoluteComposition As Double, Solute As String, NormalisedSolventComposition() As Double) As Double()
        'reset composition variables
        Dim xSolute As Double = SoluteComposition
        Dim xSolvent As Double = 1 - xSolute
        Dim OldCont(params.Listed_NComps) As Double
        For i As Integer = 0 To params.Listed_NComps
            OldCont(i) = NormalisedSolventComposition(i)
        Next

        Dim cont() As Double = UtilityFunctions.NormaliseToValue(OldCont, xSolvent)
        'The below block removes any ambiguity of errors from rounding numbers near 1 to 1
        For i As Integer = 0 To params.Listed_NComps
            ' Example: 0.3333333333333333 becomes 0.333333333333. Entries at or below 1e-12, and
            ' exactly 1, are left as they are.
            If cont(i) > 0.000000000001 And cont(i) <> 1 Then
                cont(i) = Round(cont(i), 12)
            End If
        Next

        For i As Integer = 0 To params.Listed_NComps
            ' If no listed name equals Solute, no slot receives xSolute.
            If params.SaveList_CompName(i) = Solute Then
                cont(i) = xSolute
            End If
        Next
        Return cont
    End Function

    ''' <summary>
    ''' Brackets a pressure in Pa between two trial pressures. At each one,
    ''' SolidRegionFinder_GibbsEnergyMinimisation (with a final argument of True) returns the
    ''' maximum temperature in (0,1) and the pressure-related temperature in (5,1). The bracket
    ''' slides until these two cross, then bisection shrinks it below Resolution, and the chosen
    ''' pressure is solved again with a final argument of False. Composition must have NComps + 1
    ''' entries. The pressure is written as a string into (4,2) of the returned String(,).
    ''' </summary>
    Public Function SolidBubblePointFinder_GibbsEnergyMinimisation(ByRef params As CalculationData.CalculationParameters, Composition() As Double, Resolution As Double) As Object

        'Purpose: To find the "bubble point" pressure (in this case- given molar composition. Returns the pressure for which the maximum temperature for a given liquid composition will occur. Utilises a lagrange polynomial interpolation to compute maximum temperature with minimum computations.

        'Output: String array of solid solution and pressure holding information (Solid Formed:Transition Pressure:Solid Composition (not currently integrated with Temp))
        '    Assumptions: Assumes that the bubble point pressure will occur in the liquid region.

        'Initialize variables (Dimensions etc.)
        'Dimensions
        Dim z1((params.NComps)) As Double
        For i As Integer = 0 To params.NComps
            z1(i) = Composition(i)
        Next
        ' Index 0 is the lower pressure, index 1 the upper, and index 2 the bisection midpoint.
        Dim TempPressure(2) As Double 'Temperature-pressure range (used for lagrange polynomial interpolation). When counter = 0, [0] and [1] are the bounds. The final used terms should be [2] and [3], subsetting [1] and [2] with 1 removed.
        Dim ArrayValue(2) As String
        ' Marks which end moved and must be solved again next pass. Pass 0 solves both ends
        ' regardless.
        Dim UpdateValue(2) As Boolean 'Indicates if the boundary temperature-pressure term should be updated
        Dim TempMax(2) As Double 'Temperature maximum for a given pressure range
        Dim PressureTemp(2) As Double 'Pressure at the temperature maximum for the pressure range
        Dim DeltaGValues(2) As Double 'Difference between the lagrange temperature and temperature at the given pressure
        Dim Resolution1 As Double 'Used to close temperature-pressure "loop" (and end iteration) if no exact solution is possible. If the resolution is exceeded by temp - pressure solution, then the transition pressures have converged as accurately as is possible'
        Resolution1 = Resolution
        'Initialize variables (Variables)
        'Initial pressures are set to 100 kPa and 5 MPa
        TempPressure(0) = 100000 '100 kPa
        TempPressure(1) = 5000000 '5 MPa


        'Get the array dimensions
        Dim countforboundaryformulti As Integer = 0

        'Find the temperature-pressure relation at the bubble point pressure
        Dim BoundaryCheckFailureArray As String(,) = Nothing
        Dim Completion As Boolean = False
        Dim ModelDescriptions(2) As String
        ModelDescriptions(0) = "VAP"
        ModelDescriptions(1) = "LIQ"
        ModelDescriptions(2) = "SOL"
        While Not Completion
            'Now, the search algorithm will try to find the highest Gibbs free energy of mixing of total component vapour volumes

            'Loop initializations
            For i As Integer = 0 To 1

                ' Only moved ends are solved, because the end that stayed put was already copied
                ' over from the other index.
                If UpdateValue(i) = True Or countforboundaryformulti = 0 Then
                    Dim BoundaryCheckFailureArrayTemp As String(,) = SolidRegionFinder_GibbsEnergyMinimisation(params, TempPressure(i), z1, False, True)
                    ArrayValue(i) = BoundaryCheckFailureArrayTemp(0, 0)
                    TempMax(i) = BoundaryCheckFailureArrayTemp(0, 1)
                    PressureTemp(i) = BoundaryCheckFailureArrayTemp(5, 1)
                    'Temperature difference calculation (i.e, compare the maximum temperature of the region to the pressure-calcualted temperature (@ the appropriate pressure) i.e is the calculated pressure within the 'bubble' region'
                    DeltaGValues(i) = TempMax(i) - PressureTemp(i)
                    ' Only the upper pressure's result is kept as the candidate array.
                    If i = 1 And i <> 0 Then
                        BoundaryCheckFailureArray = BoundaryCheckFailureArrayTemp
                    End If
                End If
            Next

            ' The lower pressure is still above the region, so the bracket moves down: the upper
            ' end takes the lower's values and the lower drops by 10 kPa, or halves once at or
            ' below 20 kPa. From 100 kPa: 90, 80, … 20, 10, 5, … down to 78.125 Pa, which trips
            ' the 100 Pa abort.
            If PressureTemp(0) > TempMax(0) Then 'Pressure is below the bounds of the temperature, and should be increased, Pressure-Temperature line is above the L/V line, increase pressure

                UpdateValue(0) = True
                UpdateValue(1) = False
                TempPressure(1) = TempPressure(0)
                ArrayValue(1) = ArrayValue(0)
                TempMax(1) = TempMax(0)
                PressureTemp(1) = PressureTemp(0)
                DeltaGValues(1) = DeltaGValues(0)
                If TempPressure(0) <= 20000 Then
                    TempPressure(0) /= 2
                Else
                    TempPressure(0) -= 10000
                End If
            ElseIf PressureTemp(1) < TempMax(1) Then 'Pressure-Temperature line is below the L/V line, decrease pressure
                UpdateValue(0) = False
                UpdateValue(1) = True
                TempPressure(0) = TempPressure(1)
                ArrayValue(0) = ArrayValue(1)
                TempMax(0) = TempMax(1)
                PressureTemp(0) = PressureTemp(1)
                DeltaGValues(0) = DeltaGValues(1)
                TempPressure(1) += 2000000 '20 bar increments
            Else
                UpdateValue(0) = False
                UpdateValue(1) = False
                'Requires initialization of third factor
                TempPressure(2) = (TempPressure(0) + TempPressure(1)) / 2
                'Pressure used to find maximum temperature (for the given pressure) is found using the bisection method
                Dim BoundaryCheckFailureArrayTemp As String(,) = SolidRegionFinder_GibbsEnergyMinimisation(params, TempPressure(2), z1, False, True)
                ArrayValue(2) = BoundaryCheckFailureArrayTemp(0, 0)
                TempMax(2) = BoundaryCheckFailureArrayTemp(0, 1)
                PressureTemp(2) = BoundaryCheckFailureArrayTemp(5, 1)
                DeltaGValues(2) = TempMax(2) - PressureTemp(2)
                ' The midpoint replaces whichever end shares its side, so the bracket keeps the
                ' crossing. Its array is kept only when it becomes the upper end.
                If PressureTemp(2) >= TempMax(2) Then
                    'Store good data in index 1 (upper bound)
                    TempPressure(1) = TempPressure(2)
                    ArrayValue(1) = ArrayValue(2)
                    TempMax(1) = TempMax(2)
                    PressureTemp(1) = PressureTemp(2)
                    DeltaGValues(1) = DeltaGValues(2)
                    'For pressures above the transition, the bubble point temperature is stored.
                    'BoundaryCheckFailureArray contains the solution for this pressure, hence its still being looked into.

                    BoundaryCheckFailureArray = BoundaryCheckFailureArrayTemp

                ElseIf PressureTemp(2) < TempMax(2) Then
                    'Store good data in index 0 (lower bound_
                    TempPressure(0) = TempPressure(2)
                    ArrayValue(0) = ArrayValue(2)
                    TempMax(0) = TempMax(2)
                    PressureTemp(0) = PressureTemp(2)
                    DeltaGValues(0) = DeltaGValues(2)
                End If
            End If

            ' Resolution is in Pa. Example: a 4.9 MPa bracket with Resolution 1000 needs 13
            ' halvings, since the width after 12 is about 1196 and after 13 about 598.
            If Abs(TempPressure(1) - TempPressure(0)) < Resolution1 Then
                Completion = True
            Else
                countforboundaryformulti += 1
            End If
            ' The lower pressure has left 100 Pa to 100 MPa, so both ends are set to the -2
            ' sentinel, which stops the loop and selects the fallback below.
            If TempPressure(0) <= 100 Or TempPressure(0) > 100000000 Then
                TempPressure(0) = -2
                TempPressure(1) = -2
                Completion = True
            End If
        End While

        If TempPressure(1) > 0 Then
            ' Solved again with a final argument of False at the upper pressure. When
            ' FindSLEOnlyAboveBubblePointPressure is off, it is solved again at the lower
            ' pressure, which replaces that result.
            BoundaryCheckFailureArray = SolidRegionFinder_GibbsEnergyMinimisation(params, TempPressure(1), z1, False, False)
            If TempPressure(1) > 0 And Not params.FindSLEOnlyAboveBubblePointPressure Then
                BoundaryCheckFailureArray = SolidRegionFinder_GibbsEnergyMinimisation(params, TempPressure(0), z1, False, False)
            End If
        End If
        ' The reported pressure matches the pressure just solved: the lower end unless SLE is
        ' limited to above the bubble point.
        If Not params.FindSLEOnlyAboveBubblePointPressure Then
            BoundaryCheckFailureArray(4, 2) = (CStr(TempPressure(0)))
        Else
            BoundaryCheckFailureArray(4, 2) = (CStr(TempPressure(1)))
        End If
        If TempPressure(0) < 0 Or Completion = False Then
            ' The -2 sentinel falls back to 100 Pa, and that pressure is written into (4,2). The
            ' other path solves at 101325 Pa and writes -3 as a marker.
            If TempPressure(0) = -2 Then
                TempPressure(0) = 100
            Else
                TempPressure(0) = 101325
            End If
            BoundaryCheckFailureArray = SolidRegionFinder_GibbsEnergyMinimisation(params, TempPressure(0), z1, False, False)
            If TempPressure(0) = 100 Then
                BoundaryCheckFailureArray(4, 2) = (CStr(TempPressure(0)))
            Else
                BoundaryCheckFailureArray(4, 2) = (CStr(-3))
            End If
        End If

        Return BoundaryCheckFailureArray

    End Function

    Public Sub InitializeModels()
    End Sub

End Module
