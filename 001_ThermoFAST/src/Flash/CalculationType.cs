/*
 * The kinds of flash the FLASH tab offers, each with the values it is given: PT takes pressure
 * and temperature; bubble and dew temperatures take pressure; bubble and dew pressures take
 * temperature; PQ, PH and PS take pressure and the vapour fraction, enthalpy or entropy and find
 * the temperature; TQ and TD take temperature and the vapour fraction or density and find the
 * pressure; UD takes internal energy and density and finds both.
 */
using System.Collections.Generic;

namespace ThermoFAST.Flash
{
    /// <summary>
    /// A flash calculation type. Each type exists once, as a static member, so types are compared
    /// by reference.
    /// </summary>
    public sealed class CalculationType
    {
        /// <summary>The number the calculation engine knows the type by (Enum.FlashType).</summary>
        public int Id { get; }

        /// <summary>The name shown in the calculation chooser.</summary>
        public string Name { get; }

        /// <summary>Whether the pressure is given rather than found.</summary>
        internal bool PressureGiven { get; }

        /// <summary>Whether the temperature is given rather than found.</summary>
        internal bool TemperatureGiven { get; }

        private CalculationType(Enum.FlashType id, string name, bool pressureGiven, bool temperatureGiven)
        {
            Id = (int)id;
            Name = name;
            PressureGiven = pressureGiven;
            TemperatureGiven = temperatureGiven;
        }

        /// <summary>Returns the name, which the calculation chooser shows.</summary>
        public override string ToString() => Name;

        public static CalculationType FlashPT { get; } = new CalculationType(Enum.FlashType.Pt, "PT Flash", true, true);
        public static CalculationType BubbleP { get; } = new CalculationType(Enum.FlashType.BblP, "Bubble Point Pressure", false, true);
        public static CalculationType DewP { get; } = new CalculationType(Enum.FlashType.DewP, "Dew Point Pressure", false, true);
        public static CalculationType BubbleT { get; } = new CalculationType(Enum.FlashType.BblT, "Bubble Point Temperature", true, false);
        public static CalculationType DewT { get; } = new CalculationType(Enum.FlashType.DewT, "Dew Point Temperature", true, false);
        public static CalculationType FlashPQ { get; } = new CalculationType(Enum.FlashType.Pq, "PQ Flash (pressure, vapour fraction)", true, false);
        public static CalculationType FlashTQ { get; } = new CalculationType(Enum.FlashType.Tq, "TQ Flash (temperature, vapour fraction)", false, true);
        public static CalculationType FlashPH { get; } = new CalculationType(Enum.FlashType.Ph, "PH Flash (pressure, enthalpy)", true, false);
        public static CalculationType FlashPS { get; } = new CalculationType(Enum.FlashType.Ps, "PS Flash (pressure, entropy)", true, false);
        public static CalculationType FlashTD { get; } = new CalculationType(Enum.FlashType.Td, "TD Flash (temperature, density)", false, true);
        public static CalculationType FlashUD { get; } = new CalculationType(Enum.FlashType.Ud, "UD Flash (internal energy, density)", false, false);

        /// <summary>Every type, in the order the calculation chooser lists them.</summary>
        public static IReadOnlyList<CalculationType> Items { get; } = new[] { FlashPT, BubbleP, DewP, BubbleT, DewT, FlashPQ, FlashTQ,
            FlashPH, FlashPS, FlashTD, FlashUD };
    }
}
