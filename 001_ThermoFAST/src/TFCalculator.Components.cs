/*
 * The component sets and the Fluid tab's two lists: the registry of sets, the set currently shown,
 * the components selected for the mixture and those of the current set still available.
 */
using System.ComponentModel;
using System.Linq;
using ThermoFAST.PureFluid;
using Component = ThermoFAST.PureFluid.Component;

namespace ThermoFAST
{
    public partial class TFCalculator : INotifyPropertyChanged
    {
        private IComponentSet<Component> componentSet;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>The component sets the user can choose from.</summary>
        public ComponentSetCollection ComponentSets { get; private set; }

        /// <summary>
        /// The set shown on the Fluid tab; choosing one refreshes the available components.
        /// </summary>
        public IComponentSet<Component> ComponentSet
        {
            get => componentSet;
            set
            {
                componentSet = value;
                RefreshAvailableComponents();
                OnPropertyChanged(nameof(ComponentSet));
            }
        }

        /// <summary>The components selected for the mixture.</summary>
        public ComponentList SelectedComponents { get; } = new ComponentList();

        /// <summary>The components of the current set that are not selected.</summary>
        public ComponentList AvailableComponents { get; } = new ComponentList();

        /// <summary>
        /// Rebuilds the available list from the current set, less the selected components.
        /// </summary>
        public void RefreshAvailableComponents()
        {
            AvailableComponents.Items.Clear();
            foreach (var component in componentSet?.Items ?? Enumerable.Empty<Component>())
            {
                if (!SelectedComponents.Items.Contains(component))
                    AvailableComponents.Items.Add(component);
            }
        }

        /// <summary>Raises PropertyChanged for a property.</summary>
        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        partial void InitialiseComponents()
        {
            ComponentSets = new ComponentSetCollection(this);
            ComponentSet = ComponentSets.Items[0];
        }
    }
}
