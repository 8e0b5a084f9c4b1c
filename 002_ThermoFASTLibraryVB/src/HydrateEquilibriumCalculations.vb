Imports System.Math
Imports ThermoFAST_Library_VB.CalculationData
Imports ThermoFAST_Library_VB.HydrateWaterCalculations

''' <summary>
''' Hydrate phase selection and hydrate equilibrium temperatures by the vapour-solid distribution
''' coefficient (K-value) method: a hydrate forms where Σ yi / Kvs,i = 1 over the water-free gas.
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
    ''' The hydrate equilibrium temperature of one structure at P: bisection on T within 60 K of
    ''' TGuess for Σ yi / Kvs,i = 1 over the water-free feed, with Kvs from
    ''' EstimateHydrateEquilibriumCoefficient.
    ''' </summary>
    ''' <param name="HydratePhase">"HYD-sI", "HYD-sII" or "HYD-sH"</param>
    ''' <param name="TBubble">The bubble temperature of the feed: below it no vapour is left and the point is not searched</param>
    ''' <returns>(0) 0 when an aqueous phase is present with the hydrate, −1 otherwise; (1) the temperature (K), 0 when none is found;
    ''' (2 to NComps + 2) the hydrate composition on a water-free basis</returns>
    Public Function LocateHydrateEquilibriumTemperature(ByRef params As CalculationParameters, ByVal HydratePhase As String, ByVal TGuess As Double,
                                                        ByVal P As Double, ByVal z() As Double, ByVal TBubble As Double) As Double()
        Dim Result(params.NComps + 2) As Double
        Dim iWater As Integer = Array.IndexOf(params.CompName, "Water")
        Result(0) = If(iWater >= 0 AndAlso z(iWater) > 0, 0, -1)
        Dim y() As Double = GetWaterFreeComposition(params, z)
        Dim HydrateStructure As String = HydratePhase.Substring(4)
        ' Σ y/K falls as T rises (K grows with T), so the bracket is [TGuess − 60, TGuess + 60].
        Dim Low As Double = Max(TGuess - 60, 150), High As Double = TGuess + 60
        If HydrateSum(params, y, Low, P, HydrateStructure) < 1 Or HydrateSum(params, y, High, P, HydrateStructure) > 1 Then Return Result
        For Iteration As Integer = 1 To 60
            Dim T As Double = (Low + High) / 2
            If HydrateSum(params, y, T, P, HydrateStructure) > 1 Then Low = T Else High = T
        Next
        Dim Teq As Double = (Low + High) / 2
        If TBubble <> 0 And Teq < TBubble Then Return Result
        Result(1) = Teq
        Dim K() As Double = EstimateHydrateEquilibriumCoefficient(params, Teq, P, HydrateStructure)
        Dim Sum As Double = HydrateSum(params, y, Teq, P, HydrateStructure)
        For i As Integer = 0 To params.NComps
            If i <> iWater Then Result(2 + i) = y(i) / K(i) / Sum
        Next
        Return Result
    End Function

    ''' <summary>Σ yi / Kvs,i of the water-free gas y at T and P.</summary>
    Private Function HydrateSum(ByRef params As CalculationParameters, ByVal y() As Double, ByVal T As Double, ByVal P As Double, ByVal HydrateStructure As String) As Double
        Dim K() As Double = EstimateHydrateEquilibriumCoefficient(params, T, P, HydrateStructure)
        Dim iWater As Integer = Array.IndexOf(params.CompName, "Water")
        Dim Sum As Double = 0
        For i As Integer = 0 To params.NComps
            If i <> iWater Then Sum += y(i) / K(i)
        Next
        Return Sum
    End Function

End Module
