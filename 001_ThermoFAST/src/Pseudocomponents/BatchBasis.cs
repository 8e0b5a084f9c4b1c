/*
 * The bases on which the Pseudocomponent Editor generates a batch of pseudocomponents: a range of
 * carbon numbers or of molar masses, from a minimum to a maximum in steps of an interval. The
 * range is checked here, with the rows already in the editor, before the batch is made.
 */
using System.Collections.Generic;

namespace ThermoFAST.Pseudocomponents
{
    /// <summary>
    /// A basis for a batch of pseudocomponents.
    /// </summary>
    public class BatchBasis
    {
        /// <summary>Pseudocomponents C<i>n</i> over a range of carbon numbers.</summary>
        public static BatchBasis CarbonNumber { get; } = new BatchBasis("Carbon Number", "C");

        /// <summary>Pseudocomponents M<i>m</i> over a range of molar masses (g/mol).</summary>
        public static BatchBasis MolarMass { get; } = new BatchBasis("Molar Mass", "M");

        /// <summary>Every basis.</summary>
        public static IReadOnlyList<BatchBasis> Items { get; } = new[] { CarbonNumber, MolarMass };

        /// <summary>The basis's name.</summary>
        public string Name { get; }

        /// <summary>The start of the name of each pseudocomponent of a batch, before its value.</summary>
        internal string NamePrefix { get; }

        private BatchBasis(string name, string namePrefix)
        {
            Name = name;
            NamePrefix = namePrefix;
        }

        /// <summary>
        /// The values from minimum to maximum in steps of interval, if the range is valid and the
        /// batch fits beside existingRowCount rows; otherwise false with the reason in error,
        /// which is null on success.
        /// </summary>
        public static bool TryCreateValues(double minimum, double maximum, double interval, int existingRowCount,
            out double[] values, out string error)
        {
            values = null;
            error = null;
            double count = System.Math.Floor((maximum - minimum) / interval + 1e-9) + 1;
            if (!(minimum > 0))
                error = "The minimum must be greater than zero.";
            else if (!(maximum >= minimum))
                error = "The minimum must not exceed the maximum.";
            else if (!(interval > 0))
                error = "The interval must be greater than zero.";
            else if (count + existingRowCount > Calculator.Capacity)
                error = $"A set holds at most {Calculator.Capacity} pseudocomponents; this batch would make more.";
            if (error != null)
                return false;

            values = new double[(int)count];
            for (int i = 0; i < values.Length; i++)
                values[i] = System.Math.Round(minimum + i * interval, 10);
            return true;
        }

        public override string ToString() => Name;
    }
}
