Option Explicit On

Imports System.Math
Imports System.Linq

Partial Public Module SolidCalculations

#Region "Module level variables"

    'Solid liquid equilibrium models

#End Region

#Region "Density calculations"

    ''' <summary>
    ''' Calculates the density of pure solids in the mixture
    ''' </summary>
    ''' <param name="params">The calculation parameters object</param>
    ''' <param name="iComp">The components to calculate the density of</param>
    ''' <param name="T">The temperature (K)</param>
    ''' <returns>The density in SI mass units (kg/m3)</returns>
    ''' <remarks></remarks>
    Public Function PureSolidDensity(ByRef params As CalculationParameters, ByVal iComp As Integer, ByVal T As Double) As Double

        'Loop index
        Dim i As Integer

        'Solid density coefficients
        Dim SolidDensCoeff(4) As Double

        'Solid component density
        Dim SolDens As Double

        'Set the coefficients in the array from the propety arrays
        For i = 0 To 4 Step 1

            ' Copies the five coefficients of component iComp. The density is the quartic c0 +
            ' c1·T + c2·T² + c3·T³ + c4·T⁴. For example, with only c0 = 1000 and c1 = -0.1 set, T
            ' = 250 K gives 1000 - 25 = 975 kg/m3.
            SolidDensCoeff(i) = params.SolDens(iComp, i)

        Next

        'Now calculate the density from the polynomial equation
        SolDens = SolidDensCoeff(0) + SolidDensCoeff(1) * T + SolidDensCoeff(2) * T ^ 2.0 + SolidDensCoeff(3) * T ^ 3.0 + SolidDensCoeff(4) * T ^ 4.0

        'Return the answer
        PureSolidDensity = SolDens

    End Function

#End Region

