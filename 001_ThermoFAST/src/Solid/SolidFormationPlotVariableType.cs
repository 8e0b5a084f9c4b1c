/*
 * Chooses the plot axis for solid formation: Temperature is 0 and Pressure is 1.
 */
namespace ThermoFAST.Solid
{
    /// <summary>
    /// Defines the plotting options available for the variables to be plotted against.
    /// </summary>
    public enum SolidFormationPlotVariableType
    {
        Temperature = 0,
        Pressure
    }
}
