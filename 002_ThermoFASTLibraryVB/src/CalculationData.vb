Option Explicit On

Public Module CalculationData
    ''' <summary>
    ''' Use_ThermoFAST32_DLL, ThermoFASTDLLExists and TrendExists all start False. CheckDLLs
    ''' overwrites the two "Exists" flags from a file probe during module construction.
    ''' </summary>
    Public Use_ThermoFAST32_DLL As Boolean = False
    ''' <summary>
    ''' SelectModels reads this flag to move mixtures that contain certain named fluids onto the
    ''' DLL-backed cubic model.
    ''' </summary>
    Public ThermoFASTDLLExists As Boolean = False
    Public TrendExists As Boolean = False
    'Global form variables
    Public Global_NComps As Integer
    ''' <summary>
    ''' Arrays declared with size 1 are placeholders. DimensionaliseFormArrays and
    ''' FillGlobalFormArrays replace them with tables of Global_NComps + 1 entries, indices 0 to
    ''' Global_NComps. Every Global_ component array is indexed by a component's row position in the
    ''' Components_Name resource, so each property resource must list components in that same row
    ''' order.
    ''' </summary>
    Public Global_CompName(1) As String, Global_CompFormula(1) As String, Global_TrendName(1) As String
    ''' <summary>
    ''' Global_SolDens ends up holding five solid-density coefficients per component, columns 0 to
    ''' 4. RedimActiveComponentArrays copies them row by row into SolDens.
    ''' </summary>
    Public Global_SolDens(0, 0) As Double, Global_Tc(1) As Double, Global_Pc(1) As Double, Global_vc(1) As Double
    Public Global_w(1) As Double, Global_MWi(1) As Double
    'Custom Calculation BIP variables (computationally generated)
    Public CustomVLEBIP(1, 1) As Double, CustomVLEBIP_Cij(1, 1) As Double, CustomSLEBIP(1, 1) As Double, CustomSLEBIP_Cij(1, 1) As Double
    'Database BIP variables (to be manually entered on the database entry form)
    Public Global_Tboil(1) As Double, Global_BIP_kij_VLE(1, 1) As Double, Global_BIP_kij_SLE(1, 1) As Double, Global_BIP_Cij_VLE(1, 1) As Double, Global_BIP_Cij_SLE(1, 1) As Double
    Public Default_Global_BIP_kij(1, 1) As Double, Default_Global_BIP_1st_Aij(1, 1) As Double, Default_Global_BIP_1st_Bij(1, 1) As Double
    Public Default_Global_BIP_2nd_Aij(1, 1) As Double, Default_Global_BIP_2nd_Bij(1, 1) As Double, Default_Global_BIP_2nd_Cij(1, 1) As Double
    ''' <summary>
    ''' Global_SolidCp, Global_SolidTm, Global_SolidV and Global_SolidHfus hold the liquid-solid
    ''' property set, read from the solid-properties resource.
    ''' </summary>
    Public Global_SolidCp(1) As Double, Global_SolidTm(1) As Double, Global_SolidV(1) As Double, Global_SolidHfus(1) As Double
    ''' <summary>
    ''' This second set of solid properties is read from the solid-solid transition resource.
    ''' RedimActiveComponentArrays copies it beside the first set for each active component.
    ''' </summary>
    Public Global_SolidCp_2(1) As Double, Global_SolidTm_2(1) As Double, Global_SolidV_2(1) As Double, Global_SolidHfus_2(1) As Double
    ''' <summary>
    ''' DimensionaliseFormArrays reshapes Global_AntoineCoeff to six coefficients per component.
    ''' SetComponentProperties and RedimActiveComponentArrays both copy exactly columns 0 to 5.
    ''' </summary>
    Public Global_TPT(1) As Double, Global_TPP(1) As Double, Global_AntoineCoeff(1, 1) As Double 'Triple point temperature and pressure, Antoine Coefficients for solid vapour pressure calculations
    'Calculation option control variables
    Public LoadHYSYSProperties As Boolean = False
    Public DefaultHYSYSProperties As Boolean = False
    ''' <summary>
    ''' DimensionaliseFormArrays reads this flag only once, during module construction. When it is
    ''' False the mixing-rule list is cut to its first entry. Changing the flag afterwards does not
    ''' reshape Models_MixingRules.
    ''' </summary>
    Public CompositionDependentMixingRules As Boolean = True
    Public LocateMeltingTemperatureOnly_MCMixtures As Boolean = False
    ''' <summary>
    ''' The hydrate tables are read by FillGlobalFormArrays in the module constructor, so the
    ''' flag is set by its initialiser, which runs first.
    ''' </summary>
    Public Hydrates_Available As Boolean = True
    Public TREND_UseCustomPath As Boolean = False
    Public TREND_CustomPath As String = ""
    ''' <summary>
    ''' FillGlobalFormArrays compares ReleaseType with one specific release string. On a match it
    ''' takes the fifth BIP data set as the default SLE selection; otherwise it takes the fourth.
    ''' </summary>
    Public ReleaseType As String = "FULL"
    Public GibbsMinimisation_On As Boolean = True
    Public NonIdealHydrateModel_Available As Boolean
    'Default model set variables
    Public Models_EOS() As EquationsOfState.EquationOfStateModel = EquationsOfState.EquationOfStateModels, Models_MixingRules() As EquationsOfState.MixingRuleModel = EquationsOfState.MixingRuleModels, Models_SolidEquilibrium() As SolidCalculations.SolidEquilibriumModel = SolidCalculations.SolidEquilibriumModels, Models_SolidDensity() As SolidCalculations.SolidDensityModel = SolidCalculations.SolidDensityModels
    ''' <summary>
    ''' DimensionaliseFormArrays replaces these placeholder lengths. FillGlobalFormArrays then uses
    ''' the new lengths, minus one, as the number of names to read for each list.
    ''' </summary>
    Public Models_SolidHeatCapacity(1) As String, Models_ThermalConductivity(1) As String, Models_Viscosity(1) As String, Models_Hydrates(1) As String
    ''' <summary>
    ''' DataSets_BIPs must end up with at least five entries, because the default SLE selection
    ''' picks index 3 or 4.
    ''' </summary>
    Public DataSets_BIPs(0) As String, VLE_DataSets_BIPs(0) As String, SLE_DataSets_BIPs(0) As String
    Public SelectedDataSet_BIPs_VLE As String, SelectedDataSet_BIPs_SLE As String
    'Hydrates variables
    Public Global_sI_a(1, 1) As Double, Global_sII_a(1, 1) As Double, Global_K_Sloan(1, 1) As Double
    ''' <summary>
    ''' Hydrate guest tables are indexed by row in the hydrate-properties resource, not by the main
    ''' component index. RedimActiveComponentArrays maps between the two by matching names.
    ''' </summary>
    Public Global_Hyd_CompName(1) As String, Global_Hyd_D(1) As Double, Global_Hyd_dr(1, 1) As Double, Global_Hyd_k(1, 2) As Double
    Public Global_Hyd_a_KP(1) As Double, Global_Hyd_o_KP(1) As Double, Global_Hyd_e_KP(1) As Double
    ''' <summary>
    ''' Module fields initialise in declaration order, so the Hyd_Eta declaration below sees Hyd_Ns
    ''' = 6 and starts with 7 entries (0 to 6). Changing Hyd_Ns later does not resize Hyd_Eta.
    ''' </summary>
    Public Hyd_Ns As Integer = 6 'Note: this is set to zero in the Hydrate class when there is no structure
    ''' <summary>
    ''' Hyd_Type_All holds seven cavity descriptions. FillGlobalFormArrays splits them into two sI
    ''' entries, two sII entries and three sH entries.
    ''' </summary>
    Public Hyd_Type_All() As String, Hyd_sI_Type() As String, Hyd_sII_Type() As String, Hyd_sH_Type() As String, Hyd_Nw(1) As Double, Hyd_Nm(1) As Double
    Public Hyd_gw0B(2) As Double, Hyd_hw0B(2) As Double, Hyd_a(2) As Double, Hyd_b(2) As Double
    ''' <summary>
    ''' Hyd_R_all(6) gives seven radii, one for each of the seven cavity rows that Hyd_Type_All
    ''' describes.
    ''' </summary>
    Public Hyd_AlphaV(2, 2) As Double, Hyd_AlphaL(2, 2) As Double, Hyd_R_sI(1) As Double, Hyd_R_sII(1) As Double, Hyd_R_sH(2) As Double, Hyd_R_all(6) As Double, Hyd_a0st(2) As Double
    Public Hyd_Eta(Hyd_Ns) As Double
    ''' <summary>
    ''' Each cavity type has its own array of shell radii here. The z_shell_ arrays below hold
    ''' matching water counts, and FillGlobalFormArrays replaces both sets with the rows read from
    ''' the individual-shells resource.
    ''' </summary>
    Public r_shell_sI_small(1) As Double, r_shell_sI_large(3) As Double, r_shell_sII_small(2) As Double, r_shell_sII_large(2) As Double, r_shell_sH_small(2) As Double, r_shell_sH_medium(2) As Double, r_shell_sH_large(2) As Double
    Public z_shell_sI_small(1) As Double, z_shell_sI_large(3) As Double, z_shell_sII_small(2) As Double, z_shell_sII_large(2) As Double, z_shell_sH_small(2) As Double, z_shell_sH_medium(2) As Double, z_shell_sH_large(2) As Double
    'Ideal behaviour constants
    Public Global_IdealComponentNames() As String
    ''' <summary>
    ''' The ideal-gas arrays are indexed by position in Global_IdealComponentNames, a separate list
    ''' from Global_CompName. RedimActiveComponentArrays finds that position by name for each active
    ''' component.
    ''' </summary>
    Public Global_IdealEnthalpyConstant() As Double, Global_IdealGibbsConstant() As Double, Global_IdealCpConstant(0, 3) As Double 'Constants for ideal gas properties (J/(mol.K))
    Public Global_IdealEnthalpyConstant_Partial() As Double, Global_IdealGibbsConstant_Partial() As Double 'Constants for partial molar ideal gas properties (J/mol)
    Public Global_IdealEnthalpyConstant_c(0, 3) As Double, Global_IdealVolumeConstant_v(0, 3) As Double 'Constants for volume expansivity calculation (within Cp_ig)
    Public Global_BornCoefficient_w() As Double
    'HYSYS volume translation data
    Public Global_NoCarbonAtoms(), Global_PRSV_Kappa1() As Double
    'Class setup procedures 
    Public Global_MWi_Lookup As New DefaultDictionary(Of String, Double)
    ''' <summary>
    ''' Reloads only the per-component scalar properties for rows 0 to Global_NComps, so
    ''' Global_NComps must already be set by DimensionaliseFormArrays. Names, BIP matrices, Antoine
    ''' and solid-density coefficients, ideal-gas and hydrate tables, and Global_MWi_Lookup are left
    ''' as they are.
    ''' </summary>
    Public Sub Fill_ComponentPropertiesOnly()
        Global_Tc = ArrayReadIn(My.Resources.Components_CriticalProperties, "Tc", 0, 0, Global_NComps, 2, True)
        Global_Pc = ArrayReadIn(My.Resources.Components_CriticalProperties, "Pc", 0, 0, Global_NComps, 2, True)
        Global_w = ArrayReadIn(My.Resources.Components_CriticalProperties, "w", 0, 0, Global_NComps, 2, True)
        Global_MWi = ArrayReadIn(My.Resources.Components_CriticalProperties, "MW", 0, 0, Global_NComps, 2, True)
        Global_vc = ArrayReadIn(My.Resources.Components_CriticalProperties, "vc", 0, 0, Global_NComps, 2, True)
        Global_Tboil = ArrayReadIn(My.Resources.Components_OtherProperties, "Tboil", 0, 0, Global_NComps, 2, True)
        Global_SolidCp = ArrayReadIn(My.Resources.Components_SolidProperties, "Cp(L-S)", 0, 0, Global_NComps, 2, True)
        Global_SolidTm = ArrayReadIn(My.Resources.Components_SolidProperties, "Tm", 0, 0, Global_NComps, 2, True)
        Global_SolidV = ArrayReadIn(My.Resources.Components_SolidProperties, "v(L-S)", 0, 0, Global_NComps, 2, True)
        Global_SolidHfus = ArrayReadIn(My.Resources.Components_SolidProperties, "Hfus", 0, 0, Global_NComps, 2, True)
        Global_SolidCp_2 = ArrayReadIn(My.Resources.Components_SolidSolidTransitionProperties, "Cp(L-S)", 0, 0, Global_NComps, 2, True)
        Global_SolidTm_2 = ArrayReadIn(My.Resources.Components_SolidSolidTransitionProperties, "Tm", 0, 0, Global_NComps, 2, True)
        Global_SolidV_2 = ArrayReadIn(My.Resources.Components_SolidSolidTransitionProperties, "v(L-S)", 0, 0, Global_NComps, 2, True)
        Global_SolidHfus_2 = ArrayReadIn(My.Resources.Components_SolidSolidTransitionProperties, "Hfus", 0, 0, Global_NComps, 2, True)
        Global_TPT = ArrayReadIn(My.Resources.Components_SolidProperties, "Triple PT", 0, 0, Global_NComps, 2, True)
        Global_TPP = ArrayReadIn(My.Resources.Components_SolidProperties, "Triple PP", 0, 0, Global_NComps, 2, True)
    End Sub
    ''' <summary>
    ''' Works like Fill_ComponentPropertiesOnly, except Tc, Pc, w, MW and vc come from the
    ''' alternative critical-properties resource. Boiling points and both solid property sets still
    ''' come from the shared resources. Switching between the two methods therefore changes only
    ''' those five arrays.
    ''' </summary>
    Public Sub Fill_ComponentPropertiesOnly_HYSYS()
        Global_Tc = ArrayReadIn(My.Resources.Components_HYSYS_CriticalProperties, "Tc", 0, 0, Global_NComps, 2, True)
        Global_Pc = ArrayReadIn(My.Resources.Components_HYSYS_CriticalProperties, "Pc", 0, 0, Global_NComps, 2, True)
        Global_w = ArrayReadIn(My.Resources.Components_HYSYS_CriticalProperties, "w", 0, 0, Global_NComps, 2, True)
        Global_MWi = ArrayReadIn(My.Resources.Components_HYSYS_CriticalProperties, "MW", 0, 0, Global_NComps, 2, True)
        Global_vc = ArrayReadIn(My.Resources.Components_HYSYS_CriticalProperties, "vc", 0, 0, Global_NComps, 2, True)
        Global_Tboil = ArrayReadIn(My.Resources.Components_OtherProperties, "Tboil", 0, 0, Global_NComps, 2, True)
        Global_SolidCp = ArrayReadIn(My.Resources.Components_SolidProperties, "Cp(L-S)", 0, 0, Global_NComps, 2, True)
        Global_SolidTm = ArrayReadIn(My.Resources.Components_SolidProperties, "Tm", 0, 0, Global_NComps, 2, True)
        Global_SolidV = ArrayReadIn(My.Resources.Components_SolidProperties, "v(L-S)", 0, 0, Global_NComps, 2, True)
        Global_SolidHfus = ArrayReadIn(My.Resources.Components_SolidProperties, "Hfus", 0, 0, Global_NComps, 2, True)
        Global_SolidCp_2 = ArrayReadIn(My.Resources.Components_SolidSolidTransitionProperties, "Cp(L-S)", 0, 0, Global_NComps, 2, True)
        Global_SolidTm_2 = ArrayReadIn(My.Resources.Components_SolidSolidTransitionProperties, "Tm", 0, 0, Global_NComps, 2, True)
        Global_SolidV_2 = ArrayReadIn(My.Resources.Components_SolidSolidTransitionProperties, "v(L-S)", 0, 0, Global_NComps, 2, True)
        Global_SolidHfus_2 = ArrayReadIn(My.Resources.Components_SolidSolidTransitionProperties, "Hfus", 0, 0, Global_NComps, 2, True)
        Global_TPT = ArrayReadIn(My.Resources.Components_SolidProperties, "Triple PT", 0, 0, Global_NComps, 2, True)
        Global_TPP = ArrayReadIn(My.Resources.Components_SolidProperties, "Triple PP", 0, 0, Global_NComps, 2, True)
    End Sub
    ''' <summary>
    ''' Must run before FillGlobalFormArrays. It sets Global_NComps and the lengths of the
    ''' model-name arrays and DataSets_BIPs, which FillGlobalFormArrays passes to ArrayReadIn as
    ''' read counts. Every ReDim here drops earlier contents.
    ''' </summary>
    Public Sub DimensionaliseFormArrays()
        'Change array dimensions if all components are selected
        Dim arraysplit As Char() = New Char() {ChrW(13), ChrW(10)}
        ' The text is split on both CR and LF with empty entries removed, so CRLF endings and
        ' blank lines are not counted as rows. For example, 12 non-empty lines give Global_NComps
        ' = 9, which means ten components at indices 0 to 9.
        Global_NComps = My.Resources.Components_Name.Split(arraysplit, System.StringSplitOptions.RemoveEmptyEntries).GetLength(0) - 3 'Count where number of rows -3 because 1) array starts at 0 and 2 dimensions of intended array start from 1
        ReDim Global_CompName(Global_NComps) 'Reduced states reference
        ReDim Global_CompName(Global_NComps) 'name of component - to link components to reduced states
        ReDim Global_CompFormula(Global_NComps) 'formula of component
        ReDim Global_TrendName(Global_NComps) 'TREND name of component
        ' The custom BIP matrices are square, sized (Global_NComps + 1) by (Global_NComps + 1).
        ' FillGlobalFormArrays later seeds them from the database tables.
        ReDim CustomVLEBIP(Global_NComps, Global_NComps), CustomVLEBIP_Cij(Global_NComps, Global_NComps)
        ReDim CustomSLEBIP(Global_NComps, Global_NComps), CustomSLEBIP_Cij(Global_NComps, Global_NComps)
        ReDim Global_Tc(Global_NComps), Global_Pc(Global_NComps), Global_w(Global_NComps), Global_MWi(Global_NComps), Global_vc(Global_NComps), Global_Tboil(Global_NComps)
        ReDim Global_SolidCp(Global_NComps), Global_SolidTm(Global_NComps), Global_SolidV(Global_NComps), Global_SolidHfus(Global_NComps)
        ReDim Global_SolidCp_2(Global_NComps), Global_SolidTm_2(Global_NComps), Global_SolidV_2(Global_NComps), Global_SolidHfus_2(Global_NComps)
        ReDim Global_SolDens(Global_NComps, 4)
        'Configure model sets
        If CompositionDependentMixingRules = False Then Models_MixingRules = {EquationsOfState.MixingRuleModels(0)}
        ' These sizes give one name each for solid heat capacity, thermal conductivity and
        ' viscosity, and three names for hydrates. FillGlobalFormArrays uses Length - 1 of each
        ' array as its read count.
        ReDim Models_SolidHeatCapacity(0), Models_ThermalConductivity(0), Models_Viscosity(0), Models_Hydrates(2)
        ' DataSets_BIPs gets five entries because the default SLE selection reads index 3 or 4.
        ' The six Antoine columns match the copy loops used per component.
        ReDim DataSets_BIPs(4), Global_AntoineCoeff(Global_NComps, 5)
    End Sub

    ''' <summary>
    ''' Loads the full component database from embedded resources into the Global_ arrays. Order
    ''' inside matters: the custom-BIP copy needs the BIP tables loaded first, and the molar-mass
    ''' lookup at the end needs both names and Global_MWi.
    ''' </summary>
    Public Sub FillGlobalFormArrays()
        'Components and their full list of properties
        Global_CompName = ArrayReadIn(My.Resources.Components_Name, "Name", 0, 0, Global_NComps, 2, False)
        Global_CompFormula = ArrayReadIn(My.Resources.Components_Name, "Formula", 0, 0, Global_NComps, 2, False)
        Global_TrendName = ArrayReadIn(My.Resources.Components_Trend, "Trend", 0, 0, Global_NComps, 2, False)
        Global_Tc = ArrayReadIn(My.Resources.Components_CriticalProperties, "Tc", 0, 0, Global_NComps, 2, True)
        Global_Pc = ArrayReadIn(My.Resources.Components_CriticalProperties, "Pc", 0, 0, Global_NComps, 2, True)
        Global_w = ArrayReadIn(My.Resources.Components_CriticalProperties, "w", 0, 0, Global_NComps, 2, True)
        Global_MWi = ArrayReadIn(My.Resources.Components_CriticalProperties, "MW", 0, 0, Global_NComps, 2, True)
        Global_vc = ArrayReadIn(My.Resources.Components_CriticalProperties, "vc", 0, 0, Global_NComps, 2, True)
        Global_Tboil = ArrayReadIn(My.Resources.Components_OtherProperties, "Tboil", 0, 0, Global_NComps, 2, True)
        ' The BIP matrices are indexed by (database row, database row). The copy loop below reads
        ' every pair up to Global_NComps in both dimensions, so these tables must cover the whole
        ' component list.
        Global_BIP_kij_VLE = ArrayReadIn(My.Resources.ThermoFAST_BIPs_VLE, "", Global_NComps, 1, Global_NComps, 3, True)
        Global_BIP_kij_SLE = ArrayReadIn(My.Resources.ThermoFAST_BIPs_SLE, "", Global_NComps, 1, Global_NComps, 3, True)
        Global_BIP_Cij_VLE = ArrayReadIn(My.Resources.BIP_CD_Cij, "BIP", Global_NComps, 1, Global_NComps, 1, True)
        Global_BIP_Cij_SLE = ArrayReadIn(My.Resources.BIP_CD_Cij, "BIP", Global_NComps, 1, Global_NComps, 1, True)
        ' Copies the database values into the custom BIP matrices element by element. Later edits
        ' to the Custom arrays therefore leave the Global_BIP tables unchanged.
        For i As Integer = 0 To Global_NComps
            For j As Integer = 0 To Global_NComps
                CustomVLEBIP(i, j) = Global_BIP_kij_VLE(i, j)
                CustomVLEBIP_Cij(i, j) = Global_BIP_Cij_VLE(i, j)
                CustomSLEBIP(i, j) = Global_BIP_kij_SLE(i, j)
                CustomSLEBIP_Cij(i, j) = Global_BIP_Cij_SLE(i, j)
            Next j
        Next i
        Global_SolDens = ArrayReadIn(My.Resources.Components_SolidDensity_DIPPR100, "Solid Density", 4, 1, Global_NComps, 1, True)
        'Solid transition data
        Global_AntoineCoeff = ArrayReadIn(My.Resources.Components_AntoineCoefficients, "Antoine", 5, 1, Global_NComps, 1, True)
        Global_SolidCp = ArrayReadIn(My.Resources.Components_SolidProperties, "Cp(L-S)", 0, 0, Global_NComps, 2, True)
        Global_SolidTm = ArrayReadIn(My.Resources.Components_SolidProperties, "Tm", 0, 0, Global_NComps, 2, True)
        Global_SolidV = ArrayReadIn(My.Resources.Components_SolidProperties, "v(L-S)", 0, 0, Global_NComps, 2, True)
        Global_SolidHfus = ArrayReadIn(My.Resources.Components_SolidProperties, "Hfus", 0, 0, Global_NComps, 2, True)
        Global_SolidCp_2 = ArrayReadIn(My.Resources.Components_SolidSolidTransitionProperties, "Cp(L-S)", 0, 0, Global_NComps, 2, True)
        Global_SolidTm_2 = ArrayReadIn(My.Resources.Components_SolidSolidTransitionProperties, "Tm", 0, 0, Global_NComps, 2, True)
        Global_SolidV_2 = ArrayReadIn(My.Resources.Components_SolidSolidTransitionProperties, "v(L-S)", 0, 0, Global_NComps, 2, True)
        Global_SolidHfus_2 = ArrayReadIn(My.Resources.Components_SolidSolidTransitionProperties, "Hfus", 0, 0, Global_NComps, 2, True)
        Global_TPT = ArrayReadIn(My.Resources.Components_SolidProperties, "Triple PT", 0, 0, Global_NComps, 2, True)
        Global_TPP = ArrayReadIn(My.Resources.Components_SolidProperties, "Triple PP", 0, 0, Global_NComps, 2, True)
        'Model names and data
        Models_SolidHeatCapacity = ArrayReadIn(My.Resources.UserInterface_Models, "Solid Heat Capacity", 0, 0, Models_SolidHeatCapacity.Length - 1, 1, False)
        Models_ThermalConductivity = ArrayReadIn(My.Resources.UserInterface_Models, "Thermal Conductivity", 0, 0, Models_ThermalConductivity.Length - 1, 1, False)
        Models_Viscosity = ArrayReadIn(My.Resources.UserInterface_Models, "Viscosity", 0, 0, Models_Viscosity.Length - 1, 1, False)
        Models_Hydrates = ArrayReadIn(My.Resources.UserInterface_Models, "Hydrates", 0, 0, Models_Hydrates.Length - 1, 1, False)
        DataSets_BIPs = ArrayReadIn(My.Resources.UserInterface_BIPDataSets, "BIP Data Sets", 0, 0, DataSets_BIPs.Length - 1, 1, False)
        ' The default VLE data set is always the first entry in DataSets_BIPs.
        SelectedDataSet_BIPs_VLE = DataSets_BIPs(0)
        If ReleaseType = "RENTADOR" Then
            SelectedDataSet_BIPs_SLE = DataSets_BIPs(4)
        Else
            SelectedDataSet_BIPs_SLE = DataSets_BIPs(3)
        End If
        'Peng-Robinson-Stryjek-Vera kappa1 parameters
        Global_NoCarbonAtoms = ArrayReadIn(My.Resources.Components_OtherProperties, "Carbon Atoms", 0, 0, -1, 2, True)
        Global_PRSV_Kappa1 = ArrayReadIn(My.Resources.Components_EquationOfStateParameters, "PRSV_Kappa1", 0, 0, -1, 2, True)
        'Ideal gas (standard) properties
        Global_IdealCpConstant = ArrayReadIn(My.Resources.Components_IdealProperties, "Cp / R (a0)", 3, -2, -1, 2, True) 'Divide by (gas constant) to capture as dimensionless (i.e. relative to gas constant)
        Global_IdealGibbsConstant = ArrayReadIn(My.Resources.Components_IdealProperties, "gioO", 0, 0, -1, 2, True)
        Global_IdealEnthalpyConstant = ArrayReadIn(My.Resources.Components_IdealProperties, "hioO", 0, 0, -1, 2, True)
        ' RedimActiveComponentArrays matches active component names against this list to choose
        ' the row for every ideal-gas array loaded below.
        Global_IdealComponentNames = ArrayReadIn(My.Resources.Components_IdealProperties, "Name", 0, 0, -1, 2, False)
        'Ideal gas partial molar properties
        Global_IdealEnthalpyConstant_Partial = ArrayReadIn(My.Resources.Components_IdealProperties, "hio*", 0, 0, -1, 2, True)
        Global_IdealGibbsConstant_Partial = ArrayReadIn(My.Resources.Components_IdealProperties, "gio*", 0, 0, -1, 2, True)
        'Ideal gas properties for volume expansivity calculations
        Global_IdealEnthalpyConstant_c = ArrayReadIn(My.Resources.Components_IdealProperties, "c1", 1, -2, -1, 2, True)
        Global_IdealVolumeConstant_v = ArrayReadIn(My.Resources.Components_IdealProperties, "v1", 3, -2, -1, 2, True)
        'Born coefficient properties
        Global_BornCoefficient_w = ArrayReadIn(My.Resources.Components_IdealProperties, "w", 0, 0, -1, 2, True)
        ' When this is False, the hydrate tables keep their declared placeholder shapes.
        ' RedimActiveComponentArrays still sizes its hydrate arrays from GetLength(1) of these
        ' tables: 2 columns from the (1,1) arrays and 3 from Global_Hyd_k(1,2), all left at zero.
        If Hydrates_Available = True Then
            'Hydrate 'global' variables
            Hyd_gw0B = ArrayReadIn(My.Resources.Models_HydrateGeneralStructures, "gw0B (General)", 0, 0, -1, 2, True)
            Hyd_hw0B = ArrayReadIn(My.Resources.Models_HydrateGeneralStructures, "hw0B (General)", 0, 0, -1, 2, True)
            Hyd_a = ArrayReadIn(My.Resources.Models_HydrateGeneralStructures, "a (Standard)", 0, 0, -1, 2, True)
            Hyd_b = ArrayReadIn(My.Resources.Models_HydrateGeneralStructures, "b (Standard)", 0, 0, -1, 2, True)
            Hyd_a0st = ArrayReadIn(My.Resources.Models_HydrateGeneralStructures, "a0* (Standard Lattice Parameter)", 0, 0, -1, 2, True)
            Hyd_AlphaV = ArrayReadIn(My.Resources.Models_HydrateGeneralStructures, "a1 (Volumetric Thermal Expansion)", 2, -2, -1, 2, True)
            Hyd_AlphaL = ArrayReadIn(My.Resources.Models_HydrateGeneralStructures, "a1 (Linear Thermal Expansion)", 2, -2, -1, 2, True)
            Hyd_Nw = ArrayReadIn(My.Resources.Models_HydrateGeneralStructures, "Number of Water Molecules", 0, 0, -1, 2, True)
            Hyd_Nm = ArrayReadIn(My.Resources.Models_HydrateSpecificStructures, "Cavities/Cell", 0, 0, -1, 2, True)
            Hyd_R_all = ArrayReadIn(My.Resources.Models_HydrateSpecificStructures, "Cavity Radius", 0, 0, -1, 2, True)
            Hyd_Type_All = ArrayReadIn(My.Resources.Models_HydrateSpecificStructures, "Description", 0, 0, -1, 2, False)
            Hyd_Eta = ArrayReadIn(My.Resources.Models_HydrateSpecificStructures, "Water Moles/Cavity", 0, 0, -1, 2, True)
            ' Splits the seven cavity descriptions by position. Entries 0 and 1 go to sI, entries
            ' 2 and 3 to sII, and entries 4 to 6 to sH. The i <> 2 guards stop writing past the
            ' two-entry sI and sII arrays.
            ReDim Hyd_sI_Type(1), Hyd_sII_Type(1), Hyd_sH_Type(2)
            For i As Integer = 0 To 2
                If i <> 2 Then Hyd_sI_Type(i) = Hyd_Type_All(i)
                If i <> 2 Then Hyd_sII_Type(i) = Hyd_Type_All(i + 2)
                Hyd_sH_Type(i) = Hyd_Type_All(i + 4)
            Next
            r_shell_sI_small = ArrayReadIn(My.Resources.Models_HydrateIndividualShells, "SI Small (Radius)", 0, 0, -1, 2, True)
            r_shell_sI_large = ArrayReadIn(My.Resources.Models_HydrateIndividualShells, "SI Large (Radius)", 0, 0, -1, 2, True)
            r_shell_sII_small = ArrayReadIn(My.Resources.Models_HydrateIndividualShells, "SII Small (Radius)", 0, 0, -1, 2, True)
            r_shell_sII_large = ArrayReadIn(My.Resources.Models_HydrateIndividualShells, "SII Large (Radius)", 0, 0, -1, 2, True)
            r_shell_sH_small = ArrayReadIn(My.Resources.Models_HydrateIndividualShells, "SH Small (Radius)", 0, 0, -1, 2, True)
            r_shell_sH_medium = ArrayReadIn(My.Resources.Models_HydrateIndividualShells, "SH Medium (Radius)", 0, 0, -1, 2, True)
            r_shell_sH_large = ArrayReadIn(My.Resources.Models_HydrateIndividualShells, "SH Large (Radius)", 0, 0, -1, 2, True)
            z_shell_sI_small = ArrayReadIn(My.Resources.Models_HydrateIndividualShells, "SI Small (No. Water)", 0, 0, -1, 2, True)
            z_shell_sI_large = ArrayReadIn(My.Resources.Models_HydrateIndividualShells, "SI Large (No. Water)", 0, 0, -1, 2, True)
            z_shell_sII_small = ArrayReadIn(My.Resources.Models_HydrateIndividualShells, "SII Small (No. Water)", 0, 0, -1, 2, True)
            z_shell_sII_large = ArrayReadIn(My.Resources.Models_HydrateIndividualShells, "SII Large (No. Water)", 0, 0, -1, 2, True)
            z_shell_sH_small = ArrayReadIn(My.Resources.Models_HydrateIndividualShells, "SH Small (No. Water)", 0, 0, -1, 2, True)
            z_shell_sH_medium = ArrayReadIn(My.Resources.Models_HydrateIndividualShells, "SH Medium (No. Water)", 0, 0, -1, 2, True)
            z_shell_sH_large = ArrayReadIn(My.Resources.Models_HydrateIndividualShells, "SH Large (No. Water)", 0, 0, -1, 2, True)
            ' RedimActiveComponentArrays searches this name list to decide which active components
            ' are hydrate guests, and at which row their parameters sit.
            Global_Hyd_CompName = ArrayReadIn(My.Resources.Components_HydrateProperties, "Name", 0, 0, -1, 2, False)
            Global_Hyd_D = ArrayReadIn(My.Resources.Components_HydrateProperties, "Diameter", 0, 0, -1, 2, True)
            Global_Hyd_dr = ArrayReadIn(My.Resources.Components_HydrateProperties, "SI Small (Repulsive Constant)", 6, -2, -1, 2, True)
            Global_Hyd_k = ArrayReadIn(My.Resources.Components_HydrateProperties, "SI (Regressed Linear Compressibility)", 2, -2, -1, 2, True)
            Global_Hyd_a_KP = ArrayReadIn(My.Resources.Components_HydrateProperties, "a (Kihara)", 0, 0, -1, 2, True)
            Global_Hyd_o_KP = ArrayReadIn(My.Resources.Components_HydrateProperties, "Theta (Kihara)", 0, 0, -1, 2, True)
            Global_Hyd_e_KP = ArrayReadIn(My.Resources.Components_HydrateProperties, "Epsilon/k (Kihara)", 0, 0, -1, 2, True)
            ' The column counts of these three tables set the second dimension of sI_a, sII_a and
            ' K_Sloan for each active component.
            Global_sI_a = ArrayReadIn(My.Resources.Components_HydrateEquilibriumParameters, "sI a1", 12, -2, -1, 2, True)
            Global_sII_a = ArrayReadIn(My.Resources.Components_HydrateEquilibriumParameters, "sII a1", 18, -2, -1, 2, True)
            Global_K_Sloan = ArrayReadIn(My.Resources.Components_HydrateEquilibriumParameters, "Sloan A", 17, -2, -1, 2, True)
        End If
        'MW Lookup (must be repeated for subsets when working with all components
        For i As Integer = 0 To Global_NComps
            ' Dictionary.Add throws ArgumentException on a duplicate key. A repeated name in
            ' Components_Name, or a second call to this method, therefore fails here.
            Global_MWi_Lookup.Add(Global_CompName(i), Global_MWi(i))
        Next i
    End Sub
    ''' <summary>
    ''' Looks for TargetFile in the folder of this assembly, found by converting its CodeBase URI to
    ''' a local path, not in the current working directory. Returns False when the file is not
    ''' there.
    ''' </summary>
    Public Function FileExists(TargetFile As String) As Boolean
        Return System.IO.File.Exists(IO.Path.GetDirectoryName(New System.Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath) & "\" & TargetFile)
    End Function
    Public Sub CheckDLLs()
        'Check if ThermoFAST DLL exists - if so, set TREND and add CSV DB dependency. If not, avoid any dependency on DLL.
        ThermoFASTDLLExists = FileExists("ThermoFAST32.dll")
        TrendExists = FileExists("Trend.dll")
        ' If neither file is found, Models_EOS keeps the list it was given at field
        ' initialisation.
        If ThermoFASTDLLExists Or TrendExists Then
            EquationsOfState.UpdateEOSModelSet()
            Models_EOS = EquationsOfState.EquationOfStateModels
        End If
    End Sub
    ''' <summary>
    ''' This is the module's shared constructor. It runs once, after the field initialisers and
    ''' before the first use of any module member. CheckDLLs runs first so the model list is
    ''' refreshed, and DimensionaliseFormArrays sets the sizes that FillGlobalFormArrays reads with.
    ''' </summary>
    Sub New()
        CheckDLLs()
        DimensionaliseFormArrays()
        FillGlobalFormArrays()
        PhaseTransitions.InitializePhaseTransitions()
    End Sub
    ''' <summary>
    ''' Add functionalilty for dictionaries to be set with default values, and therefore never throw errors when a key is missing.
    ''' </summary>
    Public Class DefaultDictionary(Of TKey, TValue)
        Inherits Dictionary(Of TKey, TValue)
        ''' <summary>
        ''' Returns defaultValue when the key is absent, otherwise the stored value, using two
        ''' lookups. The key is passed ByRef but never changed. A null key makes ContainsKey throw
        ''' ArgumentNullException.
        ''' </summary>
        Public Function GetValueWithDefault(ByRef Key As TKey, ByVal defaultValue As TValue) As TValue
            If Not Me.ContainsKey(Key) Then
                Return defaultValue
            End If
            Return MyBase.Item(Key)
        End Function
        ''' <summary>
        ''' Returns one value per key in the same order, so the result has the same length as Keys.
        ''' Missing keys get defaultValue, and duplicate keys give duplicate values.
        ''' </summary>
        Public Function GetValuesWithDefault(ByRef Keys As TKey(), ByVal defaultValue As TValue) As TValue()
            Return Keys.Select(Function(x) GetValueWithDefault(x, defaultValue)).ToArray()
        End Function
    End Class
    ''' <summary>
    ''' Holds a message to show through a message-box style call: its text, button/icon style and
    ''' title.
    ''' </summary>
    Public Class CalculationOutputMessage
        Public Text, Title As Object
        Public Style As MsgBoxStyle
        ''' <summary>
        ''' Style defaults to OkOnly and the title to Nothing when they are not given.
        ''' </summary>
        Public Sub New(ByVal _text As Object, Optional ByVal _style As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal _title As Object = Nothing)
            Text = _text
            Style = _style
            Me.Title = _title
        End Sub
    End Class
    ''' <summary>
    ''' Per-calculation workspace. It holds copies of database rows for the active components only,
    ''' indexed 0 to NComps in CompName order, plus the composition, model choices, tuning data and
    ''' error flags that one calculation run uses.
    ''' </summary>
    Public Class CalculationParameters
        'Error control variables
        Public SolidsFoundinPhaseCalculations As Boolean, SolidsinMixtureNumber() As Boolean, WarnMeOfSolidsinPhases As Boolean, WarnMeOfNonSolidPhases As Boolean
        Public OutputMessage As CalculationOutputMessage
        Public ShowedHydrateFormationTurnedOffWarning As Boolean
        Public TrendErrorMessageSet As Boolean = False
        Public TrendErrorMessageText As String, TrendErrorMessageTitle As String
        Public DeveloperCheckSet As Boolean = False, DeveloperCheckMessage As String
        'Main calculation control variables
        Public FindSLEOnlyAboveBubblePointPressure As Boolean = True
        Public StartingPointsFailed As Boolean
        Public BIP_Calculations As EquationsOfState.BIPType
        Public SaveList_CompName() As String
        Public IceCanForm As Boolean
        'HYSYS volume translation data
        Public NoCarbonAtoms() As Double, PRSV_Kappa1() As Double
        Public Solubility_Solute As String
        'Thermodynamic properties from HYSYS (re-calculator)
        Public HaveThermodynamicProperties As Boolean = False
        Public ThermodynamicProperties(,) As Double
        'Active components
        Public NComps As Integer
        ''' <summary>
        ''' CompName is the active list, which PopulateActiveComponentArrays_SpecificComposition can
        ''' shorten to non-zero components. Listed_CompName and Listed_NComps keep the full list
        ''' given to SetComponents.
        ''' </summary>
        Public CompName(1), CompFormula(1), CompName_Trend(1) As String, KillComp_Trend(1) As Boolean, Listed_CompName(1) As String, Listed_NComps As Integer
        ''' <summary>
        ''' These arrays are indexed by active position iComp, not by database row.
        ''' RedimActiveComponentArrays fills them through a name lookup.
        ''' </summary>
        Public Tc(1) As Double, Pc(1) As Double, w(1) As Double, MWi(1) As Double, vc(1) As Double, Zc(1) As Double, SolDens(0, 0) As Double, Tboil(1) As Double
        Public BIP_kij_VLE(1, 1) As Double, BIP_kij_SLE(1, 1) As Double, BIP_Cij_VLE(1, 1) As Double, BIP_Cij_SLE(1, 1) As Double
        Public SolidCp(1) As Double, SolidTm(1) As Double, SolidV(1) As Double, SolidHfus(1) As Double
        Public SolidCp_2(1) As Double, SolidTm_2(1) As Double, SolidV_2(1) As Double, SolidHfus_2(1) As Double, SolidSolidTransitionFactor(1) As Integer
        Public TPT(1) As Double, TPP(1) As Double 'Triple point temperature and pressure (solid-liquid-vapour phase split), Antoine Coefficients for solid vapour pressure calculations
        Public SolidCanForm(1) As Boolean
        Public AntoineCoeff(1, 1) As Double 'Antoine Coefficients for solid vapour pressure calculations
        Public WaterPresent As Boolean = False
        'Flow calculation variables
        Public FindLastPoint_PE As Boolean = False
        Public FlashType As String
        Public SolidBubblePointCalculation As Boolean = False
        Public Temperature(1) As Double, Pressure(1) As Double, SolidSearch_Solute As String
        ''' <summary>
        ''' The first index is the mixture or flash point, the second the active component.
        ''' SetMixtureComposition sizes all three arrays to (0, NComps).
        ''' </summary>
        Public OverallComposition(1, 1) As Double, Flash_OverallComposition(1, 1) As Double, Solid_OverallComposition(1, 1) As Double 'MIXTURE COMPOSITION ARRAY(NMIXTURES, NCOMPS)
        Public OverallCompositionTotal(1) As Double 'OVERALL "TOTAL" MOLE INTEGER OF THE MIXTURE(NMIXTURE)
        Public FlashConditionExists(1) As Boolean, SolidConditionExists(1) As Boolean, HydrateConditionExists(1) As Boolean, WaterPresentFluid(1) As Boolean 'States whether input condition exists
        Public SolubilityKill As Boolean
        Public NFlash As Integer
        'Calculation model variables
        Public AutomaticModelSelection As Boolean = True
        Public SelectedModel_EOS As EquationsOfState.EquationOfStateModel, SelectedModel_MixingRule As EquationsOfState.MixingRuleModel, SelectedModel_SolidEquilibrium As SolidCalculations.SolidEquilibriumModel, SelectedModel_SolidDensity As SolidCalculations.SolidDensityModel
        Public SelectedModel_Hydrates As String
        Public SelectedAlgorithm_VLE As EquationsOfState.VLEAlgorithm 'Standard VLE Flash vs Hydrates VLEA vs Hydrates VLLE Flash
        'Tuning variables
        Public Solid_GlobalOutput_3D(0, 0, 0) As String 'An array to store solid properties from results (indexed by: Row, Column, Solute)
        Public SolidConcentration_GlobalOutput_3D(0, 0, 0) As String 'An array to store solute concentration in the solid phase from results (indexed by: Row, Column, Solute)
        Public Tuning_DefaultBIP As Double, Tuning_Tolerance As Double, Tuning_ObjFunc_Type As String, Tuning_MaxIterations As Double
        Public Tuning_T_Solid() As Double, Tuning_P_Solid() As Double, Tuning_z_Solid(,) As Double, Tuning_WM_Solid() As Double, N_Tuning_Solid As Single, Tuned_iData_Solid As Single
        Public Tuning_T_Bubble() As Double, Tuning_P_Bubble() As Double, Tuning_z_Bubble(,) As Double, Tuning_WM_Bubble() As Double, N_Tuning_Bubble As Single, Tuned_iData_Bubble As Single
        Public Tuning_T_VLE() As Double, Tuning_P_VLE() As Double, Tuning_z_VLE(,) As Double, Tuning_x_VLE(,) As Double, Tuning_y_VLE(,) As Double, Tuning_WM_VLE() As Double, N_Tuning_VLE As Single, Tuned_iData_VLE As Single, Tuning_ObjFunc_VLE As String
        Public Tuning_Output_Solids_3D(,,) As String, Tuning_Output_Bubble_3D(,,) As String, Tuning_Output_VLE_3D(,,) As String, Tuning_Iterations As Integer, Tuning_Summary_2D(,) As String, Tuned_kij() As Double, UpdateTuningOutputs As Boolean, Tuning_Update_Number As Integer, Tuning_ForcedUserToOutputs As Boolean
        Public iTuningType As Integer, TuningRegionsActive(2) As Boolean
        'Global solubility results (survey)
        Public Eutectic_P As Double, Solubility_Finished As Boolean
        'Calcululation progress tracking
        Public SolubilityPoints_Completed As Integer, SolubilityPoints_Total As Integer, SolidPDPoints_Completed As Integer, SolidPDPoints_Total As Integer
        'CalculationError Tracking
        Public Kill As Boolean = False, ExceptionRaised As Boolean = False, ExceptionType As String
        'VLLE Calculation Error Tracking
        Public Calculation As String, CalculationPointsComplete As Integer
        'Hydrate global variables
        Public HydrateOutputs(,) As String
        Public HydrateMolFractionOutputs(,,) As String
        Public HydratesFormed As Boolean
        Public HydGuest(1) As Boolean
        Public sI_a(1, 1) As Double, sII_a(1, 1) As Double, K_Sloan(1, 1) As Double
        ''' <summary>
        ''' Field initialisers run at object creation while NComps is still 0, so Hyd_k starts as
        ''' (0, 2). RedimActiveComponentArrays reshapes it later.
        ''' </summary>
        Public Hyd_CompName(1) As String, Hyd_D(1) As Double, Hyd_dr(1, 1) As Double, Hyd_k(NComps, 2) As Double
        Public Hyd_a_KP(1) As Double, Hyd_o_KP(1) As Double, Hyd_e_KP(1) As Double
        'Ideal behaviour constants
        Public IdealEnthalpyConstant(), IdealGibbsConstant() As Double, IdealCpConstant(0, 3) As Double 'Constants for ideal gas properties (J/(mol.K))
        Public IdealEnthalpyConstant_Partial() As Double, IdealGibbsConstant_Partial() As Double 'Constants for partial molar ideal gas properties (J/mol)
        Public IdealEnthalpyConstant_c(0, 3) As Double, IdealVolumeConstant_v(0, 3) As Double 'Constants for volume expansivity calculation (within Cp_ig)
        Public BornCoefficient_w() As Double
        ''' <summary>
        ''' The constructor reads CalculationData.Models_Hydrates(0) and Models_MixingRules(0).
        ''' Creating the first CalculationParameters therefore triggers the module constructor if it
        ''' has not run yet.
        ''' </summary>
        Public Sub New()
            InitializeSelectedModelParameters()
        End Sub
        Sub InitializeSelectedModelParameters()
            'Models
            SelectedModel_EOS = EquationsOfState.EOS_PengRobinson
            ' Models_Hydrates is only filled from resources by FillGlobalFormArrays, so this
            ' default depends on module construction having completed.
            SelectedModel_Hydrates = CalculationData.Models_Hydrates(0)
            SelectedModel_MixingRule = CalculationData.Models_MixingRules(0)
            SelectedModel_SolidEquilibrium = SolidCalculations.SE_PureSolidFugacity
            SelectedModel_SolidDensity = SolidCalculations.SD_PureSolidCorrelation
            SelectedAlgorithm_VLE = EquationsOfState.VLEAlgorithm.Standard
        End Sub
        ''' <summary>
        ''' Resets to the defaults first, so a model switched for an earlier component set does not
        ''' carry over. CompName must already hold the current components, because both overrides
        ''' test it by exact name match.
        ''' </summary>
        Sub SelectModels()
            'Initialise default settings
            InitializeSelectedModelParameters()
            'Custom control for replacement of REFPROP with in-built functionality (module: MixtureVLE_ThermoFASTDLL_VB, library: ThermoFAST_VB)
            If ThermoFASTDLLExists And (CompName.Contains("R32") Or CompName.Contains("Equilibrium Hydrogen") Or CompName.Contains("Ammonia")) Then
                SelectedModel_EOS = EquationsOfState.EOS_ThermoFASTCubicDLL
            Else
                SelectedModel_EOS = EquationsOfState.EOS_PengRobinson
            End If
            'Custom control for using Trusler solid CO2 correlation as opposed to pure solids fugacity
            If CompName.Contains("Carbon Dioxide") Then
                SelectedModel_SolidEquilibrium = SolidCalculations.SE_TruslerSolidCO2
                SelectedModel_SolidDensity = SolidCalculations.SD_TruslerSolidCO2
            End If
        End Sub
        ''' <summary>
        ''' Writes one active component's properties only when iComp is in 0 to NComps; otherwise it
        ''' does nothing. AntoineCoeff must have at least six entries, and only the first six are
        ''' used. Zc, the transition set and BIPs are not touched.
        ''' </summary>
        Sub SetComponentProperties(ByVal iComp As Integer, ByVal Tc As Double, ByVal Pc As Double, ByVal vc As Double, ByVal w As Double, ByVal MWi As Double, ByVal Tboil As Double, ByVal SolidCp As Double, ByVal SolidHfus As Double, ByVal SolidTm As Double, ByVal SolidV As Double, ByVal TPT As Double, ByVal TPP As Double, ByRef AntoineCoeff() As Double)
            If 0 <= iComp And iComp <= NComps Then
                Me.Tc(iComp) = Tc : Me.Pc(iComp) = Pc : Me.vc(iComp) = vc : Me.w(iComp) = w : Me.MWi(iComp) = MWi
                Me.Tboil(iComp) = Tboil
                Me.SolidCp(iComp) = SolidCp : Me.SolidHfus(iComp) = SolidHfus
                Me.SolidTm(iComp) = SolidTm : Me.SolidV(iComp) = SolidV
                Me.TPT(iComp) = TPT : Me.TPP(iComp) = TPP
                For i As Integer = 0 To 5 : Me.AntoineCoeff(iComp, i) = AntoineCoeff(i) : Next i
            End If
        End Sub
        Sub SetBips(i As Integer, j As Integer, bipVle As Double, bipSfe As Double)
            ' In a single-line If, both colon-separated assignments belong to the Then part, so
            ' both are guarded. Only the (i, j) entry is set, not (j, i), and bipSfe goes into the
            ' SLE matrix.
            If 0 <= i And i <= NComps And 0 <= j And j <= NComps Then BIP_kij_VLE(i, j) = bipVle : BIP_kij_SLE(i, j) = bipSfe
        End Sub
        ''' <summary>
        ''' Resizes every active-component array to NComps without Preserve, which zeroes them, then
        ''' fills them from the Global_ tables by name. CompName and NComps must already agree.
        ''' SetMixtureComposition and PopulateActiveComponentArrays_SpecificComposition both call
        ''' this last.
        ''' </summary>
        Sub RedimActiveComponentArrays()
            'All component properties
            ReDim Tc(NComps), Pc(NComps), w(NComps), MWi(NComps), Tboil(NComps), AntoineCoeff(NComps, 5), vc(NComps), Zc(NComps), SolDens(NComps, 4)
            ReDim SolidCp(NComps), SolidTm(NComps), SolidV(NComps), SolidHfus(NComps)
            ReDim SolidCp_2(NComps), SolidTm_2(NComps), SolidV_2(NComps), SolidHfus_2(NComps)
            ReDim SolidSolidTransitionFactor(NComps)
            ReDim TPT(NComps), TPP(NComps)
            ReDim SolidCanForm(NComps)
            'BIPs
            ReDim BIP_kij_VLE(NComps, NComps), BIP_kij_SLE(NComps, NComps), BIP_Cij_VLE(NComps, NComps), BIP_Cij_SLE(NComps, NComps)
            'Hydrates
            ReDim Hyd_CompName(NComps), Hyd_D(NComps), Hyd_a_KP(NComps), Hyd_o_KP(NComps), Hyd_e_KP(NComps)
            ' The second dimension follows the database column counts, so the copy loops below can
            ' use GetLength(1) - 1 of the Global_ tables as their bound.
            ReDim Hyd_dr(NComps, Global_Hyd_dr.GetLength(1) - 1), Hyd_k(NComps, Global_Hyd_k.GetLength(1) - 1)
            ReDim sI_a(NComps, Global_sI_a.GetLength(1) - 1), sII_a(NComps, Global_sII_a.GetLength(1) - 1), K_Sloan(NComps, Global_K_Sloan.GetLength(1) - 1)
            ReDim HydGuest(NComps)
            'HYSYS volume translation data
            ReDim NoCarbonAtoms(NComps), PRSV_Kappa1(NComps)
            'Ideal constants
            ReDim IdealCpConstant(NComps, 3) : ReDim IdealGibbsConstant(NComps) : ReDim IdealEnthalpyConstant(NComps)
            ReDim IdealEnthalpyConstant_Partial(NComps) : ReDim IdealGibbsConstant_Partial(NComps)
            ' The c array has two columns, matching the 0 to 1 copy loop, while the v array keeps
            ' four.
            ReDim IdealEnthalpyConstant_c(NComps, 1) : ReDim IdealVolumeConstant_v(NComps, 3)
            ReDim BornCoefficient_w(NComps)
            'Copy component critical properties
            Dim iGlobal As Integer, iGlobalBips As Integer, iGlobalHyd As Integer, iIdeal As Integer
            For iComp As Integer = 0 To NComps
                'Set each CENTRAL database array to zero, so we can detect when an array is not found...
                iGlobal = -1
                For j As Integer = 0 To Global_NComps
                    If CompName(iComp) = Global_CompName(j) Then iGlobal = j : Exit For
                Next j
                If iGlobal >= 0 Then
                    Tc(iComp) = Global_Tc(iGlobal) : Pc(iComp) = Global_Pc(iGlobal) : w(iComp) = Global_w(iGlobal) : MWi(iComp) = Global_MWi(iGlobal)
                    Tboil(iComp) = Global_Tboil(iGlobal) : vc(iComp) = Global_vc(iGlobal)
                    ' Zc is computed from the values just copied. A zero Tc in the database gives
                    ' Infinity or NaN here, because Double division does not throw.
                    Zc(iComp) = Pc(iComp) * vc(iComp) / (PhysicalUnits.GasConstant.Value * Tc(iComp))
                    'Solid properties
                    SolidCp(iComp) = Global_SolidCp(iGlobal) : SolidHfus(iComp) = Global_SolidHfus(iGlobal) : SolidTm(iComp) = Global_SolidTm(iGlobal) : SolidV(iComp) = Global_SolidV(iGlobal)
                    SolidCp_2(iComp) = Global_SolidCp_2(iGlobal) : SolidHfus_2(iComp) = Global_SolidHfus_2(iGlobal) : SolidTm_2(iComp) = Global_SolidTm_2(iGlobal) : SolidV_2(iComp) = Global_SolidV_2(iGlobal)
                    TPT(iComp) = Global_TPT(iGlobal) : TPP(iComp) = Global_TPP(iGlobal)
                    NoCarbonAtoms(iComp) = Global_NoCarbonAtoms(iGlobal) : PRSV_Kappa1(iComp) = Global_PRSV_Kappa1(iGlobal)
                    ' This first pass takes Cp coefficients from row iGlobal of the ideal Cp
                    ' table. The ideal-properties step below overwrites them from the row found by
                    ' name when the component appears in Global_IdealComponentNames.
                    For iConstant_Cp_ig As Integer = 0 To 3 : IdealCpConstant(iComp, iConstant_Cp_ig) = Global_IdealCpConstant(iGlobal, iConstant_Cp_ig) * PhysicalUnits.GasConstant.Value : Next iConstant_Cp_ig  'Cp_ig constants
                    'Solids can form if any solids at the triple point can form. Boolean only has an effect if we are studying water
                    If CompName(iComp) = "Water" And NComps > 0 Then
                        SolidCanForm(iComp) = IceCanForm
                    Else
                        SolidCanForm(iComp) = True
                    End If
                    For j As Integer = 0 To 5 : AntoineCoeff(iComp, j) = Global_AntoineCoeff(iGlobal, j) : Next j
                    'Solid density coefficients
                    For j As Integer = 0 To 4 : SolDens(iComp, j) = Global_SolDens(iGlobal, j) : Next j
                    'BIPs - CONSIDER ADDING OTHER SOURCES OF BIPs FREE FROM HYDRATES ASSUMPTIONS - NUMBER OF HYDRATES BIPS ASSUMES NCOMPS = HYD NCOMPS
                    For j As Integer = 0 To NComps
                        iGlobalBips = -1
                        For jGlobal As Integer = 0 To Global_NComps
                            If CompName(j) = Global_CompName(jGlobal) Then iGlobalBips = jGlobal : Exit For
                        Next jGlobal
                        If iGlobalBips >= 0 Then
                            BIP_kij_VLE(iComp, j) = Global_BIP_kij_VLE(iGlobal, iGlobalBips) : BIP_kij_SLE(iComp, j) = Global_BIP_kij_SLE(iGlobal, iGlobalBips)
                            BIP_Cij_VLE(iComp, j) = Global_BIP_Cij_VLE(iGlobal, iGlobalBips) : BIP_Cij_SLE(iComp, j) = Global_BIP_Cij_SLE(iGlobal, iGlobalBips)
                        End If
                    Next j
                    'HYDRATES - DETERMINE WHICH SPECIES ARE GUESTS
                    If Hydrates_Available Then
                        ' Guest status is set only when Hydrates_Available is True. Otherwise
                        ' HydGuest keeps the False that ReDim gave it.
                        If Global_Hyd_CompName.Contains(CompName(iComp)) = True Then HydGuest(iComp) = True Else HydGuest(iComp) = False
                        'HYDRATE PARAMETERS FROM TABLE
                        If HydGuest(iComp) Then
                            'CASE WHEN THERE IS A HYDRATE DATABASE SELECTION - SELECT WHICH GUEST HYDRATE DESIGNATION THIS IS
                            iGlobalHyd = 0
                            ' The loop always ends, because Contains has already confirmed the
                            ' name is in Global_Hyd_CompName. It stops at the first matching row.
                            Do While CompName(iComp) <> Global_Hyd_CompName(iGlobalHyd)
                                iGlobalHyd = iGlobalHyd + 1
                            Loop
                            'SET ALL HYDIGNOSTIC PARAMETERS FOR ALL COMPONENTS REGARDLESS IF IT IS A HYDRATE
                            If HydGuest(iComp) Then
                                Hyd_D(iComp) = Global_Hyd_D(iGlobalHyd)
                                'Kihara parameters
                                Hyd_a_KP(iComp) = Global_Hyd_a_KP(iGlobalHyd) : Hyd_o_KP(iComp) = Global_Hyd_o_KP(iGlobalHyd) : Hyd_e_KP(iComp) = Global_Hyd_e_KP(iGlobalHyd)
                                'SI small repulsive coefficients (for compressibility calculations)
                                For j As Integer = 0 To Global_Hyd_dr.GetLength(1) - 1 : Hyd_dr(iComp, j) = Global_Hyd_dr(iGlobalHyd, j) : Next j
                                'Regressed linear compressibility
                                For j As Integer = 0 To Global_Hyd_k.GetLength(1) - 1 : Hyd_k(iComp, j) = Global_Hyd_k(iGlobalHyd, j) : Next j
                                'Clapeyron parameters
                                For j As Integer = 0 To Global_sI_a.GetLength(1) - 1 : sI_a(iComp, j) = Global_sI_a(iGlobalHyd, j) : Next j
                                For j As Integer = 0 To Global_sII_a.GetLength(1) - 1 : sII_a(iComp, j) = Global_sII_a(iGlobalHyd, j) : Next j
                                For j As Integer = 0 To Global_K_Sloan.GetLength(1) - 1 : K_Sloan(iComp, j) = Global_K_Sloan(iGlobalHyd, j) : Next j
                            End If
                        End If
                    End If
                    'Ideal Component Properties
                    If Global_IdealComponentNames.Contains(CompName(iComp)) = True Then
                        ' Searches the separate ideal-gas name list. The loop ends because
                        ' Contains has confirmed a match, and iIdeal generally differs from
                        ' iGlobal.
                        iIdeal = 0 : Do While CompName(iComp) <> Global_IdealComponentNames(iIdeal) : iIdeal = iIdeal + 1 : Loop
                        IdealGibbsConstant(iComp) = Global_IdealGibbsConstant(iIdeal)
                        IdealEnthalpyConstant(iComp) = Global_IdealEnthalpyConstant(iIdeal)
                        For iConstant_Cp_ig As Integer = 0 To 3 : IdealCpConstant(iComp, iConstant_Cp_ig) = Global_IdealCpConstant(iIdeal, iConstant_Cp_ig) * PhysicalUnits.GasConstant.Value : Next iConstant_Cp_ig
                        IdealEnthalpyConstant_Partial(iComp) = Global_IdealEnthalpyConstant_Partial(iIdeal)
                        IdealGibbsConstant_Partial(iComp) = Global_IdealGibbsConstant_Partial(iIdeal)
                        BornCoefficient_w(iComp) = Global_BornCoefficient_w(iIdeal)
                        For iConstant_Cp_ig As Integer = 0 To 1 : IdealEnthalpyConstant_c(iComp, iConstant_Cp_ig) = Global_IdealEnthalpyConstant_c(iIdeal, iConstant_Cp_ig) : Next iConstant_Cp_ig
                        For iConstant_Cp_ig As Integer = 0 To 3 : IdealVolumeConstant_v(iComp, iConstant_Cp_ig) = Global_IdealVolumeConstant_v(iIdeal, iConstant_Cp_ig) : Next iConstant_Cp_ig
                    End If
                End If
            Next iComp
        End Sub
        ''' <summary>
        ''' NComps becomes the highest index: three names give 2, an empty array gives -1. With all
        ''' = False, only the active list changes and the listed full list stays as it was.
        ''' </summary>
        Sub SetComponents(components As String(), Optional all As Boolean = True)
            NComps = components.Length - 1
            CompName = components.Clone()
            If all Then Listed_NComps = NComps : Listed_CompName = components.Clone()
        End Sub
        ''' <summary>
        ''' compositions must have at least as many entries as components. The total is a plain sum
        ''' and is not normalised: {0.7, 0.2, 0.1} gives 1.0, while {2, 1} gives 3 and the raw
        ''' values 2 and 1 are stored.
        ''' </summary>
        Sub SetMixtureComposition(components As String(), compositions As Double())
            SetComponents(components)
            'Resize/reset component variables to indexing which includes zero compositions
            ReDim SaveList_CompName(NComps)
            For i As Integer = 0 To NComps : SaveList_CompName(i) = CompName(i) : Next i  'Components
            'PT Flash and SLE calculations (Formatting: (variable,phase))
            ReDim OverallCompositionTotal(0), OverallComposition(0, NComps)
            NFlash = 0
            ' NFlash = 0 means a single flash point, so Temperature and Pressure are reset to one
            ' entry each, left at zero.
            ReDim Temperature(NFlash), Pressure(NFlash), Flash_OverallComposition(NFlash, NComps)
            OverallCompositionTotal(0) = 0
            For i As Integer = 0 To NComps
                OverallCompositionTotal(0) = OverallCompositionTotal(0) + compositions(i)
                OverallComposition(0, i) = compositions(i)
                Flash_OverallComposition(0, i) = compositions(i)
            Next i
            'Set component array dimensions
            RedimActiveComponentArrays()
        End Sub
        ''' <summary>
        ''' Needs SaveList_CompName from an earlier SetMixtureComposition, and a z with
        ''' Listed_NComps + 1 entries in that order. For example, three listed names with z = {0.5,
        ''' 0, 0.5} give NComps = 1 and mark the second listed name as "0".
        ''' </summary>
        Sub PopulateActiveComponentArrays_SpecificComposition(z As Double())
            ReDim CompName(Listed_NComps)
            ' The names are restored from SaveList_CompName on every call. "0" markers written
            ' into Listed_CompName by a previous call are therefore cleared before new ones are
            ' set.
            For i As Integer = 0 To Listed_NComps : CompName(i) = SaveList_CompName(i) : Listed_CompName(i) = SaveList_CompName(i) : Next i
            NComps = -1
            For i As Integer = 0 To Listed_NComps : If z(i) <> 0.0# Then NComps = NComps + 1 Else Listed_CompName(i) = "0"
            Next i
            ' The list with its "0" markers goes to UtilityFunctions.RemoveZeroEmpty_String to
            ' form the active CompName. Its length must equal NComps + 1 for the resize that
            ' follows.
            CompName = UtilityFunctions.RemoveZeroEmpty_String(Listed_CompName)
            RedimActiveComponentArrays()
        End Sub
    End Class
    ''' <summary>
    ''' Holds one phase's results. Every quantity starts as NaN with its unit and label, so a
    ''' property that was never computed stays NaN. ComponentMoleFractions and
    ''' ComponentFugacityCoefficients are Nothing until a caller assigns arrays.
    ''' </summary>
    Public Class FluidPhaseProperties
        Public Pressure As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.Megapascals, "Pressure")
        Public Temperature As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.Kelvin, "Temperature")
        Public MolarDensity As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.MolesPerCubicMetre, "Density")
        Public PhaseAmount As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.Moles, "Phase amount")
        Public ComponentMoleFractions(), ComponentFugacityCoefficients() As PhysicalUnits.PhysicalQuantity
        Public MolarMass As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.GramsPerMole, "Molar mass")
        Public CompressionFactor As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.DimensionlessOne, "Compression factor")
        Public MolarSpecificEntropy As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.JoulesPerMolePerKelvin, "Specific entropy")
        Public MolarSpecificInternalEnergy As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.JoulesPerMole, "Specific internal energy")
        Public MolarIsochoricSpecificHeatCapacity As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.JoulesPerMolePerKelvin, "Isochoric specific heat capacity")
        Public MolarSpecificEnthalpy As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.JoulesPerMole, "SpecificEnthalpy")
        Public MolarIsobaricSpecificHeatCapacity As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.JoulesPerMolePerKelvin, "Isobaric specific heat capacity")
        Public MolarGibbsFreeEnergy As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.JoulesPerMole, "Gibbs free energy")
        Public SpeedOfSound As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.MetresPerSecond, "Speed of sound")
        Public JouleThomsonCoefficient As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.KelvinPerMegapascal, "Joule-Thomson coefficient")
        Public MolarHelmholtzFreeEnergy As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.JoulesPerMole, "HelmholtzFreeEnergy")
        Public MolarIsothermalThrottlingCoefficient As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.CubicMetresPerMole, "Isothermal throttling coefficient")
        Public IsothermalExpansionCoefficient As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.DimensionlessOne, "Isothermal expansion coefficient")
        Public AdiabaticExpansionCoefficient As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.DimensionlessOne, "Adiabatic/isentropic expansion coefficient")
        Public CoefficientOfThermalExpansion As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.ReciprocalKelvinDifference, "Coefficient of thermal expansion")
        Public IsothermalCompressibility As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.ReciprocalMegapascals, "Isothermal compressibility")
        Public AdiabaticCompressibility As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.ReciprocalMegapascals, "Adiabatic/isentropic compressibility")
        Public GrueneisenParameter As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.DimensionlessOne, "Grueneisen parameter")
        Public EquilibriumOrthoParahydrogenRatio As New PhysicalUnits.PhysicalQuantity(Double.NaN, PhysicalUnits.DimensionlessOne, "Equilibrium ortho-para H₂ ratio")
        Public Phase As String
        ''' <summary>
        ''' The phase label is stored exactly as given, and all quantities keep their NaN starting
        ''' values.
        ''' </summary>
        Sub New(_phase As String)
            Phase = _phase
        End Sub
    End Class
End Module
