/*
 * Builds the property-page tree for a list of parts-list columns. Each column gets one
 * PartsListColumnProperty with children for visibility, header, paper width, position and, when
 * project delegates are supplied, a per-project value. The children hold only the variable name.
 * Each read fetches the current normalized list and finds the column by that name, ignoring case.
 * Each write changes that list and hands it back to setColumns. Because the name and the order
 * range are fixed when the tree is built, the owner has to rebuild the entries after a rename, add
 * or delete.
 */
using RalveLin.UserInterface;

namespace RalveLin
{
	internal static class PartsListColumnPropertyBuilder
	{
		internal static IPropertyEntry[] CreateEntries(Func<List<PartsListColumnDefinition>> getColumns, Action<List<PartsListColumnDefinition>> setColumns, IFrame? frame, Action? rebuildProperties = null, Action<string, string>? renamePersistedValues = null, Func<PartsListComponentData>? getProjectValues = null, Action<PartsListComponentData>? setProjectValues = null)
		{
			List<IPropertyEntry> entries = [];
			// Entries are created in the order of the normalized list.
			foreach (PartsListColumnDefinition column in PartsListVariables.Normalize(getColumns()))
			{
				string variable = column.Variable;
				PartsListColumnProperty variableProperty = new(variable, getColumns, setColumns, rebuildProperties, renamePersistedValues);

				BooleanProperty showProperty = new("PartsList.Column.Enabled", "YesNo.Values");
				showProperty.GetBooleanEvent += (() => GetColumn(getColumns, variable).Enabled);
				showProperty.SetBooleanEvent += ((value) => UpdateColumn(getColumns, setColumns, variable, column => column.Enabled = value));

				// The constructor value is only the starting text; OnGetValue reads the header
				// again from the current list.
				StringProperty headerProperty = new(column.Header, "PartsList.Column.Header");
				headerProperty.OnGetValue = (() => GetColumn(getColumns, variable).Header);
				// The header is trimmed, and null is stored as an empty string.
				headerProperty.OnSetValue = ((value) => UpdateColumn(getColumns, setColumns, variable, column => column.Header = value?.Trim() ?? string.Empty));

				DoubleProperty widthProperty = new(() => GetColumn(getColumns, variable).PaperWidth, value =>
				{
					UpdateColumn(getColumns, setColumns, variable, column =>
					{
						// Only finite widths above Precision.eps are taken; 0, -5 or NaN leave the
						// width unchanged, although setColumns is still called with the list.
						if (value > Precision.eps && !double.IsNaN(value) && !double.IsInfinity(value))
							column.PaperWidth = value;
					});
				}, frame, "PartsList.Column.Width");
				widthProperty.DecimalDigits = 2;

				IntegerProperty orderProperty = new(PartsListVariables.GetColumnPosition(getColumns(), variable), "PartsList.Column.Order");
				orderProperty.GetIntEvent += ((sender) => PartsListVariables.GetColumnPosition(getColumns(), variable));
				orderProperty.SetIntEvent += ((sender, value) => setColumns(PartsListVariables.MoveColumn(getColumns(), variable, value)));
				// The allowed order range runs from 1 to the column count when the entries are
				// built, so five columns allow 1 to 5.
				orderProperty.SetMinMax(1, PartsListVariables.Normalize(getColumns()).Count, true);

				List<IPropertyEntry> children = [showProperty, headerProperty, widthProperty, orderProperty];
				// The value child needs both project delegates and is never added for the
				// "Quantity" variable, in any case.
				if (getProjectValues is not null && setProjectValues is not null && !string.Equals(variable, "Quantity", StringComparison.OrdinalIgnoreCase))
				{
					StringProperty valueProperty = new(getProjectValues()?.GetValue(variable) ?? string.Empty, "PartsList.Component.Value");
					valueProperty.OnGetValue = (() => getProjectValues()?.GetValue(variable) ?? string.Empty);
					valueProperty.OnSetValue = (text =>
					{
						// The edit goes into a Clone of the current data, or into new data when
						// there is none, and that object is passed to setProjectValues.
						PartsListComponentData values = getProjectValues()?.Clone() ?? new PartsListComponentData();
						values.SetValue(variable, text?.Trim() ?? string.Empty);
						setProjectValues(values);
					});
					children.Add(valueProperty);
				}

				variableProperty.AddSubEntries([.. children]);
				entries.Add(variableProperty);
			}
			return [.. entries];
		}

		internal static string AddVariable(Func<List<PartsListColumnDefinition>> getColumns, Action<List<PartsListColumnDefinition>> setColumns)
		{
			List<PartsListColumnDefinition> columns = PartsListVariables.Normalize(getColumns());
			// A new name comes from the string table after normalizing, with "CustomVariable" used
			// if normalizing returns null.
			string baseName = PartsListVariables.NormalizeVariableName(StringTable.GetString("PartsList.Variable.NewName")) ?? "CustomVariable";
			string variable = baseName;
			int index = 2;
			// Suffixes start at 2. If "CustomVariable" and "CustomVariable2" both exist, the loop
			// yields "CustomVariable3".
			while (columns.Any(column => string.Equals(column.Variable, variable, StringComparison.OrdinalIgnoreCase)))
			{
				variable = baseName + index;
				index++;
			}
			// The generated name fills both string arguments of the new column.
			columns.Add(new(variable, variable, 20d, true));
			setColumns(columns);
			// The name is returned so the caller can find the new entry and start renaming it.
			return variable;
		}

		/// <summary>
		/// First throws if no column has this name, for example when an entry built before a rename
		/// is still in use.
		/// </summary>
		private static PartsListColumnDefinition GetColumn(Func<List<PartsListColumnDefinition>> getColumns, string variable) =>
			PartsListVariables.Normalize(getColumns()).First(column => string.Equals(column.Variable, variable, StringComparison.OrdinalIgnoreCase));

		private static void UpdateColumn(Func<List<PartsListColumnDefinition>> getColumns, Action<List<PartsListColumnDefinition>> setColumns, string variable, Action<PartsListColumnDefinition> update)
		{
			List<PartsListColumnDefinition> columns = PartsListVariables.Normalize(getColumns());
			PartsListColumnDefinition column = columns.First(candidate => string.Equals(candidate.Variable, variable, StringComparison.OrdinalIgnoreCase));
			update(column);
			setColumns(columns);
		}
	}
}
