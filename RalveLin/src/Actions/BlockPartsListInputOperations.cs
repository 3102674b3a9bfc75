/*
 * Prepares the parts-list component values offered while defining a block, and connects them to
 * text inputs. CreateInitialValues starts from the project defaults and, when exactly one object
 * is selected, overlays that object's non-blank effective values. AddInputs adds a separator and
 * one optional input per normalized column except Quantity, and each input reads and writes the
 * same values object.
 */
using System;
using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    internal static class BlockPartsListInputOperations
    {
        internal static PartsListComponentData CreateInitialValues(
            Project project,
            GeoObjectList sourceObjects,
            IEnumerable<PartsListColumnDefinition> columns)
        {
            PartsListComponentData values = project?.PartsListComponentDefaults ?? new PartsListComponentData();
            // A null list, or a list of zero or several objects, returns only the defaults.
            if (sourceObjects?.Count != 1) return values;
            var variables = PartsListVariables.GetComponentVariables(columns);
            PartsListComponentData effective = PartsListComponentData.GetEffective(
                sourceObjects[0], variables);
            foreach (string variable in variables)
            {
                string current = effective.GetValue(variable);
                // Blank values are skipped, so they never overwrite a default.
                if (!string.IsNullOrWhiteSpace(current))
                {
                    values.SetValue(variable, current);
                }
            }
            return values;
        }

        internal static void AddInputs(
            List<object> inputs,
            List<ConstructAction.StringInput> valueInputs,
            PartsListComponentData values,
            IEnumerable<PartsListColumnDefinition> columns)
        {
            if (inputs == null || valueInputs == null || values == null) return;
            inputs.Add(new ConstructAction.SeparatorInput("PartsList.Component"));
            // Only valueInputs is cleared, so it holds just this call's inputs; inputs is appended
            // to.
            valueInputs.Clear();
            foreach (PartsListColumnDefinition column in PartsListVariables.Normalize(columns))
            {
                if (string.Equals(column.Variable, "Quantity", StringComparison.OrdinalIgnoreCase)) continue;
                // Each pair of handlers captures this iteration's variable, so every input reads
                // and writes its own column.
                string variable = column.Variable;
                var input = new ConstructAction.StringInput("PartsList.Component.Value")
                {
                    LabelText = PartsListVariables.GetPropertyLabel(column, variable),
                    Optional = true,
                };
                input.GetStringEvent += () => values.GetValue(variable);
                // The entered text is trimmed, and null is stored as an empty string.
                input.SetStringEvent += value => values.SetValue(variable, value?.Trim() ?? string.Empty);
                valueInputs.Add(input);
                inputs.Add(input);
            }
        }
    }
}
