/*
 * The kinds of solids calculation the SOLIDS tab offers: the solid transitions on cooling at a
 * pressure, which gives the temperature at which a solid first appears, and the solubility of a
 * solute's solid at a pressure and temperature.
 */
using System.Collections.Generic;

namespace ThermoFAST.Solid
{
    /// <summary>
    /// A solids calculation type. Each type exists once, as a static member, so types are compared
    /// by reference.
    /// </summary>
    public sealed class CalculationType
    {
        /// <summary>The name shown in the calculation chooser.</summary>
        public string Name { get; }

        private CalculationType(string name)
        {
            Name = name;
        }

        /// <summary>Returns the name, which the calculation chooser shows.</summary>
        public override string ToString() => Name;

        /// <summary>The solid transitions, with their temperatures, on cooling at the given pressure.</summary>
        public static CalculationType TGivenP { get; } = new CalculationType("Solid Transitions (given pressure)");

        /// <summary>The solubility of the solute's solid at the given pressure and temperature.</summary>
        public static CalculationType SolubilityGivenPT { get; } = new CalculationType("Solubility (given pressure and temperature)");

        /// <summary>Every type, in the order the calculation chooser lists them.</summary>
        public static IReadOnlyList<CalculationType> Items { get; } = new[] { TGivenP, SolubilityGivenPT };
    }
}
