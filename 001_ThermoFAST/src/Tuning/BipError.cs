/*
 * Stores the BIP/error pairs found during BIP optimisation and exposes them twice: Items for the
 * interface and ItemsAsync for worker code. Workers fill ItemsAsync with ClearAsync and AddAsync,
 * and RefreshItems moves those same objects into Items; RefreshItemsAsync goes the other way. Each
 * pair raises PropertyChanged through DllOperation.Notify whenever one of its values is set.
 */
using System.ComponentModel;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace ThermoFAST.Tuning
{
    /// <summary>
    /// Stores a single BIP value and its error value during BIP optimisation over BIP ranges.
    /// </summary>
    public class BipError : INotifyPropertyChanged
    {
        /// <summary>
        /// Fired when a property of this class changes.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        private double _bip;
        /// <summary>
        /// The BIP value.
        /// </summary>
        public double Bip
        {
            get
            {
                return _bip;
            }
            set
            {
                // Raises PropertyChanged on every assignment, even when the value is unchanged.
                _bip = value;
                OnPropertyChanged("Bip");
            }
        }

        private double _error;
        /// <summary>
        /// The error from tuning experimental data, corresponding to the BIP value.
        /// </summary>
        public double Error
        {
            get
            {
                return _error;
            }
            set
            {
                _error = value;
                OnPropertyChanged("Error");
            }
        }

        /// <summary>
        /// Create a new BipError pair.
        /// </summary>
        /// <param name="bip">The BIP value</param>
        /// <param name="error">The error value associated with the BIP</param>
        public BipError(double bip, double error)
        {
            // Assigns through the properties, so each value also goes through OnPropertyChanged.
            Bip = bip;
            Error = error;
        }

        /// <summary>
        /// Fires the PropertyChanged event on this class.
        /// </summary>
        protected void OnPropertyChanged(string name)
        {
            // The notification goes through DllOperation.Notify instead of invoking the event
            // directly. The handler is read inside the lambda with a null-conditional call, so
            // having no subscribers raises nothing.
            DllOperation.Notify(() => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name)));
        }
    }

    /// <summary>
    /// Implements a table of multiple BipError values, representing one row per encountered solution.
    /// </summary>
    public class BipErrorTable
    {
        /// <summary>
        /// Gets the number of items stored.
        /// </summary>
        public int Count => Items.Count;

        /// <summary>
        /// The observable collection of <see cref="BipError"/> for use with the frontend.
        /// </summary>
        public ObservableCollection<BipError> Items { get; } = new NativeObservableCollection<BipError>();
        /// <summary>
        /// The list of <see cref="BipError"/> provided to the main thread, for threads that are not
        /// expecting a frontend update.
        /// </summary>
        public List<BipError> ItemsAsync { get; } = new List<BipError>();

        /// <summary>
        /// Clears the table, removing all stored BIP-Error pairs.
        /// </summary>
        public void Clear()
        {
            // Leaves ItemsAsync untouched; ClearAsync clears that list.
            Items.Clear();
        }

        /// <summary>
        /// Clears the asynchronous list, the intended consumer of the BIP-Error pairs, removing all stored BIP-Error pairs.
        /// </summary>
        public void ClearAsync()
        {
            ItemsAsync.Clear();
        }

        /// <summary>
        /// Adds a new BIP-error solution to the table.
        /// </summary>
        /// <param name="bip">The BIP value</param>
        /// <param name="error">The error value</param>
        public void Add(double bip, double error)
        {
            Items.Add(new BipError(bip, error));
        }

        /// <summary>
        /// Adds a new BIP-error solution to the asynchronous list, the intended consumer of the BIP-Error pairs.
        /// </summary>
        /// <param name="bip">The BIP value</param>
        /// <param name="error">The error value</param>
        public void AddAsync(double bip, double error)
        {
            ItemsAsync.Add(new BipError(bip, error));
        }

        /// <summary>
        /// Refreshes the asynchronous table, the intended consumer of the BIP-Error pairs, to match the contents
        /// of the UI table.
        /// </summary>
        public void RefreshItemsAsync()
        {
            // Fills ItemsAsync with the same BipError objects held by Items, without copying them,
            // so a change to a pair shows through both lists.
            ItemsAsync.Clear();

            foreach (BipError item in Items)
                ItemsAsync.Add(item);
        }

        /// <summary>
        /// Refreshes the UI table to match the contents of the asynchronous table, the intended producer of the
        /// BIP-Error pairs.
        /// </summary>
        public void RefreshItems()
        {
            // Items ends up holding the ItemsAsync objects themselves, in the same order.
            Items.Clear();
            foreach (var item in ItemsAsync)
                Items.Add(item);
        }
    }
}
