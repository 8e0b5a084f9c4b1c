/*
 * The ideal-gas heat-capacity types that IdealHeatCapacityComponent and the component properties
 * window work with: the model choice, the stored override of one component, and the editable rows
 * of the reference (Helmholtz ideal part) and GERG (hyperbolic) parameter tables. Rows notify so
 * the grids show edits made in code (renumbering, resizing).
 */
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace ThermoFAST
{
    /// <summary>
    /// The ideal-gas heat-capacity correlation of a component (DLL parameter 5).
    /// </summary>
    public enum IdealHeatCapacityModel
    {
        Polynomial = 1,
        Reference,
        Gerg
    }

    /// <summary>
    /// The kind of a term of the reference ideal part; Unused pads the fixed 15-term vector.
    /// </summary>
    public enum IdealReferenceTermType
    {
        Unused = 0,
        Logarithmic,
        Power,
        PlanckEinstein
    }

    /// <summary>
    /// A user's override of one component's ideal-gas heat capacity: only the parts set are
    /// written into the DLL (model selector, polynomial ≤ 7, reference 47 and GERG 17 values).
    /// </summary>
    public class IdealHeatCapacityOverride
    {
        public int? Model { get; set; }
        public double[] Polynomial { get; set; }
        public double[] Reference { get; set; }
        public double[] Gerg { get; set; }
    }

    /// <summary>
    /// Raises PropertyChanged for the grid rows below.
    /// </summary>
    public abstract class IdealHeatCapacityRow : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void Set<T>(ref T field, T value, [CallerMemberName] string name = null)
        {
            field = value;
            Notify(name);
        }

        protected void Notify(string name) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
    }

    /// <summary>
    /// A named constant or coefficient.
    /// </summary>
    public class IdealHeatCapacityValue : IdealHeatCapacityRow
    {
        private double value;

        public string Parameter { get; set; }

        public double Value { get => value; set => Set(ref this.value, value); }
    }

    /// <summary>
    /// One term of the reference ideal part: its type, coefficient and exponent.
    /// </summary>
    public class IdealReferenceTerm : IdealHeatCapacityRow
    {
        private int index;
        private double coefficient;
        private double exponent;

        public int Index { get => index; set => Set(ref index, value); }

        public IdealReferenceTermType Type { get; set; }

        public double Coefficient { get => coefficient; set => Set(ref coefficient, value); }

        public double Exponent { get => exponent; set => Set(ref exponent, value); }
    }

    /// <summary>
    /// Term i (1..7) of the GERG ideal part, a view over the shared parameter list: nᵢ is
    /// parameter i + 2 and vᵢ parameter i + 9.
    /// </summary>
    public class IdealGergTerm : IdealHeatCapacityRow
    {
        private readonly ObservableCollection<IdealHeatCapacityValue> parameters;

        public IdealGergTerm(int index, ObservableCollection<IdealHeatCapacityValue> gergParameters)
        {
            Index = index;
            parameters = gergParameters;
        }

        public int Index { get; }

        public double Coefficient
        {
            get => parameters[Index + 2].Value;
            set { parameters[Index + 2].Value = value; Notify(nameof(Coefficient)); }
        }

        public double Exponent
        {
            get => parameters[Index + 9].Value;
            set { parameters[Index + 9].Value = value; Notify(nameof(Exponent)); }
        }
    }
}
