Public Module HydrateWaterCalculations
#Region "Common Properties: Heat Capacity, Enthalpy, Gibbs Energy, etc."
#Region "Ideal Heat Capacity, Enthalpy, Gibbs Energy, Fugacity"
    Public Function Integral_IdealEnthalpy(ByRef params As CalculationParameters, ByVal Temperature As Double)
        Dim i As Integer
        Dim j As Integer
        Dim IntegralValueResult(params.NComps) As Double
        Dim IdealHeatCapacity(3) As Double
        Dim t1 As Double
        Dim t2 As Double
        Dim IntegralResult(1) As Double
        Dim vTemperature(1) As Double
        Dim LnTerm As Double

        ' Lower bound of the integral. When Temperature is 298.15 both bounds coincide, so every
        ' non-water entry comes out exactly 0.
        t1 = 298.15

        vTemperature(1) = Temperature
        vTemperature(0) = t1
        ' Arrays here run from 0 to params.NComps inclusive, so NComps is the last index rather
        ' than the count. Water is passed to Integral_hw_EnthalpyWater with the "Ideal" data set.
        ' Every other component uses its four IdealCpConstant terms, a cubic heat capacity in T.
        For i = 0 To params.NComps
            If params.CompName(i) = "Water" Then
                IntegralValueResult(i) = Integral_hw_EnthalpyWater(Temperature, "Ideal")
            Else
                For j = 0 To 3
                    IdealHeatCapacity(j) = params.IdealCpConstant(i, j)
                Next
                'Calculate the Integration constant
                'The result must be the value of the ideal enthalpy term at T = 298.15 K
                LnTerm = params.IdealEnthalpyConstant(i) - (IdealHeatCapacity(0) * t1 + IdealHeatCapacity(1) / 2 * t1 ^ 2 + IdealHeatCapacity(2) / 3 * t1 ^ 3 + IdealHeatCapacity(3) / 4 * t1 ^ 4)
                ' The bracket below is the antiderivative of H(T)/(R·T²), where H(T) = LnTerm +
                ' a0·T + a1/2·T² + a2/3·T³ + a3/4·T⁴. Differentiating −LnTerm/T + a0·ln T + a1/2·T
                ' + a2/6·T² + a3·T³/12 gives exactly H/T². LnTerm makes H(298.15) equal
                ' IdealEnthalpyConstant. The bracket is evaluated at 298.15 (j = 0) and at the
                ' target temperature (j = 1), and the difference is taken.
                For j = 0 To 1
                    ' Temperature is reused as the loop variable. The last pass (j = 1) writes
                    ' back vTemperature(1), which restores the caller's value before the next
                    ' component, so a later water entry still receives the target temperature.
                    ' Keep j = 1 as the final pass if this loop is reordered.
                    Temperature = vTemperature(j)
                    ' Math.Abs only removes the sign before the logarithm. A zero temperature
                    ' still gives ln 0 and a division by zero in the bracket.
                    t2 = Math.Log(Math.Abs(Temperature))
                    IntegralResult(j) = 1 / GasConstant.Value * (-LnTerm / Temperature + _
                                            IdealHeatCapacity(0) * t2 + _
                                            IdealHeatCapacity(1) / 2 * Temperature + _
                                            IdealHeatCapacity(2) / 6 * Temperature ^ 2 + _
                                            IdealHeatCapacity(3) * Temperature ^ 3 / 12)
                Next
                IntegralValueResult(i) = IntegralResult(1) - IntegralResult(0)
            End If
        Next

        Return IntegralValueResult
    End Function
    ''' <summary>
    ''' Computes the ideal-gas Gibbs energy of each component at Temperature by Gibbs–Helmholtz:
    ''' G(T)/(R·T) = G(298.15)/(R·298.15) − ∫H/(R·T²)dT, with the integral taken from
    ''' Integral_IdealEnthalpy. Multiplying back by R·T gives values in the units of the stored
    ''' reference constants. Fugacity_ChemicalPotentialModel subtracts this result from the aqueous
    ''' chemical potential.
    ''' </summary>
    Public Function IdealGibbsEnergy(ByRef params As CalculationParameters, ByVal Temperature As Double)
        Dim i As Integer, j As Integer
        Dim TempValue As Double = Temperature

        Dim IntegralTerm() As Double
        Dim vGibbs(params.NComps) As Double
        Dim GooseneckTerm As Double
        Dim t1 As Double = 298.15

        'The gibbs energy is known for many standard chemical compounds at the Standard Temperature (298.15) and Pressure (0.1 MPa).

        IntegralTerm = Integral_IdealEnthalpy(params, TempValue)

        For i = 0 To params.NComps
            'Calculate ideal Gibbs Energy here

            If params.CompName(i) <> "Water" Then
                ' Non-water components take their reference value from params.IdealGibbsConstant.
                ' The two Ifs are complementary, so GooseneckTerm is set on every pass.
                GooseneckTerm = params.IdealGibbsConstant(i)
            End If

            If params.CompName(i) = "Water" Then
                ' Water ignores params and uses this fixed reference value.
                ' GibbsEnergy_IdealWaterIce uses the same value, so change both together.
                GooseneckTerm = -228700
            End If

            ' Worked case: at TempValue = 298.15 the integral term is 0, so vGibbs =
            ' GooseneckTerm/(R·298.15)·(R·298.15) = GooseneckTerm. Water therefore returns −228700
            ' there.
            vGibbs(i) = (GooseneckTerm / (GasConstant.Value * t1) - IntegralTerm(i)) * (GasConstant.Value * TempValue)

        Next

        Return vGibbs
    End Function

#End Region
#Region "Hydrate Aqueous Composition in Water Free Phase"
    ''' <summary>
    ''' Builds the water-free feed that the gas-gravity and vapour–solid K methods use. Water and
    ''' every component whose Hyd_a_KP is zero are set to 0. The rest keep their feed fractions
    ''' until Normalise rescales them. Example before normalising: water 0.5, methane 0.4, ethane
    ''' 0.1 (both with nonzero Hyd_a_KP) becomes 0, 0.4, 0.1.
    ''' </summary>
    Public Function GetWaterFreeComposition(ByRef params As CalculationParameters, ByVal z() As Double)
        Dim i As Integer
        Dim zWaterFree(params.NComps) As Double
        Dim IsApplicableToHydrateEvaluation(params.NComps) As Boolean


        For i = 0 To params.NComps
            'Set component as applicable to the Hydrate Evaluation model
            If params.Hyd_a_KP(i) <> 0 Then
                ' The flag is exactly Hyd_a_KP <> 0. The ElseIf is its complement, so every
                ' component receives a value.
                IsApplicableToHydrateEvaluation(i) = True
            ElseIf params.Hyd_a_KP(i) = 0 Then
                IsApplicableToHydrateEvaluation(i) = False
            End If

            If (params.CompName(i) <> "Water") And IsApplicableToHydrateEvaluation(i) Then
                zWaterFree(i) = z(i)
            Else
                zWaterFree(i) = 0
            End If
        Next
        zWaterFree = Normalise(zWaterFree)

        Return zWaterFree
    End Function
#End Region
#Region "Water Equilibrium Coefficients"
    ''' <summary>
    ''' Antoine-type vapour pressure of pure water: ln P[bar] = 12.048399 − 4030.18245/(T − 38.15),
    ''' with T in K, returned in Pa. Worked value: at 373.15 K the denominator is 335.0 and the
    ''' exponent is 12.048399 − 12.030395 = 0.018004. That gives about 1.018 bar, roughly 101 800
    ''' Pa. The same constants appear in SaturationPressure_AqueousPhase and in the derivative block
    ''' of IdealDistributionCoefficientDerivatives, so they must change together.
    ''' </summary>
    Public Function EstimateSaturationPressureWater(ByVal Temperature As Double)
        Dim t As Double = Temperature
        Dim NIST As Double

        Dim b(2) As Double

        b(0) = 12.048399
        b(1) = 4030.18245
        b(2) = -38.15

        NIST = Math.Exp(b(0) - b(1) / (t + b(2)))

        Return ConvertPhysicalUnit(NIST, Bars, Pascals)
    End Function
    ''' <summary>
    ''' Quadratic estimate of the ice temperature in K from pressure: T = 273.1576 + c0·(p − p0) +
    ''' c1·(p − p0)². Pressure is converted from Pa to bar first. Both coefficients are negative, so
    ''' the result falls as pressure rises. Example: at 100 bar (1.0E+7 Pa), p − p0 ≈ 99.994, giving
    ''' 273.1576 − 0.7404 − 0.0146 ≈ 272.40 K.
    ''' </summary>
    Public Function EstimateIceFormationTemperature(ByVal Pressure As Double)
        Dim p As Double = Pressure
        Dim t0 As Double = 273.1576 'K
        Dim p0 As Double = 0.00611657

        ' The coefficients are per bar, so the unit conversion must come before the polynomial.
        p = ConvertPhysicalUnit(p, Pascals, Bars)
        Dim c(1) As Double
        c(0) = -0.007404
        c(1) = -0.000001461

        Return t0 + c(0) * (p - p0) + c(1) * (p - p0) ^ 2

    End Function
    ''' <summary>
    ''' Returns 1 + (d0 + d1)·(t − t0), where t0 is the ice temperature at Pressure. Both
    ''' coefficients multiply the same linear difference, so the estimate is a straight line in
    ''' temperature that equals 1 at t0. Example: 10 K above t0 gives 1 + 10 × 0.0083699 ≈ 1.0837.
    ''' EquilibriumCoefficientWater_IceAqueous takes the reciprocal of this value.
    ''' </summary>
    Public Function EstimateWaterCompositionAqueousPhase(ByVal Temperature As Double, ByVal Pressure As Double)
        Dim t As Double = Temperature
        Dim t0 As Double = EstimateIceFormationTemperature(Pressure)
        Dim d(1) As Double
        d(0) = 0.00833076
        d(1) = 0.0000391416
        Dim y0 As Double = 1
        Return y0 + d(0) * (t - t0) + d(1) * (t - t0)
    End Function
