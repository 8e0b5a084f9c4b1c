' Exercises the library's public phase-equilibrium calls on fixed feeds, judging results by
' physical consistency rather than stored reference tables. PTFlash returns a three-index array
' whose second index is the phase (0 vapour, 1 liquid). Its third index holds the phase fraction
' at position 1 and then one mole fraction per component from position 2. Pressures go in as MPa,
' while DewPointP and BubblePointP return pascals, so the tests divide by 1,000,000 before feeding
' them back. Bubble and dew temperatures are checked by flashing half a kelvin on either side of
' them.
Imports System.Globalization
Imports System.Threading
Imports ThermoFAST_Library_VB
Imports Xunit

''' <summary>
''' The flash and bubble/dew point jobs of the Visual Basic library through its public API
''' (UserAPI), on a methane/ethane/propane gas with the Peng-Robinson equation of state.
''' </summary>
Public Class UserApiTests

    Private ReadOnly Components() As String = {"Methane", "Ethane", "Propane"}
    ''' <summary>
    ''' Mole fractions summing to 1, so each can be compared directly with the phase-weighted
    ''' composition of a flash.
    ''' </summary>
    Private ReadOnly Amounts() As Double = {0.7, 0.2, 0.1}
    Private Const PengRobinson As Integer = EquationsOfState.EOSModelID.Cubic_PengRobinson

    <Fact>
    Public Sub PTFlash_SplitsTheFeedIntoVapourAndLiquid()
        Dim Flash(,,) As Double = UserAPI.PTFlash(Components, Amounts, 3.0, 220.0, PengRobinson, True)
        Dim Vapour As Double = Flash(0, 0, 1), Liquid As Double = Flash(0, 1, 1)

        Assert.InRange(Vapour, 0.05, 0.95)
        Assert.Equal(1.0, Vapour + Liquid, 9)
        For i As Integer = 0 To 2
            ' Component balance, e.g. methane at index 2: feed 0.7 must equal vapour fraction
            ' times vapour mole fraction plus liquid fraction times liquid mole fraction, to six
            ' decimals.
            Assert.Equal(Amounts(i), Vapour * Flash(0, 0, 2 + i) + Liquid * Flash(0, 1, 2 + i), 6)
        Next
        ' The light component is enriched in the vapour and the heavy one in the liquid.
        Assert.True(Flash(0, 0, 2) > Amounts(0) And Flash(0, 1, 4) > Amounts(2))
        ' Entry 0 of the liquid row must exceed three times that of the vapour row.
        Assert.True(Flash(0, 1, 0) > 3 * Flash(0, 0, 0))
    End Sub

    <Fact>
    Public Sub PTFlash_CondensesTheWaterOfAGasAsAnAqueousLiquid()
        ' Water's vapour pressure at 285 K is 1.4 kPa, so little of it stays in propane at 0.4 MPa.
        Dim Flash(,,) As Double = UserAPI.PTFlash({"Propane", "Water"}, {0.9, 0.1}, 0.4, 285.0, PengRobinson, True)

        ' Index 3 is the mole fraction of water, the second component.
        Assert.InRange(Flash(0, 0, 3), 0.001, 0.01)
        Assert.True(Flash(0, 1, 3) > 0.99)
        Assert.Equal(0.1, Flash(0, 0, 1) * Flash(0, 0, 3) + Flash(0, 1, 1) * Flash(0, 1, 3), 6)
    End Sub

    <Fact>
    Public Sub PTFlash_SkipsAPointWithoutPressure()
        Dim Flash(,,) As Double = UserAPI.PTFlash(Components, Amounts, 0.0, 220.0, PengRobinson, True)

        ' A zero pressure leaves every entry of the returned array at zero rather than raising.
        Assert.All(Flash.Cast(Of Double)(), Sub(Value) Assert.Equal(0.0, Value))
    End Sub

    <Fact>
    Public Sub DewPointT_BoundsTheTwoPhaseRegionAtHighTemperature()
        Dim Tdew As Double = UserAPI.DewPointT(Components, Amounts, 3.0, PengRobinson, True)

        Assert.InRange(Tdew, 230.0, 300.0)
        ' Half a kelvin above the dew point no liquid may form; just below it, only a trace.
        Assert.Equal(0.0, UserAPI.PTFlash(Components, Amounts, 3.0, Tdew + 0.5, PengRobinson, True)(0, 1, 1))
        Assert.InRange(UserAPI.PTFlash(Components, Amounts, 3.0, Tdew - 0.5, PengRobinson, True)(0, 1, 1), 0.000001, 0.05)
    End Sub

    <Fact>
    Public Sub DewPointP_IsThePressureWhoseDewTemperatureIsT()
        Dim Pdew As Double = UserAPI.DewPointP(Components, Amounts, 240.0, PengRobinson, True)

        Assert.InRange(Pdew, 500000.0, 5000000.0)
        ' Round trip: the returned pascals, converted to MPa, must give back 240 K to one decimal
        ' place.
        Assert.Equal(240.0, UserAPI.DewPointT(Components, Amounts, Pdew / 1000000.0, PengRobinson, True), 1)
    End Sub

    <Fact>
    Public Sub DewPointP_OfAPureSubstanceIsItsVapourPressure()
        ' Propane at 300 K: 0.998 MPa
        Dim Psat As Double = UserAPI.DewPointP({"Propane"}, {1.0}, 300.0, PengRobinson, True)

        Assert.InRange(Psat, 970000.0, 1030000.0)
    End Sub

    <Fact>
    Public Sub BubblePointT_BoundsTheTwoPhaseRegionAtLowTemperature()
        Dim Tbub As Double = UserAPI.BubblePointT(Components, Amounts, 3.0, PengRobinson, True)

        Assert.InRange(Tbub, 150.0, 215.0)
        Assert.Equal(0.0, UserAPI.PTFlash(Components, Amounts, 3.0, Tbub - 0.5, PengRobinson, True)(0, 0, 1))
        Assert.InRange(UserAPI.PTFlash(Components, Amounts, 3.0, Tbub + 0.5, PengRobinson, True)(0, 0, 1), 0.000001, 0.05)
    End Sub

    <Fact>
    Public Sub BubblePointP_LiesAboveTheDewPointPressure()
        Dim Pbub As Double = UserAPI.BubblePointP(Components, Amounts, 220.0, PengRobinson, True)
        Dim Pdew As Double = UserAPI.DewPointP(Components, Amounts, 220.0, PengRobinson, True)

        Assert.True(Pbub > Pdew)
        ' Above the bubble pressure the feed is wholly liquid.
        Assert.Equal(1.0, UserAPI.PTFlash(Components, Amounts, Pbub / 1000000.0 + 0.05, 220.0, PengRobinson, True)(0, 1, 1))
        Assert.InRange(UserAPI.PTFlash(Components, Amounts, Pbub / 1000000.0 - 0.05, 220.0, PengRobinson, True)(0, 0, 1), 0.000001, 0.05)
    End Sub

    <Fact>
    Public Sub BubbleAndDewPoints_OfAnEmptyFeedAreNotSolved()
        ' An all-zero feed makes the solvers return 0 instead of a temperature or pressure.
        Assert.Equal(0.0, UserAPI.BubblePointT(Components, {0.0, 0.0, 0.0}, 3.0, PengRobinson, True))
        Assert.Equal(0.0, UserAPI.DewPointP(Components, {0.0, 0.0, 0.0}, 220.0, PengRobinson, True))
    End Sub

    <Fact>
    Public Sub DataTables_ReadTheSameInAnyCulture()
        Dim Saved As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            ' German formatting uses a comma as the decimal separator, so culture-sensitive
            ' parsing would misread 190.564.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            Dim Values() As Double = UtilityFunctions.ArrayReadIn("Tc" & vbLf & "K" & vbLf & "190.564", "Tc", 0, 0, 0, 2, True)
            Assert.Equal(190.564, Values(0))
        Finally
            ' Restoring the saved culture keeps later tests on this thread unaffected.
            Thread.CurrentThread.CurrentCulture = Saved
        End Try
    End Sub

End Class
