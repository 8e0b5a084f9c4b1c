/*
 * Lets the user pick a hydrate inhibitor and its amount, and list dissolved electrolytes, then
 * writes both into the shared TFCalculator. The constructor loads the inhibitor list and fourteen
 * electrolyte rows, along with any concentrations and basis already stored in the calculator, so
 * the grid shows the last entries. The Activity handler packs the non-zero rows into the
 * calculator's electrolyte arrays, runs the activity calculation and copies a valid result into
 * Activity. OK adds the inhibitor to the user mixture when a fraction was typed, and always stores
 * Activity as the hydrate water activity. Cancel writes neither, though an earlier Activity run
 * has already changed the calculator's electrolyte data.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Navigation;
using Caliburn.Micro;
using ThermoFAST.HydrateInhibitor;
using ThermoFAST.Physical;
using ThermoFAST.PureFluid;
using ThermoFAST.Utility;

#endregion

namespace ThermoFAST.WpfViews
{
    public partial class InhibitorCalculatorWindow : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Shared calculator: the window reads its inhibitor and electrolyte state on open and
        /// writes back into it, so changes outlive the window.
        /// </summary>
        private readonly TFCalculator calculator;

        private string _component;

        public string SelectedInhibitor
        {
            get => _component;
            set
            {
                _component = value;
                OnPropertyChanged("SelectedInhibitor");
            }
        }

        /// <summary>
        /// NaN until set; the constructor overwrites Activity from the calculator, while Fraction
        /// stays NaN until the user types.
        /// </summary>
        private double _fraction = double.NaN;
        private double _activity = double.NaN;
        private UnitBasis _basis;
        private UnitBasis _electrolyteBasis;

        public UnitBasis Basis
        {
            get => _basis;
            set
            {
                _basis = value;
                OnPropertyChanged("Basis");
            }
        }

        public double Fraction
        {
            get => _fraction;
            set
            {
                _fraction = value;
                OnPropertyChanged("Fraction");
            }
        }

        public UnitBasis ElectrolyteBasis
        {
            get => _electrolyteBasis;
            set
            {
                _electrolyteBasis = value;
                OnPropertyChanged("ElectrolyteBasis");
            }
        }

        public double Activity
        {
            get => _activity;
            set
            {
                _activity = value;
                OnPropertyChanged("Activity");
            }
        }

        /// <summary>
        /// Name list from the calculator; the constructor indexes its first 14 entries, so it must
        /// hold at least that many.
        /// </summary>
        private readonly List<string> electrolytesList;

        /// <summary>
        /// Expects at least one inhibitor and at least 14 electrolyte names, or the indexing below
        /// throws.
        /// </summary>
        public InhibitorCalculatorWindow(TFCalculator calculator)
        {
            this.InitializeComponent();
            // The window binds to itself, but the data grid gets its own ElectrolyteViewModel
            // below, so the grid's Electrolytes binding resolves there.
            this.DataContext = this;

            this.calculator = calculator;

            this.comboBoxComponent.ItemsSource = calculator.HydrateInhibitorCalculator.HydrateInhibitors;
            SelectedInhibitor = calculator.HydrateInhibitorCalculator.HydrateInhibitors[0];
            this.dataGridElectrolytes.DataContext = new ElectrolyteViewModel();
            var context = this.dataGridElectrolytes.DataContext as ElectrolyteViewModel;
            electrolytesList = this.calculator.HydrateInhibitorCalculator.Electrolytes;
            // Fixed at 14 rows; ButtonActivity_Click sizes its arrays to 14 as well, so the row
            // count and those arrays must stay in step.
            for (var i = 0; i < 14; i++)
            {
                context.Electrolytes.Add(new ElectrolyteModel() { ElectrolyteName = electrolytesList[i] });
            }
            // Restores earlier entries. The calculator stores percent and the grid shows a
            // fraction, so 5.0 stored becomes 0.05. Names are matched exactly, the first match
            // wins, and a stored name not among the 14 rows is skipped.
            if (this.calculator.HydrateInhibitorCalculator.NumberElectrolytes > 0)
            {
                for (var j = 0; j < this.calculator.HydrateInhibitorCalculator.NumberElectrolytes; j++)
                {
                    var electrolyte = this.calculator.HydrateInhibitorCalculator.ElectrolyteNames[j];
                    var concentration = this.calculator.HydrateInhibitorCalculator.ElectrolyteConcentration[j];
                    for (var k = 0; k < 14; k++)
                    {
                        if (context.Electrolytes[k].ElectrolyteName == electrolyte)
                        {
                            context.Electrolytes[k].ElectrolyteFraction = concentration * .01;
                            break;
                        }
                    }
                }
            }
            this.comboBoxBasis.ItemsSource = UnitBasis.Items;
            // The inhibitor basis always starts at Mass, whatever basis was used last.
            this.Basis = UnitBasis.Mass;
            this.comboBoxElectrolyteBasis.ItemsSource = UnitBasis.Items;
            // MolFraction shows as Molar; any other stored basis, including Unknown, shows as
            // Mass.
            this.ElectrolyteBasis = calculator.HydrateInhibitorCalculator.IUnitsElectrolytes ==
                                    ConcentrationBasis.MolFraction
                                        ? UnitBasis.Molar
                                        : UnitBasis.Mass;
            this.Activity = this.calculator.HydrateCalculator.WaterActivity;
        }

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string name)
        {
            // Copying the delegate first means a subscriber removed after the null check cannot
            // cause a call on null.
            var handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(name));
            }
        }

        #endregion INotifyPropertyChanged Members

        #region Click methods

        private void ButtonCancel_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// The inhibitor is added only when the fraction box holds text, and AddToUserMixture
        /// changes the mixture at once. An empty activity box means water activity 1.0, pure water.
        /// Otherwise the bound Activity is written even if no activity run took place.
        /// </summary>
        private void ButtonOk_Click(object sender, RoutedEventArgs e)
        {
            if (!string.IsNullOrEmpty(this.textboxFraction.Text))
            {
                this.calculator.HydrateInhibitorCalculator.Inhibitor =
                    (PureFluid.Component)BuiltinComponent.FromName(this.SelectedInhibitor);
                this.calculator.HydrateInhibitorCalculator.Basis = this.Basis;
                this.calculator.HydrateInhibitorCalculator.Fraction = this.Fraction;
                this.calculator.HydrateInhibitorCalculator.AddToUserMixture();
                Misc.ProcessMessages(this.calculator.Messages);
            }
            if (string.IsNullOrEmpty(this.textboxActivity.Text))
                this.Activity = 1.0;
            this.calculator.HydrateCalculator.WaterActivity = this.Activity;
            this.Close();
        }

        #endregion Click methods

        #region TextBox keydown

        /// <summary>
        /// Return only moves focus to OK; it does not press the button.
        /// </summary>
        private void TextBoxFraction_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                this.buttonOk.Focus();
            }
        }

        private void TextBoxActivity_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                this.buttonOk.Focus();
            }
        }

        /// <summary>
        /// Return moves focus to the Activity button, so the computation still needs an explicit
        /// press.
        /// </summary>
        private void TextBoxElectrolyteFraction_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                this.buttonActivity.Focus();
            }
        }

        #endregion TextBox keydown

        #region Electrolytes

        /// <summary>
        /// Only rows with a non-zero fraction are sent, packed to the front. With NaCl at 0.05 and
        /// KCl at 0, only NaCl goes, as 5.0 percent, and NumberElectrolytes becomes 1.
        /// </summary>
        private void ButtonActivity_Click(object sender, RoutedEventArgs e)
        {
            var electrolytes = new string[14];
            var concentration = new double[14];
            var counter = 0;
            var basis = ConcentrationBasis.Unknown;
            foreach (ElectrolyteModel electrolyte in this.dataGridElectrolytes.ItemsSource)
            {
                if (electrolyte.ElectrolyteFraction != 0.0)
                {
                    electrolytes[counter] = electrolyte.ElectrolyteName;
                    concentration[counter] = electrolyte.ElectrolyteFraction * 100.0;
                    counter++;
                }
            }

            // Mass maps to WeightPercent and Molar to MolFraction, the reverse of the
            // constructor's mapping; any other basis stays Unknown.
            if (ElectrolyteBasis == UnitBasis.Mass)
                basis = ConcentrationBasis.WeightPercent;
            else if (ElectrolyteBasis == UnitBasis.Molar)
                basis = ConcentrationBasis.MolFraction;
            var count = counter;
            // Slots past count in the calculator's arrays keep their old values;
            // NumberElectrolytes is what bounds the entries the constructor later reads back.
            for (var i = 0; i < count; i++)
            {
                this.calculator.HydrateInhibitorCalculator.ElectrolyteNames[i] = electrolytes[i];
                this.calculator.HydrateInhibitorCalculator.ElectrolyteConcentration[i] = concentration[i];
            }
            this.calculator.HydrateInhibitorCalculator.IUnitsElectrolytes = basis;
            this.calculator.HydrateInhibitorCalculator.NumberElectrolytes = count;
            this.calculator.HydrateInhibitorCalculator.RunActivity();
            Misc.ProcessMessages(this.calculator.Messages);
            // On invalid output Activity keeps its previous value, so a failed run leaves the
            // activity box unchanged after the messages are shown.
            if (this.calculator.HydrateInhibitorCalculator.OutputValid)
                this.Activity = this.calculator.HydrateInhibitorCalculator.WaterActivity;
        }

        #endregion Electrolytes

        #region Closing

        /// <summary>
        /// MainWindow can be null, hence the null-conditional call.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            System.Windows.Application.Current.MainWindow?.Focus();
        }

        #endregion Closing

        #region Click Event Handlers

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            // Starting a process from a URL relies on shell execution, the .NET Framework default,
            // to open it with the system's default handler.
            Process.Start(new ProcessStartInfo(e.Uri.AbsoluteUri));
            e.Handled = true;
        }

        /// <summary>
        /// A ContextMenu sits outside the grid's visual tree and does not inherit its DataContext,
        /// so the grid's view model is copied in on every open.
        /// </summary>
        public void OnContextMenuOpened(object sender, RoutedEventArgs args)
        {
            (sender as ContextMenu).DataContext = dataGridElectrolytes.DataContext;
        }
        #endregion Click Event Handlers
    }

    /// <summary>
    /// One grid row. The fraction defaults to 0, which ButtonActivity_Click treats as an
    /// electrolyte that is not present.
    /// </summary>
    public class ElectrolyteModel : INotifyPropertyChanged
    {
        private string _electrolyteName;

        public string ElectrolyteName
        {
            get => _electrolyteName;
            set
            {
                _electrolyteName = value;
                OnPropertyChanged("ElectrolyteName");
            }
        }

        private double _electrolyteFraction;

        public double ElectrolyteFraction
        {
            get => _electrolyteFraction;
            set
            {
                _electrolyteFraction = value;
                OnPropertyChanged("ElectrolyteFraction");
            }
        }

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string name)
        {
            var handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(name));
            }
        }

        #endregion INotifyPropertyChanged Members
    }

    /// <summary>
    /// Holds the grid rows; BindableCollection raises collection change notifications, so rows
    /// added in the window constructor appear in the grid.
    /// </summary>
    public class ElectrolyteViewModel : Screen
    {
        private BindableCollection<ElectrolyteModel> _electrolytes;

        public BindableCollection<ElectrolyteModel> Electrolytes
        {
            get => _electrolytes;
            set
            {
                _electrolytes = value;
                this.NotifyOfPropertyChange(() => Electrolytes);
            }
        }

        public ElectrolyteViewModel()
        {
            // Created here so the window constructor can add rows as soon as the view model
            // exists.
            _electrolytes = new BindableCollection<ElectrolyteModel>();
        }
    }
}
