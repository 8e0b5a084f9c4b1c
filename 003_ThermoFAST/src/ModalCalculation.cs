/*
 * Runs one calculation at a time behind a modal BusyWindow shown over its owner. Run refuses to
 * start while another run is active and disables every other enabled window. When the dialog
 * loads, Run calls prepare on the UI thread and then starts a BackgroundWorker with calculate.
 * Progress reports and completion arrive through the worker events at one finish step. That step
 * publishes results only after an uncancelled, error-free run and shows any failure in the dialog.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using ThermoFAST.WpfViews;

namespace ThermoFAST
{
    /// <summary>
    /// Runs every modal calculation through one progress dialog and one disabling policy so a
    /// visible owner can never leave an unowned progress window active or several workers racing.
    /// </summary>
    internal static class ModalCalculation
    {
        /// <summary>
        /// Set for the whole of one Run call and cleared in its finally block, so a second call
        /// made while the dialog is open finds it here.
        /// </summary>
        private static BusyWindow activeWindow;

        /// <summary>
        /// Starts a calculation. The caller owns user interaction; calculate must not read mutable
        /// WPF controls or execute on the dispatcher after this method returns.
        /// </summary>
        public static bool Run(Window owner, string title, Action prepare,
            DoWorkEventHandler calculate, Action publish, Action<BusyWindow> reportMessages = null)
        {
            // Throws when called off the owner's UI thread, which the window scan, the disabling
            // and ShowDialog all need.
            owner.Dispatcher.VerifyAccess();

            // Only one calculation may run at a time; bring the running one to the front instead.
            var active = activeWindow ?? Application.Current.Windows.Cast<Window>().FirstOrDefault(
                window => window.IsLoaded &&
                    ((window as BusyWindow)?.IsCalculationRunning == true || window is CalculationProgressWindow));
            if (active != null)
            {
                active.Activate();
                // False tells the caller that nothing started, so prepare, calculate and publish
                // are never called.
                return false;
            }

            var progress = new BusyWindow { Owner = owner, WindowStartupLocation = WindowStartupLocation.CenterOwner };
            var worker = new BackgroundWorker { WorkerReportsProgress = true, WorkerSupportsCancellation = true };
            activeWindow = progress;
            progress.EnableProgress(worker.CancelAsync, title, "Cancelling after the current calculation…");
            worker.DoWork += calculate;
            // Workers may report plain percentages; calculations with deterministic plans pass a
            // structured progress object instead.
            worker.ProgressChanged += (sender, args) => progress.ReportProgress(
                args.UserState as CalculationProgress ??
                new CalculationProgress($"Calculation progress: {args.ProgressPercentage}%", args.ProgressPercentage, 100));

            bool finished = false;
            // Reached either from RunWorkerCompleted or directly from the Loaded handler when the
            // worker never starts; the finished flag makes a second call do nothing.
            Action<RunWorkerCompletedEventArgs> finish = args =>
            {
                if (finished) return;
                finished = true;
                // A cancel requested in the dialog counts even if the worker ran to completion, so
                // its results are not published.
                bool cancelled = args.Cancelled || progress.IsCancellationRequested;
                var error = args.Error;
                // Exceptions from publish or reportMessages become the reported error instead of
                // escaping the event handler.
                try
                {
                    if (!cancelled && error == null)
                        publish();
                    reportMessages?.Invoke(progress);
                }
                catch (Exception exception)
                {
                    error = exception;
                }
                if (error != null)
                {
                    progress.ShowDetails();
                    progress.ReportProgress(new CalculationProgress(error.Message, 0, 0));
                }
                worker.Dispose();
                progress.Complete(error != null ? "Calculation failed" : cancelled ? "Calculation cancelled" : "Calculation finished");
            };
            worker.RunWorkerCompleted += (sender, args) => finish(args);

            // Paint the dialog first, then prepare the input and start the worker.
            progress.Loaded += (sender, args) =>
            {
                try
                {
                    prepare();
                    // A cancel pressed while prepare ran skips the worker entirely and finishes as
                    // cancelled.
                    if (progress.IsCancellationRequested)
                        finish(new RunWorkerCompletedEventArgs(null, null, true));
                    else
                        worker.RunWorkerAsync();
                }
                catch (Exception exception)
                {
                    finish(new RunWorkerCompletedEventArgs(null, exception, false));
                }
            };
            // Windows WPF does not disable other application windows when a modal owner is used.
            // Temporarily disable every enabled peer window, then enable them again.
            var blocked = Application.Current.Windows
                .Cast<Window>()
                .Where(window => window != progress && window.IsEnabled)
                .ToArray();
            try
            {
                // SetCurrentValue changes the effective value without replacing a binding on
                // IsEnabled.
                foreach (var window in blocked)
                    window.SetCurrentValue(UIElement.IsEnabledProperty, false);
                progress.ShowDialog();
            }
            finally
            {
                // Only the windows disabled above are enabled again, so windows that were already
                // disabled stay disabled.
                foreach (var window in blocked)
                    window.SetCurrentValue(UIElement.IsEnabledProperty, true);
                activeWindow = null;
                // If the dialog closed before finish ran, the worker is still disposed here.
                if (!finished)
                    worker.Dispose();
            }
            // True means a dialog was shown, whatever the calculation's outcome.
            return true;
        }
    }
}
