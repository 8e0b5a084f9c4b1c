Imports System.Math
Imports ThermoFAST_Library_VB.CalculationData
Imports ThermoFAST_Library_VB.EquilibriumCalculations
Imports ThermoFAST_Library_VB.SolidCalculations
Imports ThermoFAST_Library_VB.UtilityFunctions
Partial Public Module SolidCalculations

#Region "Thermodynamic Model Definitions"
#End Region

#Region "Phase Diagram Calculations"

#Region "GeneratePhaseDiagram"

    ''' <summary>
    ''' Returns a String array indexed (pressure point, phase slot, field). It has Nuser+1 pressure
    ''' rows, nine slots 0..8 and five fields: scaled grid pressure, then the finder's pressure,
    ''' details, upper limit and x columns. The progress counters in params are reset here and grow
    ''' by 100 per pressure point, so a caller polling them can follow the sweep.
    ''' </summary>
    Public Function SolidPhaseDiagram(ByRef params As CalculationParameters, z#(), Pmax#, Pmin#, Nuser%)
        Dim Cc As Integer = Nuser
        params.SolidPDPoints_Total = (Cc + 1) * 100
        params.SolidPDPoints_Completed = 0
        Dim Temp(,) As String, x As Double, PhaseOutput As String, PhaseDetails As String, Pressure#, UpperLimit#
        Dim PhaseNum As Integer, SaturationPoints(,,) As String = New String(Cc, 8, 4) {}
        Dim PressureArray#() = New Double(Cc) {}, PStart# = Pmin, PEnd# = Pmax

        For i = 0 To Cc
            ' The grid is evenly spaced and includes both ends. Pmin=1e6, Pmax=5e6, Nuser=4 gives
            ' 1e6, 2e6, 3e6, 4e6 and 5e6, so there are Nuser+1 points.
            PressureArray(i) = PStart + (PEnd - PStart) * i / Cc
        Next

        ' params is filled from the full vector, zeros included, before the zeros are stripped.
        ' The finder then receives only the nonzero entries, so these two calls must stay in this
        ' order.
        params.PopulateActiveComponentArrays_SpecificComposition(z)
        z = RemoveZeroEmpty_Double(z)


        'Below we use a self-developed no-variables approach, using Gibbs Energy minimisation to check all substance states
        For Count = 0 To Cc

            ' Only rows 0 to 4 of the finder's table are read below. Its columns are phase label,
            ' pressure, details, upper limit and x; the String cells are converted implicitly to
            ' Double here and back to String when stored.
            Temp = SolidRegionFinder_GibbsEnergyMinimisation(params, PressureArray(Count), z, False, False) 'This one has to work
            '=========================================================================================================
            '========================================= Temperature Drops =============================================
            '=========================================================================================================
            For i = 0 To 4
                PhaseOutput = Temp(i, 0)
                Pressure = Temp(i, 1)
                PhaseDetails = Temp(i, 2)
                UpperLimit = Temp(i, 3)
                x = Temp(i, 4)

                ' -1 marks a label that matches no slot, and rows with that label are not stored.
                PhaseNum = -1
                'Identify phase type
                If PhaseOutput <> Nothing Then
                    If PhaseOutput.Contains(" to SVE") Then PhaseNum = 0
                    If PhaseOutput.Contains(" to SLV") Then PhaseNum = 1
                    If PhaseOutput.Contains(" to SLE") Then PhaseNum = 2
                    If PhaseOutput.Contains(" to Liquid") Then PhaseNum = 4
                    If PhaseOutput.Contains("to SLVE (Liquid Retrograde)") Then PhaseNum = 7
                    If PhaseOutput.Contains("to SLE (Solid Retrograde)") Then PhaseNum = 3
                    If PhaseOutput.Contains("to SLE (Liquid Retrograde)") Then PhaseNum = 6
                    ' This is an exact comparison, so only the bare label Solid maps to slot 5.
                    If PhaseOutput = "Solid" Then PhaseNum = 5
                End If

                ' The first row is always filed in slot 8, whatever its label says.
                If i = 0 Then PhaseNum = 8

                ' When two rows map to the same slot, the later row overwrites the earlier one for
                ' this pressure.
                If PhaseNum <> -1 Then
                    ' Column 0 holds the grid pressure divided by 1e6, so 2,500,000 is stored as
                    ' 2.5.
                    SaturationPoints(Count, PhaseNum, 0) = PressureArray(Count) / 1000000.0
                    SaturationPoints(Count, PhaseNum, 1) = Pressure
                    SaturationPoints(Count, PhaseNum, 2) = PhaseDetails
                    SaturationPoints(Count, PhaseNum, 3) = UpperLimit
                    SaturationPoints(Count, PhaseNum, 4) = x
                End If
            Next

            params.SolidPDPoints_Completed += 100
        Next

        Return SaturationPoints

    End Function

    ''' <summary>
    ''' Appends " (SLVE)" to exact matches of the listed transition labels and leaves every other
    ''' entry, including Nothing, unchanged. The array is edited in place and the same array is
    ''' returned. A name that already has the suffix no longer matches exactly, so a second call
    ''' adds nothing.
    ''' </summary>
    Public Function RenamePhaseNames(ByVal PhaseNames$())
        For i = 0 To PhaseNames.Length - 1
            If PhaseNames(i) <> Nothing Then
                If PhaseNames(i) = "SVE to SLE" Or PhaseNames(i) = "SLE to SVE" Or PhaseNames(i) = "VLE to SLE" Or PhaseNames(i) = "VLE to SVE" Or PhaseNames(i) = "SVE to VLE" Or PhaseNames(i) = "SVE to Liquid" Or PhaseNames(i) = "Liquid to SVE" Then PhaseNames(i) &= " (SLVE)"
            End If
        Next
        Return PhaseNames
    End Function

    ''' <summary>
    ''' Returns a Double array of length NComps+3. Index 0 is the vapour amount, index 1 the liquid
    ''' amount, and index 2 onward the solid composition from SolidLiquidEquilibrium. For two
    ''' components (NComps=1) that is {V, L, s0, s1}.
    ''' </summary>
    Public Function CheckSolidPhases(ByRef params As CalculationParameters, ByVal Temperature#, ByVal Pressure#, ByVal Composition#(), ByVal BubblePointTemperature#, ByVal CheckSolidsOnly As Boolean)
        Dim Count As Integer, CheckVaporPhase As Boolean = False 'There is an issue with Gibbs-Energy minimisation at low pressures
        Dim VLEResults As Double(,), T# = Temperature, P# = Pressure
        ' CompositionCopy takes indices 0..NComps, so the VLE routines work on an array separate
        ' from the caller's Composition.
        Dim CompositionCopy#() = New Double(params.NComps) {}, BubblePointTemp As Double, RunBubblePoint As Boolean

        Dim SolidComposition#()

        Dim Vapour As Double, Liquid As Double, SaturationPhases As String(), SolidCoefficientActivityArray#(,,), VaporCompositions#(), LiquidCompositions#(), SolidFugacity#()

        For Count = 0 To params.NComps
            CompositionCopy(Count) = Composition(Count)
        Next
        BubblePointTemp = BubblePointTemperature
        RunBubblePoint = True
        ' Comparing a Double with Nothing compares it with 0.0. A bubble-point temperature of
        ' exactly 0 therefore means none was supplied, and both bubble-point shortcuts are
        ' skipped.
        If BubblePointTemperature = Nothing Then RunBubblePoint = False
        VaporCompositions = New Double(params.NComps) {} : LiquidCompositions = New Double(params.NComps) {}
        SaturationPhases = New String(1) {}

        SaturationPhases(0) = "VAP" : SaturationPhases(1) = "LIQ"


        '======================================= Phase Amounts Calculation ===============================================
        If (T < BubblePointTemp And RunBubblePoint) Then 'First check that there is a liquid phase present to check for solids
            ' Below the supplied bubble point the feed is taken as all liquid, both phase
            ' compositions are set to the feed, and no VLE solve runs. At exactly the bubble point
            ' the VLE branch is used instead.
            For Count = 0 To params.NComps
                VaporCompositions(Count) = CompositionCopy(Count)
                LiquidCompositions(Count) = CompositionCopy(Count)
            Next
            Vapour = 0.0 : Liquid = 1.0

        Else
            If CheckVaporPhase And (RunBubblePoint Or CheckSolidsOnly) Then 'We will be using gibbs energy minimisation and the flash calculation

                Dim FoundVapourPhase As Boolean = False
                SolidCoefficientActivityArray = FlashCalculation_StabilityMethod(params, SaturationPhases, T, P, CompositionCopy, "Robust", 0.0, False)
                If SolidCoefficientActivityArray IsNot Nothing Then
                    If SolidCoefficientActivityArray.Length > 1 Then

                        Vapour = SolidCoefficientActivityArray(0, 0, 0)
                        Liquid = SolidCoefficientActivityArray(2, 0, 0)
                        For Count = 0 To params.NComps
                            VaporCompositions(Count) = SolidCoefficientActivityArray(0, 1, Count)
                            LiquidCompositions(Count) = SolidCoefficientActivityArray(2, 1, Count)
                        Next
                        FoundVapourPhase = True
                    End If
                End If
                If Not FoundVapourPhase Then
                    For Count = 0 To params.NComps
                        VaporCompositions(Count) = CompositionCopy(Count)
                        LiquidCompositions(Count) = CompositionCopy(Count)
                    Next
                    Vapour = 1.0 : Liquid = 0.0
                End If
            Else
                'Run a rachford-rice assuming pure phases at first
                If RunBubblePoint Then
                    ' With a bubble point the VLE call runs in Check mode, otherwise in Standard
                    ' mode. VapourLiquidEquilibrium reads these mode strings.
                    VLEResults = VapourLiquidEquilibrium(params, T, P, CompositionCopy, "Check", params.BIP_Calculations)
                Else
                    VLEResults = VapourLiquidEquilibrium(params, T, P, CompositionCopy, "Standard", params.BIP_Calculations)
                End If

                ' In the VLE result, row 0 is vapour and row 1 is liquid. Column 0 is the phase
                ' amount and columns 1..NComps+1 hold the component mole fractions, hence the
                ' Count + 1 offset.
                Vapour = VLEResults(0, 0) : Liquid = VLEResults(1, 0) 'Set the mole fractions equal to the initial guess
                For Count = 0 To params.NComps
                    VaporCompositions(Count) = VLEResults(0, Count + 1)
                    LiquidCompositions(Count) = VLEResults(1, Count + 1)
                Next
            End If

            ' A one-phase VLE answer above the bubble point is forced to all vapour, but the solid
            ' check below still uses the liquid composition from the VLE result. T equal to the
            ' bubble point fails the inner test and keeps the VLE amounts.
            If ((Vapour = 0.0 Or Liquid = 0.0) And RunBubblePoint) Then
                If T > BubblePointTemperature Then 'Can only do check after a certain point when a liquid actually appears

                    Liquid = 0.0 : Vapour = 1.0 'Specifies that the liquid fraction is 0
                End If
            End If
        End If


        '===============================Solid Phase Calculations=========================================
        Dim SolidEquilibrium2D As Double(,), SolidLiquidPartition#
        ' IsNot compares object references, so the pure-solid fugacity option is off only when the
        ' selected model is this very instance.
        SolidComposition = New Double(params.NComps) {} : Dim CheckPureSolidFugacity As Boolean = params.SelectedModel_SolidEquilibrium IsNot SE_PureSolidFugacityNoPressure

        SolidFugacity = FindSolidFugacity(params, T, P, CheckPureSolidFugacity)
        ' Solids are tested against the liquid composition only. The vapour split above therefore
        ' affects the solid result only through LiquidCompositions.
        SolidEquilibrium2D = SolidLiquidEquilibrium(params, T, P, LiquidCompositions, SolidFugacity)
        SolidLiquidPartition = SolidEquilibrium2D(1, 0)

        For Count = 0 To params.NComps
            ' Row 1 of the solid result holds the solid composition in columns 1..NComps+1, the
            ' same offset as the VLE table.
            SolidComposition(Count) = SolidEquilibrium2D(1, Count + 1)
        Next
        Dim SolidReversionResults(params.NComps + 2) As Double
        SolidReversionResults(0) = Vapour : SolidReversionResults(1) = Liquid
        For i = 0 To params.NComps : SolidReversionResults(i + 2) = SolidComposition(i) : Next
        Return SolidReversionResults
    End Function

#End Region

#Region "Retrograde Condensation (Gibbs Energy Minimisation)"

    ''' <summary>
    ''' Finds, between TLower and Tupper, the temperature where the amount at Qvalues(3,0,0) changes
    ''' from nonzero above to zero below. A downward scan in 3 K steps sets a bracket, and bisection
    ''' narrows it to under 0.001. The result at the zero side is returned with the lower bracket
    ''' temperature in (0,4,0), or Nothing if bisection throws.
    ''' </summary>
    Public Function Locate_SolidRemovalPoint_GibbsEnergyMinimisation(ByRef params As CalculationParameters, Pressure#, Composition#(), TLower#, Tupper#)
        Dim SolidAppearanceLimits#() = New Double(3) {}
        Dim P# = Pressure
        ' Feed is a copy of the feed composition, and every equilibrium call uses it.
        Dim Feed#() = New Double(params.NComps) {}
        For i = 0 To params.NComps
            Feed(i) = Composition(i)
        Next
        Dim Qupper#() = New Double(params.NComps) {}
        SolidAppearanceLimits(0) = TLower : SolidAppearanceLimits(1) = Tupper
        Dim Fvalues#() = New Double(4) {}, LimitCheck() As Boolean
        ReDim LimitCheck(1)
        LimitCheck(0) = True : LimitCheck(1) = True
        ' These are the preset amounts for the bracket ends: zero at the lower end and nonzero at
        ' the upper end. The bisection test below relies on this pair.
        Fvalues(0) = 0.0 : Fvalues(1) = 1.0
        Dim counter As Integer, Qvalues As Double(,,), VLEWindow As Boolean, SolidSplitComposition#(,,)

        counter = 0
        Qvalues = Nothing : VLEWindow = False
        ' Each pass evaluates the upper limit and then lowers it by 3 K. When the next step would
        ' pass TLower, the bracket becomes [T-3, T] around the last evaluated T; when the amount
        ' at T is zero, the bracket becomes [T, T+3]. Example: Tupper=300 and TLower=280 evaluates
        ' 300, 297, down to 285, then stops with the bracket [282, 285].
        Do Until VLEWindow
            Qvalues = SLV_Equilibrium_Improved(params, SolidAppearanceLimits(1), P, Feed, TLower, False)
            Fvalues(1) = Qvalues(3, 0, 0)
            SolidAppearanceLimits(1) -= 3.0
            If Fvalues(1) = 0.0 Or SolidAppearanceLimits(1) - 3.0 < SolidAppearanceLimits(0) Then
                VLEWindow = True
                If Fvalues(1) = 0.0 Then SolidAppearanceLimits(1) += 3.0 : Fvalues(1) = 1.0
                SolidAppearanceLimits(0) = SolidAppearanceLimits(1)
                SolidAppearanceLimits(1) = SolidAppearanceLimits(0) + 3.0
            End If
        Loop


        VLEWindow = False : SolidSplitComposition = Nothing
        Try
            Do Until VLEWindow
                For Count = 0 To 1
                    ' LimitCheck is True for both ends, so GoTo 25 jumps straight to Next. The
                    ' ends keep the amounts already held in Fvalues instead of being recomputed.
                    If LimitCheck(Count) = True Then GoTo 25
                    Qvalues = SLV_Equilibrium_Improved(params, SolidAppearanceLimits(Count), P, Feed, TLower, False)
                    Fvalues(Count) = Qvalues(3, 0, 0)
                    If Count = 0 Then SolidSplitComposition = Qvalues
25:             Next
                ' A bisection step runs only while the lower end has a zero amount and the upper
                ' end a nonzero one. A zero midpoint becomes the new lower end and its full result
                ' is kept as the answer; a nonzero midpoint becomes the new upper end. Without
                ' that sign pattern no step is taken and the loop runs to the pass cap.
                If Fvalues(0) = 0.0 And Fvalues(1) <> 0.0 Then
                    SolidAppearanceLimits(2) = (SolidAppearanceLimits(0) + SolidAppearanceLimits(1)) / 2.0
                    Qvalues = SLV_Equilibrium_Improved(params, SolidAppearanceLimits(2), P, Feed, TLower, False)
                    Fvalues(2) = Qvalues(3, 0, 0)
                    If Fvalues(2) = 0.0 Then
                        Fvalues(0) = Fvalues(2)
                        SolidAppearanceLimits(0) = SolidAppearanceLimits(2)
                        SolidSplitComposition = Qvalues
                    Else
                        Fvalues(1) = Fvalues(2)
                        SolidAppearanceLimits(1) = SolidAppearanceLimits(2)
                    End If
                    LimitCheck(0) = True : LimitCheck(1) = True
                End If

                ' The loop stops when the bracket is under 0.001 wide or once counter passes 200.
                ' A 3 K bracket needs 12 halvings (3/4096 ≈ 0.00073).
                If Abs(SolidAppearanceLimits(0) - SolidAppearanceLimits(1)) < 1.0 / 1000.0 Or counter > 200 Then VLEWindow = True 'Convergence
                counter += 1

            Loop
        Catch ex As Exception
            Return Nothing
        End Try


        ' If no zero midpoint was ever found, the last evaluated result is returned instead, still
        ' stamped with the lower bracket temperature.
        If SolidSplitComposition Is Nothing Then SolidSplitComposition = Qvalues
        ' Element (0,4,0) carries the located temperature back to the caller and overwrites that
        ' slot of the equilibrium result.
        SolidSplitComposition(0, 4, 0) = SolidAppearanceLimits(0)
        Return SolidSplitComposition
    End Function


    ''' <summary>
    ''' Runs the same scan-then-bisect search as Locate_SolidRemovalPoint_GibbsEnergyMinimisation,
    ''' but on the liquid amount at Qvalues(2,0,0). It finds the temperature below which that amount
    ''' is zero. It returns the result at the zero side with that temperature in (0,4,0), or Nothing
    ''' if bisection throws.
    ''' </summary>
    Public Function Locate_LiquidRemovalPoint_GibbsEnergyMinimisation(ByRef params As CalculationParameters, Pressure#, Composition#(), TLower#, Tupper#)
        Dim SolidAppearanceLimits#() = New Double(3) {}
        Dim P# = Pressure
        Dim Feed#() = New Double(params.NComps) {}
        For i = 0 To params.NComps
            Feed(i) = Composition(i)
        Next
        Dim Qupper#() = New Double(params.NComps) {}
        SolidAppearanceLimits(0) = TLower : SolidAppearanceLimits(1) = Tupper
        Dim FvaluesCopy#() = New Double(4) {}, Fvalues#() = New Double(4) {}, LimitCheck() As Boolean
        ReDim LimitCheck(1)
        LimitCheck(0) = True : LimitCheck(1) = True
        Fvalues(0) = 0.0 : Fvalues(1) = 1.0
        Dim counter As Integer, Qvalues As Double(,,), VLEWindow As Boolean, SolidSplitComposition#(,,)

        counter = 0
        Qvalues = Nothing : VLEWindow = False
        ' A downward 3 K scan from Tupper on the liquid amount. It ends with the bracket [T, T+3]
        ' when that amount reaches zero at the last temperature T evaluated, or with [T-3, T]
        ' when the next step would pass TLower.
        Do Until VLEWindow
            Qvalues = SLV_Equilibrium_Improved(params, SolidAppearanceLimits(1), P, Feed, TLower, False)
            Fvalues(1) = Qvalues(2, 0, 0) 'Fraction of liquid
            SolidAppearanceLimits(1) -= 3.0
            If Fvalues(1) = 0.0 Or SolidAppearanceLimits(1) - 3.0 < SolidAppearanceLimits(0) Then
                VLEWindow = True
                If Fvalues(1) = 0.0 Then SolidAppearanceLimits(1) += 3.0 : Fvalues(1) = 1.0
                SolidAppearanceLimits(0) = SolidAppearanceLimits(1)
                SolidAppearanceLimits(1) = SolidAppearanceLimits(0) + 3.0
            End If
        Loop


        VLEWindow = False : SolidSplitComposition = Nothing
        Try
            Do Until VLEWindow
                For Count = 0 To 1
                    If LimitCheck(Count) = True Then GoTo 25
                    Qvalues = SLV_Equilibrium_Improved(params, SolidAppearanceLimits(Count), P, Feed, TLower, False)
                    Fvalues(Count) = Qvalues(2, 0, 0)
                    If Count = 0 Then SolidSplitComposition = Qvalues
25:             Next
                ' A zero liquid amount at the midpoint raises the lower end and keeps that result;
                ' a nonzero amount lowers the upper end.
                If Fvalues(0) = 0.0 And Fvalues(1) <> 0.0 Then
                    SolidAppearanceLimits(2) = (SolidAppearanceLimits(0) + SolidAppearanceLimits(1)) / 2.0
                    Qvalues = SLV_Equilibrium_Improved(params, SolidAppearanceLimits(2), P, Feed, TLower, False)
                    Fvalues(2) = Qvalues(2, 0, 0)
                    If Fvalues(2) = 0.0 Then
                        Fvalues(0) = Fvalues(2)
                        SolidAppearanceLimits(0) = SolidAppearanceLimits(2)
                        SolidSplitComposition = Qvalues
                    Else
                        Fvalues(1) = Fvalues(2)
                        SolidAppearanceLimits(1) = SolidAppearanceLimits(2)
                    End If
                    LimitCheck(0) = True : LimitCheck(1) = True
                End If

                If Abs(SolidAppearanceLimits(0) - SolidAppearanceLimits(1)) < 1.0 / 1000.0 Or counter > 200 Then VLEWindow = True 'Convergence
                counter += 1

            Loop
        Catch ex As Exception
            Return Nothing
        End Try


        ' Falls back to the last evaluated result when no midpoint gave a zero liquid amount.
        If SolidSplitComposition Is Nothing Then SolidSplitComposition = Qvalues
        SolidSplitComposition(0, 4, 0) = SolidAppearanceLimits(0)
        Return SolidSplitComposition
    End Function

    ''' <summary>
    ''' Bisects [TLower, Tupper] on the vapour amount at Qvalues(0,0,0), between vapour present at
    ''' the lower end and absent at the upper end. There is no scan and no exception handling, so an
    ''' error in the equilibrium call reaches the caller. The returned array is the last result with
    ''' nonzero vapour, stamped at (0,4,0) with its temperature.
    ''' </summary>
    Public Function Locate_VapourAppearance_GibbsEnergyMinimisation(ByRef params As CalculationParameters, Pressure#, Composition#(), TLower#, Tupper#)
        Dim SolidAppearanceLimits#() = New Double(3) {}
        Dim P# = Pressure
        Dim Feed#() = New Double(params.NComps) {}
        For i = 0 To params.NComps
            Feed(i) = Composition(i)
        Next
        Dim Qupper#() = New Double(params.NComps) {}
        SolidAppearanceLimits(0) = TLower : SolidAppearanceLimits(1) = Tupper
        Dim Fvalues#() = New Double(4) {}, FvaluesCopy#() = New Double(4) {}, LimitCheck() As Boolean
        ReDim LimitCheck(1)
        LimitCheck(0) = True : LimitCheck(1) = True
        ' The preset ends are vapour present (1.0) at TLower and absent (0.0) at Tupper. They are
        ' not checked before bisecting.
        Fvalues(0) = 1.0 : Fvalues(1) = 0.0
        Dim counter As Integer, Qvalues As Double(,,), VLEWindow As Boolean, SolidSplitComposition#(,,)


        Qvalues = Nothing : counter = 0
        VLEWindow = False : SolidSplitComposition = Nothing
        Do Until VLEWindow
            For Count = 0 To 1
                If LimitCheck(Count) = True Then GoTo 25
                Qvalues = SLV_Equilibrium_Improved(params, SolidAppearanceLimits(Count), P, Feed, 0.0, False)
                Fvalues(Count) = Qvalues(0, 0, 0)
                If Count = 0 Then SolidSplitComposition = Qvalues
25:         Next
            ' A nonzero midpoint moves the lower end up and keeps that result; a zero midpoint
            ' moves the upper end down. Example: [250, 260] needs 14 halvings to get under 0.001
            ' (10/16384 ≈ 0.00061).
            If Fvalues(1) = 0.0 And Fvalues(0) <> 0.0 Then
                SolidAppearanceLimits(2) = (SolidAppearanceLimits(0) + SolidAppearanceLimits(1)) / 2.0
                Qvalues = SLV_Equilibrium_Improved(params, SolidAppearanceLimits(2), P, Feed, 0.0, False)
                Fvalues(2) = Qvalues(0, 0, 0)
                If Fvalues(2) <> 0.0 Then
                    Fvalues(0) = Fvalues(2)
                    SolidAppearanceLimits(0) = SolidAppearanceLimits(2)
                    SolidSplitComposition = Qvalues
                Else
                    Fvalues(1) = Fvalues(2)
                    SolidAppearanceLimits(1) = SolidAppearanceLimits(2)
                End If
                LimitCheck(0) = True : LimitCheck(1) = True
            End If

            If Abs(SolidAppearanceLimits(0) - SolidAppearanceLimits(1)) < 1.0 / 1000.0 Or counter > 200 Then VLEWindow = True 'Convergence
            counter += 1
        Loop
        If SolidSplitComposition Is Nothing Then SolidSplitComposition = Qvalues
        SolidSplitComposition(0, 4, 0) = SolidAppearanceLimits(0)
        Return SolidSplitComposition
    End Function

    ''' <summary>
    ''' Runs the same bisection as Locate_VapourAppearance_GibbsEnergyMinimisation, but on the
    ''' liquid amount at Qvalues(2,0,0). Liquid is assumed present at TLower and absent at Tupper.
    ''' The result comes from the last midpoint that still has liquid, with its temperature in
    ''' (0,4,0).
    ''' </summary>
    Public Function Locate_DewPointWithSolids_GibbsEnergyMinimisation(ByRef params As CalculationParameters, Pressure#, Composition#(), TLower#, Tupper#)
        Dim SolidAppearanceLimits#() = New Double(3) {}
        Dim P# = Pressure
        Dim Feed#() = New Double(params.NComps) {}
        For i = 0 To params.NComps
            Feed(i) = Composition(i)
        Next
        Dim Qupper#() = New Double(params.NComps) {}
        SolidAppearanceLimits(0) = TLower : SolidAppearanceLimits(1) = Tupper
        Dim FvaluesCopy#() = New Double(4) {}, Fvalues#() = New Double(4) {}, LimitCheck() As Boolean
        ReDim LimitCheck(1)
        LimitCheck(0) = True : LimitCheck(1) = True
        Fvalues(0) = 1.0 : Fvalues(1) = 0.0
        Dim counter As Integer, Qvalues As Double(,,), VLEWindow As Boolean, SolidSplitComposition#(,,)


        Qvalues = Nothing : counter = 0
        VLEWindow = False : SolidSplitComposition = Nothing
        Do Until VLEWindow
            For Count = 0 To 1
                If LimitCheck(Count) = True Then GoTo 25
                Qvalues = SLV_Equilibrium_Improved(params, SolidAppearanceLimits(Count), P, Feed, 0.0, False)
                Fvalues(Count) = Qvalues(2, 0, 0)
                If Count = 0 Then SolidSplitComposition = Qvalues
25:         Next
            If Fvalues(1) = 0.0 And Fvalues(0) <> 0.0 Then
                ' The midpoint is rounded to 8 decimal places, so the temperatures given to the
                ' equilibrium call stay on a fixed decimal grid. At a bracket of 0.001 this
                ' rounding is far below the stopping width.
                SolidAppearanceLimits(2) = Math.Round((SolidAppearanceLimits(0) + SolidAppearanceLimits(1)) / 2.0, 8)
                Qvalues = SLV_Equilibrium_Improved(params, SolidAppearanceLimits(2), P, Feed, 0.0, False)
                Fvalues(2) = Qvalues(2, 0, 0)
                If Fvalues(2) <> 0.0 Then
                    Fvalues(0) = Fvalues(2)
                    SolidAppearanceLimits(0) = SolidAppearanceLimits(2)
                    SolidSplitComposition = Qvalues
                Else
                    Fvalues(1) = Fvalues(2)
                    SolidAppearanceLimits(1) = SolidAppearanceLimits(2)
                End If
                LimitCheck(0) = True : LimitCheck(1) = True
            End If

            If Abs(SolidAppearanceLimits(0) - SolidAppearanceLimits(1)) < 1.0 / 1000.0 Or counter > 200 Then VLEWindow = True 'Convergence
            counter += 1
        Loop
        ' If no midpoint kept any liquid, the last evaluated result is returned, stamped with the
        ' lower temperature.
        If SolidSplitComposition Is Nothing Then SolidSplitComposition = Qvalues
        SolidSplitComposition(0, 4, 0) = SolidAppearanceLimits(0)
        Return SolidSplitComposition
    End Function

    ''' <summary>
    ''' Searches below the SLE temperature for the point where the amount at Qvalues(3,0,0) reaches
    ''' zero or its minimum, starting from params.SolidTm.Min minus 10. It first confirms the amount
    ''' rises with temperature just below the SLE line. It then marches up, follows the slope with a
    ''' paired-midpoint test, and switches to zero/nonzero bisection once a zero amount is seen. It
    ''' returns Nothing if the first check fails, otherwise the result at the converged lower
    ''' temperature with that temperature in (0,4,0).
    ''' </summary>
    Public Function RetrogradeSolidPoint_MulticomponentSystem(ByRef params As CalculationParameters, Pressure#, Composition#(), SLE_Temperature#, BubblePointTemperature#)
        Dim SolidAppearanceLimits#() = New Double(3) {}
        Dim P# = Pressure
        Dim Feed#() = New Double(params.NComps) {}
        For i = 0 To params.NComps
            Feed(i) = Composition(i)
        Next
        SolidAppearanceLimits(0) = params.SolidTm.Min - 10
        ' The upper end sits 0.05 below the SLE temperature, so SLE 250 gives 249.95.
        SolidAppearanceLimits(1) = SLE_Temperature - 0.05
        'Check threshold below which there is no solidification, threshold will be SLE Temperature - 0.05
        Dim Fvalues#() = New Double(4) {}, LimitCheck() As Boolean
        ReDim LimitCheck(1)
        LimitCheck(0) = False : LimitCheck(1) = False
        Dim counter As Integer, Qvalues As Double(,,), VLEWindow As Boolean, LastEntry As Boolean = False, Pstep# = 5, QuadraticSearch As Boolean = False
        counter = 0
        Dim SaturationPhases$() = {"LIQ", Nothing} : SaturationPhases(1) = "SOL"
        'Check that a solid phase exists at a temp above the SLE line
        Dim TestSL# = 0.02, TestT# = SLE_Temperature - TestSL * 2
        For i = 0 To 1
            Qvalues = SLV_Equilibrium_Improved(params, TestT, P, Feed, BubblePointTemperature, False)
            Fvalues(i) = Qvalues(3, 0, 0) 'Liquid
            TestT += 0.02
        Next
        If Not (Fvalues(0) < Fvalues(1)) Then Return Nothing 'Solids still remain, check the normal bubble point in this case

        VLEWindow = False
        Do Until VLEWindow
            ' The coarse 5 K march step becomes 0.5 K once the bracket is under 15 K wide.
            If Abs(SolidAppearanceLimits(0) - SolidAppearanceLimits(1)) < 15.0 Then
                Pstep = 0.5 'Reduce the P-step to very fing values especially when closing in on the actual point.
            End If
            SolidAppearanceLimits(2) = (SolidAppearanceLimits(0) + SolidAppearanceLimits(1)) / 2
            ' Two midpoints 0.0001 apart give the local slope of the amount, and comparing them
            ' decides which side the minimum lies on.
            SolidAppearanceLimits(3) = SolidAppearanceLimits(2) + 0.0001 'Parabolic Search Mid-points
            For Count = 0 To 1
                ' LimitCheck starts False, so the first pass evaluates both ends. After that only
                ' ends flagged False are recomputed.
                If LimitCheck(Count) = True Then GoTo 5
                Qvalues = SLV_Equilibrium_Improved(params, SolidAppearanceLimits(Count), P, Feed, BubblePointTemperature, False)
                Fvalues(Count) = Qvalues(3, 0, 0) 'Liquid phase amount
5:          Next


            ' A zero amount at the lower end switches straight to bisection. LastEntry also stops
            ' the coarse march from running again.
            If Fvalues(0) = 0.0 Then QuadraticSearch = True : LastEntry = True

            ' In the slope step, if the amount does not rise from mid to mid+0.0001, the lower end
            ' jumps to mid+0.0001; otherwise the upper end drops to mid. A zero at either midpoint
            ' switches to bisection. Example: bracket [230, 249.95] gives mid 239.975, and amounts
            ' 0.30 then 0.29 move the lower end to 239.9751.
            If (Fvalues(1) > Fvalues(0) Or LastEntry) And Not QuadraticSearch Then 'quadratic search
                LastEntry = True
                For Count = 0 To 1
                    Qvalues = SLV_Equilibrium_Improved(params, SolidAppearanceLimits(Count + 2), P, Feed, BubblePointTemperature, False)
                    Fvalues(Count + 2) = Qvalues(3, 0, 0)
                Next

                If Fvalues(2) >= Fvalues(3) Then
                    Fvalues(0) = Fvalues(3) : SolidAppearanceLimits(0) = SolidAppearanceLimits(3)
                    If Fvalues(3) = 0.0 Or Fvalues(2) = 0.0 Then QuadraticSearch = True
                ElseIf Fvalues(2) < Fvalues(3) Then
                    Fvalues(1) = Fvalues(2) : SolidAppearanceLimits(1) = SolidAppearanceLimits(2)
                End If

                LimitCheck(0) = True : LimitCheck(1) = True
            ElseIf (Fvalues(1) > Fvalues(0) Or LastEntry) And QuadraticSearch Then
                LastEntry = True
                Qvalues = SLV_Equilibrium_Improved(params, SolidAppearanceLimits(2), P, Feed, BubblePointTemperature, False)
                Fvalues(2) = Qvalues(3, 0, 0)
                If Qvalues(0, 0, 0) = -3000 Then Fvalues(2) = 1.0 Else Fvalues(2) = Qvalues(3, 0, 0)
                If Fvalues(2) = 0.0 Then
                    Fvalues(0) = Fvalues(2) : SolidAppearanceLimits(0) = SolidAppearanceLimits(2)
                ElseIf Fvalues(2) <> 0.0 Then
                    Fvalues(1) = Fvalues(2) : SolidAppearanceLimits(1) = SolidAppearanceLimits(2)
                End If
                LimitCheck(0) = True : LimitCheck(1) = True
            ElseIf LastEntry = False Then
                SolidAppearanceLimits(0) += Pstep
                LimitCheck(0) = False : LimitCheck(1) = True
            End If

            ' The loop stops when the bracket is under 0.001 wide, or when the lower end has
            ' passed the upper (after a march step or a jump to mid+0.0001), or once counter
            ' passes 200.
            If (Abs(SolidAppearanceLimits(0) - SolidAppearanceLimits(1)) < 1.0 / 1000.0 And SolidAppearanceLimits(0) <= SolidAppearanceLimits(1)) Or (SolidAppearanceLimits(0) > SolidAppearanceLimits(1)) Or counter > 200 Then VLEWindow = True 'Convergence
            counter += 1
        Loop
        ' The final result is recomputed at the lower end, because the loop keeps only bracket
        ' temperatures and amounts, not the matching equilibrium arrays.
        Qvalues = SLV_Equilibrium_Improved(params, SolidAppearanceLimits(0), P, Feed, BubblePointTemperature, False)
        Qvalues(0, 4, 0) = SolidAppearanceLimits(0) 'This is the temperature at which liquid reappears
        Return Qvalues

    End Function
#End Region

#End Region

End Module
