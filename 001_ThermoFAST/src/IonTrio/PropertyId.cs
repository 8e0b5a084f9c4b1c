/*
 * Selects which computed property of an ion trio is requested, numbered from IonicStrength 0 to
 * ExcessGibbsEnergy 11.
 */
namespace ThermoFAST.IonTrio
{
    /// <summary>
    /// This enumeration defines the different properties available on the trio-ion object.
    /// </summary>
    public enum PropertyId
    {
        IonicStrength = 0,
        Ion1Molality,
        Ion2Molality,
        Ion3Molality,
        Ion1ActivityCoefficient,
        Ion2ActivityCoefficient,
        Ion3ActivityCoefficient,
        Electrolyte1MeanActivity,
        Electrolyte2MeanActivity,
        OsmoticCoefficient,
        WaterActivity,
        ExcessGibbsEnergy
    }
}
