/*
 * An observable collection that may be changed by calculation code on worker threads: its change
 * notifications are raised on the thread that created it, as bound views require.
 */
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Threading;

namespace ThermoFAST
{
    /// <summary>
    /// An ObservableCollection whose notifications go to the synchronisation context it was
    /// created on (the UI thread); without one they are raised directly.
    /// </summary>
    public class NativeObservableCollection<T> : ObservableCollection<T>
    {
        private readonly SynchronizationContext context = SynchronizationContext.Current;

        protected override void OnCollectionChanged(NotifyCollectionChangedEventArgs e) => Raise(() => base.OnCollectionChanged(e));

        protected override void OnPropertyChanged(PropertyChangedEventArgs e) => Raise(() => base.OnPropertyChanged(e));

        /// <summary>Sends, rather than posts, so a change is seen before the next one is made.</summary>
        private void Raise(System.Action notify)
        {
            if (context == null || context == SynchronizationContext.Current)
                notify();
            else
                context.Send(_ => notify(), null);
        }
    }
}
