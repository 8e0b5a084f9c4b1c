Imports ThermoFAST_Library_VB
Imports Xunit

''' <summary>
''' The hydrate job of the Visual Basic library (UserCalculations.MultipleHydrateFormationConditions)
''' on methane and water with the default non-ideal hydrate model and Peng-Robinson.
''' </summary>
Public Class HydrateTests

    ''' <summary>The hydrate outputs of one point of methane with 10 % water at the given pressure (MPa).</summary>
    Private Function Hydrate(Pressure As Double, Optional WaterPresent As Boolean = True) As CalculationData.CalculationParameters
        Dim params As New CalculationData.CalculationParameters
        params.SelectedModel_EOS = EquationsOfState.EquationOfStateModel.FromID(EquationsOfState.EOSModelID.Cubic_PengRobinson)
        params.SetMixtureComposition({"Methane", "Water"}, {0.9, 0.1})
        params.Pressure(0) = Pressure
        params.HydrateConditionExists(0) = True
        params.WaterPresentFluid(0) = WaterPresent
        UserCalculations.MultipleHydrateFormationConditions(params)
        Return params
    End Function

    <Fact>
    Public Sub MultipleHydrateFormationConditions_MethaneHydrateFormsWarmerAtHigherPressure()
        Dim Low = Hydrate(3.0), High = Hydrate(10.0)

        Assert.Equal("Finished", Low.Calculation)
        Assert.Equal("Structure I", Low.HydrateOutputs(0, 3))
        ' Measured: 275.5 K at 3 MPa, 285.6 K at 10 MPa.
        Assert.InRange(CDbl(Low.HydrateOutputs(0, 5)), 273.0, 282.0)
        Assert.InRange(CDbl(High.HydrateOutputs(0, 5)), 283.0, 291.0)
        Assert.True(CDbl(High.HydrateOutputs(0, 5)) > CDbl(Low.HydrateOutputs(0, 5)) + 5)
        ' sI filled with methane: 8 guests to 46 waters at most.
        Assert.InRange(CDbl(Low.HydrateOutputs(0, 12)), 0.12, 8 / 54)
    End Sub

    <Fact>
    Public Sub MultipleHydrateFormationConditions_RunsAgainOnTheSameParametersWithoutOneComponent()
        Dim params As New CalculationData.CalculationParameters
        params.SelectedModel_EOS = EquationsOfState.EquationOfStateModel.FromID(EquationsOfState.EOSModelID.Cubic_PengRobinson)
        params.SetMixtureComposition({"Methane", "Propane", "Water"}, {0.9, 0.0, 0.1})
        params.Pressure(0) = 3.0
        params.HydrateConditionExists(0) = True
        params.WaterPresentFluid(0) = True
        UserCalculations.MultipleHydrateFormationConditions(params)
        Dim First As String = params.HydrateOutputs(0, 5), Water As String = params.HydrateOutputs(0, 14)
        ' The first run leaves two active components of the three listed.
        UserCalculations.MultipleHydrateFormationConditions(params)

        Assert.Equal("Finished", params.Calculation)
        Assert.Equal(First, params.HydrateOutputs(0, 5))
        Assert.Equal(Water, params.HydrateOutputs(0, 14))
    End Sub

    <Fact>
    Public Sub MultipleHydrateFormationConditions_SkipsAPointWithoutWater()
        Dim params = Hydrate(3.0, False)

        Assert.Equal("-1000", params.HydrateOutputs(0, 3))
        Assert.Equal("Finished", params.Calculation)
    End Sub

    <Fact>
    Public Sub IdealDistributionCoefficientDerivatives_OfTheLiquidAgainstTheAqueousPhaseFollowTheQuotientRule()
        Dim params As New CalculationData.CalculationParameters
        params.SetMixtureComposition({"Methane", "Water"}, {0.9, 0.1})
        Dim Phases = {"VAP", "LIQ", "AQU"}
        Dim Derivatives = Function(Reference As String) CType(HydrateWaterCalculations.IdealDistributionCoefficientDerivatives(params, Phases, Reference, "Temperature", 280.0, 5000000.0), Double(,))
        Dim ToVapour = Derivatives("VAP"), ToLiquid = Derivatives("LIQ"), ToAqueous = Derivatives("AQU")

        For j = 0 To 1
            ' K′ of each pair, and K from the vapour reference rows, which hold −K′/K².
            Dim dKvl = ToLiquid(0, j), dKva = ToAqueous(0, j)
            Dim Kvl = Math.Sqrt(-dKvl / ToVapour(1, j)), Kva = Math.Sqrt(-dKva / ToVapour(2, j))
            Assert.Equal(dKva / Kvl - Kva * dKvl / Kvl ^ 2, ToAqueous(1, j), 1.0E-9 * Math.Abs(dKva / Kvl) + 1.0E-300)
        Next
    End Sub

    <Fact>
    Public Sub IdealDistributionCoefficientDerivatives_AreTheSlopesOfTheirOwnCoefficients()
        Dim params As New CalculationData.CalculationParameters
        params.SetMixtureComposition({"Methane", "Propane", "Water"}, {0.8, 0.1, 0.1})
        ' One sII term, a1·T with T in °F, gives the sII and sH coefficients a slope.
        params.sII_a(0, 1) = 0.05 : params.sII_a(1, 1) = 0.05
        Dim Derivatives = Function(Phases As String(), Reference As String) CType(HydrateWaterCalculations.IdealDistributionCoefficientDerivatives(params, Phases, Reference, "Temperature", 280.0, 5000000.0), Double(,))
        Dim Slope = Function(K As Func(Of Double, Double)) (K(280.001) - K(279.999)) / 0.002

        ' The vapour row against the liquid is the slope of the Wilson K.
        Dim dWilson = Slope(Function(T) EquilibriumCalculations.Wilson_EstimateEquilibriumCoefficients(params, 5000000.0, T)(0))
        Assert.Equal(dWilson, Derivatives({"VAP", "LIQ"}, "LIQ")(0, 0), 1.0E-6 * Math.Abs(dWilson))

        ' A hydrate phase in the list leaves the aqueous row as it is.
        Dim Aqueous = Derivatives({"VAP", "AQU"}, "VAP")
        For Each HydratePhase In {"HYD-sI", "HYD-sII", "HYD-sH"}
            Dim WithHydrate = Derivatives({"VAP", "AQU", HydratePhase}, "VAP")
            For j = 0 To 2
                Assert.Equal(Aqueous(1, j), WithHydrate(1, j))
            Next
        Next

        ' The sII and sH rows are −K′/((1 − c)·K²), with K′ per °F and c the water share.
        For Each Lattice In {("sII", 0.9), ("sH", 0.94)}
            Dim K = Function(T As Double) CType(HydrateWaterCalculations.EstimateHydrateEquilibriumCoefficient(params, T, 5000000.0, Lattice.Item1), Double())(0)
            Dim Expected = -Slope(K) / 1.8 / ((1 - Lattice.Item2) * K(280.0) ^ 2)
            Assert.Equal(Expected, Derivatives({"VAP", "HYD-" & Lattice.Item1}, "VAP")(1, 0), 1.0E-6 * Math.Abs(Expected))
        Next
    End Sub

End Class
