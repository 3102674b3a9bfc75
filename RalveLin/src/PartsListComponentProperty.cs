/*
 * Carries part-list settings from one project to another with a block definition, and shows a
 * geometric object's part-list fields as editable string properties. AttachSourceProject stamps a
 * definition with the source project's component defaults, when it has none, and a JSON copy of
 * the source columns. ApplyToTargetProject later reads that copy, adds a column for each custom
 * key in the definition's data, and appends the columns the target lacks. The property group shows
 * one entry per configured column other than Quantity. It reads through GetEffective and writes
 * into the object's own data.
 */
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin
{
    internal static class PartsListProjectImportOperations
    {
        /// <summary>
        /// User-data key holding the source project's column list as a JSON string.
        /// </summary>
        private const string SourceColumnsKey = "RalveLin.PartsList.SourceColumns";

        internal static void AttachSourceProject( GeoObject.Block definition, Project sourceProject )
        {
            if( definition == null || sourceProject == null )
                return;
            // The source project's defaults are stored on the definition itself, when it holds
            // no data of its own, so they travel with the block into another project.
            if( PartsListComponentData.GetOwn( definition ) == null )
                PartsListComponentData.Set( definition, sourceProject.PartsListComponentDefaults );
            // The column list is stored as JSON text, replacing any earlier copy under this key.
            definition.UserData[SourceColumnsKey] = System.Text.Json.JsonSerializer.Serialize(
                sourceProject.PartsListColumns );
        }

        internal static void ApplyToTargetProject( Project targetProject, GeoObject.Block definition )
        {
            if( targetProject == null || definition == null )
                return;

            // A missing or unreadable copy yields an empty list, so the custom-key columns below
            // can still be added.
            var sourceColumns = ReadSourceColumns( definition );
            PartsListComponentData definitionData = PartsListComponentData.GetOwn( definition );
            if( definitionData?.CustomValues != null )
            {
                foreach( string key in definitionData.CustomValues.Keys )
                {
                    // A custom key that already has a source column, compared case-insensitively,
                    // is skipped. Any other key gets a new column built from its variable name
                    // alone.
                    string variable = PartsListVariables.NormalizeVariableName( key );
                    if( variable == null || sourceColumns.Any( column =>
                        string.Equals( column.Variable, variable, System.StringComparison.OrdinalIgnoreCase ) ) )
                    {
                        continue;
                    }
                    sourceColumns.Add( new PartsListColumnDefinition( variable, variable, 20.0, true ) );
                }
            }

            if( sourceColumns.Count == 0 )
                return;
            var columns = targetProject.PartsListColumns;
            var known = new HashSet<string>( columns.Select( column => column.Variable ),
                System.StringComparer.OrdinalIgnoreCase );
            bool changed = false;
            // HashSet.Add returns false for a variable the target already has, so existing target
            // columns keep their settings and order, and only new ones are appended as clones.
            foreach( PartsListColumnDefinition column in PartsListVariables.Normalize( sourceColumns ) )
            {
                if( known.Add( column.Variable ) )
                {
                    columns.Add( column.Clone() );
                    changed = true;
                }
            }
            // The column list is assigned back only when something was appended.
            if( changed )
                targetProject.PartsListColumns = columns;
        }

        /// <summary>
        /// Null or blank JSON and any exception while deserializing all give an empty list. The
        /// catch takes every exception type, not only JSON errors.
        /// </summary>
        private static List<PartsListColumnDefinition> ReadSourceColumns( GeoObject.Block definition )
        {
            string json = definition?.UserData?.GetData( SourceColumnsKey ) as string;
            if( string.IsNullOrWhiteSpace( json ) )
                return new List<PartsListColumnDefinition>();
            try
            {
                return PartsListVariables.Normalize(
                    System.Text.Json.JsonSerializer.Deserialize<List<PartsListColumnDefinition>>( json ) );
            }
            catch
            {
                return new List<PartsListColumnDefinition>();
            }
        }
    }

    internal sealed class PartsListComponentProperty : ShowPropertyGroup
    {
        internal PartsListComponentProperty( IGeoObject geoObject, IFrame frame )
            : base( "PartsList.Component" )
        {
            // Without a frame or project, the default column set is used.
            IEnumerable<PartsListColumnDefinition> columns =
                frame?.Project?.PartsListColumns ?? PartsListVariables.CreateDefaultColumns();
            var normalizedColumns = PartsListVariables.Normalize( columns );
            List<string> configuredVariables = PartsListVariables.GetComponentVariables( normalizedColumns );

            foreach( PartsListColumnDefinition column in normalizedColumns )
            {
                // Quantity gets no entry, matching GetEffective, which never fills it.
                if( column.Variable == "Quantity" )
                    continue;

                string variable = column.Variable;
                var property = new StringProperty( PartsListComponentData.GetEffective( geoObject, configuredVariables ).GetValue( variable ),
                    "PartsList.Component.Value" );
                property.LabelText = PartsListVariables.GetPropertyLabel( column, variable );
                // The value is recomputed on each read, so changes to attributes or to the
                // referenced block show up.
                property.OnGetValue = () =>
                    PartsListComponentData.GetEffective( geoObject, configuredVariables ).GetValue( variable );
                property.OnSetValue = value =>
                {
                    // Starts from the own data when present. Otherwise it starts from the
                    // effective data, so the first edit also stores the values inherited at that
                    // moment.
                    PartsListComponentData data = PartsListComponentData.GetOwn( geoObject )?.Clone() ??
                                                  PartsListComponentData.GetEffective( geoObject, configuredVariables );
                    data.SetValue( variable, value?.Trim() ?? string.Empty );
                    // MatchUnsetItem receives the data before it is stored, so any change it makes
                    // is saved by the Set below.
                    if( variable == "Description" )
                        ComponentNumbering.MatchUnsetItem( geoObject, data, null );
                    // A null undo frame is allowed by using, so editing still works without a
                    // project. Storing and callout synchronization both run inside the frame.
                    using( frame?.Project?.Undo.UndoFrame )
                    {
                        PartsListComponentData.Set( geoObject, data );
                        PartsListOperations.SynchronizeLinkedCallouts( frame?.Project, geoObject );
                    }
                    frame?.ActiveView?.InvalidateAll();
                };
                AddSubEntry( property );
            }
        }
    }
}
