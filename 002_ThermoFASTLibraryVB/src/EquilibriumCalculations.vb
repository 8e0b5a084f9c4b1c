Imports System.Math
Imports ThermoFAST_Library_VB.CalculationData
Imports ThermoFAST_Library_VB.EquationsOfState

''' <summary>
''' Fluid phase equilibrium at fixed temperature and pressure: first estimates of the equilibrium
''' ratios (Wilson, Elliott-Lira, ideal distribution coefficients between named phases), the
''' vapour-liquid flash on the selected cubic equation of state, and the solid-liquid-vapour
''' equilibrium built on it. Temperatures are in K, pressures in Pa, and compositions run over the
''' active components 0 to params.NComps.
''' </summary>
Public Module EquilibriumCalculations

#Region "Equilibrium ratio estimates"

    ''' <summary>
    ''' Wilson equilibrium ratios Ki = (Pci / P)·exp(5.373·(1 + ωi)·(1 − Tci / T)).
    ''' </summary>
    ''' <param name="P">Pressure (Pa)</param>
    ''' <param name="T">Temperature (K)</param>
    ''' <returns>K of each active component, indices 0 to params.NComps</returns>
    Public Function Wilson_EstimateEquilibriumCoefficients(ByRef params As CalculationParameters, ByVal P As Double, ByVal T As Double) As Double()
        Dim K(params.NComps) As Double
        For i As Integer = 0 To params.NComps
            K(i) = params.Pc(i) / P * Exp(5.373 * (1 + params.w(i)) * (1 - params.Tc(i) / T))
        Next
        Return K
    End Function

    ''' <summary>
    ''' Elliott-Lira short-cut equilibrium ratios Ki = (Pci / P)·10^(7/3·(1 + ωi)·(1 − Tci / T)),
    ''' used where the Wilson estimate has failed.
    ''' </summary>
    ''' <param name="P">Pressure (Pa)</param>
    ''' <param name="T">Temperature (K)</param>
    ''' <returns>K of each active component, indices 0 to params.NComps</returns>
    Public Function Elliot_EstimateEquilibriumCoefficients(ByRef params As CalculationParameters, ByVal P As Double, ByVal T As Double) As Double()
        Dim K(params.NComps) As Double
        For i As Integer = 0 To params.NComps
            K(i) = params.Pc(i) / P * 10 ^ (7.0 / 3.0 * (1 + params.w(i)) * (1 - params.Tc(i) / T))
        Next
        Return K
    End Function

    ''' <summary>
    ''' Composition-independent distribution coefficients between the named phases ("VAP", "LIQ",
    ''' "AQU", "HYD-sI", "HYD-sII", "HYD-sH"). Vapour-liquid ratios come from Wilson (water from its
    ''' own correlation in bar), vapour-aqueous ratios from VapourAqueous_EquilibriumCoefficient and
    ''' vapour-hydrate ratios from EstimateHydrateEquilibriumCoefficient.
    ''' </summary>
    ''' <param name="PhaseNames">The phases considered</param>
    ''' <param name="ReferencePhase">The phase the coefficients are relative to</param>
    ''' <param name="Mode">"Robust" drops the vapour or liquid phase when the ideal vapour-liquid split of z leaves it absent; "Default" keeps every phase</param>
    ''' <param name="X">Not used; callers pass 0</param>
    ''' <returns>One row per phase kept: column 0 the phase name, column 1 "True" for the reference phase, columns 2 to NComps + 2 the
    ''' coefficient x(phase) / x(reference) of each component</returns>
    Public Function IdealDistributionCoefficients(ByRef params As CalculationParameters, ByVal PhaseNames() As String, ByVal ReferencePhase As String, ByVal Mode As String,
                                                  ByVal T As Double, ByVal P As Double, ByVal z() As Double, ByVal X As Double) As String(,)
        ' Each phase first gets its ratio vapour / phase, KV(phase); VAP has 1.
        Dim KV(PhaseNames.Length - 1)() As Double
        Dim Kvl() As Double = Wilson_EstimateEquilibriumCoefficients(params, P, T)
        For i As Integer = 0 To params.NComps
            If params.CompName(i) = "Water" Then
                Kvl(i) = (-133.67 + 0.63288 * T) / ConvertPhysicalUnit(P, Pascals, Bars) + 0.00319211 * ConvertPhysicalUnit(P, Pascals, Bars)
            End If
        Next
        Dim Kva() As Double = Nothing
        For iPhase As Integer = 0 To PhaseNames.Length - 1
            Dim K(params.NComps) As Double
            Select Case PhaseNames(iPhase)
                Case "VAP"
                    For i As Integer = 0 To params.NComps : K(i) = 1.0 : Next
                Case "LIQ"
                    K = Kvl.Clone()
                Case "AQU", "HYD-sI", "HYD-sII", "HYD-sH"
                    If Kva Is Nothing Then Kva = VapourAqueous_EquilibriumCoefficient(params, T, P)
                    If PhaseNames(iPhase) = "AQU" Then
                        K = Kva.Clone()
                    Else
                        Dim HydrateStructure As String = PhaseNames(iPhase).Substring(4)
                        Dim Kvh() As Double = EstimateHydrateEquilibriumCoefficient(params, T, P, HydrateStructure)
                        ' Water enters the hydrate lattice at the fraction it holds in ice, scaled by
                        ' the water share of each structure.
                        Dim WaterShare As Double = If(HydrateStructure = "sI", 0.88, If(HydrateStructure = "sII", 0.9, 0.94))
                        For i As Integer = 0 To params.NComps
                            If params.CompName(i) = "Water" Then
                                K(i) = Kva(i) / (WaterShare * EquilibriumCoefficientWater_IceAqueous(T, P))
                            Else
                                K(i) = Kvh(i)
                            End If
                        Next
                    End If
            End Select
            KV(iPhase) = K
        Next

        ' Robust mode: the ideal vapour-liquid split of the feed decides whether VAP or LIQ is absent.
        Dim Keep(PhaseNames.Length - 1) As Boolean
        For iPhase As Integer = 0 To PhaseNames.Length - 1 : Keep(iPhase) = True : Next
        If Mode = "Robust" And PhaseNames.Contains("VAP") And PhaseNames.Contains("LIQ") Then
            Dim Beta As Double = RachfordRice(params, z, Kvl)
            For iPhase As Integer = 0 To PhaseNames.Length - 1
                If (PhaseNames(iPhase) = "VAP" And Beta <= 0) Or (PhaseNames(iPhase) = "LIQ" And Beta >= 1) Then
                    If PhaseNames(iPhase) <> ReferencePhase Then Keep(iPhase) = False
                End If
            Next
        End If

        Dim iReference As Integer = Array.IndexOf(PhaseNames, ReferencePhase)
        Dim Rows As Integer = -1
        For iPhase As Integer = 0 To PhaseNames.Length - 1
            If Keep(iPhase) Then Rows += 1
        Next
        Dim Table(Rows, params.NComps + 2) As String
        Dim Row As Integer = 0
        For iPhase As Integer = 0 To PhaseNames.Length - 1
            If Not Keep(iPhase) Then Continue For
            Table(Row, 0) = PhaseNames(iPhase)
            Table(Row, 1) = CStr(iPhase = iReference)
            For i As Integer = 0 To params.NComps
                ' x(phase) / x(reference) = KV(reference) / KV(phase)
                Table(Row, 2 + i) = CStr(If(iReference >= 0, KV(iReference)(i), 1.0) / KV(iPhase)(i))
            Next
            Row += 1
        Next
        Return Table
    End Function

    ''' <summary>
    ''' Solves the Rachford-Rice equation Σ zi·(Ki − 1) / (1 + β·(Ki − 1)) = 0 for the vapour
    ''' fraction β by bisection, returning exactly 0 or 1 where the feed lies outside the two-phase
    ''' range of the given K.
    ''' </summary>
    Public Function RachfordRice(ByRef params As CalculationParameters, ByVal z() As Double, ByVal K() As Double) As Double
        Dim F0 As Double = 0, F1 As Double = 0
        For i As Integer = 0 To params.NComps
            F0 += z(i) * (K(i) - 1)
            F1 += z(i) * (K(i) - 1) / K(i)
        Next
        If F0 <= 0 Then Return 0.0
        If F1 >= 0 Then Return 1.0
        Dim Low As Double = 0, High As Double = 1, Beta As Double
        For Iteration As Integer = 1 To 100
            Beta = (Low + High) / 2
            Dim F As Double = 0
            For i As Integer = 0 To params.NComps
                F += z(i) * (K(i) - 1) / (1 + Beta * (K(i) - 1))
            Next
            If F > 0 Then Low = Beta Else High = Beta
            If High - Low < 1.0E-14 Then Exit For
        Next
        Return (Low + High) / 2
    End Function

#End Region

#Region "Vapour-liquid equilibrium"

    ''' <summary>
    ''' Fugacity coefficients of a phase of composition x from the selected cubic equation of state.
    ''' The composition is copied, because CubicEOS overwrites zero fractions.
    ''' </summary>
    Public Function FugacityCoefficients(ByRef params As CalculationParameters, ByVal T As Double, ByVal P As Double, ByVal x() As Double,
                                         ByVal Phase As EOSPhaseType, ByVal BIP As BIPType) As Double()
        Dim Copy() As Double = x.Clone()
        Return CType(CubicEOS(params, EOSFlashType.PT, T, P, Copy, Phase, EOSCalculationType.EquilibriumCoefficients, BIP), Double())
    End Function

    ''' <summary>
    ''' Isothermal vapour-liquid flash on the selected cubic equation of state: Wilson ratios, then
    ''' successive substitution Ki = φLi / φVi with the Rachford-Rice split. Where the split leaves
    ''' one phase, that phase holds the feed and the other row holds the incipient phase in
    ''' equilibrium with it.
    ''' </summary>
    ''' <param name="T">Temperature (K)</param>
    ''' <param name="P">Pressure (Pa)</param>
    ''' <param name="z">Feed composition</param>
    ''' <param name="Mode">"Standard" and "Check" converge fully, "Check" also returns the fugacity coefficients;
    ''' "Simple" stops at a looser tolerance and is read for its phase fractions</param>
    ''' <param name="BIP">The interaction parameter table to use</param>
    ''' <returns>Row 0 the vapour (fraction at column 0, composition at 1 to NComps + 1), row 1 the liquid; in "Check" mode row 2
    ''' holds the vapour and row 3 the liquid fugacity coefficients at columns 1 to NComps + 1. A single-phase result has exactly
    ''' 0 or 1 as fractions.</returns>
    Public Function VapourLiquidEquilibrium(ByRef params As CalculationParameters, ByVal T As Double, ByVal P As Double, ByVal z() As Double,
                                            ByVal Mode As String, ByVal BIP As BIPType) As Double(,)
        Dim N As Integer = params.NComps
        Dim K() As Double = Wilson_EstimateEquilibriumCoefficients(params, P, T)
        Dim x(N), y(N), PhiL(), PhiV() As Double
        Dim Beta As Double
        Dim Tolerance As Double = If(Mode = "Simple", 0.000001, 0.0000000001)
        Dim MaxIterations As Integer = If(Mode = "Simple", 100, 500)

        For Iteration As Integer = 1 To MaxIterations
            Beta = RachfordRice(params, z, K)
            For i As Integer = 0 To N
                x(i) = z(i) / (1 + Beta * (K(i) - 1))
                y(i) = K(i) * x(i)
            Next
            x = Normalise(x) : y = Normalise(y)
            PhiL = FugacityCoefficients(params, T, P, x, EOSPhaseType.Liquid, BIP)
            PhiV = FugacityCoefficients(params, T, P, y, EOSPhaseType.Vapour, BIP)
            Dim Change As Double = 0
            For i As Integer = 0 To N
                Dim Knew As Double = PhiL(i) / PhiV(i)
                Change += Abs(Log(Knew / K(i)))
                K(i) = Knew
            Next
            If Change < Tolerance Then Exit For
        Next

        ' A trivial solution (all K = 1) is one phase: vapour above the Kay pseudo-critical
        ' temperature, liquid below it.
        Dim SumLnK As Double = 0, Tpc As Double = 0
        For i As Integer = 0 To N
            SumLnK += Abs(Log(K(i)))
            Tpc += z(i) * params.Tc(i)
        Next
        Beta = RachfordRice(params, z, K)
        If SumLnK < 0.0001 Then Beta = If(T > Tpc, 1.0, 0.0)
        For i As Integer = 0 To N
            x(i) = z(i) / (1 + Beta * (K(i) - 1))
            y(i) = K(i) * x(i)
        Next
        x = Normalise(x) : y = Normalise(y)
        If Beta = 1.0 Then y = z.Clone()
        If Beta = 0.0 Then x = z.Clone()

        Dim Result(If(Mode = "Check", 3, 1), N + 1) As Double
        Result(0, 0) = Beta
        Result(1, 0) = 1.0 - Beta
        For i As Integer = 0 To N
            Result(0, i + 1) = y(i)
            Result(1, i + 1) = x(i)
        Next
        If Mode = "Check" Then
            PhiV = FugacityCoefficients(params, T, P, y, EOSPhaseType.Vapour, BIP)
            PhiL = FugacityCoefficients(params, T, P, x, EOSPhaseType.Liquid, BIP)
            For i As Integer = 0 To N
                Result(2, i + 1) = PhiV(i)
                Result(3, i + 1) = PhiL(i)
            Next
        End If
        Return Result
    End Function

