/*
 * Names the kinds of measured data a record can hold, from densities and phase equilibria to
 * spectral and kinetic quantities. A separate set chooses how the components of a stored sample
 * must match a requested system.
 */
namespace ThermoFAST.ExperimentalData
{
    /// <summary>
    /// This enumeration defines the match criteria for retrieving experimental data.
    /// </summary>
    public enum ComponentMatch
    {
        /// <summary>
        /// Sample contains exactly the given system components (different from provided empty dataset).
        /// </summary>
        ExactSystem = 0,

        /// <summary>
        /// Sample contains all of the components in the system (allowing additional components to be present in the sample).
        /// </summary>
        ContainsAll = 1
    }

    /// <summary>
    /// This enumeration defines the types of experimental datasets.
    /// </summary>
    public enum ExperimentalDatasetType
    {
        /// <summary>
        /// Density is the default 0, and each later member is one more than the one before, so
        /// ModelParameter is 11 and RelativeChange is 43. Adding members at the end keeps every
        /// existing number. Inserting one in the middle shifts all the members after it.
        /// </summary>
        Density = 0,
        HeatCapacity,
        SoundSpeed,
        SolidExpansivity,
        CrystalUnitCellVolume,
        PhaseEquilibrium,
        GasWaterContent,
        HydrateDecompositionRateConstant,
        SecondVirialCoefficient,
        ThirdVirialCoefficient,
        ReferenceVaporPressure,
        ModelParameter,
        SampleComposition,
        SamplePurity,
        ThermalTransition,
        TemperatureDifference,
        ExperimentalRunConditions,
        HydrationNumber,
        PropertySpecification,
        ModelValidation,
        PhaseTransitionEnthalpy,
        Fugacity,
        HydrateCageOccupancy,
        WaterActivity,
        HydrateFormationTime,
        SpecificPhaseTransitionEnthalpy,
        DynamicViscosity,
        RefractiveIndex,
        PhaseTransitionHeat,
        SolventMassNormalizedVolume,
        HydrateGrowthVelocity,
        PhaseConversion,
        FugacityCoefficient,
        WaterContentEnhancement,
        PhaseMassFraction,
        RelativePressureReduction,
        PhaseVolume,
        PhaseMoleFraction,
        ReynoldsNumber,
        SpectralWavenumber,
        NmrChemicalShift,
        SpatialExtent,
        CrystalGrowthVelocity,
        RelativeChange,

        /// <summary>
        /// Other names the program uses for members above; each shares its member's number.
        /// </summary>
        SpeedOfSound = SoundSpeed, UnitCellVolume = CrystalUnitCellVolume, Expansivity = SolidExpansivity,
        PhaseBoundary = PhaseEquilibrium, VaporPressure = PhaseEquilibrium, SpaceOccupancy = HydrateCageOccupancy,
        MassSpecificPhaseTransitionEnthalpy = SpecificPhaseTransitionEnthalpy, TotalPhaseTransitionHeat = PhaseTransitionHeat,
        VolumePerSolventMass = SolventMassNormalizedVolume, PhaseConversionYield = PhaseConversion,
        WaterContentEnhancementFactor = WaterContentEnhancement
    }
}
