/*
 * A dialog for choosing the user data folder, typed in or picked with a Windows Forms folder
 * browser. By default, confirming validates the folder and saves it. After ConfigureChange it
 * compares the choice with the active folder, offers to copy, move or leave files, and saves a
 * UserDataFolderChange, with Later and Restart Now buttons. On success it sets SelectedDirectory,
 * CreatedDirectory and DialogResult; storage errors appear in red and keep the dialog open.
 */
using System;
using System.IO;
using System.Windows;
using WinForms = System.Windows.Forms;

namespace ThermoFAST.WpfViews
{
    public partial class UserDataFolderWindow : Window
    {
        private readonly UserDataLocation location;
        /// <summary>
        /// Null unless ConfigureChange ran; UseFolder_Click then never treats the choice as a
        /// change.
        /// </summary>
        private string currentDirectory;

        public string SelectedDirectory { get; private set; }

        public bool CreatedDirectory { get; private set; }

        internal bool RestartRequested { get; private set; }

        internal UserDataFolderWindow(
            UserDataLocation location,
            string initialDirectory,
            string explanation)
        {
            this.location = location;
            InitializeComponent();
            textFolder.Text = initialDirectory;
            textExplanation.Text = explanation;
        }

        /// <summary>
        /// Switches the dialog into change mode. The transfer choice from pending is preselected,
        /// and Copy stays checked when pending is null or asks for a copy.
        /// </summary>
        internal void ConfigureChange(string activeDirectory, UserDataFolderChange pending)
        {
            currentDirectory = activeDirectory;
            buttonRestartNow.Visibility = Visibility.Visible;
            buttonUseFolder.Content = "Later";

            // If HasData throws a storage error, the transfer options stay hidden, so
            // UseFolder_Click saves any change with no transfer.
            try
            {
                if (!UserDataMigration.HasData(currentDirectory))
                {
                    textSourceStatus.Text =
                        "The current folder is empty. ThermoFAST can still transfer settings saved when it closes.";
                    textSourceStatus.Visibility = Visibility.Visible;
                }

                transferOptions.Visibility = Visibility.Visible;
                if (pending?.Transfer == UserDataTransfer.Move)
                    moveFiles.IsChecked = true;
                if (pending?.Transfer == UserDataTransfer.None)
                    leaveFiles.IsChecked = true;
            }
            catch (Exception ex) when (UserDataLocation.IsStorageError(ex))
            {
                textSourceStatus.Text =
                    "ThermoFAST could not read the current folder. You can switch folders without transferring files.";
                textSourceStatus.Visibility = Visibility.Visible;
            }
        }

        private void Browse_Click(object sender, RoutedEventArgs e)
        {
            using (var dialog = new WinForms.FolderBrowserDialog
            {
                Description = "Choose a dedicated ThermoFAST user data folder",
                SelectedPath = textFolder.Text,
                ShowNewFolderButton = true
            })
            {
                if (dialog.ShowDialog() == WinForms.DialogResult.OK)
                    textFolder.Text = dialog.SelectedPath;
            }
        }

        private void UseFolder_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                string normalized = UserDataLocation.Normalize(textFolder.Text);
                // The comparison ignores case, so "C:\Data" and "c:\data" count as the same folder
                // and no change is recorded.
                bool changed = currentDirectory != null
                    && !string.Equals(currentDirectory, normalized, StringComparison.OrdinalIgnoreCase);
                UserDataTransfer transfer = UserDataTransfer.None;
                if (changed && transferOptions.Visibility == Visibility.Visible)
                {
                    if (copyFiles.IsChecked == true)
                        transfer = UserDataTransfer.Copy;
                    if (moveFiles.IsChecked == true)
                        transfer = UserDataTransfer.Move;
                }

                // Source and target paths are checked only when files will actually be copied or
                // moved.
                if (transfer != UserDataTransfer.None)
                    UserDataMigration.ValidatePaths(currentDirectory, normalized);

                // Checked before Validate runs, so CreatedDirectory shows whether the folder
                // already existed when the user confirmed.
                bool existed = Directory.Exists(normalized);
                location.Validate(normalized, true);
                if (changed)
                {
                    location.Save(
                        currentDirectory,
                        new UserDataFolderChange(normalized, transfer));
                    // Both buttons share this handler: Restart Now sets RestartRequested, while
                    // Later saves the same change without it.
                    RestartRequested = sender == buttonRestartNow;
                }
                else
                {
                    // Outside change mode, or when the same folder is chosen again, the folder is
                    // saved directly with no pending change.
                    location.Save(normalized);
                }
                SelectedDirectory = normalized;
                CreatedDirectory = !existed;
                DialogResult = true;
            }
            catch (Exception ex) when (UserDataLocation.IsStorageError(ex))
            {
                textError.Text = "Unable to use this folder or save its location. " + ex.Message;
            }
        }
    }
}
