Imports System.Math
Imports ThermoFAST_Library_VB.CalculationData
Imports ThermoFAST_Library_VB.EquationsOfState
Imports ThermoFAST_Library_VB.SaturationCalculations

''' <summary>
''' Phase envelopes of a feed on the selected cubic equation of state, traced point by point with
''' SaturationPoint. Pressures in the returned tables are in MPa, temperatures in K.
''' </summary>
Public Module PhaseEnvelope

    ''' <summary>
    ''' The dew (block 0) and bubble (block 1) curves of a mixture.
    ''' "NORMAL": both curves traced in pressure steps of 10 % from 0.1 MPa until they fail or meet;
    ''' row 0 holds the critical point (k = 0 p, 1 T, 2 v, 4 compressibility factor), taken where the
    ''' curves meet, and rows 2 onward the curve points: block 0 holds p, T, v, v(liquid), Z,
    ''' Z(liquid), block 1 holds p, T, v(liquid), v, Z(liquid), Z (v in m³/mol); p = 0 marks no point.
    ''' "Point": the curves about the given T (or, with T = 0, the given P): rows 2 to 4 hold three
    ''' points, (row, block, 0) = T and (row, block, 1) = p, and the last row holds at (·, 0, 0) the
    ''' index that DewPointPressure_FULL reads (4).
    ''' </summary>
    ''' <param name="Mode">"NORMAL" or "Point"</param>
    ''' <param name="Bubble">Point mode: trace the bubble curve</param>
    ''' <param name="Dew">Point mode: trace the dew curve</param>
    ''' <param name="T">Point mode: the temperature (K), or 0</param>
    ''' <param name="P">Point mode: the pressure (MPa) when T = 0</param>
    ''' <param name="LocateFurthestPoint">Not used: the curves are traced on their normal (non-retrograde) side</param>
    Public Function PhaseEnvelope(ByRef params As CalculationParameters, ByVal z() As Double, ByVal Mode As String, ByVal Bubble As Boolean, ByVal Dew As Boolean,
                                  ByVal T As Double, ByVal P As Double, ByVal LocateFurthestPoint As Boolean) As Double(,,)
        If Mode = "Point" Then
            Dim Envelope(5, 1, 5) As Double
            For Block As Integer = 0 To 1
                If Not If(Block = 0, Dew, Bubble) Then Continue For
                Dim Guess As Double = 0
                For i As Integer = 0 To 2
                    ' Three points 1 K (or 2 % in pressure) apart about the given value
                    Dim Point() As Double
                    If T <> 0 Then
                        Point = SaturationPoint(params, z, If(Block = 0, "Dew", "Bubble"), T + i - 1, 0.0, Guess)
                        Guess = Point(1)
                    Else
                        Point = SaturationPoint(params, z, If(Block = 0, "Dew", "Bubble"), 0.0, P * 1000000.0 * (0.98 + 0.02 * i), Guess)
                        Guess = Point(0)
                    End If
                    Envelope(2 + i, Block, 0) = Point(0)
                    Envelope(2 + i, Block, 1) = Point(1) / 1000000.0
                Next
            Next
            Envelope(5, 0, 0) = 4
            Return Envelope
        End If

        ' NORMAL: trace both curves upward in pressure
        Const MaxRows As Integer = 150
        Dim Curves(MaxRows + 1, 1, 5) As Double
        Dim Guess0 As Double = 0, Guess1 As Double = 0
        Dim Pressure As Double = 100000.0
        Dim Row As Integer = 2
        Dim Critical() As Double = Nothing, Met As Boolean = False
        Do While Row <= MaxRows + 1
            Dim DewPoint() As Double = SaturationPoint(params, z, "Dew", 0.0, Pressure, Guess0)
            Dim BubblePoint() As Double = SaturationPoint(params, z, "Bubble", 0.0, Pressure, Guess1)
            If DewPoint(0) = 0 Or BubblePoint(0) = 0 Or BubblePoint(0) > DewPoint(0) Then Exit Do
            Guess0 = DewPoint(0) : Guess1 = BubblePoint(0)
            EnvelopeRow(params, Curves, Row, 0, DewPoint, z)
            EnvelopeRow(params, Curves, Row, 1, BubblePoint, z)
            Critical = {Pressure, (DewPoint(0) + BubblePoint(0)) / 2}
            If DewPoint(0) - BubblePoint(0) < 0.5 Then Met = True : Exit Do
            Row += 1
            Pressure *= 1.1
        Loop
        ' The critical point is taken where the two curves meet; a trace that ends before they meet
        ' leaves it at zero, which the caller reports as a failed envelope.
        If Met Then
            Dim Copy() As Double = z.Clone()
            Dim v As Double = CubicEOS(params, EOSFlashType.PT, Critical(1), Critical(0), Copy, EOSPhaseType.Vapour, EOSCalculationType.Density, params.BIP_Calculations)
            Curves(0, 0, 0) = Critical(0) / 1000000.0 : Curves(0, 0, 1) = Critical(1)
            Curves(0, 0, 2) = v : Curves(0, 0, 4) = Critical(0) * v / (PhysicalUnits.GasConstant.Value * Critical(1))
        End If
        Return Curves
    End Function

    ''' <summary>
    ''' Writes one saturation point into a row of the envelope table: p (MPa), T, then the volumes
    ''' and compressibility factors of the bulk phase (the feed) and of the incipient phase.
    ''' </summary>
    Private Sub EnvelopeRow(ByRef params As CalculationParameters, ByRef Curves(,,) As Double, ByVal Row As Integer, ByVal Block As Integer, ByVal Point() As Double, ByVal z() As Double)
        Dim T As Double = Point(0), P As Double = Point(1)
        Dim Incipient(params.NComps) As Double, Feed() As Double = z.Clone()
        For i As Integer = 0 To params.NComps : Incipient(i) = Point(2 + i) : Next
        Dim BulkPhase As EOSPhaseType = If(Block = 0, EOSPhaseType.Vapour, EOSPhaseType.Liquid)
        Dim OtherPhase As EOSPhaseType = If(Block = 0, EOSPhaseType.Liquid, EOSPhaseType.Vapour)
        Dim vBulk As Double = CubicEOS(params, EOSFlashType.PT, T, P, Feed, BulkPhase, EOSCalculationType.Density, params.BIP_Calculations)
        Dim vOther As Double = CubicEOS(params, EOSFlashType.PT, T, P, Incipient, OtherPhase, EOSCalculationType.Density, params.BIP_Calculations)
        Dim RT As Double = PhysicalUnits.GasConstant.Value * T
        Curves(Row, Block, 0) = P / 1000000.0 : Curves(Row, Block, 1) = T
        Curves(Row, Block, 2) = vBulk : Curves(Row, Block, 3) = vOther
        Curves(Row, Block, 4) = P * vBulk / RT : Curves(Row, Block, 5) = P * vOther / RT
    End Sub

    ''' <summary>
    ''' The vapour-pressure curve of a pure substance from its vapour-pressure coefficients, in 50
    ''' steps from its triple point (or half its critical temperature) to the critical point, in the
    ''' layout of PhaseEnvelope "NORMAL" with the same points in both blocks; row 0 holds the
    ''' critical point (Pc, Tc, vc, Zc).
    ''' </summary>
    Public Function PhaseEnvelope_PureComponent(ByRef params As CalculationParameters, ByVal z() As Double) As Double(,,)
        Dim Curves(52, 1, 5) As Double
        Dim Tc As Double = params.Tc(0)
        Dim Tstart As Double = Max(params.TPT(0), 0.5 * Tc)
        Curves(0, 0, 0) = params.Pc(0) / 1000000.0 : Curves(0, 0, 1) = Tc
        Curves(0, 0, 2) = params.vc(0) : Curves(0, 0, 4) = params.Zc(0)
        For Row As Integer = 2 To 52
            Dim T As Double = Tstart + (Tc - Tstart) * (Row - 2) / 50
            Dim P As Double = Min(VapourPressure_Antoine(params, T, z), params.Pc(0))
            Dim Point(2) As Double
            Point(0) = T : Point(1) = P : Point(2) = 1.0
            EnvelopeRow(params, Curves, Row, 0, Point, z)
            EnvelopeRow(params, Curves, Row, 1, Point, z)
        Next
        Return Curves
    End Function

End Module
