/*
 * The controller's tuning side: the calculator that fits binary interaction parameters, made on
 * first use and kept in the user's units from then on, and the folders of the tuning datasets
 * saved for the pair of components being tuned.
 */
using System.IO;
using System.Linq;

namespace ThermoFAST
{
    public partial class TFCalculator
    {
        private Tuning.Calculator tuningCalculator;

        /// <summary>The tuning calculator; its tables follow every change of the user's units.</summary>
        public Tuning.Calculator TuningCalculator
        {
            get
            {
                if (tuningCalculator == null)
                {
                    tuningCalculator = new Tuning.Calculator(this);
                    UserUnits.PropertyChanged += (sender, e) => tuningCalculator.UpdateUnits(UserUnits);
                }
                return tuningCalculator;
            }
        }

        /// <summary>Saved SFE datasets of the pair being tuned.</summary>
        public string TuningSfeDatasetSubdirectory => Path.Combine(TuningSfeDatasetDirectory, TuningPairDirectoryName);

        /// <summary>Saved VLE datasets of the pair being tuned.</summary>
        public string TuningVleDatasetSubdirectory => Path.Combine(TuningVleDatasetDirectory, TuningPairDirectoryName);

        /// <summary>The folder name of the tuned pair, e.g. "Carbon Dioxide + Methane", safe for a path.</summary>
        private string TuningPairDirectoryName => new string((TuningCalculator.Component1?.Name + " + " + TuningCalculator.Component2?.Name)
            .Select(c => Path.GetInvalidFileNameChars().Contains(c) ? '_' : c).ToArray());
    }
}
