/*
 * Gates startup on two checks before the main window may open. First, a relaunched copy waits for
 * the process that launched it; then the user data folder is taken from the saved choice, the
 * default, or a folder dialog. StartReplacementProcess passes the current process id through
 * RestartArgument, and WaitForPreviousInstance in the new copy reads it back, so the new copy
 * continues only once the old one is gone. The session stream opened while resolving the folder
 * stays in userDataSession until OnExit disposes it. A static constructor lets dependent
 * assemblies load from the base directory or its bin subfolder.
 */
using System;
using System.Linq;
using System.Windows;
using System.Reflection;
using System.IO;
using System.Windows.Controls;
using System.Security.Policy;
using Microsoft.Web.WebView2.Core;
using System.Diagnostics;
using ThermoFAST.WpfControls;
using ThermoFAST.WpfViews;

namespace ThermoFAST
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        /// <summary>
        /// Restart marker followed by a process id, e.g. "--restart-from=4120"; only a single
        /// argument of exactly this form makes a new copy wait.
        /// </summary>
        private const string RestartArgument = "--restart-from=";

        /// <summary>
        /// Held open from startup until OnExit. It is set by StartSession, or by OpenSession with
        /// FileShare.Read when StartSession threw, and stays null if startup stopped before either
        /// ran.
        /// </summary>
        private FileStream userDataSession;

        /// <summary>
        /// True only when the folder dialog reports that it created the chosen folder; stays false
        /// when a saved or default folder is used.
        /// </summary>
        internal static bool UserDataDirectoryCreated { get; private set; }
        /// <summary>
        /// The folder for the next start: the pending change from StartSession if there is one,
        /// otherwise the folder configured now or the one picked in the dialog.
        /// </summary>
        internal static string NextUserDataDirectory { get; set; }

        protected override void OnStartup(StartupEventArgs e)
        {
            // Explicit shutdown keeps the closing of the folder dialog from ending the app while
            // startup is still deciding whether to go on.
            ShutdownMode = ShutdownMode.OnExplicitShutdown;
            // If either check fails, shutdown is requested, and both the display setup and
            // base.OnStartup are skipped. WPF loads the StartupUri window after OnStartup returns
            // whatever happened here, so StartupUri is cleared first.
            if (!WaitForPreviousInstance(e.Args) || !InitializeUserDataDirectory()) { StartupUri = null; Shutdown(); return; }
            // WPF makes the first window created, here possibly the folder dialog, the MainWindow;
            // clearing it lets the StartupUri window take that role, so OnMainWindowClose tracks
            // the right window.
            MainWindow = null;
            ShutdownMode = ShutdownMode.OnMainWindowClose;
            // Runs only after a data folder has been configured.
            DisplayPrecision.Initialize();
            base.OnStartup(e);
        }

        internal static void StartReplacementProcess()
        {
            // The new copy is the executing assembly's file, started directly rather than through
            // the shell and given the current id. This method does not end the current process;
            // the new copy waits up to 30 seconds for it to exit.
            using var current = Process.GetCurrentProcess();
            using var replacement = Process.Start(new ProcessStartInfo(Assembly.GetExecutingAssembly().Location,
                RestartArgument + current.Id)
            { UseShellExecute = false });
            if (replacement is null) { throw new InvalidOperationException("ThermoFAST could not start a new process."); }
        }

        private static bool WaitForPreviousInstance(string[] args)
        {
            // Any other argument list, or a restart argument whose id does not parse as an int,
            // means a normal start with no wait.
            if (args.Length != 1 || !args[0].StartsWith(RestartArgument, StringComparison.Ordinal) ||
                !int.TryParse(args[0].Substring(RestartArgument.Length), out int previousProcessId)) { return true; }
            try
            {
                using var current = Process.GetCurrentProcess();
                // GetProcessById throws ArgumentException when no process has that id, and the
                // catch below treats that as the old copy having already exited.
                using var previous = Process.GetProcessById(previousProcessId);
                // Waits only for a different process with the same name. A name mismatch or a
                // 30-second timeout falls through to the warning.
                if (previous.Id != current.Id &&
                    string.Equals(previous.ProcessName, current.ProcessName, StringComparison.OrdinalIgnoreCase) &&
                    previous.WaitForExit(30000)) { return true; }
            }
            catch (ArgumentException) { return true; }
            catch (InvalidOperationException) { return true; }
            catch (System.ComponentModel.Win32Exception) { }
            // Reached on a timeout, a name mismatch, the same id, or a Win32Exception; returning
            // false makes OnStartup shut down.
            MessageBox.Show("ThermoFAST could not finish restarting. Close any open ThermoFAST windows and open it again.",
                "ThermoFAST", MessageBoxButton.OK, MessageBoxImage.Warning);
            return false;
        }

        protected override void OnExit(ExitEventArgs e)
        {
            // The finally disposes the session stream even if base.OnExit throws.
            try { base.OnExit(e); }
            finally { userDataSession?.Dispose(); }
        }

        /// <summary>
        /// Returns true once a folder has been passed to TFCalculator.ConfigureUserDataDirectory,
        /// and false when startup must stop. A saved or default folder that resolves is used
        /// without asking; any other outcome falls back to the folder dialog.
        /// </summary>
        private bool InitializeUserDataDirectory()
        {
            UserDataLocation location;
            // Stays empty if StartSession throws before it is set, so the dialog then opens with
            // no folder filled in.
            string selectedDirectory = "";
            try { location = UserDataLocation.ForCurrentUser(); }
            catch (Exception ex) when (UserDataLocation.IsStorageError(ex))
            {
                MessageBox.Show("Unable to locate ThermoFAST configuration folders.\n\n" + ex.Message, "ThermoFAST",
                    MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }
            // Default dialog prompt; a storage error below replaces it with a retry message.
            string message = "Choose where ThermoFAST will store your user data. You can change this later in File → Preferences.";
            try
            {
                userDataSession = location.StartSession(out string savedDirectory, out UserDataFolderChange pendingChange,
                    out string notice);
                selectedDirectory = savedDirectory ?? UserDataLocation.DefaultDirectory;
                if (notice != null)
                {
                    MessageBox.Show(notice, "ThermoFAST: User Data Folder", MessageBoxButton.OK, MessageBoxImage.Warning);
                }
                // With no saved folder, only an existing default is accepted; a saved folder goes
                // through Validate with false. A null result from either keeps the session open
                // and falls through to the dialog.
                string startupDirectory = savedDirectory == null
                    ? location.ResolveExistingDirectory(selectedDirectory) : location.Validate(savedDirectory, false);
                if (startupDirectory is not null)
                {
                    TFCalculator.ConfigureUserDataDirectory(startupDirectory);
                    NextUserDataDirectory = pendingChange?.Directory ?? startupDirectory;
                    return true;
                }
            }
            catch (Exception ex) when (UserDataLocation.IsStorageError(ex))
            {
                message = "ThermoFAST could not load its saved data folder. Restore access and select Use Folder to retry, or choose " +
                          "another folder. Selecting a missing folder creates it.\n\n" + ex.Message;
            }
            // When StartSession threw, no session is held yet, so a read-shared one is opened
            // before the dialog; if that fails too, startup ends.
            if (userDataSession is null)
            {
                try { userDataSession = location.OpenSession(FileShare.Read); }
                catch (Exception ex) when (UserDataLocation.IsStorageError(ex))
                {
                    MessageBox.Show("Unable to open ThermoFAST's data folder settings.\n\n" + ex.Message, "ThermoFAST",
                        MessageBoxButton.OK, MessageBoxImage.Error);
                    return false;
                }
            }
            var dialog = new UserDataFolderWindow(location, selectedDirectory, message);
            // Closing the dialog without a true result ends startup.
            if (dialog.ShowDialog() != true) { return false; }
            TFCalculator.ConfigureUserDataDirectory(dialog.SelectedDirectory);
            UserDataDirectoryCreated = dialog.CreatedDirectory;
            NextUserDataDirectory = dialog.SelectedDirectory;
            return true;
        }

        static App()
        {
            AppDomain.CurrentDomain.AssemblyResolve += (sender, args) =>
            {
                string assemblyName = new AssemblyName(args.Name).Name + ".dll";
                string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, assemblyName);
                if (File.Exists(path))
                {
                    return Assembly.LoadFrom(path);
                }

                path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bin", assemblyName);
                if (File.Exists(path))
                {
                    return Assembly.LoadFrom(path);
                }

                return null;
            };
        }
    }
}
