Partial Public Module SolidCalculations

#Region "DSC Thermograms"

    ''' <summary>
    ''' Brackets the transition between the temperature bounds xLower and xUpper by bisection. Each
    ''' probe temperature is turned into an overall composition and passed to the
    ''' Gibbs-energy-minimising solid-region finder. The half of the bracket whose ends disagree
    ''' about reaching "to SLE" is kept. Every probe is appended to growing per-probe arrays, which
    ''' are finally written into a string table ordered by probe temperature.
    ''' </summary>
    Public Function LocateSLETransition(ByRef params As CalculationData.CalculationParameters, Pressure As Double, SelectedComponent As String, xUpper As Double,
             xLower As Double, TUpper As Double, TLower As Double, UpperPhaseType As String, xMixture() As Double, Resolution As Double)

        'Calculates the lower temperature phase boundary of solid-involving phase equilibrium
        Dim xout(,) As String
        ' Two leading columns, then four PhaseOut rows of four fields each (columns 2 to 17), then
        ' NComps+1 mole fractions from column 18 and NComps+1 mass fractions after them. For
        ' NComps = 2 this gives 23: mole columns 18 to 20 and mass columns 21 to 23.
        Dim NColumns As Integer = 18 + params.NComps + params.NComps + 1

        ' Resolution is the tolerance on the gap between the boundary temperatures the finder
        ' reports at the two bracket ends.
        Dim Ptol As Double = Resolution

        Dim P As Double = Pressure
        Dim yi() As Double
        Dim ycomps() As Double

        Dim i As Integer
        ' Starts at -1 so the first recorded probe gets column 0; k ends as the index of the last
        ' record.
        Dim k As Integer = -1
        Dim ExpectedPhases(2) As String
        ExpectedPhases(0) = "VAP"
        ExpectedPhases(1) = "LIQ"
        ExpectedPhases(2) = "SOL"
        Dim PhaseOut(,) As String
        ' The probe index sits in the last dimension because ReDim Preserve can only resize the
        ' last dimension of a multidimensional array.
        Dim Boundaries(3, 1) As Double 'Summary Output
        Dim Phases(3, 1) As String 'Summary Output
        Dim PhaseNames(3, 1) As String 'Summary Output
        Dim YPhases(3, 1) As Double 'Summary Output
        Dim XPhases(3, 1) As Double 'Summary Output
        Dim TemperatureRecord(1) As Double
        Dim MoleFractions(params.Listed_NComps, 1) As Double
        Dim MassFractions(params.Listed_NComps, 1) As Double

        Dim Iterations As Integer = 0
        Dim SolutionType As String = "Bisection"
        Dim Methods As Integer
        ' Slot 0 is the lower bracket end, slot 1 the upper end and slot 2 the midpoint probe;
        ' each holds the boundary temperature reported by the finder, not the probe temperature.
        Dim TGuess(3) As Double 'Upper Limit Temperature
        Dim TGuessName(3) As String
        Dim MF(3) As Double
        ' Probe temperatures in the same slot order as TGuess: 0 lower, 1 upper, 2 midpoint.
        Dim TemperatureBounds(3) As Double
        Dim BoundaryNamesGuess(3) As String
        ' Marks a bracket end for re-evaluation; it is reset to False after every bisection step,
        ' so the ends are only evaluated when Iterations is 0.
        Dim DerminingCriterion(3) As Boolean
        Dim TSelected, SLESelectedT As Double
        Dim dGS_dT As Double

        Dim ApproachFromUpper As Boolean
        Dim ApproachFromLower As Boolean
        Dim ConvergenceAchieved As Boolean

        'Initialise
        For i = 0 To 1

            ' Slot 0 is seeded from the lower inputs and slot 1 from the upper inputs, with the
            ' upper end tagged by SelectedComponent.
            DerminingCriterion(i) = False
            If i = 0 Then
                TGuess(i) = TLower
                TemperatureBounds(i) = xLower
                TGuessName(i) = "Irrelevant"
            ElseIf i = 1 Then
                TGuess(i) = TUpper
                TemperatureBounds(i) = xUpper
                TGuessName(i) = SelectedComponent
            End If

        Next

        ' The lower end is assumed to carry the opposite label to the upper end. Both labels are
        ' overwritten as soon as the first pass evaluates the ends.
        If UpperPhaseType = "to SLE" Then
            BoundaryNamesGuess(1) = UpperPhaseType
            BoundaryNamesGuess(0) = "SVE or SLVE"
        ElseIf UpperPhaseType <> "to SLE" Then
            BoundaryNamesGuess(1) = UpperPhaseType
            BoundaryNamesGuess(0) = "to SLE"
        End If

        ApproachFromUpper = False
        ApproachFromLower = False

        ConvergenceAchieved = False

        'Start Iterations
        While ConvergenceAchieved = False

            'Identify if Bisection or Newton Solution is Used
            If SolutionType = "Bisection" Then
                ' Methods = 1 limits the loop below to the two bracket ends, slots 0 and 1.
                Methods = 1
            ElseIf SolutionType = "Newton Raphson" Then
                Methods = 2
                Dim DeltaT As Double
                DeltaT = (TemperatureBounds(2) / 1000)
                If DeltaT < 10 ^ -10 Then DeltaT = 10 ^ -10
                TemperatureBounds(0) = TemperatureBounds(2) - DeltaT
                TemperatureBounds(1) = TemperatureBounds(2) + DeltaT

            End If

            ' On the first pass (Iterations = 0) both bracket ends are evaluated and recorded. On
            ' later passes DerminingCriterion is False, so this loop does nothing and only the
            ' midpoint probe runs.
            For i = 0 To Methods

                If DerminingCriterion(i) Or Iterations = 0 Then

                    ' The finder receives pressure and composition but no temperature, so the
                    ' probe temperature reaches it only through the composition built here.
                    yi = OverallCompositionCalculator(params, TemperatureBounds(i), SelectedComponent, xMixture)

                    ycomps = PhysicalUnits.ConvertComposition(yi, params.MWi, PhysicalUnits.PhysicalUnitType.MolarComposition,
                                                PhysicalUnits.PhysicalUnitType.MassComposition)

                    ' A single component always passes False as the third argument, while mixtures
                    ' use the shared CalculationData.LocateMeltingTemperatureOnly_MCMixtures
                    ' setting.
                    If params.NComps <= 1 Then

                        PhaseOut = SolidRegionFinder_GibbsEnergyMinimisation(params, P, yi, False, False)

                    Else

                        PhaseOut = SolidRegionFinder_GibbsEnergyMinimisation(params, P, yi, CalculationData.LocateMeltingTemperatureOnly_MCMixtures, False)

                    End If


                    ' Row 0 of PhaseOut supplies the boundary name, boundary temperature and phase
                    ' name that decide bracketing and convergence; rows 0 to 3 are archived below.
                    BoundaryNamesGuess(i) = PhaseOut(0, 0)
                    TGuess(i) = PhaseOut(0, 1)
                    TGuessName(i) = PhaseOut(0, 2)

                    If SolutionType = "Bisection" Then

                        ' Grows every per-probe array by one column before writing, so records are
                        ' kept in evaluation order.
                        k = k + 1
                        ReDim Preserve PhaseNames(3, k)
                        ReDim Preserve Boundaries(3, k)
                        ReDim Preserve Phases(3, k)
                        ReDim Preserve YPhases(3, k)
                        ReDim Preserve XPhases(3, k)
                        ReDim Preserve TemperatureRecord(k)
                        ReDim Preserve MoleFractions(params.Listed_NComps, k)

                        ' Copies four rows by five fields of PhaseOut; TemperatureRecord(k) gets
                        ' the same value on each pass of this loop.
                        For j = 0 To 3

                            PhaseNames(j, k) = PhaseOut(j, 0)
                            Boundaries(j, k) = PhaseOut(j, 1)
                            Phases(j, k) = PhaseOut(j, 2)
                            YPhases(j, k) = PhaseOut(j, 3)
                            XPhases(j, k) = PhaseOut(j, 4)
                            TemperatureRecord(k) = TemperatureBounds(i)

                        Next

                        ' Runs from 0 to NComps, so yi and ycomps need at least NComps+1 entries
                        ' and Listed_NComps must be at least NComps.
                        For j = 0 To params.NComps
                            MoleFractions(j, k) = yi(j)
                            MassFractions(j, k) = ycomps(j)
                        Next

                    End If

                End If

            Next

            'Reselect Bounds if Equilibrium not yet achieved
            If Not ConvergenceAchieved Then

                If SolutionType = "Bisection" Then

                    ' Midpoint of the current bracket; for example, bounds of 250 and 300 give a
                    ' probe at 275.
                    TemperatureBounds(2) = (TemperatureBounds(0) + TemperatureBounds(1)) / 2
                    yi = OverallCompositionCalculator(params, TemperatureBounds(2), SelectedComponent, xMixture)

                    ycomps = PhysicalUnits.ConvertComposition(yi, params.MWi, PhysicalUnits.PhysicalUnitType.MolarComposition,
                                                PhysicalUnits.PhysicalUnitType.MassComposition)

                    If params.NComps <= 1 Then

                        PhaseOut = SolidRegionFinder_GibbsEnergyMinimisation(params, P, yi, False, False)

                    Else

                        PhaseOut = SolidRegionFinder_GibbsEnergyMinimisation(params, P, yi, CalculationData.LocateMeltingTemperatureOnly_MCMixtures, False)

                    End If

                    BoundaryNamesGuess(2) = PhaseOut(0, 0)
                    TGuess(2) = PhaseOut(0, 1)
                    TGuessName(2) = PhaseOut(0, 2)

                    'Minimise Calculation by Increasing Output Array Index
                    k = k + 1
                    ' The midpoint probe is recorded even after the bracket has converged, so the
                    ' table holds every temperature that was evaluated.
                    ReDim Preserve PhaseNames(3, k)
                    ReDim Preserve Boundaries(3, k)
                    ReDim Preserve Phases(3, k)
                    ReDim Preserve YPhases(3, k)
                    ReDim Preserve XPhases(3, k)
                    ReDim Preserve TemperatureRecord(k)
                    ReDim Preserve MoleFractions(params.Listed_NComps, k)
                    ReDim Preserve MassFractions(params.Listed_NComps, k)

                    For j = 0 To 3

                        PhaseNames(j, k) = PhaseOut(j, 0)
                        Boundaries(j, k) = PhaseOut(j, 1)
                        Phases(j, k) = PhaseOut(j, 2)
                        YPhases(j, k) = PhaseOut(j, 3)
                        XPhases(j, k) = PhaseOut(j, 4)
                        TemperatureRecord(k) = TemperatureBounds(2)

                    Next

                    For j = 0 To params.NComps
                        MoleFractions(j, k) = yi(j)
                        MassFractions(j, k) = ycomps(j)
                    Next

                    DerminingCriterion(0) = False
                    DerminingCriterion(1) = False

                    ' Contains matches any substring, so any boundary name that includes "to SLE"
                    ' counts. With UpperPhaseType "to SLE", bounds 250 and 300 and a probe at 275
                    ' returning "SVE or SLVE", the probe acts like the lower end and the bracket
                    ' becomes 275 to 300; a probe returning "to SLE" would make it 250 to 275.
                    If (UpperPhaseType = "to SLE" And Not BoundaryNamesGuess(2).Contains("to SLE")) Or
                       (UpperPhaseType <> "to SLE" And BoundaryNamesGuess(2).Contains("to SLE")) Then

                        TemperatureBounds(0) = TemperatureBounds(2)
                        TGuess(0) = TGuess(2)
                        MF(0) = MF(2)
                        BoundaryNamesGuess(0) = BoundaryNamesGuess(2)

                    ElseIf (UpperPhaseType = "to SLE" And BoundaryNamesGuess(2).Contains("to SLE")) Or
                           (UpperPhaseType <> "to SLE" And Not BoundaryNamesGuess(2).Contains("to SLE")) Then

                        TemperatureBounds(1) = TemperatureBounds(2)
                        TGuess(1) = TGuess(2)
                        MF(1) = MF(2)
                        BoundaryNamesGuess(1) = BoundaryNamesGuess(2)

                    End If

                ElseIf SolutionType = "Newton Raphson" Then

                    TemperatureBounds(3) = TemperatureBounds(2) - MF(2) / dGS_dT 'Newton Raphson Method

                    'Check Bounds are Consistent with Physical Reality
                    If TemperatureBounds(3) < xLower Then

                        TemperatureBounds(3) = xLower
                        If ApproachFromLower Then
                            SolutionType = "Bisection Method"
                            TemperatureBounds(0) = xLower
                            TemperatureBounds(1) = xUpper
                        End If
                        ApproachFromLower = True

                    ElseIf TemperatureBounds(3) > xUpper Then

                        TemperatureBounds(3) = xUpper
                        If ApproachFromUpper Then
                            SolutionType = "Bisection Method"
                            TemperatureBounds(0) = xLower
                            TemperatureBounds(1) = xUpper
                        End If
                        ApproachFromUpper = True

                    End If

                    If Math.Abs(1 - TemperatureBounds(3) / TemperatureBounds(2)) < 10 ^ -5 And System.Math.Abs(MF(2)) > Ptol Then
                        ConvergenceAchieved = True
                    End If

                    TemperatureBounds(2) = TemperatureBounds(3)

                End If

            End If

            ' Convergence achieved?
            If (Math.Abs(TGuess(0) - TGuess(1)) < Ptol And SolutionType = "Bisection") Or
               (SolutionType = "Newton Raphson" And Math.Abs(MF(2)) < Ptol) Or Iterations > 20 Or
               Math.Abs(TemperatureBounds(0) - TemperatureBounds(1)) < 10 ^ -4 Then

                ' Stops when the boundary temperatures at both ends agree within Ptol, when the
                ' bracket narrows below 1e-4, or once Iterations passes 20. That caps the run at
                ' 22 midpoint probes after the two end evaluations.
                ConvergenceAchieved = True

                ' TSelected is the midpoint of the final probe bracket, while SLESelectedT
                ' averages the boundary temperatures the finder reported at its two ends.
                TSelected = (TemperatureBounds(0) + TemperatureBounds(1)) / 2

                SLESelectedT = (TGuess(0) + TGuess(1)) / 2

            Else
                Iterations = Iterations + 1
            End If

        End While

        'Sort Phase Guess Array and assign phases accordingly
        Dim jmax As Integer = k
        ' Copy of the probe temperatures that is sorted ascending, so the rows can be written in
        ' temperature order rather than evaluation order.
        Dim TSort(jmax)
        For k = 0 To jmax

            TSort(k) = TemperatureRecord(k)

        Next

        Array.Sort(TSort) 'Ascending

        ' Row 0 holds the summary; the rows after it hold probe records.
        ReDim xout(jmax + 1, NColumns)

        xout(0, 0) = TSelected
        xout(0, 1) = SLESelectedT

        ' Row j takes the record at position j - 1 of the ascending sort.
        For j = 1 To jmax + 1

            k = 0

            ' Exact equality is reliable here because TSort values are copied from
            ' TemperatureRecord. If two probes share a temperature, the first matching record is
            ' found each time.
            While TSort(j - 1) <> TemperatureRecord(k) 'Identify Index k of TSort index j

                k = k + 1

            End While

            xout(j, 0) = TemperatureRecord(k)
            xout(j, 1) = Phases(0, k)

            For i = 0 To 3

                ' Each PhaseOut row i fills a block of four columns starting at 2 + 4i: boundary,
                ' boundary name, Y value, X value. For example, i = 3 fills columns 14 to 17.
                xout(j, 2 + i * 4 + 0) = Boundaries(i, k)
                xout(j, 2 + i * 4 + 1) = PhaseNames(i, k)
                xout(j, 2 + i * 4 + 2) = YPhases(i, k)
                xout(j, 2 + i * 4 + 3) = XPhases(i, k)

            Next

            For i = 0 To params.NComps
                ' Mole fraction i goes to column 18 + i and the matching mass fraction to column
                ' 19 + NComps + i, directly after the mole block.
                xout(j, 18 + i) = MoleFractions(i, k)
                xout(j, 18 + params.NComps + 1 + i) = MassFractions(i, k)
            Next

        Next

        Return xout

    End Function

    ''' <summary>
    ''' If a eutectic transition is present between the two defined bounds, the temperature and the equilibrium phases are retrieved
    ''' </summary>
    ''' <param name="xUpper">Maximum Temptature Bound</param>
    ''' <param name="xLower">Minimum Temperature Bound</param>
    Public Function LocateEutecticPoint(ByRef params As CalculationData.CalculationParameters, SelectedComponent As String, xUpper As Double,
             xLower As Double, TUpper As Double, TLower As Double, xMixture() As Double, Resolution As Double)

        'Calculates the lower temperature phase boundary of solid-involving phase equilibrium
        Dim xout(,) As String
        ' Same column layout as LocateSLETransition: 18 fixed columns followed by the mole and
        ' mass fraction blocks.
        Dim NColumns As Integer = 18 + params.NComps + params.NComps + 1

        Dim Ptol As Double = Resolution

        ' Pressure is read from params.Eutectic_P rather than passed in.
        Dim P As Double = params.Eutectic_P
        Dim yi() As Double
        Dim ycomps() As Double

        Dim i As Integer
        Dim k As Integer = -1
        Dim ExpectedPhases(2) As String
        ExpectedPhases(0) = "VAP"
        ExpectedPhases(1) = "LIQ"
        ExpectedPhases(2) = "SOL"
        Dim PhaseOut(,) As String
        Dim Boundaries(3, 1) As Double 'Summary Output
        Dim Phases(3, 1) As String 'Summary Output
        Dim PhaseNames(3, 1) As String 'Summary Output
        Dim YPhases(3, 1) As Double 'Summary Output
        Dim XPhases(3, 1) As Double 'Summary Output
        Dim TemperatureRecord(1) As Double
        Dim MoleFractions(params.Listed_NComps, 1) As Double
        Dim MassFractions(params.Listed_NComps, 1) As Double

        Dim Iterations As Integer = 0
        Dim SolutionType As String = "Bisection"
        Dim Methods As Integer
        Dim TGuess(3) As Double 'Upper Limit Temperature
        Dim TGuessName(3) As String
        Dim MF(3) As Double
        Dim TemperatureBounds(3) As Double
        Dim BoundaryNamesGuess(3) As String
        Dim DerminingCriterion(3) As Boolean
        Dim TEutectic, TGMin As Double
        Dim dGS_dT As Double

        Dim ApproachFromUpper As Boolean
        Dim ApproachFromLower As Boolean
        Dim ConvergenceAchieved As Boolean

        'Initialise
        For i = 0 To 1

            DerminingCriterion(i) = False
            If i = 0 Then
                TGuess(i) = TLower
                TemperatureBounds(i) = xLower
                TGuessName(i) = "Irrelevant"
            ElseIf i = 1 Then
                TGuess(i) = TUpper
                TemperatureBounds(i) = xUpper
                TGuessName(i) = SelectedComponent
            End If

        Next

        ApproachFromUpper = False
        ApproachFromLower = False

        ConvergenceAchieved = False

        'Start Iterations
        While ConvergenceAchieved = False

            'Identify if Bisection or Newton Solution is Used
            If SolutionType = "Bisection" Then
                Methods = 1
            ElseIf SolutionType = "Newton Raphson" Then
                Methods = 2
                Dim DeltaT As Double
                DeltaT = (TemperatureBounds(2) / 1000)
                If DeltaT < 10 ^ -10 Then DeltaT = 10 ^ -10
                TemperatureBounds(0) = TemperatureBounds(2) - DeltaT
                TemperatureBounds(1) = TemperatureBounds(2) + DeltaT

            End If

            ' As in LocateSLETransition, this loop only evaluates the two bracket ends, and only
            ' on the first pass.
            For i = 0 To Methods

                If DerminingCriterion(i) Or Iterations = 0 Then

                    yi = OverallCompositionCalculator(params, TemperatureBounds(i), SelectedComponent, xMixture)

                    ' Sets the active-component arrays in params for this composition and drops
                    ' zero entries from yi, so NComps and MWi match the shortened vector. The
                    ' midpoint probes repeat this step.
                    params.PopulateActiveComponentArrays_SpecificComposition(yi)
                    yi = UtilityFunctions.RemoveZeroEmpty_Double(yi)

                    ycomps = PhysicalUnits.ConvertComposition(yi, params.MWi, PhysicalUnits.PhysicalUnitType.MolarComposition,
                                                PhysicalUnits.PhysicalUnitType.MassComposition)

                    If params.NComps <= 1 Then

                        PhaseOut = SolidRegionFinder_GibbsEnergyMinimisation(params, P, yi, False, False)

                    Else

                        PhaseOut = SolidRegionFinder_GibbsEnergyMinimisation(params, P, yi, CalculationData.LocateMeltingTemperatureOnly_MCMixtures, False)

                    End If


                    BoundaryNamesGuess(i) = PhaseOut(0, 0)
                    TGuess(i) = PhaseOut(0, 1)
                    TGuessName(i) = PhaseOut(0, 2)

                    ' End records are archived exactly as in LocateSLETransition, including the
                    ' mass fractions.
                    If SolutionType = "Bisection" Then

                        k = k + 1
                        ReDim Preserve PhaseNames(3, k)
                        ReDim Preserve Boundaries(3, k)
                        ReDim Preserve Phases(3, k)
                        ReDim Preserve YPhases(3, k)
                        ReDim Preserve XPhases(3, k)
                        ReDim Preserve TemperatureRecord(k)
                        ReDim Preserve MoleFractions(params.Listed_NComps, k)
                        ReDim Preserve MassFractions(params.Listed_NComps, k)

                        For j = 0 To 3

                            PhaseNames(j, k) = PhaseOut(j, 0)
                            Boundaries(j, k) = PhaseOut(j, 1)
                            Phases(j, k) = PhaseOut(j, 2)
                            YPhases(j, k) = PhaseOut(j, 3)
                            XPhases(j, k) = PhaseOut(j, 4)
                            TemperatureRecord(k) = TemperatureBounds(i)

                        Next

                        For j = 0 To params.NComps
                            MoleFractions(j, k) = yi(j)
                            MassFractions(j, k) = ycomps(j)
                        Next

                    End If

                End If

            Next

            'Reselect Bounds if Equilibrium not yet achieved
            If Not ConvergenceAchieved Then

                If SolutionType = "Bisection" Then

                    ' Midpoint of the current bracket, evaluated at the fixed eutectic pressure.
                    TemperatureBounds(2) = (TemperatureBounds(0) + TemperatureBounds(1)) / 2
                    yi = OverallCompositionCalculator(params, TemperatureBounds(2), SelectedComponent, xMixture)
                    params.PopulateActiveComponentArrays_SpecificComposition(yi)
                    yi = UtilityFunctions.RemoveZeroEmpty_Double(yi)

                    ycomps = PhysicalUnits.ConvertComposition(yi, params.MWi, PhysicalUnits.PhysicalUnitType.MolarComposition,
                                                PhysicalUnits.PhysicalUnitType.MassComposition)

                    If params.NComps <= 1 Then

                        PhaseOut = SolidRegionFinder_GibbsEnergyMinimisation(params, P, yi, False, False)

                    Else

                        PhaseOut = SolidRegionFinder_GibbsEnergyMinimisation(params, P, yi, CalculationData.LocateMeltingTemperatureOnly_MCMixtures, False)

                    End If

                    BoundaryNamesGuess(2) = PhaseOut(0, 0)
                    TGuess(2) = PhaseOut(0, 1)
                    TGuessName(2) = PhaseOut(0, 2)

                    'Minimise Calculation by Increasing Output Array Index
                    k = k + 1
                    ' Grows every per-probe array, including MassFractions, by one column for the
                    ' midpoint record.
                    ReDim Preserve PhaseNames(3, k)
                    ReDim Preserve Boundaries(3, k)
                    ReDim Preserve Phases(3, k)
                    ReDim Preserve YPhases(3, k)
                    ReDim Preserve XPhases(3, k)
                    ReDim Preserve TemperatureRecord(k)
                    ReDim Preserve MoleFractions(params.Listed_NComps, k)
                    ReDim Preserve MassFractions(params.Listed_NComps, k)

                    For j = 0 To 3

                        PhaseNames(j, k) = PhaseOut(j, 0)
                        Boundaries(j, k) = PhaseOut(j, 1)
                        Phases(j, k) = PhaseOut(j, 2)
                        YPhases(j, k) = PhaseOut(j, 3)
                        XPhases(j, k) = PhaseOut(j, 4)
                        TemperatureRecord(k) = TemperatureBounds(2)

                    Next

                    For j = 0 To params.NComps
                        MoleFractions(j, k) = yi(j)
                        MassFractions(j, k) = ycomps(j)
                    Next

                    DerminingCriterion(0) = False
                    DerminingCriterion(1) = False

                    ' The bracket is steered by the phase name in row 0 rather than the boundary
                    ' name. With bounds 200 and 260 and a probe at 230 whose phase name equals
                    ' SelectedComponent, the upper end moves and the bracket becomes 200 to 230;
                    ' any other name moves the lower end instead.
                    If (TGuessName(2) <> SelectedComponent) Then

                        TemperatureBounds(0) = TemperatureBounds(2)
                        TGuess(0) = TGuess(2)
                        MF(0) = MF(2)
                        BoundaryNamesGuess(0) = BoundaryNamesGuess(2)

                    ElseIf (TGuessName(2) = SelectedComponent) Then

                        TemperatureBounds(1) = TemperatureBounds(2)
                        TGuess(1) = TGuess(2)
                        MF(1) = MF(2)
                        BoundaryNamesGuess(1) = BoundaryNamesGuess(2)

                    End If

                ElseIf SolutionType = "Newton Raphson" Then

                    TemperatureBounds(3) = TemperatureBounds(2) - MF(2) / dGS_dT 'Newton Rhapson Method

                    'Check Bounds are Consistent with Physical Reality
                    If TemperatureBounds(3) < xLower Then

                        TemperatureBounds(3) = xLower
                        If ApproachFromLower Then
                            SolutionType = "Bisection Method"
                            TemperatureBounds(0) = xLower
                            TemperatureBounds(1) = xUpper
                        End If
                        ApproachFromLower = True

                    ElseIf TemperatureBounds(3) > xUpper Then

                        TemperatureBounds(3) = xUpper
                        If ApproachFromUpper Then
                            SolutionType = "Bisection Method"
                            TemperatureBounds(0) = xLower
                            TemperatureBounds(1) = xUpper
                        End If
                        ApproachFromUpper = True

                    End If

                    If Math.Abs(1 - TemperatureBounds(3) / TemperatureBounds(2)) < 10 ^ -5 And System.Math.Abs(MF(2)) > Ptol Then
                        ConvergenceAchieved = True
                    End If

                    TemperatureBounds(2) = TemperatureBounds(3)

                End If

            End If

            ' Convergence achieved?
            If (Math.Abs(TGuess(0) - TGuess(1)) < Ptol And SolutionType = "Bisection") Or
               (SolutionType = "Newton Raphson" And Math.Abs(MF(2)) < Ptol) Or
               Math.Abs(TemperatureBounds(0) - TemperatureBounds(1)) < 10 ^ -10 Or
               (Iterations > 0 And Math.Abs(TemperatureBounds(1) / TemperatureBounds(0) - 1) < 10 ^ -2 And TemperatureBounds(1) < 10 ^ -3) Or
               (Math.Abs(TemperatureBounds(1) / TemperatureBounds(0) - 1) < 10 ^ -6 And TemperatureBounds(1) >= 10 ^ -3) Then

                ' Besides the Ptol test on the end boundary temperatures, stopping also happens
                ' when the bracket is narrower than 1e-10, or its relative width is under 1% with
                ' an upper bound below 1e-3, or under 1e-6 otherwise. For example, bounds 250.0001
                ' and 250.0002 give a ratio of about 4e-7 and stop. There is no iteration cap
                ' here.
                ConvergenceAchieved = True

                ' The start value only has to exceed any reported boundary temperature so the loop
                ' picks the smaller of TGuess(0) and TGuess(1).
                TGMin = 1 * 10 ^ 10

                For i = 0 To 1
                    If TGMin > TGuess(i) Then TGMin = TGuess(i)
                Next

                ' TEutectic is the bracket end whose reported boundary temperature is lower, and a
                ' tie goes to the upper end. For example, TGuess values of 240 at slot 0 and 238
                ' at slot 1 give TGMin = 238 and TEutectic = TemperatureBounds(1).
                If TGuess(1) = TGMin Then
                    TEutectic = TemperatureBounds(1)
                Else
                    TEutectic = TemperatureBounds(0)
                End If

            Else
                Iterations = Iterations + 1
            End If

        End While

        'Sort Phase Guess Array and assign phases accordingly
        Dim jmax As Integer = k
        Dim TSort(jmax)
        For k = 0 To jmax

            TSort(k) = TemperatureRecord(k)

        Next

        Array.Sort(TSort) 'Ascending

        ReDim xout(jmax + 1, NColumns)

        ' Row 0 holds the chosen bracket end and the lowest boundary temperature found at the two
        ' ends.
        xout(0, 0) = TEutectic
        xout(0, 1) = TGMin

        ' Rows are filled from the sorted probe temperatures with the same search and column
        ' layout as LocateSLETransition.
        For j = 1 To jmax + 1

            k = 0

            While TSort(j - 1) <> TemperatureRecord(k) 'Identify Index k of TSort index j

                k = k + 1

            End While

            xout(j, 0) = TemperatureRecord(k)
            xout(j, 1) = Phases(0, k)

            For i = 0 To 3

                xout(j, 2 + i * 4 + 0) = Boundaries(i, k)
                xout(j, 2 + i * 4 + 1) = PhaseNames(i, k)
                xout(j, 2 + i * 4 + 2) = YPhases(i, k)
                xout(j, 2 + i * 4 + 3) = XPhases(i, k)

            Next

            For i = 0 To params.NComps
                xout(j, 18 + i) = MoleFractions(i, k)
                xout(j, 18 + params.NComps + 1 + i) = MassFractions(i, k)
            Next

        Next

        Dim LastIndex As Integer = jmax
        Do Until xout(LastIndex, 1) <> SelectedComponent Or LastIndex = 0
            LastIndex = LastIndex - 1
        Loop

        Return xout

    End Function

#End Region

End Module
