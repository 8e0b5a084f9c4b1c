Imports ThermoFAST_Library_VB

''' <summary>
''' Example of the Visual Basic library's public API (UserAPI): a PT flash, the dew and bubble
''' points and the phase envelope's critical point of a methane/ethane/propane natural gas, and the
''' temperature where solid carbon dioxide appears in a methane/carbon dioxide gas, on the
''' Peng-Robinson equation of state.
''' </summary>
Module Program

    Sub Main()
        Dim Components() As String = {"Methane", "Ethane", "Propane"}
        Dim Amounts() As Double = {0.7, 0.2, 0.1}
        Dim PengRobinson As Integer = EquationsOfState.EOSModelID.Cubic_PengRobinson

        ' PT flash at 3 MPa and 220 K: rows 0 vapour and 1 liquid; slot 0 density (kmol/m³),
        ' slot 1 phase amount, slots 2.. mole fractions.
        Dim Flash(,,) As Double = UserAPI.PTFlash(Components, Amounts, 3.0, 220.0, PengRobinson, True)
        Console.WriteLine("PT flash at 3 MPa, 220 K")
        For Row As Integer = 0 To 1
            Console.Write("  {0}: amount {1:F4}, density {2:F3} kmol/m3, x =", If(Row = 0, "vapour", "liquid"), Flash(0, Row, 1), Flash(0, Row, 0))
            For i As Integer = 0 To Components.Length - 1
                Console.Write(" {0:F4}", Flash(0, Row, 2 + i))
            Next
            Console.WriteLine()
        Next

        Console.WriteLine("Dew point temperature at 3 MPa:    {0:F2} K", UserAPI.DewPointT(Components, Amounts, 3.0, PengRobinson, True))
        Console.WriteLine("Bubble point temperature at 3 MPa: {0:F2} K", UserAPI.BubblePointT(Components, Amounts, 3.0, PengRobinson, True))
        Console.WriteLine("Dew point pressure at 220 K:       {0:F4} MPa", UserAPI.DewPointP(Components, Amounts, 220.0, PengRobinson, True) / 1000000.0)
        Console.WriteLine("Bubble point pressure at 220 K:    {0:F4} MPa", UserAPI.BubblePointP(Components, Amounts, 220.0, PengRobinson, True) / 1000000.0)

        ' Phase envelope: CriticalPoint holds p (MPa), T (K), v (m³/mol) and Z.
        Dim params As New CalculationData.CalculationParameters
        params.SelectedModel_EOS = EquationsOfState.EquationOfStateModel.FromID(PengRobinson)
        params.SetMixtureComposition(Components, Amounts)
        Dim Envelope As New UserAPI.PhaseEnvelopeData(params)
        Console.WriteLine("Critical point:                    {0:F4} MPa, {1:F2} K", Envelope.CriticalPoint(0), Envelope.CriticalPoint(1))

        ' Solid temperature at 3 MPa: row 0 holds the first transition, its temperature and the solid.
        Dim Solid(,,) As String = UserAPI.SolidTemperature({"Methane", "Carbon Dioxide"}, {0.9, 0.1}, 3.0, PengRobinson)
        Console.WriteLine("Solid {0} appears in 10 % CO2 in methane at 3 MPa below {1:F2} K ({2})", Solid(0, 0, 2), CDbl(Solid(0, 0, 1)), Solid(0, 0, 0))
    End Sub

End Module
