/*
 * The SOLIDS tab's calculator. Its inputs are in the user's units. TGivenP loads the user mixture
 * into the calculation DLL and lists the solid transitions on cooling at the pressure, each with
 * the Baker–May pathway it follows (as a link by name), its temperature and the component whose
 * solid appears; SolubilityGivenPT gives the solute's solubility at the pressure and temperature,
 * as a mole and a mass fraction, and shows the one the user's composition unit takes. IsValid
 * checks the inputs and queues a message for each fault; Run queues the DLL's messages when it
 * fails and leaves OutputValid false.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using ThermoFAST.Dll;
using ThermoFAST.Message;
using ThermoFAST.Mixture;
using ThermoFAST.Physical;

namespace ThermoFAST.Solid
{
    /// <summary>
    /// One solid transition: the component whose solid appears, its pathway (a link whose text is
    /// the pathway name) and its temperature in the user's unit; each property is a grid column.
    /// </summary>
    public class SolidTransitionRow
    {
        public string Solid { get; }

        public Uri Transition { get; }

        public double Temperature { get; }

        public SolidTransitionRow(string solid, string pathway, double temperature)
        {
            Solid = solid;
            Transition = new Uri(pathway, UriKind.Relative);
            Temperature = temperature;
        }
    }

    /// <summary>
    /// Solid transitions and solubility of the user mixture.
    /// </summary>
    public partial class Calculator : INotifyPropertyChanged
    {
        private readonly TFCalculator calculator;
        private CalculationType calculationType = CalculationType.TGivenP;
        private double pressure = double.NaN, temperature = double.NaN, molarSolubility = double.NaN, massSolubility = double.NaN;
        private MixtureComponent solute;
        private bool outputValid;

        public event PropertyChangedEventHandler PropertyChanged;

        public Calculator(TFCalculator calculator)
        {
            this.calculator = calculator;
            calculator.UserUnits.PropertyChanged += (sender, e) => Notify(nameof(Solubility));
        }

        public CalculationType CalculationType { get => calculationType; set => Set(ref calculationType, value); }

        /// <summary>Pressure, in the user's pressure unit.</summary>
        public double Pressure { get => pressure; set => Set(ref pressure, value); }

        /// <summary>Temperature of a solubility calculation, in the user's temperature unit.</summary>
        public double Temperature { get => temperature; set => Set(ref temperature, value); }

        /// <summary>The mixture component whose solubility is calculated.</summary>
        public MixtureComponent Solute { get => solute; set => Set(ref solute, value); }

        /// <summary>Solubility as a mole fraction, in the user's composition unit where that is molar.</summary>
        public double MolarSolubility { get => molarSolubility; set { Set(ref molarSolubility, value); Notify(nameof(Solubility)); } }

        /// <summary>Solubility as a mass fraction, in the user's composition unit where that is by mass.</summary>
        public double MassSolubility { get => massSolubility; set { Set(ref massSolubility, value); Notify(nameof(Solubility)); } }

        /// <summary>Solubility in the user's composition unit: the mass fraction where that is by mass, the mole fraction otherwise.</summary>
        public double Solubility => calculator.UserUnits.CompositionUnit.Type == UnitType.MassComposition ? MassSolubility : MolarSolubility;

        /// <summary>Whether the last run gave results that still hold.</summary>
        public bool OutputValid { get => outputValid; internal set => Set(ref outputValid, value); }

        /// <summary>The transitions found by the last TGivenP run.</summary>
        public Flash.OutputTable<SolidTransitionRow> TransitionOutput { get; } =
            new Flash.OutputTable<SolidTransitionRow>(row => row.Solid + "\t" + row.Transition.OriginalString, row => new[] { row.Temperature });

        /// <summary>
        /// Whether the inputs allow a run; queues a message for each fault found.
        /// </summary>
        public bool IsValid
        {
            get
            {
                var units = calculator.UserUnits;
                var mixture = calculator.UserMixture;
                bool valid = true;
                if (mixture.Count == 0 || !(mixture.TotalWeight > 0))
                    valid = Fault("The mixture needs components with amounts.");
                if (!(Unit.Convert(Pressure, units.PressureUnit, Unit.Megapascals) > 0))
                    valid = Fault("The pressure must be a number above zero (absolute).");
                if (CalculationType == CalculationType.SolubilityGivenPT)
                {
                    if (!(Unit.Convert(Temperature, units.TemperatureUnit, Unit.Kelvin) > 0))
                        valid = Fault("The temperature must be a number above absolute zero.");
                    if (Solute == null || !mixture.Items.Contains(Solute))
                        valid = Fault("Choose the solute among the mixture's components.");
                    else if (!Solute.CanFormSolid)
                        valid = Fault("The solute cannot freeze: tick Can Freeze for it on the Composition tab.");
                }
                else if (!mixture.Items.Any(c => c.CanFormSolid && c.Weight > 0))
                    valid = Fault("No component of the mixture can freeze: tick Can Freeze for the components that may form a solid.");
                return valid;
            }
        }

        /// <summary>
        /// Runs the calculation of the current type; OutputValid tells whether it succeeded.
        /// </summary>
        public void Run()
        {
            Clear();
            var units = calculator.UserUnits;
            var messages = calculator.Messages;
            using var operation = DllOperation.Enter();
            if (!calculator.TrySetDllUserFeed()) return;
            double p = Unit.Convert(Pressure, units.PressureUnit, Unit.Megapascals);
            if (CalculationType == CalculationType.TGivenP)
            {
                if (!Wrapper.FindSolidTransitions(p, out int count, out int[] solids, messages)) return;
                var rows = Enumerable.Range(1, count).Select(i =>
                {
                    string pathway = Wrapper.GetSolidTransitionInfo(i, out double t);
                    var solid = calculator.UserMixture.Items.FirstOrDefault(c => c.DllIndex == solids[i - 1]);
                    return new SolidTransitionRow(solid?.Alias, pathway, Unit.Convert(t, Unit.Kelvin, units.TemperatureUnit));
                }).ToList();
                TransitionOutput.Fill(new[] { "Solid", "Transition", units.TemperatureHeader }, rows);
            }
            else
            {
                double t = Unit.Convert(Temperature, units.TemperatureUnit, Unit.Kelvin);
                if (!Wrapper.Solubility(Solute.DllIndex, p, t, out double z, out double w, messages)) return;
                var unit = units.CompositionUnit;
                MolarSolubility = unit.Type == UnitType.MolarComposition ? Unit.Convert(z, Unit.MolesPerMole, unit) : z;
                MassSolubility = unit.Type == UnitType.MassComposition ? Unit.Convert(w, Unit.KilogramsPerKilogram, unit) : w;
            }
            OutputValid = true;
        }

        /// <summary>
        /// Forgets the results: no transitions, no solubility.
        /// </summary>
        public void Clear()
        {
            OutputValid = false;
            TransitionOutput.Clear();
            MolarSolubility = MassSolubility = double.NaN;
        }

        /// <summary>
        /// The results of the last run as tab-separated text for the clipboard.
        /// </summary>
        public string ResultString()
        {
            if (CalculationType == CalculationType.TGivenP) return TransitionOutput.ToString();
            var units = calculator.UserUnits;
            return string.Join("\t", "Solute", units.PressureHeader, units.TemperatureHeader, "Solubility / " + units.CompositionUnit) + "\n" +
                string.Join("\t", Solute?.Alias, Validation.FormatDouble(Pressure), Validation.FormatDouble(Temperature), Validation.FormatDouble(Solubility));
        }

        private bool Fault(string text)
        {
            calculator.Messages.Enqueue(new InvalidPhysicalQuantity(text));
            return false;
        }

        private void Set<T>(ref T field, T value, [CallerMemberName] string name = null)
        {
            field = value;
            Notify(name);
        }

        private void Notify(string name) => DllOperation.Notify(() => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name)));
    }
}
