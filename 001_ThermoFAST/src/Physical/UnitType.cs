/*
 * Lists the physical quantity classes that values and their units are grouped under.
 */
namespace ThermoFAST.Physical
{
    /// <summary>
    /// This enumeration defines the different types of unit classes.
    /// </summary>
    public enum UnitType
    {
        /// <summary>
        /// Dimensionless is the default 0, and each member after it adds one, so Diffusivity is 36.
        /// Inserting a member before the end renumbers every class that follows it.
        /// </summary>
        Dimensionless = 0,
        Pressure,
        Temperature,
        Mass,
        Moles,
        Length,
        Time,
        Area,
        Volume,
        MolarMass,
        MolarVolume,
        SpecificVolume,
        MassComposition,
        MolarComposition,
        Molality,
        AqueousMolality,
        MassDensity,
        MolarDensity,
        Velocity,
        MassFlowRate,
        MolarFlowRate,
        HeatTransferCoefficient,
        ThermalConductivity,
        Viscosity,
        Heat,
        HeatFlowRate,
        HeatCapacity,
        MolarHeatCapacity,
        SpecificHeatCapacity,
        MolarEnergy,
        SpecificEnergy,
        EnergyDensity,
        AqueousSpecificEnergy,
        JouleThomsonCoefficient,
        Compressibility,
        CoefficientOfThermalExpansion,
        Diffusivity
    }
}
