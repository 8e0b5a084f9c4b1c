/*
 * What a phase envelope calculation gives: points of the critical point, bubble and dew (or solid
 * melting and sublimation) curves in a table the data grids show and the clipboard copies, the
 * boundaries of a boundary map with their points, and the progress a long map reports. Values are
 * kept in K and MPa and read in the user's units.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ThermoFAST.Physical;

namespace ThermoFAST.PhaseEnvelope
{
    /// <summary>
    /// One point of an envelope curve: temperature and pressure in the user's units, and the
    /// solid that forms there (solid–fluid envelopes).
    /// </summary>
    public class PhaseEnvelopeData
    {
        private readonly UnitSet units;
        private readonly double temperature, pressure;

        internal PhaseEnvelopeData(UnitSet units, double temperature, double pressure, string solid = null)
        {
            this.units = units;
            this.temperature = temperature;
            this.pressure = pressure;
            Solid = solid;
        }

        /// <summary>Temperature, in the user's unit.</summary>
        public double Temperature => Unit.Convert(temperature, Unit.Kelvin, units.TemperatureUnit);

        /// <summary>Pressure, in the user's unit.</summary>
        public double Pressure => Unit.Convert(pressure, Unit.Megapascals, units.PressureUnit);

        /// <summary>Name of the component whose solid forms; null on vapour–liquid curves.</summary>
        public string Solid { get; }
    }

    /// <summary>
    /// The points of one envelope curve; its text is tab-separated, with a header line.
    /// </summary>
    public class PhaseEnvelopeDataTable
    {
        private readonly UnitSet units;

        internal PhaseEnvelopeDataTable(UnitSet units)
        {
            this.units = units;
        }

        /// <summary>The points, refilled in place by UpdateOutputData.</summary>
        public NativeObservableCollection<PhaseEnvelopeData> Items { get; } = new NativeObservableCollection<PhaseEnvelopeData>();

        /// <summary>Replaces the points.</summary>
        internal void Fill(IEnumerable<PhaseEnvelopeData> rows)
        {
            Items.Clear();
            foreach (var row in rows) Items.Add(row);
        }

        public override string ToString()
        {
            bool solids = Items.Any(row => row.Solid != null);
            return string.Join(Environment.NewLine, new[] { "T / " + units.TemperatureUnit.ShortName + "\tp / " + units.PressureUnit.ShortName + (solids ? "\tSolid" : "") }
                .Concat(Items.Select(row => Validation.FormatDouble(row.Temperature) + "\t" + Validation.FormatDouble(row.Pressure) + (solids ? "\t" + row.Solid : ""))));
        }
    }

    /// <summary>
    /// A line of a boundary map between two phase states.
    /// </summary>
    public class PhaseBoundary
    {
        internal PhaseBoundary(int index, string type, IList<PhaseBoundaryPoint> points)
        {
            Index = index;
            Type = type;
            Points = points;
        }

        /// <summary>Number of the boundary in the map, from 1.</summary>
        public int Index { get; }

        /// <summary>
        /// The states on its two sides joined by '-'; a state lists its phases joined by '+':
        /// HS1, HS2 hydrates of structure I and II, S and a component number its pure solid, L
        /// liquid, V vapour, SCF supercritical fluid (e.g. "L+V-V", "HS1+V-V").
        /// </summary>
        public string Type { get; }

        /// <summary>The points along the boundary, in order.</summary>
        public IList<PhaseBoundaryPoint> Points { get; }
    }

    /// <summary>
    /// A point of a phase boundary, in the user's units.
    /// </summary>
    public class PhaseBoundaryPoint
    {
        private readonly UnitSet units;
        private readonly double temperature, pressure;

        internal PhaseBoundaryPoint(UnitSet units, double overallMoleFraction, double temperature, double pressure)
        {
            this.units = units;
            OverallMoleFraction = overallMoleFraction;
            this.temperature = temperature;
            this.pressure = pressure;
        }

        /// <summary>Overall mole fraction of the chosen component (composition maps; NaN otherwise).</summary>
        public double OverallMoleFraction { get; }

        /// <summary>Temperature, in the user's unit.</summary>
        public double Temperature => Unit.Convert(temperature, Unit.Kelvin, units.TemperatureUnit);

        /// <summary>Pressure, in the user's unit.</summary>
        public double Pressure => Unit.Convert(pressure, Unit.Megapascals, units.PressureUnit);
    }

    /// <summary>
    /// What a progress report tells of: a stage of the calculation started, or went further.
    /// </summary>
    public enum ProgressEvent
    {
        PhaseStarted,
        PhaseImproving
    }

    /// <summary>
    /// Progress of a boundary map: a message and Current of Total steps of the present stage.
    /// </summary>
    public class Progress
    {
        internal Progress(ProgressEvent progressEvent, string message, int current, int total)
        {
            Event = progressEvent;
            Message = message;
            Current = current;
            Total = total;
        }

        public ProgressEvent Event { get; }

        public string Message { get; }

        public int Current { get; }

        public int Total { get; }
    }
}
