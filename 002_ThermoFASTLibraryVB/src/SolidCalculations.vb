Partial Public Module SolidCalculations

#Region "Solid Model Indexes & Related"

    ''' <summary>
    ''' Default Solid EOS Models (ONLY STORES CRITICAL PROPERTIES)
    ''' </summary>
    Public SE_TurnOffSolids As SolidEquilibriumModel = New SolidEquilibriumModel("Turn Off Solids", SolidEquilibriumDLLModel.None)

    ''' <summary>
    ''' Paired with the Classical backend, this model sits at index 1 of SolidEquilibriumModels,
    ''' between the switch-off entry and the Trusler entry.
    ''' </summary>
    Public SE_PureSolidFugacity As SolidEquilibriumModel = New SolidEquilibriumModel("Classical (Fluid EOS + Pure Solid Fugacity Correlation)", SolidEquilibriumDLLModel.Classical)

    ''' <summary>
    ''' Apart from the Classical model, this is the only equilibrium model that names a non-None
    ''' backend; it fills index 2, the last slot of the three-element SolidEquilibriumModels array
    ''' (upper bound 2).
    ''' </summary>
    Public SE_TruslerSolidCO2 As SolidEquilibriumModel = New SolidEquilibriumModel("Trusler EOS for solid CO₂ fugacity & PR EOS for fluid", SolidEquilibriumDLLModel.Trusler)

    ''' <summary>
    ''' The equilibrium models from here down all use the None backend and are left out of
    ''' SolidEquilibriumModels, so anything that lists that array offers only the first three
    ''' models.
    ''' </summary>
    Public SE_Inbuilt As SolidEquilibriumModel = New SolidEquilibriumModel("Inbuilt", SolidEquilibriumDLLModel.None)

    Public SE_NotApplicable As SolidEquilibriumModel = New SolidEquilibriumModel("Not Applicable", SolidEquilibriumDLLModel.None)

    Public SE_HydratesIceSolidCO2 As SolidEquilibriumModel = New SolidEquilibriumModel("Hydrates, Ice and Solid CO₂ Only", SolidEquilibriumDLLModel.None)

    Public SE_IceSolidCO2 As SolidEquilibriumModel = New SolidEquilibriumModel("Ice and Solid CO₂ Only", SolidEquilibriumDLLModel.None)

    Public SE_PureSolidFugacityNoPressure As SolidEquilibriumModel = New SolidEquilibriumModel("EOS + Pure Solid Fugacity (No Pressure Term)", SolidEquilibriumDLLModel.None)

    Public SE_On As SolidEquilibriumModel = New SolidEquilibriumModel("On", SolidEquilibriumDLLModel.None)

    ''' <summary>
    ''' Like the other None-backed entries, this model is built with the same backend as
    ''' SE_TurnOffSolids and differs from it only by its display name.
    ''' </summary>
    Public SE_EquationOfState As SolidEquilibriumModel = New SolidEquilibriumModel("Equation of State", SolidEquilibriumDLLModel.None)

    ''' <summary>
    ''' Default Solid VLE Models Array
    ''' </summary>
    Public SolidEquilibriumModels() As SolidEquilibriumModel = New SolidEquilibriumModel(2) {
        SE_TurnOffSolids, SE_PureSolidFugacity, SE_TruslerSolidCO2}

    ''' <summary>
    ''' Default Solid Density Models (ONLY STORES CRITICAL PROPERTIES)
    ''' </summary>
    Public SD_PureSolidCorrelation As SolidDensityModel = New SolidDensityModel("Pure Solid Correlation (DIPPR-100)")

    ''' <summary>
    ''' This model fills index 1, the last slot of the two-element SolidDensityModels array (upper
    ''' bound 1), after the DIPPR-100 correlation at index 0.
    ''' </summary>
    Public SD_TruslerSolidCO2 As SolidDensityModel = New SolidDensityModel("Helmholtz EOS for solid CO₂ by Trusler (2011)")

    ''' <summary>
    ''' This and the density models below are not in SolidDensityModels, so they can be reached only
    ''' through their own fields.
    ''' </summary>
    Public SD_Inbuilt As SolidDensityModel = New SolidDensityModel("Inbuilt")

    Public SD_NotApplicable As SolidDensityModel = New SolidDensityModel("Not Applicable")

    Public SD_HydratesIceSolidCO2 As SolidDensityModel = New SolidDensityModel("Hydrates, Ice and Solid CO₂ Only")

    Public SD_IceSolidCO2 As SolidDensityModel = New SolidDensityModel("Ice and Solid CO₂ Only")

    ''' <summary>
    ''' Default Solid Density Models Array
    ''' </summary>
    Public SolidDensityModels() As SolidDensityModel = New SolidDensityModel(1) {
        SD_PureSolidCorrelation, SD_TruslerSolidCO2}

#End Region

    ''' <summary>
    ''' Global Function for the Solid Region Finder (Function Type 20)
    ''' </summary>
    ''' <param name="params"></param>
    ''' <param name="Pressure">Pressure of interest</param>
    ''' <param name="Composition">Molar Composition Vector given</param>
    ''' <returns>The Output Mixture</returns>
    ''' <remarks>Documentation Added: Jan 2023</remarks>
    Public Function SolidRegionFinder_GibbsEnergyMinimisation(ByRef params As CalculationData.CalculationParameters, ByVal Pressure As Double, ByVal Composition() As Double, LocateMeltingTemperatureOnly As Boolean, OutputBubblePoint As Boolean)

        ' Pressure, composition and both flags pass straight to the robust finder, and params is
        ' ByRef, so any change that call makes to it reaches the caller. The declaration has no
        ' return type, so the Object result is cast to a two-dimensional String array; this throws
        ' InvalidCastException for any other type and gives Nothing for Nothing.
        Return CType(SolidRegionFinder_AllSystems_Robust(params, Pressure, Composition, LocateMeltingTemperatureOnly, OutputBubblePoint), String(,))

    End Function

End Module