#End Region
#End Region
#Region "Hydrate Distribution Coefficients, Derivatives, and Composition"
    ''' <summary>
    ''' Builds the derivative of each component's ideal distribution coefficient in each listed
    ''' phase, relative to ReferencePhase ("VAP", "LIQ" or "AQU"). Variable chooses "Temperature" or
    ''' "Pressure". The steps are: Wilson vapour–liquid K and its derivative; vapour–aqueous K from
    ''' saturation pressures; hydrate K from the correlations; then a pass that combines them by the
    ''' quotient rule into a (phase, component) array. Any other Variable or ReferencePhase string
    ''' leaves the affected entries 0.
    ''' </summary>
    Public Function IdealDistributionCoefficientDerivatives(ByRef params As CalculationParameters, ByVal PhaseNames() As String, ByVal ReferencePhase As String, ByVal Variable As String, ByVal Temperature As Double, ByVal Pressure As Double)
        Dim t As Double = Temperature
        Dim p As Double = Pressure

        Dim EquilibriumCoefficient(params.NComps) As Double, _
        EquilibriumCoefficientWater(params.NComps) As Double, _
        EquilibriumCoefficient_sI(params.NComps) As Double, _
        EquilibriumCoefficient_sII(params.NComps) As Double, _
        EquilibriumCoefficient_sH(params.NComps) As Double

        Dim iComponentIndex As Integer

        ' Index of the water entry. It stays 0 when no component is named "Water", so the hydrate
        ' water terms below then read component 0.
        Dim iWater As Integer = 0
        For i = 0 To params.NComps
            If params.CompName(i) = "Water" Then
                iWater = i
            End If
        Next

        Dim IdealDistributionCoefficientDerivativeVapourLiquid(params.NComps) As Double
        Dim IdealDistributionCoefficientDerivativeVapourAqueous(params.NComps) As Double
        Dim IdealDistributionCoefficientDerivativeHydrate_sI(params.NComps) As Double
        Dim IdealDistributionCoefficientDerivativeHydrate_sII(params.NComps) As Double
        Dim IdealDistributionCoefficientDerivativeHydrate_sH(params.NComps) As Double
        Dim IdealDistributionCoefficientDerivativeAqueousHydrate_sI() As Double
        Dim IdealDistributionCoefficientDerivativeAqueousHydrate_sII(params.NComps) As Double
        Dim IdealDistributionCoefficientDerivativeAqueousHydrate_sH() As Double

        'Step1 -------------------------------------------------------------
        'Find the ideal distribution coefficient derivative for phases (wrt T, P) as appropriate
        'VLE | VAP, LIQ
        'ALE | AQU, LIQ

        'VLE:
        'This is done because switching of phases between vapour and liquid phases is
        'costly in terms of number of iterations and convergence
        'Wilson's method : Ki = (Pci / P) * exp((5.373 * (1 + OMEGAi) * [1 - (Tc / T)])

        If (PhaseNames.Contains("VAP")) Or (PhaseNames.Contains("LIQ")) Then
            'Estimate ideal distribution coefficients for phases

            'VLE: Wilson Method
            'Ki = (Pci / P) * exp((5.373 * (1 + OMEGAi) * [1 - (Tc / T)])
            EquilibriumCoefficient = Wilson_EstimateEquilibriumCoefficients(params, p, t)
            ' Water does not follow Wilson. Its vapour–liquid K is (M0 + M1·t)/p + M2·p with p in
            ' bar, and this overrides the Wilson value for that entry. Its derivatives below are
            ' taken with respect to that same bar pressure and kelvin temperature.
            Dim M(2) As Double
            M(0) = -133.67
            M(1) = 0.63288
            M(2) = 0.00319211
            For iComponentIndex = 0 To params.NComps
                If params.CompName(iComponentIndex) = "Water" Then
                    EquilibriumCoefficient(iComponentIndex) = ((M(0) + M(1) * t) / ConvertPhysicalUnit(p, Pascals, Bars)) + M(2) * ConvertPhysicalUnit(p, Pascals, Bars)
                End If
            Next


            For iComponentIndex = 0 To params.NComps
                If params.CompName(iComponentIndex) <> "Water" Then


                    ' For non-water components the temperature derivative is K times the
                    ' derivative of the Wilson exponent, a factor proportional to (1 + ω)·Tc/T².
                    ' It uses the K just computed, so Wilson_EstimateEquilibriumCoefficients must
                    ' run first.
                    If Variable = "Temperature" Then
                        'Based on Wilson-1
                        IdealDistributionCoefficientDerivativeVapourLiquid(iComponentIndex) = 5.373 * EquilibriumCoefficient(iComponentIndex) * (1 + params.w(iComponentIndex)) * params.Tc(iComponentIndex) / (t ^ 2)
                    End If
                    ' Wilson K is inversely proportional to pressure, so dK/dP = −K/p, with p in
                    ' the units passed in (Pa).
                    If Variable = "Pressure" Then
                        'Based on Wilson-1
                        IdealDistributionCoefficientDerivativeVapourLiquid(iComponentIndex) = (-(1 / p)) * EquilibriumCoefficient(iComponentIndex)
                    End If

                ElseIf params.CompName(iComponentIndex) = "Water" Then
                    If Variable = "Temperature" Then
                        ' d/dT of (M0 + M1·t)/p + M2·p is M1/p, with p in bar.
                        IdealDistributionCoefficientDerivativeVapourLiquid(iComponentIndex) = (M(1)) / ConvertPhysicalUnit(p, Pascals, Bars)
                    End If

                    If Variable = "Pressure" Then
                        ' d/dp, with p in bar, of the same water expression: M2 − (M0 + M1·t)/p².
                        IdealDistributionCoefficientDerivativeVapourLiquid(iComponentIndex) = M(2) - (M(0) + M(1) * t) / ((ConvertPhysicalUnit(p, Pascals, Bars)) ^ 2)
                    End If

                End If
            Next
        End If
        ' ALE | AQU, LIQ
        If (PhaseNames.Contains("AQU")) Or (PhaseNames.Contains("HYD-sI")) Or (PhaseNames.Contains("HYD-sII")) Or (PhaseNames.Contains("HYD-sH")) Then
            ' The vapour–aqueous K is Ps/P·γ∞ per component (see
            ' VapourAqueous_EquilibriumCoefficient). The coefficient tables below repeat those in
            ' SaturationPressure_AqueousPhase so that the analytic derivatives match the K values.
            ' Editing one set without the other makes them disagree.
            EquilibriumCoefficientWater = VapourAqueous_EquilibriumCoefficient(params, t, p)
            'Constants table
            Dim cVapourAqueous(4) As Double, cVapourAqueous_v(4) As Double

            cVapourAqueous(1) = 5.92714
            cVapourAqueous(2) = -6.09648
            cVapourAqueous(3) = -1.28862
            cVapourAqueous(4) = 0.169347
            cVapourAqueous_v(1) = 15.2518
            cVapourAqueous_v(2) = -15.6875
            cVapourAqueous_v(3) = -13.4721
            cVapourAqueous_v(4) = 0.43577
            Dim cVapourAqueous_water(3) As Double

            cVapourAqueous_water(1) = 12.048399
            cVapourAqueous_water(2) = 4030.18245
            cVapourAqueous_water(3) = -38.15

            For iComponentIndex = 0 To params.NComps
                If params.CompName(iComponentIndex) <> "Water" Then
                    If Variable = "Temperature" Then
                        ' For a non-water component Ps = Pc·exp(A + ω·B), where A and B each have
                        ' the form c1 + c2·Tc/T + c3·ln(T/Tc) + c4·T⁶/Tc⁶. The derivative of the
                        ' exponent is therefore −(c2 + ω·c2′)·Tc/T² + (c3 + ω·c3′)/T + 6·(c4 +
                        ' ω·c4′)·T⁵/Tc⁶. It is multiplied by K because dK/dT = K·d ln Ps/dT at
                        ' fixed P.
                        IdealDistributionCoefficientDerivativeVapourAqueous(iComponentIndex) = EquilibriumCoefficientWater(iComponentIndex) * _
                        ( _
                        -(cVapourAqueous(2) + (cVapourAqueous_v(2) * params.w(iComponentIndex))) * params.Tc(iComponentIndex) / (t ^ 2) + _
                        ((cVapourAqueous(3) + cVapourAqueous_v(3) * params.w(iComponentIndex)) / t) + _
                        6 * (cVapourAqueous(4) + cVapourAqueous_v(4) * params.w(iComponentIndex)) * t ^ 5 / (params.Tc(iComponentIndex) ^ 6) _
                        )
                    End If

                    If Variable = "Pressure" Then
                        ' K ∝ 1/P, so dK/dP = −K/P. The division here uses P in bar.
                        IdealDistributionCoefficientDerivativeVapourAqueous(iComponentIndex) = _
                        -(1 / ConvertPhysicalUnit(p, Pascals, Bars)) * _
                        EquilibriumCoefficientWater(iComponentIndex)
                    End If

                ElseIf params.CompName(iComponentIndex) = "Water" Then

                    If Variable = "Temperature" Then
                        ' For water ln Ps = b1 − b2/(T + b3), whose T-derivative is b2/(T + b3)².
                        ' Multiplying by K gives dK/dT.
                        IdealDistributionCoefficientDerivativeVapourAqueous(iComponentIndex) = EquilibriumCoefficientWater(iComponentIndex) * _
                        (cVapourAqueous_water(2) / ((t + cVapourAqueous_water(3)) ^ 2))
                    End If

                    If Variable = "Pressure" Then
                        ' Same −K/P rule as for the other components, per bar.
                        IdealDistributionCoefficientDerivativeVapourAqueous(iComponentIndex) = -(1 / ConvertPhysicalUnit(p, Pascals, Bars)) * EquilibriumCoefficientWater(iComponentIndex)
                    End If

                End If
            Next
        End If

        ' Fixed factors for the sI, sII and sH hydrate terms, in that order. Below, each one
        ' enters the non-water terms as 1/(1 − c) and the water terms as c·Kice.
        Dim AqueousCompositionEstimateConstant As Double = 0.88
        Dim AqueousCompositionEstimateConstantsII As Double = 0.9
        Dim AqueousCompositionEstimateConstantsH As Double = 0.94
        If PhaseNames.Contains("HYD-sI") Or PhaseNames.Contains("HYD-sII") Or PhaseNames.Contains("HYD-sH") Then
            Dim x0(2) As Double

            ' Same slope pair as EstimateWaterCompositionAqueousPhase. Index 0 is left unused.
            x0(1) = 0.00833076
            x0(2) = 0.0000391416
            Dim EquilibriumCoefficientIceAqueous As Double = EquilibriumCoefficientWater_IceAqueous(t, p)
            Dim AqueousCompositionEstimate As Double = EstimateWaterCompositionAqueousPhase(t, p)
            Dim IceTemperature As Double = EstimateIceFormationTemperature(p)
            Dim IceAqueousFractionalRatioDerivative As Double

            If Variable = "Temperature" Then
                ' Derivative of the quadratic x0(1)·ΔT + x0(2)·ΔT², where ΔT = t − T_ice. The
                ' pressure branch returns the same magnitude with the opposite sign.
                IceAqueousFractionalRatioDerivative = x0(1) + 2 * x0(2) * (t - IceTemperature)
            End If
            If Variable = "Pressure" Then
                IceAqueousFractionalRatioDerivative = -(x0(1) + 2 * x0(2) * (t - IceTemperature))
            End If

            ' Chain rule for the ice–aqueous K, which is 1/y: d(1/y) = −y′/y², using the y
            ' returned by EstimateWaterCompositionAqueousPhase.
            Dim IdealDistributionCoefficientWaterDerivative As Double = (-1 / (AqueousCompositionEstimate ^ 2)) * IceAqueousFractionalRatioDerivative

            If PhaseNames.Contains("HYD-sI") Then
                ' Hydrate K values come from the correlation. Components not applicable to sI
                ' carry 1.0E+100, so their reciprocal terms in the assembly step are effectively
                ' zero.
                EquilibriumCoefficient_sI = EstimateHydrateEquilibriumCoefficient(params, t, p, "sI")
                IdealDistributionCoefficientDerivativeAqueousHydrate_sI = IdealDistributionCoefficientDerivative_Hydrate(params, "sI", Variable, t, p, EquilibriumCoefficient_sI)
                For iComponentIndex = 0 To params.NComps
                    If params.CompName(iComponentIndex) <> "Water" Then
                        IdealDistributionCoefficientDerivativeHydrate_sI(iComponentIndex) = 1 / (1 - AqueousCompositionEstimateConstant) * IdealDistributionCoefficientDerivativeAqueousHydrate_sI(iComponentIndex)
                    ElseIf params.CompName(iComponentIndex) = "Water" Then
                        ' Water's hydrate K is Kw/(c·Kice). By the quotient rule its derivative is
                        ' Kw′/(c·Kice) − Kw·Kice′/(c·Kice²). Here Kw′ is the water entry of the
                        ' vapour–aqueous derivative and Kice′ is the ice–aqueous derivative found
                        ' above.
                        IdealDistributionCoefficientDerivativeHydrate_sI(iComponentIndex) = 1 / (AqueousCompositionEstimateConstant * EquilibriumCoefficientIceAqueous) * IdealDistributionCoefficientDerivativeVapourAqueous(iWater) - (EquilibriumCoefficientWater(iWater) / (AqueousCompositionEstimateConstant * (EquilibriumCoefficientIceAqueous ^ 2))) * IdealDistributionCoefficientWaterDerivative
                    End If
                Next
            End If


            If PhaseNames.Contains("HYD-sII") Then
                EquilibriumCoefficient_sII = EstimateHydrateEquilibriumCoefficient(params, t, p, "sII")
                IdealDistributionCoefficientDerivativeAqueousHydrate_sII = IdealDistributionCoefficientDerivative_Hydrate(params, "sII", Variable, t, p, EquilibriumCoefficient_sII)
                For iComponentIndex = 0 To params.NComps
                    If params.CompName(iComponentIndex) <> "Water" Then
                        IdealDistributionCoefficientDerivativeHydrate_sII(iComponentIndex) = 1 / (1 - AqueousCompositionEstimateConstantsII) * IdealDistributionCoefficientDerivativeAqueousHydrate_sII(iComponentIndex)
                    ElseIf params.CompName(iComponentIndex) = "Water" Then
                        ' Same quotient-rule form for water, using the sII factor 0.9.
                        IdealDistributionCoefficientDerivativeHydrate_sII(iComponentIndex) = 1 / (AqueousCompositionEstimateConstantsII * EquilibriumCoefficientIceAqueous) * IdealDistributionCoefficientDerivativeVapourAqueous(iWater) - (EquilibriumCoefficientWater(iWater) / (AqueousCompositionEstimateConstantsII * (EquilibriumCoefficientIceAqueous ^ 2))) * IdealDistributionCoefficientWaterDerivative
                    End If
                Next
            End If

            If PhaseNames.Contains("HYD-sH") Then
                EquilibriumCoefficient_sH = EstimateHydrateEquilibriumCoefficient(params, t, p, "sH")
                IdealDistributionCoefficientDerivativeAqueousHydrate_sH = IdealDistributionCoefficientDerivative_Hydrate(params, "sH", Variable, t, p, EquilibriumCoefficient_sH)
                For iComponentIndex = 0 To params.NComps
                    If params.CompName(iComponentIndex) <> "Water" Then
                        IdealDistributionCoefficientDerivativeHydrate_sH(iComponentIndex) = 1 / (1 - AqueousCompositionEstimateConstantsH) * IdealDistributionCoefficientDerivativeAqueousHydrate_sH(iComponentIndex)
                    ElseIf params.CompName(iComponentIndex) = "Water" Then
                        ' Same quotient-rule form for water, using the sH factor 0.94.
                        IdealDistributionCoefficientDerivativeHydrate_sH(iComponentIndex) = (1 / (AqueousCompositionEstimateConstantsH * EquilibriumCoefficientIceAqueous)) * _
                                                                                            (IdealDistributionCoefficientDerivativeVapourAqueous(iWater)) - (EquilibriumCoefficientWater(iWater) / (AqueousCompositionEstimateConstantsH * (EquilibriumCoefficientIceAqueous ^ 2))) * (IdealDistributionCoefficientWaterDerivative)
                    End If
                Next
            End If
        End If

        Dim PhaseName As String

        'Fill the Array only for those phases present in the phase list under evaluation
        'Step 4 ------------------------------------------------------------------------
        Dim IdealDistributionCoefficientDerivative_i(PhaseNames.Length - 1, params.NComps) As Double

        ' One row per entry of PhaseNames, in the same order, and one column per component. Rows
        ' for names other than the six recognised phases remain 0.
        For i = 0 To PhaseNames.Length - 1
            PhaseName = PhaseNames(i)
            For j = 0 To params.NComps
                ' With vapour as reference, each entry is the derivative of 1/K for that phase's
                ' pair: −K′/K². The reference row itself is 0.
                If ReferencePhase = "VAP" Then
                    If PhaseName = "VAP" Then
                        IdealDistributionCoefficientDerivative_i(i, j) = 0
                    ElseIf PhaseName = "LIQ" Then
                        ' The Wilson K is squared in the denominator, so a zero K gives an
                        ' infinite entry.
                        IdealDistributionCoefficientDerivative_i(i, j) = (-1) * (1 / (EquilibriumCoefficient(j) ^ 2)) * IdealDistributionCoefficientDerivativeVapourLiquid(j)
                    ElseIf PhaseName = "AQU" Then
                        IdealDistributionCoefficientDerivative_i(i, j) = (-1) * (1 / (EquilibriumCoefficientWater(j) ^ 2)) * IdealDistributionCoefficientDerivativeVapourAqueous(j)
                    ElseIf PhaseName = "HYD-sI" Then
                        IdealDistributionCoefficientDerivative_i(i, j) = (-1) * (1 / (EquilibriumCoefficient_sI(j) ^ 2)) * IdealDistributionCoefficientDerivativeHydrate_sI(j)
                    ElseIf PhaseName = "HYD-sII" Then
                        IdealDistributionCoefficientDerivative_i(i, j) = (-1) * (1 / (EquilibriumCoefficient_sII(j) ^ 2)) * IdealDistributionCoefficientDerivativeHydrate_sII(j)
                    ElseIf PhaseName = "HYD-sH" Then
                        IdealDistributionCoefficientDerivative_i(i, j) = (-1) * (1 / (EquilibriumCoefficient_sH(j) ^ 2)) * IdealDistributionCoefficientDerivativeHydrate_sH(j)
                    End If
                ElseIf ReferencePhase = "LIQ" Then
                    ' With liquid as reference, the vapour row is the vapour–liquid derivative
                    ' itself. Other phases use the quotient K_VL/K_X, whose derivative is
                    ' (1/K_X)·K_VL′ − (K_VL/K_X²)·K_X′.
                    If PhaseName = "VAP" Then
                        IdealDistributionCoefficientDerivative_i(i, j) = IdealDistributionCoefficientDerivativeVapourLiquid(j)
                    ElseIf PhaseName = "LIQ" Then
                        IdealDistributionCoefficientDerivative_i(i, j) = 0
                    ElseIf PhaseName = "AQU" Then
                        IdealDistributionCoefficientDerivative_i(i, j) = ((1 / EquilibriumCoefficientWater(j)) * IdealDistributionCoefficientDerivativeVapourLiquid(j) - _
                                                                        (EquilibriumCoefficient(j) / (EquilibriumCoefficientWater(j) ^ 2)) * IdealDistributionCoefficientDerivativeVapourAqueous(j))
                    ElseIf PhaseName = "HYD-sI" Then
                        IdealDistributionCoefficientDerivative_i(i, j) = ((1 / EquilibriumCoefficient_sI(j)) * IdealDistributionCoefficientDerivativeVapourLiquid(j) - _
                                                                        (EquilibriumCoefficient(j) / (EquilibriumCoefficient_sI(j) ^ 2)) * IdealDistributionCoefficientDerivativeHydrate_sI(j))
                    ElseIf PhaseName = "HYD-sII" Then
                        IdealDistributionCoefficientDerivative_i(i, j) = ((1 / EquilibriumCoefficient_sII(j)) * IdealDistributionCoefficientDerivativeVapourLiquid(j) - _
                                                                        (EquilibriumCoefficient(j) / (EquilibriumCoefficient_sII(j) ^ 2)) * IdealDistributionCoefficientDerivativeHydrate_sII(j))
                    ElseIf PhaseName = "HYD-sH" Then
                        IdealDistributionCoefficientDerivative_i(i, j) = ((1 / EquilibriumCoefficient_sH(j)) * IdealDistributionCoefficientDerivativeVapourLiquid(j) - _
                                                                        (EquilibriumCoefficient(j) / (EquilibriumCoefficient_sH(j) ^ 2)) * IdealDistributionCoefficientDerivativeHydrate_sH(j))
                    End If
                ElseIf ReferencePhase = "AQU" Then
                    ' With aqueous as reference, the same quotient pattern applies, with the
                    ' vapour–aqueous K in the numerator.
                    If PhaseName = "VAP" Then

                        IdealDistributionCoefficientDerivative_i(i, j) = IdealDistributionCoefficientDerivativeVapourAqueous(j)

                    ElseIf PhaseName = "LIQ" Then

                        IdealDistributionCoefficientDerivative_i(i, j) = ((1 / EquilibriumCoefficient(j)) * IdealDistributionCoefficientDerivativeVapourAqueous(j) - _
                                                                    (EquilibriumCoefficientWater(j) / (EquilibriumCoefficient(j) ^ 2)) * IdealDistributionCoefficientDerivativeVapourLiquid(j))

                    ElseIf PhaseName = "AQU" Then

                        IdealDistributionCoefficientDerivative_i(i, j) = 0

                    ElseIf PhaseName = "HYD-sI" Then

                        IdealDistributionCoefficientDerivative_i(i, j) = ((1 / EquilibriumCoefficient_sI(j)) * IdealDistributionCoefficientDerivativeVapourAqueous(j) - _
                                                                    (EquilibriumCoefficientWater(j) / (EquilibriumCoefficient_sI(j) ^ 2)) * IdealDistributionCoefficientDerivativeHydrate_sI(j))

                    ElseIf PhaseName = "HYD-sII" Then

                        IdealDistributionCoefficientDerivative_i(i, j) = ((1 / EquilibriumCoefficient_sII(j)) * IdealDistributionCoefficientDerivativeVapourAqueous(j) - _
                                                                    (EquilibriumCoefficientWater(j) / (EquilibriumCoefficient_sII(j) ^ 2)) * IdealDistributionCoefficientDerivativeHydrate_sII(j))

                    ElseIf PhaseName = "HYD-sH" Then

                        IdealDistributionCoefficientDerivative_i(i, j) = ((1 / EquilibriumCoefficient_sH(j)) * IdealDistributionCoefficientDerivativeVapourAqueous(j) - _
                                                                    (EquilibriumCoefficientWater(j) / (EquilibriumCoefficient_sH(j) ^ 2)) * IdealDistributionCoefficientDerivativeHydrate_sH(j))
                    End If
                End If
            Next
        Next

        ' The result is a 2-D Double array indexed (phase, component).
        Return IdealDistributionCoefficientDerivative_i

    End Function
    ''' <summary>
    ''' Analytic derivative of the hydrate vapour–solid K with respect to T or P, computed as
    ''' Kwf·d(ln K)/dX. The ln K expressions match those in EstimateHydrateEquilibriumCoefficient,
    ''' so Kwf must be that method's K array at the same T, P and structure. Water entries, and
    ''' every entry when Type is not sI, sII or sH, are left 0.
    ''' </summary>
    Public Function IdealDistributionCoefficientDerivative_Hydrate(ByRef params As CalculationParameters, ByVal Type As String, ByVal Variable As String, ByVal Temperature As Double, ByVal Pressure As Double, ByVal Kwf() As Double)
        Dim T As Double = Temperature
        Dim P As Double = Pressure
        Dim c(19) As Double

        ' Same floor as EstimateHydrateEquilibriumCoefficient: below 273.15 K the correlations are
        ' evaluated at 273.15 K, which keeps the derivative consistent with the clamped K.
        If T < 273.15 Then
            T = 273.15
        End If

        ' Units must match the K correlation. sI uses K and bar; sII and sH use °F and bar; the
        ' "Sloan" set uses °F and psi. Each derivative is therefore per those units, not per
        ' kelvin or pascal.
        If Type = "sI" Then
            T = ConvertPhysicalUnit(T, Kelvin, Kelvin)
            P = ConvertPhysicalUnit(P, Pascals, Bars)
        ElseIf Type = "sII" Or Type = "sH" Then
            T = ConvertPhysicalUnit(T, Kelvin, DegreesFahrenheit)
            P = ConvertPhysicalUnit(P, Pascals, Bars)
        ElseIf Type = "Sloan" Then
            T = ConvertPhysicalUnit(T, Kelvin, DegreesFahrenheit)
            P = ConvertPhysicalUnit(P, Pascals, PoundsPerSquareInch)
        End If

        ' P must be positive after conversion; otherwise the logarithm is NaN or −∞.
        Dim lnP As Double = Math.Log(P)

        Dim IdealDistributionCoefficientDerivativeHydrate(params.NComps) As Double

        For i = 0 To params.NComps
            If params.CompName(i) <> "Water" Then
                If params.CompName(i) <> "Water" Then
                    If Type = "sI" Then
                        ' The table is shifted by one, c(j+1) = sI_a(i, j), so c(4) to c(7) are
                        ' the coefficients of the 1/T polynomial in ln P.
                        For j = 0 To 12
                            c(j + 1) = params.sI_a(i, j)
                        Next
                        If Variable = "Temperature" Then
                            ' Term-by-term d ln K/dT of a0 + a1·lnP + a2·lnP² − (a3 + a4·lnP +
                            ' a5·lnP² + a6·lnP³)/T + a7/P + a8/P² + a9·T + a10·P + a11·lnP/T² +
                            ' a12/T², written in the shifted indices.
                            IdealDistributionCoefficientDerivativeHydrate(i) = Kwf(i) * _
            ( _
            ((c(4) + c(5) * lnP + c(6) * lnP ^ 2 + c(7) * lnP ^ 3) / (T ^ 2)) + _
            c(10) - 2 * c(12) * lnP / (T ^ 3) - 2 * c(13) / (T ^ 3) _
            )
                        End If
                        If Variable = "Pressure" Then
                            ' d ln K/dP of the same expression: (a1 + 2·a2·lnP)/P − (a4 + 2·a5·lnP
                            ' + 3·a6·lnP²)/(P·T) − a7/P² − 2·a8/P³ + a10 + a11/(P·T²).
                            IdealDistributionCoefficientDerivativeHydrate(i) = Kwf(i) * _
            ( _
            (c(2) / P) + (2 * c(3) * (lnP / P)) - _
            ((c(5) + 2 * c(6) * lnP + 3 * c(7) * lnP ^ 2) / (P * T)) - _
            c(8) / P ^ 2 - (2 * c(9) / P ^ 3) + _
            c(11) + c(12) / (P * T ^ 2) _
            )
                        End If
                    ElseIf Type = "sII" Or Type = "sH" Then
                        ' The nineteen sII coefficients, again shifted by one into c(1) to c(19).
                        ' sH shares them and their form, as in EstimateHydrateEquilibriumCoefficient.
                        ' Array c holds indices up to 19.
                        For j = 0 To 18
                            c(j + 1) = params.sII_a(i, j)
                        Next
                        If Variable = "Temperature" Then
                            ' Term-by-term T-derivative of the 19-term sII ln K. For example,
                            ' a9·ln(P/T) contributes −a9/T and a16·P³/T² contributes −2·a16·P³/T³;
                            ' these appear as c(10) and c(17).
                            IdealDistributionCoefficientDerivativeHydrate(i) = Kwf(i) * _
            ( _
            (c(2) - (c(4) / (T ^ 2)) + (c(6) * P) + (2 * c(7) * T) - ((c(9) * P) / (T ^ 2)) - ((c(10)) / T) + (c(12)) / (P) + ((2 * c(13) * T) / P) - ((2 * c(14) * P) / (T ^ 3)) + ((c(15)) / (P ^ 3)) + (3 * c(16) * (T ^ 2)) - ((2 * c(17) * (P ^ 3)) / (T ^ 3)) + (4 * c(18) * T ^ 3)) _
            )
                        End If
                        If Variable = "Pressure" Then
                            ' Term-by-term P-derivative of the same expression. For example,
                            ' a18·lnP contributes a18/P (c(19)) and a14·T/P³ contributes
                            ' −3·a14·T/P⁴ (c(15)).
                            IdealDistributionCoefficientDerivativeHydrate(i) = Kwf(i) * _
            ( _
             c(3) - (c(5) / (P ^ 2)) + c(6) * T + 2 * c(8) * P + (c(9) / T) + (c(10) / P) - (2 * c(11) / (P ^ 3)) - ((c(12) * T) / (P ^ 2)) - ((c(13) * T ^ 2) / (P ^ 2)) + (c(14) / (T ^ 2)) - (3 * c(15) * T) / (P ^ 4) + (3 * c(17) * P ^ 2) / (T ^ 2) + (c(19) / P) _
            )
                        End If
                    End If
                End If
            End If

        Next

        Return IdealDistributionCoefficientDerivativeHydrate
    End Function
    ''' <summary>
    ''' Vapour–solid equilibrium ratio K for each component, from empirical ln K correlations in T
    ''' and P. The correlation set is sI, sII/sH, or the "Sloan" table. Components that may not
    ''' enter the given structure get 1.0E+100, so their y/K is negligible in
    ''' EstimateHydrateComposition. Temperatures below 273.15 K are evaluated at 273.15 K.
    ''' </summary>
    Public Function EstimateHydrateEquilibriumCoefficient(ByRef params As CalculationParameters, ByVal Temperature As Double, ByVal Pressure As Double, ByVal HydrateStructure As String)
        Dim T As Double = Temperature
        Dim P As Double = Pressure

        If T < 273.15 Then
            T = 273.15
        End If

        If HydrateStructure = "sI" Then
            T = ConvertPhysicalUnit(T, Kelvin, Kelvin)
            P = ConvertPhysicalUnit(P, Pascals, Bars)
        ElseIf HydrateStructure = "sII" Or HydrateStructure = "sH" Then
            T = ConvertPhysicalUnit(T, Kelvin, DegreesFahrenheit)
            P = ConvertPhysicalUnit(P, Pascals, Bars)
        ElseIf HydrateStructure = "Sloan" Then
            T = ConvertPhysicalUnit(T, Kelvin, DegreesFahrenheit)
            P = ConvertPhysicalUnit(P, Pascals, PoundsPerSquareInch)
        End If

        Dim lnP As Double = Math.Log(P)

        Dim EquilibriumCoefficient(params.NComps) As Double
        Dim IsApplicable_HydrateType(params.NComps) As Boolean
        Dim CountIsApplicable_HydrateType As Integer = 0

        For i = 0 To params.NComps
            ' CheckComponentApplicabilityHydrateStructure decides membership. Counting first lets
            ' the next loop treat a system with a single applicable component differently.
            IsApplicable_HydrateType(i) = CheckComponentApplicabilityHydrateStructure(HydrateStructure, params.CompName(i))
            If IsApplicable_HydrateType(i) Then CountIsApplicable_HydrateType += 1
        Next

        For i = 0 To params.NComps
            ' A component is evaluated only if it is applicable and, when more than one component
            ' is applicable, it is not Isopentane. Example: methane plus isopentane under sII
            ' gives a count of 2, so isopentane receives 1.0E+100 and only methane contributes.
            ' Isopentane on its own gets its own correlation.
            If (IsApplicable_HydrateType(i)) And (CountIsApplicable_HydrateType = 1 Or (params.CompName(i) <> "Isopentane" And CountIsApplicable_HydrateType <> 1)) Then
                If HydrateStructure = "sI" Then
                    ' sI: ln K = a0 + a1·lnP + a2·lnP² − (a3 + a4·lnP + a5·lnP² + a6·lnP³)/T +
                    ' a7/P + a8/P² + a9·T + a10·P + a11·ln|P|/T² + a12/T², with T in K and P in
                    ' bar. Exponentiating keeps K positive.
                    EquilibriumCoefficient(i) = Math.Exp(params.sI_a(i, 0) + (params.sI_a(i, 1) * lnP) + (params.sI_a(i, 2) * lnP ^ 2) - _
            ((params.sI_a(i, 3) + (params.sI_a(i, 4) * lnP) + (params.sI_a(i, 5) * lnP ^ 2) + (params.sI_a(i, 6) * lnP ^ 3)) / T) + _
            (params.sI_a(i, 7) / P) + (params.sI_a(i, 8) / (P ^ 2)) + _
            (params.sI_a(i, 9) * T) + (params.sI_a(i, 10) * P) + (params.sI_a(i, 11) * Math.Log(Math.Abs(P)) / (T ^ 2)) + _
            ((params.sI_a(i, 12) / (T ^ 2))))

                ElseIf HydrateStructure = "sII" Or HydrateStructure = "sH" Then
                    ' sII and sH share this 19-term form, with T in °F and P in bar. At exactly 0
                    ' °F the ln|P/T| term becomes ln of infinity.
                    EquilibriumCoefficient(i) = Math.Exp(params.sII_a(i, 0) + params.sII_a(i, 1) * T + params.sII_a(i, 2) * P + params.sII_a(i, 3) / T + params.sII_a(i, 4) / P + _
            params.sII_a(i, 5) * T * P + params.sII_a(i, 6) * T ^ 2 + params.sII_a(i, 7) * P ^ 2 + params.sII_a(i, 8) * P / T + _
            params.sII_a(i, 9) * Math.Log(Math.Abs(P / T)) + params.sII_a(i, 10) / P ^ 2 + params.sII_a(i, 11) * T / P + params.sII_a(i, 12) * T ^ 2 / P + _
            params.sII_a(i, 13) * P / T ^ 2 + params.sII_a(i, 14) * T / P ^ 3 + params.sII_a(i, 15) * T ^ 3 + params.sII_a(i, 16) * P ^ 3 / T ^ 2 + _
            params.sII_a(i, 17) * T ^ 4 + params.sII_a(i, 18) * lnP)

                ElseIf HydrateStructure = "Sloan" Then
                    Dim a1 As Double = params.K_Sloan(i, 0)
                    Dim a2 As Double = params.K_Sloan(i, 1)
                    Dim a3 As Double = params.K_Sloan(i, 2)
                    Dim a4 As Double = params.K_Sloan(i, 3)
                    Dim a5 As Double = params.K_Sloan(i, 4)
                    Dim a6 As Double = params.K_Sloan(i, 5)
                    Dim a7 As Double = params.K_Sloan(i, 6)
                    Dim a8 As Double = params.K_Sloan(i, 7)
                    Dim a9 As Double = params.K_Sloan(i, 8)
                    Dim a10 As Double = params.K_Sloan(i, 9)
                    Dim a11 As Double = params.K_Sloan(i, 10)
                    Dim a12 As Double = params.K_Sloan(i, 11)
                    Dim a13 As Double = params.K_Sloan(i, 12)
                    Dim a14 As Double = params.K_Sloan(i, 13)
                    Dim a15 As Double = params.K_Sloan(i, 14)
                    Dim a16 As Double = params.K_Sloan(i, 15)
                    Dim a17 As Double = params.K_Sloan(i, 16)
                    Dim a18 As Double = params.K_Sloan(i, 17)

                    ' The "Sloan" set uses 18 coefficients in the same form as sII, without the ln
                    ' P term, with T in °F and P in psi.
                    EquilibriumCoefficient(i) = Math.Exp(a1 + a2 * T + a3 * P + (a4 / T) + (a5 / P) + (a6 * T * P) + (a7 * T ^ 2) + (a8 * P ^ 2) + ((a9 * P) / T) + _
                (a10 * Math.Log(Math.Abs(P / T))) + (a11 / (P ^ 2)) + ((a12 * T) / P) + ((a13 * T ^ 2) / P) + ((a14 * P) / (T ^ 2)) + ((a15 * T) / (P ^ 3)) + _
                (a16 * T ^ 3) + (a17 * (P ^ 3 / T ^ 2)) + (a18 * T ^ 4))

                End If
            Else
                ' Large enough that y/K adds nothing to the vapour–solid sum, yet finite, so later
                ' divisions by K and K² stay finite.
                EquilibriumCoefficient(i) = 1.0E+100
            End If
        Next

        Return EquilibriumCoefficient
    End Function
    ''' <summary>
    ''' Vapour–solid sum Σ y_i/K_i over all entries of y; callers judge hydrate formation by
    ''' comparing it with 1. Kvs must be at least as long as y. Example: y = (0.8, 0.2) with K =
    ''' (1.6, 0.4) gives 0.5 + 0.5 = 1.0, the formation condition.
    ''' </summary>
    Public Function EstimateHydrateComposition(ByVal y() As Double, ByVal Kvs() As Double)
        Dim NComps As Integer = y.Length - 1
        Dim HydComposition As Double


        HydComposition = 0

        For i = 0 To NComps
            HydComposition = HydComposition + (y(i) / Kvs(i))
        Next

        Return HydComposition
    End Function
    ''' <summary>
    ''' Finds the hydrate formation temperature at fixed pressure (FindTemperature = True), or the
    ''' pressure at fixed temperature. It searches for Σ z_wf/K = 1 with the correlated K values,
    ''' starting from the gas-gravity estimate, then runs a vapour–liquid equilibrium at that point.
    ''' The returned 6-row table holds T and P in row 0, bubble and dew pressures in column 0, and
    ''' vapour, liquid and hydrate fractions in rows 1, 3 and 5. Side effects:
    ''' params.BIP_Calculations becomes VLE and params.HydratesFormed becomes True.
    ''' </summary>
    Public Function DistributionCoefficient_Hydrate_Input(ByRef params As CalculationParameters, ByVal FindTemperature As Boolean, ByVal Resolution As Double, ByVal Temperature_OR_Pressure As Double, ByVal z() As Double)
        Dim la As Integer, MW As Integer, cc As Integer
        Dim zWaterFree() As Double
        Dim GasGravity As Double
        Dim Temperature As Double
        Dim Pressure As Double

        ' Starting at ten times Resolution guarantees that the Do Until loop body runs at least
        ' once.
        Dim _Resolution As Double = Resolution * 10
        params.BIP_Calculations = BIPType.VLE

        Dim VLE_Compositions(,) As Double
        Dim BubblePressure As Double
        Dim DewPressure As Double
        Dim x(params.NComps) As Double
        Dim v(params.NComps) As Double
        Dim HydrateStructure As String
        Dim Kvs() As Double
        Dim HydrateComposition(params.NComps) As Double

        ' The structure starts as sI and switches to sII when any component other than Methane or
        ' Carbon Dioxide has a nonzero feed fraction. The same rule is applied again after the
        ' search.
        HydrateStructure = "sI"
        For i = 0 To params.NComps
            If (params.CompName(i) <> "Methane" And params.CompName(i) <> "Carbon Dioxide") And z(i) <> 0 Then
                HydrateStructure = "sII"
            End If
        Next

        Dim Composition(2) As Double
        Dim FilterControl(1) As Boolean

        'Step 1: Compute the water free composition
        zWaterFree = GetWaterFreeComposition(params, z)

        'Step 2: Compute the ideal gas gravity of the system - Specific Gravity of Gas
        GasGravity = ComputeGasGravity(params, zWaterFree)

        Dim MinimumsValue As Double = 1.0E+100
        Dim ControlParam As Integer = 0

        If FindTemperature = True Then
            Dim FixedPressure As Double
            Dim TemperatureEstimate(2) As Double
            Dim LBC As Double
            Dim dHDC_A As Double

            FixedPressure = Temperature_OR_Pressure
            'Gas Gravity Method - find Temperature
            TemperatureEstimate(2) = GasGravityMethod_FindTemperature(FixedPressure, GasGravity)

            'Set an initial range for the root search
            TemperatureEstimate(0) = TemperatureEstimate(2) - 0.01
            ' Starts from a ±0.01 K bracket around the gas-gravity temperature. dHDC_A widens it
            ' by the same amount on each side whenever no sign change is found.
            TemperatureEstimate(1) = TemperatureEstimate(2) + 0.01

            For j = 0 To 1
                FilterControl(j) = False
            Next

            dHDC_A = 0.01

            'This is a basic root finding algorithm.
            'Here, a bisection method is used, with a certain range and initial values estimated
            'The root is then assessed to determine if it lies on the boundaries
            'and according adjust the boundaries to isolate a root
            '----------------------------------------------------------------------------------------------------------------------------------------------
            Do Until _Resolution < Resolution
                ' The midpoint is computed on every pass but is only evaluated once a bracket
                ' exists.
                TemperatureEstimate(2) = (TemperatureEstimate(1) + TemperatureEstimate(0)) / 2

                For i = 0 To 1
                    ' FilterControl marks an end whose sum is already known. Ends are re-evaluated
                    ' only while it is False, which saves correlation calls once a bracket is
                    ' being bisected.
                    If FilterControl(i) = False Then
                        Kvs = EstimateHydrateEquilibriumCoefficient(params, TemperatureEstimate(i), FixedPressure, HydrateStructure)
                        Composition(i) = EstimateHydrateComposition(zWaterFree, Kvs)
                        ' Tracks the smallest sum seen and its temperature (LBC); this becomes the
                        ' fallback answer when the search stalls.
                        If MinimumsValue > Composition(i) Then
                            MinimumsValue = Composition(i)
                            LBC = TemperatureEstimate(i)
                        End If
                    End If
                Next
                '------------------------------------------------------------------
                If Composition(0) > 1 And Composition(1) < 1 And Composition(0) <> Composition(1) Then
                    ' A bracket is recognised only when the sum is above 1 at the lower
                    ' temperature and below 1 at the upper one. The midpoint is then tested and
                    ' replaces one end.
                    For j = 0 To 1
                        FilterControl(j) = True
                    Next

                    Kvs = EstimateHydrateEquilibriumCoefficient(params, TemperatureEstimate(2), FixedPressure, HydrateStructure)
                    Composition(2) = EstimateHydrateComposition(zWaterFree, Kvs)
                    If MinimumsValue > Composition(2) Then
                        MinimumsValue = Composition(2)
                        LBC = TemperatureEstimate(2)
                    End If

                    ' A midpoint sum below 1 becomes the new upper end and one above 1 the new
                    ' lower end. Exactly 1 collapses both ends onto the midpoint.
                    If Composition(2) < 1 Then
                        Composition(1) = Composition(2)
                        TemperatureEstimate(1) = TemperatureEstimate(2)
                    ElseIf Composition(2) > 1 Then
                        Composition(0) = Composition(2)
                        TemperatureEstimate(0) = TemperatureEstimate(2)
                    ElseIf Composition(2) = 1 Then
                        For i = 0 To 1
                            Composition(i) = Composition(2)
                            TemperatureEstimate(i) = TemperatureEstimate(2)
                        Next
                    End If
                ElseIf Composition(0) > 1 And Composition(1) > 1 And Composition(0) <> Composition(1) Then
                    ' If both sums are on the same side of 1, or any other pattern occurs, the
                    ' bracket widens symmetrically by 0.01 K and both ends are recomputed. Each
                    ' such pass grows the width by 0.02 K.
                    TemperatureEstimate(1) += dHDC_A
                    TemperatureEstimate(0) -= dHDC_A
                    FilterControl(0) = False
                    FilterControl(1) = False
                ElseIf Composition(0) < 1 And Composition(1) < 1 And Composition(0) <> Composition(1) Then
                    TemperatureEstimate(1) += dHDC_A
                    TemperatureEstimate(0) -= dHDC_A
                    FilterControl(1) = False
                    FilterControl(0) = False
                Else
                    TemperatureEstimate(1) += dHDC_A
                    TemperatureEstimate(0) -= dHDC_A
                    FilterControl(1) = False
                    FilterControl(0) = False
                End If

                ' The search stops when the two ends give equal sums, including after an exact
                ' hit, or after 10000 passes. If the smallest sum seen is within 0.001 of 1, its
                ' temperature is used; otherwise the plain gas-gravity temperature is returned.
                ' Collapsing both ends makes the width 0, which ends the loop.
                If Composition(0) = Composition(1) Or ControlParam > 10000 Then
                    If Math.Abs(MinimumsValue - 1) < 0.001 Then
                        TemperatureEstimate(2) = LBC
                    Else
                        TemperatureEstimate(2) = GasGravityMethod_FindTemperature(FixedPressure, GasGravity)
                    End If
                    For i = 0 To 1
                        TemperatureEstimate(i) = TemperatureEstimate(2)
                    Next
                End If

                ' The loop exits once the bracket width drops below Resolution, in kelvin.
                _Resolution = Math.Abs(TemperatureEstimate(0) - TemperatureEstimate(1))
                ControlParam += 1
            Loop
            ' The result is the upper end, rounded to 0.001 K.
            TemperatureEstimate(0) = Math.Round(TemperatureEstimate(1), 3)

            Pressure = FixedPressure
            Temperature = TemperatureEstimate(0)
        Else
            Dim FixedTemperature As Double
            Dim PressureEstimate(2) As Double
            ' Half-width, in Pa, of the starting pressure bracket.
            Const dHDC_B As Double = 500000

            FixedTemperature = Temperature_OR_Pressure

            PressureEstimate(2) = GasGravityMethod_FindPressure(FixedTemperature, GasGravity)

            ' A negative correlation pressure is replaced by 100000 Pa before bracketing.
            If PressureEstimate(2) < 0 Then
                PressureEstimate(2) = 100000
            End If

            PressureEstimate(0) = PressureEstimate(2) - dHDC_B
            PressureEstimate(1) = PressureEstimate(2) + dHDC_B

            For j = 0 To 1
                FilterControl(j) = False
            Next

            ' The pressure tolerance is Resolution × 1000 Pa; for example, Resolution = 0.01 stops
            ' at a 10 Pa bracket.
            Do Until _Resolution < Resolution * 1000
                PressureEstimate(2) = (PressureEstimate(1) + PressureEstimate(0)) / 2
                For i = 0 To 1
                    If FilterControl(i) = False Then
                        Kvs = EstimateHydrateEquilibriumCoefficient(params, FixedTemperature, PressureEstimate(i), HydrateStructure)
                        Composition(i) = EstimateHydrateComposition(zWaterFree, Kvs)
                    End If
                Next
                '------------------------------------------------------------------
                If (Composition(0) < 1) And (Composition(1) > 1) Then
                    ' At fixed temperature the expected orientation is reversed: the sum is below
                    ' 1 at the lower pressure and above 1 at the upper one. Only then is the
                    ' midpoint tested.
                    For j = 0 To 1
                        FilterControl(j) = True
                    Next

                    Kvs = EstimateHydrateEquilibriumCoefficient(params, FixedTemperature, PressureEstimate(2), HydrateStructure)
                    Composition(2) = EstimateHydrateComposition(zWaterFree, Kvs)

                    If Composition(2) > 1 Then
                        Composition(1) = Composition(2)
                        PressureEstimate(1) = PressureEstimate(2)
                    ElseIf Composition(2) < 1 Then
                        Composition(0) = Composition(2)
                        PressureEstimate(0) = PressureEstimate(2)
                    ElseIf Composition(2) = 1 Then
                        For i = 0 To 1
                            Composition(i) = Composition(2)
                            PressureEstimate(i) = PressureEstimate(2)
                        Next
                    End If

                ElseIf (Composition(0) < 1) And (Composition(1) < 1) Then
                    ' Both sums below 1: the window slides up. The old upper end becomes the lower
                    ' one and the new upper end is 100000 Pa higher.
                    Composition(0) = Composition(1)
                    PressureEstimate(0) = PressureEstimate(1)
                    PressureEstimate(1) = PressureEstimate(0) + 100000
                ElseIf (Composition(0) > 1) And (Composition(1) > 1) Then
                    ' Both sums above 1: the window slides down by 100000 Pa, the old lower end
                    ' becoming the upper one.
                    Composition(1) = Composition(0)
                    PressureEstimate(1) = PressureEstimate(0)
                    PressureEstimate(0) = PressureEstimate(1) - 100000
                Else
                    ' Any other pattern resets both ends to the gas-gravity pressure, which gives
                    ' zero width and ends the loop.
                    PressureEstimate(2) = GasGravityMethod_FindPressure(FixedTemperature, GasGravity)
                    For i = 0 To 1
                        PressureEstimate(i) = PressureEstimate(2)
                    Next
                End If
                _Resolution = Math.Abs(PressureEstimate(0) - PressureEstimate(1))
            Loop
            ' The pressure is rounded to whole pascals.
            PressureEstimate(0) = Math.Round(PressureEstimate(1), 0)

            Pressure = PressureEstimate(0)
            Temperature = FixedTemperature
        End If

        'Check if water is present at listed temperature and pressure as a vapour liquid equilibrium
        '------------------------------------------------------------------------------------------------------------------------------------------------------
        VLE_Compositions = VapourLiquidEquilibrium(params, Temperature, Pressure, z, "Standard", params.BIP_Calculations)
        ' The standard vapour–liquid equilibrium at the found point supplies bubble and dew
        ' pressures in column 0 of rows 0 and 1. Its two composition sets start at column 1.
        BubblePressure = VLE_Compositions(0, 0)
        DewPressure = VLE_Compositions(1, 0)

        For i = 0 To params.NComps
            v(i) = VLE_Compositions(0, i + 1)
            x(i) = VLE_Compositions(1, i + 1)
        Next

        HydrateStructure = "sI"
        For i = 0 To params.NComps
            If (params.CompName(i) <> "Methane" And params.CompName(i) <> "Carbon Dioxide") And z(i) <> 0 Then
                HydrateStructure = "sII"
            End If
        Next

        Kvs = EstimateHydrateEquilibriumCoefficient(params, Temperature, Pressure, HydrateStructure)
        For i = 0 To params.NComps
            ' Entries equal to exactly 1.0E+100 fail this strict test and give z/1.0E+100, which
            ' is negligible after normalising.
            If (Kvs(i) > 1.0E+100) Then
                HydrateComposition(i) = 0
            Else
                ' Uses the full feed z, not the water-free composition used in the search.
                HydrateComposition(i) = z(i) / Kvs(i)
            End If
        Next
        HydrateComposition = Normalise(HydrateComposition)

        For i = 0 To params.NComps
            If params.CompName(i) = "Water" Then
                ' Water's value is set relative to the normalised guest fractions, and the array
                ' is normalised again. If Normalise scales to a unit sum and the guests summed to
                ' 1 beforehand, water ends at (17/3)/(20/3) = 0.85 and the guests share 0.15.
                HydrateComposition(i) = 17 / 3
            End If
        Next

        HydrateComposition = Normalise(HydrateComposition)

        ' The table is 6 rows by Listed_NComps + 3 columns. Column 0 carries scalars; column MW +
        ' 1 holds the fraction of the component whose listed index is MW.
        Dim Temp_Res(5, (params.Listed_NComps + 2)) As Double
        Temp_Res(0, 0) = Temperature
        Temp_Res(0, 1) = Pressure

        params.HydratesFormed = True

        Temp_Res(1, 0) = BubblePressure
        ' Assigning Nothing to a Double stores 0.
        Temp_Res(2, 0) = Nothing
        Temp_Res(3, 0) = DewPressure
        Temp_Res(4, 0) = Nothing
        Temp_Res(5, 0) = Nothing


        ' Only la = 0, 2 and 4 write compositions, into rows 1, 3 and 5; rows 2 and 4 are zeroed.
        For la = 0 To 4
            For cc = 0 To params.NComps
                MW = 0
                ' Linear search for this component in the listed-component list. Every name in
                ' CompName must appear in Listed_CompName; otherwise the index runs past the end
                ' of the array and an exception is thrown.
                Do While params.Listed_CompName(MW) <> params.CompName(cc)
                    MW += 1
                Loop
                If la = 0 Then
                    Temp_Res(la + 1, MW + 1) = v(cc)
                End If
                If la = 2 Then
                    Temp_Res(la + 1, MW + 1) = x(cc)
                End If
                If la = 4 Then
                    Temp_Res(la + 1, MW + 1) = HydrateComposition(cc)
                End If
                If la <> 0 And la <> 2 And la <> 4 Then
                    Temp_Res(la + 1, MW + 1) = Nothing
                End If
            Next
        Next

        Return Temp_Res

    End Function
#End Region
#Region "Equilibrium Coefficient for Water"
    ''' <summary>
    ''' Water's hydrate K is the vapour–aqueous water K divided by (water fraction in hydrate ×
    ''' ice–aqueous K). A zero composition gives a division by zero.
    ''' </summary>
    Public Function EquilibriumCoefficientWater_Hydrate(ByVal Temperature As Double, ByVal Pressure As Double, ByVal CompositionWaterInHydrate As Double)
        Dim t As Double = Temperature
        Dim p As Double = Pressure
        Dim comp As Double = CompositionWaterInHydrate
        Dim y1 As Double
        Dim y2 As Double

        y1 = EquilibriumCoefficientWater_VapourAqueous(t, p)
        y2 = EquilibriumCoefficientWater_IceAqueous(t, p)

        Return ((y1) / (comp * y2))

    End Function
    ''' <summary>
    ''' Raoult-type water K = Psat/P, with the activity factor fixed at 1. Pressure must be in Pa
    ''' because EstimateSaturationPressureWater returns Pa. Example: at 373.15 K and 101 800 Pa the
    ''' result is about 1.
    ''' </summary>
    Public Function EquilibriumCoefficientWater_VapourAqueous(ByVal Temperature As Double, ByVal Pressure As Double)
        Dim t As Double = Temperature
        Dim p As Double = Pressure
        Dim x1 As Double = EstimateSaturationPressureWater(t)
        Dim gamma_infinite As Double = 1

        Return x1 / p * gamma_infinite

    End Function
    ''' <summary>
    ''' Reciprocal of the linear aqueous-water estimate; at the ice temperature it equals 1.
    ''' </summary>
    Public Function EquilibriumCoefficientWater_IceAqueous(ByVal Temperature As Double, ByVal Pressure As Double)
        Dim t As Double = Temperature
        Dim p As Double = Pressure
        Dim AqueousComposition As Double = EstimateWaterCompositionAqueousPhase(t, p)

        Return 1 / AqueousComposition
    End Function
#End Region
#Region "Infinite Dilution"
    ''' <summary>
    ''' Modified Raoult K_i = Ps_i/P·γ∞_i for every component, with P in Pa to match
    ''' SaturationPressure_AqueousPhase. Components given zero saturation pressure there (Methanol,
    ''' Ethanol, Ethylene Glycol) get K = 0.
    ''' </summary>
    Public Function VapourAqueous_EquilibriumCoefficient(ByRef params As CalculationParameters, ByVal T As Double, ByVal P As Double)
        Dim EquilibriumConstant(params.NComps) As Double
        Dim PsSaturationPressure() As Double
        Dim GammaInfinite() As Double

        PsSaturationPressure = SaturationPressure_AqueousPhase(params, T)
        GammaInfinite = InfiniteDilutionCoefficient(params)

        For i = 0 To params.NComps
            EquilibriumConstant(i) = PsSaturationPressure(i) / P * GammaInfinite(i)
        Next

        Return EquilibriumConstant
    End Function
    ''' <summary>
    ''' Chemical potential of each component in the aqueous phase: μ = R·T·(G°/(R·298.15) −
    ''' ∫H/(R·T²)dT + ∫V/(R·T)dP + ln λ), with λ from ActivityCoefficient_Aqueous. The mole
    ''' fractions are first converted to molalities. Fugacity_ChemicalPotentialModel compares the
    ''' result with IdealGibbsEnergy.
    ''' </summary>
    Public Function ChemicalPotential_Aqueous(ByRef params As CalculationParameters, ByVal Temperature As Double, ByVal Pressure As Double, ByVal Composition() As Double)
        Dim MW_H2O As Double
        Dim i As Integer
        Dim x(params.NComps) As Double
        Dim m(params.NComps) As Double
        For i = 0 To params.NComps
            x(i) = Composition(i)
            If params.CompName(i) = "Water" Then
                ' The divisor for molality is x_w·MW_w/1000, and each molality is x_i divided by
                ' it. Example: x_w = 0.99 with MW 18.015 gives 0.017835, so methane at x = 0.01
                ' has m ≈ 0.561. Without a water component the divisor stays 0, and every molality
                ' becomes infinite or NaN.
                MW_H2O = (x(i) * params.MWi(i)) / 1000
            End If
        Next
        For i = 0 To params.NComps
            m(i) = (x(i) / MW_H2O)
        Next


        Dim IGW As Double

        'Variables used to compute the chemical potential whence fugacity - in code
        'm   = Molality
        'IGW = Ideal Gibbs Energy - Standard Molar Energy
        'x   = Mole Fraction

        Dim IdealGasGibbsEnergy(params.NComps) As Double
        Dim t As Double
        Dim p As Double
        Dim i0 As Double
        Dim Integral_Enthalpy() As Double
        Dim Integral_Volume() As Double
        Dim ActivityCoefficient() As Double


        '------------------------------------------------------------------------------------------------------------------------------------------------------------

        t = Temperature
        p = Pressure

        i0 = 298.15

        ' Seventy Simpson intervals for the solute enthalpy integral. That integral nests a second
        ' Simpson rule of the same size, so raising this number grows the cost quadratically.
        Integral_Enthalpy = Integral_Enthalpy_Aqueous(params, t, p, 70)
        Integral_Volume = Integral_Volume_Aqueous(params, t, p)
        ' Returns λ rather than γ: exp(−MW_w·Σm/1000) for water and m_i·γ_i for solutes. The ln λ
        ' below therefore supplies both the concentration and the non-ideal term; a solute with
        ' zero molality gives ln 0 = −∞.
        ActivityCoefficient = ActivityCoefficient_Aqueous(params, t, p, m)

        For i = 0 To params.NComps

            If params.CompName(i) = "Water" Then

                ' Water uses a fixed reference value; other components read
                ' IdealGibbsConstant_Partial.
                IGW = -237129

            Else
                IGW = params.IdealGibbsConstant_Partial(i) 'Partial Ideal Gibbs Constant

            End If

            ' Multiplying the dimensionless bracket by R·T gives the potential in the units of the
            ' reference Gibbs values. Example for water at 298.15 K and 1 bar: the enthalpy and
            ' volume integrals are both 0, so μ = −237129 + R·T·ln λ_w.
            IdealGasGibbsEnergy(i) = GasConstant.Value * t * ( _
          ((IGW / (GasConstant.Value * i0)) - Integral_Enthalpy(i) + Integral_Volume(i) + Math.Log(ActivityCoefficient(i))) _
            )

        Next


        Return IdealGasGibbsEnergy


    End Function
    ''' <summary>
    ''' Returns λ per component. For water λ = exp(−MW_w·s/1000), with s the total solute molality.
    ''' For each solute λ = m_i·γ_i, with ln γ_i = 2·Σ_j m_j·β_ij from PitzerEquation. Example: s =
    ''' 0.561 and MW 18.015 give λ_w = exp(−0.0101) ≈ 0.990.
    ''' </summary>
    Public Function ActivityCoefficient_Aqueous(ByRef params As CalculationParameters, ByVal Temperature As Double, ByVal Pressure As Double, ByVal Molality() As Double)
        Dim i As Integer, j As Integer
        Dim kGamma As Double
        Dim t As Double
        Dim p As Double
        Dim m(params.NComps) As Double
        Dim s As Double
        Dim Xiw As Double
        Dim ActivityCoefficient(params.NComps) As Double
        Dim Lambda(params.NComps) As Double
        Dim IonicStrength As Double
        Dim ZetaSummation As Double
        Dim BooleanComparison As Boolean

        '-----------------------------------------------------------------------------------------------

        t = Temperature
        p = Pressure

        For i = 0 To params.NComps
            m(i) = Molality(i)
            If params.CompName(i) <> "Water" Then
                ' s sums the molalities of every non-water component.
                s += m(i)
            End If
        Next

        IonicStrength = 0
        For i = 0 To params.NComps
            If (params.CompName(i) = "" Or params.CompName(i) = "") Then
                Xiw = 0
            Else
                Xiw = 0
            End If
            IonicStrength += 0.5 * Xiw ^ 2 * m(i)
        Next

        BooleanComparison = True

        For i = 0 To params.NComps
            If params.CompName(i) = "Water" Then
                kGamma = (-params.MWi(i)) * s / 1000
                Lambda(i) = Math.Exp(kGamma)
                ' Guards against an underflowed exponential so that the logarithm taken in
                ' ChemicalPotential_Aqueous stays finite.
                If Lambda(i) = 0 Then Lambda(i) = 1
            ElseIf (BooleanComparison = True) Then
                '-----------------------------------------------------------------
                ZetaSummation = 0
                For j = 0 To params.NComps
                    kGamma = PitzerEquation(t, p, params.CompName(i), params.CompName(j), 1, IonicStrength)
                    ZetaSummation += m(j) * kGamma
                Next
                ' The factor 2 applies to Σ m_j·β_ij, where the sum runs over all components,
                ' water included.
                ZetaSummation *= 2
                ActivityCoefficient(i) = Math.Exp(ZetaSummation)
                Lambda(i) = m(i) / 1 * ActivityCoefficient(i)
            End If
        Next
        Return Lambda
    End Function

    ''' <summary>
    ''' Returns the pair interaction β between two species. Only like pairs of hydrogen sulfide or
    ''' of carbon dioxide (under either name) get nonzero coefficients, with β0 = 0.1 − 0.00047·T;
    ''' every other pair gives 0. Example: T = 280 K gives β0 = 0.1 − 0.1316 = −0.0316. Type 1 adds
    ''' an ionic-strength term scaled by BetaVariable, Type 2 returns only that term, and any other
    ''' Type returns 0.
    ''' </summary>
    Public Function PitzerEquation(ByVal Temperature As Double, ByVal Pressure As Double, ByVal jComp As String, ByVal kComp As String, ByVal Type As Integer, ByVal SolutionsIonicStrength As Double)
        Dim x, Beta0, BetaVariable, C0, C1, C2 As Double
        Dim t As Double = Temperature
        Dim p As Double = Pressure
        Dim r As Double = SolutionsIonicStrength


        If jComp = kComp And (jComp = "Hydrogen Sulfide" Or jComp = "H2S") Then
            C0 = 0.1
            C1 = -0.00047
            C2 = 0
            BetaVariable = 0
        ElseIf jComp = kComp And (jComp = "Carbon Dioxide" Or jComp = "CO2") Then
            C0 = 0.1
            C1 = -0.00047
            C2 = 0
            BetaVariable = 0
        Else
            C0 = 0
            C1 = 0
            C2 = 0
            BetaVariable = 0
        End If
        Beta0 = C0 + C1 * t + C2 * p

        If Type = 1 Then
            x = Beta0 + (BetaVariable / (2 * r)) * (1 - (1 + 2 * Math.Sqrt(r)) * Math.Exp(-2 * Math.Sqrt(r)))
        ElseIf Type = 2 Then
            x = BetaVariable * (1 - (1 + 2 * Math.Sqrt(r) + 2 * r) * Math.Exp(-2 * Math.Sqrt(r)))
        End If
        ' With r = 0 the Type 1 term is 0/0, so x is NaN and this guard returns 0 for the whole
        ' value, Beta0 included. A positive r keeps Beta0, because the added term is then 0.
        If Double.IsNaN(x) Then x = 0

        Return x

    End Function
    ''' <summary>
    ''' Computes ∫V dP/(R·T) for pure liquid water from 1 bar to Pressure. V is a cubic in P whose
    ''' coefficients are cubics in T. The antiderivative in P is taken analytically and evaluated at
    ''' both limits, so the result is 0 at 1 bar.
    ''' </summary>
    Public Function Integral_WaterLiquidVolume(ByVal Temperature As Double, ByVal Pressure As Double)
        Dim T As Double = Temperature
        Dim P(1) As Double
        Dim IntegralResult(1) As Double
        Dim Value As Double, x As Double

        ' The lower limit is fixed at 1 bar; the upper limit is Pressure converted to bar.
        P(1) = ConvertPhysicalUnit(Pressure, Pascals, Bars) : P(0) = 1

        Dim MCI(4, 3) As Double

        MCI(1, 0) = 31.1251
        MCI(2, 0) = 0.0246176 * (-1)
        MCI(3, 0) = 0.00000869425
        MCI(4, 0) = -0.000000000603348

        MCI(1, 1) = 0.114154 * (-1)
        MCI(2, 1) = 0.000215663
        MCI(3, 1) = -0.0000000796939
        MCI(4, 1) = 0.00000000000557791

        MCI(1, 2) = 0.000310034
        MCI(2, 2) = -0.00000064816
        MCI(3, 2) = 0.000000000245391
        MCI(4, 2) = -0.0000000000000172577

        MCI(1, 3) = -0.000000248318
        MCI(2, 3) = 0.000000000647521
        MCI(3, 3) = -0.000000000000251773
        MCI(4, 3) = 0.000000000000000177978

        For j = 0 To 1
            IntegralResult(j) = 0#
            For s = 0 To 3
                ' Each term integrates MCI(1,s) + MCI(2,s)·P + MCI(3,s)·P² + MCI(4,s)·P³ in P and
                ' multiplies the result by T^s.
                IntegralResult(j) += (MCI(1, s) * P(j) + MCI(2, s) * P(j) ^ 2 / 2.0# + MCI(3, s) * (P(j) ^ 3) / 3.0# + MCI(4, s) * (P(j) ^ 4) / 4.0#) * Temperature ^ s
            Next
        Next

        Value = IntegralResult(1) - IntegralResult(0)
        ' The cm³-based integral is rescaled to m³ before dividing by R·T.
        x = ConvertPhysicalUnit(Value, CubicCentimetres, CubicMetres)   'Estimate of L - W Volume of a Pure LIQUID substance as a function of P and T.
        Return x / (GasConstant.Value * T)
    End Function

    'Saturation Pressure - SaturationPressure_AqueousPhase()
    'Infinite Dilution - InfiniteDilutionCoefficient()

    Public Function SaturationPressure_AqueousPhase(ByRef params As CalculationParameters, ByVal T As Double)
        ' Per-component saturation pressures in Pa at T (in K). Water uses the same Antoine form
        ' as EstimateSaturationPressureWater, and Methanol, Ethanol and Ethylene Glycol are left
        ' at 0. Every other component uses Pc·exp(A + ω·B), where A and B depend on Tc/T, ln(T/Tc)
        ' and (T/Tc)⁶, with Pc taken in bar like the water value.
        Dim PsSaturationPressure(params.NComps) As Double
        ' Ni makes the corresponding-states constants load only once per call.
        Dim Ni As Boolean = False

        'Methanol, Ethanol, and Mono - Ethyl Glycol Eq:
        'AQ : Ethylene Glycol - the Correlation is not available
        Dim Aq(3), Ap(4), bq(4) As Double

        For i = 0 To params.NComps
            If params.CompName(i) = "Water" Then
                ' Aq is rewritten for every non-water component, so the water branch must reset
                ' its own constants here rather than rely on the array's earlier contents.
                Aq(1) = 12.048399
                Aq(2) = 4030.18245
                Aq(3) = -38.15
                'Kelvin
                'This is for Pure Water (mole fraction of 1)
                PsSaturationPressure(i) = Math.Exp(Aq(1) - (Aq(2) / (T + Aq(3))))

            ElseIf Not (params.CompName(i) = "Methanol" Or params.CompName(i) = "Ethanol" Or params.CompName(i) = "Ethylene Glycol") Then
                'Kelvin

                If Ni = False Then
                    Ap(1) = 5.92714
                    Ap(2) = -6.09648
                    Ap(3) = -1.28862
                    Ap(4) = 0.169347

                    bq(1) = 15.2518
                    bq(2) = -15.6875
                    bq(3) = -13.4721
                    bq(4) = 0.43577
                    Ni = True
                End If

                ' Example of the reduced form: at T = Tc, ln(T/Tc) = 0 and (T/Tc)⁶ = 1. Then A =
                ' 5.92714 − 6.09648 + 0.169347 = 0.000007 and B = 15.2518 − 15.6875 + 0.43577 =
                ' 0.00007, so Ps ≈ Pc.
                Aq(1) = Ap(1) + Ap(2) * params.Tc(i) / T + Ap(3) * Math.Log(T / params.Tc(i)) + Ap(4) * ((T ^ 6) / (params.Tc(i) ^ 6))
                Aq(2) = bq(1) + bq(2) * params.Tc(i) / T + bq(3) * Math.Log(T / params.Tc(i)) + bq(4) * ((T ^ 6) / (params.Tc(i) ^ 6))

                PsSaturationPressure(i) = ConvertPhysicalUnit(params.Pc(i), Pascals, Bars) * Math.Exp(Aq(1) + params.w(i) * Aq(2))
            End If
            'Set into Pa
            PsSaturationPressure(i) = ConvertPhysicalUnit(PsSaturationPressure(i), Bars, Pascals)
        Next

        Return PsSaturationPressure
    End Function

    ''' <summary>
    ''' Infinite-dilution factor γ∞ = |0.688 + 0.642·Nc|, from the carbon count. Water gets 1.
    ''' Examples: Nc = 1 gives 1.330 and Nc = 2 gives 1.972.
    ''' </summary>
    Public Function InfiniteDilutionCoefficient(ByRef params As CalculationParameters)
        Dim NoCarbonAtoms As Integer


        Dim GammaInfinite(params.NComps) As Double


        Dim a As Double = 0.688
        Dim b As Double = 0.642
        Dim c As Double = 0

        For i = 0 To params.NComps
            If params.CompName(i) = "Water" Then
                GammaInfinite(i) = 1
            Else
                'NOTE! The NoCarbonAtoms counts contain any carbon in the molecule - whether its a gas system or liq system.
                NoCarbonAtoms = params.NoCarbonAtoms(i)
                ' Nitrogen is assigned Nc = 2 whatever the stored count, giving γ∞ = 1.972.
                If params.CompName(i) = "Nitrogen" Then NoCarbonAtoms = 2
                GammaInfinite(i) = Math.Abs(a + b * NoCarbonAtoms)
            End If
        Next

        Return GammaInfinite
    End Function
    ''' <summary>
    ''' Fugacity from chemical potential: f = 1 bar·exp((μ − G_ideal)/(R·T)), returned in Pa. μ
    ''' comes from ChemicalPotential_Aqueous only when Phase is "AQU", "Aqueous" or "Water". For any
    ''' other Phase the μ array stays 0 after ReDim, so f = 1 bar·exp(−G_ideal/(R·T)). Example: when
    ''' μ equals G_ideal the result is exactly 100000 Pa.
    ''' </summary>
    Public Function Fugacity_ChemicalPotentialModel(ByRef params As CalculationParameters, ByVal Temperature As Double, ByVal Pressure As Double, ByVal Composition() As Double, ByVal Phase As String)
        Dim t As Double = Temperature
        Dim p As Double = Pressure

        Dim z(params.NComps) As Double
        Dim f0 As Double
        Dim Fugacity() As Double
        Dim i As Integer
        Dim IdealGibbs() As Double
        Dim ChemicalPotentialAqueous() As Double

        For i = 0 To params.NComps
            z(i) = Composition(i)
        Next


        ' Reference fugacity of 1 bar, expressed in Pa.
        f0 = ConvertPhysicalUnit(1, Bars, Pascals)
        ReDim Fugacity(params.NComps)
        ReDim ChemicalPotentialAqueous(params.NComps)

        IdealGibbs = IdealGibbsEnergy(params, t)
        If Phase = "AQU" Or _
                Phase = "Aqueous" Or _
                Phase = "Water" Then
            ChemicalPotentialAqueous = ChemicalPotential_Aqueous(params, t, p, z)
        End If


        For i = 0 To params.NComps
            Fugacity(i) = f0 * Math.Exp((ChemicalPotentialAqueous(i) - IdealGibbs(i)) / (GasConstant.Value * t))
        Next

        Return Fugacity
    End Function

#End Region

#Region "Locating Hydrates Given X (Pressure) or Y (Temperature)"
    ''' <summary>
    ''' Gives the hydrate formation temperature or pressure directly from the gas-gravity
    ''' correlation, without the K-value search. With ThreePhase fixed at False, each loop runs
    ''' once: the correlation is evaluated, _Resolution is set to 0, and the loop ends. The starting
    ''' guesses of 280 K and 100000 Pa matter only on the ThreePhase path, which refits gas gravity
    ''' to the water-free liquid until successive estimates agree. The result table has the same
    ''' layout as that of DistributionCoefficient_Hydrate_Input.
    ''' </summary>
    Public Function GasGravity_Hydrate_Input(ByRef params As CalculationParameters, ByVal FindTemperature As Boolean, ByVal Resolution As Double, ByVal Temperature_OR_Pressure As Double, ByVal z() As Double)
        Dim zWF() As Double
        Dim GasGravity As Double
        Dim PreWaterHydrateComposition() As Double
        Dim Temperature, Pressure As Double
        Dim ThreePhase As Boolean = False

        zWF = GetWaterFreeComposition(params, z)
        If Not ThreePhase Then
            ' The gas gravity of the water-free feed drives the correlation.
            GasGravity = ComputeGasGravity(params, zWF)
        End If

        Dim _Resolution As Double = Resolution * 10
        params.BIP_Calculations = BIPType.VLE

        Dim PreWaterVLEComposition(,) As Double
        Dim PreWaterVLE_BubblePressure As Double
        Dim PreWaterVLE_DewPressure As Double
        Dim VaporComposition(params.NComps) As Double
        Dim LiquidComposition(params.NComps) As Double
        Dim HydrateStructure As String
        Dim HydrateKvs() As Double
        Dim Temp_Res(,) As Double

        If FindTemperature Then
            Dim FixedPressure As Double
            Dim TemperaturePressureEstimate(1) As Double

            FixedPressure = Temperature_OR_Pressure
            'Gas Gravity Method - find Temperature
            TemperaturePressureEstimate(0) = 280 'K

            Do Until _Resolution < Resolution
                If ThreePhase Then
                    PreWaterVLEComposition = VapourLiquidEquilibrium(params, TemperaturePressureEstimate(0), FixedPressure, z, "Standard", params.BIP_Calculations)

                    For i = 0 To params.NComps
                        LiquidComposition(i) = PreWaterVLEComposition(0, i + 1)
                        VaporComposition(i) = PreWaterVLEComposition(1, i + 1)
                    Next

                    PreWaterHydrateComposition = GetWaterFreeComposition(params, LiquidComposition)
                    GasGravity = ComputeGasGravity(params, PreWaterHydrateComposition)
                End If

                TemperaturePressureEstimate(1) = GasGravityMethod_FindTemperature(FixedPressure, GasGravity)

                If ThreePhase Then
                    _Resolution = Math.Abs(TemperaturePressureEstimate(0) - TemperaturePressureEstimate(1))
                Else
                    _Resolution = 0
                End If
                ' The temperature is rounded to 0.001 K; the pressure branch below rounds to whole
                ' pascals.
                TemperaturePressureEstimate(0) = Math.Round(TemperaturePressureEstimate(1), 3)

            Loop

            Pressure = FixedPressure
            Temperature = TemperaturePressureEstimate(0)
        ElseIf Not FindTemperature Then
            Dim FixedTemperature As Double
            Dim TemperaturePressureEstimate(1) As Double

            FixedTemperature = Temperature_OR_Pressure
            TemperaturePressureEstimate(0) = 100000 'Pa
            Do Until _Resolution < Resolution
                If ThreePhase Then
                    PreWaterVLEComposition = VapourLiquidEquilibrium(params, FixedTemperature, TemperaturePressureEstimate(0), z, "Standard", params.BIP_Calculations)

                    For i = 0 To params.NComps
                        LiquidComposition(i) = PreWaterVLEComposition(0, i + 1)
                        VaporComposition(i) = PreWaterVLEComposition(1, i + 1)
                    Next

                    PreWaterHydrateComposition = GetWaterFreeComposition(params, LiquidComposition)
                    GasGravity = ComputeGasGravity(params, PreWaterHydrateComposition)
                End If

                TemperaturePressureEstimate(1) = GasGravityMethod_FindPressure(FixedTemperature, GasGravity)

                If ThreePhase Then
                    _Resolution = Math.Abs(TemperaturePressureEstimate(0) - TemperaturePressureEstimate(1))
                Else
                    _Resolution = 0
                End If
                TemperaturePressureEstimate(0) = Math.Round(TemperaturePressureEstimate(1), 0)
            Loop

            Pressure = TemperaturePressureEstimate(0)
            Temperature = FixedTemperature
        End If

        'Check if water is present at listed temperature and pressure as a vapour liquid equilibrium
        '------------------------------------------------------------------------------------------------------------------------------------------------------
        PreWaterVLEComposition = VapourLiquidEquilibrium(params, Temperature, Pressure, z, "Standard", params.BIP_Calculations)
        PreWaterVLE_BubblePressure = PreWaterVLEComposition(0, 0)
        PreWaterVLE_DewPressure = PreWaterVLEComposition(1, 0)

        For i = 0 To params.NComps
            LiquidComposition(i) = PreWaterVLEComposition(0, i + 1)
            VaporComposition(i) = PreWaterVLEComposition(1, i + 1)
        Next

        Dim HydNorm(params.NComps) As Double

        'Checking for combinations of sI and sII
        HydrateStructure = "sI"

        For i = 0 To params.NComps
            ' Same sI/sII selection rule as in DistributionCoefficient_Hydrate_Input.
            If (params.CompName(i) <> "Methane" And params.CompName(i) <> "Carbon Dioxide") And z(i) <> 0 Then
                HydrateStructure = "sII"
            End If
        Next

        HydrateKvs = EstimateHydrateEquilibriumCoefficient(params, Temperature, Pressure, HydrateStructure)
        For i = 0 To params.NComps
            If (HydrateKvs(i) > 1.0E+100) Then
                HydNorm(i) = 0
            Else
                HydNorm(i) = z(i) / HydrateKvs(i)
            End If
        Next
        HydNorm = Normalise(HydNorm)

        For i = 0 To params.NComps
            If params.CompName(i) = "Water" Then
                ' Water is fixed at 6 relative to the normalised guests before renormalising. If
                ' Normalise scales to a unit sum and the guests summed to 1, water ends at 6/7 ≈
                ' 0.857.
                HydNorm(i) = 6
            End If
        Next
        HydNorm = Normalise(HydNorm)

        ReDim Temp_Res(5, params.Listed_NComps + 2)
        Temp_Res(0, 0) = Temperature
        Temp_Res(0, 1) = Pressure
        params.HydratesFormed = True

        Temp_Res(1, 0) = PreWaterVLE_BubblePressure
        Temp_Res(2, 0) = Nothing
        Temp_Res(3, 0) = PreWaterVLE_DewPressure
        Temp_Res(4, 0) = Nothing
        Temp_Res(5, 0) = Nothing


        For la = 0 To 4
            For cc = 0 To params.NComps
                Dim MW As Integer = 0
                ' Same listed-name lookup as before: every CompName must appear in
                ' Listed_CompName.
                Do While params.Listed_CompName(MW) <> params.CompName(cc)
                    MW += 1
                Loop
                If la = 0 Then
                    Temp_Res(la + 1, MW + 1) = LiquidComposition(cc)
                End If
                If la = 2 Then
                    Temp_Res(la + 1, MW + 1) = VaporComposition(cc)
                End If
                If la = 4 Then
                    Temp_Res(la + 1, MW + 1) = HydNorm(cc)
                End If
                If la <> 0 And la <> 2 And la <> 4 Then
                    Temp_Res(la + 1, MW + 1) = Nothing
                End If
            Next
        Next

        Return Temp_Res
    End Function
    ''' <summary>
    ''' Top-level hydrate search with the non-ideal model. Status codes go in element (0,0) of the
    ''' returned table: −2 when PopulateRelevantHydratePhases returns Nothing, −3 when it signals
    ''' −3, and −1 when water is absent or zero. Otherwise, when locating temperature, each
    ''' candidate structure is solved by LocateHydrateEquilibriumTemperature from a starting guess
    ''' and the highest temperature wins. A flash at that point then fills the phase rows, and the
    ''' hydrate row receives the chosen structure's composition.
    ''' </summary>
    Public Function HydrateEquilibrium_NonIdealModel(ByRef params As CalculationParameters, ByVal TemperatureOrPressure As Double, ByVal LocateWhatVariable As String, ByVal Composition() As Double, ByVal BubblePointTemperature As Double)
        Dim Result As Object
        Dim z(params.NComps) As Double
        Dim Pressure As Double
        Dim PhaseNames() As String
        Dim NumberOfPhases As Double
        Dim iWater As Integer
        Dim NoWater As Boolean
        Dim CheckHydrates As Boolean
        Dim HydrateTemperature() As Double
        Dim GasGravityResult(,) As Double
        Dim CountHydratePhases As Integer
        Dim Temperature As Double
        Dim BubbleTemperature As Double
        Dim HydrateCompositions(,) As Double
        Dim HydrateIndicator() As Integer
        Dim FlashResult(,,) As Double
        Dim HydrateStructureIndex As Integer
        Dim AqueousIndicator As Integer
        Dim SelectedHydrateComposition() As Double

        For i = 0 To params.NComps
            z(i) = Composition(i)
        Next

        ReDim PhaseNames(1)
        PhaseNames(0) = "HYD-sI"
        PhaseNames(1) = "HYD-sII"
        PhaseNames = PopulateRelevantHydratePhases(params, PhaseNames, z)

        ' PopulateRelevantHydratePhases has narrowed the sI/sII candidates to those relevant for
        ' z; Nothing means none apply.
        If PhaseNames Is Nothing Then
            Dim NoHydrateResult(5, params.Listed_NComps + 2) As Double
            NoHydrateResult(0, 0) = -2
            Result = NoHydrateResult
        ElseIf PhaseNames(0) = "-3" Then
            Dim ErrorResult(5, params.Listed_NComps + 2) As Double
            ErrorResult(0, 0) = -3
            Result = ErrorResult
        Else
            NumberOfPhases = PhaseNames.Length - 1
            ' −1 means no water component was found; a water fraction of exactly 0 is treated the
            ' same way below.
            iWater = -1
            For i = 0 To params.NComps
                z(i) = Composition(i)
                If params.CompName(i) = "Water" Then
                    iWater = i
                End If
            Next

            NoWater = False
            If iWater = -1 Then
                NoWater = True
            ElseIf z(iWater) = 0 Then
                NoWater = True
            End If

            If NoWater Then
                Dim NoWaterResult(5, params.Listed_NComps + 2) As Double
                NoWaterResult(0, 0) = -1
                Result = NoWaterResult
            Else
                CheckHydrates = True
                ReDim HydrateTemperature(2)
                CountHydratePhases = 0
                ReDim HydrateCompositions(2, params.NComps)
                ReDim HydrateIndicator(2)

                ' Temperature location runs when LocateWhatVariable is "Temperature" or "T";
                ' TemperatureOrPressure is then the fixed pressure.
                If LocateWhatVariable = "Temperature" Or LocateWhatVariable = "T" Then
                    Pressure = TemperatureOrPressure
                    BubbleTemperature = BubblePointTemperature

                    If CheckHydrates Then
                        For iPhase As Double = 0 To NumberOfPhases
                            If PhaseNames(iPhase).Contains("HYD") Then
                                CountHydratePhases += 1
                            End If
                        Next

                        If CountHydratePhases > 0 Then
                            Dim HydrateResult() As Double
                            For iPhase As Double = 0 To NumberOfPhases
                                If PhaseNames(iPhase) = "HYD-sI" Then
                                    ' Very dry feeds use a logarithmic start: for z_w = 0.0005,
                                    ' 8.8·ln 0.0005 + 347 = 8.8 × (−7.6009) + 347 ≈ 280.1 K.
                                    ' Wetter feeds start from the gas-gravity temperature at 0.01
                                    ' K resolution.
                                    If z(iWater) <= 0.0005 Then
                                        HydrateTemperature(0) = 8.8 * Math.Log(z(iWater)) + 347
                                    Else
                                        GasGravityResult = GasGravity_Hydrate_Input(params, True, 0.01, Pressure, z)
                                        HydrateTemperature(0) = GasGravityResult(0, 0)
                                    End If
                                    ' HydrateResult holds the indicator in element 0, the
                                    ' temperature in element 1, and the hydrate composition from
                                    ' element 2 onward.
                                    HydrateResult = LocateHydrateEquilibriumTemperature(params, "HYD-sI", HydrateTemperature(0), Pressure, z, BubbleTemperature)
                                    HydrateTemperature(0) = HydrateResult(1)
                                    For i = 0 To params.NComps
                                        HydrateCompositions(0, i) = HydrateResult(2 + i)
                                    Next
                                    HydrateIndicator(0) = CInt(HydrateResult(0))
                                ElseIf PhaseNames(iPhase) = "HYD-sII" Then
                                    If z(iWater) <= 0.0005 Then
                                        HydrateTemperature(1) = 8.8 * Math.Log(z(iWater)) + 347
                                    Else
                                        GasGravityResult = GasGravity_Hydrate_Input(params, True, 0.01, Pressure, z)
                                        HydrateTemperature(1) = GasGravityResult(0, 0)
                                    End If
                                    HydrateResult = LocateHydrateEquilibriumTemperature(params, "HYD-sII", HydrateTemperature(1), Pressure, z, BubbleTemperature)
                                    HydrateTemperature(1) = HydrateResult(1)
                                    For i = 0 To params.NComps
                                        HydrateCompositions(1, i) = HydrateResult(2 + i)
                                    Next
                                    HydrateIndicator(1) = CInt(HydrateResult(0))
                                ElseIf PhaseNames(iPhase) = "HYD-sH" Then
                                    If z(iWater) <= 0.0005 Then
                                        HydrateTemperature(2) = 8.8 * Math.Log(z(iWater)) + 347
                                    Else
                                        GasGravityResult = GasGravity_Hydrate_Input(params, True, 0.01, Pressure, z)
                                        HydrateTemperature(2) = GasGravityResult(0, 0)
                                    End If
                                    HydrateResult = LocateHydrateEquilibriumTemperature(params, "HYD-sH", HydrateTemperature(2), Pressure, z, BubbleTemperature)
                                    HydrateTemperature(2) = HydrateResult(1)
                                    For i = 0 To params.NComps
                                        HydrateCompositions(2, i) = HydrateResult(2 + i)
                                    Next
                                    HydrateIndicator(2) = CInt(HydrateResult(0))
                                End If
                            Next
                            ' Structures that were not solved keep 0 in HydrateTemperature, so
                            ' whenever any temperature is positive the maximum comes from a solved
                            ' structure.
                            Temperature = HydrateTemperature.Max()
                        End If
                    End If
                End If

                ReDim SelectedHydrateComposition(params.NComps)
                For iRepeat = 0 To 2
                    ' The first structure whose temperature equals the maximum is selected, so sI
                    ' wins ties over sII, and sII over sH. Its composition and aqueous indicator
                    ' are carried forward.
                    If Temperature = HydrateTemperature(0) Then
                        HydrateStructureIndex = 0
                        For i = 0 To params.NComps
                            SelectedHydrateComposition(i) = HydrateCompositions(0, i)
                        Next
                        AqueousIndicator = HydrateIndicator(0)
                    ElseIf Temperature = HydrateTemperature(1) Then
                        HydrateStructureIndex = 1
                        For i = 0 To params.NComps
                            SelectedHydrateComposition(i) = HydrateCompositions(1, i)
                        Next
                        AqueousIndicator = HydrateIndicator(1)
                    ElseIf Temperature = HydrateTemperature(2) Then
                        HydrateStructureIndex = 2
                        For i = 0 To params.NComps
                            SelectedHydrateComposition(i) = HydrateCompositions(2, i)
                        Next
                        AqueousIndicator = HydrateIndicator(2)
                    End If
                Next

                ' A non-negative indicator adds an aqueous phase to the flash; otherwise only
                ' vapour and liquid are flashed.
                If AqueousIndicator >= 0 Then
                    ReDim PhaseNames(2)
                    PhaseNames(0) = "VAP"
                    PhaseNames(1) = "LIQ"
                    PhaseNames(2) = "AQU"
                Else
                    ReDim PhaseNames(1)
                    PhaseNames(0) = "VAP"
                    PhaseNames(1) = "LIQ"
                End If

                FlashResult = FlashCalculation_StabilityMethod(params, PhaseNames, Temperature, Pressure, z, "Robust", BubbleTemperature, False)
                For i = 0 To params.NComps
                    ' The hydrate composition is written into phase slot 4 of the flash result, so
                    ' the output loop can copy it like the other phases.
                    FlashResult(4, 1, i) = SelectedHydrateComposition(i)
                Next

                Dim Temp_Res(5, params.Listed_NComps + 2) As Double
                If PhaseNames.Contains("AQU") Then
                    ' Temp_Res(0, 2) records whether an aqueous phase was included in the flash
                    ' (1) or not (−1).
                    Temp_Res(0, 2) = 1
                Else
                    Temp_Res(0, 2) = -1
                End If
                Temp_Res(0, 0) = Temperature
                Temp_Res(0, 1) = Pressure
                params.HydratesFormed = True

                Temp_Res(1, 0) = FlashResult(0, 0, 0)
                Temp_Res(2, 0) = FlashResult(1, 0, 0)
                Temp_Res(3, 0) = FlashResult(2, 0, 0)
                Temp_Res(4, 0) = FlashResult(3, 0, 0)
                ' Index of the selected structure: 0 for sI, 1 for sII, 2 for sH.
                Temp_Res(5, 0) = HydrateStructureIndex

                For la = 0 To 4
                    For cc = 0 To params.NComps
                        Dim MW As Integer = 0
                        ' Same listed-name lookup as in the other table builders.
                        Do While params.Listed_CompName(MW) <> params.CompName(cc)
                            MW += 1
                        Loop
                        If la = 0 Then
                            Temp_Res(la + 1, MW + 1) = FlashResult(0, 1, cc)
                        End If
                        If la = 1 Then
                            Temp_Res(la + 1, MW + 1) = FlashResult(1, 1, cc)
                        End If
                        If la = 2 Then
                            Temp_Res(la + 1, MW + 1) = FlashResult(2, 1, cc)
                        End If
                        If la = 3 Then
                            Temp_Res(la + 1, MW + 1) = FlashResult(3, 1, cc)
                        End If
                        If la = 4 Then
                            Temp_Res(la + 1, MW + 1) = FlashResult(4, 1, cc)
                        End If
                    Next
                Next

                Result = Temp_Res
            End If
        End If

        Return Result
    End Function
    ''' <summary>
    ''' Gas-gravity correlation for hydrate temperature: T[°F] = 13.47·ln p + 34.27·ln γ − 1.675·ln
    ''' p·ln γ − 20.35, with p in psia, returned in K using an offset of 273. Example: p = 6 894 760
    ''' Pa (1000 psia) and γ = 0.6 give 93.047 − 17.506 + 5.911 − 20.35 = 61.10 °F, or 289.17 K. A
    ''' non-positive pressure or gravity makes a logarithm invalid.
    ''' </summary>
    Public Function GasGravityMethod_FindTemperature(ByVal Pressure As Double, ByVal GasGravity As Double)
        Dim D, pPa As Double

        pPa = Pressure / 6894.76          'pressure in psia
        D = GasGravity

        'Hydrate formation temperature in Fahrenheit from pressure and gas gravity

        D = 13.47 * Math.Log(pPa) + 34.27 * Math.Log(D) - 1.675 * (Math.Log(pPa) * Math.Log(D)) - 20.35
        GasGravityMethod_FindTemperature = (D - 32) * (5 / 9) + 273

    End Function
    ''' <summary>
    ''' Inverse of the same correlation: ln p = (T[°F] − 34.27·ln γ + 20.35)/(13.47 − 1.675·ln γ),
    ''' with the result in Pa. Example: 289.15 K is 60.8 °F. With γ = 0.6 the exponent is
    ''' 98.656/14.3256 = 6.8867, so p ≈ 979 psia ≈ 6.75 MPa.
    ''' </summary>
    Public Function GasGravityMethod_FindPressure(ByVal Temperature As Double, ByVal GasGravity As Double)
        Dim T, D As Double

        T = 1.8 * (Temperature - 273.15) + 32

        D = GasGravity
        GasGravityMethod_FindPressure = Math.Exp((T - 34.27 * Math.Log(D) + 20.35) / (13.47 - 1.675 * Math.Log(D))) * 6894.76

    End Function
    ''' <summary>
    ''' Specific gravity is the mean molar mass divided by 28.97; zWF is expected to be water-free
    ''' and normalised. Example: 0.8 methane (16.04) and 0.2 ethane (30.07) give 18.85/28.97 ≈
    ''' 0.651.
    ''' </summary>
    Public Function ComputeGasGravity(ByRef params As CalculationParameters, ByVal zWF() As Double)
        Dim i As Integer
        Dim MolecularMassofAir As Double = 28.97
        Dim GasSpecificGravity As Double

        GasSpecificGravity = 0

        For i = 0 To params.NComps
            GasSpecificGravity = GasSpecificGravity + zWF(i) * params.MWi(i)
        Next

        Return GasSpecificGravity / MolecularMassofAir
    End Function

    ''' <summary>
    ''' Decides whether a named component can enter the given structure. For every structure except
    ''' sI, membership in Global_Hyd_CompName decides. sI instead uses only the fixed five-name list
    ''' below, regardless of the global list.
    ''' </summary>
    Public Function CheckComponentApplicabilityHydrateStructure(ByVal HydrateStructure As String, ByVal ComponentName As String)
        Dim SetB() As String

        Dim iComp As Integer

        If Global_Hyd_CompName.Contains(ComponentName) Then
            CheckComponentApplicabilityHydrateStructure = True
        Else
            CheckComponentApplicabilityHydrateStructure = False
        End If

        If HydrateStructure = "sI" Then

            ReDim SetB(4)

            SetB(0) = "Methane"
            SetB(1) = "Ethane"
            SetB(2) = "Carbon Dioxide"
            SetB(3) = "Hydrogen Sulfide"
            SetB(4) = "Nitrogen"
            CheckComponentApplicabilityHydrateStructure = False

            For iComp = 0 To 4
                If ComponentName = SetB(iComp) Then
                    CheckComponentApplicabilityHydrateStructure = True
                End If
            Next
        End If

    End Function
#End Region

#Region "Hydrate Properties: Langmuir Constants, Enthalpy Delta, Volume, & Fugacity"
    ''' <summary>
    ''' Kihara cell-potential integral ∫exp(−w(r)/(k·T))·r²dr, from the cage centre to the smallest
    ''' shell radius minus the core radius a, by composite Simpson's rule. LangmuirConstant
    ''' multiplies the result by 4π/(k·T). Shell radii and coordination numbers come from the
    ''' structure's shell tables. iHydrateCage selects the small or large cage, or for sH the small,
    ''' medium or large cage.
    ''' </summary>
    Public Function Integral_CompositeSimpsonsRule_wr(ByRef params As CalculationParameters, ByVal T As Double, ByVal HydrateType As String, ByVal iHydrateCage As Integer, ByVal iComp As Integer, ByVal NumberOfIntervals As Integer)
        Dim n As Integer

        Dim r As Integer, l As Integer
        '---------------------------------------------------------------------------

        n = NumberOfIntervals
        ' n is forced even and at least 2, as Simpson's rule requires: 1 becomes 2, 7 becomes 8,
        ' and 100 stays 100.
        If (n <= 1) Then n = 2
        If (IsOdd(n)) Or (n <= 1) Then n = n + 1

        Dim CageIndexMax As Integer
        Dim rm(1) As Double
        Dim ai(1) As Double
        Dim rmmin As Double = 1000000

        If HydrateType = "sI" Then
            If iHydrateCage = 0 Then
                CageIndexMax = r_shell_sI_small.Length - 1
                ReDim rm(CageIndexMax)
                ReDim ai(CageIndexMax)
                'small cage
                For i = 0 To CageIndexMax
                    rm(i) = r_shell_sI_small(i) 'Angstroms
                    rm(i) = ConvertPhysicalUnit(rm(i), Angstroms, Metres)
                    ai(i) = z_shell_sI_small(i) 'Dimensionless
                Next
            ElseIf iHydrateCage = 1 Then
                CageIndexMax = r_shell_sI_large.Length - 1
                ReDim rm(CageIndexMax)
                ReDim ai(CageIndexMax)
                'large cage
                For i = 0 To CageIndexMax
                    rm(i) = r_shell_sI_large(i) 'Angstroms
                    rm(i) = ConvertPhysicalUnit(rm(i), Angstroms, Metres)
                    ai(i) = z_shell_sI_large(i) 'Dimensionless
                Next
            End If
        ElseIf HydrateType = "sII" Then
            If iHydrateCage = 0 Then
                CageIndexMax = r_shell_sII_small.Length - 1
                ReDim rm(CageIndexMax)
                ReDim ai(CageIndexMax)
                'small cage
                For i = 0 To CageIndexMax
                    rm(i) = r_shell_sII_small(i) 'Angstroms
                    rm(i) = ConvertPhysicalUnit(rm(i), Angstroms, Metres)
                    ai(i) = z_shell_sII_small(i) 'Dimensionless
                Next
            ElseIf iHydrateCage = 1 Then
                CageIndexMax = r_shell_sII_large.Length - 1
                ReDim rm(CageIndexMax)
                ReDim ai(CageIndexMax)
                'large cage
                For i = 0 To CageIndexMax
                    rm(i) = r_shell_sII_large(i) 'Angstroms
                    rm(i) = ConvertPhysicalUnit(rm(i), Angstroms, Metres)
                    ai(i) = z_shell_sII_large(i) 'Dimensionless
                Next
            End If
        ElseIf HydrateType = "sH" Then
            If iHydrateCage = 0 Then
                CageIndexMax = r_shell_sH_small.Length - 1
                ReDim rm(CageIndexMax)
                ReDim ai(CageIndexMax)
                'small cage
                For i = 0 To CageIndexMax
                    rm(i) = r_shell_sH_small(i) 'Angstroms
                    rm(i) = ConvertPhysicalUnit(rm(i), Angstroms, Metres)
                    ai(i) = z_shell_sH_small(i) 'Dimensionless
                Next
            ElseIf iHydrateCage = 1 Then
                CageIndexMax = r_shell_sH_medium.Length - 1
                ReDim rm(CageIndexMax)
                ReDim ai(CageIndexMax)
                'medium cage
                For i = 0 To CageIndexMax
                    rm(i) = r_shell_sH_medium(i) 'Angstroms
                    rm(i) = ConvertPhysicalUnit(rm(i), Angstroms, Metres)
                    ai(i) = z_shell_sH_medium(i) 'Dimensionless
                Next
            ElseIf iHydrateCage = 2 Then
                CageIndexMax = r_shell_sH_large.Length - 1
                ReDim rm(CageIndexMax)
                ReDim ai(CageIndexMax)
                'large cage
                For i = 0 To CageIndexMax
                    rm(i) = r_shell_sH_large(i) 'Angstroms
                    rm(i) = ConvertPhysicalUnit(rm(i), Angstroms, Metres)
                    ai(i) = z_shell_sH_large(i) 'Dimensionless
                Next
            End If
        End If

        'find minimum shell radius for the cage
        For i = 0 To CageIndexMax
            ' The upper limit rmmin − a is where the first δ term of the innermost shell diverges.
            ' The endpoint therefore gives an infinite or NaN value, which the finiteness check
            ' further down excludes.
            If rmmin > rm(i) Then rmmin = rm(i)
        Next

        Dim f(n) As Double
        Dim vElement(n) As Double
        Dim Integral As Double = 0
        ' Hyd_e_KP is multiplied by Boltzmann's constant to give ε. Hyd_o_KP and Hyd_a_KP are
        ' converted from Å to m, matching the radii.
        Dim epsi As Double = params.Hyd_e_KP(iComp) * BoltzmannConstant.Value
        Dim sigma As Double = ConvertPhysicalUnit(params.Hyd_o_KP(iComp), Angstroms, Metres)
        Dim a As Double = ConvertPhysicalUnit(params.Hyd_a_KP(iComp), Angstroms, Metres)
        Dim delta(11) As Double
        Dim j(n) As Double
        Dim rL As Double = 0
        Dim rmp As Double
        Dim w(n) As Double

        ' Step size in metres; a core radius at or above rmmin gives a zero or negative step.
        rmp = (rmmin - a - rL) / n

        For l = 0 To n
            vElement(l) = rL + rmp * l
            f(l) = 0

            ' r = 0 is skipped because the potential divides by r. The integrand is 0 there anyway
            ' because of the r² factor.
            If vElement(l) <> 0 Then
                For r = 0 To CageIndexMax
                    delta(4) = Hydrate_Delta(4, vElement(l), rm(r), a)
                    delta(5) = Hydrate_Delta(5, vElement(l), rm(r), a)
                    delta(10) = Hydrate_Delta(10, vElement(l), rm(r), a)
                    delta(11) = Hydrate_Delta(11, vElement(l), rm(r), a)
                    ' Spherically averaged Kihara potential summed over shells:
                    ' 2·z·ε·[σ¹²/(R¹¹·r)·(δ10 + a/R·δ11) − σ⁶/(R⁵·r)·(δ4 + a/R·δ5)], with each δN
                    ' from Hydrate_Delta.
                    f(l) += 2 * ai(r) * epsi * ((sigma ^ 12) / ((rm(r) ^ 11) * vElement(l)) * (delta(10) + (a / rm(r)) * delta(11)) - _
                                (sigma ^ 6) / ((rm(r) ^ 5) * vElement(l)) * (delta(4) + (a / rm(r)) * delta(5)))
                Next

            End If
            w(l) = -f(l) / (BoltzmannConstant.Value * T)
            j(l) = Math.Exp(w(l)) * vElement(l) ^ 2
            ' Non-finite points add nothing, so they cannot corrupt the sum.
            If Double.IsInfinity(j(l)) Or Double.IsNaN(j(l)) Then
                Integral = Integral
            Else
                ' Simpson weights are 1, 4, 2, 4, …, 2, 4, 1, and the sum is scaled by h/3
                ' afterwards.
                If (l = 0 Or l = n) Then
                    Integral += j(l) * (1)
                ElseIf IsOdd(l) Then
                    Integral += j(l) * (4)
                ElseIf Not IsOdd(l) Then
                    Integral += j(l) * (2)
                End If
            End If
        Next
        Integral *= ((rmp) / (3))
        Return Integral

    End Function
    ''' <summary>
    ''' Same integrand as Integral_CompositeSimpsonsRule_wr, summed as a left Riemann sum over n
    ''' strips of width rmp. The endpoint at rmmin − a is never evaluated, so the divergent point is
    ''' never reached.
    ''' </summary>
    Public Function Integral_Robust_wr(ByRef params As CalculationParameters, ByVal T As Double, ByVal HydrateType As String, ByVal iHydrateCage As Integer, ByVal iComp As Integer, ByVal NumberOfIntervals As Integer)
        Dim n As Integer

        Dim r As Integer, l As Integer
        '---------------------------------------------------------------------------

        n = NumberOfIntervals
        If (n <= 1) Then n = 2
        If (IsOdd(n)) Or (n <= 1) Then n = n + 1

        Dim CageIndexMax As Integer
        Dim rm(1) As Double
        Dim ai(1) As Double
        Dim rmmin As Double = 1000000

        If HydrateType = "sI" Then
            If iHydrateCage = 0 Then
                CageIndexMax = r_shell_sI_small.Length - 1
                ReDim rm(CageIndexMax)
                ReDim ai(CageIndexMax)
                'small cage
                For i = 0 To CageIndexMax
                    rm(i) = r_shell_sI_small(i) 'Angstroms
                    rm(i) = ConvertPhysicalUnit(rm(i), Angstroms, Metres)
                    ai(i) = z_shell_sI_small(i) 'Dimensionless
                Next
            ElseIf iHydrateCage = 1 Then
                CageIndexMax = r_shell_sI_large.Length - 1
                ReDim rm(CageIndexMax)
                ReDim ai(CageIndexMax)
                'large cage
                For i = 0 To CageIndexMax
                    rm(i) = r_shell_sI_large(i) 'Angstroms
                    rm(i) = ConvertPhysicalUnit(rm(i), Angstroms, Metres)
                    ai(i) = z_shell_sI_large(i) 'Dimensionless
                Next
            End If
        ElseIf HydrateType = "sII" Then
            If iHydrateCage = 0 Then
                CageIndexMax = r_shell_sII_small.Length - 1
                ReDim rm(CageIndexMax)
                ReDim ai(CageIndexMax)
                'small cage
                For i = 0 To CageIndexMax
                    rm(i) = r_shell_sII_small(i) 'Angstroms
                    rm(i) = ConvertPhysicalUnit(rm(i), Angstroms, Metres)
                    ai(i) = z_shell_sII_small(i) 'Dimensionless
                Next
            ElseIf iHydrateCage = 1 Then
                CageIndexMax = r_shell_sII_large.Length - 1
                ReDim rm(CageIndexMax)
                ReDim ai(CageIndexMax)
                'large cage
                For i = 0 To CageIndexMax
                    rm(i) = r_shell_sII_large(i) 'Angstroms
                    rm(i) = ConvertPhysicalUnit(rm(i), Angstroms, Metres)
                    ai(i) = z_shell_sII_large(i) 'Dimensionless
                Next
            End If
        ElseIf HydrateType = "sH" Then
            If iHydrateCage = 0 Then
                CageIndexMax = r_shell_sH_small.Length - 1
                ReDim rm(CageIndexMax)
                ReDim ai(CageIndexMax)
                'small cage
                For i = 0 To CageIndexMax
                    rm(i) = r_shell_sH_small(i) 'Angstroms
                    rm(i) = ConvertPhysicalUnit(rm(i), Angstroms, Metres)
                    ai(i) = z_shell_sH_small(i) 'Dimensionless
                Next
            ElseIf iHydrateCage = 1 Then
                CageIndexMax = r_shell_sH_medium.Length - 1
                ReDim rm(CageIndexMax)
                ReDim ai(CageIndexMax)
                'medium cage
                For i = 0 To CageIndexMax
                    rm(i) = r_shell_sH_medium(i) 'Angstroms
                    rm(i) = ConvertPhysicalUnit(rm(i), Angstroms, Metres)
                    ai(i) = z_shell_sH_medium(i) 'Dimensionless
                Next
            ElseIf iHydrateCage = 2 Then
                CageIndexMax = r_shell_sH_large.Length - 1
                ReDim rm(CageIndexMax)
                ReDim ai(CageIndexMax)
                'large cage
                For i = 0 To CageIndexMax
                    rm(i) = r_shell_sH_large(i) 'Angstroms
                    rm(i) = ConvertPhysicalUnit(rm(i), Angstroms, Metres)
                    ai(i) = z_shell_sH_large(i) 'Dimensionless
                Next
            End If
        End If

        'find minimum shell radius for the cage
        For i = 0 To CageIndexMax
            If rmmin > rm(i) Then rmmin = rm(i)
        Next

        Dim f(n) As Double
        Dim vElement(n) As Double
        Dim Integral As Double = 0
        Dim epsi As Double = params.Hyd_e_KP(iComp) * BoltzmannConstant.Value
        Dim sigma As Double = ConvertPhysicalUnit(params.Hyd_o_KP(iComp), Angstroms, Metres)
        Dim a As Double = ConvertPhysicalUnit(params.Hyd_a_KP(iComp), Angstroms, Metres)
        Dim delta(11) As Double
        Dim j(n) As Double
        Dim rL As Double = 0
        Dim rmp As Double = (rmmin - a - rL) / n
        Dim w(n) As Double

        ' l runs only to n − 1, which omits the upper end.
        For l = 0 To n - 1
            vElement(l) = rL + rmp * l
            f(l) = 0

            If vElement(l) <> 0 Then
                For r = 0 To CageIndexMax
                    delta(4) = Hydrate_Delta(4, vElement(l), rm(r), a)
                    delta(5) = Hydrate_Delta(5, vElement(l), rm(r), a)
                    delta(10) = Hydrate_Delta(10, vElement(l), rm(r), a)
                    delta(11) = Hydrate_Delta(11, vElement(l), rm(r), a)
                    f(l) += 2 * ai(r) * epsi * ((sigma ^ 12) / ((rm(r) ^ 11) * vElement(l)) * (delta(10) + (a / rm(r)) * delta(11)) - _
                                (sigma ^ 6) / ((rm(r) ^ 5) * vElement(l)) * (delta(4) + (a / rm(r)) * delta(5)))
                Next

            End If
            w(l) = -f(l) / (BoltzmannConstant.Value * T)
            j(l) = Math.Exp(w(l)) * vElement(l) ^ 2
            If Double.IsInfinity(j(l)) Or Double.IsNaN(j(l)) Then
                Integral = Integral
            Else
                Integral += j(l) * rmp
            End If

        Next
        Return Integral

    End Function
    ''' <summary>
    ''' Kihara shell term δN = (1/N)·[(1 − r/R − a/R)^(−N) − (1 + r/R − a/R)^(−N)]. At r = 0 the two
    ''' terms are equal and δN = 0; as r approaches R − a the first term diverges.
    ''' </summary>
    Public Function Hydrate_Delta(ByVal N As Integer, ByVal r As Double, ByVal Rm As Double, ByVal ai As Double)
        Hydrate_Delta = (1 / (N)) * ((1 - (r / Rm) - (ai / Rm)) ^ (-N) - (1 + (r / Rm) - (ai / Rm)) ^ (-N))
    End Function

    ''' <summary>
    ''' Langmuir constants C(cage, component) = 4π/(k·T)·∫exp(−w/kT)·r²dr for each hydrate guest,
    ''' using Simpson's rule with 100 intervals. sI and sII give two cage rows and sH three.
    ''' Non-guest components and water stay 0, and an unrecognised HydrateType gives a single row of
    ''' zeros.
    ''' </summary>
    Public Function LangmuirConstant(ByRef params As CalculationParameters, ByVal HydrateType As String, ByVal Temperature As Double)
        Dim T As Double = Temperature
        ' NA holds π, so the prefactor is 4π/(k·T).
        Dim NA As Double = Math.PI

        Dim nIndex As Integer = 1
        Dim iIndex As Integer = 1
        Dim jIndex As Integer = 2

        Dim nm(nIndex) As Integer
        Dim im(iIndex) As Integer
        Dim jm(jIndex) As Integer
        Dim Cage, Compo As Integer

        For n = 0 To nIndex
            nm(n) = Hyd_Nm(n)
        Next
        For i = 0 To iIndex
            im(i) = Hyd_Nm(i + (nIndex + 1))
        Next
        For j = 0 To jIndex
            jm(j) = Hyd_Nm(j + (nIndex + 1) + (iIndex + 1))
        Next

        Dim LP_sI(nIndex, params.NComps) As Object
        Dim LP_sII(iIndex, params.NComps) As Object
        Dim LP_sH(jIndex, params.NComps) As Object

        Dim type_dimension As Integer
        Dim LC(,) As Double

        If HydrateType = "HYD-sI" Then
            type_dimension = nIndex
        End If
        If HydrateType = "HYD-sII" Then
            type_dimension = iIndex
        End If
        If HydrateType = "HYD-sH" Then
            type_dimension = jIndex
        End If
        ReDim LC(type_dimension, params.NComps)

        For Cage = 0 To type_dimension
            For Compo = 0 To params.NComps
                If params.HydGuest(Compo) And params.CompName(Compo) <> "Water" Then
                    If HydrateType = "HYD-sI" Then
                        'Solving the Langmuir Constant - A value used in the finding of cage occupancy
                        LP_sI(Cage, Compo) = Integral_CompositeSimpsonsRule_wr(params, T, "sI", Cage, Compo, 100)

                    End If
                    If HydrateType = "HYD-sII" Then
                        LP_sII(Cage, Compo) = Integral_CompositeSimpsonsRule_wr(params, T, "sII", Cage, Compo, 100)
                    End If
                    If HydrateType = "HYD-sH" Then
                        LP_sH(Cage, Compo) = Integral_CompositeSimpsonsRule_wr(params, T, "sH", Cage, Compo, 100)
                    End If

                    If HydrateType = "HYD-sI" Then LC(Cage, Compo) = ((4 * NA) / (BoltzmannConstant.Value * T)) * (LP_sI(Cage, Compo))
                    If HydrateType = "HYD-sII" Then LC(Cage, Compo) = ((4 * NA) / (BoltzmannConstant.Value * T)) * (LP_sII(Cage, Compo))
                    If HydrateType = "HYD-sH" Then LC(Cage, Compo) = ((4 * NA) / (BoltzmannConstant.Value * T)) * (LP_sH(Cage, Compo))
                End If
            Next
        Next
        Return LC
    End Function

    ''' <summary>
    ''' Closed-form ∫(v0 − a0³)·exp(−κ·(P − Pstd) + A0·ΔT + A1·ΔT² + A2·ΔT³)dP from Pstd to P,
    ''' divided by R·T. Here a0 is the structure's reference lattice constant in metres and ΔT = T −
    ''' 298.15. At P = Pstd the two exponentials match and the result is 0; κ = 0 gives a division
    ''' by zero.
    ''' </summary>
    Public Function Integral_delta_vH_RT(ByVal T As Double, ByVal P As Double, ByVal kappa As Double, ByVal v0 As Double, ByVal HydrateType As String)
        Dim A(2) As Double
        Dim a0st As Double
        Dim Tstd As Double = 298.15      'K
        Dim Pstd As Double = 100000  'Pa
        Dim deltaT As Double
        Dim Alphak As Double

        If HydrateType = "sI" Then

            For i = 0 To 2
                A(i) = Hyd_AlphaV(0, i)
            Next
            a0st = ConvertPhysicalUnit(Hyd_a0st(0), Angstroms, Metres)

        ElseIf HydrateType = "sII" Then

            For i = 0 To 2
                A(i) = Hyd_AlphaV(1, i)
            Next
            a0st = ConvertPhysicalUnit(Hyd_a0st(1), Angstroms, Metres)

        ElseIf HydrateType = "sH" Then

            For i = 0 To 2
                A(i) = Hyd_AlphaV(2, i)
            Next
            a0st = ConvertPhysicalUnit(Hyd_a0st(2), Angstroms, Metres)

        End If
        deltaT = T - Tstd

        Alphak = kappa

        ' The second term is the antiderivative at Pstd, written with Pstd − Pstd = 0 in the
        ' exponent.
        Integral_delta_vH_RT = ((-(v0 - (a0st ^ 3)) / (Alphak)) * Math.Exp((-Alphak * (P - Pstd)) + (A(0) * deltaT) + (A(1) * deltaT ^ 2) + (A(2) * deltaT ^ 3)) - _
                          ((-(v0 - (a0st ^ 3)) / (Alphak)) * Math.Exp((-Alphak * (Pstd - Pstd)) + (A(0) * deltaT) + (A(1) * deltaT ^ 2) + (A(2) * deltaT ^ 3)))) / (GasConstant.Value * T)


    End Function

    ''' <summary>
    ''' Same closed form as Integral_delta_vH_RT, but with a0³ alone as the volume:
    ''' ∫a0³·exp(…)dP/(R·T) from Pstd to P. It is zero at P = Pstd.
    ''' </summary>
    Public Function Integral_vwB(ByVal P As Double, ByVal T As Double, ByVal k As Double, ByVal HydrateType As String)
        Dim A(2) As Double
        Dim a0st As Double, Tstd As Double, Pstd As Double
        If HydrateType = "sI" Then

            For i = 0 To 2
                A(i) = Hyd_AlphaV(0, i)
            Next
            a0st = ConvertPhysicalUnit(Hyd_a0st(0), Angstroms, Metres)

        ElseIf HydrateType = "sII" Then

            For i = 0 To 2
                A(i) = Hyd_AlphaV(1, i)
            Next
            a0st = ConvertPhysicalUnit(Hyd_a0st(1), Angstroms, Metres)

        ElseIf HydrateType = "sH" Then

            For i = 0 To 2
                A(i) = Hyd_AlphaV(2, i)
            Next
            a0st = ConvertPhysicalUnit(Hyd_a0st(2), Angstroms, Metres)

        End If

        Tstd = 298.15 'K
        Pstd = 100000  'Pa

        Dim deltaT As Double = T - Tstd
        Dim Alphak As Double = k

        Integral_vwB = ((-((a0st ^ 3) / (Alphak)) * Math.Exp((-Alphak * (P - Pstd)) + _
                        (A(0) * deltaT) + _
                        (A(1) * deltaT ^ 2) + _
                        (A(2) * deltaT ^ 3)) _
                                - _
                            (-((a0st ^ 3) / (Alphak)) * Math.Exp((-Alphak * (Pstd - Pstd)) + _
                        (A(0) * deltaT) + _
                        (A(1) * deltaT ^ 2) + _
                        (A(2) * deltaT ^ 3)))) _
                        / _
                        (GasConstant.Value * T))


    End Function
    ''' <summary>
    ''' Returns v0 scaled by the thermal-expansion polynomial in ΔT and by exp(−k·ΔP). At 298.15 K
    ''' and 100000 Pa it returns v0 unchanged.
    ''' </summary>
    Public Function Hydrate_Volume(ByVal P As Double, ByVal T As Double, ByVal k As Double, ByVal v0 As Double, ByVal HydrateType As String)
        Dim A(2) As Double
        Dim Tstd As Double
        Dim Pstd As Double

        If HydrateType = "sI" Then
            For i = 0 To 2
                A(i) = Hyd_AlphaV(0, i)
            Next
        ElseIf HydrateType = "sII" Then
            For i = 0 To 2
                A(i) = Hyd_AlphaV(1, i)
            Next
        ElseIf HydrateType = "sH" Then
            For i = 0 To 2
                A(i) = Hyd_AlphaV(2, i)
            Next
        End If

        Tstd = 298.15 'K
        Pstd = 100000 'Pa

        Dim deltaP As Double = P - Pstd
        Dim deltaT As Double = T - Tstd

        Hydrate_Volume = v0 * Math.Exp((A(0) * deltaT) + _
                                        (A(1) * deltaT ^ 2) + _
                                        (A(2) * deltaT ^ 3) - (k * deltaP))

    End Function

    ''' <summary>
    ''' Computes ∫h(T)/(R·T²)dT for water from 298.15 K to Temperature, where h(T) = h° + ∫Cp and Cp
    ''' = b0 + b1·T + b2·T² + b3·T³, each coefficient a multiple of R. Type selects the data: a
    ''' hydrate structure reads h° from Hyd_hw0B with a shared Cp set; "Ideal" uses the ideal-gas
    ''' set; any Type containing "Liquid" uses the liquid set. An unrecognised Type leaves
    ''' everything 0 and returns 0.
    ''' </summary>
    Public Function Integral_hw_EnthalpyWater(ByVal Temperature As Double, ByVal Type As String)
        ' The conversion is from Pa to Pa, so R equals GasConstant.Value.
        Dim R As Double = ConvertPhysicalUnit(GasConstant.Value, Pascals, Pascals)

        Dim hw0B As Double
        Dim Tstd As Double = 298.15 'K

        Dim b(3) As Double

        If Type = "sI" Or Type = "sII" Or Type = "sH" Then

            b(0) = 0.735409713 * R
            b(1) = 1.4180551 * R / 100
            b(2) = -1.72746 * R / 100000
            b(3) = 63.5104 * R / 1000000000.0#

            If Type = "sI" Then hw0B = Hyd_hw0B(0)
            If Type = "sII" Then hw0B = Hyd_hw0B(1)
            If Type = "sH" Then hw0B = Hyd_hw0B(2)

            'Cp/R = 8.712 + [0.125 * 10^-2]T - [0.018*10^-5]T^2 (liquid water)
        ElseIf Type.Contains("Ideal") Or Type.Contains("Liquid") Then
            ' Only the exact string "Ideal" takes this block. "Ideal Liquid" skips it and takes
            ' the liquid constants below.
            If Type = "Ideal" Then
                hw0B = -242000
                b(0) = 3.8747 * R
                b(1) = 0.0231 * R / 100
                b(2) = 0.1269 * R / 100000
                b(3) = -0.4321 * R / 1000000000.0#

            End If
            If Type.Contains("Liquid") Or Type = "Ideal Liquid" Then
                hw0B = -285830

                b(0) = 8.712 * R
                b(1) = 0.125 * R / 100
                b(2) = -0.018 * R / 100000
                b(3) = 0 * R / 1000000000.0
            End If

        End If
        Dim IntegralResult(1) As Double
        Dim Temp(1) As Double

        Temp(1) = Temperature : Temp(0) = Tstd

        Dim xx As Double
        Dim lnT As Double
        Dim c As Double

        ' Integration constant chosen so that h(298.15) = hw0B.
        c = hw0B - (b(0) * Tstd + b(1) / 2 * Tstd ^ 2 + b(2) / 3 * Tstd ^ 3 + b(3) / 4 * Tstd ^ 4)
        For j = 0 To 1
            xx = Temp(j)
            lnT = Math.Log(Math.Abs(xx))

            ' Antiderivative of h/(R·T²): b0·lnT + (b3·T³ + 2·b2·T² + 6·b1·T)/12 − c/T. Its
            ' derivative is (c + b0·T + b1·T²/2 + b2·T³/3 + b3·T⁴/4)/T². At Temperature = 298.15
            ' both bounds agree and the result is 0.
            IntegralResult(j) = 1.0# / GasConstant.Value * (b(0) * lnT + (b(3) * xx ^ 3 + 2 * b(2) * xx ^ 2 + 6 * b(1) * xx) / (12.0#) - c / xx)
        Next

        Return IntegralResult(1) - IntegralResult(0)

    End Function
    ''' <summary>
    ''' Computes ∫V dP/(R·T) for each aqueous component from 1 bar to Pressure. Water delegates to
    ''' Integral_WaterLiquidVolume. Each solute uses a partial-molar-volume form built from four
    ''' IdealVolumeConstant_v terms, the constants 228 and 2600, and a term
    ''' BornCoefficient_w·(1/q(P) − 1/q(1)). Here q is the pressure–temperature polynomial built
    ''' from MCI.
    ''' </summary>
    Public Function Integral_Volume_Aqueous(ByRef params As CalculationParameters, ByVal Temperature As Double, ByVal Pressure As Double)
        Dim i As Integer, j As Integer
        Dim T As Double = Temperature
        Dim PressureValue As Double
        Dim zL As Double = 1
        Dim P(1) As Double

        ' The upper limit is in bar; the lower limit is 1 bar.
        P(1) = ConvertPhysicalUnit(Pressure, Pascals, Bars) : P(0) = zL

        Dim b As Double = 228
        Dim bp As Double = 2600

        Dim a As Double
        Dim mNI(4) As Double
        Dim ai As Double
        Dim MCI(3, 2) As Double

        MCI(1, 0) = 243.9576
        MCI(2, 0) = 0.039037 * (+1)
        MCI(3, 0) = -0.0000101261

        MCI(1, 1) = -0.7520846
        MCI(2, 1) = -0.000212309
        MCI(3, 1) = 0.0000000604961

        MCI(1, 2) = 0.000660648
        MCI(2, 2) = 0.000000318021
        MCI(3, 2) = -0.0000000000933341

        Dim aw(params.NComps) As Double
        Dim mv(1) As Double
        Dim qw As Double

        Dim R As Double = GasConstant.Value
        Dim BooleanDetonator As Boolean = True

        For i = 0 To params.NComps
            If params.CompName(i) = "Water" Then
                PressureValue = Pressure
                aw(i) = Integral_WaterLiquidVolume(T, PressureValue)
            ElseIf (BooleanDetonator = True) Then
                ai = params.BornCoefficient_w(i)
                For j = 0 To 3
                    mNI(j + 1) = params.IdealVolumeConstant_v(i, j)
                Next
                For j = 0 To 1
                    PressureValue = P(j)
                    qw = 0
                    For s = 0 To 2
                        ' q(P, T) = Σ_s (MCI(1,s) + MCI(2,s)·P + MCI(3,s)·P²)·T^s.
                        ' Integral_Enthalpy_Aqueous uses the same table.
                        qw += (MCI(1, s) + MCI(2, s) * PressureValue + MCI(3, s) * PressureValue ^ 2) * Temperature ^ s
                    Next
                    If qw < 0 Then qw = 0
                    a = Math.Log(PressureValue + bp)
                    mv(j) = mNI(1) * PressureValue + mNI(2) * a + (mNI(3) * PressureValue + mNI(4) * a) / (T - b) + ai / qw
                Next
                aw(i) = (mv(1) - mv(0)) / (R * T)

                Dim vwL(1) As Double
                For j = 0 To 1
                    vwL(j) = 0
                    PressureValue = P(j)
                    For s = 0 To 2
                        vwL(j) += (MCI(1, s) + MCI(2, s) * PressureValue + MCI(3, s) * PressureValue ^ 2) * Temperature ^ s
                    Next
                Next


                PressureValue = P(1)
                zL = P(0)

                aw(i) = 0
                ' Value stored for the solute: (a1 + a3/(T − 228))·(P − 1) + (a2 + a4/(T −
                ' 228))·ln((2600 + P)/(2600 + 1)) + ω·(1/q(P) − 1/q(1)). At P = 1 bar every term
                ' is 0. T = 228 K gives a division by zero, and q = 0 at either limit gives an
                ' infinite term.
                aw(i) = (mNI(1) + mNI(3) / (T - b)) * (PressureValue - zL) + _
                           (mNI(2) + mNI(4) / (T - b)) * Math.Log((bp + PressureValue) / (bp + zL)) + _
                           (ai * (1 / vwL(1) - 1 / vwL(0)))
                ' Volume units go from cm³ to m³ before the division by R·T.
                aw(i) = ConvertPhysicalUnit(aw(i), CubicCentimetres, CubicMetres)

                aw(i) /= (GasConstant.Value * T) 'Estimate of L - W Volume of a Pure LIQUID substance as a function of P and T.

            End If
        Next

        Return aw

    End Function
    ''' <summary>
    ''' For water, returns the liquid enthalpy integral from Integral_hw_EnthalpyWater. For each
    ''' solute, computes ∫h(t)/(R·t²)dt from 298.15 K to Temperature by Simpson's rule. h(t) is
    ''' IdealEnthalpyConstant_Partial plus ∫Cp from PartialHeatCapacityIntegral_SimpsonsRule,
    ''' evaluated at each node. The inner integral restarts from 298.15 at every node with the same
    ''' interval count, so each solute costs about (n + 1)² integrand evaluations.
    ''' </summary>
    Public Function Integral_Enthalpy_Aqueous(ByRef params As CalculationParameters, ByVal Temperature As Double, ByVal Pressure As Double, ByVal Intervals As Integer)
        Dim n As Integer

        '---------------------------------------------------------------------------
        n = Intervals
        If (n <= 1) Then n = 2

        If (IsOdd(n)) Then n = n + 1

        Dim p As Double = Pressure
        Dim Tv(1) As Double
        Dim Tstd As Double = 298.15 'K
        Dim t As Double
        Dim Tsat As Double
        Dim bp(2) As Double
        Dim a As Double
        Dim EnthalpyIntegral(params.NComps) As Double


        Tv(1) = Temperature
        Tv(0) = Tstd
        Dim MCI(3, 2) As Double

        ' The heat-capacity polynomial coefficients depend on pressure in bar, so they are fixed
        ' once per call.
        p = ConvertPhysicalUnit(p, Pascals, Bars)

        MCI(1, 0) = 243.9576
        MCI(2, 0) = 0.039037 * (+1)
        MCI(3, 0) = -0.0000101261

        MCI(1, 1) = -0.7520846
        MCI(2, 1) = -0.000212309
        MCI(3, 1) = 0.0000000604961

        MCI(1, 2) = 0.000660648
        MCI(2, 2) = 0.000000318021
        MCI(3, 2) = -0.0000000000933341

        ' aa2, aa3 and aa4 are the T⁰, T¹ and T² coefficients of q at this pressure.
        Dim aa2 As Double = MCI(1, 0) + MCI(2, 0) * p + MCI(3, 0) * p ^ 2
        Dim aa3 As Double = MCI(1, 1) + MCI(2, 1) * p + MCI(3, 1) * p ^ 2
        Dim aa4 As Double = MCI(1, 2) + MCI(2, 2) * p + MCI(3, 2) * p ^ 2

        Dim F(n) As Double
        Dim z As Double = Tstd
        ' The step is negative when Temperature is below 298.15, which gives a signed integral. At
        ' 298.15 it is 0 and so is the result.
        Dim h As Double = (Temperature - z) / n

        Dim Tri As Double
        Dim q As Double
        Dim Re As Double
        Dim BooleanDetonator As Boolean = True

        For i = 0 To params.NComps
            If params.CompName(i) = "Water" Then
                t = Temperature
                EnthalpyIntegral(i) = Integral_hw_EnthalpyWater(t, "Ideal Liquid")
            ElseIf (BooleanDetonator = True) Then
                ' Tsat takes IdealEnthalpyConstant_Partial, the value at 298.15 to which the
                ' heat-capacity integral is added.
                Tsat = params.IdealEnthalpyConstant_Partial(i)
                a = params.BornCoefficient_w(i)
                bp(1) = params.IdealEnthalpyConstant_c(i, 0)
                bp(2) = params.IdealEnthalpyConstant_c(i, 1)

                q = 0 'Resets to Zero

                For j = 0 To n
                    t = z + h * j
                    Re = PartialHeatCapacityIntegral_SimpsonsRule(t, aa2, aa3, aa4, bp(1), bp(2), a, n)


                    Tri = Tsat + Re


                    ' The integrand is h/(R·t²). Non-finite values are dropped, then Simpson
                    ' weights 1, 4, 2, …, 4, 1 apply and the sum is scaled by h/3.
                    F(j) = Tri / (GasConstant.Value * t ^ 2)
                    If Double.IsInfinity(F(j)) Or Double.IsNaN(F(j)) Then
                        q = q
                    Else
                        If (j = 0 Or j = n) Then
                            q = q + (F(j) * (1))

                        ElseIf IsOdd(j) Then
                            q = q + (F(j) * (4))

                        ElseIf Not IsOdd(j) Then
                            q = q + (F(j) * (2))

                        End If
                    End If

                Next
                q *= (h / 3)
                EnthalpyIntegral(i) = q
            End If
        Next
        Return EnthalpyIntegral
    End Function
    ''' <summary>
    ''' Computes ∫Cp(t)dt from 298.15 K to Temperature by Simpson's rule, with Cp(t) = c1 + c2/(t −
    ''' 228)² + ω·t·C0p(t). C0p is built from Re = a0 + a1·t + a2·t² and its derivatives. The result
    ''' is 0 at 298.15; at t = 228 K the middle term is infinite and that node is skipped.
    ''' </summary>
    Public Function PartialHeatCapacityIntegral_SimpsonsRule(ByVal Temperature As Double, ByVal a0 As Double, ByVal a1 As Double, ByVal a2 As Double, ByVal c1 As Double, ByVal c2 As Double, ByVal wi As Double, ByVal Intervals As Integer)
        Dim n As Integer
        '---------------------------------------------------------------------------
        n = Intervals
        If (n <= 1) Then n = 2

        If (IsOdd(n)) Then n = n + 1

        Dim T1(1) As Double
        Dim Tstd As Double = 298.15 'K
        Dim t As Double
        Dim Tg As Double = 228

        T1(1) = Temperature
        T1(0) = Tstd

        'from 298.15 K to T

        Dim F(n) As Double
        Dim z As Double = Tstd
        Dim h As Double = (Temperature - z) / n
        Dim q As Double = 0 'Resets to Zero
        Dim Re As Double
        Dim C0p As Double
        Dim Cu, Cv As Double

        For j = 0 To n
            t = z + h * j
            Re = a0 * t ^ 0 + a1 * t ^ 1 + a2 * t ^ 2

            ' Cu = Re′/Re, and Cv = 2·a2/Re − (Re′/Re)² is the derivative of Cu. C0p is then (Cv −
            ' Cu²)/Re.
            Cu = (2 * a2 * t + a1) / (Re)
            Cv = (2 * a2) / (Re) - ((2 * a2 * t + a1) ^ 2) / ((Re) ^ 2)

            C0p = (1 / (Re)) * (Cv - (Cu ^ 2))

            F(j) = c1 + c2 / (t - Tg) ^ 2 + wi * t * C0p
            If Double.IsInfinity(F(j)) Or Double.IsNaN(F(j)) Then
                q = q
            Else
                If (j = 0 Or j = n) Then
                    q = q + (F(j) * (1))

                ElseIf IsOdd(j) Then
                    q = q + (F(j) * (4))

                ElseIf Not IsOdd(j) Then
                    q = q + (F(j) * (2))

                End If
            End If
        Next
        q *= (h / 3)



        Return q
    End Function
#End Region
#Region "Ideal Gibbs Energy, Combined Compositions"
    ''' <summary>
    ''' Ideal-gas Gibbs energy of water at T, by the same Gibbs–Helmholtz step as the water branch
    ''' of IdealGibbsEnergy. At 298.15 K it returns exactly −228700.
    ''' </summary>
    Public Function GibbsEnergy_IdealWaterIce(ByVal T As Double)
        Dim Energy_f_IW As Double = -228700
        Dim Tstd As Double = 298.15
        Dim CpwDT As Double = Integral_hw_EnthalpyWater(T, "Ideal")
        Return ((Energy_f_IW) / (GasConstant.Value * Tstd) - CpwDT) * (GasConstant.Value * T)
    End Function
#End Region


    ''' <summary>
    ''' Langmuir cage occupancies θ(m,k) = C(m,k)·f_k/(1 + Σ_l C(m,l)·f_l) for each cage row m of
    ''' LangmuirConstant and each guest; non-guest components and water stay 0. Example: in one
    ''' cage, C·f = 3 for methane and 1 for ethane give θ = 3/5 = 0.6 and 1/5 = 0.2, leaving 0.2 of
    ''' the cages empty. An unrecognised HydrateType leaves every θ at 0.
    ''' </summary>
    Public Function HydrateFractionalOccupancy(ByRef params As CalculationParameters, ByVal HydrateType As String, ByVal LangmuirConstant(,) As Double, ByVal fugacity() As Double)
        Dim fug(params.NComps) As Object
        Dim MaxRows As Integer
        Dim FractionalOccupancy(,) As Object

        For k = 0 To params.NComps
            fug(k) = fugacity(k)
        Next

        ' The row count comes from the Langmuir array, which must therefore come from
        ' LangmuirConstant for the same HydrateType.
        MaxRows = LangmuirConstant.GetLength(0) - 1
        ReDim FractionalOccupancy(MaxRows, params.NComps)

        For m = 0 To MaxRows
            For k = 0 To params.NComps
                FractionalOccupancy(m, k) = LangmuirConstant(m, k)
            Next
        Next

        Dim nIndex As Integer = 1
        Dim iIndex As Integer = 1
        Dim jIndex As Integer = 2

        Dim nm_pointer(nIndex) As Integer
        Dim im_pointer(iIndex) As Integer
        Dim jm_pointer(jIndex) As Integer


        For n = 0 To nIndex
            nm_pointer(n) = Hyd_Nm(n)
        Next
        For i = 0 To iIndex
            im_pointer(i) = Hyd_Nm(i + (nIndex + 1))
        Next
        For j = 0 To jIndex
            jm_pointer(j) = Hyd_Nm(j + (nIndex + 1) + (iIndex + 1))
        Next

        Dim FractionalOccupancy_Cage1(MaxRows) As Double
        Dim FractionalOccupancy_Cage2(MaxRows) As Double
        Dim FractionalOccupancy_Cage3(MaxRows) As Double
        Dim SumAssembledCombination1(MaxRows) As Double
        Dim SumAssembledCombination2(MaxRows) As Double
        Dim SumAssembledCombination3(MaxRows) As Double

        For j = 0 To MaxRows
            FractionalOccupancy_Cage1(j) = 0
            SumAssembledCombination1(j) = 0
            FractionalOccupancy_Cage2(j) = 0
            SumAssembledCombination2(j) = 0
            FractionalOccupancy_Cage3(j) = 0
            SumAssembledCombination3(j) = 0

            For k = 0 To params.NComps
                If (params.HydGuest(k) And params.CompName(k) <> "Water") Then
                    ' First pass: accumulates the per-cage denominator Σ C·f over the guests.
                    If HydrateType = "HYD-sI" Then FractionalOccupancy_Cage1(j) += FractionalOccupancy(j, k) * fug(k)
                    If HydrateType = "HYD-sII" Then FractionalOccupancy_Cage2(j) += FractionalOccupancy(j, k) * fug(k)
                    If HydrateType = "HYD-sH" Then FractionalOccupancy_Cage3(j) += FractionalOccupancy(j, k) * fug(k)
                End If
            Next
        Next

        Dim ThetaArray(MaxRows, params.NComps) As Double

        For k = 0 To params.NComps
            If (params.HydGuest(k) And params.CompName(k) <> "Water") Then
                For j = 0 To MaxRows
                    If HydrateType = "HYD-sI" Then
                        ' Second pass: each guest's share of that cage.
                        ThetaArray(j, k) = (FractionalOccupancy(j, k) * fug(k)) / (1 + FractionalOccupancy_Cage1(j))
                        SumAssembledCombination1(j) += ThetaArray(j, k)
                    End If
                    If HydrateType = "HYD-sII" Then
                        ThetaArray(j, k) = (FractionalOccupancy(j, k) * fug(k)) / (1 + FractionalOccupancy_Cage2(j))
                        SumAssembledCombination2(j) += ThetaArray(j, k)
                    End If
                    If HydrateType = "HYD-sH" Then
                        ThetaArray(j, k) = (FractionalOccupancy(j, k) * fug(k)) / (1 + FractionalOccupancy_Cage3(j))
                        SumAssembledCombination3(j) += ThetaArray(j, k)
                    End If
                Next
            End If
        Next

        Return ThetaArray

    End Function
    'Function to determine component composition - after the fractional occupancy evaluation has been made, this completes the hydrate composition calculation.
    'This function ONLY needs to be called IF the params.HydGuest(i) variable is TRUE.
    Public Function HydrateComposition(ByRef params As CalculationParameters, ByVal HydrateType As String, ByVal fugacity() As Double, ByVal FractionalOccupancy(,) As Double)
        ' Hydrate mole fractions from occupancies. Guest k gets Σ_m θ(m,k)·ν_m/Nw, divided by 1 +
        ' Σ θ·ν_m/Nw taken over all cages and components; water takes the remainder. Example: a
        ' total Σθν/Nw of 0.15 gives guests 0.15/1.15 ≈ 0.130 and water ≈ 0.870. ν_m and Nw come
        ' from Hyd_Nm and Hyd_Nw for the structure.
        Dim MaxRows As Integer = FractionalOccupancy.GetLength(0) - 1
        Dim TheoreticalAssignment(MaxRows, params.NComps)

        For i = 0 To MaxRows
            For k = 0 To params.NComps
                TheoreticalAssignment(i, k) = FractionalOccupancy(i, k)
            Next
        Next

        Dim fugS(params.NComps) As Double
        For k = 0 To params.NComps
            fugS(k) = fugacity(k)
        Next

        Dim FractionalHydrateComposition(params.NComps) As Double
        Dim nIndex As Integer = 1
        Dim iIndex As Integer = 1
        Dim jIndex As Integer = 2
        Dim nm(nIndex), MW(iIndex), jm(jIndex) As Integer

        For n = 0 To nIndex
            nm(n) = Hyd_Nm(n)
        Next
        For i = 0 To iIndex
            MW(i) = Hyd_Nm(i + (nIndex + 1))
        Next
        For j = 0 To jIndex
            jm(j) = Hyd_Nm(j + (nIndex + 1) + (iIndex + 1))
        Next
        ' Cages per water molecule for each cage type. The sII and sH entries sit after the sI
        ' ones in Hyd_Nm.
        Dim Comp_sI(nIndex) As Double   'Dimensionless hydration numbers - water
        For n = 0 To nIndex
            Comp_sI(n) = Hyd_Nm(n) / Hyd_Nw(0)
        Next
        Dim Comp_sII(iIndex) As Double  'Dimensionless hydration numbers - water
        For i = 0 To iIndex
            Comp_sII(i) = Hyd_Nm(i + (nIndex + 1)) / Hyd_Nw(1)
        Next
        Dim Comp_sH(jIndex) As Double
        For j = 0 To jIndex
            Comp_sH(j) = Hyd_Nm(j + (nIndex + 1) + (iIndex + 1)) / Hyd_Nw(2)
        Next
        Dim FractionalOccupancy_sI(params.NComps) As Double
        Dim FractionalOccupancy_sII(params.NComps) As Double
        Dim FractionalOccupancy_sH(params.NComps) As Double
        Dim FinalFractionalOccupancy_Cage1 As Double
        Dim FinalFractionalOccupancy_Cage2 As Double
        Dim FinalFractionalOccupancy_Cage3 As Double
        Dim Summation As Double

        If HydrateType = "HYD-sI" Or HydrateType = "HYD-sII" Or HydrateType = "HYD-sH" Then
            If HydrateType = "HYD-sI" Then
                FinalFractionalOccupancy_Cage1 = 0
                For m = 0 To nIndex
                    For k = 0 To params.NComps
                        FinalFractionalOccupancy_Cage1 += TheoreticalAssignment(m, k) * Comp_sI(m)
                    Next
                Next
            ElseIf HydrateType = "HYD-sII" Then
                FinalFractionalOccupancy_Cage2 = 0
                For m = 0 To iIndex
                    For k = 0 To params.NComps
                        FinalFractionalOccupancy_Cage2 += TheoreticalAssignment(m, k) * Comp_sII(m)
                    Next
                Next
            ElseIf HydrateType = "HYD-sH" Then
                FinalFractionalOccupancy_Cage3 = 0
                For m = 0 To jIndex
                    For k = 0 To params.NComps
                        FinalFractionalOccupancy_Cage3 += TheoreticalAssignment(m, k) * Comp_sH(m)
                    Next
                Next
            End If
        End If

        If HydrateType = "HYD-sI" Or HydrateType = "HYD-sII" Or HydrateType = "HYD-sH" Then

            For k = 0 To params.NComps
                If HydrateType = "HYD-sI" Then
                    If params.HydGuest(k) Then
                        FractionalOccupancy_sI(k) = 0
                        For m = 0 To nIndex
                            FractionalOccupancy_sI(k) += TheoreticalAssignment(m, k) * Comp_sI(m)
                        Next
                        FractionalHydrateComposition(k) = (FractionalOccupancy_sI(k)) / (1 + FinalFractionalOccupancy_Cage1)
                    End If
                ElseIf HydrateType = "HYD-sII" Then
                    If params.HydGuest(k) Then
                        FractionalOccupancy_sII(k) = 0
                        For m = 0 To iIndex
                            FractionalOccupancy_sII(k) += TheoreticalAssignment(m, k) * Comp_sII(m)
                        Next
                        FractionalHydrateComposition(k) = (FractionalOccupancy_sII(k)) / (1 + FinalFractionalOccupancy_Cage2)
                    End If
                ElseIf HydrateType = "HYD-sH" Then
                    ' For sH every component is included without the HydGuest test; zero
                    ' occupancies contribute nothing.
                    FractionalOccupancy_sH(k) = 0
                    For m = 0 To jIndex
                        FractionalOccupancy_sH(k) += TheoreticalAssignment(m, k) * Comp_sH(m)
                    Next
                    FractionalHydrateComposition(k) = (FractionalOccupancy_sH(k)) / (1 + FinalFractionalOccupancy_Cage3)
                End If
            Next

            Summation = 0

            For k = 0 To params.NComps
                If params.CompName(k) <> "Water" Then
                    Summation = Summation + FractionalHydrateComposition(k)
                End If
            Next

            For k = 0 To params.NComps
                If params.CompName(k) = "Water" Then
                    ' Water is 1 minus the guest total, so the returned fractions sum to 1
                    ' provided a component named "Water" exists.
                    FractionalHydrateComposition(k) = 1 - Summation
                End If
            Next

        End If

        Return FractionalHydrateComposition
    End Function

    ''' <summary>
    ''' Fugacity of water in the hydrate phase, in Pa: f = 100000·exp((μ_w^H − G_ideal)/(R·T)).
    ''' μ_w^H is the empty-lattice potential, plus R·T·Σ ν_m/Nw·ln(1 − Σθ_m), plus a
    ''' lattice-distortion term. Each occupied cage enlarges the lattice constant; cubing gives the
    ''' cell volume, whose excess over the reference cell scales the enthalpy and volume
    ''' corrections. PhaseType selects sI or sII; values other than the three hydrate names return
    ''' 0.
    ''' </summary>
    Public Function HydrateWaterFugacity(ByRef params As CalculationParameters, ByVal PhaseType As String, ByVal Temperature As Double, ByVal Pressure As Double, ByVal FractionalOccupancy(,) As Double, ByVal IdealGibbsEnergyWater As Double)
        Dim PhaseFugacity As Double

        'Hydrate-Water Fugacity
        'Calculates IN Pascals

        Dim T As Double = Temperature
        Dim p As Double = Pressure
        Dim w As Double

        w = IdealGibbsEnergyWater 'Ideal Gibbs Energy of Water at system (T, P)

        Dim MaxRows As Integer = FractionalOccupancy.GetLength(0) - 1
        Dim TheoreticalAssignment(MaxRows, params.NComps)
        For i = 0 To MaxRows
            For k = 0 To params.NComps
                TheoreticalAssignment(i, k) = FractionalOccupancy(i, k)
            Next
        Next

        Dim Rr As Double = 298.15 'K

        Dim nIndex As Integer = 1
        Dim iIndex As Integer = 1
        Dim jIndex As Integer = 2

        Dim nm(nIndex), im(iIndex), jm(jIndex) As Integer

        For n = 0 To nIndex
            nm(n) = Hyd_Nm(n)
        Next
        For i = 0 To iIndex
            im(i) = Hyd_Nm(i + (nIndex + 1))
        Next
        For j = 0 To jIndex
            jm(j) = Hyd_Nm(j + (nIndex + 1) + (iIndex + 1))
        Next

        Dim ai(params.NComps) As Object
        Dim Di(params.NComps) As Double

        For i = 0 To params.NComps
            ai(i) = params.Hyd_a_KP(i)
            ai(i) = ConvertPhysicalUnit(ai(i), Angstroms, Metres)
            Di(i) = params.Hyd_D(i)
            Di(i) = ConvertPhysicalUnit(Di(i), Angstroms, Metres)
        Next

        Dim drj_sI(nIndex, params.NComps) As Double, drj_sII(iIndex, params.NComps) As Double, drj_sH(jIndex, params.NComps) As Double
        For k = 0 To params.NComps
            For nn = 0 To nIndex
                ' Hyd_dr columns hold the sI cages first, then sII, then sH, matching the Hyd_Nm
                ' layout.
                drj_sI(nn, k) = params.Hyd_dr(k, nn)
                drj_sI(nn, k) = ConvertPhysicalUnit(drj_sI(nn, k), Angstroms, Metres)
            Next
            For ii = 0 To iIndex
                drj_sII(ii, k) = params.Hyd_dr(k, ii + nIndex + 1)
                drj_sII(ii, k) = ConvertPhysicalUnit(drj_sII(ii, k), Angstroms, Metres)
            Next
            For jj = 0 To jIndex
                drj_sH(jj, k) = params.Hyd_dr(k, jj + nIndex + iIndex + 2)
                drj_sH(jj, k) = ConvertPhysicalUnit(drj_sH(jj, k), Angstroms, Metres)
            Next
        Next

        Dim pstd As Double = 100000 'Pa

        'Ideal Gibbs Energy of water in the empty hydrate lattice
        Dim gw0B As Double = Hyd_gw0B(0)
        Dim gw0B1 As Double = Hyd_gw0B(1)

        Dim Alpha_sI As Double = Hyd_a(0) * 1000000.0#
        Dim Alpha_sII As Double = Hyd_a(1) * 1000000.0#
        Dim Beta_sI As Double = Hyd_b(0) * 1000000.0#
        Dim Beta_sII As Double = Hyd_b(1) * 1000000.0#

        Dim Hyd_ao1(2) As Double
        Dim Hyd_ao2(2) As Double
        Dim Hyd_ao3(2) As Double
        For i = 0 To 2
            Hyd_ao1(i) = Hyd_AlphaV(0, i)
            Hyd_ao2(i) = Hyd_AlphaV(1, i)
            Hyd_ao3(i) = Hyd_AlphaV(2, i)
        Next

        Dim Hyd_b1(params.NComps) As Double
        Dim Hyd_b2(params.NComps) As Double
        Dim Hyd_b3(params.NComps) As Double

        For k = 0 To params.NComps
            ' Per-guest compressibility factors for sI and sII come from Hyd_k scaled by 3/100000;
            ' sH uses a fixed 3.0E-12.
            Hyd_b1(k) = params.Hyd_k(k, 0) / 100000 * 3
            Hyd_b2(k) = params.Hyd_k(k, 1) / 100000 * 3
            Hyd_b3(k) = 3.0E-12
        Next

        Dim a01_sI As Double = ConvertPhysicalUnit(Hyd_a0st(0), Angstroms, Metres)
        Dim a01_sII As Double = ConvertPhysicalUnit(Hyd_a0st(1), Angstroms, Metres)

        Dim nRealNum1(nIndex) As Boolean
        Dim nRealNum2(iIndex) As Boolean
        Dim nRealNum3(jIndex) As Boolean
        For nn = 0 To nIndex
            ' Flags cages whose type label matches "5¹²". Only those cages receive the exp(D_k − Σ
            ' D·θ) factor below.
            If Hyd_sI_Type(nn) = "5¹²" Then
                nRealNum1(nn) = True
            Else
                nRealNum1(nn) = False
            End If
        Next
        For ii = 0 To iIndex
            If Hyd_sII_Type(ii) = "5¹²" Then
                nRealNum2(ii) = True
            Else
                nRealNum2(ii) = False
            End If
        Next
        For jj = 0 To jIndex
            If Hyd_sH_Type(jj) = "5¹²" Then
                nRealNum3(jj) = True
            Else
                nRealNum3(jj) = False
            End If
        Next

        Dim Etaj1(nIndex) As Double 'sI
        Dim Etaj2(iIndex) As Double 'sII
        Dim Etaj3(jIndex) As Double 'sH

        For nn = 0 To nIndex
            Etaj1(nn) = Hyd_Eta(nn)
            ' η values are divided by the structure's water count, like the ν/Nw ratios.
            Etaj1(nn) /= Hyd_Nw(0)
        Next
        For ii = 0 To iIndex
            Etaj2(ii) = Hyd_Eta(ii + nIndex + 1)
            Etaj2(ii) /= Hyd_Nw(1)
        Next
        For jj = 0 To jIndex
            Etaj3(jj) = Hyd_Eta(jj + nIndex + iIndex + 2)
            Etaj3(jj) /= Hyd_Nw(2)
        Next

        Dim nm1(nIndex) As Double 'sI
        For nn = 0 To nIndex
            nm1(nn) = Hyd_Nm(nn) / Hyd_Nw(0)
        Next
        Dim nm2(iIndex) As Double 'sII
        For ii = 0 To iIndex
            nm2(ii) = Hyd_Nm(ii + nIndex + 1) / Hyd_Nw(1)
        Next
        Dim nm3(jIndex) As Double 'sH
        For jj = 0 To jIndex
            nm3(jj) = Hyd_Nm(jj + nIndex + iIndex + 2) / Hyd_Nw(2)
        Next

        Dim LHuj1(nIndex, params.NComps) As Double 'sI
        Dim LHuj2(iIndex, params.NComps) As Double 'sII
        Dim LHoj1(nIndex) As Double 'sI
        Dim LHoj2(iIndex) As Double 'sII
        Dim Vj1(nIndex) As Double
        Dim Vj2(iIndex) As Double
        Dim ThetaSys_sI(nIndex) As Double
        Dim ThetaSys_sII(iIndex) As Double
        Dim sG2 As Double


        'sI pertinent equations
        If PhaseType = "HYD-sI" Then
            Dim LH01 As Double
            Dim Vj1_T_P As Double
            Dim gm1, dV1, dv_H0, dv_h2O As Double
            Dim dhH0, dvH0, hw0, vB, vw0 As Double
            Dim Theta_SUM, sG As Double

            LH01 = 0
            For k = 0 To params.NComps
                ' κ for the sI pressure integrals is the θ-weighted sum of guest factors over the
                ' cage row at index nIndex only. When no guest occupies that row, κ is 0 and those
                ' integrals divide by zero.
                If (params.HydGuest(k) And params.CompName(k) <> "Water") Then LH01 += Hyd_b1(k) * TheoreticalAssignment(nIndex, k)
            Next
            For nn = 0 To nIndex
                LHoj1(nn) = 0
                For k = 0 To params.NComps
                    ' θ-weighted sum of the D values in each cage; it is subtracted inside the
                    ' exponential below.
                    If (params.HydGuest(k) And params.CompName(k) <> "Water") Then LHoj1(nn) += Di(k) * TheoreticalAssignment(nn, k)
                Next
            Next

            Vj1_T_P = 0 'Total lattice expansion for a given pressure and temperature

            For nn = 0 To nIndex
                Vj1(nn) = 0
                For k = 0 To params.NComps
                    If (params.HydGuest(k) And params.CompName(k) <> "Water") Then
                        ' Effective expansion weight (1 + η)·θ/(1 + η·θ). It equals θ at θ = 0 and
                        ' θ = 1 and exceeds θ in between for positive η. Example: η = 1 and θ =
                        ' 0.5 give 1/1.5 ≈ 0.667.
                        LHuj1(nn, k) = ((1 + Etaj1(nn)) * TheoreticalAssignment(nn, k)) / (1 + Etaj1(nn) * TheoreticalAssignment(nn, k))
                        If nRealNum1(nn) Then
                            LHuj1(nn, k) *= Math.Exp(Di(k) - LHoj1(nn))
                        End If
                        Vj1(nn) += LHuj1(nn, k) * drj_sI(nn, k)
                    End If
                Next
                ' Total expansion of the lattice constant: each cage's weighted Δr times the
                ' number of such cages per cell.
                Vj1_T_P += nm(nn) * Vj1(nn)
            Next

            ' Distorted cell volume (a0 + Δa)³. dV is its excess over the reference cell a0³ and
            ' is zero when no guest expands the lattice.
            gm1 = (a01_sI + Vj1_T_P) ^ 3
            dV1 = gm1 - (a01_sI ^ 3)

            dv_H0 = Alpha_sI * dV1
            dv_h2O = Beta_sI * dV1

            dhH0 = Integral_delta_vH_RT(T, p, LH01, gm1, "sI")
            ' Distortion contribution in units of R·T: an enthalpy-like term over R·298.15, a
            ' second term scaled by (1/T − 1/298.15), and the pressure integral.
            dvH0 = dv_H0 / (GasConstant.Value * Rr) + dv_h2O / GasConstant.Value * (1 / T - 1 / Rr) + dhH0

            hw0 = Integral_hw_EnthalpyWater(T, "sI")
            ' The integral is over the cell volume a0³; per mole of water it is scaled by NA / Nw.
            vB = Integral_vwB(p, T, LH01, "sI") * GasConstant.Value / BoltzmannConstant.Value / Hyd_Nw(0)
            ' Empty-lattice water potential: R·T·(g°/(R·298.15) − ∫h/(R·T²)dT + ∫v dP/(R·T)).
            vw0 = GasConstant.Value * T * ((gw0B / (GasConstant.Value * Rr)) - hw0 + vB)

            For nn = 0 To nIndex
                ThetaSys_sI(nn) = 0
                For k = 0 To params.NComps
                    ' Occupancies of every component in the cage are summed. 1 − Σθ must stay
                    ' positive; otherwise the logarithm returns NaN or −∞.
                    ThetaSys_sI(nn) += TheoreticalAssignment(nn, k)
                Next
            Next

            Theta_SUM = 0
            For nn = 0 To nIndex
                Theta_SUM = Theta_SUM + (nm1(nn) * Math.Log(1 - ThetaSys_sI(nn)))
            Next

            ' Water's potential in the filled lattice: the empty-lattice value plus the occupancy
            ' and distortion terms, all in energy units.
            sG = vw0 + GasConstant.Value * T * (Theta_SUM) + GasConstant.Value * T * (dvH0)

            ' Reference pressure is 100000 Pa; when sG equals w the fugacity is exactly 100000 Pa.
            PhaseFugacity = pstd * Math.Exp((sG - w) / (GasConstant.Value * T))

        ElseIf PhaseType = "HYD-sII" Then
            ' sII repeats the sI sequence, using the sII lattice constant, gw0B1, Hyd_b2 and the
            ' sII cage counts.
            Dim LH02 As Double
            Dim Vj2_T_P As Double
            Dim gm2, dV2, dv_H1, dv_h2O1 As Double
            Dim dhH1, dvH1, hw1, vB2B, vw1 As Double
            Dim Theta_SUM1, sG1 As Double

            'sII pertinent equations
            LH02 = 0
            For k = 0 To params.NComps
                If (params.HydGuest(k) And params.CompName(k) <> "Water") Then LH02 += Hyd_b2(k) * TheoreticalAssignment(iIndex, k)
            Next
            For ii = 0 To iIndex
                LHoj2(ii) = 0
                For k = 0 To params.NComps
                    If (params.HydGuest(k) And params.CompName(k) <> "Water") Then LHoj2(ii) += Di(k) * TheoreticalAssignment(ii, k)
                Next
            Next

            Vj2_T_P = 0 'Total lattice expansion for a given pressure and temperature

            For ii = 0 To iIndex
                Vj2(ii) = 0
                For k = 0 To params.NComps
                    If (params.HydGuest(k) And params.CompName(k) <> "Water") Then
                        LHuj2(ii, k) = ((1 + Etaj2(ii)) * TheoreticalAssignment(ii, k)) / (1 + Etaj2(ii) * TheoreticalAssignment(ii, k))
                        If nRealNum2(ii) Then
                            LHuj2(ii, k) *= Math.Exp(Di(k) - LHoj2(ii))
                        End If
                        Vj2(ii) += LHuj2(ii, k) * drj_sII(ii, k)
                    End If
                Next
                Vj2_T_P += im(ii) * Vj2(ii)
            Next

            gm2 = (a01_sII + Vj2_T_P) ^ 3
            dV2 = gm2 - (a01_sII ^ 3)

            dv_H1 = Alpha_sII * dV2
            dv_h2O1 = Beta_sII * dV2

            dhH1 = Integral_delta_vH_RT(T, p, LH02, gm2, "sII")
            dvH1 = dv_H1 / (GasConstant.Value * Rr) + dv_h2O1 / GasConstant.Value * (1 / T - 1 / Rr) + dhH1

            hw1 = Integral_hw_EnthalpyWater(T, "sII")
            vB2B = Integral_vwB(p, T, LH02, "sII") * GasConstant.Value / BoltzmannConstant.Value / Hyd_Nw(1)
            vw1 = GasConstant.Value * T * ((gw0B1 / (GasConstant.Value * Rr)) - hw1 + vB2B)

            For ii = 0 To iIndex
                ThetaSys_sII(ii) = 0
                For k = 0 To params.NComps
                    ThetaSys_sII(ii) += TheoreticalAssignment(ii, k)
                Next
            Next

            Theta_SUM1 = 0
            For ii = 0 To iIndex
                Theta_SUM1 = Theta_SUM1 + (nm2(ii) * Math.Log(1 - ThetaSys_sII(ii)))
            Next

            sG1 = vw1 + GasConstant.Value * T * (Theta_SUM1) + GasConstant.Value * T * (dvH1)

            PhaseFugacity = pstd * Math.Exp((sG1 - w) / (GasConstant.Value * T))


        ElseIf PhaseType = "HYD-sH" Then
            'sH pertinent equations are not evaluated
            PhaseFugacity = pstd * Math.Exp((sG2 - w) / (GasConstant.Value * T))

        End If
        ' Returns a single Double in Pa.
        Return PhaseFugacity

    End Function
End Module
