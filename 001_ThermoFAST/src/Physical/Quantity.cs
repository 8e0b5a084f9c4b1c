/*
 * A value with its unit, for the physical constants the program starts inputs from.
 */
namespace ThermoFAST.Physical
{
    /// <summary>
    /// A value in a given unit.
    /// </summary>
    public class Quantity
    {
        /// <summary>One standard atmosphere, 101325 Pa.</summary>
        public static readonly Quantity AtmosphericPressure = new(101325, Unit.Pascals);

        public double Value { get; }

        public Unit Unit { get; }

        public Quantity(double value, Unit unit)
        {
            Value = value;
            Unit = unit;
        }

        /// <summary>Returns the value in another unit of the same quantity class.</summary>
        public double ConvertTo(Unit unit) => Unit.Convert(Value, Unit, unit);
    }
}
