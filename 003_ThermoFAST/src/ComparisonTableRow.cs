/*
 * Stores each model's predicted value and residual per column name, and lays them out in a
 * caller-supplied column order for one table row. Add cleans and stores the cells, and Show reads
 * them by column.
 */
using System.Collections.Generic;
using System.Linq;

namespace ThermoFAST;

// Per-model prediction for one experimental dataset.
internal sealed class ModelComparison
{
    public readonly Dictionary<string, Cell> Cells = new();
    public string Note { get; set; }
    public ModelComparison(string note) => Note = note;

    /// <summary>
    /// Non-finite inputs become null, and the residual is value minus measured, which is null if
    /// either is missing. For example, 5.2 against 5.0 gives 0.2. Adding to the same column again
    /// overwrites it, and the method returns this so calls can be chained.
    /// </summary>
    public ModelComparison Add(string column, double? value, double? measured)
    {
        if (value.HasValue && !ExperimentalModelComparison.Finite(value.Value)) value = null;
        if (measured.HasValue && !ExperimentalModelComparison.Finite(measured.Value)) measured = null;
        Cells[column] = new Cell { Value = value, Residual = value - measured };
        return this;
    }

    internal sealed class Cell
    {
        public double? Value { get; set; }
        public double? Residual { get; set; }
    }
}

// One dataset table row paired with model predictions.
internal class ComparisonTableRow
{
    public ModelComparison.Cell[] ModelCells { get; private set; }
    public string ModelNote { get; private set; }

    /// <summary>
    /// The resulting array lines up index-for-index with columns; a column with no prediction gets
    /// a null cell.
    /// </summary>
    public void Show(ModelComparison prediction, string[] columns)
    {
        ModelNote = prediction.Note;
        ModelCells = columns.Select(c => prediction.Cells.TryGetValue(c, out var cell) ? cell : null).ToArray();
    }
}
