/*
 * Builds a separate calculator for one species alone. It starts from the source calculator's units
 * and models and sets the given pressure, temperature and diffusivity units and the state point.
 * It then fills the mixture with the selected component at amount 1. Only the overrides stored
 * under that component's alias are copied. Each is rebuilt as a new object keyed by the new
 * component's alias, so the result does not share override objects with the source mixture.
 */
using ThermoFAST.Mixture;
using ThermoFAST.Physical;

namespace ThermoFAST
{
    internal static class PureDiffusionCalculator
    {
        public static TFCalculator Create(TFCalculator source, MixtureComponent selectedComponent,
            double pressure, double temperature, Unit pressureUnit, Unit temperatureUnit, Unit diffusivityUnit)
        {
            var calculator = new TFCalculator(null, null);
            // All units are copied first; the three lines below then replace only the pressure,
            // temperature and diffusivity units.
            calculator.UserUnits.SetUnits(source.UserUnits);
            calculator.UserModels.CopyFrom(source.UserModels);
            calculator.UserUnits.PressureUnit = pressureUnit;
            calculator.UserUnits.TemperatureUnit = temperatureUnit;
            calculator.UserUnits.DiffusivityUnit = diffusivityUnit;
            calculator.DiffusionCalculator.Pressure = pressure;
            calculator.DiffusionCalculator.Temperature = temperature;

            // Preserve only the overrides for the selected species.
            var component = new MixtureComponent(selectedComponent.FluidComponent, 1, selectedComponent.CanFormSolid)
            {
                Alias = selectedComponent.Alias
            };
            var mixture = calculator.UserMixture;
            mixture.AddComponent(component);
            // The component list is closed before any override dictionary is filled.
            mixture.CompleteAdding();

            string alias = selectedComponent.Alias;
            // Overrides are looked up by alias, and a species with no entry gets none. The copied
            // dictionaries keep the source's integer keys.
            if (source.UserMixture.ComponentPropertyOverrides.TryGetValue(alias, out var overrides))
            {
                var copies = new System.Collections.Generic.Dictionary<int, ComponentAttributes.ComponentPropertyOverride>();
                foreach (var attribute in overrides)
                {
                    var value = attribute.Value;
                    copies.Add(attribute.Key, new ComponentAttributes.ComponentPropertyOverride(
                        component.Alias, value.PropertyIndex, value.DefaultValue, value.OverrideValue));
                }
                mixture.ComponentPropertyOverrides.Add(component.Alias, copies);
            }

            if (source.UserMixture.ComponentFlagOverrides.TryGetValue(alias, out var flags))
            {
                var copies = new System.Collections.Generic.Dictionary<int, ComponentAttributes.ComponentFlagOverride>();
                foreach (var attribute in flags)
                {
                    var value = attribute.Value;
                    copies.Add(attribute.Key, new ComponentAttributes.ComponentFlagOverride(
                        component.Alias, value.FlagIndex, value.DefaultValue, value.OverrideValue));
                }
                mixture.ComponentFlagOverrides.Add(component.Alias, copies);
            }

            // Clone the ideal-gas override arrays so the copy is independent of the source.
            if (source.UserMixture.IdealHeatCapacityOverrides.TryGetValue(alias, out var idealHeatCapacity))
            {
                // A null array in the source stays null through the ?. clone; a non-null array
                // becomes a separate copy.
                mixture.IdealHeatCapacityOverrides.Add(component.Alias, new IdealHeatCapacityOverride
                {
                    Model = idealHeatCapacity.Model,
                    Polynomial = (double[])idealHeatCapacity.Polynomial?.Clone(),
                    Reference = (double[])idealHeatCapacity.Reference?.Clone(),
                    Gerg = (double[])idealHeatCapacity.Gerg?.Clone()
                });
            }
            // Called last, after every override is in place, just before the calculator is
            // returned.
            calculator.RefreshUserMixtureState();
            return calculator;
        }
    }
}
