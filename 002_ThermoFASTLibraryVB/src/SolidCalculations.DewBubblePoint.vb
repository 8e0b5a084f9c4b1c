Partial Public Module SolidCalculations

#Region "Dew Bubble Point"

    ''' <summary>
    ''' Dew Point Pressure - Full, uses the solids modelling implementation
    ''' </summary>
    Public Function DewPointPressure_FULL(ByRef params As CalculationParameters, Temperature As Double, Composition() As Double, LocateFurthestPoint As Boolean, OnlyUsePhaseEnvelopeMethod As Boolean, LocateSolids As Boolean)

        ' Each call works on its own copy of the feed, so the caller's Composition array is never
        ' altered; indices run 0 to params.NComps, so NComps is the highest component index and 0
        ' means a pure substance.
        Dim T As Double = Temperature
        Dim z(params.NComps) As Double
        For i As Integer = 0 To params.NComps
            z(i) = Composition(i)
        Next
        Dim PhaseNames(1) As String
        PhaseNames(0) = "VAP" : PhaseNames(1) = "LIQ"

        Dim GuessPhaseFractions(params.NComps) As Double
        Dim Output(,,) As Double = Nothing
        Dim P_Guess_Start(params.NComps) As Double, P_Guess_End(params.NComps) As Double
        ' Pressures are in Pa, so the default starting estimate is 1e5 Pa; step 4 resets
        ' DewPressure to this value whenever the GEM estimate is missing or rejected.
        Dim P_DewPresSol As Double = 100000.0
        Dim DewPressure As Double = P_DewPresSol

        Dim Psat_Est_Found As Boolean

        '1. Pure substances: estimate the dew pressure from the Antoine vapour pressure
        If params.NComps = 0 Then
            DewPressure = VapourPressure_Antoine(params, T, z)
        End If

        ' The GEM estimate runs only for mixtures when neither the furthest point nor the
        ' envelope-only route was requested; either flag sends a mixture straight to the phase
        ' envelope in step 4.
        If LocateFurthestPoint = False And OnlyUsePhaseEnvelopeMethod = False And params.NComps <> 0 Then
            '2.    Calculate K-values about the feed and obtain location of dew point
            '2.i   Select only the Vapour phase from all available phases
            Dim Phase_1 As String = "VAP"
            ' The returned string table has one row per phase, with the phase name in column 0 and
            ' the K-values from column 2 onwards; if the robust estimate yields only one row, the
            ' default estimate is tried instead.
            Dim K_Guess_Array(,) As String = IdealDistributionCoefficients(params, PhaseNames, Phase_1, "Robust", T, DewPressure, z, 0.0)
            Dim NumberOfPhases As Integer = K_Guess_Array.GetLength(0) - 1
            If NumberOfPhases = 0 Then
                K_Guess_Array = IdealDistributionCoefficients(params, PhaseNames, Phase_1, "Default", T, DewPressure, z, 0.0)
                NumberOfPhases = K_Guess_Array.GetLength(0) - 1
            End If

            Dim Kguess(NumberOfPhases, params.NComps) As Double
            ' PhaseNames is rebuilt from the table rows so that names and Kguess rows stay aligned
            ' by index for the flash call.
            ReDim PhaseNames(NumberOfPhases)
            For Each_Phase = 0 To NumberOfPhases
                PhaseNames(Each_Phase) = K_Guess_Array(Each_Phase, 0)
                For Each_Comp = 0 To params.NComps
                    Kguess(Each_Phase, Each_Comp) = K_Guess_Array(Each_Phase, 2 + Each_Comp)
                Next
            Next
            '2.ii   Apply GEM calculation to locate phase fractions and dew point
            Output = Flash_GibbsEnergyMinimisation(params, "FindP", PhaseNames, Phase_1, T, DewPressure, z, Kguess, "LIQ", 0.0, Nothing, Nothing)

            '2.iii  If the GEM calculation returns a dew pressure, store it as the dew pressure estimate
            Psat_Est_Found = False
            ' The length test guards the read of element (0,4,0), which holds the located
            ' pressure; a zero there means the flash found no dew pressure.
            If Output IsNot Nothing AndAlso Output.Length > 5 Then
                If Output(0, 4, 0) <> 0.0 Then
                    Psat_Est_Found = True
                    DewPressure = Output(0, 4, 0)
                End If
            End If

            '2.iv   Check if Psat is valid: two phases must not persist both below and above the feed temperature
            If Psat_Est_Found = True Then
                Dim BetaV As Double, BetaL As Double
                ' A dew point lies on the phase boundary, so the feed cannot be two-phase both 0.1
                ' K below and 0.1 K above it at that pressure; if it is, the estimate is rejected
                ' and cleared.
                Dim SysCheck_Low(,) As Double = VapourLiquidEquilibrium(params, T - 0.1, DewPressure, z, "Simple", params.BIP_Calculations)
                BetaV = SysCheck_Low(0, 0) : BetaL = SysCheck_Low(1, 0)
                If BetaV <> 0.0 And BetaL <> 0.0 Then
                    Dim SysCheck_High(,) As Double = VapourLiquidEquilibrium(params, T + 0.1, DewPressure, z, "Simple", params.BIP_Calculations)
                    BetaV = SysCheck_High(0, 0) : BetaL = SysCheck_High(1, 0)
                    If BetaV <> 0.0 And BetaL <> 0.0 Then
                        Psat_Est_Found = False
                        Output(0, 4, 0) = 0.0
                    End If
                End If
            End If

            '3.    If Psat estimate cannot be found apply standard method
        ElseIf params.NComps <> 0 Then
            Psat_Est_Found = False
        End If

        '4.    If the guess estimate cannot be found by the standard method, the phase envelope
        '      approach is applied to locate the dew point about the feed temperature
        If Psat_Est_Found = False And params.NComps <> 0 Then
            DewPressure = P_DewPresSol
            ' Rows 2 to GetLength(0)-2 of the envelope hold the curve points, with the first curve
            ' in column block 0 and the second in block 1 (pressure in MPa, temperature in K), and
            ' the last row holds the index that CPindex is taken from.
            Dim PhaseEnvelope_Dew(,,) As Double = PhaseEnvelope.PhaseEnvelope(params, z, "Point", False, True, T, 0.0, LocateFurthestPoint)
            Dim PhaseEnvelope_Length As Integer = PhaseEnvelope_Dew.GetLength(0) - 3
            Dim CPindex As Integer = PhaseEnvelope_Dew(PhaseEnvelope_Dew.GetLength(0) - 1, 0, 0) - 1
            Dim Tx(PhaseEnvelope_Length) As Double, Px(PhaseEnvelope_Length) As Double
            Dim Ty(PhaseEnvelope_Length) As Double, Py(PhaseEnvelope_Length) As Double

            ' A zero pressure marks a missing point, which copies the previous point forward;
            ' for i = 1 that copies the untouched zero in element 0.
            For i = 1 To PhaseEnvelope_Length
                'Extract dew curve (block 0)
                If PhaseEnvelope_Dew(i + 1, 0, 0) = 0.0 Then
                    Tx(i) = Tx(i - 1)
                    Px(i) = Px(i - 1)
                Else
                    Tx(i) = PhaseEnvelope_Dew(i + 1, 0, 1)  '[K]
                    Px(i) = PhaseEnvelope_Dew(i + 1, 0, 0) * 1000000 '[Pa]
                End If
                'Extract bubble curve (block 1)
                If PhaseEnvelope_Dew(i + 1, 1, 0) = 0.0 Then
                    Ty(i) = Ty(i - 1)
                    Py(i) = Py(i - 1)
                Else
                    Ty(i) = PhaseEnvelope_Dew(i + 1, 1, 1) '[K]
                    Py(i) = PhaseEnvelope_Dew(i + 1, 1, 0) * 1000000 '[Pa]
                End If
            Next

            'Saturation line above temperature [T]
            If CPindex <= 0 Or Tx.Max < T Then
                Psat_Est_Found = False
            Else
                Psat_Est_Found = True
                '4.i       Exact matches to temperature test
                Dim Start As Integer = 2
                ' Three points ending at CPindex are used: for CPindex = 20 the loop checks
                ' Tx(18), Tx(19) and Tx(20) for an exact match to T.
                Dim Finish As Integer = CPindex - 2
                Dim PressureFound As Boolean = False
                For i = Finish To Finish + Start
                    If Tx(i) = T And PressureFound = False Then
                        DewPressure = Px(i)
                        PressureFound = True
                    End If
                Next

                '4.ii      Apply polynomial
                If PressureFound = False Then
                    ' Row 0 holds the three temperatures and row 1 their pressures, so the
                    ' Lagrange call fits a quadratic through them and evaluates it at T.
                    Dim PressList(1, Start) As Double
                    For i = 0 To Start
                        PressList(0, i) = Tx(Finish + i)
                        PressList(1, i) = Px(Finish + i)
                    Next
                    DewPressure = LagrangePolynomial(PressList, T)
                End If

            End If
        End If

        Dim V_Est As Double, L_Est As Double, W_Est As Double
        Dim DoSolutionsExist As Boolean

        '5.    Locate, verify and refine estimates of dew pressure
        If Psat_Est_Found = True And params.NComps <> 0 Then

            'Initial Estimates of V-phase mole fraction
            Output = New Double(4, 4, params.NComps) {}
            Dim Psat As Double = DewPressure
            'Solution values
            Dim dT(1) As Double
            'Alter these binary variable values to change calculation type
            Dim LocateVapour As Boolean = False

            'Phase compositions at each temperature increment
            Dim VLE_Result(,) As Double
            Dim y_Des_Phase(params.NComps) As Double, x_Des_Phase(params.NComps) As Double, w_Des_Phase(params.NComps) As Double
            Dim x_Spk_Phase(params.NComps) As Double, y_Spk_Phase(params.NComps) As Double, w_Spk_Phase(params.NComps) As Double

            '5.i   Setup variables used in the dew pressure point location
            '      Set temperature increments used to locate dew points at both upper and
            '      lower increments from the feed temperature
            DoSolutionsExist = False
            'Set incremental change
            If LocateVapour = True Then
                ' The sign order of the two increments decides whether the first probe lies below
                ' or above the feed temperature; with LocateVapour False the colder side is tried
                ' first.
                dT(0) = 0.01 : dT(1) = -0.01
            Else
                dT(0) = -0.01 : dT(1) = 0.01
            End If

            '5.ii  Make estimates of dew pressure at upper and lower temperatures
            '   CONVERGENCE LOOP CONTROL
            Dim ITER As Integer = 0
            ' Up to five rounds probe both sides of T at the estimated pressure, and a round stops
            ' early once either side gives two phases.
            While DoSolutionsExist = False And ITER < 5

                'Increase iteration
                ITER = ITER + 1
                For INCREMENT = 0 To 1

                    If DoSolutionsExist = False Then

                        '5.ii.A  Standard vapour-liquid calculation, always applied
                        If Not LocateSolids Or True Then
                            ' The flash result puts the phase fractions in column 0 of rows 0 and
                            ' 1, the compositions in columns 1 onwards, and in rows 2 and 3
                            ' per-component factors that are multiplied by pressure and mole
                            ' fraction below.
                            VLE_Result = VapourLiquidEquilibrium(params, T + dT(INCREMENT), Psat, z, "Check", params.BIP_Calculations)
                            V_Est = VLE_Result(0, 0)
                            L_Est = VLE_Result(1, 0)
                            For i = 0 To params.NComps
                                x_Des_Phase(i) = VLE_Result(0, i + 1)
                                y_Des_Phase(i) = VLE_Result(1, i + 1)
                                w_Des_Phase(i) = 0.0
                                x_Spk_Phase(i) = Psat * x_Des_Phase(i) * VLE_Result(2, i + 1)
                                y_Spk_Phase(i) = Psat * y_Des_Phase(i) * VLE_Result(3, i + 1)
                            Next
                            '5.ii.B Solids calculation
                        ElseIf LocateSolids Then
                            Output = SLV_Equilibrium_Improved(params, T + dT(INCREMENT), Psat, z, 0.0, False)
                            For i = 0 To params.NComps
                                x_Des_Phase(i) = Output(0, 1, i)
                                y_Des_Phase(i) = Output(2, 1, i)
                                w_Des_Phase(i) = Output(3, 1, i)
                                x_Spk_Phase(i) = Output(0, 2, i)
                                y_Spk_Phase(i) = Output(2, 2, i)
                                w_Spk_Phase(i) = Output(3, 2, i)
                            Next
                        End If

                        '5.ii.C Solutions exist if both phase fractions are present
                        If V_Est <> 0.0 And L_Est <> 0.0 Then
                            DoSolutionsExist = True
                        End If

                        '5.ii.D Set the feed phase fractions at the dew point
                        If LocateVapour = True Then
                            L_Est = 1.0
                            V_Est = 1.0E-100
                        Else
                            ' At the dew point the whole feed is the first phase and the incipient
                            ' phase is given 1e-100 rather than zero, which keeps it present in
                            ' the stored fractions.
                            V_Est = 1.0
                            L_Est = 1.0E-100
                        End If

                        '5.ii.E Store feed phase fractions and phase compositions
                        Output(0, 0, 0) = V_Est : Output(2, 0, 0) = L_Est : Output(3, 0, 0) = W_Est
                        For n = 0 To params.NComps
                            Output(0, 1, n) = x_Des_Phase(n) : Output(2, 1, n) = y_Des_Phase(n) : Output(3, 1, n) = w_Des_Phase(n)
                            Output(0, 2, n) = x_Spk_Phase(n) : Output(2, 2, n) = y_Spk_Phase(n)
                            'If solid present store the solid-phase values
                            If w_Des_Phase(n) <> 0.0 Then
                                Output(3, 2, n) = w_Spk_Phase(n)
                            End If
                            If w_Des_Phase(n) = 0.0 Then
                                Output(3, 2, n) = 0.0
                            End If
                            If LocateVapour = True Then
                                Output(2, 1, n) = z(n)
                                L_Est = 1.0
                                V_Est = 1.0E-100
                            Else
                                ' The first phase's composition is replaced by the feed, because
                                ' at the dew point the bulk phase has the feed's composition.
                                Output(0, 1, n) = z(n)
                                V_Est = 1.0
                                L_Est = 1.0E-100
                            End If
                        Next
                    End If
                Next

                '5.iii. If no solutions exist, increment feeds away from bubble or dew point
                If DoSolutionsExist = False Then
                    For i = 0 To 1
                        ' Each round widens the probes away from T: a first step of magnitude
                        ' 0.01 gains 0.04 and later steps gain 0.05, so dT(1) goes 0.01, 0.05,
                        ' 0.10 and dT(0) goes -0.01, -0.05, -0.10.
                        dT(i) = dT(i) + Math.Sign(dT(i)) * If(Math.Abs(dT(i)) = 0.01, 0.04, 0.05)
                    Next
                End If
            End While

            '5.iv  If solutions exist, store the dew pressure
            Dim SolutionsFound As Boolean = DoSolutionsExist
            DoSolutionsExist = False
            ' Output was allocated at the start of step 5, so this test passes whenever a round
            ' found two phases and Psat is stored as the result.
            If SolutionsFound AndAlso Output IsNot Nothing AndAlso Output.Length > 5 Then
                DoSolutionsExist = True
                Output(0, 4, 0) = Psat
            End If

        End If

        '6.    No results available
        If DoSolutionsExist = False Then
            ' When no result exists, the caller gets an all-zero array, so a zero at (0,4,0) marks
            ' failure.
            Output = New Double(4, 4, params.NComps + 1) {}
            Output(0, 4, 0) = 0.0
        End If

        '7.    Pure substance results
        If params.NComps = 0 Then
            ' A pure substance has one component, so every phase composition is 1, the liquid
            ' fraction is 1e-100 and the Antoine pressure is the result.
            Output = New Double(4, 4, params.NComps + 1) {}
            Output(0, 4, 0) = DewPressure
            For i = 0 To params.NComps
                Output(0, 1, i) = 1.0 : Output(2, 1, i) = 1.0
                Output(3, 1, i) = 1.0
                Output(0, 2, i) = 0.0 : Output(2, 2, i) = 0.0
                Output(3, 2, i) = 0.0
                Dim YbubResult As Double = 1.0E-100, XbubResult As Double = 1.0
                Output(0, 0, 0) = XbubResult
                Output(2, 0, 0) = YbubResult
                Output(3, 0, 0) = 0.0
            Next
        End If
        Return Output
    End Function

    ''' <summary>
    ''' Convert the GEM output to bubble point temperature in K.
    ''' </summary>
    Public Function BubblePoint_GibbsEnergyMinimisation(ByRef params As CalculationParameters, PhaseNames() As String, Pressure As Double, Composition() As Double)

        Dim P As Double = Pressure
        Dim z(params.NComps) As Double
        For Each_Comp = 0 To params.NComps
            z(Each_Comp) = Composition(Each_Comp)
        Next
        ' Solid phases are dropped before the K-value estimate, so the bubble point search
        ' considers only fluid phases.
        Dim Number_Of_Phases As Integer = PhaseNames.GetLength(0) - 1
        Dim FilteredPhaseNames(Number_Of_Phases) As String
        For Each_Phase = 0 To Number_Of_Phases
            FilteredPhaseNames(Each_Phase) = PhaseNames(Each_Phase)
            If PhaseNames(Each_Phase) = "SOL" Then
                FilteredPhaseNames(Each_Phase) = Nothing
            End If
        Next
        FilteredPhaseNames = RemoveZeroEmpty_String(FilteredPhaseNames)
        Dim K_wilson(params.NComps) As Double
        Dim BioK_Sums(params.NComps) As Double
        ' The Antoine temperature at the given pressure is the starting temperature for the
        ' K-values and for the flash.
        Dim TSAT As Double = VapourTemperature_Antoine(params, z, Pressure)

        Dim GuessPhaseFractions(params.NComps) As Double
        'Convergence loop controller values
        Dim Output(,,) As Double
        Dim Phase_1 As String = "LIQ"
        Dim K_Guess_Array(,) As String = IdealDistributionCoefficients(params, FilteredPhaseNames, Phase_1, "Robust", TSAT, P, z, 0.0)
        Number_Of_Phases = K_Guess_Array.GetLength(0) - 1
        If Number_Of_Phases = 0 Then
            K_Guess_Array = IdealDistributionCoefficients(params, FilteredPhaseNames, Phase_1, "Default", TSAT, P, z, 0.0)
            Number_Of_Phases = K_Guess_Array.GetLength(0) - 1
        End If
        Dim Kguess(Number_Of_Phases, params.NComps) As Double
        ReDim FilteredPhaseNames(Number_Of_Phases)
        For Each_Phase = 0 To Number_Of_Phases
            FilteredPhaseNames(Each_Phase) = K_Guess_Array(Each_Phase, 0)
            For Each_Comp = 0 To params.NComps
                Kguess(Each_Phase, Each_Comp) = K_Guess_Array(Each_Phase, 2 + Each_Comp)
            Next
        Next
        ' With "FindT", liquid as the bulk phase and vapour as the incipient phase, the flash
        ' searches for the temperature where vapour first forms.
        Output = Flash_GibbsEnergyMinimisation(params, "FindT", FilteredPhaseNames, Phase_1, TSAT, P, z, Kguess, "VAP", 0.0, Nothing, Nothing)

        If Output Is Nothing Then
            ' A missing flash result is replaced by a 1x5x1 array holding zero, so the later reads
            ' of (0,4,0) are always valid.
            ReDim Output(0, 4, 0)
            Output(0, 4, 0) = 0.0
        ElseIf Output(0, 4, 0) = 0.0 Then
            ' When the flash runs but finds no temperature, a bisection search from TSAT is tried;
            ' element 2 of its result flags success and element 1 holds the temperature.
            Dim RefinedTSAT() As Double = LocateBubblePointTemperature_BisectionMethod(params, TSAT, P, z, "Solids Off", 0.0000001, 40.0, False)
            If RefinedTSAT(2) <> 0.0 Then
                TSAT = RefinedTSAT(1)
                Dim PhaseNames_Vap_Liq(1) As String
                PhaseNames_Vap_Liq(0) = "VAP" : PhaseNames_Vap_Liq(1) = "LIQ"
                Output = FlashCalculation_StabilityMethod(params, PhaseNames_Vap_Liq, TSAT, P, z, "Robust", 0.0, False)
                Output(0, 4, 0) = TSAT
            End If
        End If

        'Bubble point temperature
        Dim TBubResult As Double = Output(0, 4, 0)

        'Check if the value returned is a valid response otherwise recalculate from pressure temperature
        'and composition
        If TBubResult <> 0.0 Then
            ' Just below a bubble point the feed should be all liquid; if it is still two-phase
            ' both 0.1 K and 1 K below the result, the temperature is cleared to zero.
            Dim SysCheck(,) As Double = VapourLiquidEquilibrium(params, TBubResult - 0.1, P, z, "Check", params.BIP_Calculations)
            Dim Ybub As Double = SysCheck(0, 0), Xbub As Double = SysCheck(1, 0)
            'If phase distribution correctly located check ith and other values
            If Ybub <> 0.0 And Xbub <> 0.0 Then
                SysCheck = VapourLiquidEquilibrium(params, TBubResult - 1.0, P, z, "Check", params.BIP_Calculations)
                Ybub = SysCheck(0, 0) : Xbub = SysCheck(1, 0)
                If Ybub <> 0.0 And Xbub <> 0.0 Then
                    Output(0, 4, 0) = 0.0
                End If
            End If
        End If

        'Create additional check to locate the region along the phase envelope near the point of low total pressure
        Dim Psat_LowPressure() As Double = FindLowestSaturationTemperature(params, P, z)

        'Phase arrays and the output must be initialised, if no solutions exist output is given as an array
        If Output(0, 4, 0) < Psat_LowPressure(0) Then
            Dim PhaseNames_Vap_Liq(1) As String
            PhaseNames_Vap_Liq(0) = "VAP" : PhaseNames_Vap_Liq(1) = "LIQ"
            Dim TBub As Double = Psat_LowPressure(0)

            If Output(0, 4, 0) = 0.0 Then
                If Math.Abs(Psat_LowPressure(0) - Psat_LowPressure(2)) > 20 Then
                    TBub = Psat_LowPressure(0)
                End If
            End If

            Output = FlashCalculation_StabilityMethod(params, PhaseNames_Vap_Liq, TBub, P, z, "Robust", 0.0, False)
            Dim SolutionsExist As Boolean = False

            If Output IsNot Nothing Then
                ' A real flash result has more than one element, which separates it from a
                ' single-element failure marker.
                If Output.Length > 1 Then
                    SolutionsExist = True
                    Output(0, 4, 0) = TBub
                End If
            End If

            'Check if solution exists then close to lowest pressure check
            If SolutionsExist = True And P < params.Pc.Min And params.NComps <= 1 Then
                'Locate vapour phase formation point using bisection check
                ReDim PhaseNames_Vap_Liq(0)
                PhaseNames_Vap_Liq(0) = "LIQ"
                TSAT = Psat_LowPressure(0)
                Output = FlashCalculation_StabilityMethod(params, PhaseNames_Vap_Liq, TBub - 0.001, P, z, "Simple", TSAT, False)
                Output(0, 4, 0) = TBub

            ElseIf SolutionsExist = True And params.NComps > 1 Then

                Dim Vfest As Double = Output(0, 0, 0), Wfest As Double = Output(2, 0, 0)
                Dim TVapMin As Double
                Dim TBubSat As Double = TSAT
                Dim Psat2 As Double = Psat_LowPressure(0)

                ' The swap makes TBubSat the lower bound and Psat2 the upper: with TSAT = 300 and
                ' a lowest saturation temperature of 280, TBubSat = 280, Psat2 = 300 and the
                ' search range runs from 310 down to 280.
                If TBubSat > Psat2 Then
                    TBubSat = Psat2
                    Psat2 = TSAT
                End If

                TVapMin = CType(FindVapourMinimumWithSolids_SetRange(params, z, P, Psat2 + 10, TBubSat), Double())(0)
                ' The solid-liquid-vapour equilibrium is evaluated at the minimum found, and that
                ' temperature becomes the reported bubble point.
                Output = SLV_Equilibrium_Improved(params, TVapMin, P, z, TVapMin + 1, False)
                Output(0, 4, 0) = TVapMin

                Dim Liq_Vap_Range As Double = 5
                Dim VapPhases(,) As Double
                Dim TVap(Liq_Vap_Range) As Double, Zvap_2_Liq(Liq_Vap_Range) As Double
                TVap(0) = TBubSat

                ' Six evenly spaced temperatures span the range: from 280 to 300 the step is 4 K,
                ' giving 280, 284 and so on up to 300.
                For i As Double = 0 To Liq_Vap_Range
                    TVap(i) = TVap(0) + i * (Psat2 - TBubSat) / Liq_Vap_Range
                    VapPhases = VapourLiquidEquilibrium(params, TVap(i), P, z, "Check", params.BIP_Calculations)
                    Zvap_2_Liq(i) = VapPhases(0, 0)
                Next
            End If
        End If

        'Assign array if output(0 is not an array)
        Dim Zero_Solutions As Boolean = False
        ' A missing result, or one with at most one element, counts as no solution.
        If Output IsNot Nothing Then
            If Output.Length <= 1 Then
                Zero_Solutions = True
            End If
        Else
            Zero_Solutions = True
        End If

        If Zero_Solutions = True Then
            ' params is passed ByRef, so the flag and the method name stay visible to the caller
            ' after this call returns.
            params.DeveloperCheckSet = True
            params.DeveloperCheckMessage = "BubblePoint_GibbsEnergyMinimisation"
        End If

        Return Output
    End Function

#End Region

End Module