#Region "Solid liquid and solid vapor equilibrium"

    ''' <summary>
    ''' Finds the solid fugacity (LHS) of the basic solid liquid equilibrium equation (solid-liquid-vapor)
    ''' </summary>
    ''' <param name="params">The calculation parameters object</param>
    ''' <param name="T">The temperature (K)</param>
    ''' <param name="P">The pressure (Pa)</param>
    ''' <param name="PressureTerm">Boolean to account for the presure</param>
    ''' <returns>Array of the solid fugacities (one for each component) as 
    ''' function Value</returns>
    ''' <remarks>Calculation is based on the general equilibrium equation
    ''' </remarks>
    ''' <example>
    ''' This example creates the solid fugacity for the solid phase ice
    ''' <code>
    ''' <![CDATA[
    ''' solfug = FindSolidFugacity(params, 245.13, 1245.58, True)
    ''' ]]>
    ''' </code>
    ''' </example>
    Public Function FindSolidFugacity(ByRef params As CalculationParameters, ByVal T As Double, _
                                      ByVal P As Double, ByVal PressureTerm As Boolean)

        'Liquid fugacity coefficients
        Dim LiquidPhiLiq() As Double

        'Liquid fugacity coefficients
        Dim LiquidFugLiq(params.NComps) As Double

        'Solid fugacities
        Dim fs(params.NComps) As Double

        'solid reference fugacities (usually the pure valuse)
        Dim SolidEqValue() As Double

        'Pure component composition
        Dim xvals1(params.NComps) As Double

        '/////////////////////////////////////////////////////////////////////////////////////////

        'Calculate the solid fugacity for all components and add it to the 
        'collection of components

        'Step 01:Get the value for the equilibrium constant of solid formation
        '        - b(i) - solid fugacity value and liquid fugacity value

        '        Note (2016-01-16):
        '        Based on the assumption that the solid is a pure component it is possible to 
        '        obtain the equlibrium quickly

        SolidEqValue = CType(SolidEquation(params, T, P, PressureTerm), Double())

        '/////////////////////////////////////////////////////////////////////////////////////////

        'Create the loop to calculate the fug coefficient of the 
        'components in the liquid phase 

        For j As Integer = 0 To params.NComps

            '/////////////////////////////////////////////////////////////////////////////////////

            'Check how far the temperature is from the melting temperature
            'If the difference excedes a limit set 

            If params.SolidTm(j) + 10.0 < T Then

                'Set the liquid fugacity to 10^100
                fs(j) = 1.0E+100

            Else

                '/////////////////////////////////////////////////////////////////////////////

                'set the composition to 100% of component j
                For k = 0 To params.NComps Step 1

                    ' This step is reached only when T is no more than 10 K above the component's
                    ' melting point. Hotter components get fs = 1e100, so their saturation
                    ' fraction fs/(phi·P) in SolidLiquidEquilibrium becomes enormous and they
                    ' never freeze. Here the pure liquid fugacity coefficient times mole fraction
                    ' 1 times P gives the pure liquid fugacity. The SolidEquation constant then
                    ' scales it into fs(j) = K(j)·phi(j)·P.
                    If j = k Then

                        xvals1(k) = 1.0

                    ElseIf j <> k Then

                        ' Other components get 1e-100 rather than zero. Every mole fraction passed
                        ' to CubicEOS therefore stays positive while the mixture is effectively
                        ' pure j.
                        xvals1(k) = 1.0E-100

                    End If

                Next

                'Now calculate the liquid fugacity at this composition
                'NB: Liquid EOS used for fugacity calculations

                'Get the Fug coefficients
                LiquidPhiLiq = CType(CubicEOS(params, EOSFlashType.PT, T, P, xvals1, EOSPhaseType.Liquid, _
                                              EOSCalculationType.EquilibriumCoefficients, params.BIP_Calculations), Double())

                'Assign the values to the module arrays
                LiquidFugLiq(j) = LiquidPhiLiq(j)

                'Convert to SI units
                fs(j) = LiquidFugLiq(j) * xvals1(j) * P

                'Solve for the equilibrium constant of formation
                'Equlibrium: Solid + Liquid <-> Solid + Liquid(j) so [K is SolidFugacity/LiquidFugacity ]
                fs(j) = SolidEqValue(j) * fs(j)

            End If

        Next

        'Now return the solid and liquid fugacities 
        '------------------------------------------
        FindSolidFugacity = fs

    End Function

    ''' <summary>
    ''' Finds the solid fugacity coefficient and creates a solid fugacity equation for the solid liquid equilibrium
    ''' when the pressure is accounted for
    ''' </summary>
    ''' <param name="params">The calculation parameters object</param>
    ''' <param name="T">The temperature (K)</param>
    ''' <param name="P">The pressure (Pa)</param>
    ''' <param name="z">The composition of the solid (mole fraction)</param>
    ''' <param name="fs">The solid fugacity determined in 'FindSolidFugacity'</param>
    ''' <returns>An array of the solid vapor fraxtion (function value) and the liquid vapor 
    ''' fraction [Sf, Lf]</returns>
    ''' <remarks></remarks>
    ''' <example></example>
    Public Function SolidLiquidEquilibrium(ByRef params As CalculationParameters, ByVal T As Double, _
                                           ByVal P As Double, ByVal z() As Double, ByVal fs() As Double)

        'Number of solid components in the mixtures
        'Used to check if there is only one (and only forms 100%
        Dim NumbOfSolidComps As Integer = 0

        'Loop index
        Dim j As Integer

        'Liquid composition in moles
        Dim xyV() As Double

        'Liquid composition in moles (updated after each equilibrium)
        Dim xyL() As Double

        'Fugacity coeficient of the solid, liquid and vapor phase
        Dim PhiSol() As Double

        'Fugacity value for the solid, liquid and vapor phase
        Dim FugSol() As Double

        'The ratio of the sum of the mixture 
        Dim W() As Double

        'Solid liquid phase fraction
        Dim Sol_Liq_Phase_Frac() As Double

        'The total phase fraction [FLiq, FVap, FSol1 and FSol2]
        Dim TotalPhaseFrac As Double

        'Boolean to set the options 
        Dim DL As Boolean

        'Integer to count the number of interations for the solid flash
        Dim cnt As Integer

        'Boolean to check if the solid formation is allowed at a specific temp
        Dim AllowedSolForm() As Boolean

        'Boolean to test if the loop is initial or has converged 
        Dim InitialLoop As Boolean

        'Highest and lowest phase fractions found after 500 iterations
        Dim e_TotalPhaseFracMax As Double
        ' These hold the highest and lowest liquid fraction seen after iteration 500. The late
        ' exit tests use them to stop a loop that no longer moves.
        Dim e_TotalPhaseFracMin As Double

        'Used to solve for the fugacity coefficient
        Dim ISA As Boolean

        ' Holds the result of the recursive pure-feed call, in the same 2 × (NComps+2) layout this
        ' function returns. Row 0 is the liquid fraction then the liquid composition; row 1 is the
        ' solid fraction then the solid amounts.
        Dim SolidLiquidPhase(,) As Double

        'Calculate the total number of components in the 
        'solidVapor Fraction 
        For j = 0 To params.NComps Step 1

            ' Counts every component with any nonzero feed fraction, including 1e-100 traces. A
            ' count of one triggers the all-or-nothing rule applied after each pass.
            If z(j) <> 0.0 Then

                NumbOfSolidComps += 1

            End If

        Next

        'Initially set the compositions to equal the overall composition
        'liquid phase is the input
        xyV = New Double(params.NComps) {}
        ' xyL starts equal to z. Each pass overwrites it first with the saturated liquid mole
        ' fractions, then with the mass-balance liquid composition.
        xyL = New Double(params.NComps) {}

        ' Index 0 holds the current liquid fraction L and index 1 the value from the previous
        ' pass. Their difference drives the convergence test.
        Sol_Liq_Phase_Frac = New Double(1) {}

        ' W(j) is moles of pure solid j per mole of feed. Each solid is a single pure component,
        ' so the total solid fraction is the sum of W.
        W = New Double(params.NComps) {}

        'Set the fugacity values
        FugSol = New Double(params.NComps) {}

        'Initial limits of the phase fraction
        e_TotalPhaseFracMax = 0.0
        ' Max starts at 0 and min at 1, so the first liquid fraction tracked after iteration 500
        ' replaces both.
        e_TotalPhaseFracMin = 1.0

        'Initially assume that the solid and vapor phases are not present
        'Ignore vapor fraction $
        For j = 0 To params.NComps Step 1

            xyL(j) = z(j)

        Next

        'Initial Liquid fraction
        Sol_Liq_Phase_Frac(0) = 1.0

        'Set the module object for the dew loop (allow everything calculations)
        '---------------------------------------------------------------------
        DL = False

        'Now start a loop to allow for integration
        'Step 01: Determine the liquid fraction
        cnt = 0
        'Initial loop = True
        InitialLoop = True

        'Initialize the Allowed abnormalities array to False
        '---------------------------------------------------
        AllowedSolForm = New Boolean(params.NComps) {}

        For j = 0 To params.NComps

            ' This is a local copy of params.SolidCanForm. The pure-feed test can bar a component
            ' for this call without changing params.
            AllowedSolForm(j) = params.SolidCanForm(j)

        Next

        'Check if there is more than one solid component
        Dim NumberOfComps As Integer = 0 'Only the solid components
        For j = 0 To params.NComps

            ' The 1e-50 threshold ignores the 1e-100 traces of a pure-component feed. In the
            ' recursive call NumberOfComps is therefore 1, so the recursion goes only one level
            ' deep.
            If z(j) > 10 ^ -50 Then

                NumberOfComps = NumberOfComps + 1

            End If

        Next

        ' Outer successive-substitution loop. Each pass recomputes liquid fugacity coefficients at
        ' the current liquid composition, derives the solid amounts, updates L and checks the exit
        ' rules; DL becomes True on any exit.
        Do While DL = False

            'Now get the algorithm to calculate the fugacity coefficient
            'Mixture fugacity coefficient (PhiMixV)
            PhiSol = CType(CubicEOS(params, EOSFlashType.PT, T, P, xyL, EOSPhaseType.Liquid, _
                                    EOSCalculationType.EquilibriumCoefficients, params.BIP_Calculations), Double())

            ISA = False
            ' The inner loop repeats only when the pure-feed test bars a component. The pass then
            ' restarts from the all-liquid state without that component.
            Do While ISA = False

                For j = 0 To params.NComps Step 1

                    ' For a component that may freeze, the liquid fugacity phi·P·x must equal the
                    ' solid fugacity fs, so x = fs/(phi·P) is its saturation mole fraction. Solid
                    ' is whatever feed exceeds x times the liquid fraction.
                    If params.SolidCanForm(j) = True And AllowedSolForm(j) = True Then

                        'Calculate the solid amount
                        xyL(j) = fs(j) / (PhiSol(j) * P)

                        'Equilibrium: S + L <-> S + L
                        FugSol(j) = PhiSol(j) * P * xyL(j)

                        'Calculate the composition of the component
                        W(j) = z(j) - xyL(j) * Sol_Liq_Phase_Frac(0)

                        ' For example, z = 0.3, saturation x = 0.1 and L = 1 give W = 0.2. With z
                        ' = 0.05 the result is negative, meaning the component stays fully
                        ' dissolved, so W is clipped to 0.
                        If W(j) < 0.0 Then

                            W(j) = 0.0

                        End If

                    ElseIf params.SolidCanForm(j) = False Or AllowedSolForm(j) = False Then

                        ' Barred components and those unable to freeze contribute no solid and
                        ' keep their current xyL.
                        W(j) = 0.0

                    End If

                Next

                'Set ISA to True
                ISA = True

                'Allow for the abnormality case (Cannot have only one solid in the mixture)
                '-------------------------------------------------------------------------
                If NumberOfComps > 1 And cnt = 0 Then

                    ' This check runs only on the first pass of a feed with more than one
                    ' component present. Each component predicted to freeze, with T above its
                    ' melting point minus 2 K, is tested alone as a pure feed of itself.
                    For j = 0 To params.NComps

                        If W(j) <> 0.0 And params.SolidCanForm(j) = True And params.SolidTm(j) - 2.0 < T Then

                            'Create the array for the point
                            Dim xvals_li() As Double
                            ' A pure-j feed with 1e-100 traces, built the same way as in
                            ' FindSolidFugacity.
                            xvals_li = New Double(params.NComps) {}

                            'Make the component 100 %
                            For k = 0 To params.NComps

                                If j = k Then

                                    xvals_li(k) = 1.0

                                End If

                                If j <> k Then

                                    xvals_li(k) = 1.0E-100

                                End If

                            Next

                            'Calculate the liquid fraction
                            SolidLiquidPhase = CType(SolidLiquidEquilibrium(params, T, P, xvals_li, fs), Double(,))

                            'If an error is detected
                            If SolidLiquidPhase(1, 0) = 0.0 Then

                                'Set the test value to false
                                ISA = False

                                ' If the pure component gives a solid fraction (1,0) of zero, it
                                ' is barred for this call and its solid fugacity is set to 1e100.
                                ' fs is an array, so that change is also seen in the caller's
                                ' array.
                                AllowedSolForm(j) = False

                                'Set the solid formation potential for the componet to 1.0E+100 
                                '--------------------------------------------------------------
                                fs(j) = 1.0E+100

                            End If

                        End If

                    Next

                    'Reset the values back to initial values and allow for completion 
                    'of the loop
                    'Put back all values [Required in a quick calculation]
                    '-----------------------------------------------------
                    If ISA = False Then

                        ' Restarts from L = 1, xyL = z and W = 0 with cnt at 0, so the pass
                        ' repeats and the pure-feed test runs again without the barred components.
                        Sol_Liq_Phase_Frac(0) = 1.0

                        cnt = 0

                        For j = 0 To params.NComps

                            xyL(j) = z(j)
                            W(j) = 0.0

                        Next

                    End If

                End If

            Loop

            'Now calculate the liquid amount
            For j = 0 To params.NComps

                ' Solid amounts below 1e-15 are treated as none, so round-off does not add solid
                ' phases to the pass-50 flash. The liquid composition here is divided by the L of
                ' the previous pass, before this pass updates it.
                If W(j) < 10 ^ -15 Then

                    W(j) = 0.0

                End If

                'Set that the liquid vapor ratio
                xyL(j) = (z(j) - W(j)) / Sol_Liq_Phase_Frac(0)

            Next

            'Normalise the vector to correct for mistakes
            'Liquid normalisation 
            Sol_Liq_Phase_Frac(0) = 1.0

            'Determine the liquid composition
            For j = 0 To params.NComps

                ' L is 1 minus the total solid, e.g. W = {0.2, 0, 0.05} gives L = 0.75. The exit
                ' test that follows accepts a change in L under 1e-10. It also accepts a change
                ' under 1e-5 when L itself is under 1e-5 after 1000 passes, or any state after
                ' 10000 passes.
                Sol_Liq_Phase_Frac(0) -= W(j)

            Next

            'Normalise (later to be normalised)
            'Normalises the equilibrium composition (non solid)
            xyL = UtilityFunctions.Normalise(xyL)

            'Set the error proportions for the model
            'Allows either a small error or a relative error to
            'be accepted as converged, this assumes power law convergence NSC
            If (Abs(Sol_Liq_Phase_Frac(0) - Sol_Liq_Phase_Frac(1)) < 10 ^ -10) Or _
               (Abs(Sol_Liq_Phase_Frac(0) - Sol_Liq_Phase_Frac(1)) < 10 ^ -5 And _
                Sol_Liq_Phase_Frac(0) < 10 ^ -5 And cnt > 1000) Or cnt > 10000 Then

                'Reached the convergence stage and all values set
                DL = True

            ElseIf cnt = 50 Then

                '(2016-01-18)
                'Changed to check if only a simple hybrid flash can resolve 
                'the problem

                'Create the output array (3 dimensional array)
                Dim Output(,,) As Double
                ' At pass 50 the current estimate seeds Flash_GibbsEnergyMinimisation. The seed is
                ' one liquid phase plus one pure solid phase per component with nonzero W, a K
                ' value per component and phase, and starting phase fractions.
                Dim KVals(,) As Double
                ' PhaseFrac(0) is the current L, and each solid phase appended gets its W as its
                ' starting amount.
                Dim PhaseFrac(1) As Double

                'Array of phase names [calculated from phases present]
                Dim PhaseNames() As String

                'Create an array for the phases [Vap, Liq, 1 solid? 2 solids?]
                ReDim PhaseNames(0)

                'Create the JJ array (initial equilibrium ratios)
                '-----------------------------------------------
                ReDim KVals(params.NComps, 0)

                PhaseFrac(0) = Sol_Liq_Phase_Frac(0)

                'Create the names array and save the results
                '--------------------------------------------
                PhaseNames(0) = "LIQ"

                ' jjn counts the solid phases added. Column 0 of KVals is the liquid and columns 1
                ' to jjn are the solids.
                Dim jjn As Integer = 0

                'Create the new KValues
                ReDim Preserve KVals(params.NComps, 0)
                For j = 0 To params.NComps

                    ' The liquid column has K = 1 for every component.
                    KVals(j, 0) = 1.0

                    If W(j) <> 0.0 Then

                        'Resize the PhaseNames array
                        ReDim Preserve PhaseNames(jjn + 1)
                        ' Each solid phase is named after its component.
                        PhaseNames(jjn + 1) = params.CompName(j)

                        'Resize the KValues
                        ReDim Preserve KVals(params.NComps, jjn + 1)
                        ' ReDim Preserve on a two-dimensional array may change only the last
                        ' dimension, so phases are added as columns. The solid K is 1/x because
                        ' the solid is pure j, with mole fraction 1 over the liquid fraction; x =
                        ' 0.1 gives K = 10.
                        KVals(j, jjn + 1) = 1.0 / xyL(j)

                        'Resize the phase fraction
                        ReDim Preserve PhaseFrac(jjn + 1)
                        PhaseFrac(jjn + 1) = W(j)

                        jjn += 1

                    End If

                Next

                For j = 0 To params.NComps

                    For i = 1 To jjn

                        If KVals(j, i) = 0.0 Then

                            ' ReDim leaves the other components' entries in a solid column at 0.
                            ' These are replaced with 1e-100 so every K stays positive.
                            KVals(j, i) = 10.0 ^ -100

                        End If

                    Next

                Next

                'Calculate the transpose
                Dim KValTrans(jjn, params.NComps) As Double

                ' Transposes to phase-by-component order, with row 0 the liquid and rows 1 to jjn
                ' the solids, for the flash call.
                For j = 0 To jjn

                    For i = 0 To params.NComps

                        KValTrans(j, i) = KVals(i, j)

                    Next

                Next

                ' Passes the feed z, the K matrix, the starting fractions and fs. The returned
                ' three-dimensional array is used only when it has more than five elements and its
                ' entry (3,0,0) is positive.
                Output = CType(Flash_GibbsEnergyMinimisation(params, "PTFlash", PhaseNames, "LIQ", T, P, z, KValTrans, Nothing, 0.0, fs, PhaseFrac), Double(,,))

                'Check if the result converged 
                If Output IsNot Nothing Then

                    If Output.Length > 5 Then

                        If Output(3, 0, 0) > 0.0 Then

                            DL = True

                            ' On acceptance the loop ends with xyL taken from Output(2,1,·) and W
                            ' from Output(3,1,·). L keeps its last substitution value, so the
                            ' returned solid fraction is 1 minus that L.
                            For j = 0 To params.NComps Step 1

                                'Get new values for composition and vector
                                xyL(j) = Output(2, 1, j)

                                'get values 
                                W(j) = Output(3, 1, j)

                            Next

                        End If

                    End If

                End If

            End If

            'Now set the fractions (for the first time where both 1 and 2 are the same)
            Sol_Liq_Phase_Frac(1) = Sol_Liq_Phase_Frac(0)

            'Create a check to test if the vapor fraction to see if it drops below a 
            'certain value
            If cnt > 1000 And Round(e_TotalPhaseFracMax, 2) = Round(Sol_Liq_Phase_Frac(0), 2) Then

                'Reached the convergence stage and all values set
                DL = True

            ElseIf Sol_Liq_Phase_Frac(0) < 10 ^ -9 Or (cnt > 1000 And e_TotalPhaseFracMax = Sol_Liq_Phase_Frac(0)) Or _
                Double.IsNaN(Sol_Liq_Phase_Frac(0)) = True Then

                ' Exits when L has fallen below 1e-9, in which case it is set to 0 as fully solid,
                ' or when L became NaN.
                DL = True

                'Set the other components to ensure mass balance
                If Sol_Liq_Phase_Frac(0) < 10 ^ -9 Then

                    Sol_Liq_Phase_Frac(0) = 0.0

                End If

                ' A NaN liquid fraction is replaced by an all-solid answer: L = 0 and W = z, with
                ' xyL also set to z.
                If Double.IsNaN(Sol_Liq_Phase_Frac(0)) Then

                    Sol_Liq_Phase_Frac(0) = 0.0

                    For j = 0 To params.NComps

                        W(j) = z(j)
                        xyL(j) = z(j)

                    Next

                End If

            ElseIf cnt > 1000 And e_TotalPhaseFracMax = Sol_Liq_Phase_Frac(0) Then

                ' Resets to the all-liquid answer: L = 1, no solid and a liquid composition equal
                ' to z.
                Sol_Liq_Phase_Frac(0) = 1.0

                For j = 0 To params.NComps

                    W(j) = 0.0
                    xyL(j) = z(j)

                Next

                DL = True

            End If

            ' From pass 501 onward the highest and lowest L seen are recorded. The exit tests
            ' compare L with the maximum, both rounded to two decimals and exactly, once past 1000
            ' passes.
            If cnt > 500 Then

                'Check if the vapor fraction is increasing or decreasing and allow the calculations 
                '----------------------------------------------------------------------------------
                If e_TotalPhaseFracMax < Sol_Liq_Phase_Frac(0) Then

                    e_TotalPhaseFracMax = Sol_Liq_Phase_Frac(0)

                End If

                If e_TotalPhaseFracMin > Sol_Liq_Phase_Frac(0) Then

                    e_TotalPhaseFracMin = Sol_Liq_Phase_Frac(0)

                End If

            End If

            'If NSC is active it is possible that a difference in the last phase fraction of zero
            'Can be used to test if there will be an error in the model for the model to tell when 
            'To exit the loop
            If InitialLoop = False AndAlso cnt > 600 AndAlso _
               (Round(Sol_Liq_Phase_Frac(0), 2) = Round(e_TotalPhaseFracMin, 2) Or _
                Round(Sol_Liq_Phase_Frac(0), 2) = Round(e_TotalPhaseFracMax, 2)) Then

            End If

            'Increase count by 1
            cnt += 1
            ' For a feed with one nonzero component, any solid makes the whole feed solid. Once
            ' the previous L is below 1, L is forced to 0 and xyL is reset to z.
            If NumbOfSolidComps = 1 And Sol_Liq_Phase_Frac(1) < 1.0 Then

                Sol_Liq_Phase_Frac(0) = 0.0

                '(2016-01-16)
                'Can set the phase amounts to zero, the phase toggles between 1 and 0
                For j = 0 To params.NComps

                    xyL(j) = z(j)

                Next

            End If

        Loop

        'Set the phase proportions for the liquid vapor fraction 
        TotalPhaseFrac = 1.0 - Sol_Liq_Phase_Frac(0)

        ' Result layout is 2 × (NComps+2). (0,0) is the liquid fraction L and (0,1+j) the liquid
        ' composition; (1,0) is the solid fraction 1 - L and (1,1+j) the solid amount W(j). The
        ' recursive pure-feed check reads (1,0).
        Dim SolLiqPh(1, params.NComps + 1) As Double

        'Set the values for the sum
        SolLiqPh(0, 0) = Sol_Liq_Phase_Frac(0)
        SolLiqPh(1, 0) = TotalPhaseFrac

        'Assign the compositions
        For j = 0 To params.NComps

            SolLiqPh(0, 1 + j) = xyL(j)
            SolLiqPh(1, 1 + j) = W(j)

        Next

        'Now return the liquid fraction with its composition 
        '----------------------------------------------------
        SolidLiquidEquilibrium = SolLiqPh

    End Function

    ''' <summary>
    ''' Finds the solid fugacity coefficient and creates a solid fugacity equation for the solid liquid equilibrium
    ''' when the pressure is ignored, if the ideal solubility is not invoked
    ''' </summary>
    ''' <param name="params">The calculation parameters object</param>
    ''' <param name="T">The temperature (K)</param>
    ''' <param name="P">The pressure (Pa)</param>
    ''' <param name="PressureTerm">Boolean to ignore the pressure effects in the solid liquid 
    ''' fugacity equation</param>
    ''' <returns>An array of objects containing the solid liquid equilibrium constant, the heat of fusion
    ''' the density ratio and the solily liquid molar volume function value</returns>
    ''' <remarks>Allows for the added of a solid solid transition</remarks>
    ''' <example>This code demonstrates how to call the function
    ''' <code>
    ''' <![CDATA[
    ''' Dim v() = CType(SolidEquation(params, 245.94, 10.0, False), Double())
    ''' ]]>
    ''' </code>
    ''' </example>
    Public Function SolidEquation(ByRef params As CalculationParameters, ByVal T As Double, _
                                  ByVal P As Double, ByVal PressureTerm As Boolean)

        '///////////////////////////////////////////////////////////////////////////////////////////////

        'Limiters:

        'No calculation pressure: reference pressure for the solid density calculations

        '///////////////////////////////////////////////////////////////////////////////////////////////

        Dim Pref As Double = 1.01325E+05

        '/////////////////////////////////////////////////////////////////////////////////

        'Square brackets

        'Solid liquid equilibrium constant value
        Dim SolidLiquidK(params.NComps) As Double

        ' Each term below is a dimensionless exponent. Their sum is ln K, and K multiplies the
        ' pure liquid fugacity in FindSolidFugacity.
        Dim MeltFunctionValue(params.NComps) As Double

        Dim SolidSolidTrfnPrimeFunctionValue(params.NComps) As Double

        Dim HeatCapFunctionValue(params.NComps) As Double

        Dim PressureFunctionValue(params.NComps) As Double

        '///////////////////////////////////////////////////////////////////////////////

        'Set the solid solid transition objects
        params.SolidSolidTransitionFactor = CType(SolidSolidTransition(params, T), Integer())

        ' Only components with T below their melting point plus 30 K get a computed K; hotter ones
        ' get 1e50. At T = Tm the melting and heat capacity terms both vanish (Tm/T - 1 = 0, ln 1
        ' = 0), so K = 1 without transition or pressure terms. With Hfus/(R·Tm) = 2, Tm = 300 and
        ' T = 250, the melting term is -2·0.2 = -0.4.
        For j As Integer = 0 To params.NComps

            'Add the part to ensure that the temperature is not solidifying
            '--------------------------------------------------------------
            If params.SolidTm(j) + 30.0 > T Then

                '////////////////////////////////////////////////////////////////////////////

                'Melting Part: Value of solid formation and melting (only relevant for a 
                'triple point

                '////////////////////////////////////////////////////////////////////////////

                MeltFunctionValue(j) = (-params.SolidHfus(j) / (GasConstant.Value * params.SolidTm(j)) * _
                                        (params.SolidTm(j) / T - 1.0))

                '////////////////////////////////////////////////////////////////////////////

                'Heat capacity part: Ignores the solid in heat capacity difference 

                HeatCapFunctionValue(j) = params.SolidCp(j) / GasConstant.Value * _
                                       ((params.SolidTm(j) / T - 1.0) + Log(T / params.SolidTm(j)))

                '//////////////////////////////////////////////////////////////////////////////

                'Solid solid transition: Only if there is a normal solid-solid transition
                '(First order in nature)

                If params.SolidSolidTransitionFactor(j) = 1 Then

                    ' The transition term uses SolidHfus_2 and SolidTm_2 in the same form as the
                    ' melting term. It is added only where SolidSolidTransition flagged T at or
                    ' below SolidTm_2. Those flags were stored in
                    ' params.SolidSolidTransitionFactor before the loop, so this call changes
                    ' params.
                    SolidSolidTrfnPrimeFunctionValue(j) = (-params.SolidHfus_2(j) / (GasConstant.Value * params.SolidTm_2(j)) * _
                                       (params.SolidTm_2(j) / T - 1.0))

                Else

                    SolidSolidTrfnPrimeFunctionValue(j) = 0.0

                End If

                If PressureTerm = True Then

                    ' The pressure correction -(P - Pref)·SolidV/(R·T) is zero at Pref = 101325 Pa
                    ' and, for positive SolidV, negative above it, which lowers K.
                    PressureFunctionValue(j) = -(P - Pref) * params.SolidV(j) / (GasConstant.Value * T)

                    SolidLiquidK(j) = Exp(MeltFunctionValue(j) + SolidSolidTrfnPrimeFunctionValue(j) + HeatCapFunctionValue(j) + PressureFunctionValue(j))

                Else

                    SolidLiquidK(j) = Exp(MeltFunctionValue(j) + SolidSolidTrfnPrimeFunctionValue(j) + HeatCapFunctionValue(j))

                End If

            Else

                'This is to prevent any possibility of solid formation
                SolidLiquidK(j) = 10.0 ^ 50

            End If

        Next

        ' Returned untyped; FindSolidFugacity casts it to Double().
        SolidEquation = SolidLiquidK

    End Function

    ''' <summary>
    ''' Function that determines which components, if any can undergo a 
    ''' solid to solid transition 
    ''' </summary>
    ''' <param name="params">The calculation parameters object</param>
    ''' <param name="T">The temperature (K)</param>
    ''' <returns>An integer array of solid solid transition objects</returns>
    ''' <remarks>0 = No solid solid transition, 1 = solid solid transition possible</remarks>
    ''' <example>This function is used as:
    ''' <code>
    ''' <![CDATA[
    ''' Dim sst = CType(SolidSolidTransition(params, 298.15), Integer())
    ''' ]]>
    ''' </code>
    ''' </example>
    Public Function SolidSolidTransition(ByRef params As CalculationParameters, ByVal T As Double)

        'Get the array to test the data 
        Dim SolidSolidTrfns(params.NComps) As Integer

        'Loop over the components 
        For j = 0 To params.NComps

            'Check if the temperature 
            If params.SolidTm_2(j) >= T Then

                'Create a solid solid transition 
                SolidSolidTrfns(j) = 1

            Else

                'Turn off the solid solid transition 
                SolidSolidTrfns(j) = 0

            End If

        Next

        ' The flag is 1 where T is at or below SolidTm_2 and 0 otherwise. For example, SolidTm_2 =
        ' 260 K gives 1 at 250 K and 0 at 270 K.
        Return SolidSolidTrfns

    End Function

