/*
 * A grid row for one component found by the lookup window. It exposes display strings taken from
 * Component and a selection flag whose changes also update the Add/Remove button label.
 */
using System.ComponentModel;
using ThermoFAST.PureFluid;
using Component = ThermoFAST.PureFluid.Component;

namespace ThermoFAST.WpfViews
{
    public class ComponentLookupResult : INotifyPropertyChanged
    {
        private bool isSelected;

        public ComponentLookupResult(Component component, string synonym, bool isSelected)
        {
            Component = component;
            Synonym = synonym;
            // Writes the field directly, so no PropertyChanged event fires during construction.
            this.isSelected = isSelected;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public Component Component { get; }
        public string ComponentName => Component.Name;
        public string ComponentSetName => Component.ComponentSet?.Name ?? "";
        /// <summary>
        /// Blank or whitespace values show as "N/A"; Formula below does the same.
        /// </summary>
        public string CasRegistryNumber => string.IsNullOrWhiteSpace(Component.CasRegistryNumber) ? "N/A" : Component.CasRegistryNumber;
        public string Formula => string.IsNullOrWhiteSpace(Component.ChemicalFormula) ? "N/A" : Component.ChemicalFormula;
        public string TypeIndexSuffix => Component.TypeIndexSuffix;
        public bool IsSelected
        {
            get => isSelected;
            set
            {
                // Raises events only on a real change. It raises two because ActionLabel is
                // derived from IsSelected.
                if (isSelected != value)
                {
                    isSelected = value;
                    OnPropertyChanged(nameof(IsSelected));
                    OnPropertyChanged(nameof(ActionLabel));
                }
            }
        }
        /// <summary>
        /// Changes to Synonym raise no notification, so the grid picks up a new value only when it
        /// refreshes.
        /// </summary>
        public string Synonym { get; set; }
        public string ActionLabel => IsSelected ? "Remove" : "Add";

        private void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
