' Checks the library's solid routines for methane with carbon dioxide or n-hexadecane on
' Peng-Robinson. Most tests build a one-point calculation through Feed, call a batch routine and
' read its string or number array by fixed indices. Several results are cross-checked against a
' second routine: the solid temperature against flashes one kelvin either side, the saturated
' solute concentration against a flash of a feed that leaves solid, and the phase diagram against
' SolidTemperature. The strings "-1000", "-" and "-1" are read as the library's markers for
' skipped or inapplicable points.
Imports ThermoFAST_Library_VB
Imports Xunit

''' <summary>
''' The solid jobs of the Visual Basic library: solid appearance temperatures (UserAPI and
''' UserCalculations), the flash with solids, the largest solute concentration, the eutectic curve
''' and the solid phase diagram, for carbon dioxide or n-hexadecane in methane on Peng-Robinson.
''' </summary>
Public Class SolidTests

    ''' <summary>
    ''' A constant, so it serves both as the model ID argument of the UserAPI calls and in FromID.
    ''' </summary>
    Private Const PengRobinson As Integer = EquationsOfState.EOSModelID.Cubic_PengRobinson
    Private ReadOnly Gas() As String = {"Methane", "Carbon Dioxide"}

    ''' <summary>A one-point calculation of the given feed, as the batch routines read it.</summary>
    Private Function Feed(Components() As String, Amounts() As Double, Pressure As Double, Temperature As Double) As CalculationData.CalculationParameters
        Dim params As New CalculationData.CalculationParameters
        params.SelectedModel_EOS = EquationsOfState.EquationOfStateModel.FromID(PengRobinson)
        ' Only calculations built through Feed get the SLE interaction parameters; the direct
        ' UserAPI calls below take just the model ID.
        params.BIP_Calculations = EquationsOfState.BIPType.SLE
        params.SetMixtureComposition(Components, Amounts)
        params.Pressure(0) = Pressure
        params.Temperature(0) = Temperature
        ' When this flag is false, the concentration routine writes "-" and "-1" instead of
        ' results, as the test near the end checks.
        params.SolidConditionExists(0) = True
        Return params
    End Function

    <Fact>
    Public Sub SolidTemperature_IsWhereTheFlashFirstHoldsSolidCarbonDioxide()
        Dim Result(,,) As String = UserAPI.SolidTemperature(Gas, {0.9, 0.1}, 3.0, PengRobinson)
        ' The third index reads as follows: 1 is the temperature as text and 2 is the component
        ' that forms the solid.
        Dim Tsolid As Double = CDbl(Result(0, 0, 1))

        Assert.Equal("Carbon Dioxide", Result(0, 0, 2))
        Assert.InRange(Tsolid, 195.0, 210.0)
        ' Index (0, 3, 1) is the solid phase fraction. Being positive one kelvin below and zero
        ' one kelvin above brackets the reported temperature.
        Assert.True(UserAPI.PTFlash(Gas, {0.9, 0.1}, 3.0, Tsolid - 1, PengRobinson, False)(0, 3, 1) > 0)
        Assert.Equal(0.0, UserAPI.PTFlash(Gas, {0.9, 0.1}, 3.0, Tsolid + 1, PengRobinson, False)(0, 3, 1))
    End Sub

    <Fact>
    Public Sub SolidTemperature_SkipsAnEmptyFeed()
        ' An all-zero feed gives the skip marker in column 0 instead of a temperature.
        Assert.Equal("-1000", UserAPI.SolidTemperature(Gas, {0.0, 0.0}, 3.0, PengRobinson)(0, 0, 0))
    End Sub

    <Fact>
    Public Sub SolidTemperatureCalculations_HexadecaneFreezesBelowItsMeltingPoint()
        Dim params = Feed({"Methane", "n-Hexadecane"}, {0.99, 0.01}, 3.0, 0.0)
        Dim Result(,,) As String = UserCalculations.SolidTemperatureCalculations(params)

        Assert.Equal("n-Hexadecane", Result(0, 0, 2))
        Assert.InRange(CDbl(Result(0, 0, 1)), 270.0, 291.3)
    End Sub

    <Fact>
    Public Sub SolidTemperatureCalculations_FindsNoSolidBubblePointOfOneComponent()
        Dim params = Feed({"n-Hexadecane"}, {1.0}, 3.0, 0.0)
        ' With only one component there is no solid bubble point, so column 0 holds the skip
        ' marker.
        params.SolidBubblePointCalculation = True

        Assert.Equal("-1000", CType(UserCalculations.SolidTemperatureCalculations(params), String(,,))(0, 0, 0))
    End Sub

    <Fact>
    Public Sub FlashCalculations_SplitsOffSolidCarbonDioxideAndFlagsSolidsAtTheDewPoint()
        Dim params = Feed(Gas, {0.9, 0.1}, 3.0, 190.0)
        params.FlashType = "Flash"
        params.WarnMeOfSolidsinPhases = True
        Dim Flash(,,) As Double = UserCalculations.FlashCalculations(params)
        ' Phase 0 is vapour and 3 is solid; the last index 1 is the phase fraction and 3 is the
        ' carbon dioxide mole fraction, which is 1.0 for the pure solid.
        Dim Vapour As Double = Flash(0, 0, 1), Solid As Double = Flash(0, 3, 1)

        Assert.InRange(Solid, 0.01, 0.1)
        Assert.Equal(1.0, Flash(0, 3, 3))
        ' Carbon dioxide balance, e.g. vapour 0.95 at 0.0526 gives 0.05, plus solid 0.05, equals
        ' the feed's 0.1.
        Assert.Equal(0.1, Vapour * Flash(0, 0, 3) + Solid, 6)
        ' The dew point of this gas at 3 MPa lies below its solid temperature.
        params.FlashType = "Dew"
        ' A zero temperature lets the dew routine solve for temperature at the given pressure;
        ' giving both is skipped, as a later test shows.
        params.Temperature(0) = 0
        UserCalculations.FlashCalculations(params)
        Assert.True(params.SolidsinMixtureNumber(0))
        Assert.True(params.SolidsFoundinPhaseCalculations)
    End Sub

    <Fact>
    Public Sub FlashCalculations_GivesSolidCarbonDioxideItsMolarDensity()
        Dim params = Feed(Gas, {0.9, 0.1}, 3.0, 190.0)
        ' Index (0, 3, 0) is the solid's molar density: 1562 / 44.01 ≈ 35.49.
        params.FlashType = "Flash"

        ' Solid carbon dioxide: 1562 kg/m³ and 44.01 g/mol, whatever the amount of solid.
        Assert.Equal(35.5, UserCalculations.FlashCalculations(params)(0, 3, 0), 1)
    End Sub

    <Fact>
    Public Sub FlashCalculations_SkipsADewPointWithBothTemperatureAndPressureGiven()
        Dim params = Feed(Gas, {0.9, 0.1}, 3.0, 190.0)
        params.FlashType = "Dew"

        ' A dew point with both temperature and pressure set gives -1000 in the first cell.
        Assert.Equal(-1000.0, UserCalculations.FlashCalculations(params)(0, 0, 0))
    End Sub

    <Fact>
    Public Sub SolidConcentrationCalculations_IsTheCarbonDioxideOfAGasSaturatedWithSolid()
        ' A pure methane feed with the solute named separately; the routine finds how much of it
        ' the fluid holds at saturation.
        Dim params = Feed(Gas, {1.0, 0.0}, 3.0, 190.0)
        params.SolidSearch_Solute = "Carbon Dioxide"
        Dim Result(,,) As String = UserCalculations.SolidConcentrationCalculations(params)

        Dim Saturated = Feed(Gas, {0.9, 0.1}, 3.0, 190.0)
        Saturated.FlashType = "Flash"
        Dim Vapour As Double = UserCalculations.FlashCalculations(Saturated)(0, 0, 3)
        ' A 10 % feed leaves solid at 190 K, so its vapour's carbon dioxide fraction is the
        ' saturated value the routine must match.
        Assert.Equal(Vapour, CDbl(Result(0, 0, 1)), 4)
    End Sub

    <Fact>
    Public Sub SolidConcentrationCalculations_IsTheCarbonDioxideOfALiquidSaturatedWithSolid()
        ' Methane is a liquid at 170 K and 3 MPa.
        Dim params = Feed(Gas, {1.0, 0.0}, 3.0, 170.0)
        params.SolidSearch_Solute = "Carbon Dioxide"
        Dim Result(,,) As String = UserCalculations.SolidConcentrationCalculations(params)

        Dim Saturated = Feed(Gas, {0.9, 0.1}, 3.0, 170.0)
        Saturated.FlashType = "Flash"
        ' Phase index 2 is the liquid, whose carbon dioxide fraction is the saturated value.
        Dim Liquid As Double = UserCalculations.FlashCalculations(Saturated)(0, 2, 3)
        Assert.Equal(Liquid, CDbl(Result(0, 0, 1)), 4)
        Assert.NotEqual("-1000", Result(0, 5, 1))
    End Sub

    <Fact>
    Public Sub SolidConcentrationCalculations_MarksAPointWithoutSolidCondition()
        Dim params = Feed(Gas, {1.0, 0.0}, 3.0, 190.0)
        params.SolidSearch_Solute = "Carbon Dioxide"
        params.SolidConditionExists(0) = False
        Dim Result(,,) As String = UserCalculations.SolidConcentrationCalculations(params)

        Assert.Equal("-", Result(0, 0, 0))
        ' Row 5, column 1 carries "-1" here, while the liquid case above gives something other
        ' than "-1000".
        Assert.Equal("-1", Result(0, 5, 1))
    End Sub

    <Fact>
    Public Sub CalculateEutecticCurve_RunsFromTheMethaneEutecticToSolidCarbonDioxide()
        Dim params = Feed(Gas, {0.5, 0.5}, 3.0, 0.0)
        ' Eutectic_P is given in Pa, whereas Feed takes its pressure in MPa.
        params.Eutectic_P = 3000000.0
        Dim Curve(,) As String = SolidCalculations.CalculateEutecticCurve(params, "Carbon Dioxide", 0)
        Dim Last As Integer = Curve.GetLength(0) - 1

        ' Last row: solute, pressure, eutectic temperature and composition. Methane's triple point is 90.69 K.
        Assert.Equal("Carbon Dioxide", Curve(Last, 0))
        Assert.InRange(CDbl(Curve(Last, 2)), 85.0, 90.7)
        ' An eutectic composition below 0.01 means almost pure methane.
        Assert.InRange(CDbl(Curve(Last, 3)), 0.0, 0.01)
        ' The row of pure carbon dioxide freezes near its triple point, 216.6 K.
        Assert.Equal("1", Curve(Last - 1, 0))
        Assert.InRange(CDbl(Curve(Last - 1, 2)), 215.0, 220.0)
    End Sub

    <Fact>
    Public Sub SolidPhaseDiagram_FrostPointRisesWithPressureOfTheGas()
        Dim params = Feed(Gas, {0.9, 0.1}, 1.0, 0.0)
        ' The first index runs over pressures: row 0 is at 1 MPa, as set by Feed, and row 1 is at
        ' 3 MPa.
        Dim Diagram(,,) As String = SolidCalculations.SolidPhaseDiagram(params, {0.9, 0.1}, 3000000.0, 1000000.0, 1)

        ' Row 8 holds the first transition at each pressure (MPa), with its temperature.
        Assert.Equal("1", Diagram(0, 8, 0))
        Assert.Equal("3", Diagram(1, 8, 0))
        Assert.True(CDbl(Diagram(1, 8, 1)) > CDbl(Diagram(0, 8, 1)) + 5)
        ' The 3 MPa transition matches SolidTemperature to three decimals.
        Assert.Equal(CDbl(UserAPI.SolidTemperature(Gas, {0.9, 0.1}, 3.0, PengRobinson)(0, 0, 1)), CDbl(Diagram(1, 8, 1)), 3)
    End Sub

End Class
