/*
 * Code-behind for the preferences dialog, which edits two settings. Display precision is written
 * to Validation.DisplayPrecision as soon as the combo box changes, and a warning is shown only
 * when the value goes up. The user data folder row shows the folder in use plus any folder queued
 * for the next launch. Choosing a new folder goes through UserDataFolderWindow and records the
 * choice in App.NextUserDataDirectory. If that dialog asks for a restart, RestartRequested is set
 * and the window closes, so whoever opened it can act on the flag.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace ThermoFAST.WpfViews
{
    public partial class PreferencesWindow : Window
    {
        /// <summary>
        /// Called with this window as owner whenever precision is raised; the internal constructor
        /// lets another action replace the default message box.
        /// </summary>
        private readonly Action<Window> showPrecisionWarning;
        /// <summary>
        /// Set only just before the window closes itself after the folder chooser asked for a
        /// restart; it is never reset to false.
        /// </summary>
        internal bool RestartRequested { get; private set; }

        public PreferencesWindow() : this(ShowPrecisionWarning) { }

        internal PreferencesWindow(Action<Window> showPrecisionWarning)
        {
            this.showPrecisionWarning = showPrecisionWarning;
            InitializeComponent();
            // Range(3, 15) yields 15 values starting at 3, so the choices run from 3 to 17.
            comboBoxPrecision.ItemsSource = Enumerable.Range(3, 15);
            // A stored precision outside 3..17 leaves nothing selected. If this raises
            // Precision_SelectionChanged, the value equals the current one, so no warning is
            // shown.
            comboBoxPrecision.SelectedItem = Validation.DisplayPrecision;
            RefreshUserDataFolder();
        }

        private static void ShowPrecisionWarning(Window window)
        {
            MessageBox.Show(window, "Display precision does not reflect the accuracy of the underlying models or calculations.",
                            "Display Precision", MessageBoxButton.OK, MessageBoxImage.Exclamation);
        }

        private void RefreshUserDataFolder()
        {
            textUserDataFolder.Text = TFCalculator.UserDataDirectory;
            // The pending folder is shown only if one is queued and it differs, ignoring case,
            // from the folder in use. For example, a pending folder that differs from the current
            // one only in letter case stays hidden.
            bool showNext = App.NextUserDataDirectory != null
                && !string.Equals(App.NextUserDataDirectory, TFCalculator.UserDataDirectory,
                                  StringComparison.OrdinalIgnoreCase);
            textNextUserDataFolder.Text = showNext ? $"On next launch: {App.NextUserDataDirectory}" : "";
            textNextUserDataFolder.Visibility = showNext ? Visibility.Visible : Visibility.Collapsed;
        }

        private void ChangeUserDataFolder_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // A change already saved for the current user is read first, so the chooser opens
                // on that pending folder rather than on the folder in use.
                var location = UserDataLocation.ForCurrentUser();
                location.Read(out UserDataFolderChange change);
                string currentDirectory = TFCalculator.UserDataDirectory;
                var chooser = new UserDataFolderWindow(
                    location,
                    change?.Directory ?? currentDirectory,
                    $"ThermoFAST needs to restart to use the new data folder.\n\nCurrent folder: {currentDirectory}")
                {
                    Owner = this,
                    WindowStartupLocation = WindowStartupLocation.CenterOwner,
                };
                // Passes both the folder in use and the saved change, so the chooser can tell a
                // real change from a reselection.
                chooser.ConfigureChange(currentDirectory, change);
                if (chooser.ShowDialog() == true)
                {
                    // The choice is recorded even when no restart follows; RefreshUserDataFolder
                    // then shows it as the folder for the next launch.
                    App.NextUserDataDirectory = chooser.SelectedDirectory;
                    RefreshUserDataFolder();
                    if (chooser.RestartRequested)
                    {
                        RestartRequested = true;
                        Close();
                    }
                }
            }
            catch (Exception ex) when (UserDataLocation.IsStorageError(ex))
            {
                // Only exceptions that UserDataLocation.IsStorageError accepts are reported here;
                // any others propagate.
                MessageBox.Show(this, $"Unable to change the user data folder.\n\n{ex.Message}",
                                "ThermoFAST", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void Precision_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Ignores selections that are not an int, such as a cleared selection.
            if (!(comboBoxPrecision.SelectedItem is int newValue)) return;

            // The comparison has to run before the assignment below. For example, going from 6 to
            // 8 warns, while going from 8 to 4 does not.
            var showWarning = newValue > Validation.DisplayPrecision;
            Validation.DisplayPrecision = newValue;
            if (showWarning)
            {
                showPrecisionWarning(this);
            }
        }

        private void ButtonOK_Click(object sender, RoutedEventArgs e) => Close();
    }
}
