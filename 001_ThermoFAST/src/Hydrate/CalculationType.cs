/*
 * The kinds of hydrate calculation the HYDRATES tab offers: the temperature at which hydrates melt
 * (form) at a given pressure, or the pressure at which they do at a given temperature.
 */
using System.Collections.Generic;

namespace ThermoFAST.Hydrate
{
    /// <summary>
    /// A hydrate calculation type. Each type exists once, as a static member, so types are compared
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

        /// <summary>The hydrate melting temperature at the given pressure.</summary>
        public static CalculationType TMeltGivenP { get; } = new CalculationType("Hydrate Melting Temperature (given pressure)");

        /// <summary>The hydrate melting pressure at the given temperature.</summary>
        public static CalculationType PMeltGivenT { get; } = new CalculationType("Hydrate Melting Pressure (given temperature)");

        /// <summary>Every type, in the order the calculation chooser lists them.</summary>
        public static IReadOnlyList<CalculationType> Items { get; } = new[] { TMeltGivenP, PMeltGivenT };
    }
}
