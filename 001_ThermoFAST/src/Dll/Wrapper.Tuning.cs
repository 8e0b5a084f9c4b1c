/*
 * Managed entry points over the native calculation DLL used by tuning: a phase composition of the
 * last calculation read in the composition unit of a unit set.
 */
using ThermoFAST.Physical;

namespace ThermoFAST.Dll
{
    public static partial class Wrapper
    {
        /// <summary>
        /// Composition of a phase of the last calculation for the first count feed components, in
        /// feed order, on basis 1 (molar) or 2 (mass) and in the composition unit of units (e.g.
        /// percent).
        /// </summary>
        public static double[] GetPhaseVector(int basis, int count, int phaseIndex, UnitSet units)
        {
            var values = GetPhaseVector(basis, count, phaseIndex);
            var fraction = basis == 2 ? Unit.KilogramsPerKilogram : Unit.MolesPerMole;
            for (int i = 0; i < count; i++)
                values[i] = Unit.Convert(values[i], fraction, units.CompositionUnit);
            return values;
        }
    }
}
