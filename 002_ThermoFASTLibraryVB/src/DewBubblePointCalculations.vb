#Region "Imports"

Imports System.Math

#End Region

#Region "General Notes"

'Index parameters used in the functions:
'VLE, LLE, SLE, SLV Indicies:  0: vapour; 1: liquid(s)

#End Region

''' <summary>
''' Module containing routines that perform phase equilibria calculations (e.g., bubble point pressure calculations)
''' </summary>
Public Module DewBubblePointCalculations

#Region "Detect Two-Phase Boundary"

    ''' <summary>
    ''' Locates the two-phase boundary temperature(s) of a fluid at a given pressure, either the low or the high temperature boundary, or both
    ''' </summary>
    ''' <returns>
    ''' If Type = "BOTH": a 2x5 matrix, one row for the low and one for the high boundary: [T, vapour Density_Sat, vapour Specific_V_Sat, liquid Density_Sat, liquid Specific_V_Sat]
    ''' If Type = "LOW" or "HIGH": a 1x5 matrix with the same columns
    ''' If OutputDensity = False, only the temperature column is returned (2x1 or 1x1 matrix)
    ''' Returns Nothing if no boundary is found in the range
    ''' </returns>
    ''' <param name="Type">Type of line to locate (can be "HIGH", "LOW" or "BOTH")</param>
    ''' <param name="SubType">"HIGH" to search from the high temperature side only</param>
    ''' <param name="OutputDensity">Indicates if specific volume and density of the  phases will be calculated (True, False) NOTE: Must be set evey time (ignore multiple states)</param>
    ''' <param name="Composition">Phase composition (molar composition) (molar basis) [0,1]</param>
    ''' <param name="Pressure">Pressure of the fluid (Pa)</param>
    ''' <param name="LowestBoundaryTemperature">Lowest temperature in region after or before critical point (K)</param>
    ''' <param name="HighestBoundaryTemperature">Highest temperature in region (K)</param>
    ''' <param name="TemperatureLocatingInterval">Temperature locating step size (K)</param>
    ''' <param name="Resolution">Maximum error tolerance in the line location (K)</param>
    Public Function LocateTwoPhaseBoundary_RobustMethod(ByRef params As CalculationData.CalculationParameters,
                                                        ByVal Type As String,
                                                        ByVal SubType As String,
                                                        ByVal OutputDensity As Boolean,
                                                        ByVal Composition As Double(),
                                                        ByVal Pressure As Double,
                                                        ByVal LowestBoundaryTemperature As Double,
                                                        ByVal HighestBoundaryTemperature As Double,
                                                        ByVal TemperatureLocatingInterval As Double,
                                                        ByVal Resolution As Double)

        'Declare Variables
        Dim LocatedBoundaryCondition As Boolean 'Indicates if boundary condition is located (True, False)
        ' Temp_VLV_Sat holds the lower and upper probe temperatures of the first scan, and
        ' Vfrac_Temp holds their vapour fractions read from VapourLiquidEquilibrium. Both are
        ' resized to three entries later, when they become bisection brackets with a midpoint.
        Dim Temp_VLV_Sat(0 To 1), Vfrac_Temp(0 To 1) As Double 'Define temperature and vapour-fraction arrays
        Dim P As Double = Pressure 'Update pressure to the local function variable 
        ' NC is the highest component index, not the component count. zi is therefore sized 0..NC
        ' and matches Composition element for element.
        Dim NC As Double = Composition.Length - 1 'Update the composition length to the local function variable
        Dim zi(0 To NC) As Double 'Define composition array
        Dim dT As Double = TemperatureLocatingInterval 'Updates the temperature locating step size entered by the user
        Dim TempRes As Double = Resolution 'Updates tolerance in the line location entered by the user
        ' The 0.001 K floor keeps both bisection loops finite. With a zero or negative Resolution
        ' the width test Abs(...) < TempRes could never pass.
        If TempRes < 0.001 Then TempRes = 0.001
        Dim Temp As Double(,)
        Dim TSat_Low, TSat_High, Tset As Double
        Dim HighTemp As Boolean
        Dim VLV_Sat(,) As Double
        Dim Liquid_Comp(), Vfrac() As Double
        Dim Specific_V_Sat, Density_Sat As Double

        'Updates the composition array
        For i As Integer = 0 To Composition.Length - 1
            ' The caller's composition is copied, so every equilibrium call below works on this
            ' local array.
            zi(i) = Composition(i)
        Next

        ' Temp is reassigned by every equilibrium call. Temp(0, 0) is the vapour fraction, row 0
        ' holds the vapour composition and row 1 the liquid composition, in columns 1 onwards.
        Temp = Nothing
        ' The caller's range limits are the starting boundary estimates. They are overwritten once
        ' the scan brackets a boundary and again when bisection refines it.
        TSat_High = HighestBoundaryTemperature
        TSat_Low = LowestBoundaryTemperature

        'Finding one Vapour-Liquid boundary
        HighTemp = False

        'Added just to avoid infinite loop with low temperature range
        LocatedBoundaryCondition = False
        ' Tset counts scan passes. While it is still zero, a hit on the first pass cannot step
        ' back by dT, because no earlier single-phase probe exists to step back to.
        Tset = 0

        'Set up an initial condition for the VLV calculation
        Temp_VLV_Sat(0) = TSat_Low
        ' The scan starts with one probe at each end of the caller's range and walks both inward.
        Temp_VLV_Sat(1) = TSat_High

        'For the first boundary.....
        While LocatedBoundaryCondition = False

            'Go from low temperature
            For i = 0 To 1
                If SubType = "HIGH" Then i = 1
                ' Both branches make the same "Check" equilibrium call at the current probe. A
                ' vapour fraction strictly between 0 and 1 marks a probe inside the two-phase
                ' region.
                If i = 1 Then
                    Temp = VapourLiquidEquilibrium(params, Temp_VLV_Sat(i), P, zi, "Check", params.BIP_Calculations)
                End If
                If i = 0 Then
                    Temp = VapourLiquidEquilibrium(params, Temp_VLV_Sat(i), P, zi, "Check", params.BIP_Calculations)
                End If
                ' Only the vapour fraction is kept from the scan; the compositions are recomputed
                ' later for the density output.
                Vfrac_Temp(i) = Temp(0, 0)

                'Check to see if the 0 point is between the high temperature and low temperature interval
                If (Vfrac_Temp(i) > 0 And Vfrac_Temp(i) < 1) And LocatedBoundaryCondition = False Then
                    ' The first two-phase probe ends the scan. If the lower probe (i = 0) hit
                    ' first, HighTemp is set True and TSat_Low steps back one interval to the last
                    ' single-phase lower probe. If the upper probe hit, TSat_Low keeps the current
                    ' lower probe, which is still single-phase.
                    LocatedBoundaryCondition = True
                    If i = 0 Then
                        HighTemp = True
                        If Tset <> 0 Then TSat_Low = Temp_VLV_Sat(0) - dT
                    Else
                        TSat_Low = Temp_VLV_Sat(0)
                    End If
                    ' Setting i to 1 makes the following Next leave the For loop. After a hit on
                    ' the lower probe, the upper probe is therefore not evaluated in this pass.
                    i = 1
                    ' On a later pass, TSat_High steps back to the last evaluated upper position,
                    ' which was still single-phase. On the first pass it stays at the caller's
                    ' highest temperature.
                    If Tset <> 0 Then TSat_High = Temp_VLV_Sat(1) + dT
                End If
            Next

            'Narrow the search range
            If LocatedBoundaryCondition = False Then
                ' Both probes move inward by dT per pass. For example, a range of 300–320 K with
                ' dT 5 evaluates 300/320, then 305/315, and then returns Nothing when the probes
                ' meet at 310/310.
                If SubType <> "HIGH" Then Temp_VLV_Sat(0) += dT
                ' The upper probe always moves down, even when SubType "HIGH" freezes the lower
                ' one. The crossing test below therefore still ends a search that finds nothing.
                Temp_VLV_Sat(1) -= dT
            End If

            'Check to see if the search is out of the range
            If Temp_VLV_Sat(0) >= Temp_VLV_Sat(1) Then Return Nothing

            ' Tset is incremented only after the crossing test. A value of zero therefore means
            ' the boundary was hit on the very first pass.
            Tset += 1
        End While

        'Locate each 2-phase boundary
        ReDim Temp_VLV_Sat(2)
        ' Index 0 and index 2 are the bracket ends and index 1 is the midpoint being tested.
        ReDim Vfrac_Temp(2)

        ' Each pass refines one boundary, the one next to the first hit first. HighTemp True
        ' refines TSat_Low, then TSat_High; HighTemp False does the reverse. When only the LOW or
        ' HIGH boundary is requested and it was refined first, the test at the loop end sets i to
        ' 1 and the second pass is skipped.
        For i = 0 To 1
            If (i = 0 And HighTemp = True) Or (i = 1 And HighTemp = False) Then
                'Find TSat_Low------------------------------------------------------------------------------------------------------------------
                Temp_VLV_Sat(0) = TSat_Low 'Takes the lowest temperature at which boundary temperater is located

                'If high temperature is the boundary--------------------------------------------------------------------------------------------
                If HighTemp = True Then
                    ' When the lower probe hit, the low boundary lies between the last
                    ' single-phase probe and one dT above it, where the probe was two-phase.
                    Temp_VLV_Sat(2) = TSat_Low + dT
                Else
                    ' Otherwise the bracket runs from the single-phase lower probe to just under
                    ' the high limit, so it spans the whole remaining scan range.
                    Temp_VLV_Sat(2) = TSat_High - TempRes
                End If
                ' The midpoint is evaluated first. The bracket ends are assumed to be single-phase
                ' below and two-phase above.
                Temp_VLV_Sat(1) = (Temp_VLV_Sat(0) + Temp_VLV_Sat(2)) / 2
                ' The flag is reused as the bisection stop condition.
                LocatedBoundaryCondition = False

                While LocatedBoundaryCondition = False
                    ' Each pass costs one equilibrium call at the current midpoint.
                    Temp = VapourLiquidEquilibrium(params, Temp_VLV_Sat(1), P, zi, "Check", params.BIP_Calculations)
                    Vfrac_Temp(1) = Temp(0, 0)
                    'We set two temperature ranges, one in which we know that the y=0 point is within the set and the other in which we know the range we are checking does not have the y=0 point

                    If (Vfrac_Temp(1) > 0) And (Vfrac_Temp(1) < 1) Then
                        ' A two-phase midpoint becomes the upper end. This keeps the rule that the
                        ' lower end is single-phase and the upper end two-phase.
                        Temp_VLV_Sat(2) = Temp_VLV_Sat(1)
                        Vfrac_Temp(2) = Vfrac_Temp(1)

                    Else
                        ' A single-phase midpoint becomes the lower end.
                        Temp_VLV_Sat(0) = Temp_VLV_Sat(1)
                        Vfrac_Temp(0) = Vfrac_Temp(1)
                    End If
                    'Once the 0 point is determined to be within the range, the range is narrowed down using bisection method
                    If Abs(Temp_VLV_Sat(2) - Temp_VLV_Sat(0)) < TempRes Then
                        ' Bisection stops once the bracket is narrower than TempRes. TSat_Low
                        ' takes the single-phase side, so it lies within TempRes below the
                        ' transition. For example, a 5 K bracket with TempRes 0.01 needs 9
                        ' halvings, because 5/512 is about 0.0098.
                        LocatedBoundaryCondition = True
                        TSat_Low = Temp_VLV_Sat(0)
                    Else
                        Temp_VLV_Sat(1) = (Temp_VLV_Sat(0) + Temp_VLV_Sat(2)) / 2
                    End If
                End While

                'If low temperature is the boundary--------------------------------------------------------------------------------------------
            ElseIf (i = 0 And HighTemp = False) Or (i = 1 And HighTemp = True) Then

                'Find TSat_High-------------------------------------------------------------------------------------------------------------------
                If HighTemp = False Then
                    ' When the upper probe hit, the high boundary lies between that probe, which
                    ' is two-phase, and TSat_High, the last single-phase upper position.
                    Temp_VLV_Sat(0) = TSat_High - dT
                Else
                    ' Otherwise the search starts just above the low boundary already found and
                    ' runs up to the high limit.
                    Temp_VLV_Sat(0) = TSat_Low + TempRes
                End If

                ' The upper end is assumed single-phase and the lower end two-phase, which mirrors
                ' the low-boundary search.
                Temp_VLV_Sat(2) = TSat_High
                Temp_VLV_Sat(1) = (Temp_VLV_Sat(0) + Temp_VLV_Sat(2)) / 2

                LocatedBoundaryCondition = False

                While LocatedBoundaryCondition = False
                    Temp = VapourLiquidEquilibrium(params, Temp_VLV_Sat(1), P, zi, "Check", params.BIP_Calculations)
                    Vfrac_Temp(1) = Temp(0, 0)
                    'We set two temperature ranges, one in which we know that the y=0 point is within the set and the other in which we know the range we are checking does not have the y=0 point

                    If (Vfrac_Temp(1) > 0) And (Vfrac_Temp(1) < 1) Then
                        ' A two-phase midpoint moves the lower end up, because the high boundary
                        ' lies above it.
                        Temp_VLV_Sat(0) = Temp_VLV_Sat(1)
                        Vfrac_Temp(0) = Temp_VLV_Sat(1)

                    Else
                        ' A single-phase midpoint becomes the upper end.
                        Temp_VLV_Sat(2) = Temp_VLV_Sat(1)
                        Vfrac_Temp(2) = Vfrac_Temp(1)
                    End If
                    'Once the 0 point is determined to be within the range, the range is narrowed down using bisection method
                    If Abs(Temp_VLV_Sat(2) - Temp_VLV_Sat(0)) < TempRes Then
                        LocatedBoundaryCondition = True
                        ' TSat_High takes the single-phase upper end, so it lies within TempRes
                        ' above the transition.
                        TSat_High = Temp_VLV_Sat(2)
                    Else
                        Temp_VLV_Sat(1) = (Temp_VLV_Sat(0) + Temp_VLV_Sat(2)) / 2
                    End If
                End While
            End If
            'If you want both boundries, take the second boundry----------------------------------------------------------------------------
            If Not Type = "BOTH" AndAlso ((HighTemp = True And Type = "LOW") Or (HighTemp = False And Type = "HIGH")) Then i = 1

        Next

        'Create the boundary array-------------------------------------------------------------------------------------------
        'Creates the liquid and vapour composition arrays
        ReDim Liquid_Comp(NC), Vfrac(NC)

        'In case the user wants both upper boundary and lower boundary data-----------------------------------------------------
        If Type = "BOTH" Then
            ' The phase properties are evaluated TempRes inside the two-phase side of each
            ' boundary. There the check call returns two phases whose compositions can feed the
            ' equation of state.
            If OutputDensity = True Then

                'Create a results array that will return the temperature and the density terms of the lower boundary data and the higher boundary data
                ReDim VLV_Sat(1, 4)

                'Store in the first index of the results array the lower boundary temperature
                VLV_Sat(0, 0) = TSat_Low
                'Find the liquid and vapour composition of the sturated fluid just after the lower boundary condition
                Temp = VapourLiquidEquilibrium(params, (TSat_Low + TempRes), P, zi, "Check", params.BIP_Calculations)

                ' Columns 1..NC+1 of rows 0 and 1 hold the vapour and liquid mole fractions,
                ' offset by one from the component index.
                For j = 0 To NC
                    Vfrac(j) = Temp(0, 1 + j) 'Vapour composition
                    Liquid_Comp(j) = Temp(1, 1 + j) 'Liquid composition
                Next

                'Calculate the density terms for the saturated vapour
                'Calculates the density of vapour with the equation of state
                Density_Sat = 1 / EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, (TSat_Low + TempRes), P, Vfrac, EquationsOfState.EOSPhaseType.Vapour, EquationsOfState.EOSCalculationType.Density, params.BIP_Calculations)
                ' Density_Sat holds the reciprocal of the CubicEOS Density result. ConvertDensity
                ' moves it from a molar to a mass basis, using the vapour composition and the
                ' component molar masses MWi, and the result is stored as Specific_V_Sat.
                Specific_V_Sat = PhysicalUnits.ConvertDensity(Density_Sat, Vfrac, params.MWi, PhysicalUnits.MolesPerCubicMetre, PhysicalUnits.KilogramsPerCubicMetre)

                'Save the vapour terms in the results array
                VLV_Sat(0, 1) = Density_Sat
                ' Row 0 is the low boundary. Columns 1 and 2 hold the vapour terms and columns 3
                ' and 4 the liquid terms.
                VLV_Sat(0, 2) = Specific_V_Sat


                'Calculate the density terms for the saturated liquid
                Density_Sat = 1 / EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, (TSat_Low + TempRes), P, Liquid_Comp, EquationsOfState.EOSPhaseType.Liquid, EquationsOfState.EOSCalculationType.Density, params.BIP_Calculations)
                ' The same conversion as for the vapour is repeated with the liquid composition,
                ' so the mass basis uses the liquid's mean molar mass.
                Specific_V_Sat = PhysicalUnits.ConvertDensity(Density_Sat, Liquid_Comp, params.MWi, PhysicalUnits.MolesPerCubicMetre, PhysicalUnits.KilogramsPerCubicMetre)

                'Save the liquid terms in the results array
                VLV_Sat(0, 3) = Density_Sat
                ' This completes row 0 with all five columns.
                VLV_Sat(0, 4) = Specific_V_Sat

                ' The high-boundary row is probed TempRes below TSat_High, so the point sits just
                ' inside the two-phase region.
                VLV_Sat(1, 0) = TSat_High
                ' A fresh equilibrium call is needed, because the compositions at the high
                ' boundary differ from those at the low boundary.
                Temp = VapourLiquidEquilibrium(params, (TSat_High - TempRes), P, zi, "Check", params.BIP_Calculations)
                For j = 0 To NC
                    Vfrac(j) = Temp(0, 1 + j)
                    Liquid_Comp(j) = Temp(1, 1 + j)
                Next
                'Refer to specific_V_Sat equation above for notes
                Density_Sat = 1 / EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, (TSat_High - TempRes), P, Vfrac, EquationsOfState.EOSPhaseType.Vapour, EquationsOfState.EOSCalculationType.Density, params.BIP_Calculations)
                ' The vapour conversion for the high boundary uses the same steps as the
                ' low-boundary row.
                Specific_V_Sat = PhysicalUnits.ConvertDensity(Density_Sat, Vfrac, params.MWi, PhysicalUnits.MolesPerCubicMetre, PhysicalUnits.KilogramsPerCubicMetre)

                VLV_Sat(1, 1) = Density_Sat
                ' Row 1 columns 1 and 2 hold the vapour terms at the high boundary.
                VLV_Sat(1, 2) = Specific_V_Sat

                'Refer to specific_V_Sat equation above for notes
                Density_Sat = 1 / EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, (TSat_High - TempRes), P, Liquid_Comp, EquationsOfState.EOSPhaseType.Liquid, EquationsOfState.EOSCalculationType.Density, params.BIP_Calculations)
                ' The liquid terms at the high boundary use the same reciprocal and conversion as
                ' above.
                Specific_V_Sat = PhysicalUnits.ConvertDensity(Density_Sat, Liquid_Comp, params.MWi, PhysicalUnits.MolesPerCubicMetre, PhysicalUnits.KilogramsPerCubicMetre)

                VLV_Sat(1, 3) = Density_Sat
                ' This completes row 1 of the 2x5 result.
                VLV_Sat(1, 4) = Specific_V_Sat
            Else
                'If not asking for density, change the dimensions of the return vapour/liquid saturation array accordingly
                ReDim VLV_Sat(1, 0)
                ' Without densities, the result is a 2x1 matrix with the low temperature in row 0
                ' and the high temperature in row 1.
                VLV_Sat(0, 0) = TSat_Low
                VLV_Sat(1, 0) = TSat_High
            End If

            'In case the user wants only one of the data (upper-bound or lower-bound)-----------------------------------------------------
        Else
            ' A single boundary produces a 1x5 row. Its probe point is offset TempRes toward the
            ' two-phase side, as in the BOTH case.
            If OutputDensity = True Then
                'Change the dimensions of the return vapour/liquid saturation array accordingly
                ReDim VLV_Sat(0, 4)

                ' If Type is neither "HIGH" nor "LOW", the freshly ReDim'd row is returned as all
                ' zeros.
                If Type = "HIGH" Then
                    ' HIGH reports the upper boundary and evaluates phase properties TempRes below
                    ' it.
                    VLV_Sat(0, 0) = TSat_High 'Store in the first index of the results array the higher boundary temperature
                    'Refer to specific_V_Sat equation above for notes
                    Temp = VapourLiquidEquilibrium(params, (TSat_High - TempRes), P, zi, "Check", params.BIP_Calculations)
                    For j = 0 To NC
                        Vfrac(j) = Temp(0, 1 + j)
                        Liquid_Comp(j) = Temp(1, 1 + j)
                    Next


                    ' The vapour density term at the high boundary is the reciprocal of the EOS
                    ' result, then converted to a mass basis.
                    Density_Sat = 1 / EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, (TSat_High - TempRes), P, Vfrac, EquationsOfState.EOSPhaseType.Vapour, EquationsOfState.EOSCalculationType.Density, params.BIP_Calculations)
                    Specific_V_Sat = PhysicalUnits.ConvertDensity(Density_Sat, Vfrac, params.MWi, PhysicalUnits.MolesPerCubicMetre, PhysicalUnits.KilogramsPerCubicMetre)

                    VLV_Sat(0, 1) = Density_Sat
                    ' Columns 1 and 2 hold the vapour terms.
                    VLV_Sat(0, 2) = Specific_V_Sat

                    'Refer to specific_V_Sat equation above for notes
                    Density_Sat = 1 / EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, (TSat_High - TempRes), P, Liquid_Comp, EquationsOfState.EOSPhaseType.Liquid, EquationsOfState.EOSCalculationType.Density, params.BIP_Calculations)
                    ' The liquid terms follow from the liquid composition returned by the same
                    ' equilibrium call.
                    Specific_V_Sat = PhysicalUnits.ConvertDensity(Density_Sat, Liquid_Comp, params.MWi, PhysicalUnits.MolesPerCubicMetre, PhysicalUnits.KilogramsPerCubicMetre)

                    VLV_Sat(0, 3) = Density_Sat
                    ' Columns 3 and 4 hold the liquid terms.
                    VLV_Sat(0, 4) = Specific_V_Sat
                ElseIf Type = "LOW" Then
                    ' LOW reports the lower boundary and evaluates phase properties TempRes above
                    ' it.
                    VLV_Sat(0, 0) = TSat_Low
                    'Refer to specific_V_Sat equation above for notes
                    Temp = VapourLiquidEquilibrium(params, (TSat_Low + TempRes), P, zi, "Check", params.BIP_Calculations)
                    For j = 0 To NC
                        Vfrac(j) = Temp(0, 1 + j)
                        Liquid_Comp(j) = Temp(1, 1 + j)
                    Next

                    'Refer to specific_V_Sat equation above for notes
                    Density_Sat = 1 / EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, (TSat_Low + TempRes), P, Vfrac, EquationsOfState.EOSPhaseType.Vapour, EquationsOfState.EOSCalculationType.Density, params.BIP_Calculations)
                    ' The vapour terms at the low boundary are computed with the same steps as in
                    ' the BOTH branch.
                    Specific_V_Sat = PhysicalUnits.ConvertDensity(Density_Sat, Vfrac, params.MWi, PhysicalUnits.MolesPerCubicMetre, PhysicalUnits.KilogramsPerCubicMetre)

                    VLV_Sat(0, 1) = Density_Sat
                    ' Columns 1 and 2 hold the vapour terms.
                    VLV_Sat(0, 2) = Specific_V_Sat

                    'Refer to specific_V_Sat equation above for notes
                    Density_Sat = 1 / EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, (TSat_Low + TempRes), P, Liquid_Comp, EquationsOfState.EOSPhaseType.Liquid, EquationsOfState.EOSCalculationType.Density, params.BIP_Calculations)
                    ' The liquid conversion uses the liquid composition at TSat_Low + TempRes.
                    Specific_V_Sat = PhysicalUnits.ConvertDensity(Density_Sat, Liquid_Comp, params.MWi, PhysicalUnits.MolesPerCubicMetre, PhysicalUnits.KilogramsPerCubicMetre)

                    VLV_Sat(0, 3) = Density_Sat
                    ' Columns 3 and 4 hold the liquid terms.
                    VLV_Sat(0, 4) = Specific_V_Sat
                End If

            Else
                'Change the dimensions of the return vapour/liquid saturation array accordingly
                ReDim VLV_Sat(0, 0)
                ' Without densities, the single cell holds the requested boundary. An unrecognised
                ' Type leaves it at zero.
                If Type = "HIGH" Then
                    VLV_Sat(0, 0) = TSat_High
                ElseIf Type = "LOW" Then
                    VLV_Sat(0, 0) = TSat_Low
                End If

            End If
        End If

        ' The Nothing result from the scan is the only early exit. Every other path reaches this
        ' Return with a matrix sized by Type and OutputDensity.
        Return VLV_Sat 'Contains the bounary conditions temperature and, possibly, the density terms

    End Function
#End Region

#Region "Bubble Dew Point Temperature"

    ''' <summary>
    ''' Estimates the bubble point temperature based on the composition and critical temperature
    ''' </summary>
    ''' <param name="z">Compositions (mol/mol) [0,1] </param>
    Public Function Parekh_EstimateBubblePointTemperature(ByRef params As CalculationData.CalculationParameters,
                                                          ByVal z() As Double)

        ' The estimate is a mole-fraction-weighted sum of critical temperatures. For example, z =
        ' (0.5, 0.5) with Tc = (300, 400) K gives 350 K, then 245 K after the 0.7 factor.
        Dim Tbmax As Double = 0

        ' The loop runs to NComps inclusive, so NComps is the highest component index and z must
        ' have NComps+1 entries.
        For i = 0 To params.NComps
            Tbmax += (z(i) * params.Tc(i))
        Next

        'Approximate at 70% of the composition-weighted critical temperature
        Tbmax *= 0.7
        ' The result is only a starting point and is refined by EstimateBubblePointTemperature
        ' before any Jacobian solve.
        Return Tbmax

    End Function

    ''' <summary>
    ''' Calculates the bubble or dew point temperature of a given composition
    ''' </summary>
    ''' <param name="params">Structure containing all the parameters required by the calculations</param>
    ''' <param name="P">The system pressure</param>
    ''' <param name="z">Overall compositions (molar basis) [0..1]</param>
    ''' <param name="Type">Type of point to find ("Bubble Point", "Dew Point" or "Both")</param>
    Public Function BubbleDewPointCalculations(ByRef params As CalculationData.CalculationParameters, ByVal P As Double, ByVal z() As Double, ByVal Type As String)

        ' Row 0 holds the bubble point and row 1 the dew point. Column 0 is the temperature and
        ' columns 1.. are the vapour composition at the bubble point or the liquid composition at
        ' the dew point.
        Dim Results(0 To 1, 0 To params.NComps + 1) As Double
        Dim Tguess2 As Double 'Dew point temperature variable
        ' The starting guess is built in two stages: the critical-temperature estimate seeds the
        ' Wilson-ratio search, which returns a temperature near where the sum of z·K equals 1.
        Dim Tguess1 As Double = Parekh_EstimateBubblePointTemperature(params, z) 'Bubble point temperature variable
        Tguess1 = EstimateBubblePointTemperature(params, Tguess1, P, z)
        ' The dew guess starts 10% above the bubble estimate, for example 300 K becomes 330 K.
        ' EstimateDewPointTemperature refines it later only if a dew point is requested.
        Tguess2 = Tguess1 * 1.1
        Dim Vals(), K() As Double 'K: Placeholder for VLE coefficients

        'Bubble Point Calculations
        If Type = "Both" Or Type = "Bubble Point" Then
            ' Vals(1) is the temperature and Vals(2..) the normalised vapour composition. Vals is
            ' Nothing when the routine returns after setting params.Kill.
            Vals = BubblePointTemperatureJacobianAlgorithm(params, P, Tguess1, z)

            ' A value of 0.5 in Vals(1) is the failure marker the Jacobian routine writes. In that
            ' case a bracketing search around the Wilson estimate replaces the result, and that
            ' search returns the same layout.
            If params.Kill = False Then
                If Vals(1) = 0.5 Then Vals = CheckEquilibriumPoint(params, z, Tguess1, P, "Find Temperature", "Liquid")
            End If

            ' On Kill the bubble temperature is reported as 0 and the flag is cleared, so the dew
            ' calculation and later callers start without it. Results row 0 then keeps zero
            ' compositions.
            If params.Kill = True Then
                Tguess1 = 0
                params.Kill = False
            Else
                ' The solved temperature replaces the estimate. It may still be the 0.5 marker if
                ' the fallback search also failed.
                Tguess1 = Vals(1)

                For i = 0 To params.NComps
                    Results(0, i + 1) = Vals(i + 2)
                Next
            End If
        End If

        'Dew Point Calculations
        If Type = "Both" Or Type = "Dew Point" Then
            ' The dew guess is refined with Wilson ratios from 1.1 times the bubble estimate.
            Tguess2 = EstimateDewPointTemperature(params, Tguess2, P, z)
            ' Wilson ratios at the refined dew guess seed the K values of the Jacobian iteration.
            K = EquilibriumCalculations.Wilson_EstimateEquilibriumCoefficients(params, P, Tguess2)

            ' The dew routine returns the temperature in Vals(1) and the normalised liquid
            ' composition in Vals(2..).
            Vals = DewPointTemperatureJacobianAlgorithm(params, P, Tguess2, z, K)
            ' The result is used as returned, including its 0.5 failure marker.
            Tguess2 = Vals(1)

            For i = 0 To params.NComps
                Results(1, i + 1) = Vals(i + 2)
            Next
        End If

        'Input values into results matrix
        Results(0, 0) = Tguess1 'Bubble point temperature
        ' For a "Dew Point" request, row 0 column 0 still holds the unsolved Wilson bubble
        ' estimate. For a "Bubble Point" request, row 1 column 0 holds 1.1 times it. Type is
        ' compared case-sensitively.
        Results(1, 0) = Tguess2 'Dew point temperature

        ' The result is a 2 x (NComps+2) matrix.
        Return Results

    End Function

    ''' <summary>
    ''' Estimates the bubble point temperature at the specified pressure based on the Wilson equilibrium ratios (estimation)
    ''' </summary>
    ''' <param name="Tguess">Temperature   (K)</param>
    ''' <param name="P">Pressure (Pa)</param>
    ''' <param name="z">Overall compositions (molar basis) [0..1]</param>
    ''' <returns>
    ''' The bubble point temperature (K)
    ''' </returns>
    Public Function EstimateBubblePointTemperature(ByRef params As CalculationData.CalculationParameters, ByVal Tguess As Double, ByVal P As Double, ByVal z() As Double)

        ' A secant (false-position) search finds the temperature where f(T) = Σ z·K − 1 crosses
        ' zero, with K taken from Wilson ratios at each trial temperature.
        Dim Ttest As Double = Tguess '(K)
        Dim Nhigh, Nlow, sumK As Double
        Dim Nhightest As Double
        Dim Ttesthigh, Ttestlow As Double
        Dim K() As Double
        Dim complete As Boolean = False

        ' A zero in Ttesthigh or Ttestlow means that bin holds no point yet. The product test
        ' further down relies on real trial temperatures being positive.
        Nhigh = 0
        Nlow = 0
        Ttesthigh = 0
        Ttestlow = 0
        While complete = False
            'Estimate the equilibrium ratio
            K = EquilibriumCalculations.Wilson_EstimateEquilibriumCoefficients(params, P, Ttest)

            'Sum the equilibrium ratios
            sumK = 0
            For i = 0 To params.NComps
                ' Components with zero fraction are skipped, so their K values never affect the
                ' sum.
                If Not z(i) = 0 Then sumK += z(i) * K(i)
            Next

            'Put the temperature into the correct high/low bin
            If sumK < 1 Then
                ' A sum below 1 means the K values are too small. The next trial is 10% hotter,
                ' and this point is kept in the Ttesthigh slot with its negative residual in
                ' Nhigh.
                Ttesthigh = Ttest
                Nhigh = sumK - 1
                Nhightest = Ttest * 1.1
            ElseIf sumK > 1 Then
                ' A sum above 1 sends the next trial 10% cooler. The point goes into the Ttestlow
                ' slot with its positive residual in Nlow.
                Ttestlow = Ttest
                Nlow = sumK - 1
                Nhightest = Ttest / 1.1
            End If

            'Check to see if minimization is obtained
            If sumK = 1 Then complete = True

            'Reset values if resolved a value in both high and low bin
            If Ttesthigh * Ttestlow > 0 Then
                ' Once both slots hold a point, the next trial is the linear zero of the residual
                ' between them. For example, Ttesthigh = 300 with −0.2 and Ttestlow = 330 with
                ' +0.4 give (0.4·300 + 0.2·330)/0.6 = 310 K.
                Nhightest = (Nlow * Ttesthigh - Nhigh * Ttestlow) / (Nlow - Nhigh)
            End If

            'Check for convergence
            If Not complete AndAlso Abs(Ttest - Nhightest) < 0.001 Then complete = True

            'In case the P is too low (1.0E-14 Pa such as the case in LLE test for SOAVE CASE 4) 
            If Not complete AndAlso Abs(sumK - 1) < 0.00001 Then complete = True

            ' The next trial becomes current even when the loop is about to end, so the returned
            ' value is the last interpolated or stepped temperature.
            Ttest = Nhightest

            ' If both residuals are equal, the interpolation divides by zero. An infinite result
            ' falls back to the caller's guess and ends the loop.
            If Double.IsInfinity(Ttest) Then
                Ttest = Tguess
                complete = True
            End If
        End While

        ' The returned temperature is only a seed; the Jacobian algorithm is responsible for
        ' accuracy.
        Return Ttest '(K)

    End Function

    ''' <summary>
    ''' Estimates the dew point temperature at the specified pressure based on the Wilson equilibrium ratios (estimation)
    ''' </summary>
    ''' <param name="Tguess">Temperature (K)</param>
    ''' <param name="P">Pressure (Pa)</param>
    ''' <param name="z">Overall compositions (molar basis) [0..1]</param>
    ''' <returns>
    ''' The dew point temperature (K)
    ''' </returns>
    Public Function EstimateDewPointTemperature(ByRef params As CalculationData.CalculationParameters, ByVal Tguess As Double, ByVal P As Double, ByVal z() As Double)

        ' The false-position search is mirrored for the dew condition, where f(T) = Σ z/K − 1
        ' falls as temperature rises.
        Dim Ttest As Double = Tguess '(K)
        Dim Nhigh, Nlow, sumK As Double
        Dim Nhightest As Double
        Dim Ttesthigh, Ttestlow As Double
        Dim K() As Double
        Dim complete As Boolean = False

        ' Zeros again mean an empty bin. The bins fill from whichever side the first trial lands
        ' on.
        Nhigh = 0
        Nlow = 0
        Ttesthigh = 0
        Ttestlow = 0

        While complete = False
            'Estimate the equilibrium ratio
            K = EquilibriumCalculations.Wilson_EstimateEquilibriumCoefficients(params, P, Ttest)

            'Sum the equilibrium ratios
            sumK = 0.0
            For i = 0 To params.NComps
                ' No zero-fraction guard is applied here, so every K must be non-zero for the sum
                ' to stay finite.
                sumK += z(i) / K(i)
            Next

            'Put the temperature into the correct high/low bin
            If sumK < 1 Then
                ' A sum below 1 means the temperature is above the dew point, so the next trial is
                ' 10% cooler and the point is stored as Ttestlow.
                Ttestlow = Ttest
                Nlow = sumK - 1.0
                Nhightest = Ttest / 1.1
            ElseIf sumK > 1 Then
                ' A sum above 1 means the temperature is below the dew point, so the next trial is
                ' 10% hotter and the point is stored as Ttesthigh.
                Ttesthigh = Ttest
                Nhigh = sumK - 1.0
                Nhightest = Ttest * 1.1
            End If

            'Check to see if minimization is obtained
            If sumK = 1 Then complete = True

            'Reset values if resolved a value in both high and low bin
            If Ttesthigh * Ttestlow > 0 Then
                ' The same linear zero is computed with the roles swapped. For example, Ttesthigh
                ' = 300 with +0.3 and Ttestlow = 330 with −0.1 give (0.3·330 + 0.1·300)/0.4 =
                ' 322.5 K.
                Nhightest = (Nhigh * Ttestlow - Nlow * Ttesthigh) / (Nhigh - Nlow)
            End If

            'Check for convergence
            If Abs(Ttest - Nhightest) < 0.001 Then complete = True

            'In case the P is too low (1.0E-14 Pa such as the case in LLE test for SOAVE CASE 4) 
            If Not complete AndAlso Abs(sumK - 1) < 0.00001 Then complete = True

            ' The search stops when successive trials differ by less than 0.001 K or the residual
            ' is under 1e-5.
            Ttest = Nhightest

        End While

        ' The result seeds both the Wilson K estimate and the Jacobian dew-temperature solve.
        Return Ttest '(K)

    End Function

    ''' <summary>
    ''' Calculates the bubble point temperature at the specified pressure using the Jacobian algorithm, starting from the Wilson equilibrium ratios
    ''' </summary>
    ''' <param name="P">Pressure (Pa)</param>
    ''' <param name="Tguess">Initial temperature guess (K)</param>
    ''' <param name="z">Overall compositions (molar basis) [0..1]</param>
    ''' <returns>
    ''' Index 0: Number of iterations
    ''' Index 1: The bubble point temperature (K)
    ''' Index 2-NComps: Vapour composition (molar basis)
    ''' </returns>
    Public Function BubblePointTemperatureJacobianAlgorithm(ByRef params As CalculationData.CalculationParameters,
                                                            ByVal P As Double,
                                                            ByVal Tguess As Double,
                                                            ByVal z() As Double)

        'Caculates the bubble point temperature at a given pressure using the jacobian algorithm

        Dim vals(0 To params.NComps + 2) As Double
        ' Row 0 of x holds the current K values. The other rows are perturbed copies used for
        ' finite differences, and vals likewise holds the temperature used in each row.
        Dim x(0 To params.NComps + 2, 0 To params.NComps) As Double
        ' names and xnames label each row's perturbation. Row 0 is the base point, row 1 raises T
        ' by 0.1%, and row i+2 raises the K value of component i by 0.1%.
        Dim names(0 To params.NComps + 2) As String
        Dim xnames(0 To params.NComps + 2, 0 To params.NComps) As String
        ' Wilson ratios at the guess temperature are the starting K values.
        Dim Kguesses() As Double = EquilibriumCalculations.Wilson_EstimateEquilibriumCoefficients(params, P, Tguess)

        'Set up the initial matrix entries for composition and for the temperature----------------------------------------------
        vals(0) = Tguess
        ' Row 0 carries the base temperature and row 1 the perturbed temperature. Rows 2.. keep
        ' the base temperature so that only their K values differ.
        names(0) = "T"
        names(1) = "T+dT"

        For i = 0 To params.NComps
            names(i + 2) = "T"
        Next

        ' Both branches store the Wilson value. Zero-fraction components are overridden to K = 1
        ' in every row during the iteration.
        For i = 0 To params.NComps
            If z(i) <> 0.0 Then
                x(0, i) = Kguesses(i)
            Else
                x(0, i) = Kguesses(i)
            End If

            xnames(0, i) = "K"
            xnames(1, i) = "K"
        Next

        ' Only the diagonal cell (row j+2, component j) is tagged for perturbation. Each row thus
        ' varies exactly one K value.
        For i = 2 To params.NComps + 2
            For j = 0 To params.NComps
                If i = j + 2 Then
                    xnames(i, j) = "K+dK"
                ElseIf i <> j + 2 Then
                    xnames(i, j) = "K"
                End If
            Next
        Next
        ' diff(i, 0) is the balance residual Σ(z − zK), which is 1 − Σy when z sums to 1. diff(i,
        ' j+1) is ln(gibbs_o) − ln(gibbs_i) + ln K for component j, which is zero when K equals
        ' gibbs_i/gibbs_o.
        Dim diff(0 To params.NComps + 2, 0 To params.NComps + 1) As Double
        ' Row 0 of jacobian holds derivatives with respect to ln T, and row i+1 holds derivatives
        ' with respect to ln K of component i, across all NComps+2 residuals.
        Dim jacobian(0 To params.NComps + 1, 0 To params.NComps + 1) As Double
        Dim error_array(0 To params.NComps + 1) As Double
        Dim yi(0 To params.NComps) As Double

        Dim complete As Boolean = False
        ' count is a Double and is returned in index 0 of the result.
        Dim count As Double = 0

        'Starts the calculation 
        While complete = False
            'Fill in the jacobian
            For i = 0 To params.NComps + 2

                ' The temperature perturbation is 0.1% of the current value, for example 300 K
                ' becomes 300.3 K.
                If names(i) = "T+dT" Then vals(i) = vals(0) + vals(0) / 1000.0
                If names(i) = "T" Then vals(i) = vals(0)

                For j = 0 To params.NComps
                    ' Zero-fraction components use K = 1 in every row. Their ln K term is then
                    ' zero and their vapour fraction zK stays zero.
                    If z(j) <> 0.0 Then
                        If xnames(i, j) = "K+dK" Then x(i, j) = x(0, j) + x(0, j) / 1000.0
                        If xnames(i, j) = "K" Then x(i, j) = x(0, j)
                    Else
                        x(i, j) = 1.0
                    End If
                Next

                'Vapour composition
                For j = 0 To params.NComps
                    ' The trial vapour composition y = z·K is not normalised during the iteration.
                    ' Its deviation from summing to 1 is what diff(i, 0) measures.
                    yi(j) = z(j) * x(i, j)
                Next

                'Calculates the Gibbs free energy for liquid phase and vapour phase
                Dim gibbs_i() As Double = EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, vals(i), P, z, EquationsOfState.EOSPhaseType.Liquid, EquationsOfState.EOSCalculationType.EquilibriumCoefficients, params.BIP_Calculations)
                Dim gibbs_o() As Double = EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, vals(i), P, yi, EquationsOfState.EOSPhaseType.Vapour, EquationsOfState.EOSCalculationType.EquilibriumCoefficients, params.BIP_Calculations)

                'Create the function for the Jacobian matrix using log of gibb's free energy wrt to composition 
                diff(i, 0) = 0.0
                For j = 0 To params.NComps
                    ' At convergence each component's term is zero and the balance term is zero,
                    ' which fixes both the temperature and the K values.
                    diff(i, j + 1) = Log(gibbs_o(j)) - Log(gibbs_i(j)) + Log(x(i, j))
                    diff(i, 0) += (z(j) - (z(j) * x(i, j)))
                Next
            Next
            'End fill-in of the Jacobian

            'Calculate errors, build jacobene-----------------------------------------------------------------------------
            For i = 0 To params.NComps + 1
                ' The Newton right-hand side is the residual vector at the unperturbed row 0.
                error_array(i) = diff(0, i)
            Next

            For i = 0 To params.NComps
                For j = 0 To params.NComps + 1
                    Dim minus As Double = diff(i + 2, j)
                    Dim base As Double = diff(0, j)
                    Dim incdec As Double = x(0, i) / 1000.0
                    ' This is a derivative with respect to ln K: K·Δdiff/ΔK with ΔK = K/1000,
                    ' which reduces to 1000·(diff_perturbed − diff_base).
                    jacobian(i + 1, j) = x(0, i) * (minus - base) / incdec
                Next
            Next

            For i = 0 To params.NComps + 1
                Dim minus As Double = diff(1, i)
                Dim base As Double = diff(0, i)
                Dim incdec As Double = vals(0) / 1000.0
                ' The temperature derivative is taken with respect to ln T in the same way, equal
                ' to 1000·(diff(1, i) − diff(0, i)).
                jacobian(0, i) = vals(0) * (minus - base) / incdec
            Next
            'End Calculate errors, build jacobene--------------------------------------------------------------------------

            'Starts the iterative procedure for solving the jacobian matrix 
            Dim results() As Double

            Dim ijacobian(,) As Double = UtilityFunctions.Inverse(params, jacobian)
            ' A failed inversion sets params.Kill, and the routine returns Nothing. Callers must
            ' check Kill before indexing the result.
            If params.Kill = True Then Return Nothing
            ' results(0) is the ln T correction and results(i+1) the ln K correction for component
            ' i. The updates below subtract them in log space, which keeps T and K positive.
            results = UtilityFunctions.MatrixMultiplication_NxN_Nx1(ijacobian, error_array)

            'New Temperature
            vals(0) = Exp(Log(vals(0)) - results(0))

            'If the algorithm starts failing to resolve the bubble point (e.g., Case 1 in SOAVE EOS and BW following an initial acceptable response),
            'adjust the temperature deviation term
            If Abs(vals(1) - vals(0)) > 10.0 Then vals(0) = Exp(Log(vals(2)) - results(0) / 1000.0)

            'New K
            Dim [error] As Double = results(0) ^ 2
            ' Before this loop, T took its log-space step; a jump of more than 10 K from last
            ' pass's perturbed temperature is replaced by 1/1000 of the step from the previous
            ' base temperature. K values then take the full step, but only for components present
            ' in the feed.
            For i = 0 To params.NComps
                If Not z(i) = 0.0 Then
                    x(0, i) = Exp(Log(x(0, i)) - results(i + 1))
                    ' The error sums the squared corrections, so it measures the size of the
                    ' Newton step rather than the residual.
                    [error] += results(i + 1) ^ 2
                End If
            Next

            ' The RMS divides by all NComps+2 corrections, including those of absent components
            ' that were never added.
            [error] = Sqrt([error] / results.GetLength(0))

            ' An RMS step under 1e-5 counts as converged.
            If [error] < 0.00001 Then
                complete = True
            End If

            If P > 2.0E+06 Then
                [error] = [error]
            End If

            ' After 30 passes, an error already under 0.1 ends the search with T = 0.5.
            ' BubbleDewPointCalculations takes that value as the cue to run CheckEquilibriumPoint.
            If count > 30 And [error] < 0.1 Then
                complete = True
                vals(0) = 0.5
            End If

            'The code has failed to resolve a solution-------------------------------------------------

            If count > 10 And [error] > 50 Then
                ' After 10 passes, an error above 50 is treated as divergence and gets the same
                ' 0.5 marker.
                complete = True
                vals(0) = 0.5
            End If

            ' This 100-pass cap applies at every pressure, so the loop always ends.
            If count > 100 Then
                complete = True
                vals(0) = 0.5
            End If

            count += 1
        End While

        'Load and normalise the vapour composition to send back to interface
        Dim results2(0 To params.NComps + 2) As Double
        ' Index 0 reports the pass count and index 1 the temperature or the 0.5 marker.
        results2(0) = count
        results2(1) = vals(0)

        'The vapour composition
        For i = 0 To params.NComps
            ' The vapour composition is rebuilt as z·K from the final K values, then normalised.
            ' The normalised values overwrite these entries.
            yi(i) = z(i) * x(0, i)
            results2(i + 2) = yi(i)
        Next

        ' Normalising makes the returned vapour fractions sum to 1 even though the balance
        ' residual is only near zero.
        yi = UtilityFunctions.Normalise(yi)

        For i = 0 To params.NComps
            results2(i + 2) = yi(i)
        Next

        Return results2

    End Function

    ''' <summary>
    ''' Calculates the bubble point pressure at the specified temperature using the Jacobian algorithm
    ''' </summary>
    ''' <param name="Pguess">Initial pressure guess (Pa)</param>
    ''' <param name="T">Temperature (K)</param>
    ''' <param name="z">Overall compositions (molar basis) [0..1]</param>
    ''' <param name="Ki">Equilibrium ratios (molar basis)</param>
    ''' <returns>
    ''' Index 0: Number of iterations
    ''' Index 1: The bubble point pressure (Pa)
    ''' Index 2-NComps: Vapour composition (molar basis)
    ''' </returns>
    ''' <remarks>Elliot et al (1987) Equation (3) </remarks>
    Public Function BubblePointPressureJacobianAlgorithm(ByRef params As CalculationData.CalculationParameters, ByVal Pguess As Double, ByVal T As Double, ByVal z() As Double, ByVal Ki() As Double)

        'Caculates the bubble point  pressure at a given temperature

        Dim vals(0 To params.NComps + 2) As Double
        Dim x(0 To params.NComps + 2, 0 To params.NComps) As Double
        Dim names(0 To params.NComps + 2) As String
        Dim xnames(0 To params.NComps + 2, 0 To params.NComps) As String
        ' Gap tracks the lowest RMS step seen and Pbest the pressure at that step. Starting Gap at
        ' 500 lets the first pass replace it.
        Dim Gap As Double = 500
        Dim Pbest As Double

        'Set up the initial matrix entries for composition and for the Pressure
        vals(0) = Pguess
        names(0) = "P"
        names(1) = "P+dP"

        For i = 0 To params.NComps
            names(i + 2) = "P"
        Next

        'Set intial estimates for the equilibrium ratios
        For i = 0 To params.NComps
            ' The caller's K values are used directly; no zero-fraction override is applied in
            ' this routine.
            x(0, i) = Ki(i)
            xnames(0, i) = "K"
            xnames(1, i) = "K"
        Next

        For i = 2 To params.NComps + 2
            For j = 0 To params.NComps
                If i = j + 2 Then
                    xnames(i, j) = "K+dK"
                ElseIf i <> j + 2 Then
                    xnames(i, j) = "K"
                End If
            Next
        Next

        Dim diff(0 To params.NComps + 2, 0 To params.NComps + 1) As Double
        Dim jacobian(0 To params.NComps + 1, 0 To params.NComps + 1) As Double
        Dim error_array(0 To params.NComps + 1) As Double
        Dim yi(0 To params.NComps) As Double
        Dim complete As Boolean = False
        Dim count As Double = 0

        'Starts the calculation 
        While complete = False
            'Fill in the jacobian (positive side)
            For i = 0 To params.NComps + 2
                ' The pressure is perturbed by 0.1%, for example 1 MPa becomes 1.001 MPa. Only row
                ' 1 uses it.
                If names(i) = "P+dP" Then vals(i) = vals(0) + vals(0) / 1000.0
                If names(i) = "P" Then vals(i) = vals(0)
                For j = 0 To params.NComps
                    If xnames(i, j) = "K+dK" Then x(i, j) = x(0, j) + x(0, j) / 1000.0
                    If xnames(i, j) = "K" Then x(i, j) = x(0, j)
                Next

                'Vapour composition
                For j = 0 To params.NComps
                    ' The trial vapour composition is y = z·K at the feed, unnormalised.
                    yi(j) = z(j) * x(i, j)
                Next

                'Calculates the gibbs free energy for liquid and vapour phase
                Dim gibbs_i() As Double = EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, T, vals(i), z, EquationsOfState.EOSPhaseType.Liquid, EquationsOfState.EOSCalculationType.EquilibriumCoefficients, params.BIP_Calculations)
                Dim gibbs_o() As Double = EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, T, vals(i), yi, EquationsOfState.EOSPhaseType.Vapour, EquationsOfState.EOSCalculationType.EquilibriumCoefficients, params.BIP_Calculations)
                diff(i, 0) = 0.0

                'Create the function for the Jacobian matrix using log of gibb's free energy wrt to composition 
                For j = 0 To params.NComps
                    diff(i, j + 1) = Log(gibbs_o(j)) - Log(gibbs_i(j)) + Log(x(i, j))
                    ' The balance term is Σ(z − zK), the same as in the bubble-temperature
                    ' routine.
                    diff(i, 0) += (z(j) - (z(j) * x(i, j)))
                Next
            Next

            'Calculate errors, build Jacobian --------------------------------------------------------------------------------------------
            For i = 0 To params.NComps + 1
                error_array(i) = diff(0, i)
            Next

            For i = 0 To params.NComps
                For j = 0 To params.NComps + 1
                    Dim minus As Double = diff(i + 2, j) 'fill in with the K+dK variable for that comp
                    Dim base As Double = diff(0, j)
                    ' The ln K derivative reduces to 1000 times the change in each residual.
                    jacobian(i + 1, j) = x(0, i) * (minus - base) / (x(0, i) / 1000.0)
                Next
            Next

            For i = 0 To params.NComps + 1
                Dim minus As Double = diff(1, i) 'fill in with the P+dP variable
                Dim base As Double = diff(0, i)
                ' The ln P derivative is formed in the same way, from row 1.
                jacobian(0, i) = vals(0) * (minus - base) / (vals(0) / 1000.0)
            Next
            'End Calculate errors, build Jacobian --------------------------------------------------------------------------------------------

            'Starts the iterative procedure for solving the jacobian matrix 
            Dim ijacobian(,) As Double = UtilityFunctions.Inverse(params, jacobian)

            ' The Kill flag is checked right after inversion, before the product uses the inverse.
            If params.Kill = True Then Return Nothing
            Dim results() As Double = UtilityFunctions.MatrixMultiplication_NxN_Nx1(ijacobian, error_array)

            'New Pressure
            vals(0) = Exp(Log(vals(0)) - results(0))

            ' A pressure jump of more than 1 MPa from last pass's perturbed pressure (vals(1))
            ' triggers damping. The step is redone from the previous base pressure (vals(2)) with
            ' 1/1000 of the correction, and the K values take 1/100 of theirs.
            If Abs(vals(1) - vals(0)) > 1000000.0 Then
                vals(0) = Exp(Log(vals(2)) - results(0) / 1000.0)
                For j = 0 To params.NComps
                    x(0, j) = Exp(Log(x(0, j)) - results(j + 1) / 100.0)
                Next
            Else
                'New K
                For j = 0 To params.NComps
                    ' An undamped pass applies the full log-space correction to every K value.
                    x(0, j) = Exp(Log(x(0, j)) - results(j + 1))
                Next
            End If

            'Combining error terms
            Dim [error] As Double = results(0) ^ 2
            For i = 0 To params.NComps
                [error] += results(i + 1) ^ 2
            Next

            ' Any pressure more than 1 MPa from Pguess is reset to Pguess, which keeps the
            ' iteration near its start. For example, Pguess 2 MPa and a new value of 3.5 MPa give
            ' 2 MPa.
            If Abs(vals(0) - Pguess) > 1000000.0 Then vals(0) = Pguess

            If Not complete Then
                [error] = Sqrt([error] / results.GetLength(0))
                ' The best pressure is recorded before any exit test, so the late exits can return
                ' it.
                If [error] < Gap Then
                    Gap = [error]
                    Pbest = vals(0)
                End If

                ' An RMS step under 1e-8 counts as converged.
                If [error] < 0.00000001 Then complete = True

                ' After 50 passes, very small pressure and first-component corrections also end
                ' the loop.
                If results(0) < 0.0000000001 And results(1) < 0.0000000001 And count > 50 Then
                    complete = True
                End If

                ' From pass 501 on, if the best step ever seen was under 1e-5, the pressure is
                ' reset to Pbest each pass. The loop ends once count passes 502.
                If count > 500 And Gap < 0.00001 Then
                    vals(0) = Pbest
                    If count > 502 Then
                        complete = True
                    End If
                End If

                'Adjusted for the LLE test Case 1 for SOAVE EOS
                If count > 1000 And Gap < 0.001 Then

                    ' After 1000 passes a looser limit of 1e-3 on the best step is accepted, and
                    ' Pbest is returned.
                    complete = True
                    vals(0) = Pbest
                    Pguess = Pguess
                End If

                'Fixes the issue with Case48 of ECS using u/y
                If count > 5000 Then
                    ' After 5000 passes the search stops and returns the starting pressure.
                    complete = True
                    vals(0) = Pguess
                End If

                count += 1
            End If
        End While

        Dim results2(0 To params.NComps + 2) As Double
        ' count here includes every pass, including those that reset to Pbest.
        results2(0) = count
        results2(1) = vals(0)
        For i = 0 To params.NComps
            yi(i) = z(i) * x(0, i)
            results2(i + 2) = yi(i)
        Next
        ' The vapour composition z·K from the final K values is normalised before it is returned.
        yi = UtilityFunctions.Normalise(yi)
        For i = 0 To params.NComps
            results2(i + 2) = yi(i)
        Next
        ' The layout is index 0 for passes, index 1 for pressure and index 2.. for vapour
        ' fractions.
        Return results2

    End Function

    ''' <summary>
    ''' Calculates the dew point temperature at the specified pressure using the Jacobian algorithm
    ''' </summary>
    ''' <param name="P">The pressure (Pa)</param>
    ''' <param name="Tguess">Initial temperature guess (K)</param>
    ''' <param name="z">Overall compositions (molar basis) [0..1]</param>
    ''' <param name="Ki">Equilibrium ratios (molar basis)</param>
    ''' <returns>
    ''' Index 0: Number of iterations
    ''' Index 1: The dew point temperature (K)
    ''' Index 2-NComps: Liquid composition (molar basis)
    ''' </returns>
    Public Function DewPointTemperatureJacobianAlgorithm(ByRef params As CalculationData.CalculationParameters,
                                                         ByVal P As Double,
                                                         ByVal Tguess As Double,
                                                         ByVal z() As Double,
                                                         ByVal Ki() As Double)

        Dim vals(0 To params.NComps + 2) As Double
        Dim x(0 To params.NComps + 2, 0 To params.NComps) As Double
        Dim names(0 To params.NComps + 2) As String
        Dim xnames(0 To params.NComps + 2, 0 To params.NComps) As String
        ' Gap and True_Td track the lowest RMS step and the temperature at which it occurred.
        Dim Gap As Double = 500
        Dim True_Td As Double
        Dim [error] As Double

        'Set up the initial matrix entries for composition and temperature
        vals(0) = Tguess
        names(0) = "T"
        names(1) = "T+dT"

        For i = 0 To params.NComps
            names(i + 2) = "T"
        Next

        For i = 0 To params.NComps
            x(0, i) = Ki(i)
            xnames(0, i) = "K"
            xnames(1, i) = "K"
        Next

        For i = 2 To params.NComps + 2
            For j = 0 To params.NComps
                If i = j + 2 Then
                    xnames(i, j) = "K+dK"
                ElseIf i <> j + 2 Then
                    xnames(i, j) = "K"
                End If
            Next
        Next

        Dim diff(0 To params.NComps + 2, 0 To params.NComps + 1) As Double
        Dim jacobian(0 To params.NComps + 1, 0 To params.NComps + 1) As Double
        Dim error_array(0 To params.NComps + 1) As Double
        Dim results(0 To params.NComps) As Double
        Dim xi(0 To params.NComps) As Double
        Dim complete As Boolean = False
        Dim count As Double = 0
        ' badK selects between the two branches taken when the inversion yields Nothing.
        Dim badK As Boolean = False

        While complete = False
            'Fill in the Jacobian (positive side)
            For i = 0 To params.NComps + 2

                ' The temperature is perturbed by 0.1%, only in row 1.
                If names(i) = "T+dT" Then vals(i) = vals(0) + vals(0) / 1000.0
                If names(i) = "T" Then vals(i) = vals(0)
                For j = 0 To params.NComps
                    If xnames(i, j) = "K+dK" Then x(i, j) = x(0, j) + x(0, j) / 1000.0
                    If xnames(i, j) = "K" Then x(i, j) = x(0, j)
                Next

                'Liquid composition
                For j = 0 To params.NComps
                    ' The trial liquid composition is x = z/K, unnormalised. Every K must be
                    ' non-zero.
                    xi(j) = z(j) / x(i, j)
                Next

                'Calculates the gibbs free energy for vapour and liquid phase 
                Dim gibbs_i() As Double = EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, vals(i), P, xi, EquationsOfState.EOSPhaseType.Liquid, EquationsOfState.EOSCalculationType.EquilibriumCoefficients, params.BIP_Calculations)
                Dim gibbs_o() As Double = EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, vals(i), P, z, EquationsOfState.EOSPhaseType.Vapour, EquationsOfState.EOSCalculationType.EquilibriumCoefficients, params.BIP_Calculations)
                'Create the function for the Jacobian matrix using log of gibb's free energy wrt to compositio 
                diff(i, 0) = 0.0
                For j = 0 To params.NComps
                    diff(i, j + 1) = Log(gibbs_o(j)) - Log(gibbs_i(j)) + Log(x(i, j))
                    ' The balance term is Σ(z/K − z), which is Σx − 1 when z sums to 1 and
                    ' vanishes at the dew point.
                    diff(i, 0) += (-z(j) + z(j) / x(i, j))
                Next
            Next
            'End Fill in the Jacobian

            'Calculate errors, build Jacobian ------------------------------------------------------------------------------------
            For i = 0 To params.NComps + 1
                error_array(i) = diff(0, i)
            Next

            For i = 0 To params.NComps
                For j = 0 To params.NComps + 1
                    Dim minus As Double = diff(i + 2, j) 'fill in with the K+dK variable for that comp
                    Dim base As Double = diff(0, j)
                    ' The ln K derivative is 1000 times the residual change, as in the bubble
                    ' routines.
                    jacobian(i + 1, j) = x(0, i) * (minus - base) / (x(0, i) / 1000.0)
                Next
            Next

            For i = 0 To params.NComps + 1
                Dim minus As Double = diff(1, i) 'fill in with the T+dT variable
                Dim base As Double = diff(0, i)
                ' The ln T derivative is taken from row 1 with the same scaling.
                jacobian(0, i) = vals(0) * (minus - base) / (vals(0) / 1000.0)
            Next
            'End Calculate errors, build Jacobian -----------------------------------------------------------------------------

            'Starts the iterative procedure for solving the jacobian matrix 
            Dim ijacobian(,) As Double = UtilityFunctions.Inverse(params, jacobian)

            ' When the inversion yields Nothing and badK is False, the loop is marked complete and
            ' the temperature returns to Tguess.
            If IsNothing(ijacobian) Then
                If badK = False Then
                    ReDim ijacobian(0 To params.NComps + 1, 0 To params.NComps + 1)
                    For j = 0 To params.NComps
                        For k = 0 To params.NComps
                            If ijacobian(j, k) = 0 Then
                                ijacobian(j, k) = 0
                            End If
                            If j = k Then
                                ijacobian(j, k) = 1
                            End If
                        Next
                    Next
                    results = UtilityFunctions.MatrixMultiplication_NxN_Nx1(jacobian, error_array)
                    complete = True
                    vals(0) = Tguess
                Else
                    Ki = EquilibriumCalculations.Elliot_EstimateEquilibriumCoefficients(params, P, vals(0))

                    For j = 0 To params.NComps
                        x(0, j) = Ki(j)
                    Next
                End If
            Else
                ' A successful inversion gives the Newton correction in log variables.
                badK = False
                results = UtilityFunctions.MatrixMultiplication_NxN_Nx1(ijacobian, error_array)
            End If

            ' Updates are applied only when the pass neither ended nor needs new K values.
            If complete = False And badK = False Then
                'New Temperature
                vals(0) = Exp(Log(vals(0)) - results(0))

                ' A jump of more than 30 K from last pass's perturbed temperature is redone from
                ' the previous base temperature with 1/100 of the correction.
                If Abs(vals(1) - vals(0)) > 30 Then
                    vals(0) = Exp(Log(vals(2)) - results(0) / 100.0)
                End If

                'New K
                If complete = False Then
                    ' Every K takes the full log-space correction, and the squared corrections
                    ' build the step size.
                    [error] = results(0) ^ 2
                    For i = 0 To params.NComps
                        x(0, i) = Exp(Log(x(0, i)) - results(i + 1))
                        [error] += results(i + 1) ^ 2
                    Next

                    ' The RMS is taken over NComps+2 corrections.
                    [error] = Sqrt([error] / results.GetLength(0))

                    ' An RMS step under 1e-8 counts as converged.
                    If [error] < 0.00000001 Then
                        complete = True
                    End If
                End If

                ' Temperatures above 800 K end the search and fall back to the guess.
                If vals(0) > 800.0 Then
                    complete = True
                    vals(0) = Tguess
                End If

                ' A temperature more than 30 K from the guess is pulled back to it, so the search
                ' stays local. For example, Tguess 350 K and a new value of 390 K give 350 K.
                If Abs(vals(0) - Tguess) > 30 Then vals(0) = Tguess
                ' True_Td records the temperature at the smallest step seen.
                If [error] < Gap Then
                    Gap = [error]
                    True_Td = vals(0)
                End If

                'The code has failed to resolve a solution
                If count > 20 Then
                    ' After about 20 passes the search stops. The last temperature is kept if the
                    ' best step ever fell to 1e-4 or below; otherwise the 0.5 failure marker is
                    ' written.
                    complete = True
                    If Gap > 0.0001 Then vals(0) = 0.5
                End If
            End If

            ' badK is cleared every pass, so each new pass starts from the normal inversion path.
            badK = False
            count += 1
        End While

        Dim results2(0 To params.NComps + 2) As Double
        results2(0) = count
        results2(1) = vals(0)

        'The liquid composition
        For i = 0 To params.NComps
            ' The liquid composition is rebuilt as z/K from the final K values and then normalised
            ' to sum to 1.
            xi(i) = z(i) / x(0, i)
        Next

        xi = UtilityFunctions.Normalise(xi)

        For i = 0 To params.NComps
            results2(i + 2) = xi(i)
        Next

        Return results2

    End Function

    ''' <summary>
    ''' Calculates the dew point pressure at the specified temperature using the Jacobian algorithm
    ''' </summary>
    ''' <param name="Pguess">Initial pressure guess (Pa)</param>
    ''' <param name="T">Temperature (K)</param>
    ''' <param name="z">Overall compositions (molar basis) [0..1]</param>
    ''' <param name="Ki">Equilibrium ratios (molar basis)</param>
    ''' <returns>
    ''' Index 0: Number of iterations
    ''' Index 1: The dew point pressure (Pa)
    ''' Index 2-NComps: Liquid composition (molar basis)
    ''' </returns>
    Public Function DewPointPressureJacobianAlgorithm(ByRef params As CalculationData.CalculationParameters, ByVal Pguess As Double, ByVal T As Double, ByVal z() As Double, ByVal Ki() As Double)

        'Caculates the dew point pressure at a given temperature

        Dim vals(0 To params.NComps + 2) As Double
        Dim x(0 To params.NComps + 2, 0 To params.NComps) As Double
        Dim names(0 To params.NComps + 2) As String
        Dim xnames(0 To params.NComps + 2, 0 To params.NComps) As String
        ' Gap and Pbest keep the best pressure seen, which the late exits return.
        Dim Gap As Double = 500
        Dim Pbest As Double

        'Set up the initial matrix entries for composition and for the Pressure
        vals(0) = Pguess
        names(0) = "P"
        names(1) = "P+dP"

        For i = 0 To params.NComps
            names(i + 2) = "P"
        Next

        'Set intial estimates for the equilibrium ratios
        For i = 0 To params.NComps
            ' The caller's K values seed the iteration without change.
            x(0, i) = Ki(i)
            xnames(0, i) = "K"
            xnames(1, i) = "K"
        Next

        For i = 2 To params.NComps + 2
            For j = 0 To params.NComps
                If i = j + 2 Then
                    xnames(i, j) = "K+dK"
                ElseIf i <> j + 2 Then
                    xnames(i, j) = "K"
                End If
            Next
        Next

        Dim diff(0 To params.NComps + 2, 0 To params.NComps + 1) As Double
        Dim jacobian(0 To params.NComps + 1, 0 To params.NComps + 1) As Double
        Dim error_array(0 To params.NComps + 1) As Double
        Dim xi(0 To params.NComps) As Double
        Dim complete As Boolean = False
        Dim count As Double = 0

        'Starts the calculation 
        While complete = False
            'Fill in the jacobian (positive side)
            For i = 0 To params.NComps + 2
                ' The pressure is perturbed by 0.1%, only in row 1.
                If names(i) = "P+dP" Then vals(i) = vals(0) + vals(0) / 1000.0
                If names(i) = "P" Then vals(i) = vals(0)
                For j = 0 To params.NComps
                    If xnames(i, j) = "K+dK" Then x(i, j) = x(0, j) + x(0, j) / 1000.0
                    If xnames(i, j) = "K" Then x(i, j) = x(0, j)
                Next

                'Liquid composition
                For j = 0 To params.NComps
                    ' The trial liquid composition is x = z/K, so every K must be non-zero.
                    xi(j) = z(j) / x(i, j)
                Next

                'Calculates the gibbs free energy for liquid and vapour phase
                Dim gibbs_i() As Double = EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, T, vals(i), xi, EquationsOfState.EOSPhaseType.Liquid, EquationsOfState.EOSCalculationType.EquilibriumCoefficients, params.BIP_Calculations)
                ' The temperature is fixed while the pressure varies per row. The liquid is the
                ' trial x and the vapour is the feed z.
                Dim gibbs_o() As Double = EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, T, vals(i), z, EquationsOfState.EOSPhaseType.Vapour, EquationsOfState.EOSCalculationType.EquilibriumCoefficients, params.BIP_Calculations)
                diff(i, 0) = 0.0

                'Create the function for the Jacobian matrix using log of gibb's free energy wrt to composition 
                For j = 0 To params.NComps
                    diff(i, j + 1) = Log(gibbs_o(j)) - Log(gibbs_i(j)) + Log(x(i, j))
                    ' The balance term is Σ(z − z/K), which is 1 − Σx when z sums to 1. Its sign
                    ' is opposite to the dew-temperature routine's.
                    diff(i, 0) += (z(j) - z(j) / x(i, j))
                Next
            Next

            'Calculate errors, build Jacobian --------------------------------------------------------------------------------------------
            For i = 0 To params.NComps + 1
                error_array(i) = diff(0, i)
            Next

            For i = 0 To params.NComps
                For j = 0 To params.NComps + 1
                    Dim minus As Double = diff(i + 2, j) 'fill in with the K+dK variable for that comp
                    Dim base As Double = diff(0, j)
                    ' The ln K derivative reduces to 1000 times the residual change.
                    jacobian(i + 1, j) = x(0, i) * (minus - base) / (x(0, i) / 1000.0)
                Next
            Next

            For i = 0 To params.NComps + 1
                Dim minus As Double = diff(1, i) 'fill in with the P+dP variable
                Dim base As Double = diff(0, i)
                ' The ln P derivative is taken from row 1 in the same way.
                jacobian(0, i) = vals(0) * (minus - base) / (vals(0) / 1000.0)
            Next
            'End Calculate errors, build Jacobian --------------------------------------------------------------------------------------------

            If complete = False Then
                'Starts the iterative procedure for solving the jacobian matrix 
                Dim ijacobian(,) As Double = UtilityFunctions.Inverse(params, jacobian)

                ' Callers must check Kill before using the result.
                If params.Kill = True Then Return Nothing
                Dim results() As Double = UtilityFunctions.MatrixMultiplication_NxN_Nx1(ijacobian, error_array)

                'New Pressure
                vals(0) = Exp(Log(vals(0)) - results(0))

                ' A pressure jump of more than 2 MPa from last pass's perturbed pressure is redone
                ' from the previous base pressure with 1/1000 of the correction. The K values
                ' still take their full step.
                If Abs(vals(0) - vals(1)) > 2000000.0 Then
                    vals(0) = Exp(Log(vals(2)) - results(0) / 1000.0)
                End If

                If complete = False Then
                    'New K and combining error terms
                    Dim [error] As Double = results(0) ^ 2
                    For i = 0 To params.NComps
                        ' K values move by the full log-space correction, and the squared
                        ' corrections build the step size.
                        x(0, i) = Exp(Log(x(0, i)) - results(i + 1))
                        [error] += results(i + 1) ^ 2
                    Next

                    [error] = Sqrt([error] / results.GetLength(0))
                    ' The best pressure is recorded before the exit tests that may return it.
                    If [error] < Gap Then
                        Gap = [error]
                        Pbest = vals(0)
                    End If

                    ' An RMS step under 1e-8 counts as converged.
                    If [error] < 0.00000001 Then
                        complete = True
                    End If

                    ' After 2000 passes, a best step under 0.1 is accepted and Pbest is returned.
                    If count > 2000 And Gap < 0.1 Then
                        complete = True
                        vals(0) = Pbest
                    End If

                    ' After 3000 passes, a best step under 1 is accepted.
                    If count > 3000 And Gap < 1 Then
                        complete = True
                        vals(0) = Pbest
                        Pguess = Pguess
                    End If

                    count += 1
                End If
            End If
        End While

        Dim results2(0 To params.NComps + 2) As Double
        results2(0) = count
        results2(1) = vals(0)

        'The liquid composition
        For i = 0 To params.NComps
            ' The liquid composition z/K is written, then replaced by its normalised form.
            xi(i) = z(i) / x(0, i)
            results2(i + 2) = xi(i)
        Next
        xi = UtilityFunctions.Normalise(xi)
        For i = 0 To params.NComps
            results2(i + 2) = xi(i)
        Next
        ' The layout is index 0 for passes, index 1 for pressure and index 2.. for normalised
        ' liquid fractions.
        Return results2

    End Function

    ''' <summary>
    ''' Locates the saturation pressure of a single component
    ''' </summary>
    ''' <param name="Pc">Critical pressure (Pa)</param>
    ''' <param name="Tc">Critical temperature (K)</param>
    ''' <param name="Omega">Accentric factor </param>
    ''' <param name="T">Temeprature (K)</param>
    ''' <returns>
    ''' Result = NaN if temperature greater than critical temperature otherwise is the saturation pressure (Pa)
    ''' </returns>
    ''' <remarks>Wagner and Pruess (2002) Equation(1) </remarks>
    ''' <references>
    '''Wagner, W., and A. Pruess, “The IAPWS formulation 1995 for the thermodynamic properties of ordinary water substance for general and scientific use,” Journal of Physical and Chemical Reference Data, 31, 387 -535 (2002). 
    ''' </references>
    Public Function SaturationPressurePureComponent(ByVal Pc As Double, ByVal Tc As Double, ByVal Omega As Double, ByVal T As Double)

        ' The correlation works on the reduced temperature T/Tc.
        Dim Tsat As Double = T / Tc

        'Check to see if Tsat is larger than 1 (no solution point)
        If Tsat > 1 OrElse Tsat <= 0 Then
            ' Reduced temperatures above 1, or at or below 0, have no saturation point and return
            ' NaN. Exactly 1 returns the critical pressure directly.
            Return Double.NaN
        ElseIf Tsat = 1 Then
            Return Pc
        End If

        ' The a and b sets each multiply 1, Tr, Tr² and Tr³, giving one cubic in Tr from each set.
        Dim a() As Double = {-6.496149241, 5.233802465, -7.218653452, 2.899102913}
        Dim b() As Double = {-11.151271123, 9.079162244, 3.218672186, -6.195227702}
        Dim t_tc() As Double = {1.0, Tsat, Tsat * Tsat, Tsat * Tsat * Tsat}
        ' s1 comes from the a coefficients and s2 from the b coefficients. s2 is weighted by the
        ' acentric factor in the exponent.
        Dim s1 As Double = 0.0
        Dim s2 As Double = 0.0
        For i = 0 To 3
            s1 += a(i) * t_tc(i)
            s2 += b(i) * t_tc(i)
        Next
        ' ln(P/Pc) = (1/Tr − 1)(s1 + Omega·s2). The first factor shrinks to zero as Tr approaches
        ' 1, so P approaches Pc, which agrees with the Tsat = 1 branch.
        Return Pc * (Exp((1 / Tsat - 1) * (s1 + Omega * s2)))

    End Function