#End Region

#Region "Solid-liquid-vapour equilibrium"

    ''' <summary>
    ''' Solid-liquid-vapour equilibrium at T and P. The fluid is split by VapourLiquidEquilibrium;
    ''' the component whose fluid fugacity most exceeds its pure-solid fugacity (FindSolidFugacity)
    ''' freezes out as a pure solid, whose amount is found by bisection so that the remaining fluid
    ''' has that component at the solid fugacity.
    ''' </summary>
    ''' <param name="TRef">A bubble or saturation temperature of the feed (0 when none): below it the fluid is taken as all liquid</param>
    ''' <param name="CheckSolidsOnly">Not used by this method</param>
    ''' <returns>The 5 × 5 × (NComps + 1) phase table: slot 0 vapour, 2 liquid, 3 solid; [slot,0,0] amount, [slot,1,i]
    ''' composition, [slot,2,i] fugacity (Pa)</returns>
    Public Function SLV_Equilibrium_Improved(ByRef params As CalculationParameters, ByVal T As Double, ByVal P As Double, ByVal z() As Double,
                                             ByVal TRef As Double, ByVal CheckSolidsOnly As Boolean) As Double(,,)
        Dim N As Integer = params.NComps
        Dim Output(4, 4, N) As Double
        Dim Fluid(,) As Double = FluidSplit(params, T, P, z, TRef)

        Dim SolidFugacity() As Double = FindSolidFugacity(params, T, P, params.SelectedModel_SolidEquilibrium IsNot SE_PureSolidFugacityNoPressure)
        Dim Fugacity() As Double = FluidFugacities(params, T, P, Fluid)
        Dim iSolid As Integer = -1, Largest As Double = 1.0
        If params.SelectedModel_SolidEquilibrium <> SE_TurnOffSolids Then
            For i As Integer = 0 To N
                If params.SolidCanForm(i) And z(i) > 0 And Fugacity(i) / SolidFugacity(i) > Largest Then
                    Largest = Fugacity(i) / SolidFugacity(i) : iSolid = i
                End If
            Next
        End If

        Dim Solid As Double = 0
        If iSolid >= 0 Then
            ' Bisection on the solid amount s: the fluid left, (z − s·e) / (1 − s), must hold the
            ' solid former at its solid fugacity. A feed of one component freezes completely.
            Dim Low As Double = 0, High As Double = z(iSolid)
            Dim Remainder(N) As Double
            For Iteration As Integer = 1 To 60
                Solid = If(N = 0, High, (Low + High) / 2)
                For i As Integer = 0 To N
                    Remainder(i) = (z(i) - If(i = iSolid, Solid, 0)) / (1 - Solid)
                Next
                If N = 0 Or Solid >= 1 Then Exit For
                Fluid = FluidSplit(params, T, P, Remainder, TRef)
                Fugacity = FluidFugacities(params, T, P, Fluid)
                If Fugacity(iSolid) > SolidFugacity(iSolid) Then Low = Solid Else High = Solid
                If High - Low < 0.000000000001 Then Exit For
            Next
            Output(3, 0, 0) = Solid
            Output(3, 1, iSolid) = 1.0
            Output(3, 2, iSolid) = SolidFugacity(iSolid)
        End If

        If Solid < 1 Then
            Dim PhiV() As Double = Nothing, PhiL() As Double = Nothing
            Dim y(N), x(N) As Double
            For i As Integer = 0 To N : y(i) = Fluid(0, i + 1) : x(i) = Fluid(1, i + 1) : Next
            PhiV = FugacityCoefficients(params, T, P, y, EOSPhaseType.Vapour, params.BIP_Calculations)
            PhiL = FugacityCoefficients(params, T, P, x, EOSPhaseType.Liquid, params.BIP_Calculations)
            Output(0, 0, 0) = Fluid(0, 0) * (1 - Solid)
            Output(2, 0, 0) = Fluid(1, 0) * (1 - Solid)
            For i As Integer = 0 To N
                If Fluid(0, 0) > 0 Then Output(0, 1, i) = y(i) : Output(0, 2, i) = y(i) * PhiV(i) * P
                If Fluid(1, 0) > 0 Then Output(2, 1, i) = x(i) : Output(2, 2, i) = x(i) * PhiL(i) * P
            Next
        End If
        Return Output
    End Function

    ''' <summary>
    ''' The vapour-liquid split used by the solid equilibrium: below TRef (when given) the fluid
    ''' is all liquid, otherwise the flash decides.
    ''' </summary>
    Private Function FluidSplit(ByRef params As CalculationParameters, ByVal T As Double, ByVal P As Double, ByVal z() As Double, ByVal TRef As Double) As Double(,)
        If TRef <> 0 And T < TRef Then
            Dim Liquid(1, params.NComps + 1) As Double
            Liquid(1, 0) = 1.0
            For i As Integer = 0 To params.NComps : Liquid(0, i + 1) = z(i) : Liquid(1, i + 1) = z(i) : Next
            Return Liquid
        End If
        Return VapourLiquidEquilibrium(params, T, P, z, "Standard", params.BIP_Calculations)
    End Function

    ''' <summary>
    ''' Component fugacities (Pa) of a split fluid, from the vapour when there is vapour and from the
    ''' liquid otherwise.
    ''' </summary>
    Private Function FluidFugacities(ByRef params As CalculationParameters, ByVal T As Double, ByVal P As Double, ByVal Fluid(,) As Double) As Double()
        Dim Row As Integer = If(Fluid(0, 0) > 0, 0, 1)
        Dim x(params.NComps) As Double
        For i As Integer = 0 To params.NComps : x(i) = Fluid(Row, i + 1) : Next
        Dim Phi() As Double = FugacityCoefficients(params, T, P, x, If(Row = 0, EOSPhaseType.Vapour, EOSPhaseType.Liquid), params.BIP_Calculations)
        Dim f(params.NComps) As Double
        For i As Integer = 0 To params.NComps : f(i) = x(i) * Phi(i) * P : Next
        Return f
    End Function

