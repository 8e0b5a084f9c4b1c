Imports System.Math
Imports ThermoFAST_Library_VB.CalculationData
Imports ThermoFAST_Library_VB.EquationsOfState
Imports ThermoFAST_Library_VB.EquilibriumCalculations

''' <summary>
''' Saturation points of a feed: vapour pressures from the component vapour-pressure
''' coefficients, bubble and dew points (temperature at a given pressure, pressure at a given
''' temperature) on the selected cubic equation of state, the saturation temperature bounds used
''' by the solid searches, and the full bubble/dew point routines whose sibling is
''' DewPointPressure_FULL. Temperatures are in K and pressures in Pa.
''' </summary>
Public Module SaturationCalculations

#Region "Vapour pressure coefficients"

    ''' <summary>
    ''' Vapour pressure (Pa) of component i from its coefficients, ln(p/Pa) = A + B/T + C·ln T + D·T^E.
    ''' </summary>
    Public Function ComponentVapourPressure(ByRef params As CalculationParameters, ByVal i As Integer, ByVal T As Double) As Double
        Return Exp(params.AntoineCoeff(i, 0) + params.AntoineCoeff(i, 1) / T + params.AntoineCoeff(i, 2) * Log(T) + params.AntoineCoeff(i, 3) * T ^ params.AntoineCoeff(i, 4))
    End Function

    ''' <summary>
    ''' Saturation pressure (Pa) of the feed at T from the vapour-pressure coefficients: the vapour
    ''' pressure of a pure substance, the ideal (Raoult) bubble pressure Σ zi·psat,i of a mixture.
    ''' </summary>
    Public Function VapourPressure_Antoine(ByRef params As CalculationParameters, ByVal T As Double, ByVal z() As Double) As Double
        Dim P As Double = 0
        For i As Integer = 0 To params.NComps
            If z(i) <> 0 Then P += z(i) * ComponentVapourPressure(params, i, T)
        Next
        Return P
    End Function

    ''' <summary>
    ''' Saturation temperature (K) of the feed at P from the vapour-pressure coefficients: the
    ''' temperature where VapourPressure_Antoine equals P, found by bisection between 10 K and the
    ''' highest upper temperature limit of the feed's components.
    ''' </summary>
    Public Function VapourTemperature_Antoine(ByRef params As CalculationParameters, ByVal z() As Double, ByVal P As Double) As Double
        Dim Low As Double = 10.0, High As Double = 0
        For i As Integer = 0 To params.NComps
            If z(i) <> 0 Then High = Max(High, params.AntoineCoeff(i, 5))
        Next
        If VapourPressure_Antoine(params, High, z) <= P Then Return High
        For Iteration As Integer = 1 To 100
            Dim T As Double = (Low + High) / 2
            If VapourPressure_Antoine(params, T, z) > P Then High = T Else Low = T
            If High - Low < 0.000001 Then Exit For
        Next
        Return (Low + High) / 2
    End Function

#End Region

#Region "Bubble and dew points on the equation of state"

    ''' <summary>
    ''' A bubble or dew point of the feed by successive substitution on the equation of state,
    ''' started from Wilson ratios. With T = 0 the temperature at P is found (a Newton step on
    ''' ln Σ zi·Ki, or ln Σ zi/Ki, with the Wilson temperature derivative), with P = 0 the pressure
    ''' at T (p·Σ zi·Ki, or p / Σ zi/Ki).
    ''' </summary>
    ''' <param name="Kind">"Bubble" or "Dew"</param>
    ''' <param name="Guess">A starting value of the unknown, or 0 for the Wilson estimate</param>
    ''' <returns>(0) T, (1) P, (2 to NComps + 2) the incipient phase composition; T and P are 0 where no point is found (a
    ''' trivial solution, or no convergence)</returns>
    Public Function SaturationPoint(ByRef params As CalculationParameters, ByVal z() As Double, ByVal Kind As String,
                                    ByVal T As Double, ByVal P As Double, Optional ByVal Guess As Double = 0) As Double()
        Dim N As Integer = params.NComps
        Dim Bubble As Boolean = (Kind = "Bubble")
        Dim FindT As Boolean = (T = 0)
        Dim Result(N + 2) As Double
        Dim W(N) As Double, Incipient(N) As Double

        ' Wilson estimate of the unknown: bisection on the Wilson sum for T, closed form for P.
        If Guess <> 0 Then
            If FindT Then T = Guess Else P = Guess
        ElseIf FindT Then
            Dim Low As Double = 20, High As Double = 3000
            For Iteration As Integer = 1 To 100
                T = (Low + High) / 2
                If (WilsonSum(params, z, P, T, Bubble) > 1) = Bubble Then High = T Else Low = T
            Next
        Else
            P = 1.0
            P = If(Bubble, WilsonSum(params, z, P, T, True), 1 / WilsonSum(params, z, P, T, False))
        End If
        Dim K() As Double = Wilson_EstimateEquilibriumCoefficients(params, P, T)

        Dim Converged As Boolean = False
        For Iteration As Integer = 1 To 300
            Dim Sum As Double = 0, Slope As Double = 0
            For i As Integer = 0 To N
                Incipient(i) = If(Bubble, z(i) * K(i), z(i) / K(i))
                Sum += Incipient(i)
            Next
            For i As Integer = 0 To N : Incipient(i) /= Sum : Next
            Dim PhiL() As Double = FugacityCoefficients(params, T, P, If(Bubble, z, Incipient), EOSPhaseType.Liquid, params.BIP_Calculations)
            Dim PhiV() As Double = FugacityCoefficients(params, T, P, If(Bubble, Incipient, z), EOSPhaseType.Vapour, params.BIP_Calculations)
            Dim Change As Double = 0, Trivial As Double = 0
            Sum = 0
            For i As Integer = 0 To N
                Dim Knew As Double = PhiL(i) / PhiV(i)
                Change += Abs(Log(Knew / K(i)))
                Trivial += Abs(Log(Knew))
                K(i) = Knew
                Sum += If(Bubble, z(i) * K(i), z(i) / K(i))
                Slope += Incipient(i) * 5.373 * (1 + params.w(i)) * params.Tc(i) / T ^ 2
            Next
            If Double.IsNaN(Sum) Or (N > 0 And Trivial < 0.001 * (N + 1)) Then Exit For
            If FindT Then
                ' d ln Σ zK / dT ≈ Σ y·dlnK/dT for a bubble point, and the negative for a dew point.
                Dim dT As Double = Log(Sum) / Slope * If(Bubble, -1, 1)
                T += Max(-0.1 * T, Min(0.1 * T, dT))
            Else
                P = If(Bubble, P * Sum, P / Sum)
            End If
            If Abs(Log(Sum)) < 0.0000000001 And Change < 0.00000001 Then Converged = True : Exit For
        Next

        If Converged Then
            Result(0) = T : Result(1) = P
            For i As Integer = 0 To N : Result(2 + i) = Incipient(i) : Next
        End If
        Return Result
    End Function

    ''' <summary>Σ zi·Ki (bubble) or Σ zi/Ki (dew) with Wilson ratios.</summary>
    Private Function WilsonSum(ByRef params As CalculationParameters, ByVal z() As Double, ByVal P As Double, ByVal T As Double, ByVal Bubble As Boolean) As Double
        Dim K() As Double = Wilson_EstimateEquilibriumCoefficients(params, P, T)
        Dim Sum As Double = 0
        For i As Integer = 0 To params.NComps
            Sum += If(Bubble, z(i) * K(i), z(i) / K(i))
        Next
        Return Sum
    End Function

    ''' <summary>
    ''' Bubble point temperature at Pressure, in the layout of DewPointPressure_FULL: the 5 × 5 ×
    ''' (NComps + 2) phase table with the liquid (slot 2) holding the feed, the incipient vapour in
    ''' slot 0 and the temperature (K) at [0,4,0]; all zeros where no point is found.
    ''' </summary>
    Public Function BubblePointTemperature_FULL(ByRef params As CalculationParameters, Pressure As Double, Composition() As Double, LocateFurthestPoint As Boolean, OnlyUsePhaseEnvelopeMethod As Boolean, LocateSolids As Boolean)
        Return SaturationPoint_FULL(params, "Bubble", 0.0, Pressure, Composition, LocateFurthestPoint)
    End Function

    ''' <summary>
    ''' Dew point temperature at Pressure: the phase table with the vapour (slot 0) holding the
    ''' feed, the incipient liquid in slot 2 and the temperature (K) at [0,4,0]; all zeros where no
    ''' point is found.
    ''' </summary>
    Public Function DewPointTemperature_FULL(ByRef params As CalculationParameters, Pressure As Double, Composition() As Double, LocateFurthestPoint As Boolean, OnlyUsePhaseEnvelopeMethod As Boolean, LocateSolids As Boolean)
        Return SaturationPoint_FULL(params, "Dew", 0.0, Pressure, Composition, LocateFurthestPoint)
    End Function

    ''' <summary>
    ''' Bubble point pressure at Temperature: the phase table with the liquid (slot 2) holding the
    ''' feed, the incipient vapour in slot 0 and the pressure (Pa) at [0,4,0]; all zeros where no
    ''' point is found.
    ''' </summary>
    Public Function BubblePointPressure_FULL(ByRef params As CalculationParameters, Temperature As Double, Composition() As Double, LocateFurthestPoint As Boolean, OnlyUsePhaseEnvelopeMethod As Boolean, LocateSolids As Boolean)
        Return SaturationPoint_FULL(params, "Bubble", Temperature, 0.0, Composition, LocateFurthestPoint)
    End Function

    ''' <summary>
    ''' The common steps of the full bubble and dew point routines, as in DewPointPressure_FULL: a
    ''' pure substance from its vapour-pressure coefficients; a mixture from three points of the
    ''' phase envelope about the given T or P ("Point" mode) and a quadratic Lagrange fit; then the
    ''' phase compositions from a "Check" vapour-liquid equilibrium at the point.
    ''' </summary>
    Private Function SaturationPoint_FULL(ByRef params As CalculationParameters, Kind As String, T As Double, P As Double, Composition() As Double, LocateFurthestPoint As Boolean) As Double(,,)
        Dim N As Integer = params.NComps
        Dim z(N) As Double
        For i As Integer = 0 To N : z(i) = Composition(i) : Next
        Dim FindT As Boolean = (T = 0)
        Dim Value As Double = 0

        '1. Pure substances: the vapour-pressure coefficients
        If N = 0 Then
            Value = If(FindT, VapourTemperature_Antoine(params, z, P), VapourPressure_Antoine(params, T, z))
        Else
            '2. Mixtures: the envelope about the given value; block 0 is the dew curve, block 1 the bubble curve
            Dim Block As Integer = If(Kind = "Dew", 0, 1)
            Dim Envelope(,,) As Double = PhaseEnvelope.PhaseEnvelope(params, z, "Point", Kind = "Bubble", Kind = "Dew", T, P / 1000000.0, LocateFurthestPoint)
            Dim CPindex As Integer = Envelope(Envelope.GetLength(0) - 1, 0, 0) - 1
            Dim Found As Boolean = CPindex > 0
            Dim Points(1, 2) As Double
            For i As Integer = 0 To 2
                Dim Row As Integer = CPindex - 1 + i
                If Envelope(Row, Block, 0) = 0 Then Found = False
                ' x is the given variable, y the unknown (T in K, p in Pa)
                Points(0, i) = If(FindT, Envelope(Row, Block, 0) * 1000000.0, Envelope(Row, Block, 1))
                Points(1, i) = If(FindT, Envelope(Row, Block, 1), Envelope(Row, Block, 0) * 1000000.0)
            Next
            If Found Then Value = LagrangePolynomial(Points, If(FindT, P, T))
        End If

        Dim Output(4, 4, N + 1) As Double
        If Value <= 0 Or Double.IsNaN(Value) Then Return Output
        If FindT Then T = Value Else P = Value

        '3. Compositions and fugacities at the point: the bulk phase holds the feed
        Dim VLE(,) As Double = VapourLiquidEquilibrium(params, T, P, z, "Check", params.BIP_Calculations)
        Dim Bulk As Integer = If(Kind = "Dew", 0, 2), Incipient As Integer = If(Kind = "Dew", 2, 0)
        Output(Bulk, 0, 0) = 1.0
        Output(Incipient, 0, 0) = 1.0E-100
        For i As Integer = 0 To N
            Output(0, 1, i) = If(Kind = "Dew", z(i), VLE(0, i + 1))
            Output(2, 1, i) = If(Kind = "Dew", VLE(1, i + 1), z(i))
            Output(0, 2, i) = P * Output(0, 1, i) * VLE(2, i + 1)
            Output(2, 2, i) = P * Output(2, 1, i) * VLE(3, i + 1)
        Next
        Output(0, 4, 0) = Value
        Return Output
    End Function

#End Region

#Region "Saturation bounds for the solid searches"

    ''' <summary>
    ''' Saturation temperatures (K) of the feed at P from the vapour-pressure coefficients.
    ''' </summary>
    ''' <returns>(0) the lowest, (1) the highest pure-component saturation temperature of the components present, (2) the
    ''' saturation (bubble) temperature of the feed, (3) its ideal dew temperature, an upper bound</returns>
    Public Function FindLowestSaturationTemperature(ByRef params As CalculationParameters, ByVal P As Double, ByVal z() As Double) As Double()
        Dim Result(3) As Double
        Result(0) = Double.MaxValue
        Dim DewSum As Double = 0
        For i As Integer = 0 To params.NComps
            If z(i) = 0 Then Continue For
            Dim Pure(params.NComps) As Double
            Pure(i) = 1.0
            Dim Tsat As Double = VapourTemperature_Antoine(params, Pure, P)
            Result(0) = Min(Result(0), Tsat)
            Result(1) = Max(Result(1), Tsat)
        Next
        Result(2) = VapourTemperature_Antoine(params, z, P)
        ' Ideal dew temperature: Σ zi·P / psat,i(T) = 1, by bisection between the extremes.
        Dim Low As Double = Result(0), High As Double = Result(1)
        For Iteration As Integer = 1 To 100
            Dim T As Double = (Low + High) / 2
            DewSum = 0
            For i As Integer = 0 To params.NComps
                If z(i) <> 0 Then DewSum += z(i) * P / ComponentVapourPressure(params, i, T)
            Next
            If DewSum > 1 Then Low = T Else High = T
        Next
        Result(3) = (Low + High) / 2
        Return Result
    End Function

    ''' <summary>
    ''' The temperature between TLower and TUpper where the vapour amount of the
    ''' solid-liquid-vapour equilibrium at P is smallest: a scan in 20 steps, then a second scan
    ''' about the best point.
    ''' </summary>
    ''' <returns>(0) the temperature (K), (1) the vapour amount there</returns>
    Public Function FindVapourMinimumWithSolids_SetRange(ByRef params As CalculationParameters, ByVal z() As Double, ByVal P As Double, ByVal TUpper As Double, ByVal TLower As Double) As Double()
        Dim Best() As Double = {TLower, Double.MaxValue}
        For Pass As Integer = 1 To 2
            Dim dT As Double = (TUpper - TLower) / 20
            For Stp As Integer = 0 To 20
                Dim T As Double = TLower + Stp * dT
                Dim Vapour As Double = SLV_Equilibrium_Improved(params, T, P, z, 0.0, False)(0, 0, 0)
                If Vapour < Best(1) Then Best = {T, Vapour}
            Next
            TLower = Max(TLower, Best(0) - dT) : TUpper = Min(TUpper, Best(0) + dT)
        Next
        Return Best
    End Function

#End Region

End Module
