/*
 * Chooses which kind of phase envelope is traced for plotting, from VapourLiquid 0 to PComposition
 * 4.
 */
namespace ThermoFAST.PhaseEnvelope
{
    /// <summary>
    /// Enumeration of plotting types for phase envelope plotting purposes.
    /// </summary>
    public enum EnvelopeType
    {
        VapourLiquid = 0,
        SolidFluid,
        FullMultiphase,
        TComposition,
        PComposition
    }
}
