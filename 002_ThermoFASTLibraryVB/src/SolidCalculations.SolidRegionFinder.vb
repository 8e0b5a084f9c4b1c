Imports System.Math
Imports ThermoFAST_Library_VB.CalculationData
Imports ThermoFAST_Library_VB.EquilibriumCalculations
Imports ThermoFAST_Library_VB.DewBubblePointCalculations

Partial Public Module SolidCalculations

    ''' <summary>
    ''' Finds, at one pressure, the temperatures where solids appear or disappear in a mixture and
    ''' returns them as a string table, one row per boundary. It starts from the lowest saturation
    ''' temperature and refines a bubble temperature from it. It then calls SLV_Equilibrium_Improved
    ''' just above and below each candidate boundary to see which phases are present and to name the
    ''' change across it. The searches run in a fixed order: the bubble region, an optional solid
    ''' retrograde above it, the main solid boundary, the upper boundaries, then the retrograde and
    ''' liquid-to-solid points below, and last the optional bubble row. Each boundary found adds a
    ''' row to a set of parallel arrays, which are copied into the result at the end.
    ''' params.SolidCanForm is changed for a while and put back before the rows are built.
    ''' </summary>
    Public Function SolidRegionFinder_AllSystems_Robust(ByRef params As CalculationParameters, ByVal Pressure As Double, ByVal Composition() As Double,
                                                        ByVal LocateMeltingTemperatureOnly As Boolean, ByVal OutputBubblePoint As Boolean)
        'Find solid-vapour-liquid region for any number of solids
        'New robust algorithm for all systems
        'Pressure in bar
        'Temperature in K

        Dim Bubbleresults(,,) As Double = Nothing
        ' Every equilibrium result here is read the same way. (k,0,0) is a phase value for phase
        ' slot k, (k,1,i) holds per-component values for that slot, and (0,4,0) is the temperature
        ' a locator found. The naming logic treats slot 0 as vapour, slot 2 as liquid and slot 3
        ' as solid.
        Dim Large_Sve_results(,,) As Double
        Dim CVLE_Local(,,) As Double = Nothing
        Dim DPresults(,,) As Double = Nothing
        Dim Bubbleresults_SLE(,,) As Double
        Dim Large_L_to_SVE_Array(,,) As Double
        Dim Large_dew_results(,,) As Double
        Dim Lower_Sve_results(,,) As Double
        Dim Sve_Solidpressure_results(,,) As Double
        Dim Retro1_results(,,) As Double = Nothing
        Dim Solid_removal_results(,,) As Double = Nothing
        Dim SolidRemoval_Retro_results(,,) As Double
        Dim Global_SVE_results(,,) As Double = Nothing
        Dim Ret_Liq_Results(,,) As Double = Nothing

        ' PhaseName names the change at the bubble temperature and is built in two halves: a
        ' prefix for the state above and a "to ..." suffix for the state below.
        Dim PhaseName As String = ""
        Dim Sve_SolidTemp_Filtering_NAME As String = ""
        Dim Ret_SLE_PhaseName As String = ""
        Dim Ret_Liq_PhaseName As String
        Dim Dew_PhaseName As String
        Dim ATBP_PhaseName As String
        Dim Liquid_PhaseName As String
        Dim Temp_PhaseName As String = ""
        Dim Ret_Vap_PhaseName As String = ""
        Dim SolidRet_PhaseName As String

        ' Set only on the extension path with at most two components; it makes the later formation
        ' search start just above Pext_large.
        Dim NegateResults As Boolean = False
        Dim TempString As String = Nothing

        Dim Pval As Double = Pressure

        ' NComps is used as the highest component index, so z has NComps+1 entries and Composition
        ' must have at least that many.
        Dim z(params.NComps) As Double
        For i = 0 To params.NComps
            z(i) = Composition(i)
        Next

        '----------------------------------------------------------Find the Lowest Bubble Temperature -------------------------------------------
        Dim Lowest_Bubble_Data() As Double = FindLowestSaturationTemperature(params, Pval, z)
        Dim PLowest As Double = Lowest_Bubble_Data(0)
        Dim BubbleQ As Double = Lowest_Bubble_Data(3)

        ' params is passed ByRef and the tie-break between several solids rewrites SolidCanForm,
        ' so the caller's flags are saved here and put back after that search.
        Dim SolidCanForm_Saved(params.NComps) As Boolean
        For i = 0 To params.NComps
            SolidCanForm_Saved(i) = params.SolidCanForm(i)
        Next

        Dim Lqmin_T As Double
        Dim QDew_Lower As Double
        Dim QBubble_Lower As Double
        Dim Solidcount_local As Integer
        Dim Pstart_large As Double
        Dim Psol_up As Double
        Dim Pstep_local As Double

        'Solid stuff
        Dim ArrIndex As Integer = 0
        ' Parallel arrays indexed by row. Tsol holds the boundary temperature, Tsol_NoSolids the
        ' region name, Tsol_NoSolids_local the solid names, PreviousPSVL_* the phase slot values,
        ' and Cgas/Cfrac/Csolid the per-component values.
        Dim Tsol(ArrIndex) As Double
        Dim Tsol_NoSolids(ArrIndex) As String
        Dim Tsol_NoSolids_local(ArrIndex) As String
        Dim PreviousPSVL_Lqmin(ArrIndex) As Double
        Dim PreviousPSVL_QDew(ArrIndex) As Double
        Dim PreviousPSVL_QBubble(ArrIndex) As Double
        Dim Cgas(params.NComps, ArrIndex) As Double
        Dim Cfrac(params.NComps, ArrIndex) As Double
        Dim Csolid(params.NComps, ArrIndex) As Double

        ' True when a solid exists above the bubble temperature; it decides which of the later
        ' branches run.
        Dim Pext As Boolean = False
        ' True when the bubble probes were skipped, so no bubble-point name is built.
        Dim PHShifted As Boolean = False

        Dim Pformationbubble_largest As Double

        '--------------------------------------------------------- Solid-liquid-vapour region when no solids present of any number of solids
        If PLowest > params.SolidTm.Max() + 10 Then
            Pformationbubble_largest = PLowest
            QBubble_Lower = 0
            PHShifted = True
        Else
            ' Refines from PLowest with tolerance 0.001; element 1 of the returned array is used
            ' as the bubble temperature for every later search.
            Pformationbubble_largest = CType(LocateBubblePointTemperature_BisectionMethod_Multicomponent(params, PLowest, Pval, z, 0.001), Double())(1)

            ' The state 0.05 below the bubble temperature gives the "to ..." half of the
            ' bubble-point name and the values of the bubble row.
            CVLE_Local = SLV_Equilibrium_Improved(params, Pformationbubble_largest - 0.05, Pval, z, Pformationbubble_largest, False)

            ' Probes above the bubble temperature at +0.05, +0.1, +0.2, +0.4 and so on, doubling
            ' each time until the vapour slot is nonzero. Lqmin_T starts at 0, so at least one
            ' probe always runs.
            Pstep_local = 0.05
            Do While Lqmin_T = 0
                DPresults = SLV_Equilibrium_Improved(params, Pformationbubble_largest + Pstep_local, Pval, z, Pformationbubble_largest, False)
                Lqmin_T = DPresults(0, 0, 0)
                QDew_Lower = DPresults(2, 0, 0)
                QBubble_Lower = DPresults(3, 0, 0)
                Pstep_local *= 2
            Loop
        End If

        ' Stays 0 unless a solid is found above the bubble temperature; later tests use 0 to mean
        ' "not found".
        Dim Pext_large As Double = 0.0

        ' A solid already present in the first state above the bubble temperature sets Pext
        ' without the scan.
        If QBubble_Lower <> 0.0 Then
            Pext = True
        Else
            If PHShifted = False Then
                'Perform extension above the bubble point to test for the LSLVE region
                Pstep_local = 1.5
                Pext_large = Pformationbubble_largest + 6 + Pstep_local
                Do Until Pext_large - Pstep_local <= Pformationbubble_largest Or QBubble_Lower <> 0

                    Pext_large = Pext_large - Pstep_local

                    DPresults = SLV_Equilibrium_Improved(params, Pext_large, Pval, z, PLowest, False)
                    Lqmin_T = DPresults(0, 0, 0)
                    QDew_Lower = DPresults(2, 0, 0)
                    QBubble_Lower = DPresults(3, 0, 0)
                Loop
            Else
                ' On the shifted path there is never a solid above the bubble temperature.
                QBubble_Lower = 0.0
            End If
            If QBubble_Lower <> 0.0 Then
                Pext = True
                ' For NComps <= 1, Pext_large is replaced by the temperature where the solid
                ' disappears, found between the scan hit and just above the bubble temperature.
                If params.NComps <= 1 Then
                    NegateResults = True
                    Pext_large = QuickSolidRemovalFinder_Robust(params, z, Pval, Pext_large, Pformationbubble_largest + 0.05, Pformationbubble_largest)

                    'Add in SVE to LVE region with Liquid Retrograde
                    Global_SVE_results = SLV_Equilibrium_Improved(params, Pext_large, Pval, z, PLowest, False)
                    Lqmin_T = Global_SVE_results(0, 0, 0)
                    QDew_Lower = Global_SVE_results(2, 0, 0)
                    QBubble_Lower = Global_SVE_results(3, 0, 0)
                    Temp_PhaseName = "SVE to VLE"
                    If QDew_Lower = 0.0 Then Temp_PhaseName = "SVE to Vapour"
                    PhaseName = "VLE to Liquid"
                    Ret_Liq_Results = SLV_Equilibrium_Improved(params, Pext_large + 0.05, Pval, z, PLowest, False)
                End If

            Else
                ' Reset to 0 so that later tests treat the extension as not found.
                Pext_large = 0.0#
            End If
        End If

        'Get name of the region at the bubble point
        If PHShifted = False Then
            ' The prefix comes from whichever probe ran last above the bubble temperature.
            ' Example: vapour and solid with no liquid gives "SVE "; vapour alone gives "Vapour ".
            If Lqmin_T <> 0 And QDew_Lower = 0 And QBubble_Lower <> 0 Then
                PhaseName = "SVE "

            ElseIf Lqmin_T <> 0 And QBubble_Lower = 0 And QDew_Lower = 0 Then
                PhaseName = "Vapour "
            ElseIf Lqmin_T <> 0 And QBubble_Lower = 0 And QDew_Lower <> 0 Then
                PhaseName = "VLE "

            ElseIf Lqmin_T <> 0 And QBubble_Lower <> 0 And QDew_Lower <> 0 Then
                PhaseName = "SLVE "

            End If

            ' The suffix comes from the state 0.05 below. With no vapour, liquid and solid give
            ' "to SLE", liquid alone gives "to Liquid" and solid alone gives "to Solid". Vapour
            ' with solid and no liquid gives "to SVE".
            Lqmin_T = CVLE_Local(0, 0, 0)
            QDew_Lower = CVLE_Local(2, 0, 0)
            QBubble_Lower = CVLE_Local(3, 0, 0)

            If Lqmin_T = 0 And QDew_Lower <> 0 And QBubble_Lower <> 0 Then
                PhaseName += "to SLE"

            ElseIf Lqmin_T = 0 And QDew_Lower <> 0 And QBubble_Lower = 0 Then

                PhaseName += "to Liquid"

            ElseIf Lqmin_T = 0 And QDew_Lower = 0 And QBubble_Lower <> 0 Then
                PhaseName += "to Solid"

            ElseIf Lqmin_T <> 0 And QDew_Lower = 0 And QBubble_Lower <> 0 Then
                PhaseName += "to SVE"

            End If

        End If

        '----------------------------------------------------------End of SLV-------------------------------------------------------------
        '------------------------------------------------------Find solid retrograde to VLE region Or SVE to VLE Region

        Dim Psol_largearray As Double = 0.0
        ' Stays 0 unless the solid retrograde search runs; the upper-boundary branch later tests
        ' it.
        Dim Retro1_Tsol As Double = 0.0

        ' AndAlso short-circuits, so DPresults is read only after the three earlier tests pass;
        ' DPresults is Nothing on the shifted path. The search is also skipped when the vapour
        ' slot above the bubble temperature is exactly 1.
        If Pext = False And params.NComps > 1 And PHShifted = False AndAlso DPresults(0, 0, 0) <> 1 Then

            Psol_up = BubbleQ
            Pstart_large = Pformationbubble_largest + 0.1
            ' Searches for a dew point with solids between 0.1 above the bubble temperature and
            ' BubbleQ, then probes 0.05 above the point it returns.
            Retro1_results = Locate_DewPointWithSolids_GibbsEnergyMinimisation(params, Pval, z, Pstart_large, Psol_up)
            Retro1_Tsol = Retro1_results(0, 4, 0)
            Solid_removal_results = SLV_Equilibrium_Improved(params, Retro1_Tsol + 0.05, Pval, z, Pformationbubble_largest, False)

            ' If a solid is still present 0.05 above, the boundary lies higher, so a formation
            ' search runs from there up to BubbleQ. If instead the point has a solid and the state
            ' above has none, that point is the boundary. Otherwise Psol_largearray stays 0 and
            ' the general search below runs.
            If Solid_removal_results(3, 0, 0) <> 0.0 Then
                Psol_up = BubbleQ
                Pstart_large = Retro1_Tsol + 0.05
                Psol_largearray = QuickSolidFormationFinder_Robust(params, z, Pval, Psol_up, Pstart_large, Pformationbubble_largest)
            ElseIf Retro1_results(3, 0, 0) <> 0 And Solid_removal_results(3, 0, 0) = 0 Then
                Psol_largearray = Retro1_Tsol
            End If

            ' The name goes from the state above to the state at the point. Example: no solid
            ' above, and the point has solid and vapour, gives "Vapour to SLVE (Solid
            ' Retrograde)".
            If Psol_largearray <> 0.0 Then
                If Solid_removal_results(3, 0, 0) = 0.0# Then
                    Ret_Vap_PhaseName = "Vapour"
                Else
                    Ret_Vap_PhaseName = "SVE"
                End If
                If Retro1_results(3, 0, 0) = 0.0# Then
                    If Retro1_results(0, 0, 0) = 0.0 Then
                        Ret_Vap_PhaseName += " to Liquid"
                    Else
                        Ret_Vap_PhaseName += " to VLE"
                    End If
                Else
                    If Retro1_results(0, 0, 0) = 0.0# Then
                        Ret_Vap_PhaseName += " to SLE (Solid Retrograde)"
                    Else
                        Ret_Vap_PhaseName += " to SLVE (Solid Retrograde)"
                    End If
                End If

            End If
        End If

        '--------------------------------------------------------End of Retrograde region-------------------------------------------------'

        If Psol_largearray = 0.0# Then
            If Pext Then
                Psol_up = params.SolidTm.Max() + 5
                Pstart_large = Pformationbubble_largest + 0.1
                If NegateResults Or Pext_large <> 0.0# Then

                    Pstart_large = Pext_large + 0.01
                End If

            Else
                Psol_up = Pformationbubble_largest - 0.01
                Pstart_large = params.SolidTm.Min() - 20
                ' The lower start is floored at 20; example: lowest melting temperature 30 gives
                ' 10, which is raised to 20.
                If Pstart_large < 20 Then
                    Pstart_large = 20
                End If
            End If

            ' Keeps the range non-empty. Example: bubble temperature 15 gives an upper limit of
            ' 14.99, below the start of 20, so the upper limit becomes 30.
            If Psol_up < Pstart_large Then
                Psol_up = Pstart_large + 10
            End If

            Psol_largearray = QuickSolidFormationFinder_Robust(params, z, Pval, Psol_up, Pstart_large, Pformationbubble_largest)
        End If

        'Get names or regions unique to the solid segment

        Large_Sve_results = SLV_Equilibrium_Improved(params, Psol_largearray + 0.05, Pval, z, Pformationbubble_largest, False)
        QBubble_Lower = Large_Sve_results(3, 0, 0)

        ' With Pext, a solid still present above means this is not the top boundary, so the search
        ' runs again from there up to the highest melting temperature + 10 and the state above is
        ' re-probed.
        If QBubble_Lower <> 0 And Pext Then
            Psol_largearray = QuickSolidFormationFinder_Robust(params, z, Pval, params.SolidTm.Max() + 10, Psol_largearray + 0.05, Pformationbubble_largest)
            Large_Sve_results = SLV_Equilibrium_Improved(params, Psol_largearray + 0.05, Pval, z, Pformationbubble_largest, False)
        End If

        Lqmin_T = Large_Sve_results(0, 0, 0)
        QDew_Lower = Large_Sve_results(2, 0, 0)

        ' The prefix comes from the state above; with neither vapour nor liquid no case matches
        ' and the prefix stays empty.
        If Lqmin_T <> 0 And QDew_Lower = 0 Then
            Sve_SolidTemp_Filtering_NAME = "Vapour "
        ElseIf Lqmin_T = 0 And QDew_Lower <> 0 Then
            Sve_SolidTemp_Filtering_NAME = "Liquid "
        ElseIf Lqmin_T <> 0 And QDew_Lower <> 0 Then
            Sve_SolidTemp_Filtering_NAME = "VLE "

        End If

        ' Steps down from the boundary by 0.01, 0.02, 0.04 and so on until a solid appears;
        ' QBubble_Lower is reset first so at least one probe runs.
        Pstep_local = 0.01
        QBubble_Lower = 0.0#
        Do While QBubble_Lower = 0
            Bubbleresults = SLV_Equilibrium_Improved(params, Psol_largearray - Pstep_local, Pval, z, Pformationbubble_largest, False)

            Lqmin_T = Bubbleresults(0, 0, 0)
            QDew_Lower = Bubbleresults(2, 0, 0)
            QBubble_Lower = Bubbleresults(3, 0, 0)
            ' A solid slot of exactly 1 is rewritten in the stored copy. The solid slot becomes 0,
            ' and the vapour or liquid slot becomes 1 depending on whether the state above had
            ' vapour. QBubble_Lower keeps 1, so the loop ends and the naming below still sees the
            ' solid, while row 0's phase values take the rewritten ones.
            If QBubble_Lower = 1.0 Then
                Bubbleresults(3, 0, 0) = 0.0
                If Large_Sve_results(0, 0, 0) <> 0.0 Then
                    Bubbleresults(0, 0, 0) = 1
                Else
                    Bubbleresults(2, 0, 0) = 1
                End If
            End If
            Pstep_local *= 2
        Loop

        ' A single component (NComps = 0) with only solid below gives "to Solid"; more components
        ' give "to SLE". A liquid retrograde is marked when Pext is set.
        If Lqmin_T = 0 And QDew_Lower <> 0 And QBubble_Lower <> 0 Then
            Sve_SolidTemp_Filtering_NAME += "to SLE"
            If Pext Then Sve_SolidTemp_Filtering_NAME += " (Liquid Retrograde)"
        ElseIf Lqmin_T = 0 And QDew_Lower <> 0 And QBubble_Lower = 0 Then
            Sve_SolidTemp_Filtering_NAME += "to Liquid"
        ElseIf Lqmin_T = 0 And QDew_Lower = 0 And QBubble_Lower <> 0 Then
            If params.NComps >= 1 Then
                Sve_SolidTemp_Filtering_NAME += "to SLE"
            Else
                Sve_SolidTemp_Filtering_NAME += "to Solid"

            End If

        ElseIf Lqmin_T <> 0 And QDew_Lower <> 0 And QBubble_Lower <> 0 Then
            Sve_SolidTemp_Filtering_NAME += "to SLVE"
        ElseIf Lqmin_T <> 0 And QDew_Lower = 0 And QBubble_Lower <> 0 Then
            Sve_SolidTemp_Filtering_NAME += "to SVE"
        End If

        'Get name of solid
        Solidcount_local = 0

        ' Counts the components with a nonzero solid amount below the boundary; TempString keeps
        ' the last one found.
        For j = 0 To params.NComps
            If Bubbleresults(3, 1, j) <> 0.0 Then
                Solidcount_local = Solidcount_local + 1
                TempString = params.CompName(j)
            End If
        Next

        ' With zero or one solid, TempString is used as is for row 0; it may still be Nothing.
        If Solidcount_local <= 1 Then
            'do nothing
        Else

            'If >1 solids, then choose according to largest melting temperature
            Dim PsolidArray(params.NComps) As Double
            For i = 0 To params.NComps
                If Bubbleresults(3, 1, i) <> 0.0 Then

                    For j = 0 To params.NComps
                        If params.CompName(j) = params.CompName(i) Then
                            params.SolidCanForm(j) = True
                        Else
                            params.SolidCanForm(j) = False
                        End If
                    Next
                    PsolidArray(i) = QuickSolidFormationFinder_Robust(params, z, Pval, Psol_largearray + 0.05, Psol_largearray - 0.05, Pformationbubble_largest) 'Locate a formation for each solid
                End If
            Next

            ' Puts the caller's flags back before the rest of the searches.
            For i = 0 To params.NComps
                params.SolidCanForm(i) = SolidCanForm_Saved(i)
            Next
            Dim CanFormArray(params.NComps) As Boolean
            Dim Tmelt_subarray(params.NComps) As Double
            ' Keeps only components whose formation temperature equals the maximum. The others get
            ' a melting value of 1e10, so the Min below picks only among the leaders.
            For i = 0 To params.NComps
                If PsolidArray.Max() = PsolidArray(i) Then
                    CanFormArray(i) = True
                    Tmelt_subarray(i) = params.SolidTm(i)
                Else
                    CanFormArray(i) = False
                    Tmelt_subarray(i) = 10000000000.0

                End If
            Next
            ' Example: A forms at 150.3 with Tm 160, B at 150.3 with Tm 200, and C at 149.9. A is
            ' kept, and the solid entries of B and C are zeroed, so they drop out of row 0's
            ' Csolid.
            For i = 0 To params.NComps
                'Get the solid form with the lowest melting temperature
                If PsolidArray.Max() = PsolidArray(i) And params.SolidTm(i) = Tmelt_subarray.Min() Then
                    TempString = params.CompName(i)
                Else
                    Bubbleresults(3, 1, i) = 0.0
                End If
            Next
        End If
        '----------------------------------------------------------End solids----------------------------------------------------------------

        Tsol(ArrIndex) = Psol_largearray
        Tsol_NoSolids(ArrIndex) = Sve_SolidTemp_Filtering_NAME
        PreviousPSVL_Lqmin(ArrIndex) = Bubbleresults(0, 0, 0)
        PreviousPSVL_QDew(ArrIndex) = Bubbleresults(2, 0, 0)
        PreviousPSVL_QBubble(ArrIndex) = Bubbleresults(3, 0, 0)

        ' Makes sure at least one of the vapour and liquid slots is nonzero. Example: both 0 →
        ' QDew becomes 1 and Lqmin stays 0.
        If PreviousPSVL_Lqmin(ArrIndex) = 0.0 Then
            PreviousPSVL_QDew(ArrIndex) = 1
        End If
        If PreviousPSVL_QDew(ArrIndex) = 0.0 Then
            PreviousPSVL_Lqmin(ArrIndex) = 1
        End If
        ' Row 0 carries one solid name, not the comma-joined list the later rows use.
        Tsol_NoSolids_local(ArrIndex) = TempString
        For i = 0 To params.NComps
            Cfrac(i, ArrIndex) = Bubbleresults(0, 1, i)
            Cgas(i, ArrIndex) = Bubbleresults(2, 1, i)
            Csolid(i, ArrIndex) = Bubbleresults(3, 1, i)
        Next


        '----------------------------------------LOCATING THE UPPER SOLID TEMPERATURE - Dew with solid removal point -------------------------------------

        If LocateMeltingTemperatureOnly = False Then

            ' Upper boundaries are searched only when a solid exists above the bubble temperature.
            ' For NComps <= 1 the main boundary must also lead into SLE and the bubble name must
            ' start from SVE.
            If Pext And (params.NComps > 1 Or (params.NComps <= 1 And Sve_SolidTemp_Filtering_NAME.Contains("to SLE") And PhaseName.Contains("SVE to"))) Then

                Dim Tsol_SLEpoint As Double = 0.0

                If Sve_SolidTemp_Filtering_NAME.Contains("to SLE") Then
                    ' Locates where vapour appears between the bubble temperature and the main
                    ' boundary, then names the change from that point's state.
                    Bubbleresults_SLE = Locate_VapourAppearance_GibbsEnergyMinimisation(params, Pval, z, Pformationbubble_largest, Psol_largearray)
                    Tsol_SLEpoint = Bubbleresults_SLE(0, 4, 0)
                    Lqmin_T = Bubbleresults_SLE(0, 0, 0)
                    QDew_Lower = Bubbleresults_SLE(2, 0, 0)
                    QBubble_Lower = Bubbleresults_SLE(3, 0, 0)

                    If Lqmin_T <> 0 And QDew_Lower <> 0 And QBubble_Lower <> 0 Then
                        Ret_SLE_PhaseName = "SLE (Liquid Retrograde) to SLVE"
                    ElseIf Lqmin_T <> 0 And QDew_Lower = 0 And QBubble_Lower <> 0 Then
                        Ret_SLE_PhaseName = "SLE (Liquid Retrograde) to SVE"
                    ElseIf Lqmin_T <> 0 And QDew_Lower <> 0 And QBubble_Lower = 0 Then
                        Ret_SLE_PhaseName = "SLE (Liquid Retrograde) to VLE"

                    End If

                    'Add in filtering results into the results array
                    ArrIndex += 1
                    ReDim Preserve Tsol(ArrIndex)
                    ReDim Preserve Tsol_NoSolids(ArrIndex)
                    ReDim Preserve Tsol_NoSolids_local(ArrIndex)
                    ReDim Preserve PreviousPSVL_Lqmin(ArrIndex)
                    ReDim Preserve PreviousPSVL_QDew(ArrIndex)
                    ReDim Preserve PreviousPSVL_QBubble(ArrIndex)
                    ReDim Preserve Cgas(params.NComps, ArrIndex)
                    ReDim Preserve Cfrac(params.NComps, ArrIndex)
                    ReDim Preserve Csolid(params.NComps, ArrIndex)

                    Tsol(ArrIndex) = Tsol_SLEpoint
                    Tsol_NoSolids(ArrIndex) = Ret_SLE_PhaseName
                    PreviousPSVL_Lqmin(ArrIndex) = Bubbleresults_SLE(0, 0, 0)
                    PreviousPSVL_QDew(ArrIndex) = Bubbleresults_SLE(2, 0, 0)
                    PreviousPSVL_QBubble(ArrIndex) = Bubbleresults_SLE(3, 0, 0)
                    Solidcount_local = 0

                    ' Builds a comma-separated list of the components with a nonzero solid amount,
                    ' such as "A, B".
                    For i = 0 To params.NComps
                        Cfrac(i, ArrIndex) = Bubbleresults_SLE(0, 1, i)
                        Cgas(i, ArrIndex) = Bubbleresults_SLE(2, 1, i)
                        Csolid(i, ArrIndex) = Bubbleresults_SLE(3, 1, i)

                        If Csolid(i, ArrIndex) <> 0.0# Then
                            If Solidcount_local = 0 Then
                                Tsol_NoSolids_local(ArrIndex) = params.CompName(i)
                            Else
                                Tsol_NoSolids_local(ArrIndex) += ", " & params.CompName(i)
                            End If

                            Solidcount_local += 1
                        End If
                    Next
                End If

                'Locate dew or SLVE to SVE region if earlier conditions are satisfied.
                If Sve_SolidTemp_Filtering_NAME.Contains("to SVE") Or (Sve_SolidTemp_Filtering_NAME.Contains("to SLVE") Or Ret_SLE_PhaseName.Contains("to SLVE")) Then

                    Dim SLVE_to_SVE_pt As Double = 0.0

                    If (Sve_SolidTemp_Filtering_NAME.Contains("to SLVE") Or Ret_SLE_PhaseName.Contains("to SLVE")) And params.NComps > 1 Then

                        ' The upper limit is the vapour appearance point if one was found, else
                        ' the main boundary; the lower limit is the bubble temperature. A Nothing
                        ' result means no point was found.
                        If Tsol_SLEpoint <> 0.0 Then
                            Psol_up = Tsol_SLEpoint
                        Else
                            Psol_up = Psol_largearray
                        End If
                        Pstart_large = Pformationbubble_largest

                        Large_L_to_SVE_Array = Locate_LiquidRemovalPoint_GibbsEnergyMinimisation(params, Pval, z, Pstart_large, Psol_up)

                        If Not (Large_L_to_SVE_Array Is Nothing) Then
                            SLVE_to_SVE_pt = Large_L_to_SVE_Array(0, 4, 0)

                            ' Probes 0.01 below, rounded to 3 decimals. The point is dropped when
                            ' it is within 0.01 of the bubble temperature or below it, or when
                            ' liquid is still present just below.
                            QDew_Lower = CType(SLV_Equilibrium_Improved(params, Round(SLVE_to_SVE_pt - 0.01, 3), Pval, z, PLowest, False), Double(,,))(2, 0, 0)
                            If Abs(SLVE_to_SVE_pt - 0.01) <= Pformationbubble_largest Or QDew_Lower <> 0.0 Then
                                SLVE_to_SVE_pt = 0.0       'Ignore this point

                            Else

                                'Names
                                If Tsol_SLEpoint <> 0.0 Then
                                    Ret_SLE_PhaseName += " (Liquid Retrograde)"
                                    Tsol_NoSolids(ArrIndex) = Ret_SLE_PhaseName
                                Else
                                    Sve_SolidTemp_Filtering_NAME += " (Liquid Retrograde)"
                                    Tsol_NoSolids(ArrIndex) = Sve_SolidTemp_Filtering_NAME

                                End If
                                Ret_Liq_PhaseName = "SLVE (Liquid Retrograde) to SVE"
                                ArrIndex += 1
                                ReDim Preserve Tsol(ArrIndex)
                                ReDim Preserve Tsol_NoSolids(ArrIndex)
                                ReDim Preserve Tsol_NoSolids_local(ArrIndex)
                                ReDim Preserve PreviousPSVL_Lqmin(ArrIndex)
                                ReDim Preserve PreviousPSVL_QDew(ArrIndex)
                                ReDim Preserve PreviousPSVL_QBubble(ArrIndex)
                                ReDim Preserve Cgas(params.NComps, ArrIndex)
                                ReDim Preserve Cfrac(params.NComps, ArrIndex)
                                ReDim Preserve Csolid(params.NComps, ArrIndex)

                                'Input results
                                Tsol(ArrIndex) = SLVE_to_SVE_pt
                                Tsol_NoSolids(ArrIndex) = Ret_Liq_PhaseName
                                PreviousPSVL_Lqmin(ArrIndex) = Large_L_to_SVE_Array(0, 0, 0)
                                PreviousPSVL_QDew(ArrIndex) = Large_L_to_SVE_Array(2, 0, 0)
                                PreviousPSVL_QBubble(ArrIndex) = Large_L_to_SVE_Array(3, 0, 0)
                                Solidcount_local = 0

                                For i = 0 To params.NComps
                                    Cfrac(i, ArrIndex) = Large_L_to_SVE_Array(0, 1, i)
                                    Cgas(i, ArrIndex) = Large_L_to_SVE_Array(2, 1, i)
                                    Csolid(i, ArrIndex) = Large_L_to_SVE_Array(3, 1, i)

                                    If Csolid(i, ArrIndex) <> 0.0 Then
                                        If Solidcount_local = 0 Then
                                            Tsol_NoSolids_local(ArrIndex) = params.CompName(i)

                                        Else
                                            Tsol_NoSolids_local(ArrIndex) += ", " & params.CompName(i)

                                        End If

                                        Solidcount_local += 1
                                    End If
                                Next


                            End If
                        End If
                    End If


                    '2. Locate the new SVE to SLVE point if the SLVE to SVE point could be located
                    If Not (SLVE_to_SVE_pt = 0.0) Or Sve_SolidTemp_Filtering_NAME.Contains("to SVE") Then

                        If SLVE_to_SVE_pt = 0.0 Then
                            Psol_up = Psol_largearray - 0.01
                        Else
                            Psol_up = SLVE_to_SVE_pt - 0.01
                        End If

                        Pstart_large = Pformationbubble_largest

                        If Pext_large <> 0.0 Then
                            Pstart_large = Pext_large + 0.05
                        End If

                        Large_dew_results = Locate_DewPointWithSolids_GibbsEnergyMinimisation(params, Pval, z, Pstart_large, Psol_up)

                        Dim DewPointWithSolids_pt As Double = Large_dew_results(0, 4, 0)

                        ' A point within 0.05 of the bubble temperature is treated as the bubble
                        ' temperature itself and is not added.
                        If Not (Abs(DewPointWithSolids_pt - Pformationbubble_largest) < 0.05) Then

                            Dew_PhaseName = "SVE to SLVE"
                            ArrIndex += 1
                            ReDim Preserve Tsol(ArrIndex)
                            ReDim Preserve Tsol_NoSolids(ArrIndex)
                            ReDim Preserve Tsol_NoSolids_local(ArrIndex)
                            ReDim Preserve PreviousPSVL_Lqmin(ArrIndex)
                            ReDim Preserve PreviousPSVL_QDew(ArrIndex)
                            ReDim Preserve PreviousPSVL_QBubble(ArrIndex)
                            ReDim Preserve Cgas(params.NComps, ArrIndex)
                            ReDim Preserve Cfrac(params.NComps, ArrIndex)
                            ReDim Preserve Csolid(params.NComps, ArrIndex)

                            'Get results
                            Tsol(ArrIndex) = DewPointWithSolids_pt
                            Tsol_NoSolids(ArrIndex) = Dew_PhaseName

                            PreviousPSVL_Lqmin(ArrIndex) = Large_dew_results(0, 0, 0)
                            PreviousPSVL_QDew(ArrIndex) = Large_dew_results(2, 0, 0)
                            PreviousPSVL_QBubble(ArrIndex) = Large_dew_results(3, 0, 0)
                            Solidcount_local = 0

                            For i = 0 To params.NComps
                                Cfrac(i, ArrIndex) = Large_dew_results(0, 1, i)
                                Cgas(i, ArrIndex) = Large_dew_results(2, 1, i)
                                Csolid(i, ArrIndex) = Large_dew_results(3, 1, i)

                                If Csolid(i, ArrIndex) <> 0.0# Then
                                    If Solidcount_local = 0 Then
                                        Tsol_NoSolids_local(ArrIndex) = params.CompName(i)
                                    Else
                                        Tsol_NoSolids_local(ArrIndex) += ", " & params.CompName(i)
                                    End If
                                    Solidcount_local += 1
                                End If
                            Next

                        End If
                    End If
                End If

            ElseIf Pext = False And Retro1_Tsol <> 0.0# AndAlso Ret_Vap_PhaseName <> "" Then

                ' The row is added only if the retrograde point is below the main boundary.
                ' Fractions come from the point itself, and solids from the state 0.05 above it.
                If Retro1_Tsol < Psol_largearray Then
                    ArrIndex += 1
                    ReDim Preserve Tsol(ArrIndex)
                    ReDim Preserve Tsol_NoSolids(ArrIndex)
                    ReDim Preserve Tsol_NoSolids_local(ArrIndex)
                    ReDim Preserve PreviousPSVL_Lqmin(ArrIndex)
                    ReDim Preserve PreviousPSVL_QDew(ArrIndex)
                    ReDim Preserve PreviousPSVL_QBubble(ArrIndex)
                    ReDim Preserve Cgas(params.NComps, ArrIndex)
                    ReDim Preserve Cfrac(params.NComps, ArrIndex)
                    ReDim Preserve Csolid(params.NComps, ArrIndex)

                    'Get results
                    Tsol(ArrIndex) = Retro1_Tsol
                    Tsol_NoSolids(ArrIndex) = Ret_Vap_PhaseName

                    PreviousPSVL_Lqmin(ArrIndex) = Retro1_results(0, 0, 0)
                    PreviousPSVL_QDew(ArrIndex) = Retro1_results(2, 0, 0)
                    PreviousPSVL_QBubble(ArrIndex) = Retro1_results(3, 0, 0)
                    Solidcount_local = 0

                    For i = 0 To params.NComps
                        Cfrac(i, ArrIndex) = Retro1_results(0, 1, i)
                        Cgas(i, ArrIndex) = Retro1_results(2, 1, i)
                        Csolid(i, ArrIndex) = Solid_removal_results(3, 1, i)

                        If Csolid(i, ArrIndex) <> 0.0 Then
                            If Solidcount_local = 0 Then
                                Tsol_NoSolids_local(ArrIndex) = params.CompName(i)
                            Else
                                Tsol_NoSolids_local(ArrIndex) += ", " & params.CompName(i)
                            End If

                            Solidcount_local += 1
                        End If
                    Next

                End If

                ' When the retrograde point holds a solid, the temperature where that solid
                ' disappears is searched between 0.01 above the bubble temperature and 0.01 below
                ' the point.
                If Retro1_results(3, 0, 0) <> 0.0 Then
                    'Locate the solid removal point of the solid retrograde region
                    SolidRemoval_Retro_results = Locate_SolidRemovalPoint_GibbsEnergyMinimisation(params, Pval, z, Pformationbubble_largest + 0.01, Retro1_Tsol - 0.01)
                    Dim SolidRemoval_pt As Double = SolidRemoval_Retro_results(0, 4, 0)
                    SolidRet_PhaseName = "SLVE (Solid Retrograde) to "
                    Lqmin_T = SolidRemoval_Retro_results(0, 0, 0)
                    QDew_Lower = SolidRemoval_Retro_results(2, 0, 0)
                    ' "VLE" when both vapour and liquid are present, "Liquid" when there is no
                    ' vapour, else "Vapour"; the row's solids come from the retrograde point.
                    If Lqmin_T <> 0 And QDew_Lower <> 0 Then
                        SolidRet_PhaseName += "VLE"
                    ElseIf Lqmin_T = 0 Then
                        SolidRet_PhaseName += "Liquid"
                    Else
                        SolidRet_PhaseName += "Vapour"
                    End If

                    ArrIndex += 1
                    ReDim Preserve Tsol(ArrIndex)
                    ReDim Preserve Tsol_NoSolids(ArrIndex)
                    ReDim Preserve Tsol_NoSolids_local(ArrIndex)
                    ReDim Preserve PreviousPSVL_Lqmin(ArrIndex)
                    ReDim Preserve PreviousPSVL_QDew(ArrIndex)
                    ReDim Preserve PreviousPSVL_QBubble(ArrIndex)
                    ReDim Preserve Cgas(params.NComps, ArrIndex)
                    ReDim Preserve Cfrac(params.NComps, ArrIndex)
                    ReDim Preserve Csolid(params.NComps, ArrIndex)

                    'Get results
                    Tsol(ArrIndex) = SolidRemoval_pt
                    Tsol_NoSolids(ArrIndex) = SolidRet_PhaseName

                    PreviousPSVL_Lqmin(ArrIndex) = SolidRemoval_Retro_results(0, 0, 0)
                    PreviousPSVL_QDew(ArrIndex) = SolidRemoval_Retro_results(2, 0, 0)
                    PreviousPSVL_QBubble(ArrIndex) = SolidRemoval_Retro_results(3, 0, 0)
                    Solidcount_local = 0

                    For i = 0 To params.NComps
                        Cfrac(i, ArrIndex) = SolidRemoval_Retro_results(0, 1, i)
                        Cgas(i, ArrIndex) = SolidRemoval_Retro_results(2, 1, i)
                        Csolid(i, ArrIndex) = Retro1_results(3, 1, i)

                        If Csolid(i, ArrIndex) <> 0.0 Then
                            If Solidcount_local = 0 Then
                                Tsol_NoSolids_local(ArrIndex) = params.CompName(i)
                            Else
                                Tsol_NoSolids_local(ArrIndex) += ", " & params.CompName(i)
                            End If

                            Solidcount_local += 1
                        End If
                    Next
                End If

            End If


            ' The bubble row is added when a solid exists above the bubble temperature or the main
            ' boundary lies above it.
            If Pext Or Psol_largearray > Pformationbubble_largest Then

                'Take into account the global region (SVE to VLE with Liquid Retrograde)
                If Pext_large <> 0.0 And Global_SVE_results IsNot Nothing Then

                    ArrIndex += 1
                    ReDim Preserve Tsol(ArrIndex)
                    ReDim Preserve Tsol_NoSolids(ArrIndex)
                    ReDim Preserve Tsol_NoSolids_local(ArrIndex)
                    ReDim Preserve PreviousPSVL_Lqmin(ArrIndex)
                    ReDim Preserve PreviousPSVL_QDew(ArrIndex)
                    ReDim Preserve PreviousPSVL_QBubble(ArrIndex)
                    ReDim Preserve Cgas(params.NComps, ArrIndex)
                    ReDim Preserve Cfrac(params.NComps, ArrIndex)
                    ReDim Preserve Csolid(params.NComps, ArrIndex)

                    'Get results
                    Tsol(ArrIndex) = Pext_large
                    Tsol_NoSolids(ArrIndex) = Temp_PhaseName

                    PreviousPSVL_Lqmin(ArrIndex) = Global_SVE_results(0, 0, 0)
                    PreviousPSVL_QDew(ArrIndex) = Global_SVE_results(2, 0, 0)
                    PreviousPSVL_QBubble(ArrIndex) = Global_SVE_results(3, 0, 0)
                    Solidcount_local = 0
                    For i = 0 To params.NComps
                        Cfrac(i, ArrIndex) = Global_SVE_results(0, 1, i)
                        Cgas(i, ArrIndex) = Global_SVE_results(2, 1, i)
                        Csolid(i, ArrIndex) = Ret_Liq_Results(3, 1, i)
                        If Csolid(i, ArrIndex) <> 0.0 Then
                            If Solidcount_local = 0 Then
                                Tsol_NoSolids_local(ArrIndex) = params.CompName(i)
                            Else
                                Tsol_NoSolids_local(ArrIndex) += ", " & params.CompName(i)
                            End If

                            Solidcount_local += 1
                        End If
                    Next
                End If

                ' The bubble row takes PhaseName as its name and its values from the state 0.05
                ' below the bubble temperature.
                ArrIndex += 1
                ReDim Preserve Tsol(ArrIndex)
                ReDim Preserve Tsol_NoSolids(ArrIndex)
                ReDim Preserve Tsol_NoSolids_local(ArrIndex)
                ReDim Preserve PreviousPSVL_Lqmin(ArrIndex)
                ReDim Preserve PreviousPSVL_QDew(ArrIndex)
                ReDim Preserve PreviousPSVL_QBubble(ArrIndex)
                ReDim Preserve Cgas(params.NComps, ArrIndex)
                ReDim Preserve Cfrac(params.NComps, ArrIndex)
                ReDim Preserve Csolid(params.NComps, ArrIndex)

                'Get results
                Tsol(ArrIndex) = Pformationbubble_largest
                Tsol_NoSolids(ArrIndex) = PhaseName

                PreviousPSVL_Lqmin(ArrIndex) = CVLE_Local(0, 0, 0)
                PreviousPSVL_QDew(ArrIndex) = CVLE_Local(2, 0, 0)
                PreviousPSVL_QBubble(ArrIndex) = CVLE_Local(3, 0, 0)
                Solidcount_local = 0
                For i = 0 To params.NComps
                    Cfrac(i, ArrIndex) = CVLE_Local(0, 1, i)
                    Cgas(i, ArrIndex) = CVLE_Local(2, 1, i)
                    Csolid(i, ArrIndex) = CVLE_Local(3, 1, i)
                    If Csolid(i, ArrIndex) <> 0.0 Then
                        If Solidcount_local = 0 Then
                            Tsol_NoSolids_local(ArrIndex) = params.CompName(i)
                        Else
                            Tsol_NoSolids_local(ArrIndex) += ", " & params.CompName(i)
                        End If

                        Solidcount_local += 1
                    End If
                Next
                ' With no solid below and no Pext_large, the solids of the first state above the
                ' bubble temperature are used; if there are still none, the row says "No Solids".
                If Solidcount_local = 0 And Pext_large = 0.0 Then
                    Solidcount_local = 0
                    For i = 0 To params.NComps
                        Csolid(i, ArrIndex) = DPresults(3, 1, i)
                        If Csolid(i, ArrIndex) <> 0.0 Then
                            If Solidcount_local = 0 Then
                                Tsol_NoSolids_local(ArrIndex) = params.CompName(i)
                            Else
                                Tsol_NoSolids_local(ArrIndex) += ", " & params.CompName(i)
                            End If

                            Solidcount_local += 1
                        End If
                    Next
                End If
                If Solidcount_local = 0 Then
                    Tsol_NoSolids_local(ArrIndex) = "No Solids"
                End If
            End If


        End If

        '-------------------------------------------------------- Solid retrograde region below the bubble point ---------------------------------'
        Dim Psol As Double = Pformationbubble_largest
        Dim LinqP_largest As Double = 0.0

        ' Searches for a solid retrograde below the bubble temperature when there is no solid
        ' above it, or when there is one and the bubble name does not end in "to Liquid". A
        ' Nothing result adds no row.
        If (PhaseName.Contains("to Liquid") = False And Pext) Or Pext = False Then
            Lower_Sve_results = RetrogradeSolidPoint_MulticomponentSystem(params, Pval, z, Psol, Pformationbubble_largest)
            If Lower_Sve_results Is Nothing Then

            Else
                LinqP_largest = Lower_Sve_results(0, 4, 0)

                QBubble_Lower = Lower_Sve_results(3, 0, 0)
                ' The name depends on whether the point found still holds a solid.
                If QBubble_Lower = 0 Then
                    ATBP_PhaseName = "SLE (Solid Retrograde) to Liquid"

                Else
                    ATBP_PhaseName = "SLE (Solid Retrograde) to SLE (Normal)"
                End If

                ' This overwrites the name of whichever row is currently last, replacing it with
                ' PhaseName plus the retrograde suffix.
                PhaseName += " (Solid Retrograde)"
                Tsol_NoSolids(ArrIndex) = PhaseName

                ArrIndex += 1
                ReDim Preserve Tsol(ArrIndex)
                ReDim Preserve Tsol_NoSolids(ArrIndex)
                ReDim Preserve Tsol_NoSolids_local(ArrIndex)
                ReDim Preserve PreviousPSVL_Lqmin(ArrIndex)
                ReDim Preserve PreviousPSVL_QDew(ArrIndex)
                ReDim Preserve PreviousPSVL_QBubble(ArrIndex)
                ReDim Preserve Cgas(params.NComps, ArrIndex)
                ReDim Preserve Cfrac(params.NComps, ArrIndex)
                ReDim Preserve Csolid(params.NComps, ArrIndex)


                'Get results
                Tsol(ArrIndex) = LinqP_largest
                Tsol_NoSolids(ArrIndex) = ATBP_PhaseName

                PreviousPSVL_Lqmin(ArrIndex) = Lower_Sve_results(0, 0, 0)
                PreviousPSVL_QDew(ArrIndex) = Lower_Sve_results(2, 0, 0)
                PreviousPSVL_QBubble(ArrIndex) = Lower_Sve_results(3, 0, 0)


                Solidcount_local = 0
                For i = 0 To params.NComps
                    Cfrac(i, ArrIndex) = Lower_Sve_results(0, 1, i)
                    Cgas(i, ArrIndex) = Lower_Sve_results(2, 1, i)
                    ' Solids for this row come from the first state above the bubble temperature;
                    ' "No Solids" is used if there are none.
                    Csolid(i, ArrIndex) = DPresults(3, 1, i)

                    If Csolid(i, ArrIndex) <> 0.0 Then
                        If Solidcount_local = 0 Then
                            Tsol_NoSolids_local(ArrIndex) = params.CompName(i)
                        Else
                            Tsol_NoSolids_local(ArrIndex) += ", " & params.CompName(i)
                        End If

                        Solidcount_local += 1
                    End If
                Next
                If Solidcount_local = 0 Then
                    Tsol_NoSolids_local(ArrIndex) = "No Solids"
                End If
            End If
        End If
        '----------------------------------------------Get the Liquid to Solid point-------------------------------------------------
        If Tsol_NoSolids(ArrIndex).Contains("to Liquid") Then


            If LinqP_largest <> 0.0 Then
                Psol_up = LinqP_largest
            Else
                Psol_up = Pformationbubble_largest
            End If
            Pstart_large = params.SolidTm.Min() - 10
            Dim Pformation_Liquidicetrans As Double = QuickSolidFormationFinder_Robust(params, z, Pval, Psol_up, Pstart_large, Pformationbubble_largest)
            Sve_Solidpressure_results = SLV_Equilibrium_Improved(params, Pformation_Liquidicetrans - 0.001, Pval, z, Pformationbubble_largest, False)


            ArrIndex += 1
            ReDim Preserve Tsol(ArrIndex)
            ReDim Preserve Tsol_NoSolids(ArrIndex)
            ReDim Preserve Tsol_NoSolids_local(ArrIndex)
            ReDim Preserve PreviousPSVL_Lqmin(ArrIndex)
            ReDim Preserve PreviousPSVL_QDew(ArrIndex)
            ReDim Preserve PreviousPSVL_QBubble(ArrIndex)
            ReDim Preserve Cgas(params.NComps, ArrIndex)
            ReDim Preserve Cfrac(params.NComps, ArrIndex)
            ReDim Preserve Csolid(params.NComps, ArrIndex)


            Liquid_PhaseName = "Liquid to SLE"

            Tsol(ArrIndex) = Pformation_Liquidicetrans
            Tsol_NoSolids(ArrIndex) = Liquid_PhaseName

            PreviousPSVL_Lqmin(ArrIndex) = Sve_Solidpressure_results(0, 0, 0)
            PreviousPSVL_QDew(ArrIndex) = 1
            PreviousPSVL_QBubble(ArrIndex) = Sve_Solidpressure_results(3, 0, 0)

            Solidcount_local = 0

            For i = 0 To params.NComps
                Cfrac(i, ArrIndex) = Sve_Solidpressure_results(0, 1, i)
                Cgas(i, ArrIndex) = Sve_Solidpressure_results(2, 1, i)
                Csolid(i, ArrIndex) = Sve_Solidpressure_results(3, 1, i)

                If Csolid(i, ArrIndex) <> 0.0 Then
                    If Solidcount_local = 0 Then
                        Tsol_NoSolids_local(ArrIndex) = params.CompName(i)
                    Else
                        Tsol_NoSolids_local(ArrIndex) += ", " & params.CompName(i)
                    End If
                    Solidcount_local += 1
                End If
            Next

            If Solidcount_local = 0 Then
                Tsol_NoSolids_local(ArrIndex) = "No Solids"
            End If
        End If

        'Add in the bubble point
        Dim Bubble_Num As Integer = 4
        If OutputBubblePoint = True Then Bubble_Num = 5

        ' Columns: 0 is the name, 1 the temperature, 2 the solids, and 3 and 4 the vapour and
        ' liquid slot values. Then come three blocks of NComps+1 for Cfrac, Cgas and Csolid.
        ' Example: NComps 2 gives 5–7, 8–10 and 11–13, with an upper bound of 4+3·3 = 13.
        Dim SSSresults(Bubble_Num, 4 + 3 * (params.NComps + 1)) As String
        Dim PsatST As Double
        Dim PdewPbubble As Double

        If OutputBubblePoint = True Then
            Bubble_Num = 5
            SSSresults(Bubble_Num, 0) = "Bubble Point Temperature"
            ' Recomputes the bubble temperature with solids off, from element 2 of the saturation
            ' data, with tolerance 1e-5 and its distance from PLowest. This overwrites
            ' Pformationbubble_largest only after every search that used it has run.
            PsatST = CType(FindLowestSaturationTemperature(params, Pval, z), Double())(2)
            PdewPbubble = Abs(PsatST - PLowest)

            Pformationbubble_largest = CType(LocateBubblePointTemperature_BisectionMethod(params, PsatST, Pval, z, "Solids Off",
                                                            0.00001, PdewPbubble, True), Double())(1)
            SSSresults(Bubble_Num, 1) = Pformationbubble_largest
        End If

        ' Names pass through RenamePhaseNames before output.
        Tsol_NoSolids = RenamePhaseNames(Tsol_NoSolids)
        ' In melting-only mode only row 0, the main boundary, is written, although the searches
        ' below the bubble temperature have still run.
        If LocateMeltingTemperatureOnly = True Then
            ArrIndex = 0
        End If

        ' Copies each row into the string table; the numbers are converted to strings on
        ' assignment.
        For j = 0 To ArrIndex
            SSSresults(j, 0) = Tsol_NoSolids(j)
            SSSresults(j, 1) = Tsol(j)
            SSSresults(j, 2) = Tsol_NoSolids_local(j)
            SSSresults(j, 3) = PreviousPSVL_Lqmin(j)
            SSSresults(j, 4) = PreviousPSVL_QDew(j)

            For s = 0 To params.NComps
                ' Component s of block b goes to column 5 + s + b·(NComps+1); example: NComps 2,
                ' Cgas (b = 1) of s = 0 goes to column 8.
                SSSresults(j, 5 + s + 0 * (params.NComps + 1)) = Cfrac(s, j)
                SSSresults(j, 5 + s + 1 * (params.NComps + 1)) = Cgas(s, j)
                SSSresults(j, 5 + s + 2 * (params.NComps + 1)) = Csolid(s, j)
            Next

        Next

        Return SSSresults

    End Function
End Module