#End Region

#Region "Multiphase flash"

    ''' <summary>
    ''' Flash at T and P over the named phases: where "SOL" is named and solids are on, the
    ''' solid-liquid-vapour equilibrium; otherwise the vapour-liquid flash, after which each phase
    ''' found passes a tangent-plane stability test (TangentPlaneStability). An unstable phase adds
    ''' its trial phase and the feed is split again (PhaseSplit), up to three fluid phases, so that
    ''' water condenses as an aqueous liquid. A liquid-only request returns the feed as one liquid.
    ''' </summary>
    ''' <param name="PhaseNames">Phases considered, from "VAP", "LIQ", "AQU" and "SOL"</param>
    ''' <param name="Mode">"Robust" or "Simple"; both give the same phases here</param>
    ''' <param name="TRef">A bubble or saturation temperature of the feed (0 when none)</param>
    ''' <param name="CheckSolidsOnly">Passed on to the solid equilibrium</param>
    ''' <returns>The 5 × 5 × (NComps + 1) phase table (slot 0 vapour, 2 liquid, 3 solid, 4 second liquid)</returns>
    Public Function FlashCalculation_StabilityMethod(ByRef params As CalculationParameters, ByVal PhaseNames() As String, ByVal T As Double, ByVal P As Double,
                                                     ByVal z() As Double, ByVal Mode As String, ByVal TRef As Double, ByVal CheckSolidsOnly As Boolean) As Double(,,)
        Dim N As Integer = params.NComps
        If PhaseNames.Contains("SOL") And params.SelectedModel_SolidEquilibrium <> SE_TurnOffSolids Then
            Return SLV_Equilibrium_Improved(params, T, P, z, TRef, CheckSolidsOnly)
        End If
        Dim Output(4, 4, N) As Double
        If Not PhaseNames.Contains("VAP") Then
            Dim Phi() As Double = FugacityCoefficients(params, T, P, z, EOSPhaseType.Liquid, params.BIP_Calculations)
            Output(2, 0, 0) = 1.0
            For i As Integer = 0 To N : Output(2, 1, i) = z(i) : Output(2, 2, i) = z(i) * Phi(i) * P : Next
            Return Output
        End If
        Dim VLE(,) As Double = VapourLiquidEquilibrium(params, T, P, z, "Check", params.BIP_Calculations)
        Dim Roots As New List(Of EOSPhaseType), x As New List(Of Double()), Amounts As New List(Of Double)
        For Row As Integer = 0 To 1
            If VLE(Row, 0) > 0 Then
                Dim Composition(N) As Double
                For i As Integer = 0 To N : Composition(i) = VLE(Row, i + 1) : Next
                Roots.Add(If(Row = 0, EOSPhaseType.Vapour, EOSPhaseType.Liquid)) : x.Add(Composition) : Amounts.Add(VLE(Row, 0))
            End If
        Next
        ' Each phase in turn is tested; an unstable one brings in its trial phase and the feed is split again.
        Dim Tested As Integer = 0, Splits As Integer = 0
        Do While Tested < x.Count And x.Count < 3 And Splits < 4
            Dim TrialRoot As EOSPhaseType
            Dim Trial() As Double = TangentPlaneStability(params, T, P, x(Tested), Roots(Tested), params.BIP_Calculations, TrialRoot)
            Dim Split() As Double = Nothing
            Dim NewRoots As New List(Of EOSPhaseType)(Roots), NewX As New List(Of Double())
            If Trial IsNot Nothing Then
                For Each Composition As Double() In x : NewX.Add(Composition.Clone()) : Next
                NewRoots.Add(TrialRoot) : NewX.Add(Trial)
                Split = PhaseSplit(params, T, P, z, NewRoots.ToArray(), NewX.ToArray(), params.BIP_Calculations)
            End If
            ' Where that fails the unstable phase goes; a phase left without amount goes; the others are split again.
            If Split Is Nothing And NewRoots.Count > 2 Then
                NewRoots.RemoveAt(Tested) : NewX.RemoveAt(Tested)
                Split = PhaseSplit(params, T, P, z, NewRoots.ToArray(), NewX.ToArray(), params.BIP_Calculations)
            End If
            Do While Split IsNot Nothing AndAlso Split.Min() <= 0 And NewRoots.Count > 2
                Dim Gone As Integer = Array.IndexOf(Split, Split.Min())
                NewRoots.RemoveAt(Gone) : NewX.RemoveAt(Gone)
                Split = PhaseSplit(params, T, P, z, NewRoots.ToArray(), NewX.ToArray(), params.BIP_Calculations)
            Loop
            If Split Is Nothing OrElse Split.Min() <= 0 Then Tested += 1 : Continue Do
            Roots.Clear() : x.Clear() : Amounts.Clear()
            For k As Integer = 0 To Split.Length - 1
                If Split(k) > 0 Then Roots.Add(NewRoots(k)) : x.Add(NewX(k)) : Amounts.Add(Split(k))
            Next
            Tested = 0 : Splits += 1
        Loop
        ' The first vapour takes slot 0, the liquids slots 2 and 4.
        For k As Integer = 0 To x.Count - 1
            Dim Slot As Integer = If(Roots(k) = EOSPhaseType.Vapour And Output(0, 0, 0) = 0, 0, If(Output(2, 0, 0) = 0, 2, If(Output(4, 0, 0) = 0, 4, 0)))
            Dim Phi() As Double = FugacityCoefficients(params, T, P, x(k), Roots(k), params.BIP_Calculations)
            Output(Slot, 0, 0) = Amounts(k)
            For i As Integer = 0 To N : Output(Slot, 1, i) = x(k)(i) : Output(Slot, 2, i) = x(k)(i) * Phi(i) * P : Next
        Next
        Return Output
    End Function

    ''' <summary>
    ''' Tangent-plane stability test (Michelsen) of a phase of composition z: trial phases start from
    ''' the Wilson vapour-like and liquid-like estimates and from each component alone, and follow
    ''' Yi = zi·φi(z) / φi(y) by successive substitution, y being Y normalised. The phase is unstable
    ''' where a trial ends with ΣYi > 1, its tangent-plane distance 1 − ΣYi below zero.
    ''' </summary>
    ''' <param name="Phase">The root of the equation of state taken for z</param>
    ''' <param name="TrialPhase">Returns the root of the trial phase found</param>
    ''' <returns>The composition of the trial phase with the lowest negative distance; Nothing where z is stable</returns>
    Public Function TangentPlaneStability(ByRef params As CalculationParameters, ByVal T As Double, ByVal P As Double, ByVal z() As Double,
                                          ByVal Phase As EOSPhaseType, ByVal BIP As BIPType, ByRef TrialPhase As EOSPhaseType) As Double()
        Dim N As Integer = params.NComps
        If N = 0 Then Return Nothing
        Dim PhiZ() As Double = FugacityCoefficients(params, T, P, z, Phase, BIP)
        Dim K() As Double = Wilson_EstimateEquilibriumCoefficients(params, P, T)
        Dim Best() As Double = Nothing, Lowest As Double = -0.000001
        For Trial As Integer = -2 To N
            If Trial >= 0 AndAlso z(Trial) = 0 Then Continue For
            Dim Root As EOSPhaseType = If(Trial = -2, EOSPhaseType.Vapour, EOSPhaseType.Liquid)
            Dim Y(N), yTrial() As Double
            For i As Integer = 0 To N
                Y(i) = If(Trial = -2, z(i) * K(i), If(Trial = -1, z(i) / K(i), If(i = Trial, 1.0, 0.0001 * z(i))))
            Next
            For Iteration As Integer = 1 To 200
                yTrial = Normalise(CType(Y.Clone(), Double()))
                Dim PhiY() As Double = FugacityCoefficients(params, T, P, yTrial, Root, BIP)
                Dim Change As Double = 0
                For i As Integer = 0 To N
                    Dim Ynew As Double = z(i) * PhiZ(i) / PhiY(i)
                    Change += Abs(Ynew - Y(i)) : Y(i) = Ynew
                Next
                If Change < 0.000000001 Then Exit For
            Next
            yTrial = Normalise(CType(Y.Clone(), Double()))
            Dim Apart As Double = 0
            For i As Integer = 0 To N : Apart += Abs(yTrial(i) - z(i)) : Next
            If 1 - Y.Sum() < Lowest And Apart > 0.001 Then Lowest = 1 - Y.Sum() : Best = yTrial : TrialPhase = Root
        Next
        Return Best
    End Function

    ''' <summary>
    ''' Splits the feed into the given phases by successive substitution: ratios Kk = φ0 / φk against
    ''' phase 0, and the phase amounts βk that minimise −Σ zi·ln Ei, Ei = 1 + Σk βk·(Kki − 1)
    ''' (SplitObjective), by damped Newton steps that keep every Ei positive. An amount may end at
    ''' or below zero: that phase does not exist at T and P.
    ''' </summary>
    ''' <param name="Roots">The root of each phase, two or three phases</param>
    ''' <param name="x">Starting compositions of the phases; they return the equilibrium compositions</param>
    ''' <returns>The amount of each phase; Nothing where a phase ends alike phase 0</returns>
    Public Function PhaseSplit(ByRef params As CalculationParameters, ByVal T As Double, ByVal P As Double, ByVal z() As Double,
                               ByVal Roots() As EOSPhaseType, ByVal x()() As Double, ByVal BIP As BIPType) As Double()
        Dim N As Integer = params.NComps, M As Integer = Roots.Length - 1
        Dim Beta(M), E(N) As Double, Ratio(M)() As Double
        For k As Integer = 1 To M : ReDim Ratio(k)(N) : Next
        For Iteration As Integer = 1 To 500
            Dim Phi0() As Double = FugacityCoefficients(params, T, P, x(0), Roots(0), BIP), Change As Double = 0
            For k As Integer = 1 To M
                Dim Phi() As Double = FugacityCoefficients(params, T, P, x(k), Roots(k), BIP)
                For i As Integer = 0 To N
                    If Iteration > 1 Then Change += Abs(Log(Phi0(i) / Phi(i) / Ratio(k)(i)))
                    Ratio(k)(i) = Phi0(i) / Phi(i)
                Next
            Next
            If Iteration > 1 And Change < 0.0000000001 Then Exit For
            If Double.IsInfinity(SplitObjective(z, Ratio, Beta, E)) Or Iteration = 1 Then
                For k As Integer = 1 To M : Beta(k) = 1.0 / (M + 1) : Next
            End If
            For Newton As Integer = 1 To 50
                Dim g(M), H(M, M) As Double, Q0 As Double = SplitObjective(z, Ratio, Beta, E)
                For i As Integer = 0 To N
                    For k As Integer = 1 To M
                        g(k) -= z(i) * (Ratio(k)(i) - 1) / E(i)
                        For l As Integer = 1 To M : H(k, l) += z(i) * (Ratio(k)(i) - 1) * (Ratio(l)(i) - 1) / E(i) ^ 2 : Next
                    Next
                Next
                Dim Det As Double = If(M = 1, H(1, 1), H(1, 1) * H(2, 2) - H(1, 2) * H(2, 1))
                If Abs(Det) < 1.0E-300 Then Return Nothing
                Dim Stride(M) As Double
                If M = 1 Then
                    Stride(1) = -g(1) / H(1, 1)
                Else
                    Stride(1) = -(H(2, 2) * g(1) - H(1, 2) * g(2)) / Det
                    Stride(2) = -(H(1, 1) * g(2) - H(2, 1) * g(1)) / Det
                End If
                ' The step is halved until it lowers the function.
                Dim Trial(M) As Double, Damping As Double = 1, Moved As Double = 0
                Do
                    For k As Integer = 1 To M : Trial(k) = Beta(k) + Damping * Stride(k) : Next
                    If SplitObjective(z, Ratio, Trial, Nothing) <= Q0 Or Damping < 0.000001 Then Exit Do
                    Damping /= 2
                Loop
                If Damping < 0.000001 Then Exit For
                For k As Integer = 1 To M : Moved += Abs(Trial(k) - Beta(k)) : Beta(k) = Trial(k) : Next
                If Moved < 0.000000000001 Then Exit For
            Next
            SplitObjective(z, Ratio, Beta, E)
            For i As Integer = 0 To N
                x(0)(i) = If(z(i) = 0, 0, z(i) / E(i))
                For k As Integer = 1 To M : x(k)(i) = Ratio(k)(i) * x(0)(i) : Next
            Next
            For k As Integer = 0 To M : Normalise(x(k)) : Next
        Next
        For k As Integer = 1 To M
            Dim Apart As Double = 0
            For i As Integer = 0 To N : Apart += Abs(Log(Ratio(k)(i))) : Next
            If Apart < 0.0001 Then Return Nothing
        Next
        Beta(0) = 1 - Beta.Sum()
        Return Beta
    End Function

    ''' <summary>
    ''' −Σ zi·ln Ei, Ei = 1 + Σk βk·(Kki − 1), of PhaseSplit over the components present; +∞ where
    ''' one of their Ei is not positive. E returns the Ei when given.
    ''' </summary>
    Private Function SplitObjective(ByVal z() As Double, ByVal Ratio()() As Double, ByVal Beta() As Double, ByVal E() As Double) As Double
        Dim Q As Double = 0
        For i As Integer = 0 To Ratio(1).Length - 1
            Dim Ei As Double = 1
            For k As Integer = 1 To Beta.Length - 1 : Ei += Beta(k) * (Ratio(k)(i) - 1) : Next
            If E IsNot Nothing Then E(i) = Ei
            If z(i) > 0 And Ei <= 0 Then Return Double.PositiveInfinity
            If z(i) > 0 Then Q -= z(i) * Log(Ei)
        Next
        Return Q
    End Function

    ''' <summary>
    ''' The PT flash of FlashCalculations: the solid-liquid-vapour equilibrium while a solid model
    ''' is on, the vapour-liquid flash otherwise.
    ''' </summary>
    ''' <returns>Rows 0 vapour, 1 light liquid, 2 liquid, 3 solid, 4 second liquid; column 0 the phase amount, columns 1 to
    ''' NComps + 1 the mole fractions</returns>
    Public Function MultiPhaseEquilibrium(ByRef params As CalculationParameters, ByVal T As Double, ByVal P As Double, ByVal z() As Double) As Double(,)
        Dim N As Integer = params.NComps
        Dim Table(,,) As Double = FlashCalculation_StabilityMethod(params, {"VAP", "LIQ", "SOL"}, T, P, z, "Robust", 0.0, False)
        Dim PTx(4, N + 1) As Double
        For Slot As Integer = 0 To 4
            PTx(Slot, 0) = Table(Slot, 0, 0)
            For i As Integer = 0 To N : PTx(Slot, i + 1) = Table(Slot, 1, i) : Next
        Next
        Return PTx
    End Function

#End Region

End Module
