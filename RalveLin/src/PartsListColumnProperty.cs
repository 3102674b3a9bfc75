/*
 * A property-page entry stands for one parts-list column variable and edits the column list only
 * through the getter and setter delegates it is given. Renaming starts from the context menu or an
 * inline label edit and finishes in EndEdit. Deleting comes through the ICommandHandler menu path.
 * Each change stores the list with setColumns and then calls the optional rebuild callback so the
 * owner can recreate its entries. Variables that IsBuiltIn reports get no label editing, and their
 * menu commands are disabled and ignored.
 */
using RalveLin.UserInterface;

namespace RalveLin
{
	internal sealed class PartsListColumnProperty : ShowPropertyGroup, ICommandHandler
	{
		private readonly string variable;
		private readonly Func<List<PartsListColumnDefinition>> getColumns;
		private readonly Action<List<PartsListColumnDefinition>> setColumns;
		private readonly Action? rebuildProperties;
		private readonly Action<string, string>? renamePersistedValues;

		internal PartsListColumnProperty(string variable, Func<List<PartsListColumnDefinition>> getColumns, Action<List<PartsListColumnDefinition>> setColumns, Action? rebuildProperties, Action<string, string>? renamePersistedValues) : base()
		{
			this.variable = variable;
			this.getColumns = getColumns;
			this.setColumns = setColumns;
			this.rebuildProperties = rebuildProperties;
			this.renamePersistedValues = renamePersistedValues;
			LabelText = variable;
		}

		/// <summary>
		/// Only non-built-in variables get LabelEditable, so inline renaming is offered for custom
		/// variables alone.
		/// </summary>
		public override PropertyEntryType Flags =>
			base.Flags | PropertyEntryType.ContextMenu | PropertyEntryType.Selectable |
			(PartsListVariables.IsBuiltIn(variable) ? PropertyEntryType.None : PropertyEntryType.LabelEditable);

		public override MenuWithHandler[]? ContextMenu =>
			MenuResource.LoadMenuDefinition("MenuId.PartsListVariableEntry", false, this);

		public override void EndEdit(bool aborted, bool modified, string? newValue)
		{
			if (aborted || PartsListVariables.IsBuiltIn(variable)) return;
			string? newVariable = PartsListVariables.NormalizeVariableName(newValue);
			// A rejected name (null after normalizing) or an unchanged name ends the edit. The
			// comparison is ordinal, so a case-only change such as "Color" to "COLOR" goes on.
			if (newVariable is null || string.Equals(variable, newVariable, StringComparison.Ordinal)) return;
			List<PartsListColumnDefinition> columns = PartsListVariables.Normalize(getColumns());
			// The rename is refused when another column already uses the new name, ignoring case.
			// The column being renamed is left out of this check, which lets a case-only rename
			// through.
			if (columns.Any(column => !string.Equals(column.Variable, variable, StringComparison.OrdinalIgnoreCase) && string.Equals(column.Variable, newVariable, StringComparison.OrdinalIgnoreCase))) return;
			PartsListColumnDefinition? column = columns.FirstOrDefault(candidate => string.Equals(candidate.Variable, variable, StringComparison.OrdinalIgnoreCase));
			if (column is null) return;
			// The header follows the rename only while it still equals the old variable name
			// exactly. Header "Color" becomes "Shade", but a custom header such as "Paint color"
			// is kept.
			if (string.Equals(column.Header, column.Variable, StringComparison.Ordinal))
				column.Header = newVariable;
			// The persisted-values callback gets the old name and then the new one, and it runs
			// before the renamed list is stored.
			renamePersistedValues?.Invoke(variable, newVariable);
			column.Variable = newVariable;
			setColumns(columns);
			// The variable field is readonly, so this entry still holds the old name. Without a
			// rebuild, later edits through it would look up a name that no longer exists.
			rebuildProperties?.Invoke();
		}

		bool ICommandHandler.OnCommand(string menuId)
		{
			switch (menuId)
			{
				case "MenuId.PartsListVariableEntry.Edit":
					if (!PartsListVariables.IsBuiltIn(variable))
						propertyPage?.StartEditLabel(this);
					break;
				case "MenuId.PartsListVariableEntry.Delete":
					if (PartsListVariables.IsBuiltIn(variable)) break;
					List<PartsListColumnDefinition> columns = PartsListVariables.Normalize(getColumns());
					// Every column whose variable matches, ignoring case, is removed.
					columns.RemoveAll(column => string.Equals(column.Variable, variable, StringComparison.OrdinalIgnoreCase));
					setColumns(columns);
					rebuildProperties?.Invoke();
					break;
				default:
					// Returning false reports that this handler did not handle the menu id.
					return false;
			}
			return true;
		}

		bool ICommandHandler.OnUpdateCommand(string menuId, CommandState commandState)
		{
			switch (menuId)
			{
				case "MenuId.PartsListVariableEntry.Edit":
				case "MenuId.PartsListVariableEntry.Delete":
					commandState.Enabled = !PartsListVariables.IsBuiltIn(variable);
					return true;
			}
			return false;
		}

		void ICommandHandler.OnSelected(MenuWithHandler selectedMenuItem, bool selected) { }
	}
}
