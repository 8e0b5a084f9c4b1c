/*
 * Shows a BackgroundWorker's progress and lets the user cancel it. AttachWorker stores the worker
 * and enables cancellation on it. ProgressChanged matches the worker's event signature and copies
 * the percentage into the bar. The cancel button requests cancellation once.
 */
using System.ComponentModel;
using System.Windows;

namespace ThermoFAST.WpfViews
{
    public partial class CalculationProgressWindow : Window
    {
        private BackgroundWorker backgroundWorker;

        public bool IsCancellationRequested { get; private set; }

        public CalculationProgressWindow()
        {
            this.InitializeComponent();
        }

        public void AttachWorker(BackgroundWorker worker)
        {
            this.backgroundWorker = worker;

            if (this.backgroundWorker != null)
            {
                this.backgroundWorker.WorkerSupportsCancellation = true;
            }
        }

        /// <summary>
        /// The ProgressBar coerces values outside its 0 to 100 range to the nearest limit.
        /// </summary>
        public void ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            this.progressBar.Value = e.ProgressPercentage;
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            // The early return covers a missing worker and repeat clicks, so CancelAsync runs at
            // most once. The worker must still check CancellationPending in order to stop.
            if (this.backgroundWorker == null || !this.backgroundWorker.WorkerSupportsCancellation || this.IsCancellationRequested)
            {
                return;
            }

            this.IsCancellationRequested = true;
            this.cancelButton.IsEnabled = false;
            this.statusText.Text = "Cancelling...";
            this.backgroundWorker.CancelAsync();
        }
    }
}
