/*
 * Shows the description, minimum component count and HSET flags of one BakerMayPathway in a small
 * dialog. The constructor resolves the starting pathway from its name and fills the outputs. After
 * that, the combo box writes the chosen pathway back through the TransitionType binding. On
 * DropDownClosed, UpdateContent copies the pathway's fields into the output controls, which are
 * set in code rather than bound. Closing the window returns focus to the main window.
 */
using System.ComponentModel;
using System.Windows;
using static ThermoFAST_Library_VB.PhaseTransitions;
using ThermoFAST.Utility;

namespace ThermoFAST.WpfViews
{
  public partial class SolidTransitionsInfo : Window, INotifyPropertyChanged
  {
    private BakerMayPathway _transitionType;

    public event PropertyChangedEventHandler PropertyChanged;

    public BakerMayPathway TransitionType
    {
      get => _transitionType;
      set
      {
        _transitionType = value;
        // Raises PropertyChanged so the combo box's SelectedItem binding also reflects pathways
        // set from code, such as the one chosen in the constructor.
        OnPropertyChanged("TransitionType");
      }
    }

    public SolidTransitionsInfo(string transitionType)
    {
      InitializeComponent();
      DataContext = this;
      comboBoxSolidTransitionType.ItemsSource = BakerMayPathway.Items;
      TransitionType = BakerMayPathway.FromName(transitionType);
      UpdateContent();
    }

    private void UpdateContent()
    {
      // A null pathway blanks every output rather than leaving an earlier pathway's values on
      // screen.
      if (TransitionType != null)
      {
        outputTextDescription.Text = TransitionType.Description;
        outputTextMinimumComponentCount.Content = TransitionType.MinimumComponentCount;
        outputTextCanBeHSET.Content = TransitionType.CanBeHset;
        outputTextCanBeBelowHSET.Content = TransitionType.CanBeBelowHset;
      }
      else
      {
        outputTextDescription.Text = "";
        outputTextMinimumComponentCount.Content = "";
        outputTextCanBeHSET.Content = "";
        outputTextCanBeBelowHSET.Content = "";
      }
    }

    protected void OnPropertyChanged(string name)
    {
      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
    }

    private void ComboBoxSolidTransitionType_DropDownClosed(object sender, System.EventArgs e)
    {
      UpdateContent();
    }

    private void ButtonClose_Click(object sender, RoutedEventArgs e)
    {
      this.Close();
    }

    private void Window_Closed(object sender, System.EventArgs e)
    {
      Application.Current.MainWindow?.Focus();
    }
  }
}