#End Region

#Region "Locate Bubble/Dew Point Temperature"

    ''' <summary>
    ''' Locates the bubble point temperature using the bisection method.
    ''' </summary>
    ''' <param name="P">Pressure (Pa)</param>
    ''' <param name="z">Composition (molar basis) [0..1]</param>
    ''' <param name="Tsatmin">Minimum saturation temperture </param>
    ''' <param name="Resolution">Maximum error tolerance in the line location</param>
    ''' <returns>
    ''' Index 0: Number of iterations
    ''' Index 1: The bubble point temperature
    ''' Index 2: Indicates that the point was located (1)
    ''' </returns>
    Public Function LocateBubblePointTemperature_BisectionMethod_Multicomponent(ByRef params As CalculationData.CalculationParameters, ByVal Tsatmin As Double, ByVal P As Double, ByVal z() As Double, ByVal Resolution As Double)

        ' No floor is applied to Resolution here. The stop test uses ≤, so a Resolution of zero
        ' still ends when the two ends coincide.
        Dim TempRes As Double = Resolution
        Dim VFrac(0 To 2), myTemp(0, 0) As Double 'Array stores vapour fraction data points
        Dim Gap_Status(0 To 2) As Boolean 'Array stores boolean values depending on if the data point is completed
        Dim complete As Boolean = False 'Boolean completion index
        Dim Temp(0 To 2) As Double 'Array stores temperature data points

        ' The lower end starts at Tsatmin, is marked done with zero vapour fraction and is never
        ' flashed. The upper end starts 2 K above it.
        Temp(0) = Tsatmin
        VFrac(0) = 0
        Temp(1) = Tsatmin + 2
        Gap_Status(0) = True
        Gap_Status(1) = False

        Dim count As Integer = 0 'Counting index for the number of data points
        Dim Num_NZCs As Integer = 0
        For i = 0 To params.NComps
            'Counts the components with non-zero compositions
            If Not z(i) = 0.0 Then Num_NZCs += 1
        Next
        Dim Names(0 To 2) As String
        Dim Results(0 To 2) As Double 'Array storing the iteration count, the temperature and the completion state
        Dim SLV(,,) As Double

        'Locating the bubble point temperature using the bisection method
        While complete = False
            'Evaluate the temperature points that are not yet completed
            For j = 0 To 1
                If Not Gap_Status(j) Then
                    ' The first SLV element is used as the vapour fraction. Only points not yet
                    ' marked done are evaluated.
                    SLV = EquilibriumCalculations.SLV_Equilibrium_Improved(params, Temp(j), P, z, Tsatmin, False)

                    VFrac(j) = SLV(0, 0, 0)
                    ' A vapour fraction below 1e-5 counts as zero when SLV(3, 0, 0) is also zero.
                    If VFrac(j) < 0.00001 And SLV(3, 0, 0) = 0 Then VFrac(j) = 0
                    ' count counts equilibrium evaluations, not loop passes.
                    count += 1
                End If
            Next

            'Move the upper point up if both points are single-phase
            If VFrac(0) = 0 And VFrac(1) = 0 Then
                ' While both ends show no vapour, the lower end stays and the upper end rises 5 K
                ' per pass. For example, 300/302 becomes 300/307, then 300/312, with only the
                ' upper end re-evaluated.
                Temp(0) = Temp(0)
                Temp(1) += 5
                Gap_Status(0) = True
                Gap_Status(1) = False
            ElseIf VFrac(0) = 0 And Not VFrac(1) = 0 Then
                ' The midpoint is rounded to 6 decimals before evaluation.
                Temp(2) = Math.Round((Temp(0) + Temp(1)) / 2.0, 6)
                SLV = EquilibriumCalculations.SLV_Equilibrium_Improved(params, Temp(2), P, z, Tsatmin, False)
                VFrac(2) = SLV(0, 0, 0)
                If VFrac(2) < 0.00001 And SLV(3, 0, 0) = 0 Then VFrac(2) = 0
                count += 1

                ' A zero-vapour midpoint becomes the lower end, otherwise the upper end. This
                ' keeps the lower end vapour-free and the upper end with vapour.
                If VFrac(2) = 0 Then
                    Temp(0) = Temp(2)
                    VFrac(0) = VFrac(2)
                ElseIf Not VFrac(2) = 0 Then
                    Temp(1) = Temp(2)
                    VFrac(1) = VFrac(2)
                End If

                ' Both ends already have known fractions, so later passes only evaluate midpoints.
                Gap_Status(0) = True
                Gap_Status(1) = True

            End If

            'If the resolution criterion is met, the loop exits and stores the completion state
            If Math.Abs(Temp(0) - Temp(1)) <= TempRes Then
                ' The stop test uses the bracket width. Results(1) later takes the lower end, the
                ' last vapour-free temperature.
                complete = True
                Results(2) = 1
            End If

            ' A lower end above 600 K ends the search and reports Tsatmin with the located flag
            ' set.
            If Temp(0) > 600 Then
                Temp(0) = Tsatmin
                Temp(1) = Temp(0) 'Set the temps as equal so that the loop terminates
                complete = True
                Results(2) = 1
            End If
        End While

        ' Index 0 is the number of equilibrium evaluations.
        Results(0) = count
        Results(1) = Temp(0)

        LocateBubblePointTemperature_BisectionMethod_Multicomponent = Results

    End Function

    ''' <summary>
    ''' Locates the bubble point temperature using bisection method
    ''' </summary>
    ''' <param name="Tguess">Temperature (K)</param>
    ''' <param name="P">Pressure (Pa)</param>
    ''' <param name="z">Composition (molar basis) [0..1]</param>
    ''' <param name="Type">What to calculate ("Solids On";  "Solids Off") </param>
    ''' <param name="Resolution">Maximum error tolerance in the line location</param>
    ''' <param name="FailTemperature">Maximum deviation from the guess before the search is stopped (K)</param>
    ''' <param name="IgnorePureSaturationTemperatures">Ignores the pure saturation temperatues</param>
    ''' <returns>
    ''' Return(0): Number of iterations
    ''' Return(1): The bubble point temperature
    ''' Return(2): indicates that the gap was located
    ''' </returns>
    Public Function LocateBubblePointTemperature_BisectionMethod(ByRef params As CalculationData.CalculationParameters, ByVal Tguess As Double, ByVal P As Double, ByVal z() As Double, ByVal Type As String, ByVal Resolution As Double, ByVal FailTemperature As Double, ByVal IgnorePureSaturationTemperatures As Boolean)

        Dim TempRes As Double = Resolution 'Updates resolution index with the user entered value
        Dim gapfound As Boolean = False ' initial gap boolean
        Dim VF(0 To 2) As Double 'Vapour fractions of the temperature points
        Dim VLE_Results(,) As Double
        Dim GapStats(0 To 2) As Boolean
        Dim Complete As Boolean = False
        Dim Tsat_Low_Max(0 To 2) As Double

        ' The search starts with a bracket ±1 K around the guess, rounded to 3 decimals. For
        ' example, Tguess 300.12345 gives 299.123 and 301.123.
        Tsat_Low_Max(0) = Math.Round(Tguess - 1.0, 3)
        Tsat_Low_Max(1) = Math.Round(Tguess + 1.0, 3)
        'Initialize the bubble point temp
        GapStats(0) = False
        GapStats(1) = False

        Dim num As Integer = 0
        Dim NumNZC As Integer = 0

        For i = 0 To params.NComps
            If Not z(i) = 0 Then NumNZC += 1
        Next

        ' A feed with one non-zero component takes its temperature from VapourTemperature_Antoine
        ' and skips the search loop. The verification checks below still run.
        If NumNZC = 1 Then
            Tsat_Low_Max(0) = VapourTemperature_Antoine(params, z, P)
            Complete = True
        End If

        Dim PhaseState(0 To 2) As String
        Dim Tsat_Low_Current(0 To 2) As Double
        'Returns the minimum pure component (and pair in unsaturated conditions) saturation temperatures
        Dim FLSAT() As Double = FindLowestSaturationTemperature(params, P, z)
        ' Tsatmin sets the lowest allowed bracket end and Tsatmax the highest. FLSAT(2) is also
        ' the probe point of the final fallback.
        Dim Tsatmin As Double = FLSAT(0)
        Dim Tsatmax As Double = FLSAT(2) '3-Phase Saturation Temperature
        Dim FLASH As Double(,,)

        'Solids are handled using the stability method in the SLV framework
        Dim Names(0 To 2) As String
        ' These phase names are passed to the stability flash when solids are included.
        Names(0) = "VAP"
        Names(1) = "LIQ"
        Names(2) = "SOL"

        ' The lower end never starts below the lowest saturation temperature.
        If Tsat_Low_Max(0) < Tsatmin Then Tsat_Low_Max(0) = Tsatmin

        While Complete = False

            ' Unless ignored, a lower end below Tsatmin is clamped to it and taken as single-phase
            ' without a flash.
            If Tsatmin > Tsat_Low_Max(0) And IgnorePureSaturationTemperatures = False Then
                VF(0) = 0
                Tsat_Low_Max(0) = Tsatmin
                GapStats(0) = True
            End If

            'Examine the two temperature points of the gap
            For i = 0 To 1
                ' Only points marked not done are re-evaluated. A Type other than the two listed
                ' leaves VF unchanged.
                If GapStats(i) = False Then
                    If Type = "Solids Off" Then
                        VLE_Results = VapourLiquidEquilibrium(params, Tsat_Low_Max(i), P, z, "Check", params.BIP_Calculations)
                        VF(i) = VLE_Results(0, 0)
                    ElseIf Type = "Solids On" Then
                        'stabiltiy method single point verifier
                        FLASH = FlashCalculation_StabilityMethod(params, Names, Tsat_Low_Max(i), P, z, "Robust", 500, False)
                        VF(i) = FLASH(0, 0, 0)
                    End If
                End If

                'Vapour fractions of 0 or 1 indicate the single-phase region
                If VF(i) = 0 Or VF(i) = 1 Then
                    ' Only exact fractions of 0 or 1 count as single-phase.
                    PhaseState(i) = "Single-Phase"
                Else
                    PhaseState(i) = "Two-Phase"
                End If
            Next

            If PhaseState(0) = "Two-Phase" Then
                'The lower point is in the two-phase region: it becomes the upper end and the lower end is moved 15 K lower
                Tsat_Low_Max(1) = Tsat_Low_Max(0)
                VF(1) = VF(0)
                GapStats(1) = True
                PhaseState(1) = PhaseState(0)
                Tsat_Low_Max(0) -= 15.0
                GapStats(0) = False
                gapfound = True

            ElseIf PhaseState(0) = "Single-Phase" And PhaseState(1) = "Single-Phase" Then
                'Both points are single-phase: move the upper end up
                Tsat_Low_Max(0) = Tsat_Low_Max(0)
                ' With both points single-phase, the upper end rises 0.5 K per pass while the
                ' lower end stays put without re-evaluation. For example, 299/301 becomes
                ' 299/301.5.
                Tsat_Low_Max(1) += 0.5
                GapStats(0) = True
                GapStats(1) = False

            ElseIf PhaseState(0) = "Single-Phase" And PhaseState(1) = "Two-Phase" Then
                'The gap is located: narrow it down by taking the midpoint temperature
                gapfound = True
                ' Bisection keeps the lower end single-phase and the upper end two-phase. The
                ' midpoint replaces whichever end it matches.
                Tsat_Low_Max(2) = (Tsat_Low_Max(0) + Tsat_Low_Max(1)) / 2.0
                If Type = "Solids Off" Then
                    VLE_Results = VapourLiquidEquilibrium(params, Tsat_Low_Max(2), P, z, "Check", params.BIP_Calculations)
                    VF(2) = VLE_Results(0, 0)
                ElseIf Type = "Solids On" Then
                    FLASH = FlashCalculation_StabilityMethod(params, Names, Tsat_Low_Max(2), P, z, "Robust", 500, False)
                    VF(2) = FLASH(0, 0, 0)
                End If

                If VF(2) = 0 Or VF(2) = 1 Then
                    PhaseState(2) = "Single-Phase"
                Else
                    PhaseState(2) = "Two-Phase"
                End If

                If PhaseState(2) = "Single-Phase" Then
                    Tsat_Low_Max(0) = Tsat_Low_Max(2)
                    VF(0) = VF(2)
                ElseIf PhaseState(2) = "Two-Phase" Then
                    Tsat_Low_Max(1) = Tsat_Low_Max(2)
                    VF(1) = VF(2)
                End If
                GapStats(0) = True
                GapStats(1) = True
            End If

            'Checks to see if the gap is outside the saturation temperatures
            If Tsat_Low_Max(1) < Tsatmin Then
                ' An upper end below Tsatmin returns at once with Tsatmin and the flag set to 1,
                ' skipping the verification below.
                Tsat_Low_Max(1) = Tsatmin
                Tsat_Low_Max(0) = Tsatmin

                Tsat_Low_Current(0) = num

                Tsat_Low_Current(1) = Tsat_Low_Max(0)
                Tsat_Low_Current(2) = 1
                Return Tsat_Low_Current
            End If
            ' A lower end above Tsatmax returns at once with Tsatmax and the flag set to 1.
            If Tsat_Low_Max(0) > Tsatmax Then
                Tsat_Low_Max(1) = Tsatmax
                Tsat_Low_Max(0) = Tsatmax

                Tsat_Low_Current(0) = num

                Tsat_Low_Current(1) = Tsat_Low_Max(0)
                Tsat_Low_Current(2) = 1
                Return Tsat_Low_Current
            End If

            'Checks to see if the gap is within resolution
            If Math.Abs(Tsat_Low_Max(0) - Tsat_Low_Max(1)) <= TempRes Then
                ' A bracket no wider than the resolution counts as located, and the flag is set to
                ' 1.
                Complete = True

                Tsat_Low_Current(2) = 1

            End If

            num = num + 1

            ' A lower end outside 50–2000 K ends the search at the guess temperature, with the
            ' flag still set to 1.
            If (Tsat_Low_Max(0) < 50) Or (Tsat_Low_Max(0) > 2000) Then
                Tsat_Low_Max(0) = Tguess
                Tsat_Low_Max(1) = Tsat_Low_Max(0)
                Complete = True
                Tsat_Low_Current(2) = 1
            End If

            ' And binds tighter than Or here. The search fails when the bracket is wider than
            ' 3·FailTemperature or the upper end is more than FailTemperature from the guess, but
            ' only while no gap has been found; a reversed bracket fails in any case. For example,
            ' FailTemperature 10 K and guess 300 K fail once the upper end passes 310 K without a
            ' gap.
            If (Math.Abs(Tsat_Low_Max(0) - Tsat_Low_Max(1)) > FailTemperature * 3 Or Math.Abs(Tguess - Tsat_Low_Max(1)) > FailTemperature) And gapfound = False Or Tsat_Low_Max(0) > Tsat_Low_Max(1) Then
                'The search has failed: the gap is too wide or too far from the guess
                Complete = True
                Tsat_Low_Current(2) = 0
                Tsat_Low_Max(0) = Tguess
            End If

        End While


        ' The reported temperature is the lower end, which is single-phase.
        Tsat_Low_Current(0) = num
        Tsat_Low_Current(1) = Tsat_Low_Max(0)

        'Verify the located bubble point temperature: at +0.05 K and -0.05 K of the bubble point the phase behaviour must change
        VLE_Results = VapourLiquidEquilibrium(params, (Tsat_Low_Max(1) + 0.05), P, z, "Check", params.BIP_Calculations)

        ' With solids off, the point 0.05 K above the upper end must be two-phase; otherwise the
        ' located flag is cleared.
        If (VLE_Results(0, 0) = 0 Or VLE_Results(0, 0) = 1) And Type = "Solids Off" Then Tsat_Low_Current(2) = 0

        VLE_Results = VapourLiquidEquilibrium(params, (Tsat_Low_Max(1) - 0.05), P, z, "Check", params.BIP_Calculations)

        ' The point 0.05 K below must not show both a vapour fraction and a liquid fraction;
        ' otherwise the flag is cleared.
        If Not (VLE_Results(0, 0) = 0) And Not (VLE_Results(1, 0) = 0) And Type = "Solids Off" Then Tsat_Low_Current(2) = 0

        ' A near-zero vapour fraction at the upper end also clears the flag.
        If VF(1) < 0.00000001 And Type = "Solids Off" Then Tsat_Low_Current(2) = 0

        ' A cleared flag leads to a probe 0.01 K above FLSAT(2). Both outcomes set the flag back
        ' to 1, and index 1 is set to Tsatmin or FLSAT(2) depending on whether that probe shows
        ' both fractions.
        If Tsat_Low_Current(2) = 0 Then
            VLE_Results = VapourLiquidEquilibrium(params, FLSAT(2) + 0.01, P, z, "Check", params.BIP_Calculations)

            If Not (VLE_Results(0, 0) = 0) And Not (VLE_Results(1, 0) = 0) Then
                Tsat_Low_Current(2) = 1
                Tsat_Low_Current(1) = Tsatmin
            Else
                Tsat_Low_Current(2) = 1
                Tsat_Low_Current(1) = FLSAT(2)
            End If
        End If

        ' The function name is assigned instead of using Return. The three-element layout is the
        ' same as on the early returns.
        LocateBubblePointTemperature_BisectionMethod = Tsat_Low_Current

    End Function
#End Region

#Region "Verification of Line Locating Algorithms"

    ''' <summary>
    ''' Verifies the rusults of line location by finding the equlibrium phase fractions.
    ''' </summary>
    ''' <param name="z">Compositions (molar basis) [0..1]</param>
    ''' <param name="Teq">Temperature equilibrium (K)</param>
    ''' <param name="Peq">Pressure equilibrium (Pa)]</param>
    ''' <param name="FindWhat">Used to indicating if we are find the pressure or temperature vapour-liquid equilibrium ("Find Pressure" | "Find Temperature")</param>
    ''' <param name="Phase">Used to indicate the phase of the volume ("Vapour" | "Liquid")</param>
    ''' <returns>
    ''' Returns Nothing if FindWhat does not have a value ("Find Pressure" | "Find Temperature")
    ''' Index 0: The number of iterations 
    ''' Index 1: The temperature or pressure at equilibrium depending on FindWhat
    ''' Index 2-NComps: Composition (molar basis) depending on phase
    ''' </returns>
    ''' <remarks>
    ''' 1."Find Pressure" terminates if it tries to find values of less than -10000
    ''' 2."Find Temperature" terminates if it tries to find values of higher than 800 
    ''' 3.Both "Find Pressure" and "FInd temperature" terminates if converged 
    ''' </remarks>
    Function CheckEquilibriumPoint(ByRef params As CalculationData.CalculationParameters, ByVal z() As Double, ByVal Teq As Double, ByVal Peq As Double, ByVal FindWhat As String, ByVal Phase As String)

        ' This local array has the same name as the equilibrium function, so the calls below are
        ' qualified with EquilibriumCalculations.
        Dim VapourLiquidEquilibrium(,) As Double
        Dim vfrac(0 To 2), lfrac(0 To 2) As Double
        Dim completed(0 To 1) As Boolean
        Dim count As Single = 0
        Dim xi(0 To params.NComps), yi(0 To params.NComps) As Double
        ' NdVLE holds the pass count, the located temperature or pressure, and one composition
        ' with NComps+1 entries.
        Dim NdVLE(0 To params.NComps + 2) As Double

        completed(0) = False
        completed(1) = False

        'Finding the pressure at the given temperature that the vapour-liquid system is at equilbirium
        If FindWhat = "Find Pressure" Then

            Dim P(0 To 2) As Double
            ' The pressure search starts with a bracket of ±50 kPa, for example 0.95–1.05 MPa
            ' around 1 MPa.
            P(0) = Peq - 50000
            P(1) = Peq + 50000

            Dim T1 As Double = Teq
            Dim complete As Boolean = False

            While complete = False

                'Evaluate the pressure points that are not yet completed
                For i = 0 To 1
                    ' Only bracket ends marked not done are re-evaluated.
                    If Not completed(i) Then
                        VapourLiquidEquilibrium = EquilibriumCalculations.VapourLiquidEquilibrium(params, T1, P(i), z, "Standard", params.BIP_Calculations)
                        vfrac(i) = VapourLiquidEquilibrium(0, 0)
                        lfrac(i) = VapourLiquidEquilibrium(1, 0)

                    End If
                Next

                'If both points are two-phase, the range is moved up; if both are single-phase, the range is moved down; otherwise the range is bisected
                If Not vfrac(0) = 0 And Not vfrac(0) = 1 And Not vfrac(1) = 0 And Not vfrac(1) = 1 Then
                    ' When both ends are two-phase, the window slides up 50 kPa, and the old upper
                    ' end becomes a known lower end.
                    P(0) = P(1)
                    vfrac(0) = vfrac(1)
                    lfrac(0) = lfrac(1)
                    completed(0) = True
                    P(1) = P(0) + 50000
                    completed(1) = False
                ElseIf (vfrac(0) = 0 Or vfrac(0) = 1) And (vfrac(1) = 0 Or vfrac(1) = 1) Then
                    ' When both ends are single-phase, the window slides down 50 kPa, and the old
                    ' lower end becomes a known upper end.
                    P(1) = P(0)
                    vfrac(1) = vfrac(0)
                    lfrac(1) = lfrac(0)
                    completed(1) = True
                    P(0) = P(1) - 50000
                    completed(0) = False
                ElseIf Not vfrac(0) = 0 Or Not vfrac(0) = 1 And vfrac(1) = 0 Or vfrac(1) = 0 Then
                    ' The midpoint pressure is evaluated and replaces one end of the bracket.
                    P(2) = (P(0) + P(1)) / 2.0
                    VapourLiquidEquilibrium = EquilibriumCalculations.VapourLiquidEquilibrium(params, T1, P(2), z, "Standard", params.BIP_Calculations)
                    vfrac(2) = VapourLiquidEquilibrium(0, 0)
                    lfrac(2) = VapourLiquidEquilibrium(1, 0)

                    ' A two-phase midpoint replaces the lower end, otherwise the upper end.
                    If (Not vfrac(2) = 0) And (Not vfrac(1) = 1) Then
                        P(0) = P(2)
                        vfrac(0) = vfrac(2)
                        vfrac(0) = vfrac(2)
                    Else
                        P(1) = P(2)
                        vfrac(1) = vfrac(2)
                        vfrac(1) = vfrac(2)
                    End If
                    ' Both ends are now known, so the next pass evaluates only the midpoint.
                    completed(0) = True
                    completed(1) = True
                End If

                ' A bracket narrower than 100 Pa ends the search.
                If Math.Abs(P(0) - P(1)) < 100 Then complete = True
                count += 1

                If count > 100 Then complete = True
                ' The search also stops after 100 passes, or once both ends fall below −10 kPa
                ' after more than 5 passes.
                If P(0) < -10000 And P(1) < -10000 And count > 5 Then complete = True

            End While
            '________________________________________________________________________________________________

            'Calculate the equilibrium at the final pressure point
            If Not vfrac(1) = 0 And Not vfrac(1) = 1 Then
                ' The final compositions come from whichever bracket end is two-phase, upper end
                ' first.
                VapourLiquidEquilibrium = EquilibriumCalculations.VapourLiquidEquilibrium(params, T1, P(1), z, "Standard", params.BIP_Calculations)
            Else
                VapourLiquidEquilibrium = EquilibriumCalculations.VapourLiquidEquilibrium(params, T1, P(0), z, "Standard", params.BIP_Calculations)
            End If

            ' The reported pressure is the midpoint of the last bracket.
            NdVLE(0) = count
            'The final converged pressure
            NdVLE(1) = (P(0) + P(1)) / 2.0

        ElseIf FindWhat = "Find Temperature" Then

            Dim T(0 To 2) As Double
            ' The temperature search starts with a bracket of ±1 K around Teq.
            T(0) = Teq - 1
            T(1) = Teq + 1

            ' The pressure stays fixed at Peq for every evaluation.
            Dim P1 As Double = Peq 'Initializes pressure that the pseudoequilibrium exists at
            Dim complete As Boolean = False
            count = 0

            While complete = False

                'Evaluate the temperature points that are not yet completed
                For i = 0 To 1
                    If Not completed(i) Then
                        VapourLiquidEquilibrium = EquilibriumCalculations.VapourLiquidEquilibrium(params, T(i), P1, z, "Standard", params.BIP_Calculations)
                        vfrac(i) = VapourLiquidEquilibrium(0, 0)
                        lfrac(i) = VapourLiquidEquilibrium(1, 0)
                    End If
                Next

                'If both points are in the same region, the range is widened; otherwise the range is bisected
                If Not vfrac(0) = 0 And Not vfrac(0) = 1 And Not vfrac(1) = 0 And Not vfrac(1) = 1 Then
                    ' Two two-phase ends widen the bracket by 1 K on each side and re-evaluate
                    ' both, for example 299/301 becomes 298/302.
                    T(1) += 1
                    T(0) -= 1
                    completed(1) = False
                    completed(0) = False
                ElseIf (vfrac(0) = 0 Or vfrac(0) = 1) And (vfrac(1) = 0 Or vfrac(1) = 1) Then
                    ' Two single-phase ends widen the bracket in the same way, so the bracket
                    ' grows until it spans a phase change.
                    T(1) += 1
                    T(0) -= 1
                    completed(1) = False
                    completed(0) = False
                ElseIf Not vfrac(0) = 0 Or Not vfrac(0) = 1 And vfrac(1) = 0 Or Not vfrac(1) = 0 And Not vfrac(1) = 1 And (vfrac(0) = 0 Or vfrac(0) = 1) Then
                    ' The midpoint temperature is evaluated and replaces one end of the bracket.
                    T(2) = (T(0) + T(1)) / 2.0

                    VapourLiquidEquilibrium = EquilibriumCalculations.VapourLiquidEquilibrium(params, T(2), P1, z, "Standard", params.BIP_Calculations)
                    vfrac(2) = VapourLiquidEquilibrium(0, 0)
                    lfrac(2) = VapourLiquidEquilibrium(1, 0)

                    ' If the midpoint is in a different region from the upper end, it replaces the
                    ' lower end; otherwise it replaces the upper end. Either way the ends stay in
                    ' different regions.
                    If (Not vfrac(1) = 0 And Not vfrac(1) = 1) And (vfrac(2) = 0 Or vfrac(2) = 1) Or (vfrac(1) = 1 Or vfrac(1) = 0) And (Not vfrac(2) = 0 And Not vfrac(2) = 1) Then
                        T(0) = T(2)
                        vfrac(0) = vfrac(2)
                        vfrac(0) = vfrac(2)
                    Else
                        T(1) = T(2)
                        vfrac(1) = vfrac(2)
                        vfrac(1) = vfrac(2)
                    End If
                    completed(0) = True
                    completed(1) = True
                End If

                ' The lower end is floored at 110 K.
                If T(0) < 110 Then T(0) = 110
                ' A bracket narrower than 0.1 K ends the search.
                If Math.Abs(T(0) - T(1)) < 0.1 Then complete = True
                If T(1) > 800 Or count > 200 Then
                    ' Above 800 K or after 200 passes, both ends become 0.5, so the reported
                    ' temperature is the same 0.5 failure marker the Jacobian routines use.
                    complete = True
                    T(0) = 0.5
                    T(1) = 0.5
                End If
                count += 1
            End While

            'Calculate the equilibrium at the final temperature point
            If (Not vfrac(1) = 0) And (Not vfrac(1) = 1) Then
                ' The final compositions come from the two-phase end when the upper end is
                ' two-phase, otherwise from the lower end.
                VapourLiquidEquilibrium = EquilibriumCalculations.VapourLiquidEquilibrium(params, T(1), P1, z, "Standard", params.BIP_Calculations)
            Else
                VapourLiquidEquilibrium = EquilibriumCalculations.VapourLiquidEquilibrium(params, T(0), P1, z, "Standard", params.BIP_Calculations)
            End If

            NdVLE(0) = count
            ' The reported temperature is the midpoint of the last bracket.
            NdVLE(1) = (T(0) + T(1)) / 2.0

        Else
            ' Any FindWhat other than the two exact strings returns Nothing.
            Return Nothing
        End If

        'adds the composition, e.g., vapour or liquid to the returned array
        For i = 0 To params.NComps
            ' Row 0 of the last equilibrium call holds the vapour composition and row 1 the liquid
            ' composition.
            yi(i) = VapourLiquidEquilibrium(0, i + 1)
            xi(i) = VapourLiquidEquilibrium(1, i + 1)
        Next

        'The values of the composition array depends on the given phase state
        If Phase = "Vapour" Then
            ' "Vapour" returns the liquid composition and "Liquid" returns the vapour composition.
            ' The bubble-point caller passes "Liquid" and reads a vapour composition, as the
            ' Jacobian routine returns. Any other Phase leaves the composition entries at zero.
            For i = 0 To params.NComps
                NdVLE(2 + i) = xi(i)
            Next
        ElseIf Phase = "Liquid" Then
            For i = 0 To params.NComps
                NdVLE(2 + i) = yi(i)
            Next
        End If

        ' The layout matches the Jacobian routines: index 0 for passes, index 1 for the located
        ' value and index 2.. for the composition.
        Return NdVLE

    End Function

#End Region


End Module