#Region "Quick package routines to speed up the calculations"

    ''' <summary>
    ''' For problematic calculations in a flash, the calculation identifies when the solid 
    ''' could begin to form
    ''' </summary>
    ''' <param name="params">The calculation parameters object</param>
    ''' <param name="z">The composition of the mixture being calculated</param>
    ''' <param name="P">The pressure (Pa) of the system</param>
    ''' <param name="T_HI">The maximum temperature value (K)</param>
    ''' <param name="T_LO">The minimum temperature value (K)</param>
    ''' <returns>The temperature at which the solid forms</returns>
    ''' <remarks>The solid must be checked to see if it can form</remarks>
    ''' <example>To use: Dim TSolid = 
    ''' QuickSolidFormationFinder(params, z, P, 303.15, 200.0, 230.0)
    ''' </example>
    Public Function QuickSolidRemovalFinder_Robust(ByRef params As CalculationParameters, ByVal z() As Double, ByVal P As Double, _
                                                   ByVal T_HI As Double, ByVal T_LO As Double, ByVal TBubble As Double)

        'Loop index
        Dim j As Integer

        'Number of components in the mixture
        Dim NumberOfComps As Integer = 0

        For j = 0 To params.NComps Step 1

            If z(j) <> 0.0 Then

                NumberOfComps += 1

            End If

        Next

        'Dimension the variables
        Dim T(2), Val(2) As Double
        ' Done(j) True means Val(j) is already known and is not recomputed; the third slot holds
        ' the midpoint.
        Dim Done(2) As Boolean

        'Result output 
        Dim Results(,,) As Double

        'Create objects
        Dim xV() As Double
        Dim xL() As Double

        xV = New Double(params.NComps) {}
        xL = New Double(params.NComps) {}

        'Starting Value for T(0)
        T(0) = T_LO
        ' In the bracket, T(0) is where entry (3,0,0) from SLV_Equilibrium_Improved is zero and
        ' T(1) is where it is nonzero.
        T(1) = T_HI

        ' Both ends are marked done with assumed values, 0 at T_LO and 1 at T_HI. The end points
        ' are never flashed; only midpoints are.
        Done(0) = True
        Done(1) = True

        'Starting value
        Val(0) = 0.0
        Val(1) = 1.0

        'Iteration counter
        Dim ICTR As Integer

        Dim StopLoop As Boolean = False

        ICTR = 0

        ' Bisection: each pass flashes the midpoint and replaces the end that shares its zero or
        ' nonzero state. This keeps Val(0) = 0 and Val(1) nonzero, so the branch condition stays
        ' true throughout.
        Do While StopLoop = False

            'Step 02: First iteration, top, bottom and middle temp
            For j = 0 To 1

                If Done(j) = False Then

                    Results = CType(SLV_Equilibrium_Improved(params, T(j), P, z, TBubble, True), Double(,,))

                    Val(j) = Results(3, 0, 0)

                    'increase the iteration count
                    ICTR = ICTR + 1

                End If

            Next

            If Val(0) = 0.0 And Val(1) <> 0.0 Then

                'Go to the midpoint calculation
                'Step 03: Find the midpoint and add it to the array
                'find the diff
                T(2) = (T(0) + T(1)) / 2.0

                'Do flash calculation at the middle temperature
                Results = CType(SLV_Equilibrium_Improved(params, T(2), P, z, TBubble, True), Double(,,))

                Val(2) = Results(3, 0, 0)

                'Increase the iteration count
                ICTR = ICTR + 1

                'Else and go with the results in a bisection method

                If Val(2) <> 0.0 Then

                    'move q and minus 2
                    Val(1) = Val(2)
                    ' A nonzero value at the midpoint moves the upper end down; a zero value moves
                    ' the lower end up.
                    T(1) = T(2)

                ElseIf Val(2) = 0.0 Then

                    Val(0) = Val(2)
                    T(0) = T(2)

                End If

                Done(0) = True
                Done(1) = True

            End If

            ' Stops when the bracket is within 0.001 K. A 30 K bracket needs 15 midpoint flashes,
            ' since 30/2^15 ≈ 0.0009.
            If Abs(T(0) - T(1)) <= 0.001 Then

                StopLoop = True

            End If

        Loop

        'Now return the temperature at which a solid forms 
        '-------------------------------------------------
        Return T(0)

    End Function

    ''' <summary>
    ''' For problematic calculations in a flash, the calculation identifies when the solid 
    ''' could begin to form
    ''' </summary>
    ''' <param name="params">The calculation parameters object</param>
    ''' <param name="z">The composition of the mixture being calculated</param>
    ''' <param name="P">The pressure (Pa) of the system</param>
    ''' <param name="T_HI">The maximum temperature value (K)</param>
    ''' <param name="T_LO">The minimum temperature value (K)</param>
    ''' <returns>The temperature at which the solid forms</returns>
    ''' <remarks>The solid must be checked to see if it can form</remarks>
    ''' <example>To use: Dim TSolid = 
    ''' QuickSolidFormationFinder(params, z, P, 303.15, 200.0, 230.0)
    ''' </example>
    Public Function QuickSolidFormationFinder_Robust(ByRef params As CalculationParameters, ByVal z() As Double, ByVal P As Double, _
                                                     ByVal T_HI As Double, ByVal T_LO As Double, ByVal TBubble As Double)

        'Loop index
        Dim j As Integer

        'Number of components in the mixture
        Dim NumberOfComps As Integer = 0

        For j = 0 To params.NComps Step 1

            If z(j) <> 0.0 Then

                NumberOfComps += 1

            End If

        Next

        'Dimension the variables
        Dim T(2), Val(2) As Double
        Dim Done(2) As Boolean

        'Result output 
        Dim Results(,,) As Double

        'Create objects
        Dim xV() As Double
        Dim xL() As Double

        xV = New Double(params.NComps) {}
        xL = New Double(params.NComps) {}

        'Starting Value for T(0)
        T(0) = T_LO
        T(1) = T_HI

        ' Both ends start unevaluated; one is then given an assumed value that depends on TBubble.
        Done(0) = False
        Done(1) = False

        'Iteration counter
        Dim ICTR As Integer

        Dim StopLoop As Boolean = False

        ICTR = 0

        'Now start a loop
        'Under rare circumstances the lower temperature bubble point limit calculation
        'may not be good and so not do the Vap Sol Liq calculation, so need to consider the limit and
        'if the top temp value is going to be 0 and the bottom 1
        If params.SelectedModel_SolidEquilibrium <> SE_PureSolidFugacityNoPressure Then
        End If

        'Now define if the test value is 1 or 0
        If T_LO > TBubble Then
            ' If T_LO lies above TBubble, the lower end is taken as nonzero without a flash;
            ' otherwise the upper end is taken as zero. The other end is flashed on the first
            ' pass.
            Done(0) = True
            Val(0) = 1.0

        Else
            Done(1) = True
            Val(1) = 0.0
        End If

        ' The search wants Val(0) nonzero at T(0) and Val(1) zero at T(1). Until such a bracket
        ' exists, it steps up 2 K while the upper value is positive, or down 5 K while the lower
        ' value is zero.
        Do While StopLoop = False

            'Step 02: First iteration, top, bottom and middle temp
            For j = 0 To 1

                ' Only ends not marked done are flashed, and the value read is Results(3,0,0).
                If Done(j) = False Then

                    Results = CType(SLV_Equilibrium_Improved(params, T(j), P, z, TBubble, True), Double(,,))

                    Val(j) = Results(3, 0, 0)

                    'increase the iteration count
                    ICTR = ICTR + 1

                End If

            Next

            'Determine the vapor formation point 
            If Val(0) <> 0.0 And Val(1) = 0.0 Then

                'Go to the midpoint calculation
                'Find the midpoint temperature
                T(2) = (T(0) + T(1)) / 2.0

                'Do flash calculation at the middle temperature
                Results = CType(SLV_Equilibrium_Improved(params, T(2), P, z, TBubble, True), Double(,,))

                Val(2) = Results(3, 0, 0)

                'Increase the iteration count
                ICTR = ICTR + 1

                'Continue with the results in a bisection method
                If Val(2) = 0.0 Then

                    ' Bisection keeps Val(0) nonzero and Val(1) zero: a zero midpoint becomes the
                    ' new upper end and a nonzero midpoint the new lower end.
                    Val(1) = Val(2)
                    T(1) = T(2)

                ElseIf Val(2) <> 0.0 Then

                    Val(0) = Val(2)
                    T(0) = T(2)

                End If

                Done(0) = True
                Done(1) = True

            ElseIf Val(1) > 0.0 Then

                'Set the new low limit
                Val(0) = Val(1)
                ' When the upper end is still positive, it becomes the lower end and the new upper
                ' end, 2 K higher, is flashed next pass. For example, 200–230 becomes 230–232.
                T(0) = T(1)

                'Increase the top temperature value to see if it is possible to solidify the component
                'Set a very large top temperature
                T(1) = T(1) + 2.0

                'Set the done values to false and detect when the value 
                Done(0) = True
                Done(1) = False

            ElseIf Val(0) = 0.0 Then

                'Set the temperature (Consider temperature formula for subcooling)
                'The difference in temp is also sub cooling
                'Set the temperature difference between top and bottom
                'Not yet at the limit
                'Turn on value is not zero (0)

                Val(1) = Val(0)
                ' When the lower end is zero, the bracket slides down 5 K, e.g. 200–230 becomes
                ' 195–200 with Val(1) = 0. The Done flags are unchanged, so T(0) is flashed again
                ' only if Done(0) is still False.
                T(1) = T(0)

                'Value
                T(0) = T(0) - 5.0

            Else

                'At the bubble point, stop everything 
                StopLoop = True

                ' Reached when Val(0) is nonzero and Val(1) is negative. Collapsing the bracket
                ' makes T(0) the returned value.
                T(1) = T(0)

            End If

            ' Converged when the bracket is within 0.001 K; T(0), the end with a nonzero value, is
            ' returned.
            If Abs(T(0) - T(1)) <= 0.001 Then

                StopLoop = True

            End If

        Loop

        'Now return the temperature at which a solid forms will remove
        'the bubble point 
        '-------------------------------------------------------------
        Return T(0)

    End Function

#End Region

#End Region

End Module
