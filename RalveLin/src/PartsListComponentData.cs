/*
 * Holds fourteen fixed part-list fields and a dictionary of extra named values for a geometric
 * object. GetValue and SetValue route each variable name either to a fixed property or to
 * CustomValues. Instances live in an object's user data under UserDataKey. GetEffective builds a
 * merged copy, filling each blank field from the block reference's attributes and then from the
 * referenced block's data. Set stores a clone when anything is filled and otherwise clears the
 * entry, so callers never hold the stored instance. Binary and JSON serialization write the fixed
 * fields under the ComponentVariables names and the extra values as one dictionary.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.Serialization;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// Part-list attributes attached to block definitions and block references.
    /// </summary>
    [System.Serializable]
    [JsonVersion( 1 )]
    public sealed class PartsListComponentData : System.ICloneable, ISerializable, IJsonSerialize
    {
        /// <summary>
        /// These are the exact strings that GetValue and SetValue switch on, and the names under
        /// which both serializers write the fields. Adding a field means updating this array, both
        /// switches, HasValues, Clone and the serialization constructor together. GetEffective also
        /// seeds its variable set from this list.
        /// </summary>
        internal static readonly string[] ComponentVariables = {
            "Item", "PartNumber", "DrawingNumber", "Revision", "Description",
            "Specification", "Manufacturer", "Supplier", "Material",
            "SurfaceTreatment", "Unit", "UnitPrice", "Weight", "Remarks"
        };

        /// <summary>
        /// Key in IGeoObject.UserData under which GetOwn and Set find and store an object's own
        /// instance.
        /// </summary>
        public const string UserDataKey = "RalveLin.PartsList.Component";
        public const string LinkedComponentKey = "RalveLin.PartsList.LinkedComponent";

        public string Item { get; set; } = string.Empty;
        public string PartNumber { get; set; } = string.Empty;
        public string DrawingNumber { get; set; } = string.Empty;
        public string Revision { get; set; } = string.Empty;
        public string Description { get; set; } = string.Empty;
        public string Specification { get; set; } = string.Empty;
        public string Manufacturer { get; set; } = string.Empty;
        public string Supplier { get; set; } = string.Empty;
        public string Material { get; set; } = string.Empty;
        public string SurfaceTreatment { get; set; } = string.Empty;
        public string Unit { get; set; } = string.Empty;
        public string UnitPrice { get; set; } = string.Empty;
        public string Weight { get; set; } = string.Empty;
        public string Remarks { get; set; } = string.Empty;
        /// <summary>
        /// Holds variables that are not fixed fields. SetValue and CloneCustomValues keep out keys
        /// that normalize to a built-in name. Values that are null or empty are removed rather than
        /// stored.
        /// </summary>
        public Dictionary<string, string> CustomValues { get; set; } =
            new Dictionary<string, string>( StringComparer.OrdinalIgnoreCase );

        public PartsListComponentData()
        {
        }

        /// <summary>
        /// Each field is read on its own through ReadString, so an entry missing from the stream
        /// yields an empty string instead of failing the whole object.
        /// </summary>
        private PartsListComponentData( SerializationInfo info, StreamingContext context )
        {
            Item = ReadString( info, "Item" );
            PartNumber = ReadString( info, "PartNumber" );
            DrawingNumber = ReadString( info, "DrawingNumber" );
            Revision = ReadString( info, "Revision" );
            Description = ReadString( info, "Description" );
            Specification = ReadString( info, "Specification" );
            Manufacturer = ReadString( info, "Manufacturer" );
            Supplier = ReadString( info, "Supplier" );
            Material = ReadString( info, "Material" );
            SurfaceTreatment = ReadString( info, "SurfaceTreatment" );
            Unit = ReadString( info, "Unit" );
            UnitPrice = ReadString( info, "UnitPrice" );
            Weight = ReadString( info, "Weight" );
            Remarks = ReadString( info, "Remarks" );
            CustomValues = ReadCustomValues( info );
        }

        /// <summary>
        /// Whitespace-only values count as empty here. Set relies on this to decide between storing
        /// a clone and clearing the entry.
        /// </summary>
        public bool HasValues =>
            !string.IsNullOrWhiteSpace( Item ) ||
            !string.IsNullOrWhiteSpace( PartNumber ) ||
            !string.IsNullOrWhiteSpace( DrawingNumber ) ||
            !string.IsNullOrWhiteSpace( Revision ) ||
            !string.IsNullOrWhiteSpace( Description ) ||
            !string.IsNullOrWhiteSpace( Specification ) ||
            !string.IsNullOrWhiteSpace( Manufacturer ) ||
            !string.IsNullOrWhiteSpace( Supplier ) ||
            !string.IsNullOrWhiteSpace( Material ) ||
            !string.IsNullOrWhiteSpace( SurfaceTreatment ) ||
            !string.IsNullOrWhiteSpace( Unit ) ||
            !string.IsNullOrWhiteSpace( UnitPrice ) ||
            !string.IsNullOrWhiteSpace( Weight ) ||
            !string.IsNullOrWhiteSpace( Remarks ) ||
            ( CustomValues?.Values.Any( value => !string.IsNullOrWhiteSpace( value ) ) == true );

        /// <summary>
        /// Strings are shared as they are, but CustomValues gets a new dictionary through
        /// CloneCustomValues. Edits to the clone therefore never reach this instance, and keys that
        /// normalize to null or to a built-in name are dropped.
        /// </summary>
        public PartsListComponentData Clone()
        {
            return new PartsListComponentData
            {
                Item = Item,
                PartNumber = PartNumber,
                DrawingNumber = DrawingNumber,
                Revision = Revision,
                Description = Description,
                Specification = Specification,
                Manufacturer = Manufacturer,
                Supplier = Supplier,
                Material = Material,
                SurfaceTreatment = SurfaceTreatment,
                Unit = Unit,
                UnitPrice = UnitPrice,
                Weight = Weight,
                Remarks = Remarks,
                CustomValues = CloneCustomValues( CustomValues )
            };
        }

        object System.ICloneable.Clone()
        {
            return Clone();
        }

        /// <summary>
        /// A fixed name is matched after CanonicalName, and a null field is returned as empty. Any
        /// other name is looked up among the custom values, first through the dictionary's own
        /// comparer and then by a case-insensitive scan. The scan covers a dictionary assigned
        /// through the property with a different comparer. An unknown name gives an empty string,
        /// never null.
        /// </summary>
        public string GetValue( string variable )
        {
            string normalized = PartsListVariables.CanonicalName( variable );
            switch( normalized )
            {
                case "Item": return Item ?? string.Empty;
                case "PartNumber": return PartNumber ?? string.Empty;
                case "DrawingNumber": return DrawingNumber ?? string.Empty;
                case "Revision": return Revision ?? string.Empty;
                case "Description": return Description ?? string.Empty;
                case "Specification": return Specification ?? string.Empty;
                case "Manufacturer": return Manufacturer ?? string.Empty;
                case "Supplier": return Supplier ?? string.Empty;
                case "Material": return Material ?? string.Empty;
                case "SurfaceTreatment": return SurfaceTreatment ?? string.Empty;
                case "Unit": return Unit ?? string.Empty;
                case "UnitPrice": return UnitPrice ?? string.Empty;
                case "Weight": return Weight ?? string.Empty;
                case "Remarks": return Remarks ?? string.Empty;
            }

            string custom = PartsListVariables.NormalizeVariableName( variable );
            if( custom == null || CustomValues == null )
                return string.Empty;
            if( CustomValues.TryGetValue( custom, out string value ) )
                return value ?? string.Empty;

            // A default KeyValuePair has a null Key, which is how no match is told apart from a
            // match whose value is null.
            KeyValuePair<string, string> match =
                CustomValues.FirstOrDefault( entry => string.Equals( entry.Key, custom, StringComparison.OrdinalIgnoreCase ) );
            return match.Key != null ? match.Value ?? string.Empty : string.Empty;
        }

        public void SetValue( string variable, string value )
        {
            // Null is stored as empty so the fixed fields never hold null through this path.
            value = value ?? string.Empty;
            string normalized = PartsListVariables.CanonicalName( variable );
            switch( normalized )
            {
                case "Item": Item = value; return;
                case "PartNumber": PartNumber = value; return;
                case "DrawingNumber": DrawingNumber = value; return;
                case "Revision": Revision = value; return;
                case "Description": Description = value; return;
                case "Specification": Specification = value; return;
                case "Manufacturer": Manufacturer = value; return;
                case "Supplier": Supplier = value; return;
                case "Material": Material = value; return;
                case "SurfaceTreatment": SurfaceTreatment = value; return;
                case "Unit": Unit = value; return;
                case "UnitPrice": UnitPrice = value; return;
                case "Weight": Weight = value; return;
                case "Remarks": Remarks = value; return;
            }

            // A name that normalizes to null or to a built-in name is ignored, so a custom entry
            // can never shadow a fixed field.
            string custom = PartsListVariables.NormalizeVariableName( variable );
            if( custom == null || PartsListVariables.IsBuiltIn( custom ) )
                return;
            // The dictionary is replaced by a cleaned copy before it is changed. A dictionary
            // shared with another instance or a caller is thus left untouched, and the
            // case-insensitive comparer is restored.
            CustomValues = CloneCustomValues( CustomValues );
            // The stored spelling of a matching key is reused. For example, setting "COLOR" when
            // "Color" exists updates "Color" instead of adding a second key.
            string existing = CustomValues.Keys.FirstOrDefault( key =>
                string.Equals( key, custom, StringComparison.OrdinalIgnoreCase ) );
            // Only null or empty removes the entry. A whitespace-only value is still stored.
            if( string.IsNullOrEmpty( value ) )
            {
                if( existing != null )
                    CustomValues.Remove( existing );
            }
            else
            {
                CustomValues[existing ?? custom] = value;
            }
        }

        /// <summary>
        /// Returns false when either name normalizes to null or is built-in, when there are no
        /// custom values, or when the old key is absent. An existing entry under the new name is
        /// discarded. For example, {"Color":"red","Finish":"matte"} renamed Color to Finish gives
        /// {"Finish":"red"}. When the moved value is blank, both keys simply disappear, and the
        /// call still returns true.
        /// </summary>
        internal bool RenameCustomValue( string oldVariable, string newVariable )
        {
            oldVariable = PartsListVariables.NormalizeVariableName( oldVariable );
            newVariable = PartsListVariables.NormalizeVariableName( newVariable );
            if( oldVariable == null || newVariable == null ||
                PartsListVariables.IsBuiltIn( oldVariable ) ||
                PartsListVariables.IsBuiltIn( newVariable ) || CustomValues == null )
            {
                return false;
            }

            string existing = CustomValues.Keys.FirstOrDefault( key =>
                string.Equals( key, oldVariable, StringComparison.OrdinalIgnoreCase ) );
            if( existing == null )
                return false;

            // The value is read before the copy replaces CustomValues, and the key is then found
            // again in the new dictionary.
            string value = CustomValues[existing] ?? string.Empty;
            CustomValues = CloneCustomValues( CustomValues );
            existing = CustomValues.Keys.First( key =>
                string.Equals( key, oldVariable, StringComparison.OrdinalIgnoreCase ) );
            CustomValues.Remove( existing );

            string target = CustomValues.Keys.FirstOrDefault( key =>
                string.Equals( key, newVariable, StringComparison.OrdinalIgnoreCase ) );
            if( target != null )
                CustomValues.Remove( target );
            if( !string.IsNullOrWhiteSpace( value ) )
                CustomValues[newVariable] = value;
            return true;
        }

        /// <summary>
        /// A null list gives false. Each variable is read through GetValue, so fixed and custom
        /// names both work.
        /// </summary>
        internal bool HasValuesFor( IEnumerable<string> variables )
        {
            return variables != null &&
                   variables.Any( variable => !string.IsNullOrWhiteSpace( GetValue( variable ) ) );
        }

        /// <summary>
        /// Returns only data stored directly on this object. The result is null for a null object,
        /// missing user data, or an entry of another type.
        /// </summary>
        internal static PartsListComponentData GetOwn( IGeoObject geoObject )
        {
            return geoObject?.UserData?.GetData( UserDataKey ) as PartsListComponentData;
        }

        internal static PartsListComponentData GetEffective( IGeoObject geoObject )
        {
            return GetEffective( geoObject, null );
        }

        /// <summary>
        /// Always returns a new instance, so callers may change it freely. For a BlockRef, the
        /// candidate variables are the fixed names, the configured names except Quantity, and the
        /// custom keys of both the own data and the definition's data. Each candidate that is blank
        /// in the own data is filled from the reference attribute, else from the definition. For
        /// example, own Description "", attribute "Bolt", definition "Screw" gives "Bolt". For
        /// other objects the result is just a copy of the own data.
        /// </summary>
        internal static PartsListComponentData GetEffective(
            IGeoObject geoObject, IEnumerable<string> configuredVariables )
        {
            PartsListComponentData result = GetOwn( geoObject )?.Clone() ?? new PartsListComponentData();
            BlockRef reference = geoObject as BlockRef;
            if( reference != null )
            {
                PartsListComponentData definition = GetOwn( reference.ReferencedBlock );
                var variables = new HashSet<string>( ComponentVariables, StringComparer.OrdinalIgnoreCase );
                if( configuredVariables != null )
                {
                    foreach( string variable in configuredVariables )
                    {
                        string normalized = PartsListVariables.NormalizeVariableName( variable );
                        // Quantity is kept out of the set, so it is never filled from attributes
                        // or the definition.
                        if( normalized != null && !string.Equals( normalized, "Quantity", System.StringComparison.OrdinalIgnoreCase ) )
                            variables.Add( normalized );
                    }
                }
                if( result.CustomValues != null )
                {
                    foreach( string key in result.CustomValues.Keys )
                        variables.Add( key );
                }
                if( definition?.CustomValues != null )
                {
                    foreach( string key in definition.CustomValues.Keys )
                        variables.Add( key );
                }

                // SetValue may replace result.CustomValues during this loop. That is harmless
                // because the loop walks the separate HashSet.
                foreach( string variable in variables )
                {
                    if( string.IsNullOrWhiteSpace( result.GetValue( variable ) ) )
                    {
                        string value = reference.GetAttributeValue( variable );
                        if( string.IsNullOrWhiteSpace( value ) )
                            value = definition?.GetValue( variable );
                        if( !string.IsNullOrWhiteSpace( value ) )
                            result.SetValue( variable, value );
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// A clone is stored so that later edits to the caller's instance do not change the object.
        /// Data with no filled field is replaced by null on IGeoObjectImpl objects and removed from
        /// user data otherwise. When neither path applies, nothing happens.
        /// </summary>
        internal static void Set( IGeoObject geoObject, PartsListComponentData value )
        {
            if( geoObject is IGeoObjectImpl geoObjectImpl )
                geoObjectImpl.SetUserDataValue( UserDataKey, value?.HasValues == true ? value.Clone() : null );
            else if( geoObject?.UserData != null )
            {
                if( value?.HasValues == true )
                    geoObject.UserData.Add( UserDataKey, value.Clone() );
                else
                    geoObject.UserData.RemoveUserData( UserDataKey );
            }
        }

        /// <summary>
        /// Joins the values whose Component is exactly "Lookup". A single one gives just its value,
        /// and several give "Label=Value" pairs. For example, Size=M8 and Length=20 give "Size=M8 /
        /// Length=20". No lookups gives null, so the ?? chain in DefaultBlockReferenceName moves
        /// on.
        /// </summary>
        internal static string LookupDescription( IEnumerable<DynamicBlockValue> values )
        {
            DynamicBlockValue[] lookups = values.Where( value => value.Component == "Lookup" ).ToArray();
            if( lookups.Length == 0 )
                return null;
            return string.Join( " / ", lookups.Select( value =>
                lookups.Length == 1 ? value.Value : value.Label + "=" + value.Value ) );
        }

        /// <summary>
        /// Fixed fields are compared through GetValue, so null and empty are equal. Custom values
        /// must match in count and in each key's value by ordinal comparison, with keys looked up
        /// through the second dictionary's comparer. A null dictionary and an empty one compare as
        /// equal.
        /// </summary>
        internal static bool SameValues( PartsListComponentData first, PartsListComponentData second )
        {
            if( ReferenceEquals( first, second ) )
                return true;
            if( first == null || second == null )
                return false;
            if( !ComponentVariables.All( key => first.GetValue( key ) == second.GetValue( key ) ) )
                return false;
            return ( first.CustomValues?.Count ?? 0 ) == ( second.CustomValues?.Count ?? 0 ) &&
                   ( first.CustomValues == null || first.CustomValues.All( pair =>
                       second.CustomValues != null &&
                       second.CustomValues.TryGetValue( pair.Key, out string value ) && value == pair.Value ) );
        }

        /// <summary>
        /// Acts only when the effective Description is blank, meaning own data, attributes and
        /// definition all lack one. It then writes the default name into the reference's own data
        /// while keeping its other own fields.
        /// </summary>
        internal static void InitializeBlockReferenceName( BlockRef reference )
        {
            if( reference == null ||
                !string.IsNullOrWhiteSpace( GetEffective( reference ).Description ) )
            {
                return;
            }

            PartsListComponentData value = GetOwn( reference )?.Clone() ?? new PartsListComponentData();
            value.Description = DefaultBlockReferenceName( reference );
            Set( reference, value );
        }

        /// <summary>
        /// Precedence is the lookup description, then the dynamic source definition's name, then
        /// the referenced block's name, then empty.
        /// </summary>
        internal static string DefaultBlockReferenceName( BlockRef reference )
        {
            return LookupDescription( reference.DynamicBlockValues ) ??
                   reference.DynamicSourceDefinition?.Name ??
                   reference.ReferencedBlock?.Name ??
                   string.Empty;
        }

        /// <summary>
        /// Walks up the Owner chain, following Edge.Owner for edges, and returns the nearest
        /// BlockRef. If there is none, it returns the nearest Solid or Block that was passed. The
        /// walk stops after 64 steps, so a cyclic chain cannot loop forever. It also stops at an
        /// object that is neither an edge nor an IGeoObject. A null start returns null.
        /// </summary>
        internal static IGeoObject FindOwningComponent( object topologyObject )
        {
            object current = topologyObject;
            IGeoObject nestedComponent = null;
            for( int i = 0; current != null && i < 64; ++i )
            {
                if( current is BlockRef reference )
                    return reference;
                if( nestedComponent == null && ( current is Solid || current is Block ) )
                    nestedComponent = (IGeoObject)current;
                if( current is Edge edge )
                    current = edge.Owner;
                else if( current is IGeoObject geoObject )
                    current = geoObject.Owner;
                else
                    break;
            }
            return nestedComponent;
        }

        /// <summary>
        /// Values go through GetValue, so null fields are written as empty. The custom values are
        /// written as a cleaned copy.
        /// </summary>
        public void GetObjectData( SerializationInfo info, StreamingContext context )
        {
            foreach( string variable in ComponentVariables )
                info.AddValue( variable, GetValue( variable ) );
            info.AddValue( "CustomValues", CloneCustomValues( CustomValues ), typeof(Dictionary<string, string>) );
        }

        public void GetObjectData( IJsonWriteData data )
        {
            foreach( string variable in ComponentVariables )
                data.AddProperty( variable, GetValue( variable ) );
            data.AddProperty( "CustomValues", CloneCustomValues( CustomValues ) );
        }

        /// <summary>
        /// A missing fixed property resets that field to empty. Missing custom values give an empty
        /// case-insensitive dictionary, and a present but null one also ends up empty through
        /// CloneCustomValues.
        /// </summary>
        public void SetObjectData( IJsonReadData data )
        {
            foreach( string variable in ComponentVariables )
            {
                SetValue( variable, data.HasProperty( variable )
                    ? data.GetProperty<string>( variable )
                    : string.Empty );
            }
            CustomValues = data.HasProperty( "CustomValues" )
                ? CloneCustomValues( data.GetPropertyOrDefault<Dictionary<string, string>>( "CustomValues" ) )
                : new Dictionary<string, string>( StringComparer.OrdinalIgnoreCase );
        }

        /// <summary>
        /// SerializationInfo.GetString throws SerializationException for a name not in the stream.
        /// That case is turned into an empty string so data written without this field still loads.
        /// </summary>
        private static string ReadString( SerializationInfo info, string name )
        {
            try
            {
                return info.GetString( name ) ?? string.Empty;
            }
            catch( SerializationException )
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// A stream without a CustomValues entry yields an empty case-insensitive dictionary
        /// instead of an exception.
        /// </summary>
        private static Dictionary<string, string> ReadCustomValues( SerializationInfo info )
        {
            try
            {
                return (Dictionary<string, string>)info.GetValue( "CustomValues",
                    typeof(Dictionary<string, string>) );
            }
            catch( SerializationException )
            {
                return new Dictionary<string, string>( StringComparer.OrdinalIgnoreCase );
            }
        }

        /// <summary>
        /// Builds a case-insensitive copy. Keys that normalize to null or to a built-in name are
        /// dropped, and null values become empty. When two keys normalize to the same name, the
        /// later one wins. A null source gives an empty dictionary.
        /// </summary>
        private static Dictionary<string, string> CloneCustomValues( IDictionary<string, string> source )
        {
            var result = new Dictionary<string, string>( StringComparer.OrdinalIgnoreCase );
            if( source == null )
                return result;
            foreach( KeyValuePair<string, string> pair in source )
            {
                string normalized = PartsListVariables.NormalizeVariableName( pair.Key );
                if( normalized != null && !PartsListVariables.IsBuiltIn( normalized ) )
                    result[normalized] = pair.Value ?? string.Empty;
            }
            return result;
        }
    }
}
