Imports System.Math
Imports ThermoFAST_Library_VB.CalculationData
Imports ThermoFAST_Library_VB.EquationsOfState
Imports ThermoFAST_Library_VB.SaturationCalculations

''' <summary>
''' Phase envelopes of a feed on the selected cubic equation of state: the whole saturation line
''' traced by continuation, or points about a given T or P from SaturationPoint. Pressures in the
''' returned tables are in MPa, temperatures in K.
''' </summary>
Public Module PhaseEnvelope

    ''' <summary>
    ''' The dew (block 0) and bubble (block 1) curves of a mixture.
    ''' "NORMAL": the saturation line traced from the dew point at 0.1 MPa through the critical point
    ''' down to the bubble point at 0.1 MPa; row 0 holds the critical point (k = 0 p, 1 T, 2 v, 4
    ''' compressibility factor), and rows 2 onward the curve points: block 0 holds p, T, v,
    ''' v(liquid), Z, Z(liquid), block 1 holds p, T, v(liquid), v, Z(liquid), Z (v in m³/mol), each
    ''' curve from low pressure up to the critical point; p = 0 marks no point.
    ''' "Point": the curves about the given T (or, with T = 0, the given P), from SaturationPoint or,
    ''' where that fails, from the traced envelope: rows 2 to 4 hold three points, (row, block, 0) = p
    ''' and (row, block, 1) = T, and the last row holds at (·, 0, 0) the index that
    ''' DewPointPressure_FULL reads (4).
    ''' </summary>
    ''' <param name="Mode">"NORMAL" or "Point"</param>
    ''' <param name="Bubble">Point mode: trace the bubble curve</param>
    ''' <param name="Dew">Point mode: trace the dew curve</param>
    ''' <param name="T">Point mode: the temperature (K), or 0</param>
    ''' <param name="P">Point mode: the pressure (MPa) when T = 0</param>
    ''' <param name="LocateFurthestPoint">Point mode: take the traced points about the last crossing of T (or P), such
    ''' as the upper (retrograde) dew point</param>
    Public Function PhaseEnvelope(ByRef params As CalculationParameters, ByVal z() As Double, ByVal Mode As String, ByVal Bubble As Boolean, ByVal Dew As Boolean,
                                  ByVal T As Double, ByVal P As Double, ByVal LocateFurthestPoint As Boolean) As Double(,,)
        ' The feed may come as mole amounts (PhaseEnvelopeData passes OverallComposition as given)
        z = UtilityFunctions.Normalise(z.Clone())
        If Mode = "Point" Then
            Dim Envelope(5, 1, 5) As Double
            Dim Traced(,,) As Double = Nothing
            For Block As Integer = 0 To 1
                If Not If(Block = 0, Dew, Bubble) Then Continue For
                Dim Guess As Double = 0, Found As Boolean = Not LocateFurthestPoint
                For i As Integer = 0 To 2
                    If LocateFurthestPoint Then Exit For
                    ' Three points 1 K (or 2 % in pressure) apart about the given value
                    Dim Point() As Double
                    If T <> 0 Then
                        Point = SaturationPoint(params, z, If(Block = 0, "Dew", "Bubble"), T + i - 1, 0.0, Guess)
                        Guess = Point(1)
                    Else
                        Point = SaturationPoint(params, z, If(Block = 0, "Dew", "Bubble"), 0.0, P * 1000000.0 * (0.98 + 0.02 * i), Guess)
                        Guess = Point(0)
                    End If
                    Envelope(2 + i, Block, 0) = Point(1) / 1000000.0
                    Envelope(2 + i, Block, 1) = Point(0)
                    If Point(0) = 0 Then Found = False
                Next
                If Found Then Continue For
                ' Otherwise the three traced points about the first crossing of T (or P) on the
                ' curve, going from low pressure to the critical point, or about the last one.
                If Traced Is Nothing Then Traced = PhaseEnvelope(params, z, "NORMAL", False, False, 0, 0, False)
                Dim Key As Integer = If(T <> 0, 1, 0), Value As Double = If(T <> 0, T, P)
                For Offset As Integer = 0 To Traced.GetLength(0) - 5
                    Dim Row As Integer = If(LocateFurthestPoint, Traced.GetLength(0) - 2 - Offset, 3 + Offset)
                    If Traced(Row + 1, Block, 0) <> 0 AndAlso (Traced(Row, Block, Key) - Value) * (Traced(Row + 1, Block, Key) - Value) <= 0 Then
                        For i As Integer = 0 To 2
                            Envelope(2 + i, Block, 0) = Traced(Row - 1 + i, Block, 0) : Envelope(2 + i, Block, 1) = Traced(Row - 1 + i, Block, 1)
                        Next
                        Exit For
                    End If
                Next
            Next
            Envelope(5, 0, 0) = 4
            Return Envelope
        End If

        ' NORMAL: continuation along the saturation line of the feed from its dew point at 0.1 MPa,
        ' through the critical point and down the bubble curve to 0.1 MPa. Unknowns X = ln K (K =
        ' incipient / feed fraction), ln T, ln P; one of them is specified at each point, the one
        ' that changes fastest along the line.
        Dim N As Integer = params.NComps, M As Integer = N + 2
        Dim Start() As Double = SaturationPoint(params, z, "Dew", 0.0, 100000.0)
        If Start(0) = 0 Then Return New Double(2, 1, 5) {}
        Dim X(M) As Double
        For i As Integer = 0 To N : X(i) = Log(Start(2 + i) / z(i)) : Next
        X(N + 1) = Log(Start(0)) : X(N + 2) = Log(Start(1))
        Dim DewPoints As New List(Of Double()), BubblePoints As New List(Of Double())
        Dim Critical() As Double = Nothing
        Dim Spec As Integer = N + 2, Stp As Double = 0.05
        Dim Xprev() As Double = Nothing, Tangent(M) As Double
        Tangent(Spec) = 1
        For Count As Integer = 1 To 600
            ' All ln K pass zero together at the critical point. The step crosses it where ln K of
            ' the component that leads at the last point (the largest |ln K|) would change sign or
            ' come within half its value of zero: that ln K is then specified at minus its last
            ' value, and the feed and incipient phases change roles for this and every later
            ' point. The roles stay fixed within the Newton iterations, and a point whose leading
            ' ln K changes sign otherwise is refused.
            Dim Lead As Integer = 0, Crossing As Boolean = False
            If Xprev IsNot Nothing And Critical Is Nothing Then
                For i As Integer = 0 To N
                    If Abs(Xprev(i)) > Abs(Xprev(Lead)) Then Lead = i
                Next
                Crossing = Sign(X(Lead)) <> Sign(Xprev(Lead)) Or Abs(X(Lead)) < Abs(Xprev(Lead)) / 2
                If Crossing Then
                    Spec = Lead
                    For i As Integer = 0 To M : X(i) = Xprev(i) - Tangent(i) * 2 * Xprev(Lead) / Tangent(Lead) : Next
                End If
            End If
            Dim J(,) As Double = Nothing
            If Not EnvelopeNewton(params, z, X, Spec, Critical Is Nothing Xor Crossing, J) OrElse
               (Xprev IsNot Nothing And Critical Is Nothing And Not Crossing AndAlso Sign(X(Lead)) <> Sign(Xprev(Lead))) Then
                If Xprev Is Nothing Or Stp < 0.0001 Then Exit For
                Stp /= 2
                For i As Integer = 0 To M : X(i) = Xprev(i) + Tangent(i) * Stp : Next
                Continue For
            End If
            T = Exp(X(N + 1)) : P = Exp(X(N + 2))
            Dim Point(N + 2) As Double
            Point(0) = T : Point(1) = P
            Dim Sum As Double = 0
            For i As Integer = 0 To N : Point(2 + i) = z(i) * Exp(X(i)) : Sum += Point(2 + i) : Next
            For i As Integer = 0 To N : Point(2 + i) /= Sum : Next
            If Crossing Then
                ' The critical point lies where the leading ln K is zero.
                Dim f As Double = Xprev(Lead) / (Xprev(Lead) - X(Lead))
                Critical = {Exp(Xprev(N + 2) + f * (X(N + 2) - Xprev(N + 2))), Exp(Xprev(N + 1) + f * (X(N + 1) - Xprev(N + 1)))}
            End If
            If Critical Is Nothing Then DewPoints.Add(Point) Else BubblePoints.Add(Point)
            If P < 100000.0 And Critical IsNot Nothing Or P > 100000000.0 Or T < 20 Then Exit For

            ' Tangent dX/dS at this point from J·t = e(M), scaled to the new specified variable;
            ' the step keeps T within 1.5 K and ln P, ln K within 0.1 of the point.
            Dim Inv(,) As Double = Inverse(params, J)
            If Inv Is Nothing Then Exit For
            Dim dXdS(M) As Double, Dot As Double = 0
            For i As Integer = 0 To M : dXdS(i) = Inv(i, M) : Next
            ' Near the critical point, where every |ln K| is small, a ln K stays the specified
            ' variable: with T or P specified the Newton steps fall onto the trivial solution (all
            ' K = 1), and the T and P entries of the tangent are differences of nearly equal
            ' fugacities there.
            Dim NewSpec As Integer = 0, LargestLnK As Double = 0
            For i As Integer = 0 To N : LargestLnK = Max(LargestLnK, Abs(X(i))) : Next
            For i As Integer = 0 To If(LargestLnK < 0.25, N, M)
                If Abs(dXdS(i)) > Abs(dXdS(NewSpec)) Then NewSpec = i
            Next
            For i As Integer = 0 To M : dXdS(i) /= dXdS(NewSpec) : Dot += dXdS(i) * Tangent(i) : Next
            If Dot < 0 Then
                For i As Integer = 0 To M : dXdS(i) = -dXdS(i) : Next
            End If
            Spec = NewSpec : Tangent = dXdS
            Stp = Min(Stp * 1.5, 0.1)
            Dim Largest As Double = 0
            For i As Integer = 0 To M : Largest = Max(Largest, Abs(dXdS(i)) * If(i = N + 1, T / 1.5, 10)) : Next
            Stp = Min(Stp, 1 / Largest)
            Xprev = X.Clone()
            For i As Integer = 0 To M : X(i) += dXdS(i) * Stp : Next
        Next

        ' Rows from 2: the dew curve in block 0 and the bubble curve in block 1, both from low
        ' pressure up to the critical point, where both end.
        If Critical IsNot Nothing Then
            Dim CriticalRow(N + 2) As Double
            CriticalRow(0) = Critical(1) : CriticalRow(1) = Critical(0)
            For i As Integer = 0 To N : CriticalRow(2 + i) = z(i) : Next
            DewPoints.Add(CriticalRow) : BubblePoints.Insert(0, CriticalRow)
        End If
        BubblePoints.Reverse()
        Dim Curves(1 + Max(Max(DewPoints.Count, BubblePoints.Count), 1), 1, 5) As Double
        For Row As Integer = 0 To DewPoints.Count - 1 : EnvelopeRow(params, Curves, Row + 2, 0, DewPoints(Row), z) : Next
        For Row As Integer = 0 To BubblePoints.Count - 1 : EnvelopeRow(params, Curves, Row + 2, 1, BubblePoints(Row), z) : Next
        ' A trace that never passes the critical point leaves row 0 at zero, which the caller
        ' reports as a failed envelope.
        If Critical IsNot Nothing Then
            Dim Copy() As Double = z.Clone()
            Dim v As Double = CubicEOS(params, EOSFlashType.PT, Critical(1), Critical(0), Copy, EOSPhaseType.Vapour, EOSCalculationType.Density, params.BIP_Calculations)
            Curves(0, 0, 0) = Critical(0) / 1000000.0 : Curves(0, 0, 1) = Critical(1)
            Curves(0, 0, 2) = v : Curves(0, 0, 4) = Critical(0) * v / (PhysicalUnits.GasConstant.Value * Critical(1))
        End If
        Return Curves
    End Function

    ''' <summary>
    ''' Newton iterations on the saturation-line equations ln Ki + ln φi(incipient) − ln φi(feed) = 0,
    ''' Σ zi·Ki = 1 and X(Spec) fixed, with a forward-difference Jacobian. The feed is the vapour
    ''' on the dew side, the liquid past the critical point.
    ''' </summary>
    ''' <returns>True when converged; J holds the Jacobian at the solution</returns>
    Private Function EnvelopeNewton(ByRef params As CalculationParameters, ByVal z() As Double, ByRef X() As Double, ByVal Spec As Integer,
                                    ByVal DewSide As Boolean, ByRef J(,) As Double) As Boolean
        Dim M As Integer = X.Length - 1
        Dim S As Double = X(Spec)
        For Iteration As Integer = 1 To 25
            Dim F() As Double = EnvelopeResiduals(params, z, X, Spec, S, DewSide)
            ReDim J(M, M)
            For k As Integer = 0 To M
                Dim Xh() As Double = X.Clone()
                Xh(k) += 0.000001
                Dim Fh() As Double = EnvelopeResiduals(params, z, Xh, Spec, S, DewSide)
                For i As Integer = 0 To M : J(i, k) = (Fh(i) - F(i)) / 0.000001 : Next
            Next
            Dim Norm As Double = 0
            For i As Integer = 0 To M : Norm = Max(Norm, Abs(F(i))) : Next
            If Double.IsNaN(Norm) Then Return False
            If Norm < 0.000000001 Then Return True
            Dim Inv(,) As Double = Inverse(params, J)
            ' A singular Jacobian fails this solve only, and the step is then shortened; the Kill
            ' flag that Inverse sets would refuse every later inverse of the trace.
            If Inv Is Nothing Then params.Kill = False : Return False
            Dim dX() As Double = MatrixMultiplication_NxN_Nx1_Fixed(Inv, F)
            Dim Largest As Double = 0
            For i As Integer = 0 To M : Largest = Max(Largest, Abs(dX(i))) : Next
            Dim Damping As Double = If(Largest > 0.5, 0.5 / Largest, 1)
            For i As Integer = 0 To M : X(i) -= Damping * dX(i) : Next
        Next
        Return False
    End Function

    ''' <summary>The residuals of the saturation-line equations at X (see EnvelopeNewton).</summary>
    Private Function EnvelopeResiduals(ByRef params As CalculationParameters, ByVal z() As Double, ByVal X() As Double, ByVal Spec As Integer, ByVal S As Double,
                                       ByVal DewSide As Boolean) As Double()
        Dim N As Integer = params.NComps
        Dim T As Double = Exp(X(N + 1)), P As Double = Exp(X(N + 2))
        Dim w(N) As Double, Sum As Double = 0
        For i As Integer = 0 To N : w(i) = z(i) * Exp(X(i)) : Sum += w(i) : Next
        Dim Incipient() As Double = w.Clone()
        For i As Integer = 0 To N : Incipient(i) /= Sum : Next
        Dim PhiW() As Double = FugacityCoefficients(params, T, P, Incipient, If(DewSide, EOSPhaseType.Liquid, EOSPhaseType.Vapour), params.BIP_Calculations)
        Dim PhiZ() As Double = FugacityCoefficients(params, T, P, z, If(DewSide, EOSPhaseType.Vapour, EOSPhaseType.Liquid), params.BIP_Calculations)
        Dim F(N + 2) As Double
        For i As Integer = 0 To N : F(i) = X(i) + Log(PhiW(i)) - Log(PhiZ(i)) : Next
        F(N + 1) = Sum - 1
        F(N + 2) = X(Spec) - S
        Return F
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
