/*
 * Stores the project's default parts-list columns as a property group, with children built by
 * PartsListColumnPropertyBuilder. The columns are persisted through both binary serialization and
 * JSON. Callers get cloned columns from Columns, and a change only takes effect once the list is
 * assigned back. Assigning normalizes the list and raises SettingChangedEvent. Every construction
 * and load path ends by normalizing the columns and rebuilding the children.
 */
using System.Runtime.Serialization;
using RalveLin.UserInterface;

namespace RalveLin
{
	[Serializable]
	internal sealed class PartsListDefaultsSettings : ShowPropertyGroup, ISettingChanged, ISerializable, IJsonSerialize, IJsonSerializeDone, ICommandHandler
	{
		private List<PartsListColumnDefinition>? columns;

		internal PartsListDefaultsSettings() : base("Project.PartsListDefaults")
		{
			columns = PartsListVariables.CreateDefaultColumns();
			BuildProperties();
		}

		private PartsListDefaultsSettings(SerializationInfo info, StreamingContext context) : base("Project.PartsListDefaults")
		{
			// An unreadable "Columns" value falls back to null, and EnsureValid runs on the
			// result.
			try { columns = (List<PartsListColumnDefinition>?)info.GetValue("Columns", typeof(List<PartsListColumnDefinition>)); }
			catch (SerializationException) { columns = null; }
			EnsureValid();
			BuildProperties();
		}

		internal List<PartsListColumnDefinition> Columns
		{
			// The getter returns clones, so edits to the returned columns change nothing here
			// until the list is set again.
			get { EnsureValid(); return [.. columns!.Select(column => column.Clone())]; }
			set { columns = PartsListVariables.Normalize(value); SettingChangedEvent?.Invoke("Columns", columns); }
		}

		internal void EnsureValid()
		{
			columns = PartsListVariables.Normalize(columns);
		}

		private void BuildProperties()
		{
			ClearSubEntries();
			// No frame and no rename callback are passed, and without project delegates the
			// children have no per-project value. The rebuild callback recreates the children and
			// refreshes the page.
			AddSubEntries(PartsListColumnPropertyBuilder.CreateEntries(() => Columns, value => Columns = value, null,
				rebuildProperties: () =>
				{
					BuildProperties();
					propertyPage?.Refresh(this);
				}));
		}

		public override PropertyEntryType Flags => base.Flags | PropertyEntryType.ContextMenu | PropertyEntryType.Selectable;

		public override MenuWithHandler[]? ContextMenu =>
			MenuResource.LoadMenuDefinition("MenuId.PartsListVariableList", false, this);

		private void AddVariable()
		{
			string variable = PartsListColumnPropertyBuilder.AddVariable(() => Columns, value => Columns = value);
			BuildProperties();
			propertyPage?.Refresh(this);
			propertyPage?.OpenSubEntries(this, true);
			// The new entry is found by its label, and an inline rename starts on it; that rename
			// finishes in PartsListColumnProperty.EndEdit.
			IPropertyEntry? entry = SubItems.FirstOrDefault(entry => string.Equals(entry.Label, variable, StringComparison.OrdinalIgnoreCase));
			if (entry is not null)
				propertyPage?.StartEditLabel(entry);
		}

		bool ICommandHandler.OnCommand(string menuId)
		{
			if (menuId != "MenuId.PartsListVariableList.New") return false;
			AddVariable();
			return true;
		}

		/// <summary>
		/// Only the New id is claimed here, and its enabled state is not changed.
		/// </summary>
		bool ICommandHandler.OnUpdateCommand(string menuId, CommandState commandState) =>
			menuId == "MenuId.PartsListVariableList.New";

		void ICommandHandler.OnSelected(MenuWithHandler selectedMenuItem, bool selected) { }

		public event SettingChangedDelegate? SettingChangedEvent;

		public void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			info.AddValue("Columns", columns, typeof(List<PartsListColumnDefinition>));
		}

		public void GetObjectData(IJsonWriteData data)
		{
			data.AddProperty("Columns", columns);
		}

		public void SetObjectData(IJsonReadData data)
		{
			// A missing "Columns" property gives null.
			columns = data.HasProperty("Columns") ? data.GetPropertyOrDefault<List<PartsListColumnDefinition>>("Columns") : null;
			// Normalizing and rebuilding wait for the SerializationDone callback, which runs after
			// JSON reading has finished.
			data.RegisterForSerializationDoneCallback(this);
		}

		void IJsonSerializeDone.SerializationDone(JsonSerialize jsonSerialize)
		{
			EnsureValid();
			BuildProperties();
		}
	}
}
