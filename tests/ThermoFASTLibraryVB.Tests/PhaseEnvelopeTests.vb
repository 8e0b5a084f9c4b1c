Imports ThermoFAST_Library_VB
Imports Xunit

''' <summary>
''' The phase-envelope job of the Visual Basic library (UserAPI.PhaseEnvelopeData) on the
''' Peng-Robinson equation of state: a natural gas, a pure component and an empty feed.
''' </summary>
Public Class PhaseEnvelopeTests

    Private ReadOnly Components() As String = {"Methane", "Ethane", "Propane"}

    ''' <summary>A calculation set up for the given amounts, as a caller of PhaseEnvelopeData prepares it.</summary>
    Private Function Feed(Amounts() As Double) As CalculationData.CalculationParameters
        Dim params As New CalculationData.CalculationParameters
        params.SelectedModel_EOS = EquationsOfState.EquationOfStateModel.FromID(EquationsOfState.EOSModelID.Cubic_PengRobinson)
        params.SetMixtureComposition(Components, Amounts)
        Return params
    End Function

    <Fact>
    Public Sub PhaseEnvelopeData_TracesBothCurvesToTheCriticalPoint()
        Dim params = Feed({0.7, 0.2, 0.1})
        Dim Envelope As New UserAPI.PhaseEnvelopeData(params)
        Dim Dew(,) As Double = Envelope.DewPointCurve, Bubble(,) As Double = Envelope.BubblePointCurve
        Dim Pc As Double = Envelope.CriticalPoint(0), Tc As Double = Envelope.CriticalPoint(1)

        Assert.Null(params.OutputMessage)
        Assert.InRange(Pc, 7.0, 9.5)
        Assert.InRange(Tc, 240.0, 270.0)
        Assert.True(Dew.GetLength(0) > 20 And Bubble.GetLength(0) > 20)
        ' Both curves end at the critical point; the dew curve passes the cricondentherm above Tc.
        Assert.Equal(Tc, Dew(Dew.GetLength(0) - 1, 1), 1)
        Assert.Equal(Tc, Bubble(Bubble.GetLength(0) - 1, 1), 1)
        Dim Cricondentherm As Double = 0
        For i As Integer = 0 To Dew.GetLength(0) - 1 : Cricondentherm = Math.Max(Cricondentherm, Dew(i, 1)) : Next
        Assert.True(Cricondentherm > Tc + 5)
        ' A point of the dew curve is the dew point that UserAPI.DewPointT finds at its pressure.
        Dim Row As Integer = Dew.GetLength(0) \ 4
        Assert.Equal(Dew(Row, 1), UserAPI.DewPointT(Components, {0.7, 0.2, 0.1}, Dew(Row, 0), EquationsOfState.EOSModelID.Cubic_PengRobinson, True), 1)
    End Sub

    <Fact>
    Public Sub PhaseEnvelopeData_OfAGasWithPentaneAndHexaneMeetsAtTheCriticalPoint()
        ' Mole amounts of a natural gas with 1 % each of n-pentane and n-hexane, summing to 102, on
        ' the Wilson-Redlich-Kwong equation of state.
        Dim Gas() As String = {"Methane", "Ethane", "Propane", "n-Butane", "Carbon Dioxide", "Nitrogen", "n-Pentane", "n-Hexane"}
        Dim Amounts() As Double = {85, 6, 3, 2, 2, 2, 1, 1}
        Dim Model As Integer = EquationsOfState.EOSModelID.Cubic_WilsonRedlichKwong
        Dim params As New CalculationData.CalculationParameters
        params.SelectedModel_EOS = EquationsOfState.EquationOfStateModel.FromID(Model)
        params.SetMixtureComposition(Gas, Amounts)
        Dim Envelope As New UserAPI.PhaseEnvelopeData(params)
        Dim Dew(,) As Double = Envelope.DewPointCurve, Bubble(,) As Double = Envelope.BubblePointCurve
        Dim Pc As Double = Envelope.CriticalPoint(0), Tc As Double = Envelope.CriticalPoint(1)

        Assert.Null(params.OutputMessage)
        Assert.InRange(Tc, 200.0, 250.0)
        ' Both curves end at the critical point, which lies below the cricondenbar of the dew curve.
        Assert.Equal(Tc, Dew(Dew.GetLength(0) - 1, 1), 1)
        Assert.Equal(Tc, Bubble(Bubble.GetLength(0) - 1, 1), 1)
        Dim Cricondenbar As Double = 0
        For i As Integer = 0 To Dew.GetLength(0) - 1 : Cricondenbar = Math.Max(Cricondenbar, Dew(i, 0)) : Next
        Assert.True(Cricondenbar > Pc + 1)
        ' The bubble curve runs from the critical point down to low pressure, and a point on it
        ' is the bubble point that UserAPI.BubblePointT finds at its pressure.
        Dim Row As Integer = Bubble.GetLength(0) - 1
        Do While Bubble(Row, 0) > 0.6 * Pc : Row -= 1 : Loop
        Assert.True(Bubble(Row, 0) < Pc - 1)
        Assert.Equal(Bubble(Row, 1), UserAPI.BubblePointT(Gas, Amounts, Bubble(Row, 0), Model, True), 1)
    End Sub

    <Fact>
    Public Sub PhaseEnvelopeData_OfOneComponentIsItsVapourPressureCurve()
        Dim Envelope As New UserAPI.PhaseEnvelopeData(Feed({0.0, 1.0, 0.0}))

        ' Ethane: Tc 305.32 K, Pc 4.872 MPa
        Assert.Equal(4.872, Envelope.CriticalPoint(0), 3)
        Assert.Equal(305.32, Envelope.CriticalPoint(1), 2)
        Assert.Equal(Envelope.BubblePointCurve.GetLength(0), Envelope.DewPointCurve.GetLength(0))
        Assert.Equal(Envelope.BubblePointCurve(10, 0), Envelope.DewPointCurve(10, 0))
    End Sub

    <Fact>
    Public Sub FlashCalculations_FindsTheRetrogradeDewPointAsTheFurthestPoint()
        ' 262 K lies between the critical temperature and the cricondentherm: two dew pressures.
        Dim Pressures(1) As Double
        For Each Furthest As Boolean In {False, True}
            Dim params = Feed({0.7, 0.2, 0.1})
            params.FlashType = "Dew"
            params.Temperature(0) = 262.0
            params.FindLastPoint_PE = Furthest
            UserCalculations.FlashCalculations(params)
            Pressures(If(Furthest, 1, 0)) = params.Pressure(0)
        Next

        Assert.InRange(Pressures(0), 2000000.0, 5000000.0)
        Assert.InRange(Pressures(1), 7500000.0, 8500000.0)
    End Sub

    <Fact>
    Public Sub FlashCalculations_RunsAgainOnTheSameParametersWithoutOneComponent()
        ' The first run leaves two active components of the three listed.
        Dim params = Feed({0.7, 0.0, 0.3})
        params.FlashType = "Flash"
        params.Temperature(0) = 220.0
        params.Pressure(0) = 3.0
        Dim First(,,) As Double = UserCalculations.FlashCalculations(params)
        Dim Again(,,) As Double = UserCalculations.FlashCalculations(params)

        Assert.Equal(First(0, 0, 4), Again(0, 0, 4))
        Assert.InRange(Again(0, 0, 4), 0.001, 0.3)
    End Sub

    <Fact>
    Public Sub PhaseEnvelopeData_OfAnEmptyFeedReportsNoEnvelope()
        Dim params = Feed({0.0, 0.0, 0.0})
        Dim Envelope As New UserAPI.PhaseEnvelopeData(params)

        Assert.True(Double.IsNaN(Envelope.CriticalPoint(1)))
        Assert.StartsWith("Initial values", CStr(params.OutputMessage.Text))
    End Sub

End Class
