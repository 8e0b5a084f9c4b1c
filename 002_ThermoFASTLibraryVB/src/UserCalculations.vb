Imports ThermoFAST_Library_VB.CalculationData

''' <summary>
''' Batch entry points that each walk the points 0 to params.NFlash of the CalculationParameters
''' passed ByRef. For every point they read the pressure, temperature and composition, and they put
''' results either into a returned array or into output fields of params. Pressures are read scaled
''' by 1000 * 1000, so an input of 5 is used as 5,000,000.
''' </summary>
Public Module UserCalculations

#Region "Bulk Calculation Functions"

    ''' <summary>
    ''' Returns VLX indexed as (point, phase row 0 to 4, slot). Slot 0 holds the row's density, slot
    ''' 1 holds the row's amount, and slots 2 onward hold component fractions placed by each
    ''' component's position in Listed_CompName. A skipped point is marked by VLX(i, 0, 0) = -1000.
    ''' Only the cubic EOS branch fills a row, so other model types leave the row at zeros.
    ''' </summary>
    Public Function FlashCalculations(ByRef params As CalculationParameters) As Double(,,)

        Dim Composition() As Double
        Dim PTx(1, 1) As Double
        ' The last dimension is sized from params.Listed_NComps and gives two leading slots plus
        ' one slot per listed component.
        Dim VLX(params.NFlash, 4, params.Listed_NComps + 1 + 1) As Double
        ReDim params.SolidsinMixtureNumber(params.NFlash)
        Dim T, P As Double
        Dim TotalMoles As Double
        Dim count As Integer
        Dim SolidComponentDens() As Double
        Dim SolidAmount As Double

        For i As Integer = 0 To params.NFlash

            T = params.Temperature(i)
            P = params.Pressure(i) * 1000 * 1000

            ' Skip rules: a zero composition total is always skipped. "Flash" needs both T and P
            ' non-zero. Bubble or dew needs exactly one of them to be zero, and that one is the
            ' value solved for. For example, Bubble with T = 0 and P = 5e6 runs, but T = 300 with
            ' P = 5e6 is skipped.
            If params.OverallCompositionTotal(i) = 0 Or
               (params.FlashType = "Flash" And (T = 0 Or P = 0)) Or
               (params.FlashType <> "Flash" And Not (T = 0 And P <> 0 Or P = 0 And T <> 0)) Then

                VLX(i, 0, 0) = -1000

            Else
                ReDim Composition(params.Listed_NComps)

                For j As Integer = 0 To params.Listed_NComps
                    Composition(j) = params.OverallComposition(i, j)
                Next

                TotalMoles = 0
                count = 0

                ' Normalising is repeated until the sum is exactly 1. Floating-point rounding can
                ' leave a sum such as 0.9999999999999999, so the cap of 10 passes stops the loop
                ' from running forever.
                Do Until TotalMoles = 1 Or count = 10
                    Composition = Normalise(Composition)
                    TotalMoles = 0
                    For j As Integer = 0 To params.Listed_NComps
                        TotalMoles = TotalMoles + Composition(j)
                    Next
                    count = count + 1
                Loop

                If params.SelectedModel_EOS.Type = EOSModelType.Cubic Then

                    ' The active-component arrays are built from this point's non-zero components,
                    ' and the zeros are then removed. This lets Composition line up with
                    ' params.NComps and params.CompName, which the loops below use.
                    params.PopulateActiveComponentArrays_SpecificComposition(Composition)

                    Composition = RemoveZeroEmpty_Double(Composition)

                    ' SLE interaction parameters are chosen whenever a solid model is enabled, and
                    ' VLE parameters otherwise.
                    If params.SelectedModel_SolidEquilibrium <> SE_TurnOffSolids Then
                        params.BIP_Calculations = BIPType.SLE
                    Else
                        params.BIP_Calculations = BIPType.VLE
                    End If

                    ' PTx comes back with rows 0 to 4. Column 0 holds each row's amount and
                    ' columns 1 onward hold that row's component fractions, as read below.
                    If params.FlashType = "Flash" Then
                        PTx = MultiPhaseEquilibrium(params, T, P, Composition)
                    Else

                        Dim TBub, TDew As Double
                        Dim PBub, PDew As Double
                        Dim Pmix As Double
                        Dim HoldBIP As BIPType

                        Dim IsBubbleDewPointBasedonTemperature As Boolean

                        ' Saturation searches are temperature-based only when SLE parameters were
                        ' selected above. Otherwise the flag stays False.
                        If params.BIP_Calculations = BIPType.SLE Then
                            IsBubbleDewPointBasedonTemperature = True
                        ElseIf params.BIP_Calculations = 0 Then
                            IsBubbleDewPointBasedonTemperature = False
                        End If

                        Dim LowestSaturationPoint As Double()

                        Dim SaturationPointFound As Boolean = False

                        ' Repeats the saturation search until a result is accepted.
                        ' BIP_Calculations is reset to VLE at the start of every pass.
                        Do While Not SaturationPointFound

                            params.BIP_Calculations = BIPType.VLE

                            Dim Phases() As String = {"VAP", "LIQ"}

                            Dim XYTemp As Double(,,) = Nothing

                            If params.FlashType = "Bubble" Then
                                If T = 0 Then
                                    XYTemp = BubblePointTemperature_FULL(params, P, Composition, params.FindLastPoint_PE, True, IsBubbleDewPointBasedonTemperature)
                                ElseIf P = 0 Then
                                    XYTemp = BubblePointPressure_FULL(params, T, Composition, params.FindLastPoint_PE, True, IsBubbleDewPointBasedonTemperature)
                                End If
                            ElseIf params.FlashType = "Dew" Then
                                If T = 0 Then
                                    XYTemp = DewPointTemperature_FULL(params, P, Composition, params.FindLastPoint_PE, True, IsBubbleDewPointBasedonTemperature)
                                ElseIf P = 0 Then
                                    XYTemp = DewPointPressure_FULL(params, T, Composition, params.FindLastPoint_PE, True, IsBubbleDewPointBasedonTemperature)
                                End If
                            End If

                            ' In XYTemp, the first index is the row, [r, 0, 0] is the row amount
                            ' and [r, 1, n] is component n. Element [0, 4, 0] carries the solved
                            ' temperature or pressure.
                            TBub = XYTemp(0, 0, 0)
                            PBub = XYTemp(1, 0, 0)
                            TDew = XYTemp(2, 0, 0)
                            PDew = XYTemp(3, 0, 0)
                            Pmix = XYTemp(4, 0, 0)

                            ' PTx is reshaped into the same rows-by-(amount + components) layout
                            ' that MultiPhaseEquilibrium returns, so the code below reads both
                            ' paths the same way.
                            ReDim PTx(4, 1 + params.NComps)

                            PTx(0, 0) = TBub
                            PTx(1, 0) = PBub
                            PTx(2, 0) = TDew
                            PTx(3, 0) = PDew
                            PTx(4, 0) = Pmix

                            For n As Integer = 0 To params.NComps
                                PTx(0, n + 1) = XYTemp(0, 1, n)
                                PTx(1, n + 1) = XYTemp(1, 1, n)
                                PTx(2, n + 1) = XYTemp(2, 1, n)
                                PTx(3, n + 1) = XYTemp(3, 1, n)
                                PTx(4, n + 1) = XYTemp(4, 1, n)
                            Next

                            ' A zero dew-point amount together with a non-zero BIP setting leaves
                            ' SaturationPointFound False, so the loop runs again. Otherwise the
                            ' solved value is written back into params and used as this point's T
                            ' or P.
                            If PDew = 0 And params.BIP_Calculations <> 0 Then
                                params.BIP_Calculations = BIPType.VLE
                            Else
                                If T = 0 Then
                                    params.Temperature(i) = XYTemp(0, 4, 0)
                                    T = XYTemp(0, 4, 0)
                                ElseIf P = 0 Then
                                    params.Pressure(i) = XYTemp(0, 4, 0)
                                    P = XYTemp(0, 4, 0)
                                End If
                                SaturationPointFound = True
                            End If

                            ' When solids are enabled and warnings are requested, SLE parameters
                            ' are swapped in temporarily. The lowest saturation temperature at P
                            ' is found and a solid-liquid-vapour equilibrium is run. A non-zero
                            ' row-3 amount flags this point, and the whole run, as containing
                            ' solids. HoldBIP then restores the previous setting.
                            If params.SelectedModel_SolidEquilibrium <> SE_TurnOffSolids And T <> 0 And P <> 0 And params.WarnMeOfSolidsinPhases Then
                                HoldBIP = params.BIP_Calculations
                                params.BIP_Calculations = BIPType.SLE
                                LowestSaturationPoint = FindLowestSaturationTemperature(params, P, Composition)
                                If CType(SLV_Equilibrium_Improved(params, T, P, Composition, LowestSaturationPoint(0), False), Double(,,))(3, 0, 0) <> 0 Then
                                    params.SolidsinMixtureNumber(i) = True
                                    params.SolidsFoundinPhaseCalculations = True
                                End If
                                params.BIP_Calculations = HoldBIP
                            Else
                                params.BIP_Calculations = BIPType.VLE
                            End If

                        Loop
                    End If

                    ' The solid model is saved because it may be switched off just below. It is
                    ' restored after the density calls, so later points still see the user's
                    ' choice.
                    Dim HoldMyModel As SolidEquilibriumModel

                    HoldMyModel = params.SelectedModel_SolidEquilibrium

                    ' For a flash in which rows 3 and 4 both came back empty, the flash is
                    ' repeated with solids off and VLE parameters. The densities that follow then
                    ' use that setting.
                    If params.SelectedModel_SolidEquilibrium <> SE_TurnOffSolids And PTx(3, 0) = 0 And PTx(4, 0) = 0 And params.FlashType = "Flash" Then
                        params.SelectedModel_SolidEquilibrium = SE_TurnOffSolids
                        params.BIP_Calculations = BIPType.VLE
                        PTx = MultiPhaseEquilibrium(params, T, P, Composition)
                    End If

                    ' Each PTx row is split into its own composition vector. PhaseAmount holds the
                    ' row-2 fractions rather than amounts.
                    Dim PhaseAmount(params.NComps), VapFrac_Temp(params.NComps), LiqFrac_Temp(params.NComps), SolFrac_Temp(params.NComps), UnWaxLiqFrac_Temp(params.NComps) As Double

                    For n As Integer = 0 To params.NComps
                        VapFrac_Temp(n) = PTx(0, n + 1)
                        PhaseAmount(n) = PTx(2, n + 1)
                        LiqFrac_Temp(n) = PTx(1, n + 1)
                        SolFrac_Temp(n) = PTx(3, n + 1)
                        UnWaxLiqFrac_Temp(n) = PTx(4, n + 1)
                    Next

                    ' Density is the reciprocal of the CubicEOS density result divided by 1000.
                    ' For example, a result of 0.0001 gives 1 / 0.0001 / 1000 = 10. Row 2 is
                    ' evaluated as a liquid.
                    VLX(i, 0, 0) = 1 / CubicEOS(params, EOSFlashType.PT, T, P, VapFrac_Temp, EOSPhaseType.Vapour, EOSCalculationType.Density, params.BIP_Calculations) / 1000
                    VLX(i, 1, 0) = 1 / CubicEOS(params, EOSFlashType.PT, T, P, LiqFrac_Temp, EOSPhaseType.Liquid, EOSCalculationType.Density, params.BIP_Calculations) / 1000
                    VLX(i, 2, 0) = 1 / CubicEOS(params, EOSFlashType.PT, T, P, PhaseAmount, EOSPhaseType.Liquid, EOSCalculationType.Density, params.BIP_Calculations) / 1000
                    params.SelectedModel_SolidEquilibrium = HoldMyModel

                    SolidAmount = PTx(3, 0)

                    ' The solid density (kmol/m³) is a weighted sum over the solid components of
                    ' their fraction within the solid times the pure-solid density (kg/m³) divided
                    ' by the molar mass. For example, fractions of 0.25 and 0.75 with densities
                    ' giving 1 and 2 after the division combine to 0.25*1 + 0.75*2 = 1.75.
                    If SolidAmount <> 0 Then
                        ReDim SolidComponentDens(params.NComps)

                        ' count is reused here to tally how many components have a non-zero solid
                        ' fraction.
                        count = 0

                        VLX(i, 3, 0) = 0

                        For j As Integer = 0 To params.NComps
                            If SolFrac_Temp(j) <> 0 Then
                                count = count + 1
                                SolidComponentDens(j) = PureSolidDensity(params, j, T) / params.MWi(j)

                                VLX(i, 3, 0) += SolFrac_Temp(j) * SolidComponentDens(j)
                            Else
                                SolidComponentDens(j) = 0
                            End If
                        Next

                        If count > 1 Then

                        End If
                    Else
                        VLX(i, 3, 0) = 0
                    End If

                    ' The row-4 density is evaluated only when that row has a non-zero amount, and
                    ' is 0 otherwise.
                    If PTx(4, 0) <> 0 Then
                        VLX(i, 4, 0) = 1 / CubicEOS(params, EOSFlashType.PT, T, P, UnWaxLiqFrac_Temp, EOSPhaseType.Liquid, EOSCalculationType.Density, params.BIP_Calculations) / 1000
                    Else
                        VLX(i, 4, 0) = 0
                    End If

                    For n As Integer = 0 To 4
                        VLX(i, n, 1) = PTx(n, 0)
                    Next

                    ' Each active component is matched by name to its index in Listed_CompName and
                    ' stored at that index + 2. Every CompName must appear in Listed_CompName, or
                    ' the search runs past the end of the list and throws.
                    For n As Integer = 0 To 4
                        For m As Integer = 0 To params.NComps
                            Dim ElementNumber As Integer = 0
                            While params.CompName(m) <> params.Listed_CompName(ElementNumber)
                                ElementNumber = ElementNumber + 1
                            End While
                            VLX(i, n, ElementNumber + 2) = PTx(n, m + 1)
                        Next
                    Next

                End If

            End If

        Next

        Return VLX

    End Function

    ''' <summary>
    ''' For each point that has a solid condition, builds a composition and asks
    ''' LocateMaximumSoluteConcentration for the highest concentration of the chosen solute at that
    ''' T and P. The result is a table of strings, 6 rows by (5 + 3 * (Listed_NComps + 1)) columns, which
    ''' is copied into params. Other points get "-" and -1.
    ''' </summary>
    Public Function SolidConcentrationCalculations(ByRef params As CalculationParameters)

        Dim P, T As Double
        Dim Comp() As Double
        Dim maxLocateValues As String(,)

        ' The output is reallocated on every call. CalculationPointsComplete restarts at 0 and
        ' rises by one per point, so callers can track progress.
        params.SolidConcentration_GlobalOutput_3D = New String(params.NFlash, 5, 4 + 3 * (params.Listed_NComps + 1)) {}
        params.CalculationPointsComplete = 0

        For i As Integer = 0 To params.NFlash
            ' A Listed_NComps of 1 is allowed even when the composition total is zero, because in
            ' that case the solvent entry is set to 1 below.
            If params.SolidConditionExists(i) And (params.OverallCompositionTotal(i) <> 0 Or params.Listed_NComps = 1) And params.Listed_NComps > 0 Then

                ReDim Comp(params.Listed_NComps)

                For j As Integer = 0 To params.Listed_NComps
                    Comp(j) = params.OverallComposition(i, j)

                    ' The solute is seeded at 1E-100. That seed is below the 1E-50 cut-off in the
                    ' next loop, so the solute always enters the search at exactly 0.
                    If params.SaveList_CompName(j) = params.SolidSearch_Solute Then
                        Comp(j) = 1.0E-100
                    End If

                    ' When there are two listed components, the non-solute component is forced to
                    ' 1, so the search starts from that component alone.
                    If params.SaveList_CompName(j) <> params.SolidSearch_Solute And params.Listed_NComps = 1 Then
                        Comp(j) = 1
                    End If
                Next

                For j As Integer = 0 To params.Listed_NComps
                    If Comp(j) < 1.0E-50 Then
                        Comp(j) = 0
                    End If
                Next

                P = params.Pressure(i) * 1000 * 1000
                T = params.Temperature(i)

                maxLocateValues = LocateMaximumSoluteConcentration(params, T, P, Comp, params.SolidSearch_Solute, 1, 0.000000001, 0.001)
                For j As Integer = 0 To 5
                    For k As Integer = 0 To 4 + 3 * (params.NComps + 1)
                        params.SolidConcentration_GlobalOutput_3D(i, j, k) = maxLocateValues(j, k)
                    Next
                Next

            Else
                ' Numbers stored here become strings, so the skipped marker reads as "-" followed
                ' by "-1".
                params.SolidConcentration_GlobalOutput_3D(i, 0, 0) = "-"
                params.SolidConcentration_GlobalOutput_3D(i, 0, 1) = -1
                params.SolidConcentration_GlobalOutput_3D(i, 5, 1) = -1

            End If

            params.CalculationPointsComplete += 1
        Next

        Return params.SolidConcentration_GlobalOutput_3D

    End Function

    ''' <summary>
    ''' For each point that has a solid condition, runs a Gibbs-energy search. It either finds the
    ''' solid region at the given pressure or, in bubble-point mode, finds a solid bubble point
    ''' whose pressure, taken from output [4, 2], replaces params.Pressure(i). The resulting string
    ''' table is copied into Solid_GlobalOutput_3D, and skipped points are marked -1000.
    ''' </summary>
    Public Function SolidTemperatureCalculations(ByRef params As CalculationParameters)

        Dim P As Double

        Dim GibbsEnergyMinimisationOutput As String(,)

        params.Solid_GlobalOutput_3D = New String(params.NFlash, 4, 4 + 3 * (params.Listed_NComps + 1)) {}
        params.CalculationPointsComplete = 0

        For i As Integer = 0 To params.NFlash
            If params.SolidConditionExists(i) And params.OverallCompositionTotal(i) <> 0 Then
                Dim Composition(params.Listed_NComps) As Double

                For j As Integer = 0 To params.Listed_NComps
                    Composition(j) = params.OverallComposition(i, j)
                Next
                params.PopulateActiveComponentArrays_SpecificComposition(Composition)
                Composition = RemoveZeroEmpty_Double(Composition)

                ' In bubble-point mode P is not read from the input, because the bubble-point
                ' finder chooses the pressure itself.
                If params.SolidBubblePointCalculation = False Then
                    P = params.Pressure(i) * 1000 * 1000
                End If

                If GibbsMinimisation_On = True Then
                    ' With one active component (NComps = 0) and bubble-point mode on, no search
                    ' runs. Instead the pressure is set to -1, and that value is what selects the
                    ' "-" filler below.
                    If params.NComps = 0 And params.SolidBubblePointCalculation = False Then
                        GibbsEnergyMinimisationOutput = SolidRegionFinder_GibbsEnergyMinimisation(params, P, Composition, False, False)
                    ElseIf params.SolidBubblePointCalculation = False Then
                        Dim vals As String() = {"VAP", "LIQ", "SOL"}
                        GibbsEnergyMinimisationOutput = SolidRegionFinder_GibbsEnergyMinimisation(params, P, Composition, False, False)
                    ElseIf params.NComps > 0 Then
                        GibbsEnergyMinimisationOutput = SolidBubblePointFinder_GibbsEnergyMinimisation(params, Composition, 100)
                        params.Pressure(i) = GibbsEnergyMinimisationOutput(4, 2)
                    Else
                        params.Pressure(i) = -1
                    End If
                Else
                    params.DeveloperCheckSet = True
                    params.DeveloperCheckMessage = "Contact Developer: developer@support.example"
                End If

                If params.Pressure(i) <> -1 AndAlso GibbsEnergyMinimisationOutput IsNot Nothing Then
                    Dim x As Integer = 3

                    ' Rows 0 to 4 are copied when the search output has more than one row, and
                    ' rows 0 to 3 otherwise.
                    If GibbsEnergyMinimisationOutput.GetLength(0) - 1 <> 0 Then
                        x = 4
                    End If

                    For j As Integer = 0 To x
                        For k As Integer = 0 To 4 + 3 * (params.NComps + 1)
                            params.Solid_GlobalOutput_3D(i, j, k) = GibbsEnergyMinimisationOutput(j, k)
                        Next
                    Next
                Else
                    For j As Integer = 0 To 3
                        For k As Integer = 0 To 4 + 3 * (params.NComps + 1)
                            params.Solid_GlobalOutput_3D(i, j, k) = "-"
                        Next
                    Next
                    params.Solid_GlobalOutput_3D(i, 0, 0) = "-1000"
                End If

            Else
                ' -1000 is stored as the string "-1000" and marks a point that was not computed.
                params.Solid_GlobalOutput_3D(i, 0, 0) = -1000

            End If

            params.CalculationPointsComplete += 1
        Next

        Return params.Solid_GlobalOutput_3D

    End Function

    ''' <summary>
    ''' Finds hydrate formation conditions at each point's pressure. Models whose name contains
    ''' "Gravity" or "Distribution" use the correlation inputs. Any other model first runs a
    ''' bubble-point minimisation and passes its result to the non-ideal hydrate model.
    ''' params.Calculation goes from "Started" to "Finished", or to "Failed" if the non-ideal model
    ''' returns nothing.
    ''' </summary>
    Public Sub MultipleHydrateFormationConditions(ByRef params As CalculationParameters)

        Try

            params.Calculation = "Started"

            ' Both output tables are sized with Listed_NComps. NComps is
            ' overwritten with Listed_NComps right after this.
            params.HydrateOutputs = New String(params.NFlash, 12 + params.Listed_NComps) {}
            params.HydrateMolFractionOutputs = New String(params.NFlash, 4, params.Listed_NComps + 1) {}

            Dim Output(,) As Double
            Dim Composition(params.NComps) As Double

            params.NComps = params.Listed_NComps

            For i As Integer = 0 To params.NFlash

                ' A point is evaluated only when a hydrate condition is set, water is present and
                ' the composition is non-zero.
                If params.HydrateConditionExists(i) = True And
                        params.WaterPresentFluid(i) = True And
                        params.OverallCompositionTotal(i) <> 0 Then

                    Dim HydType As String

                    ReDim Composition(params.Listed_NComps)

                    For j As Integer = 0 To params.Listed_NComps
                        Composition(j) = params.OverallComposition(i, j)
                    Next

                    ' "Yes" remains the hydrate type for the correlation models. Only the
                    ' non-ideal path reports a crystal structure.
                    HydType = "Yes"

                    If params.SelectedModel_Hydrates.Contains("Gravity") Or
                            params.SelectedModel_Hydrates.Contains("Distribution") Then

                        params.PopulateActiveComponentArrays_SpecificComposition(Composition)
                        Composition = RemoveZeroEmpty_Double(Composition)

                        If params.SelectedModel_Hydrates.Contains("Gravity") Then
                            Output = HydrateWaterCalculations.GasGravity_Hydrate_Input(params, True, 0.001, params.Pressure(i) * 1000 * 1000, Composition)
                        Else
                            Output = HydrateWaterCalculations.DistributionCoefficient_Hydrate_Input(params, True, 0.001, params.Pressure(i) * 1000 * 1000, Composition)
                        End If

                    Else

                        params.PopulateActiveComponentArrays_SpecificComposition(Composition)
                        Composition = RemoveZeroEmpty_Double(Composition)

                        ' SLE parameters are set before the bubble-point minimisation. Its element
                        ' [0, 4, 0] is handed to the hydrate model as the vapour fraction.
                        params.BIP_Calculations = BIPType.SLE
                        Dim Vals As String() = {"VAP", "LIQ"}

                        Dim Vapfrac As Double = CType(BubblePoint_GibbsEnergyMinimisation(params, Vals, params.Pressure(i) * 1000 * 1000, Composition), Double(,,))(0, 4, 0)
                        Output = HydrateWaterCalculations.HydrateEquilibrium_NonIdealModel(params, params.Pressure(i) * 1000 * 1000, "Temperature", Composition, Vapfrac)

                        ' A Nothing result stops the whole batch, not just this point. Progress is
                        ' set to the full point count, a message is stored for the caller, the
                        ' status becomes "Failed", and no later points are processed.
                        If Output Is Nothing Then
                            params.CalculationPointsComplete = params.HydrateOutputs.GetLength(0)

                            params.OutputMessage = New CalculationData.CalculationOutputMessage("This software tool is only designed for low water content." & vbCrLf & vbCrLf & "If hydrate equilibrium is desired please ensure the ratio of water to potential guest components is less than 4:1.", MsgBoxStyle.Information, "ThermoFAST: Calculation Terminated at #" & CStr(i + 1))
                            params.Calculation = "Failed"
                            Exit Sub
                        End If

                        ' A structure code of 0, 1 or 2 in Output(5, 0) maps to Structure I, II or
                        ' H. Any other value leaves "Yes".
                        If Output(5, 0) = 0 Then
                            HydType = "Structure I"
                        ElseIf Output(5, 0) = 1 Then
                            HydType = "Structure II"
                        ElseIf Output(5, 0) = 2 Then
                            HydType = "Structure H"
                        End If

                    End If

                    ' Column layout: 0 is the point label, 1 the input pressure, 3 the hydrate
                    ' type or "No", 4 the frozen component, 5 the rounded Output(0, 0), 6 to 10
                    ' the row amounts, 11 a note, and 12 onward the row-5 fractions.
                    params.HydrateOutputs(i, 0) = CStr(i + 1) & "            "
                    params.HydrateOutputs(i, 1) = params.Pressure(i)
                    params.HydrateOutputs(i, 2) = ""

                    ' A negative Output(0, 0) is reported as an error from the external model.
                    ' Columns 3 and 4 get the error text and the rest of the row is blanked.
                    If Output(0, 0) < 0 Then
                        params.HydrateOutputs(i, 3) = "Error Returned: TREND 3.0"
                        params.HydrateOutputs(i, 4) = "Error Returned: TREND 3.0"

                        For k As Integer = 5 To 12 + params.Listed_NComps
                            params.HydrateOutputs(i, k) = ""
                        Next
                    Else
                        ' params.HydratesFormed, as left by the model calls above, decides between
                        ' reporting the hydrate type and reporting what froze instead.
                        If params.HydratesFormed = True Then

                            params.HydrateOutputs(i, 3) = HydType
                            params.HydrateOutputs(i, 4) = "No"
                            params.HydrateOutputs(i, 11) = ""

                        Else

                            params.HydrateOutputs(i, 3) = "No"
                            Dim HasWaterFroze As String = ""
                            ' The last component with a non-zero row-4 fraction is reported.
                            ' "Water" is shown as "Ice".
                            For k As Integer = 0 To params.Listed_NComps
                                If Output(4, 1 + k) <> 0 Then
                                    HasWaterFroze = params.CompName(k)
                                End If
                            Next
                            If HasWaterFroze = "Water" Then
                                HasWaterFroze = "Ice"
                            End If

                            params.HydrateOutputs(i, 4) = HasWaterFroze
                            params.HydrateOutputs(i, 11) = "Not Applicable"
                        End If

                        params.HydrateOutputs(i, 5) = Math.Round(Output(0, 0), 3)

                        ' Display columns are rounded to 8 places, while HydrateMolFractionOutputs
                        ' keeps the unrounded values.
                        For j As Integer = 0 To 4
                            params.HydrateOutputs(i, 6 + j) = CStr(Math.Round(Output(1 + j, 0), 8))
                            params.HydrateMolFractionOutputs(i, j, 0) = CStr(Output(1 + j, 0))
                        Next

                        For k As Integer = 0 To params.Listed_NComps
                            params.HydrateOutputs(i, 12 + k) = Math.Round(Output(5, k + 1), 8)
                        Next

                        For j As Integer = 0 To 4
                            For k As Integer = 0 To params.Listed_NComps
                                params.HydrateMolFractionOutputs(i, j, 1 + k) = CStr(Output(1 + j, k + 1))
                            Next
                        Next
                    End If
                Else
                    ' Skipped points are marked with "-1000" in both the hydrate and frozen
                    ' columns.
                    params.HydrateOutputs(i, 3) = "-1000"
                    params.HydrateOutputs(i, 4) = "-1000"
                End If

                params.CalculationPointsComplete += 1

            Next

            params.Calculation = "Finished"

        Catch ex As Exception
            ' Any exception ends with the status "Failed", keeping whatever rows were
            ' filled before the failure.
            params.Calculation = "Failed"
        End Try

    End Sub

#End Region

End Module
