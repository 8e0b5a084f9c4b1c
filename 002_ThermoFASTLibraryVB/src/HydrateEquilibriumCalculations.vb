Imports System.Math
Imports ThermoFAST_Library_VB.CalculationData
Imports ThermoFAST_Library_VB.HydrateWaterCalculations
Imports ThermoFAST_Library_VB.EquationsOfState
Imports ThermoFAST_Library_VB.EquilibriumCalculations

''' <summary>
''' Hydrate phase selection and hydrate equilibrium temperatures by the van der Waals-Platteeuw
''' model: a hydrate forms where water has the same fugacity in the hydrate lattice as in the
''' aqueous phase.
''' </summary>
Public Module HydrateEquilibriumCalculations

    ''' <summary>
    ''' The hydrate phases among PhaseNames ("HYD-sI", "HYD-sII", "HYD-sH") that a guest of the
    ''' feed can form.
    ''' </summary>
    ''' <returns>The relevant phase names; Nothing when the feed holds no water; {"-3"} when no component of the feed forms any
    ''' of the hydrates</returns>
    Public Function PopulateRelevantHydratePhases(ByRef params As CalculationParameters, ByVal PhaseNames() As String, ByVal z() As Double) As String()
        Dim iWater As Integer = Array.IndexOf(params.CompName, "Water")
        If iWater < 0 OrElse z(iWater) = 0 Then Return Nothing
        Dim Relevant As New List(Of String)
        For Each PhaseName As String In PhaseNames
            For i As Integer = 0 To params.NComps
                If i <> iWater And z(i) <> 0 And CheckComponentApplicabilityHydrateStructure(PhaseName.Substring(4), params.CompName(i)) Then
                    Relevant.Add(PhaseName) : Exit For
                End If
            Next
        Next
        If Relevant.Count = 0 Then Return {"-3"}
        Return Relevant.ToArray()
    End Function

    ''' <summary>
    ''' The hydrate equilibrium temperature of one structure at P by the van der Waals-Platteeuw
    ''' model: bisection on T within 60 K of TGuess for equal water fugacities in the hydrate
    ''' (HydrateWaterFugacity, with cage occupancies from the Langmuir constants and the guest
    ''' fugacities of the water-free gas on the equation of state) and in the aqueous phase
    ''' (Fugacity_ChemicalPotentialModel, taken as pure water).
    ''' </summary>
    ''' <param name="HydratePhase">"HYD-sI" or "HYD-sII"</param>
    ''' <param name="TBubble">The bubble temperature of the feed: below it no vapour is left and the point is not searched</param>
    ''' <returns>(0) 0 when an aqueous phase is present with the hydrate, −1 otherwise; (1) the temperature (K), 0 when none is found;
    ''' (2 to NComps + 2) the hydrate composition</returns>
    Public Function LocateHydrateEquilibriumTemperature(ByRef params As CalculationParameters, ByVal HydratePhase As String, ByVal TGuess As Double,
                                                        ByVal P As Double, ByVal z() As Double, ByVal TBubble As Double) As Double()
        Dim Result(params.NComps + 2) As Double
        Dim iWater As Integer = Array.IndexOf(params.CompName, "Water")
        Result(0) = If(iWater >= 0 AndAlso z(iWater) > 0, 0, -1)
        If iWater < 0 Then Return Result
        Dim y(params.NComps) As Double
        For i As Integer = 0 To params.NComps
            If i <> iWater Then y(i) = z(i) / (1 - z(iWater))
        Next
        ' ln(fw hydrate / fw aqueous) rises with T: the hydrate is stable below the root.
        Dim Theta(,) As Double = Nothing, f() As Double = Nothing
        Dim Low As Double = Max(TGuess - 60, 150), High As Double = TGuess + 60
        If WaterFugacityRatio(params, HydratePhase, Low, P, y, iWater, Theta, f) > 0 Or WaterFugacityRatio(params, HydratePhase, High, P, y, iWater, Theta, f) < 0 Then Return Result
        For Iteration As Integer = 1 To 50
            Dim T As Double = (Low + High) / 2
            If WaterFugacityRatio(params, HydratePhase, T, P, y, iWater, Theta, f) < 0 Then Low = T Else High = T
        Next
        Dim Teq As Double = (Low + High) / 2
        If TBubble <> 0 And Teq < TBubble Then Return Result
        Result(1) = Teq
        WaterFugacityRatio(params, HydratePhase, Teq, P, y, iWater, Theta, f)
        Dim Composition() As Double = HydrateComposition(params, HydratePhase, f, Theta)
        For i As Integer = 0 To params.NComps : Result(2 + i) = Composition(i) : Next
        Return Result
    End Function

    ''' <summary>
    ''' ln(fw hydrate / fw aqueous) at T and P for the water-free gas y; Theta and f return the
    ''' cage occupancies and the guest fugacities (Pa).
    ''' </summary>
    Private Function WaterFugacityRatio(ByRef params As CalculationParameters, ByVal HydratePhase As String, ByVal T As Double, ByVal P As Double, ByVal y() As Double,
                                        ByVal iWater As Integer, ByRef Theta(,) As Double, ByRef f() As Double) As Double
        Dim Phi() As Double = FugacityCoefficients(params, T, P, y, EOSPhaseType.Vapour, params.BIP_Calculations)
        Dim Water(params.NComps) As Double
        ReDim f(params.NComps)
        For i As Integer = 0 To params.NComps : f(i) = y(i) * Phi(i) * P : Next
        Water(iWater) = 1.0
        Theta = HydrateFractionalOccupancy(params, HydratePhase, LangmuirConstant(params, HydratePhase, T), f)
        Dim Hydrate As Double = HydrateWaterFugacity(params, HydratePhase, T, P, Theta, IdealGibbsEnergy(params, T)(iWater))
        Return Log(Hydrate / Fugacity_ChemicalPotentialModel(params, T, P, Water, "AQU")(iWater))
    End Function

End Module
