/*
 * The Inhibitor Calculator's model. It offers the thermodynamic inhibitors that can be added to
 * the user mixture (at a mass or molar fraction of the whole mixture) and computes the water
 * activity of a brine of up to fourteen electrolytes, given in weight or mole percent of the
 * solution: each electrolyte splits into its ions, whose molalities the calculation DLL turns into
 * the water activity that the hydrate calculations take.
 */
using System.Collections.Generic;
using System.Linq;
using ThermoFAST.Dll;
using ThermoFAST.Message;
using ThermoFAST.Physical;
using ThermoFAST.PureFluid;

namespace ThermoFAST.HydrateInhibitor
{
    /// <summary>
    /// Hydrate inhibitors for the user mixture and the water activity of a brine.
    /// </summary>
    public class Calculator
    {
        /// <summary>The most electrolytes a brine holds.</summary>
        private const int MaximumElectrolytes = 14;

        private readonly TFCalculator calculator;

        public Calculator(TFCalculator calculator)
        {
            this.calculator = calculator;
        }

        /// <summary>Names of the built-in inhibitors that can be added.</summary>
        public IList<string> HydrateInhibitors { get; } = new[] { "Methanol", "Ethylene Glycol", "Ethanol" };

        /// <summary>Names of the electrolytes a brine may hold (the first of the electrolyte catalogue).</summary>
        public List<string> Electrolytes { get; } =
            Electrolyte.Electrolyte.Items.Take(MaximumElectrolytes).Select(e => e.Name).ToList();

        /// <summary>Number of electrolytes packed at the front of ElectrolyteNames and ElectrolyteConcentration.</summary>
        public int NumberElectrolytes { get; set; }

        /// <summary>Names of the brine's electrolytes.</summary>
        public string[] ElectrolyteNames { get; } = new string[MaximumElectrolytes];

        /// <summary>Concentrations of the brine's electrolytes, in percent on the IUnitsElectrolytes basis.</summary>
        public double[] ElectrolyteConcentration { get; } = new double[MaximumElectrolytes];

        /// <summary>Whether the concentrations are weight or mole percent of the solution.</summary>
        public ConcentrationBasis IUnitsElectrolytes { get; set; } = ConcentrationBasis.WeightPercent;

        /// <summary>The inhibitor AddToUserMixture adds.</summary>
        public Component Inhibitor { get; set; }

        /// <summary>The basis of Fraction.</summary>
        public UnitBasis Basis { get; set; } = UnitBasis.Mass;

        /// <summary>The inhibitor's fraction of the whole mixture once added.</summary>
        public double Fraction { get; set; } = double.NaN;

        /// <summary>The brine's water activity found by the last RunActivity.</summary>
        public double WaterActivity { get; private set; } = double.NaN;

        /// <summary>Whether the last RunActivity succeeded.</summary>
        public bool OutputValid { get; private set; }

        /// <summary>
        /// Adds Inhibitor to the user mixture (or sets its amount if it is there) so that it makes
        /// up Fraction of the mixture on Basis, the other components keeping their proportions.
        /// </summary>
        public void AddToUserMixture()
        {
            var mixture = calculator.UserMixture;
            if (Inhibitor == null || !(Fraction >= 0 && Fraction < 1))
            {
                calculator.Messages.Enqueue(new InvalidPhysicalQuantity("The inhibitor fraction must be at least 0 and below 1."));
                return;
            }
            var inhibitor = mixture.GetComponent(Inhibitor);
            if (inhibitor == null)
            {
                mixture.AddComponent(Inhibitor, 0, false);
                mixture.CompleteAdding();
                inhibitor = mixture.GetComponent(Inhibitor);
            }
            // The amounts are held on the basis of the user's composition unit: they are turned to
            // fractions on the inhibitor's basis, set, and turned back.
            var items = mixture.Items.ToList();
            double total = mixture.TotalWeight > 0 ? mixture.TotalWeight : 1;
            var molarMasses = items.Select(c => c.MolarMass).ToArray();
            var held = calculator.UserUnits.CompositionUnit.Type == UnitType.MassComposition ? UnitType.MassComposition : UnitType.MolarComposition;
            var basis = Basis == UnitBasis.Mass ? UnitType.MassComposition : UnitType.MolarComposition;
            var others = Unit.ConvertComposition(items.Select(c => c == inhibitor ? 0 : c.Weight).ToArray(), molarMasses, held, basis);
            double sum = others.Sum();
            var fractions = others.Select((x, i) => items[i] == inhibitor ? Fraction : sum > 0 ? x / sum * (1 - Fraction) : 0).ToArray();
            fractions = Unit.ConvertComposition(fractions, molarMasses, basis, held);
            for (int i = 0; i < items.Count; i++) items[i].Weight = fractions[i] * total;
            calculator.UpdateSelectedComponentsFromUserMixture();
            calculator.RefreshUserMixtureState();
            calculator.InvalidateCalculatorOutputs();
        }

        /// <summary>
        /// Finds the water activity of the brine that the first NumberElectrolytes electrolytes
        /// make; OutputValid tells whether it succeeded.
        /// </summary>
        public void RunActivity()
        {
            OutputValid = false;
            var electrolytes = ElectrolyteNames.Take(NumberElectrolytes).Select(Electrolyte.Electrolyte.FromName).ToArray();
            var fractions = ElectrolyteConcentration.Take(NumberElectrolytes).Select(c => c / 100).ToArray();
            if (IUnitsElectrolytes == ConcentrationBasis.Unknown || electrolytes.Contains(null) || fractions.Any(x => !(x >= 0)) || !(fractions.Sum() < 1))
            {
                calculator.Messages.Enqueue(new InvalidPhysicalQuantity(
                    "Give each electrolyte a concentration of at least 0, together below 100 percent, by weight or by moles."));
                return;
            }
            // Moles of each electrolyte per kilogram of water.
            bool weight = IUnitsElectrolytes == ConcentrationBasis.WeightPercent;
            double water = weight ? 1 - fractions.Sum() : (1 - fractions.Sum()) * 0.018015;
            var molalities = electrolytes.Select((e, i) => (weight ? fractions[i] / (e.MolarMass / 1000) : fractions[i]) / water).ToArray();
            int Charge(int id) => Ion.Ion.Items.First(ion => ion.Id == id).Charge;
            var charges = electrolytes.SelectMany(e => new[] { Charge(e.CationId), Charge(e.AnionId) }).ToArray();
            var ions = electrolytes.SelectMany((e, i) => new[] { molalities[i] * e.CationCount, molalities[i] * e.AnionCount }).ToArray();
            using var operation = DllOperation.Enter();
            if (!Wrapper.BrineWaterActivity(charges, ions, out double activity, calculator.Messages)) return;
            WaterActivity = activity;
            OutputValid = true;
        }
    }
}
