/*
 * One row of a tuning table: a weighted measurement (temperature, pressure and the liquid, vapour
 * and overall fraction pairs of the two components; SFE rows keep their fluid fractions in the
 * liquid pair, component 2 being the solute), what the model calculated for it, and where a
 * literature row came from. Missing values are NaN. Setting one fraction of a pair fills in the
 * other as its complement, except while TuningData.UnitsUpdating is raised, when the tables write
 * converted pairs value by value.
 */
using System.ComponentModel;
using ThermoFAST.ModelSources;

namespace ThermoFAST.Tuning
{
    /// <summary>
    /// One measurement row of a tuning dataset.
    /// </summary>
    public class TuningData : INotifyPropertyChanged
    {
        private double weight, temperature, pressure, calculatedTemperature, calculatedSolubility;
        private readonly double[] liquid = { double.NaN, double.NaN };
        private readonly double[] vapour = { double.NaN, double.NaN };
        private readonly double[] overall = { double.NaN, double.NaN };

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raised while the tables convert stored values to new units; the fraction setters then
        /// leave the other fraction of the pair alone.
        /// </summary>
        public static bool UnitsUpdating { get; set; }

        /// <summary>A blank row: weight 1, every value missing.</summary>
        public TuningData() : this(1, double.NaN, double.NaN, double.NaN, double.NaN) { }

        /// <summary>A measured row with its fluid (or liquid) fractions and, for literature rows, its source key.</summary>
        public TuningData(double weight, double temperature, double pressure, double x1, double x2, string dataSource = null)
        {
            this.weight = weight;
            this.temperature = temperature;
            this.pressure = pressure;
            liquid[0] = x1;
            liquid[1] = x2;
            calculatedTemperature = calculatedSolubility = double.NaN;
            DataSource = dataSource;
        }

        /// <summary>An SFE row with the values calculated for it.</summary>
        public TuningData(double weight, double T, double P, double x1, double x2, double calculatedTemperature, double calculatedSolubility)
            : this(weight, T, P, x1, x2)
        {
            this.calculatedTemperature = calculatedTemperature;
            this.calculatedSolubility = calculatedSolubility;
        }

        /// <summary>A VLE row with its liquid, vapour and overall fraction pairs.</summary>
        public TuningData(double weight, double T, double P, double liquid1, double liquid2, double vapour1, double vapour2, double overall1, double overall2)
            : this(weight, T, P, liquid1, liquid2)
        {
            vapour[0] = vapour1;
            vapour[1] = vapour2;
            overall[0] = overall1;
            overall[1] = overall2;
        }

        public double Weight { get => weight; set { weight = value; OnPropertyChanged(nameof(Weight)); } }

        public double Temperature
        {
            get => temperature;
            set { temperature = value; OnPropertyChanged(nameof(Temperature)); OnPropertyChanged(nameof(TemperatureResidual)); }
        }

        public double Pressure { get => pressure; set { pressure = value; OnPropertyChanged(nameof(Pressure)); } }

        public double LiquidComposition1 { get => liquid[0]; set => SetFraction(liquid, 0, value, nameof(LiquidComposition1), nameof(LiquidComposition2)); }
        public double LiquidComposition2 { get => liquid[1]; set => SetFraction(liquid, 1, value, nameof(LiquidComposition2), nameof(LiquidComposition1)); }
        public double VapourComposition1 { get => vapour[0]; set => SetFraction(vapour, 0, value, nameof(VapourComposition1), nameof(VapourComposition2)); }
        public double VapourComposition2 { get => vapour[1]; set => SetFraction(vapour, 1, value, nameof(VapourComposition2), nameof(VapourComposition1)); }
        public double OverallComposition1 { get => overall[0]; set => SetFraction(overall, 0, value, nameof(OverallComposition1), nameof(OverallComposition2)); }
        public double OverallComposition2 { get => overall[1]; set => SetFraction(overall, 1, value, nameof(OverallComposition2), nameof(OverallComposition1)); }

        public double CalculatedTemperature
        {
            get => calculatedTemperature;
            set { calculatedTemperature = value; OnPropertyChanged(nameof(CalculatedTemperature)); OnPropertyChanged(nameof(TemperatureResidual)); }
        }

        public double CalculatedSolubility
        {
            get => calculatedSolubility;
            set { calculatedSolubility = value; OnPropertyChanged(nameof(CalculatedSolubility)); OnPropertyChanged(nameof(SolubilityResidual)); }
        }

        /// <summary>Calculated minus measured temperature.</summary>
        public double TemperatureResidual => CalculatedTemperature - Temperature;

        /// <summary>Calculated minus measured fluid fraction of component 2.</summary>
        public double SolubilityResidual => CalculatedSolubility - LiquidComposition2;

        /// <summary>True when the row holds no measured value (the weight aside).</summary>
        public bool IsEmpty => double.IsNaN(Temperature) && double.IsNaN(Pressure) && double.IsNaN(liquid[0]) && double.IsNaN(liquid[1]) &&
            double.IsNaN(vapour[0]) && double.IsNaN(vapour[1]) && double.IsNaN(overall[0]) && double.IsNaN(overall[1]);

        /// <summary>True when temperature, pressure and both fluid fractions are present, as both SFE predictions need.</summary>
        public bool HasSfePredictionInputs => !double.IsNaN(Temperature) && !double.IsNaN(Pressure) &&
            !double.IsNaN(LiquidComposition1) && !double.IsNaN(LiquidComposition2);

        /// <summary>The source key of a literature row; null for rows the user gave.</summary>
        public string DataSource { get; private set; }

        /// <summary>The bibliography key of a literature row.</summary>
        public string BibliographyKey { get; set; }

        /// <summary>The source of a literature row, for its citation.</summary>
        public ModelSource SourceInfo { get; set; }

        /// <summary>The short label of the row's source: its source's label, else its key.</summary>
        public string SourceLabel => SourceInfo?.SourceLabel ?? DataSource;

        /// <summary>The phase a literature solubility refers to, where its source says; else null.</summary>
        public string SolubilityPhase { get; set; }

        /// <summary>A copy of the row, source included.</summary>
        public TuningData Copy() => new TuningData(weight, temperature, pressure, liquid[0], liquid[1], vapour[0], vapour[1], overall[0], overall[1])
        {
            calculatedTemperature = calculatedTemperature,
            calculatedSolubility = calculatedSolubility,
            DataSource = DataSource,
            BibliographyKey = BibliographyKey,
            SourceInfo = SourceInfo,
            SolubilityPhase = SolubilityPhase
        };

        /// <summary>A copy with components 1 and 2 exchanged.</summary>
        public TuningData Swap()
        {
            var copy = Copy();
            foreach (var pair in new[] { copy.liquid, copy.vapour, copy.overall })
                (pair[0], pair[1]) = (pair[1], pair[0]);
            return copy;
        }

        private void SetFraction(double[] pair, int index, double value, string name, string otherName)
        {
            pair[index] = value;
            if (!UnitsUpdating) pair[1 - index] = 1 - value;
            OnPropertyChanged(name);
            OnPropertyChanged(otherName);
            OnPropertyChanged(nameof(SolubilityResidual));
        }

        private void OnPropertyChanged(string name) => DllOperation.Notify(() => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name)));
    }
}
