/*
 * One component of a mixture: the pure component it is, the alias it goes by in the mixture (the
 * key of its overrides), its amount (weight), whether it may form a solid, its place in the mixture
 * (Index) and in the DLL's feed (DllIndex), and the attributes the DLL resolved for it when the
 * feed was last loaded.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using ThermoFAST.PureFluid;
using Component = ThermoFAST.PureFluid.Component;

namespace ThermoFAST.Mixture
{
    /// <summary>
    /// A component of a mixture with its amount.
    /// </summary>
    public class MixtureComponent : INotifyPropertyChanged
    {
        private string alias;
        private double weight;
        private bool canFormSolid;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// A component with its amount and whether it may form a solid.
        /// </summary>
        public MixtureComponent(Component fluidComponent, double weight, bool canFormSolid)
        {
            FluidComponent = fluidComponent;
            alias = fluidComponent.DisplayName;
            this.weight = weight;
            this.canFormSolid = canFormSolid;
        }

        /// <summary>The pure component.</summary>
        public Component FluidComponent { get; }

        /// <summary>The name of the component in this mixture; overrides are kept by it.</summary>
        public string Alias { get => alias; set => Set(ref alias, value); }

        /// <summary>The amount (weight) of the component.</summary>
        public double Weight { get => weight; set => Set(ref weight, value); }

        /// <summary>Whether the component may form a solid phase.</summary>
        public bool CanFormSolid { get => canFormSolid; set => Set(ref canFormSolid, value); }

        /// <summary>The name of the component.</summary>
        public string Name => FluidComponent.Name;

        /// <summary>The name of the component set the component belongs to.</summary>
        public string ComponentSet => FluidComponent.ComponentSetName;

        /// <summary>The 0-based position in the mixture.</summary>
        public int Index { get; internal set; }

        /// <summary>The 1-based position in the DLL's feed (built-in components first).</summary>
        public int DllIndex { get; internal set; }

        /// <summary>The molar mass, with the user's override (property 5) if there is one.</summary>
        public double MolarMass => Owner != null && Owner.ComponentPropertyOverrides.TryGetValue(Alias, out var overrides)
            && overrides.TryGetValue(5, out var molarMass) ? molarMass.OverrideValue : FluidComponent.MolarMass;

        /// <summary>The mixture the component was added to.</summary>
        internal Mixture Owner { get; set; }

        /// <summary>What the DLL resolved for the component at the last feed; null before.</summary>
        public ResolvedAttributes ResolvedAttributes { get; internal set; }

        public override string ToString() => Alias;

        private void Set<T>(ref T field, T value, [CallerMemberName] string name = null)
        {
            if (EqualityComparer<T>.Default.Equals(field, value)) return;
            field = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }

    /// <summary>
    /// A component's integer parameters and property vectors as the DLL resolved them.
    /// </summary>
    public class ResolvedAttributes
    {
        private readonly Dictionary<int, int> parameters;
        private readonly Dictionary<int, double[]> vectors;

        public ResolvedAttributes(Dictionary<int, int> parameters, Dictionary<int, double[]> vectors)
        {
            this.parameters = parameters;
            this.vectors = vectors;
        }

        /// <summary>Integer parameter attribute (5: the ideal-gas heat-capacity model).</summary>
        public int GetParameter(int attribute) => parameters[attribute];

        /// <summary>A copy of property vector attribute (1 polynomial, 2 reference, 3 GERG).</summary>
        public double[] GetVector(int attribute) => vectors[attribute].ToArray();
    }
}
