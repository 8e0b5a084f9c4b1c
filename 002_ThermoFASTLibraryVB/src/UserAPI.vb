Imports ThermoFAST_Library_VB.EquationsOfState
Imports ThermoFAST_Library_VB.PhysicalUnits
Imports ThermoFAST_Library_VB.CalculationData
Imports ThermoFAST_Library_VB.SolidCalculations

''' <summary>A collection of functions and classes accessible to an end user.</summary>
Public Module UserAPI

#Region "Publicly exposed classes facilitating API access"

    ''' <summary>Stores the critical point and phase boundary data of a mixture.</summary>
    Public Class PhaseEnvelopeData

        ''' <summary>The critical point values of <i>p</i>, <i>T</i>, <i>v</i> and <i>z</i>, respectively, are arranged in a 1×4 format.</summary>
        Public CriticalPoint() As Double
        ''' <summary>The bubble point curve. Each row holds <i>p</i>, <i>T</i>, followed by the molar volume and composition of the liquid phase and
        ''' the molar volume and composition of the vapour phase.</summary>
        Public BubblePointCurve(,) As Double
        ''' <summary>The dew point curve. Each row holds <i>p</i>, <i>T</i>, followed by the molar volume and composition of the vapour phase and
        ''' the molar volume and composition of the liquid phase.</summary>
        Public DewPointCurve(,) As Double

        ''' <summary>
        ''' Builds the envelope in one pass. It reads the first row of OverallComposition and, for
        ''' cubic equations of state, runs either the pure-component or the mixture envelope
        ''' routine. For the mixture routine it records Kill, StartingPointsFailed and a warning in
        ''' params.OutputMessage when the result looks incomplete. It then unpacks the returned 3-D
        ''' array into per-curve arrays and writes CriticalPoint, DewPointCurve and
        ''' BubblePointCurve, snapping points that sit at the critical point onto it. params is
        ''' modified, so the caller reads any warning from params.OutputMessage afterwards.
        ''' </summary>
        Sub New(ByVal params As CalculationParameters)

            ' Sized NComps + 1 because components are indexed 0 to NComps, matching the second
            ' index of OverallComposition.
            Dim Comps(params.NComps) As Double
            Dim k As Integer

            Dim Pcrit As Double, Tcrit As Double, Vcrit As Double, zcrit As Double
            ' Index is 1 and is always used as Index - 1, so only row 0 of OverallComposition is
            ' ever read here.
            Dim Index As Integer = 1
            ' This starting value is overwritten once the envelope array exists; the row count
            ' actually used is taken from CritPoint.
            Dim NoOfRows As Integer = params.OverallComposition.GetLength(1) - 1
            ' Starting at -1 makes the count end at (number of non-zero fractions) - 1, so 0 means
            ' exactly one component is present. Example: (0.7, 0, 0.3) ends at 1, a mixture; (0,
            ' 1, 0) ends at 0, a pure component.
            Dim NoOfValues As Integer = -1
            ' Layout as read below: the first index is the row, where row 0 holds the critical
            ' point (p, T, v and z at third index 0, 1, 2 and 4 of its first slot) and rows from 2
            ' onward hold curve points. The second index is 0 for the set copied into the dew
            ' curve and 1 for the set copied into the bubble curve. The third index selects p, T,
            ' two volumes and two compositions. Only the cubic branch replaces this initial array.
            Dim CritPoint(1, 2, 3) As Double
            ' Set 0 arrays, filled from second index 0 and later written into DewPointCurve; entry
            ' 0 is never assigned by the unpacking loop and so stays zero.
            Dim P1() As Double, T1() As Double, vL1() As Double, v1() As Double, zL1() As Double, z1() As Double
            ' Set 1 arrays, filled from second index 1 and later written into BubblePointCurve,
            ' with the same never-assigned zero entry 0.
            Dim P2() As Double, T2() As Double, v2() As Double, vL2() As Double, z2() As Double, zL2() As Double
            ' Shared by the dew and bubble branches and starting at 0, it holds the most recent
            ' index that either branch copied from the calculated arrays; the dew snapping test
            ' reads T1 at that index on the next pass.
            Dim DewSETMin As Integer

            ' Determining the composition entries that are non-zero and populating them onto the array 'Comps'. Only the compositions of the non-zero entries will be populated in Comps. 
            ' The remaining entries that were zero in the overall composition will remain as zero.
            For i = 0 To params.NComps
                ' Fractions are copied in component order, and each non-zero one is counted.
                Comps(i) = params.OverallComposition(Index - 1, i)
                If Comps(i) <> 0 Then
                    NoOfValues = NoOfValues + 1
                End If
            Next
            ' The count is reset and rebuilt by an identical loop, so its final value is the one
            ' that chooses between the pure-component and mixture routines.
            NoOfValues = -1
            For i = 0 To params.NComps
                Comps(i) = params.OverallComposition(Index - 1, i)
                If Comps(i) <> 0 Then
                    NoOfValues = NoOfValues + 1
                End If
            Next
            ' Comps is replaced by the array RemoveZeroEmpty_Double returns, and that array is
            ' what both envelope routines receive, with the active components set to match it.
            params.PopulateActiveComponentArrays_SpecificComposition(Comps)
            Comps = UtilityFunctions.RemoveZeroEmpty_Double(Comps)

            ' If the EOS is a cubic, we generate the phase envelope directly from the initial values at the starting point.

            If params.SelectedModel_EOS.Type = EOSModelType.Cubic Then

                ' A value of NoOfValues of zero corresponds to a pure component system, for which we use an alternative algorithm for phase envelope generation
                If NoOfValues = 0 Then

                    ' The pure-component path skips the critical-point plausibility test below but
                    ' still passes through the Kill check after it.
                    CritPoint = PhaseEnvelope.PhaseEnvelope_PureComponent(params, Comps)

                Else

                    ' The mixture path is checked for plausibility below only when the routine
                    ' returns an array; a Nothing result becomes an empty table and skips that test.
                    CritPoint = PhaseEnvelope.PhaseEnvelope(params, Comps, "NORMAL", False, False, 0, 0, True)

                    If CritPoint Is Nothing Then
                        ReDim CritPoint(1, 2, 3)
                    Else
                        ' A critical temperature of at most 0.1 or a critical pressure of at most
                        ' 0.5 is treated as no usable critical point. Kill is set, and the curve
                        ' sets are then inspected to tell a failed start from a partial run.
                        If (CritPoint(0, 0, 1) <= 0.1 Or CritPoint(0, 0, 0) <= 0.5) Then

                            params.Kill = True
                            ' Scans set 0 from row 1 for the first row with zero pressure,
                            ' stopping at the last row if there is none. Example: if rows 1 to 6
                            ' hold pressures and row 7 is zero, k ends at 7.
                            k = 1
                            Do Until CritPoint(k, 0, 0) = 0 Or k = CritPoint.GetLength(0) - 1
                                k = k + 1
                            Loop
                            ' The bubble set is scanned the same way only when the dew set ends
                            ' before row 20. If both end before row 20, the starting points are
                            ' judged to have failed; otherwise the run counts as a partial
                            ' envelope. Example: dew ends at 7 and bubble at 3, so it failed; if
                            ' dew ends at 50, it is partial whatever the bubble set holds.
                            If k < 20 Then
                                k = 1
                                Do Until CritPoint(k, 1, 0) = 0 Or k = CritPoint.GetLength(0) - 1
                                    k = k + 1
                                Loop
                                If k < 20 Then
                                    params.StartingPointsFailed = True
                                End If
                            End If

                        Else

                            ' A plausible critical point clears any Kill value that params already
                            ' held.
                            params.Kill = False

                        End If
                    End If
                End If

                ' Kill is read here for both cubic paths; for the pure-component path it is
                ' whatever value params holds at this point.
                If params.Kill = True Then

                    ' Kill is cleared once read, so the flag does not stay set in params. The
                    ' message is the only lasting sign for the caller. StartingPointsFailed is not
                    ' cleared here.
                    params.Kill = False

                    If params.StartingPointsFailed Then
                        params.OutputMessage = New CalculationOutputMessage("Initial values for the phase boundary algorithm could not be found for this mixture. The phase envelope has not been generated.", MsgBoxStyle.Critical, "User Warning!!")
                    Else
                        params.OutputMessage = New CalculationOutputMessage("The phase boundary algorithm did not converge at all points for this mixture. Only a partial envelope has been generated.", MsgBoxStyle.Critical, "User Warning!!")
                    End If
                End If

            End If

            ' Rows 0 and 1 of CritPoint are not curve points, so the arrays get NoOfRows + 1
            ' entries and entry i takes row i + 1. Example: 102 rows give NoOfRows = 100, arrays
            ' indexed 0 to 100, reading rows 2 to 101.
            NoOfRows = CritPoint.GetLength(0) - 2

            ' ReDim without Preserve gives fresh zero-filled arrays. That is what keeps entry 0 at
            ' zero, since the loop below starts at 1.
            ReDim P1(NoOfRows)
            ReDim T1(NoOfRows)
            ReDim vL1(NoOfRows)
            ReDim v1(NoOfRows)
            ReDim zL1(NoOfRows)
            ReDim z1(NoOfRows)
            ReDim P2(NoOfRows)
            ReDim T2(NoOfRows)
            ReDim v2(NoOfRows)
            ReDim vL2(NoOfRows)
            ReDim z2(NoOfRows)
            ReDim zL2(NoOfRows)

            For i = 1 To NoOfRows
                ' A zero pressure marks a missing point. The previous entry is repeated so the
                ' curve has no zero gaps, and at i = 1 this repeats the zero entry 0. Example: if
                ' rows 5 and 6 are zero, entries 4 and 5 both equal entry 3.
                If CritPoint(i + 1, 0, 0) = 0 Then
                    P1(i) = P1(i - 1)
                    T1(i) = T1(i - 1)
                    v1(i) = v1(i - 1)
                    vL1(i) = vL1(i - 1)
                    z1(i) = z1(i - 1)
                    zL1(i) = zL1(i - 1)
                Else
                    ' In set 0, third index 2 and 3 feed v1 and vL1, and third index 4 and 5 feed
                    ' z1 and zL1.
                    P1(i) = CritPoint(i + 1, 0, 0)
                    T1(i) = CritPoint(i + 1, 0, 1)
                    v1(i) = CritPoint(i + 1, 0, 2)
                    vL1(i) = CritPoint(i + 1, 0, 3)
                    z1(i) = CritPoint(i + 1, 0, 4)
                    zL1(i) = CritPoint(i + 1, 0, 5)
                End If
                If CritPoint(i + 1, 1, 0) = 0 Then
                    P2(i) = P2(i - 1)
                    T2(i) = T2(i - 1)
                    vL2(i) = vL2(i - 1)
                    v2(i) = v2(i - 1)
                    zL2(i) = zL2(i - 1)
                    z2(i) = z2(i - 1)
                Else
                    ' Set 1 is ordered differently: third index 2 and 4 feed vL2 and zL2, while 3
                    ' and 5 feed v2 and z2.
                    P2(i) = CritPoint(i + 1, 1, 0)
                    T2(i) = CritPoint(i + 1, 1, 1)
                    vL2(i) = CritPoint(i + 1, 1, 2)
                    v2(i) = CritPoint(i + 1, 1, 3)
                    zL2(i) = CritPoint(i + 1, 1, 4)
                    z2(i) = CritPoint(i + 1, 1, 5)
                End If
            Next i
            ' All four critical values come from row 0, first slot; third index 3 of that slot is
            ' not used.
            Pcrit = CritPoint(0, 0, 0)
            Tcrit = CritPoint(0, 0, 1)
            Vcrit = CritPoint(0, 0, 2)
            zcrit = CritPoint(0, 0, 4)

            ' Both curves get six columns per row and are zero-filled until written below.
            ReDim DewPointCurve(NoOfRows, 5)
            ReDim BubblePointCurve(NoOfRows, 5)
            ReDim CriticalPoint(3)

            ' A critical temperature of exactly 0 or 0.1 makes all four values NaN, so callers can
            ' detect a missing critical point with Double.IsNaN.
            If Tcrit <> 0 And Tcrit <> 0.1 Then
                CriticalPoint(0) = Pcrit
                CriticalPoint(1) = Tcrit
                CriticalPoint(2) = Vcrit
                CriticalPoint(3) = zcrit
            Else
                CriticalPoint(0) = Double.NaN
                CriticalPoint(1) = Double.NaN
                CriticalPoint(2) = Double.NaN
                CriticalPoint(3) = Double.NaN
            End If

            For i = 0 To NoOfRows
                ' The code first assigns the dew point curve values to the critical point if the temperatures at both points are approximately equal (assuming the dew pressures
                ' are also the same)
                If Math.Abs(Tcrit - T1(i)) < 0.1 And Math.Abs(Pcrit - P1(i)) < 0.5 And T1(DewSETMin) > 5 Then
                    ' The whole if-loop is written to handle the case where the program starts generating the phase envelope from the dew point curve. In such a case,
                    ' the initial point has a small molar volume. The if-loop essentially prevents this point from being assigned to the critical point. The subroutine will find
                    ' the critical point by comparing adjacent points in the phase envelope. It finds the critical point to lie between pairs of points where the molar volume
                    ' of one of the points is larger than the corresponding critical point molar volume and that of the other point is smaller than the critical point molar
                    ' volume. If specific to a system (ethane+water) this pair of points has a very small molar volume (<1cm3/mol), the critical deviation will not be properly
                    ' calculated. This issue will crop up only when the phase envelope is being generated from the bubble point curve and not the dew point curve (well, in 99.5%
                    ' of cases).

                    If Tcrit <> 0.1 Then
                        ' Both volume columns and both composition columns take the critical
                        ' values, since the two phases coincide at the critical point.
                        DewPointCurve(i, 0) = Pcrit
                        DewPointCurve(i, 1) = Tcrit
                        DewPointCurve(i, 2) = Vcrit
                        DewPointCurve(i, 3) = zcrit
                        DewPointCurve(i, 4) = Vcrit
                        DewPointCurve(i, 5) = zcrit
                    End If

                ElseIf i > 0 Then

                    ' If one of these temperatures is not equal to the critical point temperature and the pressure at the previous point is equal to the pressure at the critical
                    ' point, the presuumption made earlier is no longer true. This is a problematic region; the phase envelope has folded backwards at the critical point and here
                    ' there will exist two dew curve solutions - once which yields the stable dew solution and a metastable or guessed dew solution. In such a case, the program
                    ' stores only the stable values. This problem occurs when a new mixture is specified and the calculations are performed for the first time. When the mixture
                    ' is changed, the program automatically specifies the most recent results as initial values (from the file) and in such a case, the problem is avoided because the
                    ' preceding points's values affect the subsequent point's values. This predisposes the subsequent point to preferentially converge to the stable solution.
                    ' If (as mentioned earlier), the temperature at the point is not equal to the pressure at the last point in the problematic region, the dew solution, whether
                    ' stable or unstable, is stored in the array.

                    If DewPointCurve(i - 1, 0) = Pcrit And Tcrit <> 0.1 And Pcrit <> 0 And Tcrit <> 0 Then
                        ' Once a row holds exactly Pcrit, every later row becomes a copy of the
                        ' critical point. Each snapped row satisfies this test for the next one,
                        ' and the first branch snaps as well.
                        DewPointCurve(i, 0) = Pcrit
                        DewPointCurve(i, 1) = Tcrit
                        DewPointCurve(i, 2) = Vcrit
                        DewPointCurve(i, 3) = zcrit
                        DewPointCurve(i, 4) = Vcrit
                        DewPointCurve(i, 5) = zcrit


                    Else

                        ' The current calculated point is copied, and its index is recorded for
                        ' the next pass's snapping test.
                        DewSETMin = i

                        ' Dew curve columns are p, T, v1, z1, vL1, zL1, so each phase's volume is
                        ' followed by its composition.
                        DewPointCurve(i, 0) = P1(DewSETMin)
                        DewPointCurve(i, 1) = T1(DewSETMin)
                        DewPointCurve(i, 2) = v1(DewSETMin)
                        DewPointCurve(i, 3) = z1(DewSETMin)
                        DewPointCurve(i, 4) = vL1(DewSETMin)
                        DewPointCurve(i, 5) = zL1(DewSETMin)

                        ' The jump check starts at i = 2 because row 0 is all zeros, and its
                        ' temperature of 0 would otherwise reject almost every first real point.
                        If i > 1 Then
                            ' In this if-loop, there is only a single constraint applied - that is the two temperatures at the current and preceding point must be within 2K for the
                            ' calculated values to be stored into the current point. This constraint handles the case where an older folded section (crunched earlier) is unfolded into
                            ' the same plot.
                            If Math.Abs(DewPointCurve(i - 1, 1) - DewPointCurve(i, 1)) > 2 Then

                                ' A temperature jump of more than 2 from the previous row discards
                                ' this point and repeats the previous row instead, column for
                                ' column. Example: a previous T of 300.0 and a current T of 303.5
                                ' are replaced; a current T of 301.5 is kept.
                                DewPointCurve(i, 0) = DewPointCurve(i - 1, 0)
                                DewPointCurve(i, 1) = DewPointCurve(i - 1, 1)
                                DewPointCurve(i, 2) = DewPointCurve(i - 1, 2)
                                DewPointCurve(i, 3) = DewPointCurve(i - 1, 3)
                                DewPointCurve(i, 4) = DewPointCurve(i - 1, 4)
                                DewPointCurve(i, 5) = DewPointCurve(i - 1, 5)

                            End If
                        End If
                    End If
                Else

                    ' Whenever i equals 0, we will necessarily append the values from the calculated to the unknown curve.
                    DewSETMin = i

                    ' This branch runs only at i = 0 and copies entry 0 of the set 0 arrays, which
                    ' is never filled, so row 0 is all zeros.
                    DewPointCurve(i, 0) = P1(DewSETMin)
                    DewPointCurve(i, 1) = T1(DewSETMin)
                    DewPointCurve(i, 2) = v1(DewSETMin)
                    DewPointCurve(i, 3) = z1(DewSETMin)
                    DewPointCurve(i, 4) = vL1(DewSETMin)
                    DewPointCurve(i, 5) = zL1(DewSETMin)

                End If

                ' Similar set of if-else statements to deal with the bubble point curve.
                If Math.Abs(Tcrit - T2(i)) < 0.1 And Math.Abs(Pcrit - P2(i)) < 0.5 And params.SelectedModel_MixingRule <> MR_Inbuilt Then
                    ' The bubble test does not look at DewSETMin; instead it is disabled whenever
                    ' the mixing rule is MR_Inbuilt.
                    If Tcrit <> 0.1 Then
                        BubblePointCurve(i, 0) = Pcrit
                        BubblePointCurve(i, 1) = Tcrit
                        BubblePointCurve(i, 2) = Vcrit
                        BubblePointCurve(i, 3) = zcrit
                        BubblePointCurve(i, 4) = Vcrit
                        BubblePointCurve(i, 5) = zcrit
                    End If
                ElseIf i > 0 Then

                    ' This is the same propagation as on the dew curve: once a bubble row equals
                    ' Pcrit exactly, every later row is the critical point. There is no 2-degree
                    ' jump check on this curve.
                    If BubblePointCurve(i - 1, 0) = Pcrit And Tcrit <> 0.1 And Pcrit <> 0 And Tcrit <> 0 Then

                        BubblePointCurve(i, 0) = Pcrit
                        BubblePointCurve(i, 1) = Tcrit
                        BubblePointCurve(i, 2) = Vcrit
                        BubblePointCurve(i, 3) = zcrit
                        BubblePointCurve(i, 4) = Vcrit
                        BubblePointCurve(i, 5) = zcrit
                    Else

                        ' Setting DewSETMin here as well means the next dew snapping test reads T1
                        ' at the index last copied by either curve.
                        DewSETMin = i

                        ' Bubble curve columns are p, T, vL2, zL2, v2, z2.
                        BubblePointCurve(i, 0) = P2(DewSETMin)
                        BubblePointCurve(i, 1) = T2(DewSETMin)
                        BubblePointCurve(i, 2) = vL2(DewSETMin)
                        BubblePointCurve(i, 3) = zL2(DewSETMin)
                        BubblePointCurve(i, 4) = v2(DewSETMin)
                        BubblePointCurve(i, 5) = z2(DewSETMin)

                    End If
                Else

                    DewSETMin = i

                    ' This branch runs only at i = 0 and writes the never-filled entry 0, giving a
                    ' zero row.
                    BubblePointCurve(i, 0) = P2(DewSETMin)
                    BubblePointCurve(i, 1) = T2(DewSETMin)
                    BubblePointCurve(i, 2) = vL2(DewSETMin)
                    BubblePointCurve(i, 3) = zL2(DewSETMin)
                    BubblePointCurve(i, 4) = v2(DewSETMin)
                    BubblePointCurve(i, 5) = z2(DewSETMin)

                End If
            Next i

            ' If the mixture is a pure component, the two phase boundary curves will be identical. If so, we copy the values of the bubble point curve to the dew point curve.
            If params.NComps = 0 Then
                ' NComps = 0 means a single component slot, so the dew curve is overwritten by the
                ' bubble curve, including the bubble curve's snapping results.
                For i = 0 To BubblePointCurve.GetLength(0) - 1
                    For j = 0 To BubblePointCurve.GetLength(1) - 1
                        DewPointCurve(i, j) = BubblePointCurve(i, j)
                    Next
                Next
            End If
            ' Both curves are replaced by the arrays DeleteZeroOrDuplicateRows returns, so their
            ' final row counts are set by that routine rather than by NoOfRows.
            BubblePointCurve = UtilityFunctions.DeleteZeroOrDuplicateRows(BubblePointCurve)
            DewPointCurve = UtilityFunctions.DeleteZeroOrDuplicateRows(DewPointCurve)

        End Sub

    End Class


    ''' <summary>Performs PT Flash calculation on the arguments specified by the user and returns the results of the calculation. The returned value is a 3D array of double precision real numbers.</summary>
    ''' <remarks>This routine needs to be used only from within the Excel interface provided. The function will not work if an attempt is made to call this routine
    ''' directly from within VBA.</remarks>
    ''' <param name="Components">The component names to be considered in the flash calculation are specified in the form as a string array.</param>
    ''' <param name="Weights">The weight fractions of the components considered.</param>
    ''' <param name="Pressure">The pressure at which the Flash calculations are to be performed. When the input unit set is specified, this value needs to be in the unit of pressure as specified by the user.
    ''' Otherwise, this value needs to be in the Sl unit, i.e. megapascals.</param>
    ''' <param name="Temperature">The temperature at which the Flash calculations are to be performed. When the input unit set is specified, this value needs to be in the unit of temperature as specified by the user.
    ''' Otherwise, this value needs to be in the Sl unit, i.e. kelvin.</param>
    ''' <param name="eosModelId">The ID of the type of the model for the equation of state to be used for performing the flash calculations. A list of all the models that can be
    ''' used here can be found in <see cref="EquationOfStateModel.IDs"/>.</param>
    ''' <param name="TurnOffSolids">If <b>true</b>, solid phises will be neglected. If <b>false</b>, the presence of solid phases will be identified and the results will include
    ''' the mass (weight) and composition of solid phases present beside the vapour and liquid phases.</param>
    ''' <param name="UnitSet">If <b>Nothing</b>, all the properties are calculated and stored in Sl units. However, for all the data that has an associated unit type (pressure, temperature,
    ''' or molar/mass/volume density), the user could call the data into the worksheet in any unit of their choice. For this, the arguments <paramref name="Temperature"/>, <paramref name="Pressure"/>
    ''' and, if specified, the required Density unit type enumeration of the <see cref="PhysicalUnitSet"/> structure should contain the unit type to which the parameters should be converted to before
    ''' storing into the worksheet. The unit of <paramref name="Density"/> should be specified in the UnitSet structure depending on whether molar or mass density was specified for the density option inputs.</param>
    ''' <returns>A double precision number array of <i>x</i>(<i>y</i>,<i>z</i>), where <i>x</i>, <i>y</i> and <i>z</i> vary from 0 to 0, 0 to 4, and 0 to (the total number of components +5) respectively.
    ''' Hence the first value <i>x</i>, corresponding to the number of point values returned, varies from 0 to 0. The meaning of the values stored in <i>y</i> and <i>z</i> are described in full in the
    ''' Table of Returned Values in the Returned Results section of the User's Guide on the ThermoFAST wiki.
    ''' </returns>
    Public Function PTFlash(ByVal Components() As String, ByVal Weights() As Double, ByVal Pressure As Double, ByVal Temperature As Double, ByVal eosModelId As Integer, ByVal TurnOffSolids As Boolean, Optional UnitSet As PhysicalUnitSet = Nothing) As Double(,,)
        ' Inputs given in UnitSet units are converted to megapascals and kelvin; without a UnitSet
        ' they are taken as already in those units.
        If UnitSet IsNot Nothing Then
            Pressure = ConvertPhysicalUnit(Pressure, UnitSet.Pressure, Megapascals)
            Temperature = ConvertPhysicalUnit(Temperature, UnitSet.Temperature, Kelvin)
        End If

        ' A new CalculationParameters object is built on every call, so nothing carries over
        ' between calls.
        Dim params As New CalculationParameters
        params.FlashType = "Flash"
        ' Solids are switched off only when asked; otherwise the solid model keeps the default set
        ' by CalculationParameters.
        If TurnOffSolids = True Then
            params.SelectedModel_SolidEquilibrium = SE_TurnOffSolids
        End If
        params.SelectedModel_EOS = EquationOfStateModel.FromID(eosModelId)
        params.SetMixtureComposition(Components, Weights)
        ' Only index 0 is set, so a single pressure-temperature point is calculated.
        params.Pressure(0) = Pressure
        params.Temperature(0) = Temperature

        ' The cleaning step zeroes empty columns, packs column 2 into column 1 and normalises
        ' compositions before any unit conversion.
        Dim result(,,) As Double = CleanedFlashCalculations(params)

        If Not UnitSet Is Nothing Then
            ' Each index of the second dimension is one result column. Its third index holds a
            ' molar density at 0, an amount at 1 and mole fractions from 2 to NComps + 2.
            Dim numPts = result.GetLength(1)
            Dim molarMass As Double() = New Double(numPts - 1) {}
            Dim overallMolarVolume As Double() = New Double(numPts - 1) {}
            ' The mole fractions are read first, because both the density conversion and the mean
            ' molar mass need them before they are overwritten.
            For pt = 0 To numPts - 1
                Dim comp As Double() = New Double(params.NComps) {}
                For i = 0 To params.NComps
                    comp(i) = result(0, pt, i + 2)
                Next
                ' The density is converted from kmol/m³ using that column's own composition, so
                ' each mass density reflects that column's mixture.
                result(0, pt, 0) = ConvertDensity(result(0, pt, 0), comp, params.MWi, KilomolesPerCubicMetre, UnitSet.Density)
                For i = 0 To params.NComps
                    ' Mean molar mass is the sum of x_i·MW_i. Example: x = (0.5, 0.5) and MW =
                    ' (16, 44) give 30.
                    molarMass(pt) += comp(i) * params.MWi(i)
                Next
                ' Column 1 is collected across all points so it can be converted in one step after
                ' the loop.
                overallMolarVolume(pt) = result(0, pt, 1)
                ' Mole fractions are converted to the requested composition type and written back
                ' into indexes 2 onward.
                comp = ConvertComposition(comp, params.MWi, PhysicalUnitType.MolarComposition, UnitSet.Composition.Type)
                For i = 0 To params.NComps
                    result(0, pt, i + 2) = comp(i)
                Next
            Next
            ' The column 1 values of all points are converted as one vector, with each point's
            ' mean molar mass as its weight, so amounts across columns convert the same way
            ' component fractions do.
            overallMolarVolume = ConvertComposition(overallMolarVolume, molarMass, PhysicalUnitType.MolarComposition, UnitSet.Composition.Type)
            For pt = 0 To numPts - 1
                result(0, pt, 1) = overallMolarVolume(pt)
            Next
        End If

        Return result
    End Function

    ''' <summary>Performs a Flash calculation for a two-phase vapour-liquid system to determine the dew point temperature. The returned value is a double precision real number.</summary>
    ''' <remarks>This routine needs to be used only from within the Excel interface provided. The function will not work if an attempt is made to call this routine
    ''' directly from within VBA.</remarks>
    ''' <param name="Components">The component names to be considered in the flash calculation are specified in the form as a string array.</param>
    ''' <param name="Weights">The weight fractions of the components considered.</param>
    ''' <param name="Pressure">The pressure at which the Flash calculations are to be performed. When the input unit set is specified, this value needs to be in the unit of pressure as specified by the user.
    ''' Otherwise, this value needs to be in the Sl unit, i.e. megapascals.</param>
    ''' <param name="eosModelId">The ID of the type of the model for the equation of state to be used for performing the flash calculations. A list of all the models that can be
    ''' used here can be found in <see cref="EquationOfStateModel.IDs"/>.</param>
    ''' <param name="TurnOffSolids">If <b>true</b>, solid phises will be neglected. If <b>false</b>, the presence of solid phases will be identified and the results will include
    ''' the mass (weight) and composition of solid phases present beside the vapour and liquid phases.</param>
    ''' <param name="UnitSet">If <b>Nothing</b>, all the properties are calculated and stored in Sl units. However, for all the data that has an associated unit type (pressure, temperature,
    ''' or molar/mass/volume density), the user could call the data into the worksheet in any unit of their choice. For this, the arguments <paramref name="Temperature"/>, <paramref name="Pressure"/>
    ''' and, if specified, the required Density unit type enumeration of the <see cref="PhysicalUnitSet"/> structure should contain the unit type to which the parameters should be converted to before
    ''' storing into the worksheet. The unit of <paramref name="Density"/> should be specified in the UnitSet structure depending on whether molar or mass density was specified for the density option inputs.</param>
    ''' <returns>The dew point temperature in the unit as specified by the UnitSet structure (in SI units if the UnitSet structure is not specified). If the locus of calculated values
    ''' as well as the results of the flash calculation performed are required, these could be obtained using the Flash function with Parameter Type as Temperature-Pressure and Flash Type as Dew Point.</returns>
    Public Function DewPointT(ByVal Components() As String, ByVal Weights() As Double, ByVal Pressure As Double, ByVal eosModelId As Integer, ByVal TurnOffSolids As Boolean, Optional UnitSet As PhysicalUnitSet = Nothing) As Double
        If UnitSet IsNot Nothing Then
            Pressure = ConvertPhysicalUnit(Pressure, UnitSet.Pressure, Megapascals)
        End If

        Dim params As New CalculationParameters
        ' The flash type selects the dew calculation; the pressure is given, and the temperature
        ' is the unknown.
        params.FlashType = "Dew"
        If TurnOffSolids = True Then
            params.SelectedModel_SolidEquilibrium = SE_TurnOffSolids
        End If
        params.SelectedModel_EOS = EquationOfStateModel.FromID(eosModelId)
        params.SetMixtureComposition(Components, Weights)
        params.Pressure(0) = Pressure
        ' Temperature 0 leaves the temperature unset; the answer is read back from
        ' params.Temperature(0) after the call.
        params.Temperature(0) = 0

        ' The return value is discarded; only the temperature left in params is used.
        FlashCalculations(params)
        Dim result As Double = params.Temperature(0)

        If Not UnitSet Is Nothing Then
            ' The solved temperature is in kelvin and is converted to the requested unit.
            result = ConvertPhysicalUnit(result, Kelvin, UnitSet.Temperature)
        End If

        Return result
    End Function

    ''' <summary>Performs a Flash calculation for a two-phase vapour-liquid system to determine the dew point pressure. The returned value is a double precision real number.</summary>
    ''' <remarks>This routine needs to be used only from within the Excel interface provided. The function will not work if an attempt is made to call this routine
    ''' directly from within VBA.</remarks>
    ''' <param name="Components">The component names to be considered in the flash calculation are specified in the form as a string array.</param>
    ''' <param name="Weights">The weight fractions of the components considered.</param>
    ''' <param name="Temperature">The temperature at which the Flash calculations are to be performed. When the input unit set is specified, this value needs to be in the unit of temperature as specified by the user.
    ''' Otherwise, this value needs to be in the Sl unit, i.e. kelvin.</param>
    ''' <param name="eosModelId">The ID of the type of the model for the equation of state to be used for performing the flash calculations. A list of all the models that can be
    ''' used here can be found in <see cref="EquationOfStateModel.IDs"/>.</param>
    ''' <param name="TurnOffSolids">If <b>true</b>, solid phises will be neglected. If <b>false</b>, the presence of solid phases will be identified and the results will include
    ''' the mass (weight) and composition of solid phases present beside the vapour and liquid phases.</param>
    ''' <param name="UnitSet">If <b>Nothing</b>, all the properties are calculated and stored in Sl units. However, for all the data that has an associated unit type (pressure, temperature,
    ''' or molar/mass/volume density), the user could call the data into the worksheet in any unit of their choice. For this, the arguments <paramref name="Temperature"/>, <paramref name="Pressure"/>
    ''' and, if specified, the required Density unit type enumeration of the <see cref="PhysicalUnitSet"/> structure should contain the unit type to which the parameters should be converted to before
    ''' storing into the worksheet. The unit of <paramref name="Density"/> should be specified in the UnitSet structure depending on whether molar or mass density was specified for the density option inputs.</param>
    ''' <returns>The dew point pressure in the unit as specified by the UnitSet structure (in SI units if UnitSet structure is not specified). If the locus of calculated values
    ''' as well as the results of the flash calculation performed are required, these could be obtained using the Flash function with Parameter Type as Temperature-Pressure and Flash Type as Dew Point.</returns>
    Public Function DewPointP(ByVal Components() As String, ByVal Weights() As Double, ByVal Temperature As Double, ByVal eosModelId As Integer, ByVal TurnOffSolids As Boolean, Optional UnitSet As PhysicalUnitSet = Nothing) As Double
        If UnitSet IsNot Nothing Then
            ' Here the temperature is given and the pressure is the unknown.
            Temperature = ConvertPhysicalUnit(Temperature, UnitSet.Temperature, Kelvin)
        End If

        Dim params As New CalculationParameters
        params.FlashType = "Dew"
        If TurnOffSolids = True Then
            params.SelectedModel_SolidEquilibrium = SE_TurnOffSolids
        End If
        params.SelectedModel_EOS = EquationOfStateModel.FromID(eosModelId)
        params.SetMixtureComposition(Components, Weights)
        ' Pressure 0 leaves the pressure unset; the answer is read back from params.Pressure(0)
        ' after the call.
        params.Pressure(0) = 0
        params.Temperature(0) = Temperature

        FlashCalculations(params)
        Dim result As Double = params.Pressure(0)

        If Not UnitSet Is Nothing Then
            ' The solved value is converted from pascals to the requested pressure unit.
            result = ConvertPhysicalUnit(result, Pascals, UnitSet.Pressure)
        End If

        Return result
    End Function

    ''' <summary>Performs a Flash calculation for a two-phase vapour-liquid system to determine the bubble point temperature. The returned value is a double precision real number.</summary>
    ''' <remarks>This routine needs to be used only from within the Excel interface provided. The function will not work if an attempt is made to call this routine
    ''' directly from within VBA.</remarks>
    ''' <param name="Components">The component names to be considered in the flash calculation are specified in the form as a string array.</param>
    ''' <param name="Weights">The weight fractions of the components considered.</param>
    ''' <param name="Pressure">The pressure at which the Flash calculations  are to be performed. When the input unit set is specified, this value needs to be in the unit of pressure as specified by the user.
    ''' Otherwise, this value needs to be in the Sl unit, i.e. megapascals.</param>
    ''' <param name="eosModelId">The ID of the type of the model for the equation of state to be used for performing the flash calculations. A list of all the models that can be
    ''' used here can be found in <see cref="EquationOfStateModel.IDs"/>.</param>
    ''' <param name="TurnOffSolids">If <b>true</b>, solid phises will be neglected. If <b>false</b>, the presence of solid phases will be identified and the results will include
    ''' the mass (weight) and composition of solid phases present beside the vapour and liquid phases.</param>
    ''' <param name="UnitSet">If <b>Nothing</b>, all the properties are calculated and stored in Sl units. However, for all the data that has an associated unit type (pressure, temperature,
    ''' or molar/mass/volume density), the user could call the data into the worksheet in any unit of their choice. For this, the arguments <paramref name="Temperature"/>, <paramref name="Pressure"/>
    ''' and, if specified, the required Density unit type enumeration of the <see cref="PhysicalUnitSet"/> structure should contain the unit type to which the parameters should be converted to before
    ''' storing into the worksheet. The unit of <paramref name="Density"/> should be specified in the UnitSet structure depending on whether molar or mass density was specified for the density option inputs.</param>
    ''' <returns>The bubble point temperature in the unit as specified by the UnitSet structure (in SI units if UnitSet structure is not specified). If the locus of calculated values
    ''' as well as the results of the flash calculation performed are required, these could be obtained using the Flash function with Parameter Type as Temperature-Pressure and Flash Type as Bubble Point.</returns>
    Public Function BubblePointT(ByVal Components() As String, ByVal Weights() As Double, ByVal Pressure As Double, ByVal eosModelId As Integer, ByVal TurnOffSolids As Boolean, Optional UnitSet As PhysicalUnitSet = Nothing) As Double
        If UnitSet IsNot Nothing Then
            Pressure = ConvertPhysicalUnit(Pressure, UnitSet.Pressure, Megapascals)
        End If

        Dim params As New CalculationParameters
        ' This follows the same flow as DewPointT, with the bubble flash type selected.
        params.FlashType = "Bubble"
        If TurnOffSolids = True Then
            params.SelectedModel_SolidEquilibrium = SE_TurnOffSolids
        End If
        params.SelectedModel_EOS = EquationOfStateModel.FromID(eosModelId)
        params.SetMixtureComposition(Components, Weights)
        params.Pressure(0) = Pressure
        params.Temperature(0) = 0

        FlashCalculations(params)
        ' The bubble temperature is read from params after the call, as with the dew functions.
        Dim result As Double = params.Temperature(0)

        If Not UnitSet Is Nothing Then
            result = ConvertPhysicalUnit(result, Kelvin, UnitSet.Temperature)
        End If

        Return result
    End Function

    ''' <summary>Performs a Flash calculation for a two-phase vapour-liquid system to determine the bubble point pressure. The returned value is a double precision real number.</summary>
    ''' <remarks>This routine needs to be used only from within the Excel interface provided. The function will not work if an attempt is made to call this routine
    ''' directly from within VBA.</remarks>
    ''' <param name="Components">The component names to be considered in the flash calculation are specified in the form as a string array.</param>
    ''' <param name="Weights">The weight fractions of the components considered.</param>
    ''' <param name="Temperature">The temperature at which the Flash calculations  are to be performed. When the input unit set is specified, this value needs to be in the unit of temperature as specified by the user.
    ''' Otherwise, this value needs to be in the Sl unit, i.e. kelvin.</param>
    ''' <param name="eosModelId">The ID of the type of the model for the equation of state to be used for performing the flash calculations. A list of all the models that can be
    ''' used here can be found in <see cref="EquationOfStateModel.IDs"/>.</param>
    ''' <param name="TurnOffSolids">If <b>true</b>, solid phises will be neglected. If <b>false</b>, the presence of solid phases will be identified and the results will include
    ''' the mass (weight) and composition of solid phases present beside the vapour and liquid phases.</param>
    ''' <param name="UnitSet">If <b>Nothing</b>, all the properties are calculated and stored in Sl units. However, for all the data that has an associated unit type (pressure, temperature,
    ''' or molar/mass/volume density), the user could call the data into the worksheet in any unit of their choice. For this, the arguments <paramref name="Temperature"/>, <paramref name="Pressure"/>
    ''' and, if specified, the required Density unit type enumeration of the <see cref="PhysicalUnitSet"/> structure should contain the unit type to which the parameters should be converted to before
    ''' storing into the worksheet. The unit of <paramref name="Density"/> should be specified in the UnitSet structure depending on whether molar or mass density was specified for the density option inputs.</param>
    ''' <returns>The bubble point pressure in the unit as specified by the UnitSet structure (in SI units if UnitSet structure is not specified). If the locus of calculated values
    ''' as well as the results of the flash calculation performed are required, these could be obtained using the Flash function with Parameter Type as Temperature-Pressure and Flash Type as Bubble Point.</returns>
    Public Function BubblePointP(ByVal Components() As String, ByVal Weights() As Double, ByVal Temperature As Double, ByVal eosModelId As Integer, ByVal TurnOffSolids As Boolean, Optional UnitSet As PhysicalUnitSet = Nothing) As Double
        If UnitSet IsNot Nothing Then
            Temperature = ConvertPhysicalUnit(Temperature, UnitSet.Temperature, Kelvin)
        End If

        Dim params As New CalculationParameters
        ' This follows the same flow as DewPointP, with the bubble flash type selected.
        params.FlashType = "Bubble"
        If TurnOffSolids = True Then
            params.SelectedModel_SolidEquilibrium = SE_TurnOffSolids
        End If
        params.SelectedModel_EOS = EquationOfStateModel.FromID(eosModelId)
        params.SetMixtureComposition(Components, Weights)
        params.Pressure(0) = 0
        params.Temperature(0) = Temperature

        FlashCalculations(params)
        Dim result As Double = params.Pressure(0)

        If Not UnitSet Is Nothing Then
            ' The solved value is converted from pascals to the requested pressure unit.
            result = ConvertPhysicalUnit(result, Pascals, UnitSet.Pressure)
        End If

        Return result
    End Function

    ''' <summary>Performs solid-liquid (SL) or vapour-solid (VS) equilibrium flash calculation using the arguments provided by the user and returns the results of the calculation. The returned value is a 3-D string array.</summary>
    ''' <remarks>This routine needs to be used only from within the Excel interface provided. The function will not work if an attempt is made to call this routine
    ''' directly from within VBA.</remarks>
    ''' <param name="Components">The component names to be considered in the flash calculation are specified in the form as a string array.</param>
    ''' <param name="Weights">The weight fractions of the components considered.</param>
    ''' <param name="Pressure">The pressure at which the Flash calculations are to be performed. When the input unit set is specified, this value needs to be in the unit of pressure as specified by the user.
    ''' Otherwise, this value needs to be in the Sl unit, i.e. megapascals.</param>
    ''' <param name="eosModelId">The ID of the type of the model for the equation of state to be used for performing the flash calculations. A list of all the models that can be
    ''' used here can be found in <see cref="EquationOfStateModel.IDs"/>.</param>
    ''' <param name="UnitSet">If <b>Nothing</b>, all the properties are calculated and stored in Sl units. However, for all the data that has an associated unit type (pressure, temperature,
    ''' or molar/mass/volume density), the user could call the data into the worksheet in any unit of their choice. For this, the arguments <paramref name="Temperature"/>, <paramref name="Pressure"/>
    ''' and, if specified, the required Density unit type enumeration of the <see cref="PhysicalUnitSet"/> structure should contain the unit type to which the parameters should be converted to before
    ''' storing into the worksheet. The unit of <paramref name="Density"/> should be specified in the UnitSet structure depending on whether molar or mass density was specified for the density option inputs.</param>
    ''' <returns>A string type array of x(y,z), where x, y and z vary from 0 to 0, 0 to 4, and 0 to (the total number of components +4) respectively.
    ''' Hence the first value x, corresponding to the number of point values returned, varies from 0 to 0. The meaning of the values stored in y and z are described in full in the
    ''' Table of Returned Values in the Returned Results section of the User's Guide on the ThermoFAST wiki.
    ''' </returns>
    Public Function SolidTemperature(ByVal Components() As String, ByVal Weights() As Double, ByVal Pressure As Double, ByVal eosModelId As Integer, Optional UnitSet As PhysicalUnitSet = Nothing) As String(,,)

        If UnitSet IsNot Nothing Then
            Pressure = ConvertPhysicalUnit(Pressure, UnitSet.Pressure, Megapascals)
        End If

        Dim params As New CalculationParameters
        params.SelectedModel_EOS = EquationOfStateModel.FromID(eosModelId)
        params.BIP_Calculations = BIPType.SLE ' SolidTemperature function exists to solve only liquid-solid and vapour-solid calculations.
        params.SetMixtureComposition(Components, Weights)
        ' No temperature is set; the solid temperature comes back in column 1 of the result.
        params.Pressure(0) = Pressure

        ' Marks the single point as one where a solid condition is to be calculated.
        params.SolidConditionExists(0) = True

        ' Results come back as strings, so numbers are parsed with CType and written back through
        ' implicit string conversion.
        Dim result(,,) As String = SolidTemperatureCalculations(params)

        If Not UnitSet Is Nothing Then
            For pt = 0 To result.GetLength(1) - 1
                ' Points with Nothing in column 0 are left untouched, so empty result columns pass
                ' through unconverted.
                If result(0, pt, 0) IsNot Nothing Then
                    ' Column 1 is parsed, converted from kelvin to the requested unit and stored
                    ' back as a string.
                    result(0, pt, 1) = ConvertPhysicalUnit(CType(result(0, pt, 1), Double), Kelvin, UnitSet.Temperature)

                    ' Only a mass composition request rewrites columns 3 and 4; any other type
                    ' leaves the molar values as calculated.
                    If UnitSet.Composition.Type = PhysicalUnitType.MassComposition Then
                        Dim molesperkilomoleSolidvapour(2) As Double, molesperkilomoleSolidvapour_temp(2) As Double, n As Double
                        molesperkilomoleSolidvapour(0) = CType(result(0, pt, 3), Double) ' NCs Vapour
                        molesperkilomoleSolidvapour(1) = CType(result(0, pt, 4), Double) ' Liquid
                        '========================================================================================================================================
                        ' This routine is valid for calculations for systems with solids having only one component. This is true in most cases where the user is
                        ' studying separation of solids from vapour or liquid phase. This merely means that systems where both CO2 and water solidify are not
                        ' taken into account.
                        molesperkilomoleSolidvapour(2) = 1 - molesperkilomoleSolidvapour(0) - molesperkilomoleSolidvapour(1)
                        ' n accumulates the mass per mole of the whole system over the three
                        ' phases.
                        n = 0
                        Dim molarcomposition() As Double, sum As Double
                        For i = 0 To 2
                            ' Phase i's NComps + 1 mole fractions start at column 5 + i·(NComps +
                            ' 1). Example: with NComps = 2 they occupy columns 5–7, 8–10 and
                            ' 11–13.
                            molarcomposition = New Double(params.NComps) {}
                            sum = 0
                            For comp = 0 To params.NComps
                                molarcomposition(comp) = CType(result(0, pt, 5 + i * (params.NComps + 1) + comp), Double)
                                sum = sum + molarcomposition(comp)
                            Next
                            ' A phase whose fractions sum to 0 contributes nothing. Otherwise the
                            ' fractions are divided by their sum, so a total slightly off 1 does
                            ' not skew the molar mass.
                            If sum > 0 Then
                                For comp = 0 To params.NComps
                                    molesperkilomoleSolidvapour_temp(i) += molarcomposition(comp) * params.MWi(comp) / sum
                                Next
                                ' Multiplying the phase's mean molar mass by its mole fraction
                                ' gives that phase's mass per mole of the whole system.
                                molesperkilomoleSolidvapour_temp(i) = molesperkilomoleSolidvapour_temp(i) * molesperkilomoleSolidvapour(i)
                                n = n + molesperkilomoleSolidvapour_temp(i)
                            End If
                        Next
                        ' Dividing by n turns masses into mass fractions. Example: mole fractions
                        ' 0.2, 0.3 and 0.5 with molar masses 18, 44 and 30 give 3.6, 13.2 and 15,
                        ' so n = 31.8, and columns 3 and 4 become 0.113 and 0.415. If all three
                        ' sums are 0, n is 0 and the values become NaN.
                        For i = 0 To 2
                            molesperkilomoleSolidvapour_temp(i) = molesperkilomoleSolidvapour_temp(i) / n
                        Next
                        ' Only columns 3 and 4 are written back; the third phase's fraction
                        ' remains the remainder of 1.
                        result(0, pt, 3) = molesperkilomoleSolidvapour_temp(0)
                        result(0, pt, 4) = molesperkilomoleSolidvapour_temp(1)
                    End If

                End If
            Next
        End If

        Return result
    End Function

    ' This function is a wrapper around the FlashCalculations function which checks if the dew point pressure/bubble point temperature for the specified overall
    ' composition exists and if not it deletes the corresponding column of results for the specified composition in the case of a two phase system. The four additional
    ' columns for the three phase system are cleaned of zeros and only those having values are stored. This also prevents the assignment of any other zero valued arrays to these columns.
    Private Function CleanedFlashCalculations(ByVal params As CalculationParameters) As Double(,,)
        ' The same params object is passed on, so any changes FlashCalculations makes to it are
        ' visible to the caller.
        Dim FlashResults(,,) As Double = FlashCalculations(params)
        Dim k As Integer

        ' Deleting the columns that have no points for this particular composition.
        For k = 0 To 4
            ' A zero at index 1 marks a column as empty. The whole column is then zeroed, so
            ' leftover values at other indexes cannot appear as results. Example: if column 3 has
            ' index 1 equal to 0 but index 2 equal to 0.4, the 0.4 is cleared.
            If FlashResults(0, k, 1) = 0 Then
                For j = 0 To FlashResults.GetLength(2) - 1
                    FlashResults(0, k, j) = 0
                Next
            End If
        Next

        ' If the second column is zero and the third is not, the third column is packed onto the second.
        ' We do this in this case (and not the case where the first column is zero) to prevent additional 'empty' columns being packed onto the first column
        ' at every subsequent column. We do this type of packing only up to three columns and not more because according to the type of phase envelope resulting from the crunch
        ' routine, there could be three columns such that they should be packed (schematically, (a)0, (b)0, (c)x...x) but there cannot be four columns such that the results are like
        ' (a)0, (b)0, (c)x...x, (d)x...x
        If FlashResults(0, 1, 1) = 0 And FlashResults(0, 2, 1) <> 0 Then
            ' Column 2 is copied into column 1 and then cleared, so the two columns never hold the
            ' same data twice.
            For j = 0 To FlashResults.GetLength(2) - 1
                FlashResults(0, 1, j) = FlashResults(0, 2, j)
                FlashResults(0, 2, j) = 0
            Next
        End If

        ' Normalizes the composition in each column
        For k = 0 To 4
            ' A Dim inside a VB loop without an initialiser keeps its value from the previous
            ' iteration, so the explicit reset on the next line is what stops totals from
            ' accumulating across columns.
            Dim comptotal As Double
            comptotal = 0
            ' The total covers every index from 2 to the end of the third dimension.
            For i = 2 To FlashResults.GetLength(2) - 1
                comptotal = comptotal + CType(FlashResults(0, k, i), Double)
            Next
            ' Totals of 0 are skipped, so zeroed columns stay zero with no division by zero;
            ' totals of exactly 1 are already normalised. Example: 0.3, 0.3 and 0.2 sum to 0.8 and
            ' become 0.375, 0.375 and 0.25.
            If comptotal <> CType(0, Double) And comptotal <> CType(1, Double) Then
                For i = 2 To FlashResults.GetLength(2) - 1
                    FlashResults(0, k, i) /= comptotal
                Next
            End If
        Next

        Return FlashResults
    End Function

#End Region

End Module
