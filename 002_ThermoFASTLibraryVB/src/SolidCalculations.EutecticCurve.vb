Partial Public Module SolidCalculations
    '*********************************************************************
    '*                   Calculate Eutectic Phase Envelope               *
    '*********************************************************************
    '                 Used for Binary Solid Thermodynamic calculation

    Public Function CalculateEutecticCurve(ByRef params As CalculationData.CalculationParameters, ByVal SelectedComponent As String, ByVal FluidNumber As Integer)
        '******************************************
        'Parameters
        Dim Results(,) As String
        Dim Phase(2) As String
        '******************************************

        Dim NumberofColumns As Integer = 18 + params.NComps + params.NComps + 1
        ' This pressure is held fixed for every solid-equilibrium evaluation below, so the whole
        ' curve is one isobar.
        Dim Pressure As Double = params.Eutectic_P
        ' Indexed in listed order, 0 to Listed_NComps. It holds the mole fractions of the passive
        ' components, and the selected component's slot is always zero.
        Dim FluidComposition(params.Listed_NComps) As Double
        ' Phase(0) = "VLE", Phase(1) = "SVE", Phase(2) = "SLVE"
        Phase(0) = "VAP" 'Represent both SVE and Freezing (because freezing can not happen if VAP is not present)  
        Phase(1) = "LIQ" 'Represent SLE other phases will be ignored here.
        Phase(2) = "SOL" 'Represent SLE other phases will be ignored here.

        '****************************************************************************************************
        'Step 0: Prepare input and convert molar composition to Mass
        '****************************************************************************************************
        'Set Active and Passive Components
        If params.Listed_NComps = 1 Then
            ' With exactly two listed components, every non-selected slot becomes 1.0 and the
            ' selected slot becomes 0.0. For listed names A and B with B selected, this gives
            ' [1.0, 0.0] before normalising.
            For i = 0 To params.Listed_NComps
                If params.SaveList_CompName(i) <> SelectedComponent Then FluidComposition(i) = 1.0
                If params.SaveList_CompName(i) = SelectedComponent Then FluidComposition(i) = 0.0
            Next
        Else
            For i = 0 To params.Listed_NComps
                ' With more components, the fluid's overall molar composition is copied with the
                ' selected slot zeroed. For example, [0.2, 0.3, 0.5] with the third selected
                ' becomes [0.2, 0.3, 0.0] and is rescaled below to [0.4, 0.6, 0.0].
                If params.SaveList_CompName(i) <> SelectedComponent Then FluidComposition(i) = params.OverallComposition(FluidNumber, i) 'composition in molar fraction 
                If params.SaveList_CompName(i) = SelectedComponent Then FluidComposition(i) = 0.0
            Next
            'Rescales Passive Components so that the total is 1 (=100%).
        End If
        FluidComposition = UtilityFunctions.Normalise(FluidComposition)
        '****************************************************************************************************
        'Step 1: Find temperature boundary "Box" for SVE or SLVE lines
        '****************************************************************************************************
        Dim CompositionInMoleFraction(), CompositionInMassFraction() As Double
        ' Holds the selected component's mole fraction for every evaluated point. Slots 0 and 1
        ' are always the end points 0.0 and 1.0, and further slots are appended as the sweep and
        ' the eutectic trace add points.
        Dim Composition(1) As Double
        ' step0 is both the loop index and the index of the last stored point, so every appended
        ' point first increments it and then grows the arrays to that size.
        Dim step0 As Integer = 0
        ' Pmax first tracks the larger row-0 value of the two end points. It is reused later as a
        ' composition bound in the trace-direction search.
        Dim Pmin, Pmax, Tmin, Tmax As Double
        ' Records which end composition, 0.0 or 1.0, had the larger row-0 value. It keeps its
        ' default 0.0 when neither end is above zero, and it chooses the search branch in Step 4.
        Dim Pmax_old As Double

        'This code also store value for beyond the existance of each P-H split
        'Store value for low temperature solid equilibrium (Results_Solid)
        Dim Results_Solid(3, 1) As Double
        ' The per-point arrays are shaped (row 0 to 3, point) with the point index last, because
        ' ReDim Preserve can only grow the last dimension. Rows mirror the first four rows of the
        ' solver table: label text, numeric value, solid component id, pressure and temperature.
        Dim Results_SolidSVE(3, 1) As String
        Dim Results_SolidSVE_ID(3, 1) As String

        Dim Results_SolidPres(3, 1) As Double
        Dim Results_SolidTemp(3, 1) As Double

        'ALl value for eutectic search (Store both SVE, and SLVE value)
        Dim Zeutectic(params.Listed_NComps, 1) As Double
        Dim ZeutecticMass(params.Listed_NComps, 1) As Double

        'Calculation SVE or SLVE boundaries
        Composition(0) = 0.0 'Minimum boundaries
        Composition(1) = 1.0 'Maximum Boundaries

        'Step 1: Find maximum and minimum boundary for both SVE and SLVE
        Pmax = 0.0
        ' Evaluates only the two pure-composition end points, passing True as the fourth solver
        ' argument. The sweep below passes False or the mixture flag instead.
        For step0 = 0 To 1
            'Calculate composition in molar and massfraction
            CompositionInMoleFraction = OverallCompositionCalculator(params, Composition(step0), SelectedComponent, FluidComposition)
            CompositionInMassFraction = PhysicalUnits.ConvertComposition(CompositionInMoleFraction, params.MWi, PhysicalUnits.PhysicalUnitType.MolarComposition, PhysicalUnits.PhysicalUnitType.MassComposition)

            If params.NComps <= 1 Then
                ' Both branches make the same call, so the component count does not change the
                ' end-point evaluation.
                Results = SolidRegionFinder_GibbsEnergyMinimisation(params, Pressure, CompositionInMoleFraction, True, False)
            Else
                'Perform Solid Equilibrium Calculation (or simple eutectic) if allowed
                Results = SolidRegionFinder_GibbsEnergyMinimisation(params, Pressure, CompositionInMoleFraction, True, False)

            End If

            For j = 0 To 3
                ' Solver columns 0 to 4 are split into the five per-point arrays. Columns 1, 3 and
                ' 4 must parse as numbers or CDbl throws.
                Results_SolidSVE(j, step0) = Results(j, 0)
                Results_Solid(j, step0) = CDbl((Results(j, 1)))
                Results_SolidSVE_ID(j, step0) = Results(j, 2)
                Results_SolidPres(j, step0) = CDbl((Results(j, 3)))
                Results_SolidTemp(j, step0) = CDbl((Results(j, 4)))

            Next


            For j = 0 To params.NComps
                For i = 0 To params.Listed_NComps
                    ' Maps each calculation-order index j to its listed-order slot i by name, so
                    ' the stored fractions line up with SaveList_CompName.
                    If params.CompName(j) = params.SaveList_CompName(i) Then
                        Zeutectic(i, step0) = CompositionInMoleFraction(j)
                        ZeutecticMass(i, step0) = CompositionInMassFraction(j)
                    End If
                Next
            Next

            ' Strict greater-than with Pmax starting at 0.0 means a tie keeps composition 0.0, and
            ' non-positive values never set Pmax_old.
            If Results_Solid(0, step0) > Pmax Then
                Pmax = Results_Solid(0, step0)
                Pmax_old = Composition(step0)
            End If
        Next
        'Find Tmin (the lowest temperature of both SLVE and SVE), and Pmax

        'Step 2: Find intersection between SVE and Freezing(SLE) by reducing composition by 0.001 for each step
        step0 = 1
        ' Set once the composition sweep reaches its low end. It is the only exit of the loop
        ' below.
        Dim signal_SVE As Boolean = False
        Dim step_increment As Double = 0.1
        Dim step_increment_fine As Double = 0.05
        ' The first step after 1.0 is always 0.001. Steps then follow the rule at the end of the
        ' loop: traced from 1.0 this gives 0.999, 0.949, 0.899, 0.799, and so on in 0.1 steps down
        ' to 0.099, where the loop stops.
        Dim nextStepMolar As Double = 0.001

        Dim NegativeFlashequilibrium As Boolean = False
        'Accelerator for searching
        If System.Math.Abs(Results_Solid(0, 0) - Results_Solid(1, 0)) > 30 Then step_increment = 0.05
        If System.Math.Abs(Results_Solid(0, 0) - Results_Solid(1, 0)) > 30 Then step_increment_fine = 0.02
        If params.NComps >= 1 Then step_increment = 0.1
        If params.NComps >= 1 Then step_increment_fine = 0.05
        ' Sweeps the selected component's mole fraction downward from 1.0, appending one solver
        ' evaluation per composition.
        Do Until signal_SVE = True

            step0 += 1
            ' Every per-point array must grow together so the point index stays aligned across
            ' them.
            ReDim Preserve Results_SolidSVE(3, step0) 'SVEZ
            ReDim Preserve Results_Solid(3, step0) 'SVEZ
            ReDim Preserve Results_SolidSVE_ID(3, step0) 'SVEZ

            ReDim Preserve Results_SolidPres(3, step0) 'SVEZ
            ReDim Preserve Results_SolidTemp(3, step0) 'SVEZ

            ReDim Preserve Composition(step0) 'X, Y, Z
            ReDim Preserve Zeutectic(params.Listed_NComps, step0) 'X, Y, Z

            ReDim Preserve ZeutecticMass(params.Listed_NComps, step0) 'X, Y, Z

            ' Rounded to four decimals, so repeated subtraction does not drift. For example, 0.999
            ' - 0.05 is stored as exactly 0.949.
            Composition(step0) = Math.Round(Composition(step0 - 1) - nextStepMolar, 4)

            'Calculate composition in molar and massfraction
            CompositionInMoleFraction = OverallCompositionCalculator(params, Composition(step0), SelectedComponent, FluidComposition)
            CompositionInMassFraction = PhysicalUnits.ConvertComposition(CompositionInMoleFraction, params.MWi, PhysicalUnits.PhysicalUnitType.MolarComposition, PhysicalUnits.PhysicalUnitType.MassComposition)

            If params.NComps <= 1 Then
                ' Inside the sweep the fourth solver argument is False for one or fewer
                ' components, or the global melting-only flag for mixtures.
                Results = SolidRegionFinder_GibbsEnergyMinimisation(params, Pressure, CompositionInMoleFraction, False, False)
            Else
                'Perform Solid Equilibrium Calculation (or simple eutectic) if allowed
                Results = SolidRegionFinder_GibbsEnergyMinimisation(params, Pressure, CompositionInMoleFraction, CalculationData.LocateMeltingTemperatureOnly_MCMixtures, False)
            End If

            For j = 0 To 3
                Results_SolidSVE(j, step0) = Results(j, 0)
                Results_Solid(j, step0) = CDbl((Results(j, 1)))
                Results_SolidSVE_ID(j, step0) = Results(j, 2)
                Results_SolidPres(j, step0) = CDbl((Results(j, 3)))
                Results_SolidTemp(j, step0) = CDbl((Results(j, 4)))
            Next

            For j = 0 To params.NComps
                For i = 0 To params.Listed_NComps
                    If params.CompName(j) = params.SaveList_CompName(i) Then
                        Zeutectic(i, step0) = CompositionInMoleFraction(j)
                        ZeutecticMass(i, step0) = CompositionInMassFraction(j)
                    End If
                Next
            Next

            ' Stops once the next step would leave less than 95% of a step. For example, at 0.099
            ' with step 0.1 the check gives -0.001 < 0.095, so the sweep ends. At 0.199 it gives
            ' 0.099, which is not below 0.095, so the sweep continues.
            If (Composition(step0) - nextStepMolar) < (nextStepMolar * 0.95) Then
                If Composition(step0) = 0.01 Then NegativeFlashequilibrium = False
                If Composition(step0) <> 0.01 Then NegativeFlashequilibrium = True


                ' Only a point landing exactly on 0.01 gets the extra near-zero point. Any other
                ' stopping composition just ends the sweep.
                If NegativeFlashequilibrium = False And Composition(step0) = 0.01 Then
                    'Preform solid calculation by adding step
                    step0 += 1

                    ReDim Preserve Results_SolidSVE(3, step0) 'SVEZ
                    ReDim Preserve Results_Solid(3, step0) 'SVEZ
                    ReDim Preserve Results_SolidSVE_ID(3, step0) 'SVEZ

                    ReDim Preserve Results_SolidPres(3, step0) 'SVEZ
                    ReDim Preserve Results_SolidTemp(3, step0) 'SVEZ

                    ReDim Preserve Composition(step0) 'X, Y, Z
                    ReDim Preserve Zeutectic(params.Listed_NComps, step0) 'X, Y, Z

                    ReDim Preserve ZeutecticMass(params.Listed_NComps, step0) 'X, Y, Z

                    ' Uses 1e-10 rather than 0.0, so after sorting this entry is distinct from the
                    ' composition-0 end point and the index lookup can tell the two apart.
                    Composition(step0) = 0.0000000001

                    For j = 0 To 3
                        ' The near-zero point reuses the composition-0 end-point results instead
                        ' of calling the solver again.
                        Results_SolidSVE(j, step0) = Results_SolidSVE(j, 0)
                        Results_Solid(j, step0) = Results_Solid(j, 0)
                        Results_SolidSVE_ID(j, step0) = Results_SolidSVE_ID(j, 0)

                        Results_SolidPres(j, step0) = Results_SolidPres(j, 0)
                        Results_SolidTemp(j, step0) = Results_SolidTemp(j, 0)

                    Next


                    For j = 0 To params.NComps
                        For i = 0 To params.Listed_NComps
                            If params.CompName(j) = params.SaveList_CompName(i) Then
                                Zeutectic(i, step0) = Zeutectic(i, 0)
                                ZeutecticMass(i, step0) = ZeutecticMass(i, 0)
                                ' For the selected component, both the mole and the mass fraction
                                ' are set to the same 1e-10 value. The other components keep the
                                ' composition-0 fractions.
                                If params.CompName(j) = SelectedComponent Then
                                    Zeutectic(i, step0) = Composition(step0)
                                    ZeutecticMass(i, step0) = Composition(step0)
                                End If
                            End If
                        Next
                    Next

                    NegativeFlashequilibrium = True 'We set it to true cause we already had found the point
                    signal_SVE = True
                Else
                    signal_SVE = True
                End If
            End If

            If signal_SVE = False Then
                ' Below or at 0.9 the coarse step applies, above 0.9 the fine step applies, and at
                ' or below 0.1 the fine step applies again. This makes the sweep dense near both
                ' pure ends.
                If Composition(step0) <= 0.9 Then nextStepMolar = step_increment Else nextStepMolar = step_increment_fine
                If Composition(step0) <= 0.1 Then nextStepMolar = step_increment_fine
            End If

        Loop
        '****************************************************************************************************
        'Step 3: Find and map out eutectic between the two points found in step 1 and found for this component decreasing compositions
        '****************************************************************************************************

        'First locate where the composition cross

        'Deterine which branch crosss
        'Find Cross between composition
        Dim Step0max As Integer
        ' Remembers the last sweep index, because step0 is reused as a loop variable next.
        Step0max = step0
        ' PMinDBL and PMaxDBL bracket where the first solid changes. PMaxDBL ends as the lowest
        ' composition whose row-0 solid is the selected component. PMinDBL ends as the highest
        ' composition whose solid is another component.
        Dim PMinDBL As Double = 0.0
        Dim PMaxDBL As Double = 1.0

        Dim TminDBL As Double
        Dim TMaxDBL As Double

        For step0 = 0 To Step0max
            ' Example: with solids A at 0.0, 0.099 and 0.199, and the selected component B at
            ' 0.299 up to 1.0, this leaves PMaxDBL = 0.299 and PMinDBL = 0.199. The eutectic then
            ' lies between them.
            If (PMaxDBL >= Composition(step0)) And (Results_SolidSVE_ID(0, step0) = SelectedComponent) Then
                PMaxDBL = Composition(step0)
                TMaxDBL = Results_Solid(0, step0)
            ElseIf PMinDBL <= Composition(step0) And Results_SolidSVE_ID(0, step0) <> SelectedComponent Then
                PMinDBL = Composition(step0)
                TminDBL = Results_Solid(0, step0)
            End If
        Next

        ' Perform equilibrium
        Dim TminmaxAccuracy As Double = 0.001
        Dim LocateEutecticPoint_table As String(,)
        ' The bracket is shrunk by 1e-10 on each side so the search does not start exactly on an
        ' already evaluated point. Row 0 of the returned table holds the eutectic composition and
        ' temperature, and the rows after it hold traced points.
        LocateEutecticPoint_table = LocateEutecticPoint(params, SelectedComponent, PMaxDBL - 0.0000000001, PMinDBL + 0.0000000001, TMaxDBL, TminDBL, FluidComposition, TminmaxAccuracy)

        Dim LocateEutectic_Composition, LocateEutectic_Temperature As Double
        LocateEutectic_Composition = CDbl(LocateEutecticPoint_table(0, 0))
        LocateEutectic_Temperature = CDbl(LocateEutecticPoint_table(0, 1))

        'Check if pure component is less dense than the solid (normal condition don't change/ flip), if not (density raise with raitio) flip the values
        If LocateEutectic_Temperature > Results_Solid(0, 0) Then
            LocateEutectic_Composition = PMinDBL
            If PMinDBL = 0 Then LocateEutectic_Composition = 0.0000000001

            LocateEutectic_Temperature = Results_Solid(0, 0)
        ElseIf LocateEutectic_Temperature > Results_Solid(0, 1) Then
            LocateEutectic_Composition = PMinDBL
            If PMinDBL = 0 Then LocateEutectic_Composition = 0.9999999999

            LocateEutectic_Temperature = Results_Solid(0, 1)
        End If


        Dim stepTotal As Integer
        ' Rows 1 through GetLength(0) - 2 are appended as extra points. Row 0 is the eutectic
        ' itself, and the final row is not copied.
        stepTotal = LocateEutecticPoint_table.GetLength(0) - 2

        step0 = Step0max
        ' Table layout: column 0 is composition and column 1 is solid id. Columns 2 + 4j to 5 + 4j
        ' hold value, label, pressure and temperature for rows j = 0 to 3, covering columns 2 to
        ' 17. Mole fractions start at 18, and mass fractions start at 18 + NComps + 1.
        Dim NcomponentCorrection As Integer = 4
        For i = 1 To stepTotal
            step0 += 1

            'Preform solid calculation by adding step
            ReDim Preserve Results_SolidSVE(3, step0) 'SVEZ
            ReDim Preserve Results_Solid(3, step0) 'SVEZ
            ReDim Preserve Results_SolidSVE_ID(3, step0) 'SVEZ

            ReDim Preserve Results_SolidPres(3, step0) 'SVEZ
            ReDim Preserve Results_SolidTemp(3, step0) 'SVEZ

            ReDim Preserve Composition(step0) 'X, Y, Z
            ReDim Preserve Zeutectic(params.Listed_NComps, step0) 'X, Y, Z

            ReDim Preserve ZeutecticMass(params.Listed_NComps, step0) 'X, Y, Z

            ' Appended points continue after Step0max, so they are unsorted relative to the sweep
            ' points until Step 4.
            Composition(step0) = CDbl(LocateEutecticPoint_table(i, 0))

            For j = 0 To 3
                Results_Solid(j, step0) = CDbl(LocateEutecticPoint_table(i, 2 + (j * NcomponentCorrection)))
                Results_SolidSVE(j, step0) = LocateEutecticPoint_table(i, 3 + (j * NcomponentCorrection))
                ' Every row j of the point gets the same solid id from table column 1.
                Results_SolidSVE_ID(j, step0) = LocateEutecticPoint_table(i, 1)

                Results_SolidPres(j, step0) = CDbl(LocateEutecticPoint_table(i, 4 + (j * NcomponentCorrection)))
                Results_SolidTemp(j, step0) = CDbl(LocateEutecticPoint_table(i, 5 + (j * NcomponentCorrection)))
            Next

            For j = 0 To params.NComps
                For m = 0 To params.Listed_NComps
                    If params.CompName(j) = params.SaveList_CompName(m) Then
                        ' The table's fraction columns are in calculation order. They are remapped
                        ' by name into listed order, as in the sweep.
                        Zeutectic(m, step0) = CDbl(LocateEutecticPoint_table(i, 18 + j))
                        ZeutecticMass(m, step0) = CDbl(LocateEutecticPoint_table(i, 18 + params.NComps + 1 + j))
                    End If
                Next
            Next
        Next

        '*************************************************************************************************************
        'Step 4: Trace down any eutectic composition found and find all the P-T's related. Also find zeutectic values
        '*************************************************************************************************************

        Dim step_all As Integer = step0

        'prepare value arrangement
        Dim Composition_Pre(step0) As Double 'PMIN + PMAX
        ' Scratch copies used to reorder all per-point arrays by ascending composition.
        Dim Composition_Pre_sort(step0) As Double 'PMIN + PMAX

        Dim Results_Pre_sort(3, step0) As Double 'SLEZ
        Dim Results_SolidSVE_Pre_sort(3, step0) As String

        Dim Pressure_Pre_sort(3, step0) As Double 'DELP
        Dim Temperature_Pre_sort(3, step0) As Double 'DELP

        Dim Results_SolidSVE_ID_Pre_sort(3, step0) As String

        Dim Zeutectic_Pre_sort(params.Listed_NComps, step0) As Double 'X, Y, Z
        Dim ZeutecticMass_Pre_sort(params.Listed_NComps, step0) As Double 'X, Y, Z


        'sort
        For i = 0 To step0
            Composition_Pre(i) = Composition(i)
        Next

        ' Sorts only the composition values. The loop below finds each sorted value's original
        ' index so the other arrays can follow it.
        Array.Sort(Composition_Pre)

        Dim stepcal As Integer
        For i = 0 To step0
            stepcal = 0
            ' Linear search for the first original index with an equal composition. Equal
            ' compositions therefore all resolve to the same first index, and every sorted value
            ' is guaranteed to exist in Composition.
            Do Until Not (Composition_Pre(i) <> Composition(stepcal))
                stepcal += 1
            Loop

            Composition_Pre_sort(i) = Composition(stepcal)

            For j = 0 To 3
                Results_Pre_sort(j, i) = Results_Solid(j, stepcal)
                Results_SolidSVE_Pre_sort(j, i) = Results_SolidSVE(j, stepcal)

                Pressure_Pre_sort(j, i) = Results_SolidPres(j, stepcal)
                Temperature_Pre_sort(j, i) = Results_SolidTemp(j, stepcal)

                Results_SolidSVE_ID_Pre_sort(j, i) = Results_SolidSVE_ID(j, stepcal)
            Next

            For j = 0 To params.Listed_NComps
                Zeutectic_Pre_sort(j, i) = Zeutectic(j, stepcal)
                ZeutecticMass_Pre_sort(j, i) = ZeutecticMass(j, stepcal)
            Next
        Next

        'For search of the right composition
        For i = 0 To step_all
            ' Writes the sorted order back, so the trace search below can walk neighbouring
            ' compositions by index.
            Composition(i) = Composition_Pre_sort(i)
            For j = 0 To 3
                Results_Solid(j, i) = Results_Pre_sort(j, i)
                Results_SolidSVE(j, i) = Results_SolidSVE_Pre_sort(j, i)

                Results_SolidPres(j, i) = Pressure_Pre_sort(j, i)
                Results_SolidTemp(j, i) = Temperature_Pre_sort(j, i)

                Results_SolidSVE_ID(j, i) = Results_SolidSVE_ID_Pre_sort(j, i)
            Next

            For j = 0 To params.Listed_NComps
                Zeutectic(j, i) = Zeutectic_Pre_sort(j, i)
                ZeutecticMass(j, i) = ZeutecticMass_Pre_sort(j, i)
            Next
        Next

        'Locate Composition
        Dim compositionCheck As Boolean = False

        'Find the SVE 
        Dim EutTrace_type As String = Nothing
        ' When the composition-1 end had the larger row-0 value, the search walks down from the
        ' second-highest point. It looks for the first point whose row-0 label contains neither
        ' "to SLE" nor "to Solid".
        If Pmax_old = 1.0 Then
            'Locate SVE
            step0 = step_all - 1
            Do Until compositionCheck = True
                If step0 < 0 Then 'first value
                    compositionCheck = True
                ElseIf (Results_SolidSVE(0, step0).Contains("to SLE")) = False And (Results_SolidSVE(0, step0).Contains("to Solid")) = False Then
                    'Find destiantion
                    compositionCheck = True

                    ' The bracket is that point and its higher-composition neighbour. If no point
                    ' qualifies, step0 ends at -1.
                    Pmin = Composition(step0 + 1)
                    Tmin = Results_Solid(0, step0 + 1)

                    Pmax = Composition(step0)
                    Tmax = Results_Solid(0, step0)

                    'Calculate composition calculator to find the exact point required
                Else
                    step0 -= 1
                End If
            Loop
            EutTrace_type = "to SLE"

        ElseIf Pmax_old = 0.0 Then
            'Locate SLVE
            step0 = 0
            ' When the composition-0 end won, or neither end was above zero, the search walks up
            ' from index 1. It takes the first point without "to Solid" that either lacks "to SLE"
            ' or is the last point, and brackets it with its lower neighbour.
            Do Until compositionCheck = True
                If step0 > step_all Then 'first value
                    compositionCheck = True
                ElseIf ((Results_SolidSVE(0, step0).Contains("to SLE") = False) Or (step0 = step_all)) And (step0 >= 1) And Results_SolidSVE(0, step0).Contains("to Solid") = False Then
                    'Find destiantion
                    compositionCheck = True

                    Pmin = Composition(step0)
                    Tmin = Results_Solid(0, step0)

                    Pmax = Composition(step0 - 1)
                    Tmax = Results_Solid(0, step0 - 1)

                    'Calculate composition calculator to find the exact point required
                Else
                    step0 += 1
                End If
            Loop
            EutTrace_type = "SVE or SLVE"
        End If

        compositionCheck = True
        ' compositionCheck is true only if the search stopped on a valid index rather than running
        ' off either end.
        If step0 < 0 Or step0 > step_all Then compositionCheck = False

        Dim SolverApproval As Boolean = True
        If compositionCheck = True And params.NComps <= 1 And (SolverApproval = False) Then
            TminmaxAccuracy = 0.1
            LocateEutecticPoint_table = LocateSLETransition(params, Pressure, SelectedComponent, Pmin, Pmax, Tmin, Tmax, EutTrace_type, FluidComposition, TminmaxAccuracy)

            Dim stepTotal3 As Integer
            stepTotal3 = LocateEutecticPoint_table.GetLength(0) - 2

            step_all = Composition.Length - 1
            step0 = step_all
            NcomponentCorrection = 4
            For i = 1 To stepTotal3
                step0 += 1

                'Preform solid calculation by adding step
                ReDim Preserve Results_SolidSVE(3, step0) 'SVEZ
                ReDim Preserve Results_Solid(3, step0) 'SVEZ

                ReDim Preserve Results_SolidPres(3, step0) 'SVEZ
                ReDim Preserve Results_SolidTemp(3, step0) 'SVEZ

                ReDim Preserve Results_SolidSVE_ID(3, step0) 'SVEZ

                ReDim Preserve Composition(step0) 'X, Y, Z
                ReDim Preserve Zeutectic(params.Listed_NComps, step0) 'X, Y, Z
                ReDim Preserve ZeutecticMass(params.Listed_NComps, step0) 'X, Y, Z

                Composition(step0) = CDbl(LocateEutecticPoint_table(i, 0))

                For j = 0 To 3
                    Results_Solid(j, step0) = CDbl(LocateEutecticPoint_table(i, 2 + (j * NcomponentCorrection)))
                    Results_SolidSVE(j, step0) = LocateEutecticPoint_table(i, 3 + (j * NcomponentCorrection))
                    Results_SolidSVE_ID(j, step0) = CStr(Results(j, 2) = LocateEutecticPoint_table(i, 1))

                    Results_SolidPres(j, step0) = CDbl(LocateEutecticPoint_table(i, 4 + (j * NcomponentCorrection)))
                    Results_SolidTemp(j, step0) = CDbl(LocateEutecticPoint_table(i, 5 + (j * NcomponentCorrection)))

                Next

                For j = 0 To params.NComps
                    For m = 0 To params.Listed_NComps
                        If params.CompName(j) = params.SaveList_CompName(m) Then
                            Zeutectic(m, step0) = CDbl(LocateEutecticPoint_table(i, 18 + j))
                            ZeutecticMass(m, step0) = CDbl(LocateEutecticPoint_table(i, 18 + params.NComps + 1 + j))
                        End If
                    Next
                Next
            Next
            step_all = step0


            'prepare value arrangement
            ReDim Preserve Composition_Pre(step0) 'PMIN + PMAX
            ReDim Preserve Composition_Pre_sort(step0) 'PMIN + PMAX

            ReDim Preserve Results_Pre_sort(3, step0) 'SLEZ
            ReDim Preserve Results_SolidSVE_Pre_sort(3, step0)

            ReDim Preserve Pressure_Pre_sort(3, step0) 'DELP
            ReDim Preserve Temperature_Pre_sort(3, step0) 'DELP

            ReDim Preserve Results_SolidSVE_ID_Pre_sort(3, step0)

            ReDim Preserve Zeutectic_Pre_sort(params.Listed_NComps, step0) 'X, Y, Z
            ReDim Preserve ZeutecticMass_Pre_sort(params.Listed_NComps, step0) 'X, Y, Z


            'sort
            For i = 0 To step0
                Composition_Pre(i) = Composition(i)
            Next

            Array.Sort(Composition_Pre)

            For i = 0 To step0
                stepcal = 0
                Do Until Not (Composition_Pre(i) <> Composition(stepcal))
                    stepcal += 1
                Loop

                Composition_Pre_sort(i) = Composition(stepcal)

                For j = 0 To 3
                    Results_Pre_sort(j, i) = Results_Solid(j, stepcal)
                    Results_SolidSVE_Pre_sort(j, i) = Results_SolidSVE(j, stepcal)

                    Pressure_Pre_sort(j, i) = Results_SolidPres(j, stepcal)
                    Temperature_Pre_sort(j, i) = Results_SolidTemp(j, stepcal)

                    Results_SolidSVE_ID_Pre_sort(j, i) = Results_SolidSVE_ID(j, stepcal)
                Next

                For j = 0 To params.Listed_NComps
                    Zeutectic_Pre_sort(j, i) = Zeutectic(j, stepcal)
                    ZeutecticMass_Pre_sort(j, i) = ZeutecticMass(j, stepcal)
                Next
            Next

            'For search of the right composition
            For i = 0 To step_all
                Composition(i) = Composition_Pre_sort(i)
                For j = 0 To 3
                    Results_Solid(j, i) = Results_Pre_sort(j, i)
                    Results_SolidSVE(j, i) = Results_SolidSVE_Pre_sort(j, i)

                    Results_SolidPres(j, i) = Pressure_Pre_sort(j, i)
                    Results_SolidTemp(j, i) = Temperature_Pre_sort(j, i)

                    Results_SolidSVE_ID(j, i) = Results_SolidSVE_ID_Pre_sort(j, i)
                Next

                For j = 0 To params.Listed_NComps
                    Zeutectic(j, i) = Zeutectic_Pre_sort(j, i)
                    ZeutecticMass(j, i) = ZeutecticMass_Pre_sort(j, i)
                Next
            Next
        End If


        'Store h-p value as required in table result
        '*************************************************************************************************************
        'Step 5: Store into result table
        '*************************************************************************************************************


        '8 results, doesnt include Component name types
        'Create new table, removing the extra component calculated (In the PH boundaries included)
        step_all = Composition_Pre_sort.Length - 1
        ' ReDim without Preserve clears the table. Rows 0 to step_all receive the sorted points,
        ' and row step_all + 1 is a summary row. The column count 18 + 2 × (NComps + 1) fits the
        ' layout above.
        ReDim Results(step_all + 1, NumberofColumns)

        ' Summary row: selected component, pressure, eutectic temperature and eutectic
        ' composition. Listed component names follow from column 4.
        Results(step_all + 1, 0) = SelectedComponent
        Results(step_all + 1, 1) = CStr(Pressure) 'In Aspen, doesnt use units (sweep) or just input units (manipulator)
        Results(step_all + 1, 2) = CStr(LocateEutectic_Temperature) 'In Aspen, doesnt use units (sweep) or just input units (manipulator)
        Results(step_all + 1, 3) = CStr(LocateEutectic_Composition) 'Just in case
        For i = 0 To params.Listed_NComps
            Results(step_all + 1, 4 + i) = params.SaveList_CompName(i)
        Next

        'Find eutectic point with 2 composition (Enough for binary)

        'Find SVE and SLVE trace point (to avoid confusion for the program at later point because sve and sle eutectic composition can be confused at low pressure), and rearrange value

        Dim Component_txt_bef As String = SelectedComponent 'Used also to track eutectic composition when colum table get to eutectic composition 
        ' Names the solid that forms below the eutectic composition. The selected component's name
        ' covers compositions at or above it.
        Dim Component_txt_aft As String = Nothing 'Used also to track eutectic composition when colum table get to eutectic composition

        'Find component's name first
        If Results_SolidSVE_ID_Pre_sort(0, 0) Is Nothing Then
            For i = 0 To params.NComps
                If Results_SolidSVE_ID_Pre_sort(0, i) IsNot Nothing And Results_SolidSVE_ID_Pre_sort(0, i) <> SelectedComponent Then
                    Component_txt_aft = Results_SolidSVE_ID_Pre_sort(0, i)
                End If
            Next
        Else
            Component_txt_aft = Results_SolidSVE_ID_Pre_sort(0, 0)
        End If

        'Find eutectic and arrange it!
        For step0 = 0 To step_all
            Results(step0, 0) = CStr(Composition_Pre_sort(step0))
            ' Example: with the eutectic at 0.25, the row at 0.199 is labelled with the other
            ' solid and the row at 0.299 with the selected component. A point exactly at the
            ' eutectic composition gets the selected name.
            If Composition_Pre_sort(step0) < LocateEutectic_Composition Then
                Results(step0, 1) = Component_txt_aft
            Else
                Results(step0, 1) = Component_txt_bef
            End If

            For i = 0 To 3
                ' Writes back the same four-column-per-row layout that the locator table uses, so
                ' downstream readers see one consistent format.
                Results(step0, 2 + (i * NcomponentCorrection)) = CStr(Results_Pre_sort(i, step0)) 'H 
                Results(step0, 3 + (i * NcomponentCorrection)) = Results_SolidSVE_Pre_sort(i, step0) 'PHASE
                Results(step0, 4 + (i * NcomponentCorrection)) = CStr(Pressure_Pre_sort(i, step0))
                Results(step0, 5 + (i * NcomponentCorrection)) = CStr(Temperature_Pre_sort(i, step0))
            Next

            For i = 0 To params.Listed_NComps
                ' Fractions are written in listed order from column 18, with mass fractions
                ' starting after Listed_NComps + 1 mole-fraction columns.
                Results(step0, 18 + i) = CStr(Zeutectic_Pre_sort(i, step0))
                Results(step0, 18 + params.Listed_NComps + 1 + i) = CStr(ZeutecticMass_Pre_sort(i, step0))
            Next
        Next
        ' Returns the sorted point rows followed by the summary row.
        Return Results
    End Function

End Module
