/*
 * Holds one editable pseudocomponent row for a data grid. Each notifying setter stores the new
 * value in its backing field and then raises PropertyChanged with the property's own name, so the
 * bound cells refresh. The constructor stamps each instance with a sequential ID taken from a
 * static counter that every instance shares. ID and CarbonNumber are auto-properties, so changing
 * them raises no notification and a bound cell will not update on its own.
 * PseudocomponentViewModel reads these properties when it builds spreadsheet text.
 */
using System.ComponentModel;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// Defines a Pseudocomponent with its properties.
    /// </summary>
    public class PseudocomponentModel : INotifyPropertyChanged
    {
        /// <summary>
        /// Shared by every instance in the process and never reset, so IDs keep rising across all
        /// lists. Removed rows do not free their numbers. Example: if three rows are created for
        /// one list, they get 1, 2 and 3, and the first row of a later list gets 4.
        /// </summary>
        private static int Count = 0;
        private string _componentName;
        private double _moleFraction;
        private double _molarMass;
        private double _specificGravity;
        private double _criticalTemperature;
        private double _criticalPressure;
        private double _acentricFactor;
        private double _criticalDensity;
        private double _boilingPoint;
        private double _meltingPoint;
        private double _enthalpyOfFusion;
        private double _cpOfFusion;
        private double _volumeOfFusion;

        private double _paraffinMoleFraction;
        private double _isoParaffinMoleFraction;
        private double _naphtheneMoleFraction;
        private double _aromaticMoleFraction;

        public event PropertyChangedEventHandler PropertyChanged;


        /// <summary>
        /// Initializes a new instance of the <see cref="PseudocomponentModel"/> class.
        /// </summary>
        public PseudocomponentModel()
        {
            // The counter is incremented before it is assigned, so the first instance ever created
            // gets ID 1, not 0.
            Count = Count + 1;
            this.ID = Count;
        }


        /// <summary>
        /// Gets or sets an identifier for the pseudocomponent.
        /// </summary>
        public int ID { get; set; }


        /// <summary>
        /// Gets or sets the pseudocomponent name.
        /// </summary>
        public string ComponentName
        {
            get => _componentName;
            set
            {
                _componentName = value;
                // The string passed must match the property name exactly, or bound controls will
                // not refresh. There is no equality check, so assigning the same value again still
                // raises the event.
                OnPropertyChanged("ComponentName");
            }
        }

        /// <summary>
        /// Gets or sets the pseudocomponent type (Normal/Solid).
        /// </summary>
        public string ComponentType
        {
            // The backing field starts as "Normal" (see its declaration below). The setter accepts
            // any string, not only the two values named in the summary.
            get => _componentType;
            set
            {
                _componentType = value;
                OnPropertyChanged("ComponentType");
            }
        }

        /// <summary>
        /// Gets or sets the pseudocomponent solid property model if ComponentType == "Solid".
        /// </summary>
        public string SolidFormationName
        {
            // The default model name is set where the backing field is declared. It is kept even
            // while ComponentType is "Normal".
            get => _solidFormationName;
            set
            {
                _solidFormationName = value;
                OnPropertyChanged("SolidFormationName");
            }
        }

        /// <summary>
        /// Gets or sets the impurity mole fraction of the pseudocomponent.
        /// </summary>
        public double MoleFraction
        {
            // No range or sum check is made here. A value outside 0 to 1, or fractions that do not
            // total one across rows, are stored as given.
            get => _moleFraction;
            set
            {
                _moleFraction = value;
                OnPropertyChanged("MoleFraction");
            }
        }

        /// <summary>
        /// Gets or sets molar mass of the pseudocomponent (unit = g/mol).
        /// </summary>
        public double MolarMass
        {
            get => _molarMass;
            set
            {
                _molarMass = value;
                OnPropertyChanged("MolarMass");
            }
        }

        /// <summary>
        /// Gets or sets specific gravity of the pseudocomponent. 
        /// </summary>
        public double SpecificGravity
        {
            get => _specificGravity;
            set
            {
                _specificGravity = value;
                OnPropertyChanged("SpecificGravity");
            }
        }

        /// <summary>
        /// Gets or sets carbon number of the pseudocomponent.
        /// </summary>
        public double CarbonNumber { get; set; }

        /// <summary>
        /// Gets or sets critical temperature of the pseudocomponent.
        /// </summary>
        public double TCrit
        {
            // The notification uses the property name "TCrit", not the backing field's name,
            // because bindings resolve by property name. The same pattern holds for PCrit, Omega,
            // DCrit and the other short names.
            get => _criticalTemperature;
            set
            {
                _criticalTemperature = value;
                OnPropertyChanged("TCrit");
            }
        }

        /// <summary>
        /// Gets or sets the critical pressure of the pseudocomponent.
        /// </summary>
        public double PCrit
        {
            get => _criticalPressure;
            set
            {
                _criticalPressure = value;
                OnPropertyChanged("PCrit");
            }
        }

        /// <summary>
        /// Gets or sets the acentric factor of the pseudocomponent.
        /// </summary>
        public double Omega
        {
            get => _acentricFactor;
            set
            {
                _acentricFactor = value;
                OnPropertyChanged("Omega");
            }
        }

        /// <summary>
        /// Gets or sets the critical density of the pseudocomponent.
        /// </summary>
        public double DCrit
        {
            get => _criticalDensity;
            set
            {
                _criticalDensity = value;
                OnPropertyChanged("DCrit");
            }
        }

        /// <summary>
        /// Gets or sets the boiling point of the pseudocomponent.
        /// </summary>
        public double TBoil
        {
            get => _boilingPoint;
            set
            {
                _boilingPoint = value;
                OnPropertyChanged("TBoil");
            }
        }

        /// <summary>
        /// Gets or sets melting point of the pseudocomponent.
        /// </summary>
        public double TMelt
        {
            get => _meltingPoint;
            set
            {
                _meltingPoint = value;
                OnPropertyChanged("TMelt");
            }
        }

        /// <summary>
        /// Gets or sets enthalpy of fusion of the pseudocomponent.
        /// </summary>
        public double HFus
        {
            get => _enthalpyOfFusion;
            set
            {
                _enthalpyOfFusion = value;
                OnPropertyChanged("HFus");
            }
        }

        /// <summary>
        /// Gets or sets specific heat capacity of fusion of the pseudocomponent.
        /// </summary>
        public double CPFus
        {
            get => _cpOfFusion;
            set
            {
                _cpOfFusion = value;
                OnPropertyChanged("CPFus");
            }
        }

        /// <summary>
        /// Gets or sets volume of fusion of the pseudocomponent.
        /// </summary>
        public double VFus
        {
            get => _volumeOfFusion;
            set
            {
                _volumeOfFusion = value;
                OnPropertyChanged("VFus");
            }
        }

        /// <summary>
        /// Gets or sets mole fraction of the paraffin portion of the pseudocomponent.
        /// </summary>
        public double ParaffinMoleFraction
        {
            // The four type fractions are independent setters. Nothing here forces them to sum to
            // one, and changing one does not adjust the others.
            get => _paraffinMoleFraction;
            set
            {
                _paraffinMoleFraction = value;
                OnPropertyChanged("ParaffinMoleFraction");
            }
        }

        /// <summary>
        /// Gets or sets mole fraction of the iso-paraffin portion of the pseudocomponent.
        /// </summary>
        public double IsoParaffinMoleFraction
        {
            get => _isoParaffinMoleFraction;
            set
            {
                _isoParaffinMoleFraction = value;
                OnPropertyChanged("IsoParaffinMoleFraction");
            }
        }

        /// <summary>
        /// Gets or sets mole fraction of the naphthene portion of the pseudocomponent.
        /// </summary>
        public double NaphtheneMoleFraction
        {
            get => _naphtheneMoleFraction;
            set
            {
                _naphtheneMoleFraction = value;
                OnPropertyChanged("NaphtheneMoleFraction");
            }
        }

        /// <summary>
        /// Gets or sets mole fraction of the aromatic portion of the pseudocomponent.
        /// </summary>
        public double AromaticMoleFraction
        {
            get => _aromaticMoleFraction;
            set
            {
                _aromaticMoleFraction = value;
                OnPropertyChanged("AromaticMoleFraction");
            }
        }

        /// <summary>
        /// A plain notifying bool flag. This class only stores it and raises the change; it never
        /// reads it. The same holds for the two flags that follow.
        /// </summary>
        private bool _MWInputText;
        /// <summary>
        /// Gets or sets the MWInputText.
        /// </summary>
        public bool MWInputText
        {
            get => _MWInputText;
            set
            {
                _MWInputText = value;
                OnPropertyChanged("MWInputText");
            }
        }

        private bool _SGInputText;
        /// <summary>
        /// Gets or sets the SGInputText.
        /// </summary>
        public bool SGInputText
        {
            get => _SGInputText;
            set
            {
                _SGInputText = value;
                OnPropertyChanged("SGInputText");
            }
        }

        private bool _CNInputText;
        /// <summary>
        /// Gets or sets the CNInputText.
        /// </summary>
        public bool CNInputText
        {
            get => _CNInputText;
            set
            {
                _CNInputText = value;
                OnPropertyChanged("CNInputText");
            }
        }

        /// <summary>
        /// Field initializers run before the constructor body, so every new row starts as "Normal"
        /// with the default solid model name already set.
        /// </summary>
        private string _componentType = "Normal";
        private string _solidFormationName = "Won (1986)";

		/// <summary>
		/// The null-conditional invoke makes this a no-op when nothing is subscribed. It also reads
		/// the delegate once, so the handler list cannot become null between the check and the
		/// call.
		/// </summary>
		protected void OnPropertyChanged(string name)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }
}
