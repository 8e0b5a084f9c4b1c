/*
 * The program's controller: what the main window creates first and every window and library
 * class calls. It holds the user's data (component sets, mixture, models, units), the queue of
 * messages for the user and one calculator per feature. The class is split by area into partial
 * files named TFCalculator.<Area>.cs; each area sets itself up from the constructor through its
 * own Initialise method.
 */
using System;
using System.Collections.Generic;

namespace ThermoFAST
{
    /// <summary>
    /// The program's controller over the user's data and the calculators.
    /// </summary>
    public partial class TFCalculator
    {
        /// <summary>
        /// The program that hosts the calculator.
        /// </summary>
        public enum HostApplication
        {
            Desktop
        }

        /// <summary>The program that hosts this calculator.</summary>
        public HostApplication Host { get; }

        /// <summary>Called back to refresh unit headers; may be null.</summary>
        public Action UpdateUnits { get; }

        /// <summary>Called back to hide calculation outputs that are no longer valid; may be null.</summary>
        public Action HideInvalidCalculationOutputs { get; }

        /// <summary>
        /// Messages for the user, queued by every job and shown by the caller.
        /// </summary>
        public Queue<Message.Message> Messages { get; } = new Queue<Message.Message>();

        /// <summary>
        /// Builds a calculator for a host; the callbacks refresh unit headers and hide outputs that
        /// are no longer valid. Construction does not touch the native DLL's licence.
        /// </summary>
        public TFCalculator(HostApplication host, Action updateUnits = null, Action hideInvalidCalculationOutputs = null)
        {
            Host = host;
            UpdateUnits = updateUnits;
            HideInvalidCalculationOutputs = hideInvalidCalculationOutputs;
            InitialiseUserData();
            InitialiseComponents();
            InitialiseMixture();
            InitialiseCalculators();
        }

        /// <summary>
        /// Builds a desktop calculator for a window that works on its own data.
        /// </summary>
        public TFCalculator(Action updateUnits, Action hideInvalidCalculationOutputs)
            : this(HostApplication.Desktop, updateUnits, hideInvalidCalculationOutputs)
        {
        }

        partial void InitialiseUserData();

        partial void InitialiseComponents();

        partial void InitialiseMixture();

        partial void InitialiseCalculators();
    }
}
