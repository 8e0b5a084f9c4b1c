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
        Molality1,
        Molality2,
        Molality3,
        Siac1,
        Siac2,
        Siac3,
        Gamma1,
        Gamma2,
        OsmoticCoefficient,
        WaterActivity,
        ExcessGibbsEnergy
    }
}
