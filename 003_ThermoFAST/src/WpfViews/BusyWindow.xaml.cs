/*
 * Starts as a plain indeterminate busy indicator, and EnableProgress turns it into a cancellable
 * progress display with a log. Worker threads only enqueue progress into a concurrent queue. A 100
 * ms DispatcherTimer drains that queue on the UI thread in FlushProgress and updates the status
 * text, the progress bar and the log. The Cancel button and window closing both go through
 * RequestCancellation, which calls the callback once and keeps the window open. Complete must then
 * be called on the UI thread when the work ends. It does a final flush and clears the callback,
 * which turns Cancel into Close and lets the window close.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.Text;
using System.Windows;
using System.Windows.Threading;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// A compact progress window used while PHASE executes.
    /// </summary>
    public partial class BusyWindow : Window
    {
        /// <summary>
        /// Written from worker threads and read only by FlushProgress on the UI thread, which is
        /// why it is a concurrent queue.
        /// </summary>
        private readonly ConcurrentQueue<CalculationProgress> pending = new();
        private readonly Stopwatch elapsed = new();
        private DispatcherTimer timer;
        /// <summary>
        /// Set only by EnableProgress and cleared by Complete. Whether it is null decides if the
        /// button cancels or closes and if closing the window is blocked.
        /// </summary>
        private Action requestCancel;
        /// <summary>
        /// Starts true even for the plain indicator. Only Complete sets it false.
        /// </summary>
        private bool isCalculationRunning = true;
        private bool hasProgressLog;
        /// <summary>
        /// Once set, it is never reset. It makes RequestCancellation one-shot and stops later
        /// progress messages from overwriting the cancellation status text.
        /// </summary>
        private bool cancelling;
        private string cancellationMessage;

        public bool IsCalculationRunning
        {
            get => isCalculationRunning;
            private set => isCalculationRunning = value;
        }

        /// <summary>
        /// Gets whether this window shows expandable detailed progress and cancellation controls.
        /// </summary>
        public bool HasProgressLog => hasProgressLog;

        /// <summary>
        /// Gets whether cancellation has already been requested.
        /// </summary>
        public bool IsCancellationRequested => cancelling;

        public BusyWindow()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Converts this window from a static busy indicator to a detailed cancellable phase-envelope display.
        /// </summary>
        /// <param name="cancel">Calculation cancellation callback.</param>
        /// <param name="title">Window title.</param>
        /// <param name="cancellationMessage">Message displayed after cancellation is requested.</param>
        public void EnableProgress(Action cancel, string title = "Phase Envelope Progress",
            string cancellationMessage = "Cancelling after the current flash…")
        {
            // The 620 by 220 size matches the collapsed height that DetailsExpansion_Changed
            // restores.
            hasProgressLog = true;
            requestCancel = cancel;
            this.cancellationMessage = cancellationMessage;
            Title = "ThermoFAST: " + title;
            Height = 220;
            Width = 620;
            progressDetails.Visibility = Visibility.Visible;
            progressActions.Visibility = Visibility.Visible;
            elapsed.Start();
            // A DispatcherTimer ticks on the UI dispatcher, so FlushProgress can touch controls
            // directly. The 100 ms interval batches many reports into one redraw.
            timer = new DispatcherTimer { Interval = TimeSpan.FromMilliseconds(100) };
            timer.Tick += (_, _) => FlushProgress();
            timer.Start();
        }

        private void DetailsExpansion_Changed(object sender, RoutedEventArgs e)
        {
            // Switches between 440 when expanded and 220 when collapsed, only in progress mode.
            // The plain indicator keeps its XAML size.
            if (hasProgressLog)
                Height = progressDetails.IsExpanded ? 440 : 220;
        }

        /// <summary>
        /// Queues progress from the worker thread for display on the UI thread.
        /// </summary>
        /// <param name="progress">Calculation progress.</param>
        public void ReportProgress(ThermoFAST.PhaseEnvelope.Progress progress)
        {
            // Only the PhaseStarted and PhaseImproving events pass the phase-envelope total along.
            // Every other event passes a total of 0.
            ReportProgress(new CalculationProgress(
                progress.Message,
                progress.Current,
                progress.Event == ThermoFAST.PhaseEnvelope.ProgressEvent.PhaseStarted
                    || progress.Event == ThermoFAST.PhaseEnvelope.ProgressEvent.PhaseImproving
                    ? progress.Total
                    : 0));
        }

        /// <summary>
        /// Queues progress from the worker thread for display on the UI thread.
        /// </summary>
        /// <param name="progress">Calculation-independent progress information.</param>
        public void ReportProgress(CalculationProgress progress) => pending.Enqueue(progress);

        /// <summary>
        /// Expands the detailed progress view.
        /// </summary>
        public void ShowDetails()
        {
            progressDetails.IsExpanded = true;
        }

        private void FlushProgress()
        {
            var builder = new StringBuilder();
            // Drains everything queued since the last tick. Each message becomes one log line,
            // while the status text and bar end up showing the last item dequeued. Example: three
            // queued items add three log lines, and the status shows the third message.
            while (pending.TryDequeue(out var progress))
            {
                builder.AppendLine(progress.Message);
                if (!cancelling) statusText.Text = progress.Message;
                progressBar.IsIndeterminate = !progress.IsDeterminate;
                if (!progressBar.IsIndeterminate)
                {
                    // Keeps the maximum at least 1, so a total of 0 still gives a valid range.
                    // Example: Total 0 and Current 0 set Maximum to 1 and Value to 0.
                    progressBar.Maximum = Math.Max(1, progress.Total);
                    progressBar.Value = progress.Current;
                }
            }
            // The log text is appended once per tick instead of once per message, and only when
            // something was dequeued.
            if (builder.Length > 0)
            {
                progressLog.AppendText(builder.ToString());
                progressLog.ScrollToEnd();
            }
            // The stopwatch starts only in EnableProgress and stops in Complete, so after Complete
            // this shows the final duration.
            elapsedText.Text = $"Elapsed: {elapsed.Elapsed.TotalSeconds:F1} s";
        }

        /// <summary>
        /// Requests cancellation and leaves the window open until the calculation returns.
        /// </summary>
        public void RequestCancellation()
        {
            // Returns early for the plain indicator, which has no callback, and for any repeat
            // request.
            if (requestCancel is null || cancelling) return;
            cancelling = true;
            cancelButton.IsEnabled = false;
            // The callback runs on the UI thread. The flush that follows writes messages still
            // queued into the log before the cancellation line, keeping the log in order. Because
            // cancelling is already true, those messages cannot replace the status text.
            requestCancel();
            FlushProgress();
            statusText.Text = cancellationMessage;
            progressLog.AppendText(statusText.Text + Environment.NewLine);
            progressLog.ScrollToEnd();
        }

        /// <summary>
        /// Finishes a cancellable operation and converts the Cancel button into Close.
        /// </summary>
        /// <param name="message">Final status message.</param>
        public void Complete(string message)
        {
            // The timer stops before the final flush, so no later tick can drain the queue
            // afterwards. Clearing requestCancel below makes the button close the window and lets
            // OnClosing proceed.
            IsCalculationRunning = false;
            timer?.Stop();
            elapsed.Stop();
            FlushProgress();
            requestCancel = null;
            statusText.Text = message;
            progressLog.AppendText(message + Environment.NewLine);
            progressLog.ScrollToEnd();
            progressBar.IsIndeterminate = false;
            progressBar.Value = 0;
            cancelButton.Content = "Close";
            cancelButton.IsEnabled = true;
            // In progress mode, the window closes itself only if the details are collapsed. With
            // details expanded, it stays open with a Close button so the log can be read. The
            // plain indicator is never closed here.
            if (hasProgressLog && !progressDetails.IsExpanded) Close();
        }

        /// <summary>
        /// Before Complete, this requests cancellation. After Complete, or in plain mode, it closes
        /// the window.
        /// </summary>
        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            if (requestCancel is not null)
                RequestCancellation();
            else
                Close();
        }

        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            // While a cancellable progress operation is running, closing the window is equivalent
            // to using the Cancel button: cooperatively stop the calculation and stay open until
            // the worker returns.
            if (requestCancel is not null)
            {
                RequestCancellation();
                // Cancelling the close keeps the window open while the worker finishes. Once
                // Complete clears the callback, the next close goes through.
                e.Cancel = true;
            }
            else
            {
                // Stops the timer on a real close, so no tick runs against a closed window. In
                // plain mode the timer is null.
                timer?.Stop();
            }
            base.OnClosing(e);
        }
    }
}
