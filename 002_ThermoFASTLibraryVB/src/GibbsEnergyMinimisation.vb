''' <summary>
''' Has no fields, so every calculation keeps its state in the locals of
''' Flash_GibbsEnergyMinimisation and in the params object it is given.
''' </summary>
Public Module GibbsEnergyMinimisation

    ''' <summary>
    ''' Returns Object so that one result can carry either a 5 by 5 by (NComps+1) Double table or an
    ''' error value. In the table the first index picks the slot VAP, LIQ (LIGHT), LIQ, SOL or HYD.
    ''' In the second index, 0 holds the phase amount at [slot,0,0], 1 the composition and 2 the
    ''' fugacities, and [0,4,0] carries a found temperature or pressure. Errors are {{{-2000}}} when
    ''' the Newton matrix has no inverse, {{{-1000}}} after repeated phase loss, -5000 at [0,0,0]
    ''' with a phase index at [0,0,1], 0 at [0,4,0] when vapour and liquid merge, and Nothing when
    ''' it does not converge.
    ''' </summary>
    Public Function Flash_GibbsEnergyMinimisation(ByRef params As CalculationData.CalculationParameters, ByVal CalculationType As String, ByVal PhaseNames As String(),
                     ByVal ReferencePhase As String, ByVal Temperature As Double, ByVal Pressure As Double, ByVal Composition As Double(),
                     ByVal StartingDistributionCoefficients As Double(,), ByVal PhasePoint As String, ByVal PhaseFraction As Double, ByVal SolidFugacity As Double(),
                     ByVal PhaseFracEstimate As Double()) As Object

        'Deals with PT and TP flash
        If CalculationType = "TPFlash" Then
            ' TPFlash and PTFlash take the same path. Only the string "PTFlash" is tested below,
            ' so this mapping must come before every such test.
            CalculationType = "PTFlash"
        End If

        'Name of the variable whose value we want to find, for example what value of temperature leads to a specific vapour fraction
        Dim Find As String = "Flash"
        If CalculationType = "FindT" Then
            Find = "Temperature"
        End If
        If CalculationType = "FindP" Then
            Find = "Pressure"
        End If

        'Deals with calculations in which we vary a variable
        Dim FindAmount As Double
        ' These are working copies. Temperature_ and Pressure_ are moved by the Newton step in
        ' FindT and FindP, while Temperature and Pressure keep the starting values that the 30 K
        ' test near the end compares against.
        Dim Temperature_ As Double = Temperature
        Dim Pressure_ As Double = Pressure
        ' HydrateVaryingVariable keeps the last unlimited pressure step of FindP, and the FindP
        ' stopping test reads it. Maxdh is the largest temperature move allowed in one iteration;
        ' after each move it holds the last raw temperature step.
        Dim HydrateVaryingVariable As Double
        Dim Maxdh As Double

        ' Local copy of the feed composition z. params.NComps is the highest component index, not
        ' the component count, everywhere in this function.
        Dim Comp(0 To params.NComps) As Double
        For i = 0 To params.NComps
            Comp(i) = Composition(i)
        Next

        ' NPhases is likewise the highest phase index, so a two-phase call has NPhases = 1 and
        ' NPhases = 0 means a single phase.
        Dim NPhases As Integer = PhaseNames.GetLength(0) - 1
        ' Phase_Distribution_Coefficient(i, j) is the distribution coefficient K of component j in
        ' phase i relative to the reference phase. The caller's values are copied element by
        ' element, so the Newton and fugacity updates never write into
        ' StartingDistributionCoefficients.
        Dim Phase_Distribution_Coefficient(0 To NPhases, 0 To params.NComps) As Double
        For i = 0 To NPhases
            For j = 0 To params.NComps
                Phase_Distribution_Coefficient(i, j) = StartingDistributionCoefficients(i, j)
            Next
        Next

        ' Only used as the small positive amount given to a hydrate fixed phase whose starting
        ' amount is zero, so that the phase does not start at exactly zero.
        Dim FugCoeffDiff As Double = 1.0E-14

        'the derivatives with respect to temperature or pressure are only needed when searching for a temperature or pressure
        Dim pstart As Integer = 0
        If Not CalculationType = "PTFlash" Then
            pstart = 2
        End If
        ' With pfin = 0 the fugacity loop below runs three passes: 0 at the value minus TStep, 1
        ' at the value plus TStep and 2 at the value itself. For PTFlash pfin = 2, so it runs pass
        ' 2 only.
        Dim pfin As Integer = 2 - pstart


        ' StartingPhaseComposition(pass, phase, component) holds the distribution coefficients
        ' from the minus pass (0) and the plus pass (1). Their central difference gives the dK/dT
        ' or dK/dP used in the search matrix.
        Dim StartingPhaseComposition(0 To 1, 0 To NPhases, 0 To params.NComps) As Double
        ' TStep is the offset for those passes. It is 0.0001 absolute for FindT and 1e-7 times the
        ' current pressure for FindP, for example 5e-6 at a pressure of 50.
        Dim TStep As Double
        Dim PhaseNames_(0 To NPhases) As String

        For i = 0 To NPhases
            PhaseNames_(i) = PhaseNames(i)
        Next

        ' SolidFugacity_ holds a fugacity for every phase and component. It starts with pure-solid
        ' values, is overwritten in each iteration with the fugacities of the fluid and hydrate
        ' phases, and is returned as the fugacity block of the result.
        Dim SolidFugacity_(0 To NPhases, 0 To params.NComps) As Double
        Dim SolidFugacity_2(0 To params.NComps) As Double
        ' Index of the phase whose amount is held at PhaseFraction during FindT or FindP. It stays
        ' -1 for PTFlash or when PhasePoint names no phase. Several later steps index sumx with
        ' it, so search calls need a PhasePoint that appears in PhaseNames.
        Dim ReferenceSolidPresent As Integer = -1
        If Not CalculationType = "PTFlash" Then
            For i = 0 To NPhases
                If PhasePoint = PhaseNames(i) Then
                    ReferenceSolidPresent = i
                End If
            Next
        End If
        ' A phase whose name equals a component name is treated as the pure solid of that
        ' component. Any such phase switches on the solid-fugacity handling.
        Dim TestSolidPhases As Boolean = False
        For i = 0 To params.NComps
            If PhaseNames.Contains(params.CompName(i)) Then
                TestSolidPhases = True
            End If
        Next

        Dim SolidPressureCorrection As Boolean
        If TestSolidPhases = True Then
            ' Pure-solid fugacities are computed at the starting temperature and pressure unless
            ' the caller supplies them. The pressure correction is dropped only for the
            ' SE_PureSolidFugacityNoPressure model.
            If SolidFugacity Is Nothing Then
                If params.SelectedModel_SolidEquilibrium = SolidCalculations.SE_PureSolidFugacityNoPressure Then
                    SolidPressureCorrection = False
                Else
                    SolidPressureCorrection = True
                End If

                SolidFugacity_2 = SolidCalculations.FindSolidFugacity(params, Temperature_, Pressure_, SolidPressureCorrection)
            Else
                For i = 0 To params.NComps
                    SolidFugacity_2(i) = SolidFugacity(i)
                Next
            End If
            'write pure values into the array SolidFugacity
            For i = 0 To NPhases
                For j = 0 To params.NComps
                    If PhaseNames_(i) = params.CompName(j) Then
                        For k = 0 To params.NComps
                        Next
                        ' Only the solid's own component gets its pure value here. The solid's
                        ' other entries are filled from the reference phase in each iteration.
                        SolidFugacity_(i, j) = SolidFugacity_2(j)
                    End If
                Next
            Next
        End If

        'find the reference phase first
        Dim ReferencePhaseIncluded As Integer = 0
        Dim ReferencePhase_ As String = ReferencePhase
        ' If no phase carries the ReferencePhase name the index stays 0, so the first phase
        ' becomes the reference. If the name appears more than once, the last match wins.
        For i = 0 To NPhases
            If PhaseNames_(i) = ReferencePhase_ Then
                ReferencePhaseIncluded = i
            End If
        Next

        'Next section deals with finding the Gibbs energy for water if ice is present
        Dim IdealGibbsEnergy As Double
        ' The ideal water/ice Gibbs energy is first found at the starting temperature. In FindT
        ' it is found again at the current temperature before each hydrate water fugacity, so
        ' HydrateWaterFugacity always receives the value for the temperature in use.
        Dim HydratePresent As Boolean = PhaseNames.Contains("HYD-sI") Or PhaseNames.Contains("HYD-sII") Or PhaseNames.Contains("HYD-sH")
        If HydratePresent Then
            IdealGibbsEnergy = HydrateWaterCalculations.GibbsEnergy_IdealWaterIce(Temperature_)
        End If


        ' N_A, N_B and N_C set the first bound of the Langmuir and occupancy arrays below. Those
        ' arrays are later replaced by whatever the hydrate routines return.
        Dim N_A, N_B, N_C As Integer
        N_A = 1
        N_B = 1
        N_C = 2

        Dim AA(0 To N_A) As Integer
        Dim BB(0 To N_B) As Integer
        Dim CC(0 To N_C) As Integer

        Dim Z5() As Double = {-133.67, 0.63288, 0}
        Z5(2) = 0.00319211

        'phases A and B are ice phases, C is water
        Dim LangmuirA(0 To N_A, 0 To params.NComps) As Double
        Dim LangmuirB(0 To N_B, 0 To params.NComps) As Double
        Dim LangmuirC(0 To N_C, 0 To params.NComps) As Double
        Dim theta_A(0 To N_A, 0 To params.NComps) As Double
        Dim theta_B(0 To N_B, 0 To params.NComps) As Double
        Dim theta_C(0 To N_C, 0 To params.NComps) As Double

        'matrix of phase compositions
        Dim PhaseComposition(0 To NPhases, 0 To params.NComps) As Double
        ' PreviousPhaseComposition keeps the compositions from the last pass, so that tol(0) can
        ' measure the largest change between iterations.
        Dim PreviousPhaseComposition(0 To NPhases, 0 To params.NComps) As Double
        Dim DiffCompensatoryA As Double
        Dim CurrentPhaseAmount(0 To params.NComps) As Double
        Dim FugacityResult As Double()
        ' DiffCompensatory2(i, j) holds ln(f_ij / f_ref,j). Diff2(i) is the stability variable of
        ' phase i: it enters every distribution coefficient as K times exp(Diff2), and the Newton
        ' step drives it to zero for a phase that is present.
        Dim DiffCompensatory2(0 To NPhases, 0 To params.NComps) As Double
        Dim Diff2(0 To NPhases) As Double
        ' sumx holds the phase amounts as fractions of the feed, VSumx2 the material-balance
        ' residual of each phase and phaseGibbs the term sumx*Diff2/(sumx+Diff2). Diff3 and Diff4
        ' keep the largest absolute VSumx2 and phaseGibbs at index 0.
        Dim sumx(0 To NPhases) As Double
        Dim VSumx2(0 To NPhases) As Double
        Dim Diff3(0 To 2) As Double
        Dim phaseGibbs(0 To NPhases) As Double
        Dim Diff4(0 To 2) As Double


        'Work out the dimension of the square Hessian matrix that will be used
        Dim KillLoops As Integer
        ' KillLoops is the upper index of the Newton matrix. PTFlash solves an amount and a
        ' stability variable for each non-reference phase, giving 2*(NPhases+1)-3 = 2*NPhases-1;
        ' three phases, for example, give NPhases = 2 and a 4 by 4 matrix. A search replaces the
        ' fixed phase's amount with T or P and drops its stability variable, so three phases give
        ' a 3 by 3 matrix.
        If NPhases > 0 Then
            If CalculationType = "PTFlash" Then
                KillLoops = 2 * (NPhases + 1) - 1 - 2
            End If

            If Not CalculationType = "PTFlash" Then
                KillLoops = 2 * (NPhases + 1) - 1 - 2 - 1 'could be 2 must change when have a sat control that is not Temp or Press
            End If
        Else
            KillLoops = 0
        End If

        ' Block matrices of the Newton system, filled before they are placed into
        ' HessianMatrixDef. TheVector carries the residuals in the same row order.
        Dim HessianMatrix3(0 To NPhases, 0 To NPhases) As Double
        Dim HessianMatrix4(0 To NPhases, 0 To NPhases) As Double
        Dim HessianMatrix1(0 To NPhases, 0 To NPhases) As Double
        Dim HessianMatrix2(0 To NPhases, 0 To NPhases) As Double
        Dim HessianMatrixDef(0 To KillLoops, 0 To KillLoops) As Double
        Dim InverseHessianMatrix As Double(,)
        Dim HessianMatrixInverseMultiply As Double()
        Dim TheVector(0 To KillLoops) As Double
        Dim tol(0 To 2) As Double
        Dim RowCount As Integer
        Dim ColCount As Integer


        Dim LogPressure As Double = Math.Log(Pressure_)

        ' Index of Water in the component list. It stays 0 when there is no water, and the hydrate
        ' water fugacity is written at this index.
        Dim H2OPositionInComposition As Integer = 0
        For i = 0 To params.NComps
            If params.CompName(i) = "Water" Then
                H2OPositionInComposition = i
            End If
        Next

        For i = 0 To NPhases
            ' Every phase starts with an equal share, for example 1/3 each for three phases, and
            ' every stability variable starts at zero.
            sumx(i) = 1 / (NPhases + 1)
            For j = 0 To params.NComps
                DiffCompensatory2(i, j) = 0
            Next
            Diff2(i) = 0
        Next

        Dim SumOfPhaseFractions As Double = 0
        Dim Totals_done As Integer = NPhases
        ' AqNotAloud(j) flags a phase whose starting amount was capped by the feed of one
        ' component, so the equal split below skips it. Totals_done ends one below the number of
        ' unflagged phases.
        Dim AqNotAloud(0 To NPhases) As Boolean

        'this deals with the reference phase, it sees if it is there. If the phase is gone then Totals_done reduces by 1
        'and adjusts the amount of that reference phase, if it is the only phase left then its phase amount is changed
        If CalculationType.Contains("Flash") Then
            'this flags the phases that are going to be removed, set to true when phase is removed 
            'looks at each phase and decides if the phase is present or not

            For i = 0 To NPhases
                AqNotAloud(i) = False
            Next

            For i = 0 To params.NComps
                For j = 0 To NPhases
                    ' A pure-solid phase cannot hold more than the feed of its own component, nor
                    ' an aqueous or hydrate phase more than the water feed. Its starting amount is
                    ' therefore capped at that feed and floored at 1e-5, and the resulting amount is
                    ' summed. Example: VAP, LIQ and AQU with water z = 0.3 start at 1/3 each; AQU
                    ' becomes 0.3, and VAP and LIQ get (1/2)*0.7 = 0.35 each in the loop below.
                    If params.CompName(i) = PhaseNames_(j) Or ((PhaseNames_(j).Contains("HYD") Or PhaseNames_(j) = "AQU") And params.CompName(i) = "Water") Then

                        If sumx(j) > Comp(i) Then 'sumx has the starting phase amounts for each phase
                            sumx(j) = Comp(i)
                        End If
                        If sumx(j) < 0.00001 Then
                            sumx(j) = 0.00001
                        End If
                        SumOfPhaseFractions = SumOfPhaseFractions + sumx(j)

                        Totals_done = Totals_done - 1
                        AqNotAloud(j) = True
                    End If
                Next
            Next

            For i = 0 To NPhases
                If AqNotAloud(i) = False Then
                    ' The unflagged phases split the leftover feed equally. Totals_done + 1 is
                    ' their count.
                    sumx(i) = (1 / (Totals_done + 1)) * (1 - SumOfPhaseFractions)
                End If
            Next


            'must scale the sum values so that they add up to one, set the fixed phase to the specified phase fraction
        Else

            ' For a search the fixed phase is set to PhaseFraction and the amounts are normalised.
            ' Repeating this four times puts the fixed value back after each rescaling.
            For i = 0 To 3
                sumx(ReferenceSolidPresent) = PhaseFraction 'set fixed phase to equal phase fraction
                sumx = UtilityFunctions.Normalise(sumx)
            Next
        End If


        'use the starting phase amounts of this is given
        If Not PhaseFracEstimate Is Nothing Then
            For i = 0 To NPhases
                sumx(i) = PhaseFracEstimate(i)
            Next
        End If


        'need to change the phaseamounts to match the phase being modelled if a hydrate
        If Not PhasePoint = Nothing Then
            ' For a hydrate PhasePoint the component caps are applied again, this time without the
            ' 1e-5 floor. If the fixed phase is zero it is lifted to FugCoeffDiff, so normalising
            ' cannot leave it empty. ReferenceSolidPresent is used as an index here, and it is set
            ' only for search calls.
            If PhasePoint.Contains("HYD-") Then
                For c = 0 To params.NComps
                    For p = 0 To NPhases
                        If params.CompName(c) = PhaseNames_(p) Or ((PhaseNames_(p).Contains("HYD") Or PhaseNames_(p) = "AQU") And params.CompName(c) = "Water") Then
                            SumOfPhaseFractions = SumOfPhaseFractions + Comp(c)

                            If sumx(p) > Comp(c) Then 'sumx has the starting phase amounts for each phase
                                sumx(p) = Comp(c)
                            End If
                            Totals_done = Totals_done - 1
                            AqNotAloud(p) = True
                        End If

                    Next

                Next

                If sumx(ReferenceSolidPresent) = 0 Then
                    sumx(ReferenceSolidPresent) = FugCoeffDiff
                End If

                sumx = UtilityFunctions.Normalise(sumx)

                If sumx(ReferenceSolidPresent) = 0 Then
                    sumx(ReferenceSolidPresent) = FugCoeffDiff
                End If

                sumx = UtilityFunctions.Normalise(sumx)

            End If

        End If


        Dim IterationNumber As Integer = 0

        ' StartNewton and StartLoop stay True from here on. In the tests below only
        ' WantFlashApproach and the residuals decide which steps run.
        Dim StartNewton As Boolean = True
        Dim StartLoop As Boolean = True
        Dim PhaseRemoved As Boolean = False
        Dim RemovedPhaseName As String = ""
        ' SkippedPhases(i) becomes True once a hydrate phase's Langmuir constants are known at a
        ' temperature that will not change.
        Dim SkippedPhases(0 To NPhases) As Boolean
        For j = 0 To NPhases
            SkippedPhases(j) = False
        Next
        Diff3(0) = 1
        Diff4(0) = 1
        tol(0) = 1

        ' SmallestCompensatory holds the sum of all phase compositions after a fugacity pass.
        ' While it is still 0, before the first pass, new compositions are taken without damping.
        Dim NewComposition As Double
        Dim DiffCompensatoryB As Double
        Dim SmallestCompensatory As Double
        SmallestCompensatory = 0

        ' WantFlashApproach chooses whether each iteration runs the fugacity pass (True) or only
        ' Newton steps on the given distribution coefficients (False). It starts True for searches
        ' and for one-phase calls, and a flash with three or more components also sets it True.
        ' Only a flash with at most two components and more than one phase starts False.
        Dim WantFlashApproach As Boolean
        If CalculationType.Contains("Flash") = False Then
            WantFlashApproach = True
        Else
            WantFlashApproach = False
        End If

        If NPhases = 0 Then
            WantFlashApproach = True
        End If


        Dim PhaseRemovalCount As Integer = 0
        ' The loop stops when the largest composition change is at most FugDiffCutOff and the
        ' largest abs(VSumx2) and abs(phaseGibbs) are at most Tolerance1.
        Dim FugDiffCutOff As Double = 0.00000001
        Dim Tolerance1 As Double = 0.00000001

        Dim CheckNoVapLiq As Boolean = False
        For j = 0 To NPhases
            If (Not PhaseNames_(j) = "VAP") And (Not PhaseNames_(j) = "LIQ") And (Not PhaseNames_(j) = "AQU") Then
                CheckNoVapLiq = True
            End If
        Next

        If params.NComps > 1 And CheckNoVapLiq = True Then
            FugDiffCutOff = 0.00000001
            Tolerance1 = 0.00000001
        End If

        If params.NComps > 1 And CalculationType.Contains("Flash") Then
            StartNewton = True
            WantFlashApproach = True
        End If

        'this repeats until the changes in compositions and phase amounts are within tolerance
        While Not (tol(0) <= FugDiffCutOff And Diff3(0) <= Tolerance1 And Diff4(0) <= Tolerance1)


            ' Shifts the history back one place. Index 1 is moved into 2 before index 0 is moved
            ' into 1, so no value is overwritten before it is copied.
            For j = 0 To 1
                'load up previous values used for acceleration
                tol(2 - j) = tol(1 - j)
                Diff3(2 - j) = Diff3(1 - j)
                Diff4(2 - j) = Diff4(1 - j)
            Next

            ' The fugacity pass runs only when WantFlashApproach is True and the loop has not yet
            ' met all three limits.
            If Not (tol(0) < FugDiffCutOff And Diff3(0) <= Tolerance1 And Diff4(0) <= Tolerance1 Or StartNewton = False Or WantFlashApproach = False) Then

                'this bit finds the starting ratios
                For i = 0 To NPhases 'this selects the potential phase we want
                    For j = 0 To params.NComps 'this selects the component we want
                        If Not PhaseNames_(i).Contains("HYD") Then
                            'does not adjust water in a hydrate
                            If (PhaseNames_(i) = "VAP") Or (PhaseNames_(i) = "LIQ") Or (PhaseNames_(i) = "AQU") Or ((PhaseNames_(i).Contains("HYD")) = False) Then
                                'finds the successive substitution approach for the liquid gas and aqueous phases
                                DiffCompensatoryA = 0

                                'change only the secondary phases
                                For k = 0 To NPhases
                                    If Not k = ReferencePhaseIncluded And Not k = ReferenceSolidPresent Then
                                        ' DiffCompensatoryA is S_j = sum of
                                        ' sumx(k)*(K_kj*exp(Diff2(k)) - 1) over every phase except
                                        ' the reference and the fixed phase.
                                        DiffCompensatoryA = DiffCompensatoryA + sumx(k) * (Phase_Distribution_Coefficient(k, j) * Math.Exp(Diff2(k)) - 1)
                                    End If
                                Next

                                ' Material balance gives x_ij = z_j*K_ij*exp(Diff2(i))/(1 + S_j).
                                ' After the first update of the distribution coefficients the
                                ' reference row has K = 1, so x_ref,j comes out as about z_j/(1 +
                                ' S_j).
                                NewComposition = Comp(j) * Phase_Distribution_Coefficient(i, j) * Math.Exp(Diff2(i)) / (1 + DiffCompensatoryA)

                                If SmallestCompensatory = 0 Then
                                    PhaseComposition(i, j) = NewComposition
                                Else
                                    ' After the first pass a composition may change by at most
                                    ' half in one iteration. For example, an old value of 0.2 with
                                    ' a new value of 0.5 (relative change 1.5) becomes 0.3, and a
                                    ' new value of 0.05 becomes 0.1. Values above 1 are then set
                                    ' to 1 and negative values to 1e-14.
                                    If Math.Abs((NewComposition - PhaseComposition(i, j)) / PhaseComposition(i, j)) > 0.5 Then

                                        If NewComposition > PhaseComposition(i, j) Then
                                            PhaseComposition(i, j) = PhaseComposition(i, j) * 1.5
                                        ElseIf NewComposition < PhaseComposition(i, j) Then
                                            PhaseComposition(i, j) = PhaseComposition(i, j) * 0.5
                                        End If

                                    Else
                                        PhaseComposition(i, j) = NewComposition

                                    End If

                                    If PhaseComposition(i, j) > 1 Then
                                        PhaseComposition(i, j) = 1
                                    ElseIf PhaseComposition(i, j) < 0 Then
                                        PhaseComposition(i, j) = 1.0E-14
                                    End If

                                End If

                            Else
                                If PhaseNames_(i) = params.CompName(j) Then
                                    PhaseComposition(i, j) = 1
                                End If

                                If Not PhaseNames_(i) = params.CompName(j) Then
                                    PhaseComposition(i, j) = 1.0E-100
                                End If


                            End If
                        End If
                    Next
                Next

                ' The unshifted temperature and pressure are saved so that the last pass can undo
                ' the minus and plus shifts.
                Dim OrigTemperature As Double = Temperature_
                Dim OrigPressure As Double = Pressure_


                If CalculationType = "FindT" Then
                    TStep = 0.0001
                End If

                If CalculationType = "FindP" Then
                    TStep = Pressure_ * 1.0E-7
                End If

                ' Pass 2 must run last. It restores T and P and leaves the compositions,
                ' fugacities and distribution coefficients that the Newton step uses at the
                ' current conditions.
                For FugacityToBeCalculated = pfin To 2
                    If CalculationType = "FindT" Then
                        If FugacityToBeCalculated = 0 Then
                            Temperature_ = OrigTemperature - TStep
                        End If
                        If FugacityToBeCalculated = 1 Then
                            Temperature_ = OrigTemperature + TStep
                        End If
                        If FugacityToBeCalculated = 2 Then
                            Temperature_ = OrigTemperature
                        End If
                    ElseIf CalculationType = "FindP" Then
                        If FugacityToBeCalculated = 0 Then
                            Pressure_ = OrigPressure - TStep
                        End If
                        If FugacityToBeCalculated = 1 Then
                            Pressure_ = OrigPressure + TStep
                        End If
                        If FugacityToBeCalculated = 2 Then
                            Pressure_ = OrigPressure
                        End If
                    End If


                    For i = 0 To NPhases
                        'this just calls the function that works out the fugacity for a given phase
                        If PhaseNames_(i) = "VAP" Or PhaseNames_(i) = "LIQ" Then
                            For j = 0 To params.NComps
                                CurrentPhaseAmount(j) = PhaseComposition(i, j)
                            Next
                            CurrentPhaseAmount = UtilityFunctions.Normalise(CurrentPhaseAmount)

                            For j = 0 To params.NComps
                                PhaseComposition(i, j) = CurrentPhaseAmount(j)
                            Next

                            ' HL selects the EOSPhaseType passed to CubicEOS: 1 for VAP and 0 for
                            ' LIQ.
                            Dim HL As Integer
                            If Not PhaseNames_(i) = "VAP" Then
                                HL = 0
                            Else
                                HL = 1
                            End If

                            Dim PhaseType As EquationsOfState.EOSPhaseType = HL

                            FugacityResult = EquationsOfState.CubicEOS(params, EquationsOfState.EOSFlashType.PT, Temperature_, Pressure_, CurrentPhaseAmount, PhaseType, EquationsOfState.EOSCalculationType.Fugacity, params.BIP_Calculations)

                            For j = 0 To params.NComps
                                SolidFugacity_(i, j) = FugacityResult(j)
                            Next
                        ElseIf PhaseNames_(i) = "AQU" Then
                            For j = 0 To params.NComps
                                CurrentPhaseAmount(j) = PhaseComposition(i, j)
                            Next

                            CurrentPhaseAmount = UtilityFunctions.Normalise(CurrentPhaseAmount)

                            For j = 0 To params.NComps
                                PhaseComposition(i, j) = CurrentPhaseAmount(j)
                            Next
                            ' The aqueous phase gets its fugacities from
                            ' HydrateWaterCalculations.Fugacity_ChemicalPotentialModel instead of
                            ' the cubic equation of state.
                            FugacityResult = HydrateWaterCalculations.Fugacity_ChemicalPotentialModel(params, Temperature_, Pressure_, CurrentPhaseAmount, PhaseNames_(i))

                            For j = 0 To params.NComps
                                SolidFugacity_(i, j) = FugacityResult(j)
                            Next

                        ElseIf Not PhaseNames_(i).Contains("HYD") Then
                            For j = 0 To params.NComps
                                CurrentPhaseAmount(j) = PhaseComposition(i, j)
                            Next
                            CurrentPhaseAmount = UtilityFunctions.Normalise(CurrentPhaseAmount)

                            For j = 0 To params.NComps
                                PhaseComposition(i, j) = CurrentPhaseAmount(j)
                            Next

                        End If
                    Next


                    ' Hydrate phases copy every non-water fugacity from the reference phase, so
                    ' each guest has the same fugacity as in the fluid and a zero log ratio. Pure
                    ' solids copy every component except their own and water. This must follow the
                    ' fluid loop above, which has just refreshed the reference phase's fugacities.
                    For i = 0 To NPhases
                        If PhaseNames_(i).Contains("HYD") Then
                            For j = 0 To params.NComps
                                If Not params.CompName(j) = "Water" Then
                                    SolidFugacity_(i, j) = SolidFugacity_(ReferencePhaseIncluded, j)
                                End If
                            Next
                        ElseIf (Not PhaseNames_(i) = "VAP") And (Not PhaseNames_(i) = "LIQ") And (Not PhaseNames_(i) = "AQU") Then
                            For j = 0 To params.NComps
                                If Not params.CompName(j) = PhaseNames_(i) Then
                                    If Not params.CompName(j) = "Water" Then
                                        SolidFugacity_(i, j) = SolidFugacity_(ReferencePhaseIncluded, j)
                                    End If
                                End If
                            Next

                        End If
                    Next

                    'this is where the calculations for the hydrate phases are sent to the Langmuir functions
                    For i = 0 To NPhases
                        If PhaseNames_(i) = "HYD-sI" Or PhaseNames_(i) = "HYD-sII" Or PhaseNames_(i) = "HYD-sH" Then
                            ' The Langmuir constants depend only on temperature. For PTFlash and
                            ' FindP they are computed once and the phase is marked in
                            ' SkippedPhases; for FindT they are recomputed on every pass.
                            If Not SkippedPhases(i) Then 'finding Langmuir constants only when needed
                                If PhaseNames_(i) = "HYD-sI" Then
                                    LangmuirA = HydrateWaterCalculations.LangmuirConstant(params, PhaseNames_(i), Temperature_)
                                End If


                                If PhaseNames_(i) = "HYD-sII" Then
                                    LangmuirB = HydrateWaterCalculations.LangmuirConstant(params, PhaseNames_(i), Temperature_)
                                End If


                                If PhaseNames_(i) = "HYD-sH" Then
                                    LangmuirC = HydrateWaterCalculations.LangmuirConstant(params, PhaseNames_(i), Temperature_)
                                End If

                                If CalculationType = "PTFlash" Or CalculationType = "FindP" Then
                                    SkippedPhases(i) = True
                                End If

                            End If

                            Dim HydrateEquilibria As Double() = Nothing

                            ' Copies this phase's fugacities, whose guest values come from the
                            ' reference phase, as input to the occupancy calculation.
                            Dim FugacityHydrate(0 To params.NComps) As Double
                            For j = 0 To params.NComps
                                FugacityHydrate(j) = SolidFugacity_(i, j)
                            Next


                            ' Occupancies come from the Langmuir constants and the guest
                            ' fugacities. The hydrate composition is then built from those
                            ' occupancies and replaces this phase's row.
                            If PhaseNames_(i) = "HYD-sI" Then
                                theta_A = HydrateWaterCalculations.HydrateFractionalOccupancy(params, PhaseNames_(i), LangmuirA, FugacityHydrate)
                            End If
                            If PhaseNames_(i) = "HYD-sII" Then
                                theta_B = HydrateWaterCalculations.HydrateFractionalOccupancy(params, PhaseNames_(i), LangmuirB, FugacityHydrate)
                            End If
                            If PhaseNames_(i) = "HYD-sH" Then
                                theta_C = HydrateWaterCalculations.HydrateFractionalOccupancy(params, PhaseNames_(i), LangmuirC, FugacityHydrate)
                            End If


                            If PhaseNames_(i) = "HYD-sI" Then
                                HydrateEquilibria = HydrateWaterCalculations.HydrateComposition(params, PhaseNames_(i), FugacityHydrate, theta_A)
                            End If
                            If PhaseNames_(i) = "HYD-sII" Then
                                HydrateEquilibria = HydrateWaterCalculations.HydrateComposition(params, PhaseNames_(i), FugacityHydrate, theta_B)
                            End If
                            If PhaseNames_(i) = "HYD-sH" Then
                                HydrateEquilibria = HydrateWaterCalculations.HydrateComposition(params, PhaseNames_(i), FugacityHydrate, theta_C)
                            End If

                            For j = 0 To params.NComps
                                PhaseComposition(i, j) = HydrateEquilibria(j)
                            Next
                        End If
                    Next


                    'this section calculates the fugacity of water in the hydrate
                    If CalculationType = "FindT" And HydratePresent Then
                        IdealGibbsEnergy = HydrateWaterCalculations.GibbsEnergy_IdealWaterIce(Temperature_)
                    End If
                    For i = 0 To NPhases
                        ' Water in the hydrate gets its fugacity from the occupancy of the
                        ' matching structure together with T, P and the Gibbs energy found at the
                        ' current temperature. It is the only entry of a hydrate phase that is not
                        ' copied from the reference phase.
                        If PhaseNames_(i) = "HYD-sI" Then
                            SolidFugacity_(i, H2OPositionInComposition) = HydrateWaterCalculations.HydrateWaterFugacity(params, PhaseNames_(i), Temperature_, Pressure_, theta_A, IdealGibbsEnergy)
                        End If
                        If PhaseNames_(i) = "HYD-sII" Then
                            SolidFugacity_(i, H2OPositionInComposition) = HydrateWaterCalculations.HydrateWaterFugacity(params, PhaseNames_(i), Temperature_, Pressure_, theta_B, IdealGibbsEnergy)
                        End If
                        If PhaseNames_(i) = "HYD-sH" Then
                            SolidFugacity_(i, H2OPositionInComposition) = HydrateWaterCalculations.HydrateWaterFugacity(params, PhaseNames_(i), Temperature_, Pressure_, theta_C, IdealGibbsEnergy)
                        End If
                    Next

                    'calculation of the cj

                    For i = 0 To NPhases
                        ' New distribution coefficients use c = ln(f_ij/f_ref,j) and K_ij =
                        ' (x_ij/x_ref,j)*exp(-c), which equals (x_ij/x_ref,j)*f_ref,j/f_ij. For
                        ' fugacities of the form x*phi*P this is phi_ref,j/phi_ij, and the
                        ' reference phase's own row gives 1.
                        For j = 0 To params.NComps
                            ' A pure solid holds none of the other components. Their entries get K
                            ' = 1e-100 and a zero log ratio, so they add almost nothing to the
                            ' sums.
                            If (Not PhaseNames_(i) = "VAP") And (Not PhaseNames_(i) = "LIQ") And (Not PhaseNames_(i) = "AQU") And (Not PhaseNames_(i).Contains("HYD")) And (Not PhaseNames_(i) = params.CompName(j)) Then
                                DiffCompensatory2(i, j) = 0
                                DiffCompensatoryB = 1.0E-100
                            Else

                                DiffCompensatory2(i, j) = Math.Log(SolidFugacity_(i, j) / SolidFugacity_(ReferencePhaseIncluded, j))
                                DiffCompensatoryB = (PhaseComposition(i, j) / PhaseComposition(ReferencePhaseIncluded, j)) * Math.Exp(-DiffCompensatory2(i, j))

                                ' A phase whose amount is below 1e-14 gets K = 0, so it drops out
                                ' of the material balance. The fixed phase of a search is exempt.
                                If sumx(i) < 1.0E-14 And Not i = ReferenceSolidPresent Then
                                    DiffCompensatoryB = 0
                                End If
                            End If

                            ' Pass 2 updates the distribution coefficients that are in use. Passes
                            ' 0 and 1 only record values for the finite-difference derivative.
                            If FugacityToBeCalculated = 2 Then
                                Phase_Distribution_Coefficient(i, j) = DiffCompensatoryB
                            End If
                            If Not FugacityToBeCalculated = 2 Then
                                StartingPhaseComposition(FugacityToBeCalculated, i, j) = DiffCompensatoryB
                            End If

                        Next

                    Next

                    ' After pass 2, tol(0) becomes the largest change of any composition since the
                    ' previous iteration. The sum of compositions then switches on damping from
                    ' the next pass onward.
                    If FugacityToBeCalculated = 2 Then
                        'largest change in the phase compositions
                        tol(0) = 0
                        For i = 0 To NPhases
                            For j = 0 To params.NComps

                                If tol(0) < Math.Abs(PhaseComposition(i, j) - PreviousPhaseComposition(i, j)) Then
                                    tol(0) = Math.Abs(PhaseComposition(i, j) - PreviousPhaseComposition(i, j))
                                End If

                            Next
                        Next

                        SmallestCompensatory = 0
                        For i = 0 To NPhases
                            For j = 0 To params.NComps
                                PreviousPhaseComposition(i, j) = PhaseComposition(i, j)
                                SmallestCompensatory = SmallestCompensatory + PhaseComposition(i, j)
                            Next
                        Next

                    End If
                Next
            End If


            ' Residuals are measured on every iteration, whether or not the fugacity pass ran.
            Diff3(0) = 0
            Diff4(0) = 0

            'TheVector stores the F st we want to minimise so the dF/dx can be 0
            For i = 0 To NPhases
                VSumx2(i) = 0
                For j = 0 To params.NComps
                    'work out the value for TheVector
                    Dim y1 As Double = Comp(j) * (Phase_Distribution_Coefficient(i, j) * Math.Exp(Diff2(i)) - 1)
                    Dim y2 As Double = 0
                    For k = 0 To NPhases
                        If Not k = ReferencePhaseIncluded Then
                            y2 = y2 + sumx(k) * (Phase_Distribution_Coefficient(k, j) * Math.Exp(Diff2(k)) - 1)
                        End If
                    Next
                    VSumx2(i) = VSumx2(i) + (y1 / (1 + y2))
                Next
                'Work out the compensatory difference, only for phases that are present
                If (Math.Abs(sumx(i)) + Math.Abs(Diff2(i))) = 0 Or i = ReferenceSolidPresent Then
                    phaseGibbs(i) = 0
                Else
                    phaseGibbs(i) = (sumx(i) * Diff2(i)) / (sumx(i) + Diff2(i))
                End If

                If Diff3(0) < Math.Abs(VSumx2(i)) Then
                    Diff3(0) = Math.Abs(VSumx2(i))
                End If

                If Diff4(0) < Math.Abs(phaseGibbs(i)) Then
                    Diff4(0) = Math.Abs(phaseGibbs(i))
                End If

            Next

            ' No Newton step is taken when both residuals are already below Tolerance1. With a
            ' single phase there is nothing to solve, so all three measures are zeroed and the
            ' loop ends.
            If Diff3(0) < Tolerance1 And Diff4(0) < Tolerance1 Or StartLoop = False Or NPhases = 0 Then
                StartNewton = True

                If NPhases = 0 Then
                    Diff3(0) = 0
                    Diff4(0) = 0
                    tol(0) = 0
                End If
            Else
                If CalculationType = "PTFlash" Then

                    Dim NPhaseRemoved As Integer = 0
                    'find the number of phases other than the reference phase, this also gives the dimension of the square n by n matrix
                    For i = 0 To NPhases
                        If Not i = ReferencePhaseIncluded Then
                            NPhaseRemoved = NPhaseRemoved + 1
                        End If
                    Next
                    ' This equals the count from the loop above, because exactly one index is the
                    ' reference phase. It is the offset at which the stability-variable rows and
                    ' columns start.
                    NPhaseRemoved = NPhases

                    'Define again the minimum value of vapor fraction
                    Dim MinimumPhaseFraction As Double = -1
                    ' A phase is left out of the matrix only if it is the reference phase or its
                    ' amount is exactly MinimumPhaseFraction (-1).
                    Dim row_j As Integer = 0
                    Dim col_k As Integer = 0

                    Dim i1 As Integer = ReferencePhaseIncluded
                    Dim j1 As Integer = ReferencePhaseIncluded
                    Dim Reference_A As Integer = ReferencePhaseIncluded

                    'this adds in the bits into the square matrix
                    'this is added as the second derivative of the gibbs free energy with respect to the amount of phase
                    RowCount = 0
                    For i = 0 To NPhases

                        If Not i = i1 And Not sumx(i) = MinimumPhaseFraction Then
                            ColCount = 0
                            For k1 = 0 To NPhases
                                If Not k1 = j1 And Not sumx(k1) = MinimumPhaseFraction Then
                                    HessianMatrix1(RowCount, ColCount) = 0
                                    For k2 = 0 To params.NComps

                                        Dim sumx2 As Double = 0
                                        For l = 0 To NPhases
                                            If Not l = Reference_A And Not sumx(l) = MinimumPhaseFraction Then
                                                sumx2 = sumx2 + sumx(l) * (Phase_Distribution_Coefficient(l, k2) * Math.Exp(Diff2(l)) - 1)
                                            End If
                                        Next
                                        ' Entry (i, k) is minus the sum over j of
                                        ' z_j*(K_ij*e^Diff2(i) - 1)*(K_kj*e^Diff2(k) - 1)/(1 +
                                        ' S_j)^2. This is the derivative of VSumx2(i) with respect
                                        ' to sumx(k).
                                        HessianMatrix1(RowCount, ColCount) = HessianMatrix1(RowCount, ColCount) + Comp(k2) * (Phase_Distribution_Coefficient(i, k2) * Math.Exp(Diff2(i)) - 1) * (Phase_Distribution_Coefficient(k1, k2) * Math.Exp(Diff2(k1)) - 1) / (1 + sumx2) ^ 2
                                    Next
                                    HessianMatrix1(RowCount, ColCount) = -HessianMatrix1(RowCount, ColCount)
                                    ColCount = ColCount + 1
                                End If
                            Next
                            ColCount = 0
                            For k1 = 0 To NPhases
                                If Not k1 = j1 And Not sumx(k1) = MinimumPhaseFraction Then
                                    HessianMatrixDef(RowCount + row_j, ColCount + col_k) = HessianMatrix1(RowCount, ColCount)
                                    ColCount = ColCount + 1
                                End If
                            Next
                            ' Rows 0 to NPhases-1 hold the amount equations. Each block is built
                            ' in its own matrix first and then copied into HessianMatrixDef at
                            ' offset (row_j, col_k).
                            TheVector(RowCount + row_j) = VSumx2(i)
                            RowCount = RowCount + 1
                        End If
                    Next

                    row_j = 0
                    col_k = NPhaseRemoved
                    i1 = ReferencePhaseIncluded
                    j1 = ReferencePhaseIncluded
                    Reference_A = ReferencePhaseIncluded

                    'this adds in the bits into the square matrix, second derivatives with respect to amount of phase
                    RowCount = 0
                    For i = 0 To NPhases
                        If Not i = i1 And Not sumx(i) = MinimumPhaseFraction Then
                            ColCount = 0
                            For k1 = 0 To NPhases
                                If Not k1 = j1 And Not sumx(k1) = MinimumPhaseFraction Then
                                    HessianMatrix2(RowCount, ColCount) = 0
                                    For k2 = 0 To params.NComps
                                        Dim sumx2 As Double = 0
                                        For l = 0 To NPhases
                                            If Not l = Reference_A And Not sumx(l) = MinimumPhaseFraction Then
                                                sumx2 = sumx2 + sumx(l) * (Phase_Distribution_Coefficient(l, k2) * Math.Exp(Diff2(l)) - 1)

                                            End If
                                        Next

                                        ' Entry (i, k) is minus the sum over j of
                                        ' z_j*(K_ij*e^Diff2(i) - 1)*sumx(k)*K_kj*e^Diff2(k)/(1 +
                                        ' S_j)^2. It couples the amount equations to the stability
                                        ' variables and sits in the columns from NPhaseRemoved
                                        ' onward.
                                        HessianMatrix2(RowCount, ColCount) = HessianMatrix2(RowCount, ColCount) + Comp(k2) * (Phase_Distribution_Coefficient(i, k2) * Math.Exp(Diff2(i)) - 1) * sumx(k1) * Phase_Distribution_Coefficient(k1, k2) * Math.Exp(Diff2(k1)) / (1 + sumx2) ^ 2
                                    Next
                                    HessianMatrix2(RowCount, ColCount) = -HessianMatrix2(RowCount, ColCount)
                                    ColCount = ColCount + 1
                                End If
                            Next
                            ColCount = 0
                            For k1 = 0 To NPhases
                                If Not k1 = j1 And Not sumx(k1) = MinimumPhaseFraction Then
                                    HessianMatrixDef(RowCount + row_j, ColCount + col_k) = HessianMatrix2(RowCount, ColCount)
                                    ColCount = ColCount + 1
                                End If
                            Next
                            TheVector(RowCount + row_j) = VSumx2(i)
                            RowCount = RowCount + 1
                        End If
                    Next

                    'second derivatives with respect to the amount of phase and the stability variable
                    row_j = NPhaseRemoved
                    col_k = 0
                    i1 = ReferencePhaseIncluded
                    j1 = ReferencePhaseIncluded

                    RowCount = 0
                    For i = 0 To NPhases
                        If Not i = i1 And Not sumx(i) = MinimumPhaseFraction Then
                            ColCount = 0
                            For k1 = 0 To NPhases
                                If Not k1 = j1 And Not sumx(k1) = MinimumPhaseFraction Then

                                    If Not i = k1 Then
                                        HessianMatrix3(RowCount, ColCount) = 0
                                    End If

                                    If i = k1 Then
                                        ' d(phaseGibbs)/d(sumx) = Diff2^2/(sumx+Diff2)^2. It sits
                                        ' only on the diagonal because each phaseGibbs depends on
                                        ' its own phase alone; for example, sumx = 0.1 and Diff2 =
                                        ' 0.1 give 0.25.
                                        HessianMatrix3(RowCount, ColCount) = (Diff2(i) ^ 2) / (sumx(i) + Diff2(i)) ^ 2
                                    End If

                                    ColCount = ColCount + 1
                                End If
                            Next

                            ColCount = 0
                            For k1 = 0 To NPhases
                                If Not k1 = j1 And Not sumx(k1) = MinimumPhaseFraction Then
                                    HessianMatrixDef(RowCount + row_j, ColCount + col_k) = HessianMatrix3(RowCount, ColCount)
                                    ColCount = ColCount + 1
                                End If
                            Next
                            TheVector(RowCount + row_j) = phaseGibbs(i)
                            RowCount = RowCount + 1
                        End If
                    Next

                    'forms square matrix where the diagonal is unamended, this bit is terms changed by d2F/dr2
                    row_j = NPhaseRemoved
                    col_k = NPhaseRemoved
                    i1 = ReferencePhaseIncluded
                    j1 = ReferencePhaseIncluded

                    RowCount = 0
                    For i = 0 To NPhases
                        If Not i = i1 And Not sumx(i) = MinimumPhaseFraction Then
                            ColCount = 0
                            For k1 = 0 To NPhases
                                If Not k1 = j1 And Not sumx(k1) = MinimumPhaseFraction Then

                                    If Not i = k1 Then
                                        HessianMatrix4(RowCount, ColCount) = 0
                                    End If

                                    If i = k1 Then
                                        ' d(phaseGibbs)/d(Diff2) = sumx^2/(sumx+Diff2)^2. For a
                                        ' present phase (Diff2 = 0) this is 1 and the block above
                                        ' is 0, so its row becomes a step that drives Diff2 to 0.
                                        ' For an absent phase (sumx = 0) the roles swap and the
                                        ' amount is driven to 0.
                                        HessianMatrix4(RowCount, ColCount) = (sumx(i) ^ 2) / (sumx(i) + Diff2(i)) ^ 2
                                    End If

                                    ColCount = ColCount + 1

                                End If
                            Next

                            ColCount = 0
                            For k1 = 0 To NPhases
                                If Not k1 = j1 And Not sumx(k1) = MinimumPhaseFraction Then

                                    HessianMatrixDef(RowCount + row_j, ColCount + col_k) = HessianMatrix4(RowCount, ColCount)
                                    ColCount = ColCount + 1
                                End If
                            Next
                            TheVector(RowCount + row_j) = phaseGibbs(i)
                            RowCount = RowCount + 1
                        End If
                    Next


                    'This bit deals with searching for the temperature or pressure

                ElseIf CalculationType = "FindT" Or CalculationType = "FindP" Then
                    Dim ChangeCompsB(0 To NPhases, 0 To params.NComps) As Double
                    ' ChangeCompsB(phase, component) is dK/dT or dK/dP. It comes from the ideal
                    ' derivatives routine when WantFlashApproach is False, and otherwise from the
                    ' central difference of the minus and plus passes, for example (K(T+0.0001) -
                    ' K(T-0.0001))/0.0002 for FindT.
                    If WantFlashApproach = False Then
                        ChangeCompsB = HydrateWaterCalculations.IdealDistributionCoefficientDerivatives(params, PhaseNames_, ReferencePhase_, Find, Temperature_, Pressure_)
                    Else

                        For j = 0 To NPhases
                            For i = 0 To params.NComps
                                ChangeCompsB(j, i) = (StartingPhaseComposition(1, j, i) - StartingPhaseComposition(0, j, i)) / (2 * TStep)
                                ' When PhasePoint is not VAP, LIQ, AQU or a hydrate, as for a pure
                                ' solid, the sign of the derivative is reversed.
                                If Not (PhasePoint = "VAP" Or PhasePoint = "LIQ" Or PhasePoint.Contains("HYD-") Or PhasePoint = "AQU") Then
                                    ChangeCompsB(j, i) = -ChangeCompsB(j, i)
                                End If
                            Next
                        Next
                    End If


                    If WantFlashApproach = False Then
                        For i = 0 To params.NComps
                            ' Without the fugacity pass the feed is used as the reference
                            ' composition in the T or P derivative column below.
                            PhaseComposition(ReferencePhaseIncluded, i) = Comp(i)
                        Next
                    End If

                    ' There is one column per non-reference phase, where the fixed phase's column
                    ' holds the derivative with respect to T or P. Then come stability-variable
                    ' columns for the non-reference phases other than the fixed one. Rows follow
                    ' the same order, so the Newton vector's entry at the fixed phase's position
                    ' is the step in T or P.
                    Dim NPhaseRemaining As Integer = NPhases
                    Dim row_j As Integer = 0
                    Dim col_k As Integer = 0

                    Dim i1 As Integer = ReferencePhaseIncluded
                    Dim j1 As Integer = ReferencePhaseIncluded
                    Dim l_d As Integer = ReferencePhaseIncluded

                    RowCount = 0

                    For i = 0 To NPhases
                        If Not i = i1 Then
                            ColCount = 0
                            For k1 = 0 To NPhases
                                If Not k1 = j1 And Not k1 = ReferenceSolidPresent Then
                                    HessianMatrix1(RowCount, ColCount) = 0
                                    For k2 = 0 To params.NComps
                                        Dim sumx2 As Double = 0
                                        For l = 0 To NPhases
                                            If Not l = l_d And Not l = ReferenceSolidPresent Then
                                                sumx2 = sumx2 + sumx(l) * (Phase_Distribution_Coefficient(l, k2) * Math.Exp(Diff2(l)) - 1)
                                            End If
                                        Next
                                        ' Same as in the flash case, except that the fixed phase
                                        ' is left out of S_j and of these columns, because its
                                        ' amount is held at PhaseFraction.
                                        HessianMatrix1(RowCount, ColCount) = HessianMatrix1(RowCount, ColCount) + Comp(k2) * (Phase_Distribution_Coefficient(i, k2) * Math.Exp(Diff2(i)) - 1) * (Phase_Distribution_Coefficient(k1, k2) * Math.Exp(Diff2(k1)) - 1) / (1 + sumx2) ^ 2
                                    Next
                                    HessianMatrix1(RowCount, ColCount) = -HessianMatrix1(RowCount, ColCount)
                                    ColCount = ColCount + 1
                                ElseIf k1 = ReferenceSolidPresent Then
                                    Dim sumchange As Double = 0
                                    For k2 = 0 To params.NComps
                                        Dim sumx2 As Double = 0
                                        Dim sumchange2 As Double = 0
                                        For l = 0 To NPhases
                                            If Not l = ReferencePhaseIncluded Then
                                                sumx2 = sumx2 + sumx(l) * ChangeCompsB(l, k2) * Math.Exp(Diff2(l))
                                                sumchange2 = sumchange2 + sumx(l) * (Phase_Distribution_Coefficient(l, k2) * Math.Exp(Diff2(l)) - 1)
                                            End If
                                        Next
                                        ' Each term is x_ref,j*(dK_ij*e^Diff2(i) -
                                        ' (K_ij*e^Diff2(i) - 1)*sumx2/(1 + sumchange2)), where
                                        ' sumx2 is the sum of sumx*dK*e^Diff2. This is the
                                        ' chain-rule derivative of z_j*(K_ij*e^Diff2(i) - 1)/(1 +
                                        ' S_j) with respect to T or P, given that the substitution
                                        ' pass forms x_ref,j as z_j/(1 + S_j) before normalising.
                                        sumchange = sumchange + PhaseComposition(ReferencePhaseIncluded, k2) * (ChangeCompsB(i, k2) * Math.Exp(Diff2(i)) - (Phase_Distribution_Coefficient(i, k2) * Math.Exp(Diff2(i)) - 1) * sumx2 / (1 + sumchange2))
                                    Next
                                    HessianMatrix1(RowCount, ColCount) = sumchange
                                    ColCount = ColCount + 1
                                End If
                            Next

                            ColCount = 0
                            For k1 = 0 To NPhases
                                If Not k1 = j1 Then
                                    HessianMatrixDef(RowCount + row_j, ColCount + col_k) = HessianMatrix1(RowCount, ColCount)
                                    ColCount = ColCount + 1
                                End If
                            Next

                            TheVector(RowCount + row_j) = VSumx2(i)
                            RowCount = RowCount + 1
                        End If

                    Next

                    row_j = 0
                    col_k = NPhaseRemaining
                    i1 = ReferencePhaseIncluded
                    j1 = ReferencePhaseIncluded
                    l_d = ReferencePhaseIncluded

                    'd2G/dndu s_nu is the amount of the phase, u are the change in phase
                    RowCount = 0
                    For i = 0 To NPhases

                        If Not i = i1 Then
                            ColCount = 0

                            For k1 = 0 To NPhases
                                If Not k1 = j1 And Not k1 = ReferenceSolidPresent Then
                                    HessianMatrix2(RowCount, ColCount) = 0
                                    For k2 = 0 To params.NComps

                                        Dim sumx2 As Double = 0
                                        For l = 0 To NPhases
                                            If Not l = l_d Then
                                                sumx2 = sumx2 + sumx(l) * (Phase_Distribution_Coefficient(l, k2) * Math.Exp(Diff2(l)) - 1)
                                            End If
                                        Next

                                        ' Cross terms with the stability variables. The fixed
                                        ' phase has no stability variable, so its column is
                                        ' skipped.
                                        HessianMatrix2(RowCount, ColCount) = HessianMatrix2(RowCount, ColCount) + Comp(k2) * (Phase_Distribution_Coefficient(i, k2) * Math.Exp(Diff2(i)) - 1) * sumx(k1) * Phase_Distribution_Coefficient(k1, k2) * Math.Exp(Diff2(k1)) / (1 + sumx2) ^ 2
                                    Next
                                    HessianMatrix2(RowCount, ColCount) = -HessianMatrix2(RowCount, ColCount)
                                    ColCount = ColCount + 1
                                End If
                            Next

                            ColCount = 0
                            For k1 = 0 To NPhases
                                If Not k1 = j1 And Not k1 = ReferenceSolidPresent Then
                                    HessianMatrixDef(RowCount + row_j, ColCount + col_k) = HessianMatrix2(RowCount, ColCount)
                                    ColCount = ColCount + 1
                                End If
                            Next

                            TheVector(RowCount + row_j) = VSumx2(i)
                            RowCount = RowCount + 1
                        End If
                    Next


                    row_j = NPhaseRemaining
                    col_k = 0
                    i1 = ReferencePhaseIncluded
                    j1 = ReferencePhaseIncluded

                    RowCount = 0
                    For i = 0 To NPhases
                        If Not i = i1 And Not i = ReferenceSolidPresent Then
                            ColCount = 0
                            For k1 = 0 To NPhases
                                If Not k1 = j1 And Not k1 = ReferenceSolidPresent Then
                                    If Not i = k1 Then
                                        HessianMatrix3(RowCount, ColCount) = 0
                                    End If
                                    If i = k1 Then
                                        ' Stability rows exist only for non-reference phases other
                                        ' than the fixed one. The fixed phase's column is 0
                                        ' because phaseGibbs does not depend on T or P.
                                        HessianMatrix3(RowCount, ColCount) = (Diff2(i) ^ 2) / (sumx(i) + Diff2(i)) ^ 2
                                    End If
                                    ColCount = ColCount + 1
                                ElseIf k1 = ReferenceSolidPresent Then
                                    HessianMatrix3(RowCount, ColCount) = 0
                                    ColCount = ColCount + 1
                                End If
                            Next

                            ColCount = 0
                            For k1 = 0 To NPhases
                                If Not k1 = j1 Then
                                    HessianMatrixDef(RowCount + row_j, ColCount + col_k) = HessianMatrix3(RowCount, ColCount)
                                    ColCount = ColCount + 1
                                End If
                            Next

                            TheVector(RowCount + row_j) = phaseGibbs(i)
                            RowCount = RowCount + 1
                        End If

                    Next

                    row_j = NPhaseRemaining
                    col_k = NPhaseRemaining
                    i1 = ReferencePhaseIncluded
                    j1 = ReferencePhaseIncluded

                    'd2G/drk^2
                    RowCount = 0
                    For i = 0 To NPhases
                        If Not i = i1 And Not i = ReferenceSolidPresent Then
                            ColCount = 0
                            For k1 = 0 To NPhases
                                If Not k1 = j1 And Not k1 = ReferenceSolidPresent Then
                                    If Not i = k1 Then
                                        HessianMatrix4(RowCount, ColCount) = 0
                                    End If

                                    If i = k1 Then
                                        ' The same diagonal d(phaseGibbs)/d(Diff2) as in the flash
                                        ' case, with no column for the fixed phase.
                                        HessianMatrix4(RowCount, ColCount) = (sumx(i) ^ 2) / (sumx(i) + Diff2(i)) ^ 2
                                    End If
                                    ColCount = ColCount + 1
                                End If
                            Next
                            ColCount = 0
                            For k1 = 0 To NPhases
                                If Not k1 = j1 And Not k1 = ReferenceSolidPresent Then
                                    HessianMatrixDef(RowCount + row_j, ColCount + col_k) = HessianMatrix4(RowCount, ColCount)
                                    ColCount = ColCount + 1
                                End If
                            Next

                            TheVector(RowCount + row_j) = phaseGibbs(i)
                            RowCount = RowCount + 1
                        End If
                    Next

                End If

                'It can occur that under specific circumstances the Hessian cannot be inverted, this section deals with that case

                params.Kill = False

                ' A 1 by 1 system is inverted directly. It arises when KillLoops is 0, for example
                ' in a two-phase search with one phase fixed, where temperature or pressure is the
                ' only unknown.
                If HessianMatrixDef.Length = 1 Then
                    ReDim InverseHessianMatrix(0 To 0, 0 To 0)
                    InverseHessianMatrix(0, 0) = 1 / HessianMatrixDef(0, 0)
                Else
                    InverseHessianMatrix = UtilityFunctions.Inverse(params, HessianMatrixDef)
                End If

                ' params.Kill is cleared again after the inversion, so any value set during it
                ' does not reach later code or the caller.
                params.Kill = False

                ' If the inverse is missing in a search that is already within 1e-4 on all three
                ' measures, the result is accepted as converged. Otherwise the function returns
                ' {{{-2000}}}.
                If InverseHessianMatrix Is Nothing And Not CalculationType = "PTFlash" And (tol(0) <= 0.0001) And Diff3(0) <= 0.0001 And Diff4(0) <= 0.0001 Then
                    tol(0) = 0
                    Diff3(0) = 0
                    Diff4(0) = 0
                ElseIf InverseHessianMatrix Is Nothing Then

                    Flash_GibbsEnergyMinimisation = New Double(,,) {{{-2000}}}
                    Exit Function

                Else

                    ' The Newton step is delta = inverse(H)*F. Each unknown below moves to its old
                    ' value minus its entry of delta, subject to damping.
                    HessianMatrixInverseMultiply = UtilityFunctions.MatrixMultiplication_NxN_Nx1_Fixed(InverseHessianMatrix, TheVector)


                    'Change the phase fraction of the phases based on the amount of change
                    'The different phases are changed here
                    Dim LoopCount As Integer = 0
                    Dim WaterVapourFractionChanges As Boolean = False
                    ' Largest temperature move per iteration: 3 K at first, 0.1 after 100
                    ' iterations and 0.01 after 200.
                    Maxdh = 3
                    If IterationNumber > 100 Then
                        Maxdh = 0.1
                    End If

                    If IterationNumber > 200 Then
                        Maxdh = 0.01
                    End If

                    For i = 0 To NPhases

                        ' LoopCount walks the amount and T/P entries of delta in phase order,
                        ' skipping the reference phase.
                        If Not i = ReferencePhaseIncluded Then  'if not reference phase proceed

                            ' The fixed phase's entry of delta is the step in T or P, and its
                            ' amount is reset to PhaseFraction. WaterVapourFractionChanges records
                            ' that this phase has been passed, which shifts the index of every
                            ' later stability variable down by one.
                            If i = ReferenceSolidPresent And Not CalculationType = "PTFlash" Then 'if the phase is a fixed amount we are trying to find dT or dP for
                                WaterVapourFractionChanges = True

                                sumx(i) = PhaseFraction
                                phaseGibbs(i) = 0

                                If CalculationType = "FindT" Then
                                    ' Temperature moves by the Newton step unless the step is
                                    ' larger than Maxdh or the target is negative; then it moves
                                    ' by Maxdh. Example: T = 280, delta = -5 and Maxdh = 3 give a
                                    ' target of 285, which is capped to 283.
                                    FindAmount = Temperature_ - HessianMatrixInverseMultiply(LoopCount)

                                    If FindAmount < 0 Then
                                        Temperature_ = Temperature_ - Maxdh
                                    ElseIf Math.Abs(FindAmount - Temperature_) > Maxdh Then
                                        If FindAmount > Temperature_ Then
                                            Temperature_ = Temperature_ + Maxdh
                                        End If
                                        If FindAmount < Temperature_ Then
                                            Temperature_ = Temperature_ - Maxdh
                                        End If
                                    Else
                                        Temperature_ = FindAmount
                                    End If
                                    ' Maxdh now holds the raw Newton step, and the FindT stopping
                                    ' test compares it with 0.0001. The cap is set again before
                                    ' the next step.
                                    Maxdh = HessianMatrixInverseMultiply(LoopCount)
                                ElseIf CalculationType = "FindP" Then
                                    ' Pressure changes by at most 25% in one iteration; for
                                    ' example, P = 40 with a target of 60 becomes 50. A negative
                                    ' target gives 0.75*P.
                                    FindAmount = Pressure_ - HessianMatrixInverseMultiply(LoopCount)
                                    HydrateVaryingVariable = HessianMatrixInverseMultiply(LoopCount)

                                    If FindAmount < 0 Then
                                        Pressure_ = Pressure_ * 0.75
                                    ElseIf Math.Abs((FindAmount - Pressure_) / Pressure_) > 0.25 Then
                                        If FindAmount > Pressure_ Then
                                            Pressure_ = Pressure_ * 1.25
                                        End If
                                        If FindAmount < Pressure_ Then
                                            Pressure_ = Pressure_ * 0.75
                                        End If
                                    Else
                                        Pressure_ = FindAmount
                                    End If
                                End If
                            Else
                                ' Phase amounts follow the same rule: a negative target scales the
                                ' amount by 0.75, and a relative change above 25% scales it by
                                ' 1.25 or 0.75. For example, 0.2 with a target of 0.3 becomes
                                ' 0.25.
                                FindAmount = sumx(i) - HessianMatrixInverseMultiply(LoopCount)
                                'IF the amount is less than half the minimum percentage
                                If FindAmount < 0 Then
                                    sumx(i) = sumx(i) * 0.75
                                ElseIf Math.Abs((FindAmount - sumx(i)) / sumx(i)) > 0.25 Then
                                    If FindAmount > sumx(i) Then
                                        sumx(i) = sumx(i) * 1.25
                                    End If
                                    If FindAmount < sumx(i) Then
                                        sumx(i) = sumx(i) * 0.75
                                    End If
                                Else
                                    sumx(i) = FindAmount
                                End If

                                ' Stability variables follow the amount entries, starting at index
                                ' NPhases of delta. Once the fixed phase has been passed the
                                ' offset drops by one, because that phase has no stability row.
                                ' Example: with VAP as reference, LIQ fixed and AQU, delta = [dT,
                                ' d sumx(AQU), d Diff2(AQU)], and AQU reads index 1 + 2 - 1 = 2.
                                If WaterVapourFractionChanges = False Then
                                    FindAmount = Diff2(i) - HessianMatrixInverseMultiply(LoopCount + (NPhases - 1) + 1)
                                End If

                                If WaterVapourFractionChanges = True Then
                                    FindAmount = Diff2(i) - HessianMatrixInverseMultiply(LoopCount + (NPhases - 1))
                                End If
                                'here want to go close to zero
                                If (Not Diff2(i) = 0) And Math.Abs((FindAmount - Diff2(i)) / Diff2(i)) > 0.25 Then
                                    If FindAmount > Diff2(i) And Diff2(i) < 0 Then
                                        Diff2(i) = Diff2(i) * 0.75
                                    End If
                                    If FindAmount > Diff2(i) And Diff2(i) > 0 Then
                                        Diff2(i) = Diff2(i) * 1.25
                                    End If
                                    If FindAmount < Diff2(i) And Diff2(i) > 0 Then
                                        Diff2(i) = Diff2(i) * 0.75
                                    End If
                                    If FindAmount < Diff2(i) And Diff2(i) < 0 Then
                                        Diff2(i) = Diff2(i) * 1.25
                                    End If
                                ElseIf Diff2(i) = 0 And Math.Abs(Diff2(i) - FindAmount) > 0.01 Then
                                    If FindAmount > Diff2(i) Then
                                        Diff2(i) = Diff2(i) + 0.01
                                    End If
                                    If FindAmount < Diff2(i) Then
                                        Diff2(i) = Diff2(i) - 0.01
                                    End If
                                Else
                                    Diff2(i) = FindAmount
                                End If
                            End If

                            LoopCount = LoopCount + 1

                        End If

                    Next


                    ' The reference amount aims at 1 minus the other amounts, with the same 0.75
                    ' and 1.25 limits, and the whole set is normalised afterwards.
                    Dim SumAllOtherPhases As Double = 0
                    For i = 0 To NPhases
                        If Not i = ReferencePhaseIncluded Then
                            SumAllOtherPhases = SumAllOtherPhases + sumx(i)
                        End If
                    Next
                    'this changes the starting point by the last phase change
                    FindAmount = 1 - SumAllOtherPhases
                    'If the amount is negative set it to a minimum value
                    If FindAmount < 0 Then
                        sumx(ReferencePhaseIncluded) = sumx(ReferencePhaseIncluded) * 0.75
                    ElseIf Math.Abs((FindAmount - sumx(ReferencePhaseIncluded)) / sumx(ReferencePhaseIncluded)) > 0.25 Then
                        If FindAmount > sumx(ReferencePhaseIncluded) Then
                            sumx(ReferencePhaseIncluded) = sumx(ReferencePhaseIncluded) * 1.25
                        End If
                        If FindAmount < sumx(ReferencePhaseIncluded) Then
                            sumx(ReferencePhaseIncluded) = sumx(ReferencePhaseIncluded) * 0.75
                        End If
                    Else
                        sumx(ReferencePhaseIncluded) = FindAmount
                    End If

                    sumx = UtilityFunctions.Normalise(sumx)

                End If

            End If

            ' In a search the fixed phase is set back to PhaseFraction after the normalisation
            ' above, repeated four times as at the start.
            If Not ReferenceSolidPresent < 0 Then
                For i = 0 To 3
                    sumx(ReferenceSolidPresent) = PhaseFraction 'set fixed phase to equal phase fraction
                    sumx = UtilityFunctions.Normalise(sumx)
                Next
            End If

            ' In a search with no fugacity pass, ideal distribution coefficients are recomputed at
            ' the new T and P. The returned table has the phase name in column 0, a reference flag
            ' in column 1 and the coefficients from column 2, and it may change NPhases and the
            ' phase list.
            If Not CalculationType = "PTFlash" And Not WantFlashApproach = True Then
                Dim NewDistributionCoefficients As String(,)
                NewDistributionCoefficients = EquilibriumCalculations.IdealDistributionCoefficients(params, PhaseNames_, ReferencePhase_, "Default", Temperature_, Pressure_, Comp, 0)

                NPhases = NewDistributionCoefficients.GetLength(0) - 1
                ReDim Phase_Distribution_Coefficient(0 To NPhases, 0 To params.NComps)


                ReDim PhaseNames_(0 To NPhases)
                For i = 0 To NPhases
                    PhaseNames_(i) = NewDistributionCoefficients(i, 0)
                    If NewDistributionCoefficients(i, 1) Then
                        ReferencePhase_ = PhaseNames_(i)
                    End If


                    For j = 0 To params.NComps
                        Phase_Distribution_Coefficient(i, j) = CDbl(NewDistributionCoefficients(i, 2 + j))
                    Next

                Next
            End If

            If CalculationType = "FindT" Then
                'if error is acceptable then terminate
                If tol(0) <= 0.000001 And Diff3(0) <= 0.001 And Diff4(0) <= 0.001 And IterationNumber > 500 Or IterationNumber > 50 And Diff3(0) < Tolerance1 * 10 And Diff4(0) < Tolerance1 * 10 And Math.Abs(Maxdh) < 0.0001 Then

                    tol(0) = 0
                    Diff3(0) = 0
                    Diff4(0) = 0

                End If

                ' VapLiqDiffer is the mean of abs(1 - K) over the non-reference VAP and LIQ
                ' phases. A value near zero means those phases have the reference phase's
                ' composition.
                Dim VapLiqDiffer As Double = 0
                Dim VLCount As Integer = 0
                For i = 0 To NPhases
                    If (Not i = ReferencePhaseIncluded) And PhaseNames_(i) = "VAP" Or (Not i = ReferencePhaseIncluded) And PhaseNames_(i) = "LIQ" Then
                        For j = 0 To params.NComps
                            VapLiqDiffer = VapLiqDiffer + Math.Abs(1 - Phase_Distribution_Coefficient(i, j))
                            VLCount = VLCount + 1
                        Next
                    End If

                Next

                VapLiqDiffer = VapLiqDiffer / VLCount

                'the vapour and liquid phases have become the same, so a zero result is returned
                If Math.Abs(Temperature_ - Temperature) > 30 And VapLiqDiffer < 0.01 Or VapLiqDiffer < 0.00000001 Then
                    Dim message(0 To 0, 0 To 4, 0 To 0) As Double

                    message(0, 4, 0) = 0

                    Flash_GibbsEnergyMinimisation = message
                    Exit Function
                End If

            ElseIf CalculationType = "FindP" Then
                ' FindP stops after 100 iterations with tol at most 1e-5 and both residuals at
                ' most Tolerance1, or after 20 iterations when the last pressure step is below 2
                ' and both residuals are at most Tolerance1.
                If (tol(0) <= 0.00001) And (Diff3(0) <= Tolerance1) And (Diff4(0) <= Tolerance1) And IterationNumber > 100 Or Math.Abs(HydrateVaryingVariable) < 2 And IterationNumber > 20 And (Diff3(0) <= Tolerance1) And (Diff4(0) <= Tolerance1) Then

                    tol(0) = 0
                    Diff3(0) = 0
                    Diff4(0) = 0

                End If
            End If

            If WantFlashApproach = False Then
                ' The fugacity pass is switched on after 10 iterations, once both residuals are
                ' within 1e-4, or when any phase amount drops below 1e-5. Diff3 and tol are set to
                ' 1 so that the loop cannot end on the ideal coefficients alone.
                If (IterationNumber >= 10) Or ((Diff3(0) <= 0.0001) And (Diff4(0) <= 0.0001)) Or (sumx.Min() < 0.00001) Then
                    WantFlashApproach = True
                    StartNewton = True

                End If
                Diff3(0) = 1
                tol(0) = 1
            End If

            If TestSolidPhases And WantFlashApproach And Not CalculationType.Contains("Flash") Then
                ' Pure-solid fugacities depend on T and P, so a search that moves them recomputes
                ' these fugacities on every iteration.
                SolidFugacity_2 = SolidCalculations.FindSolidFugacity(params, Temperature_, Pressure_, SolidPressureCorrection)
                For i = 0 To NPhases
                    For j = 0 To params.NComps
                        If PhaseNames_(i) = params.CompName(j) Then
                            SolidFugacity_(i, j) = SolidFugacity_2(j)
                        End If
                    Next
                Next
            End If

            'phases that have almost disappeared are given a small amount again
            For i = 0 To NPhases
                ' In a flash, a phase whose amount falls below 1e-11 (1e-8 for the reference
                ' phase) is revived with a small amount and a near-zero stability variable, so the
                ' Newton step can bring it back if it is stable. The count covers the whole call:
                ' the first 9 revivals use 1e-10 and later ones 1e-4. More than 20 revivals return
                ' {{{-1000}}}, as does any revival from the tenth on when there are at most two
                ' components.
                If (sumx(i) < 0.00000000001 Or i = ReferencePhaseIncluded And sumx(i) < 0.00000001) And CalculationType.Contains("Flash") Then
                    PhaseRemovalCount = PhaseRemovalCount + 1
                    If PhaseRemovalCount > 20 Then
                        Flash_GibbsEnergyMinimisation = New Double(,,) {{{-1000}}}
                        Exit Function
                    End If
                    If PhaseRemovalCount < 10 Then
                        sumx(i) = 0.0000000001
                        Diff2(i) = 1.0E-14
                    Else
                        sumx(i) = 0.0001
                        Diff2(i) = 1.0E-14
                        If params.NComps <= 1 Then
                            Flash_GibbsEnergyMinimisation = New Double(,,) {{{-1000}}}
                            Exit Function
                        End If
                    End If
                End If
            Next

            IterationNumber = IterationNumber + 1
            ' After 200 iterations a result within 1e-5 on all three measures is accepted.
            ' Otherwise a flash with a non-reference phase below 1e-10 ends with -5000 and the
            ' index of the last such phase, and any other call ends with Nothing.
            If IterationNumber > 200 Then
                If tol(0) <= 0.00001 And Diff3(0) <= 0.00001 And Diff4(0) <= 0.00001 Then
                    tol(0) = 0
                    Diff3(0) = 0
                    Diff4(0) = 0
                Else
                    Dim message(0 To 0, 0 To 0, 0 To 1) As Double
                    For i = 0 To NPhases
                        If sumx(i) < 0.0000000001 And CalculationType.Contains("Flash") And Not i = ReferencePhaseIncluded Then
                            PhaseRemoved = True
                            message(0, 0, 1) = i
                        End If
                    Next
                    If PhaseRemoved Then
                        message(0, 0, 0) = -5000
                        Flash_GibbsEnergyMinimisation = message
                        Exit Function
                    End If
                    Flash_GibbsEnergyMinimisation = Nothing
                    Exit Function
                End If
            End If

        End While


        'Issue is that when there is two liquid phases then really want to give the option that either phase is consider the liquid phase
        'this is the final return table -------------------------

        Dim NewPhaseNames(0 To 5 - 1, 0 To 5 - 1, 0 To params.NComps) As Double

        '--------------------------------------------------------

        If CalculationType = "FindT" Then
            ' The found temperature or pressure goes in [0,4,0], an entry that the phase slots
            ' below never write.
            NewPhaseNames(0, 4, 0) = Temperature_
        End If

        If CalculationType = "FindP" Then
            NewPhaseNames(0, 4, 0) = Pressure_
        End If

        If PhaseRemoved Then
            'reprocess the phase names string so that the removed phase is not in it

            Dim PhaseNamesRedefined(0 To NPhases - 1) As String

            Dim PhaseCount As Integer = 0
            For i = 0 To PhaseNames.Length - 1
                If Not RemovedPhaseName = PhaseNames(i) Then
                    PhaseNamesRedefined(PhaseCount) = PhaseNames(i)
                    PhaseCount = PhaseCount + 1
                End If
            Next
        Else
            Dim CombineLiqNames(0 To 4) As String

            ' Output slots in order: VAP, LIQ (LIGHT), LIQ, SOL, HYD.
            CombineLiqNames(0) = "VAP"
            CombineLiqNames(1) = "LIQ (LIGHT)"
            CombineLiqNames(2) = "LIQ"
            CombineLiqNames(3) = "SOL"
            CombineLiqNames(4) = "HYD"


            ' When both AQU and LIQ are present, LIQ is reported as LIQ (LIGHT) and AQU as LIQ; an
            ' AQU on its own becomes LIQ. The renaming must come before the slot search, which
            ' matches by name.
            If PhaseNames_.Contains("AQU") And PhaseNames_.Contains("LIQ") Then 'this turns LIQ into LIQ (LIGHT) and AQU into LIQ
                For i = 0 To NPhases
                    If PhaseNames_(i) = "LIQ" Then
                        PhaseNames_(i) = "LIQ (LIGHT)"
                    End If
                Next

                For i = 0 To NPhases
                    If PhaseNames_(i) = "AQU" Then
                        PhaseNames_(i) = "LIQ"
                    End If
                Next
            ElseIf PhaseNames_.Contains("AQU") Then 'this converts from AQU to LIQ as only one liquid
                For i = 0 To NPhases
                    If PhaseNames_(i) = "AQU" Then
                        PhaseNames_(i) = "LIQ"
                    End If
                Next
            End If

            For i = 0 To 4 'this bit puts the composition back together in the original phases, 0, 1, 2, 3, 4 is VAP LIQ (LIGHT) LIQ SOL HYD

                Dim ii As Integer = 0
                Dim FindSameNamePhase As Boolean = True

                ' Finds the first phase with the slot's name, or any hydrate name for the HYD
                ' slot; running past the last phase marks the slot empty. Only the first hydrate
                ' phase is reported. Example: VAP, LIQ and AQU fill slots 0, 1 and 2, and slots 3
                ' and 4 stay zero.
                While Not (CombineLiqNames(i) = PhaseNames_(ii) Or FindSameNamePhase = False Or CombineLiqNames(i) = "HYD" And PhaseNames_(ii).Contains("HYD"))
                    ii = ii + 1

                    If ii > NPhases Then
                        ii = (ii - 1)
                        FindSameNamePhase = False
                    End If
                End While

                If FindSameNamePhase = False Then
                    ' An empty slot reports zero amount, composition and fugacity.
                    NewPhaseNames(i, 0, 0) = 0

                    For k = 0 To params.NComps

                        NewPhaseNames(i, 1, k) = 0
                        NewPhaseNames(i, 2, k) = 0

                    Next

                Else
                    ' The amount goes at [slot,0,0], with the composition in row 1 and the
                    ' fugacities in row 2, one entry per component.
                    NewPhaseNames(i, 0, 0) = sumx(ii)
                    For j = 0 To params.NComps
                        'set phase composition and fugacity
                        NewPhaseNames(i, 1, j) = PhaseComposition(ii, j)
                        NewPhaseNames(i, 2, j) = SolidFugacity_(ii, j)
                    Next

                End If

            Next

            'this adds in the solid phase, does not make separate phases and gives composition and bulk composition
            If TestSolidPhases Then

                ' Pure solids are merged into the SOL slot. Its amount is the total of all
                ' pure-solid phases, its composition row holds each solid's own amount without
                ' normalising, and its fugacity row holds the pure-solid fugacities. The solid
                ' named by PhasePoint gets 1e-100 in the composition row.
                Dim HydratePhaseRow As Integer = 3
                Dim comp_new(0 To params.NComps) As Double
                Dim totalHydAmount As Double = 0
                For h1 = 0 To NPhases
                    For h2 = 0 To params.NComps
                        If PhaseNames_(h1) = params.CompName(h2) Then
                            comp_new(h2) = sumx(h1)
                            totalHydAmount = totalHydAmount + sumx(h1)

                            NewPhaseNames(HydratePhaseRow, 1, h2) = comp_new(h2)

                            If params.CompName(h2) = PhasePoint Then
                                NewPhaseNames(HydratePhaseRow, 1, h2) = 1.0E-100
                            End If

                            NewPhaseNames(HydratePhaseRow, 2, h2) = SolidFugacity_(h1, h2)

                        End If


                    Next
                Next

                'here we are effectively removing all the other phases and we are adding in a solid phase
                NewPhaseNames(HydratePhaseRow, 0, 0) = totalHydAmount

                For h1 = 0 To NPhases
                    For h2 = 0 To params.NComps
                        If PhaseNames_(h1) = params.CompName(h2) Then
                            NewPhaseNames(HydratePhaseRow, 2, h2) = SolidFugacity_(h1, h2)
                        End If
                    Next
                Next
            End If

        End If

        Flash_GibbsEnergyMinimisation = NewPhaseNames

    End Function

End Module
