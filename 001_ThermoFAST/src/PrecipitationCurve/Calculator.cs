/*
 * The solid precipitation curve: the amount of solid that precipitates from the user mixture at
 * each point of the solid calculator's p–T path, from a solid–fluid flash in which the components
 * that can freeze may form their solids (with WaxOnly, only the n-paraffin pseudocomponents of
 * carbon number above 20). The amount is a share of the feed in the user's percent composition
 * unit: by moles, or by mass.
 */
using System.Collections.Generic;
using System.Linq;
using ThermoFAST.Dll;
using ThermoFAST.Physical;
using ThermoFAST.PureFluid;
using ThermoFAST.Solid;

namespace ThermoFAST.PrecipitationCurve
{
    /// <summary>
    /// Calculates the amount of solid precipitated along the solid calculator's path.
    /// </summary>
    public class Calculator : PathCalculator<double[]>
    {
        private const int AmountId = 12, SolidFlag = 3;
        private int[] solidFormers;

        /// <summary>Makes the calculator of a controller, whose mixture, units, messages and path it uses.</summary>
        public Calculator(TFCalculator controller) : base(controller, 1, true)
        {
        }

        /// <summary>Whether only n-paraffin pseudocomponents of carbon number above 20 may precipitate.</summary>
        public bool WaxOnly { get; set; }

        /// <summary>The amount precipitated at each point of the path.</summary>
        public Flash.OutputTable<PrecipitationCurveData> PrecipitationCurveDataTable { get; } =
            new Flash.OutputTable<PrecipitationCurveData>(row => Validation.FormatDouble(row.Pressure), row => new[] { row.Temperature, row.SolidPercentComposition });

        protected override bool Prepare()
        {
            var mixture = controller.UserMixture;
            solidFormers = new int[mixture.DllComponentCount];
            foreach (var c in mixture.Items.Where(c => c.CanFormSolid &&
                (!WaxOnly || c.FluidComponent is Pseudocomponent pseudo && pseudo.SingleCarbonNumber > 20 && pseudo.ParaffinMoleFraction > 0)))
                solidFormers[c.DllIndex - 1] = 1;
            if (solidFormers.Contains(1)) return true;
            controller.Messages.Enqueue(new Message.InvalidPhysicalQuantity("No component may precipitate: with Waxy components, only n-paraffin pseudocomponents of carbon number above 20 can."));
            return false;
        }

        /// <summary>The molar and the mass share of the feed that is solid.</summary>
        protected override double[] Calculate(double p, double t)
        {
            if (!Wrapper.SolidFluidFlash(p, t, solidFormers, out int count, controller.Messages)) return null;
            var solids = Enumerable.Range(1, count).Where(k => Wrapper.GetPhaseFlag(SolidFlag, k)).ToList();
            return new[] { solids.Sum(k => Wrapper.GetPhaseProperty(AmountId, k, 1)), solids.Sum(k => Wrapper.GetPhaseProperty(AmountId, k, 2)) };
        }

        protected override void Fill(IList<(double Pressure, double Temperature, double[] Result)> results, UnitSet units)
        {
            var unit = units.PercentCompositionUnit;
            bool mass = unit.Type == UnitType.MassComposition;
            PrecipitationCurveDataTable.Fill(new[] { units.PressureHeader, units.TemperatureHeader, "Solid / " + unit.ShortName }, results.Select(r =>
                new PrecipitationCurveData(UserPressure(r.Pressure, units), UserTemperature(r.Temperature, units),
                    Unit.Convert(r.Result[mass ? 1 : 0], mass ? Unit.KilogramsPerKilogram : Unit.MolesPerMole, unit))));
        }

        protected override void Clear() => PrecipitationCurveDataTable.Clear();
    }

    /// <summary>
    /// One point of the curve, in the user's units; each property is a grid column.
    /// </summary>
    public class PrecipitationCurveData
    {
        public double Pressure { get; }

        public double Temperature { get; }

        /// <summary>The share of the feed that is solid, in the user's percent composition unit.</summary>
        public double SolidPercentComposition { get; }

        public PrecipitationCurveData(double pressure, double temperature, double solidPercentComposition)
        {
            Pressure = pressure;
            Temperature = temperature;
            SolidPercentComposition = solidPercentComposition;
        }
    }
}
