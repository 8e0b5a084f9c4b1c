/*
 * Chooses whether a hydrate inhibitor concentration is read as mass or molar percent.
 */
namespace ThermoFAST.HydrateInhibitor
{
    /// <summary>
    /// This enumeration defines the concentration basis types for hydrate inhibitor formulations.
    /// </summary>
    public enum ConcentrationBasis
    {
        Unknown,
        WeightPercent,  // weight percent
        MolFraction   // molar percent
    }
}
