/*
 * Models a configurable parts-list table and exports it as CSV. A static registry of fifteen
 * built-in column variables supplies default headers, paper widths and enabled flags. Every column
 * list is passed through Normalize before use, so callers always see canonical, deduplicated
 * variables with the missing built-ins appended. Rows store built-in cells as typed fields and
 * extra cells in a case-insensitive dictionary, and they are read and written through GetValue and
 * SetValue by variable name. Table settings, placement axes and a dialog wrapper hold the rows,
 * and the CSV writer asks each row for the value of each chosen column.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.Serialization;
using RalveLin.UserInterface;

namespace RalveLin
{
    /// <summary>
    /// Registry of column variable names. The column-list helpers here all build on Normalize, so
    /// their results share its rules for case, whitespace and duplicates.
    /// </summary>
    public static class PartsListVariables
    {
        public const string Item = "Item";
        public const string PartNumber = "PartNumber";
        public const string DrawingNumber = "DrawingNumber";
        public const string Revision = "Revision";
        public const string Description = "Description";
        public const string Specification = "Specification";
        public const string Manufacturer = "Manufacturer";
        public const string Supplier = "Supplier";
        public const string Material = "Material";
        public const string SurfaceTreatment = "SurfaceTreatment";
        public const string Unit = "Unit";
        public const string UnitPrice = "UnitPrice";
        public const string Weight = "Weight";
        public const string Remarks = "Remarks";
        public const string Quantity = "Quantity";

        /// <summary>
        /// Built-in columns in default display order. Each entry gives the variable, default
        /// header, paper width and default Enabled flag. Only Item, PartNumber, Description and
        /// Quantity start enabled. Quantity sits after SurfaceTreatment here, unlike its place
        /// among the constants. The entries are only ever handed out as clones.
        /// </summary>
        private static readonly PartsListColumnDefinition[] KnownColumns =
        {
            new PartsListColumnDefinition(Item, "項目", 15, true),
            new PartsListColumnDefinition(PartNumber, "部品番号", 35, true),
            new PartsListColumnDefinition(DrawingNumber, "図面番号", 35, false),
            new PartsListColumnDefinition(Revision, "改訂", 15, false),
            new PartsListColumnDefinition(Description, "名称", 70, true),
            new PartsListColumnDefinition(Specification, "仕様", 40, false),
            new PartsListColumnDefinition(Manufacturer, "メーカー", 35, false),
            new PartsListColumnDefinition(Supplier, "購入先", 35, false),
            new PartsListColumnDefinition(Material, "材質", 30, false),
            new PartsListColumnDefinition(SurfaceTreatment, "表面処理", 30, false),
            new PartsListColumnDefinition(Quantity, "数量", 15, true),
            new PartsListColumnDefinition(Unit, "単位", 15, false),
            new PartsListColumnDefinition(UnitPrice, "単価", 22, false),
            new PartsListColumnDefinition(Weight, "重量", 20, false),
            new PartsListColumnDefinition(Remarks, "備考", 40, false)
        };

        public static List<PartsListColumnDefinition> CreateDefaultColumns()
        {
            // Clones each entry so that callers can edit the returned list without altering
            // KnownColumns.
            return KnownColumns.Select(column => column.Clone()).ToList();
        }

        /// <summary>
        /// Drops null entries, blank variables and names containing control characters. It trims
        /// names, maps built-ins to their canonical spelling, and keeps only the first occurrence
        /// of each variable, ignoring case. It then fills in blank headers and invalid widths, and
        /// appends any built-ins that were not listed. The result is a new list of clones, and the
        /// input is never modified.
        /// </summary>
        public static List<PartsListColumnDefinition> Normalize(IEnumerable<PartsListColumnDefinition> columns)
        {
            List<PartsListColumnDefinition> source = columns == null
                ? null
                : columns.Where(column => column != null && !string.IsNullOrWhiteSpace(column.Variable)).ToList();
            source = source ?? new List<PartsListColumnDefinition>();

            // When no usable column is supplied, the appended built-ins keep their default Enabled
            // flags, so the result equals the default set. When any column is supplied, the
            // built-ins it omits are appended disabled.
            bool legacyAllColumns = source.Count == 0;
            Dictionary<string, PartsListColumnDefinition> knownByVariable =
                KnownColumns.ToDictionary(column => column.Variable, column => column, StringComparer.OrdinalIgnoreCase);
            HashSet<string> seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            List<PartsListColumnDefinition> normalized = new List<PartsListColumnDefinition>();

            foreach (PartsListColumnDefinition column in source)
            {
                string normalizedVariable = NormalizeVariableName(column.Variable);
                if (normalizedVariable == null)
                    continue;

                // For example, " partnumber " is trimmed, matches PartNumber ignoring case, and is
                // stored as "PartNumber". A later "PARTNUMBER" then fails seen.Add and is skipped.
                bool known = knownByVariable.TryGetValue(normalizedVariable, out PartsListColumnDefinition knownColumn);
                string canonicalVariable = known ? knownColumn.Variable : normalizedVariable;
                if (!seen.Add(canonicalVariable))
                    continue;

                PartsListColumnDefinition clone = column.Clone();
                clone.Variable = canonicalVariable;
                if (string.IsNullOrWhiteSpace(clone.Header))
                    clone.Header = known ? knownColumn.Header : canonicalVariable;
                // A zero, negative, NaN or infinite width is replaced by the built-in width, or by
                // 20 for a custom column.
                if (clone.PaperWidth <= Precision.eps || double.IsNaN(clone.PaperWidth) || double.IsInfinity(clone.PaperWidth))
                    clone.PaperWidth = known ? knownColumn.PaperWidth : 20d;
                normalized.Add(clone);
            }

            // Built-ins not yet seen are appended after the supplied columns, in KnownColumns
            // order. For example, input [Description] yields Description followed by Item,
            // PartNumber and the rest, all disabled.
            foreach (PartsListColumnDefinition column in KnownColumns)
            {
                if (!seen.Add(column.Variable))
                    continue;

                PartsListColumnDefinition defaultColumn = column.Clone();
                if (!legacyAllColumns)
                    defaultColumn.Enabled = false;
                normalized.Add(defaultColumn);
            }

            return normalized;
        }

        /// <summary>
        /// Returns the enabled normalized columns in order. If none is enabled, it returns a single
        /// enabled Item column, so an export never has zero columns.
        /// </summary>
        public static List<PartsListColumnDefinition> ActiveColumns(IEnumerable<PartsListColumnDefinition> columns)
        {
            List<PartsListColumnDefinition> active = Normalize(columns).Where(column => column.Enabled).ToList();
            if (active.Count == 0)
            {
                PartsListColumnDefinition itemColumn = KnownColumns[0].Clone();
                itemColumn.Enabled = true;
                active.Add(itemColumn);
            }
            return active;
        }

        /// <summary>
        /// Returns the built-in spelling when the trimmed name matches a built-in ignoring case,
        /// otherwise the trimmed name, or null for blank names or names with control characters.
        /// For example, "  weight" gives "Weight" and " Finish " gives "Finish".
        /// </summary>
        public static string CanonicalName(string variable)
        {
            string normalized = NormalizeVariableName(variable);
            if (normalized == null)
                return null;
            PartsListColumnDefinition known = KnownColumns.FirstOrDefault(column =>
                string.Equals(column.Variable, normalized, StringComparison.OrdinalIgnoreCase));
            return known == null ? normalized : known.Variable;
        }

        public static bool IsBuiltIn(string variable)
        {
            string canonical = CanonicalName(variable);
            // An ordinal comparison is enough here, because CanonicalName has already returned the
            // exact built-in spelling for any match.
            return canonical != null && KnownColumns.Any(column => string.Equals(column.Variable, canonical, StringComparison.Ordinal));
        }

        public static string NormalizeVariableName(string variable)
        {
            if (string.IsNullOrWhiteSpace(variable))
                return null;
            string normalized = variable.Trim();
            // A single control character anywhere, such as an embedded tab or newline, rejects the
            // whole name.
            return normalized.Any(char.IsControl) ? null : normalized;
        }

        /// <summary>
        /// Starts with PartsListComponentData.ComponentVariables in its own order, then adds each
        /// normalized column variable not already present. Quantity is always excluded. Duplicates
        /// are collapsed ignoring case across both sources.
        /// </summary>
        public static List<string> GetComponentVariables(IEnumerable<PartsListColumnDefinition> columns)
        {
            List<string> variables = new List<string>();
            HashSet<string> seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (string variable in PartsListComponentData.ComponentVariables)
            {
                if (seen.Add(variable))
                    variables.Add(variable);
            }
            foreach (PartsListColumnDefinition column in Normalize(columns))
            {
                if (string.Equals(column.Variable, Quantity, StringComparison.OrdinalIgnoreCase) ||
                    !seen.Add(column.Variable))
                    continue;
                variables.Add(column.Variable);
            }
            return variables;
        }

        /// <summary>
        /// The label is the header, or else the variable, or else the fallback. A disabled column
        /// gets the localized hidden suffix appended. A null column returns the fallback, or empty,
        /// without a suffix.
        /// </summary>
        public static string GetPropertyLabel(PartsListColumnDefinition column, string fallbackVariable)
        {
            if (column == null)
                return fallbackVariable ?? string.Empty;
            string label = !string.IsNullOrWhiteSpace(column.Header)
                ? column.Header
                : !string.IsNullOrWhiteSpace(column.Variable)
                    ? column.Variable
                    : fallbackVariable ?? string.Empty;
            return column.Enabled ? label : label + StringTable.GetString("PartsList.Component.HiddenSuffix");
        }

        /// <summary>
        /// Returns a 1-based position within the normalized list, so a built-in missing from the
        /// input still has a position after the supplied columns. An unknown variable reports 1.
        /// </summary>
        public static int GetColumnPosition(IEnumerable<PartsListColumnDefinition> columns, string variable)
        {
            List<PartsListColumnDefinition> currentColumns = Normalize(columns);
            int index = currentColumns.FindIndex(column =>
                string.Equals(column.Variable, variable, StringComparison.OrdinalIgnoreCase));
            return index < 0 ? 1 : index + 1;
        }

        /// <summary>
        /// Works on a normalized copy and returns it, even when the variable is not found or is
        /// already at the target. The caller's sequence is left untouched.
        /// </summary>
        public static List<PartsListColumnDefinition> MoveColumn(
            IEnumerable<PartsListColumnDefinition> columns,
            string variable,
            int oneBasedPosition)
        {
            List<PartsListColumnDefinition> result = Normalize(columns);
            int index = result.FindIndex(column =>
                string.Equals(column.Variable, variable, StringComparison.OrdinalIgnoreCase));
            if (index < 0)
                return result;

            // The target is clamped into the list. With 15 columns, position 99 becomes index 14
            // (last), and position 0 or -4 becomes index 0 (first).
            int target = Math.Max(0, Math.Min(result.Count - 1, oneBasedPosition - 1));
            if (index == target)
                return result;

            PartsListColumnDefinition column = result[index];
            result.RemoveAt(index);
            result.Insert(target, column);
            return result;
        }
    }

    /// <summary>
    /// Column settings that round-trip through both binary serialization and the JSON interface,
    /// using the same four keys.
    /// </summary>
    [Serializable]
    [JsonVersion(1)]
    public sealed class PartsListColumnDefinition : ISerializable, IJsonSerialize
    {
        public string Variable { get; set; } = string.Empty;
        public string Header { get; set; } = string.Empty;
        /// <summary>
        /// The default of 20 matches the width Normalize assigns to custom columns.
        /// </summary>
        public double PaperWidth { get; set; } = 20;
        public bool Enabled { get; set; }

        public PartsListColumnDefinition()
        {
        }

        public PartsListColumnDefinition(string variable, string header, double paperWidth, bool enabled)
        {
            Variable = variable;
            Header = header;
            PaperWidth = paperWidth;
            Enabled = enabled;
        }

        /// <summary>
        /// All four values are strings, a double and a bool, so the copy shares no mutable state
        /// with the original.
        /// </summary>
        public PartsListColumnDefinition Clone()
        {
            return new PartsListColumnDefinition(Variable, Header, PaperWidth, Enabled);
        }

        /// <summary>
        /// Null strings become empty. GetDouble and GetBoolean throw from SerializationInfo if
        /// their entries are absent, unlike the JSON path, which supplies defaults.
        /// </summary>
        private PartsListColumnDefinition(SerializationInfo info, StreamingContext context)
        {
            Variable = info.GetString("Variable") ?? string.Empty;
            Header = info.GetString("Header") ?? string.Empty;
            PaperWidth = info.GetDouble("PaperWidth");
            Enabled = info.GetBoolean("Enabled");
        }

        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("Variable", Variable);
            info.AddValue("Header", Header);
            info.AddValue("PaperWidth", PaperWidth);
            info.AddValue("Enabled", Enabled);
        }

        public void GetObjectData(IJsonWriteData data)
        {
            data.AddProperty("Variable", Variable);
            data.AddProperty("Header", Header);
            data.AddProperty("PaperWidth", PaperWidth);
            data.AddProperty("Enabled", Enabled);
        }

        public void SetObjectData(IJsonReadData data)
        {
            // Missing properties fall back to an empty variable and header, a width of 20 and a
            // disabled state. Invalid values are left for Normalize to repair.
            Variable = data.HasProperty("Variable") ? data.GetProperty<string>("Variable") : string.Empty;
            Header = data.HasProperty("Header") ? data.GetProperty<string>("Header") : string.Empty;
            PaperWidth = data.HasProperty("PaperWidth") ? data.GetProperty<double>("PaperWidth") : 20;
            Enabled = data.HasProperty("Enabled") && data.GetProperty<bool>("Enabled");
        }
    }

    /// <summary>
    /// One table row. Built-in cells are fixed properties, and any other variable lives in
    /// CustomValues.
    /// </summary>
    public sealed class PartsListRow
    {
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
        /// Quantity is read and written as at least 1 through GetValue and SetValue, but direct
        /// assignment can still store 0 or a negative number.
        /// </summary>
        public int Quantity { get; set; } = 1;
        public bool IsManual { get; set; }
        /// <summary>
        /// The default dictionary ignores case. A dictionary assigned through the setter may not,
        /// which is why reads also scan for a caseless match and writes first rebuild the
        /// dictionary with CloneCustomValues.
        /// </summary>
        public Dictionary<string, string> CustomValues { get; set; } =
            new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public PartsListRow Clone()
        {
            return new PartsListRow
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
                Quantity = Quantity,
                IsManual = IsManual,
                CustomValues = CloneCustomValues(CustomValues)
            };
        }

        /// <summary>
        /// Built-in variables are dispatched on their canonical name, and every other name is
        /// looked up in CustomValues. The method never returns null. Quantity is formatted with the
        /// invariant culture and floored at 1, so a stored 0 reads as "1".
        /// </summary>
        public string GetValue(string variable)
        {
            switch (PartsListVariables.CanonicalName(variable))
            {
                case PartsListVariables.Item: return Item ?? string.Empty;
                case PartsListVariables.PartNumber: return PartNumber ?? string.Empty;
                case PartsListVariables.DrawingNumber: return DrawingNumber ?? string.Empty;
                case PartsListVariables.Revision: return Revision ?? string.Empty;
                case PartsListVariables.Description: return Description ?? string.Empty;
                case PartsListVariables.Specification: return Specification ?? string.Empty;
                case PartsListVariables.Manufacturer: return Manufacturer ?? string.Empty;
                case PartsListVariables.Supplier: return Supplier ?? string.Empty;
                case PartsListVariables.Material: return Material ?? string.Empty;
                case PartsListVariables.SurfaceTreatment: return SurfaceTreatment ?? string.Empty;
                case PartsListVariables.Unit: return Unit ?? string.Empty;
                case PartsListVariables.UnitPrice: return UnitPrice ?? string.Empty;
                case PartsListVariables.Weight: return Weight ?? string.Empty;
                case PartsListVariables.Remarks: return Remarks ?? string.Empty;
                case PartsListVariables.Quantity: return Math.Max(1, Quantity).ToString(CultureInfo.InvariantCulture);
            }

            // Reached for custom names, and also for blank names, which produce a null here and
            // then an empty result.
            string customVariable = PartsListVariables.NormalizeVariableName(variable);
            if (customVariable == null || CustomValues == null)
                return string.Empty;
            if (CustomValues.TryGetValue(customVariable, out string exactValue))
                return exactValue ?? string.Empty;
            // This scan handles dictionaries assigned with a case-sensitive comparer, where the
            // TryGetValue above can miss a differently cased key.
            KeyValuePair<string, string> caseless = CustomValues.FirstOrDefault(entry =>
                string.Equals(entry.Key, customVariable, StringComparison.OrdinalIgnoreCase));
            return caseless.Key == null ? string.Empty : caseless.Value ?? string.Empty;
        }

        /// <summary>
        /// A null value is treated as empty. Built-ins are assigned directly, and custom names
        /// update the dictionary. Blank or control-character names fall to the default branch and
        /// change nothing.
        /// </summary>
        public void SetValue(string variable, string value)
        {
            if (value == null)
                value = string.Empty;
            switch (PartsListVariables.CanonicalName(variable))
            {
                case PartsListVariables.Item: Item = value; break;
                case PartsListVariables.PartNumber: PartNumber = value; break;
                case PartsListVariables.DrawingNumber: DrawingNumber = value; break;
                case PartsListVariables.Revision: Revision = value; break;
                case PartsListVariables.Description: Description = value; break;
                case PartsListVariables.Specification: Specification = value; break;
                case PartsListVariables.Manufacturer: Manufacturer = value; break;
                case PartsListVariables.Supplier: Supplier = value; break;
                case PartsListVariables.Material: Material = value; break;
                case PartsListVariables.SurfaceTreatment: SurfaceTreatment = value; break;
                case PartsListVariables.Unit: Unit = value; break;
                case PartsListVariables.UnitPrice: UnitPrice = value; break;
                case PartsListVariables.Weight: Weight = value; break;
                case PartsListVariables.Remarks: Remarks = value; break;
                case PartsListVariables.Quantity:
                    // Text that is not an integer leaves the previous quantity unchanged. "0" or
                    // "-3" are stored as 1, and "5" is stored as 5.
                    if (int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out int quantity))
                        Quantity = Math.Max(1, quantity);
                    break;
                default:
                    string customVariable = PartsListVariables.NormalizeVariableName(variable);
                    if (customVariable != null)
                    {
                        // Edits a fresh, normalized, case-insensitive copy, so a dictionary that
                        // another row or caller holds is never changed.
                        CustomValues = CloneCustomValues(CustomValues);
                        string existing = CustomValues.Keys.FirstOrDefault(key =>
                            string.Equals(key, customVariable, StringComparison.OrdinalIgnoreCase));
                        // An empty value removes the entry instead of storing an empty string. On
                        // overwrite, the existing key's spelling is kept, so setting "finish"
                        // updates an existing "Finish" key.
                        if (string.IsNullOrEmpty(value))
                        {
                            if (existing != null)
                                CustomValues.Remove(existing);
                        }
                        else
                        {
                            CustomValues[existing ?? customVariable] = value;
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// Returns false when either name is blank or built-in, when there is no dictionary, or
        /// when the old key is absent. Otherwise it moves the value and returns true.
        /// </summary>
        internal bool RenameCustomValue(string oldVariable, string newVariable)
        {
            oldVariable = PartsListVariables.NormalizeVariableName(oldVariable);
            newVariable = PartsListVariables.NormalizeVariableName(newVariable);
            if (oldVariable == null || newVariable == null ||
                PartsListVariables.IsBuiltIn(oldVariable) || PartsListVariables.IsBuiltIn(newVariable) ||
                CustomValues == null)
                return false;

            string oldKey = CustomValues.Keys.FirstOrDefault(key =>
                string.Equals(key, oldVariable, StringComparison.OrdinalIgnoreCase));
            if (oldKey == null)
                return false;

            // The value is read before cloning. The key is then looked up again in the rebuilt
            // dictionary, and First cannot fail there because the old name is already trimmed and
            // not built-in.
            string value = CustomValues[oldKey] ?? string.Empty;
            CustomValues = CloneCustomValues(CustomValues);
            oldKey = CustomValues.Keys.First(key =>
                string.Equals(key, oldVariable, StringComparison.OrdinalIgnoreCase));
            CustomValues.Remove(oldKey);
            string existingNewKey = CustomValues.Keys.FirstOrDefault(key =>
                string.Equals(key, newVariable, StringComparison.OrdinalIgnoreCase));
            // Any entry already under the new name is discarded, so the new key takes the caller's
            // spelling. A blank value is not carried over, so the old entry just disappears.
            if (existingNewKey != null)
                CustomValues.Remove(existingNewKey);
            if (!string.IsNullOrWhiteSpace(value))
                CustomValues[newVariable] = value;
            return true;
        }

        /// <summary>
        /// Builds a case-insensitive dictionary with trimmed keys. It drops blank,
        /// control-character and built-in keys and turns null values into empty strings. If two
        /// keys trim to the same name, the later one in enumeration order wins.
        /// </summary>
        private static Dictionary<string, string> CloneCustomValues(
            IDictionary<string, string> source)
        {
            Dictionary<string, string> result =
                new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (source == null)
                return result;
            foreach (KeyValuePair<string, string> entry in source)
            {
                string key = PartsListVariables.NormalizeVariableName(entry.Key);
                if (key == null || PartsListVariables.IsBuiltIn(key))
                    continue;
                result[key] = entry.Value ?? string.Empty;
            }
            return result;
        }
    }

    /// <summary>
    /// Table-level settings: title, rows, column layout, paper sizes, flags and the placement
    /// frame.
    /// </summary>
    public sealed class PartsListData
    {
        public string Title { get; set; } = "部品表";
        public List<PartsListRow> Rows { get; set; } = new List<PartsListRow>();
        public List<PartsListColumnDefinition> Columns { get; set; } =
            PartsListVariables.CreateDefaultColumns();
        public double PaperTextHeight { get; set; } = 3.0;
        public double PaperRowHeight { get; set; } = 6.0;
        public bool ShowTitle { get; set; } = true;
        public bool SynchronizeWithCallouts { get; set; } = true;
        /// <summary>
        /// Defaults to the enum's zero value.
        /// </summary>
        public PartsListGrowthDirection GrowthDirection { get; set; }
        /// <summary>
        /// Placement is stored as nine separate doubles, which GetOrigin, GetXAxis and GetYAxis
        /// reassemble.
        /// </summary>
        public double OriginX { get; set; } = 0.0;
        public double OriginY { get; set; } = 0.0;
        public double OriginZ { get; set; } = 0.0;
        public double XAxisX { get; set; } = 1.0;
        public double XAxisY { get; set; } = 0.0;
        public double XAxisZ { get; set; } = 0.0;
        public double YAxisX { get; set; } = 0.0;
        public double YAxisY { get; set; } = 1.0;
        public double YAxisZ { get; set; } = 0.0;

        /// <summary>
        /// Rows are copied deeply. Columns are normalized rather than plainly copied, so the clone
        /// can gain appended built-ins that the source lacks.
        /// </summary>
        public PartsListData Clone()
        {
            return new PartsListData
            {
                Title = Title,
                Rows = (Rows ?? new List<PartsListRow>()).Select(row => row.Clone()).ToList(),
                Columns = PartsListVariables.Normalize(Columns),
                PaperTextHeight = PaperTextHeight,
                PaperRowHeight = PaperRowHeight,
                ShowTitle = ShowTitle,
                SynchronizeWithCallouts = SynchronizeWithCallouts,
                GrowthDirection = GrowthDirection,
                OriginX = OriginX,
                OriginY = OriginY,
                OriginZ = OriginZ,
                XAxisX = XAxisX,
                XAxisY = XAxisY,
                XAxisZ = XAxisZ,
                YAxisX = YAxisX,
                YAxisY = YAxisY,
                YAxisZ = YAxisZ
            };
        }

        /// <summary>
        /// Replaces a null row list and normalizes the columns. The rows themselves are left as
        /// they are.
        /// </summary>
        public void EnsureValid()
        {
            if (Rows == null)
                Rows = new List<PartsListRow>();
            Columns = PartsListVariables.Normalize(Columns);
        }

        public GeoPoint GetOrigin()
        {
            return new GeoPoint(OriginX, OriginY, OriginZ);
        }

        /// <summary>
        /// A stored axis shorter than Precision.eps reads as the world X axis. Any other axis is
        /// returned as a unit vector.
        /// </summary>
        public GeoVector GetXAxis()
        {
            GeoVector value = new GeoVector(XAxisX, XAxisY, XAxisZ);
            if (value.Length < Precision.eps)
                return GeoVector.XAxis;
            value.Norm();
            return value;
        }

        public GeoVector GetYAxis()
        {
            // Uses the same rule as GetXAxis, falling back to the world Y axis.
            GeoVector value = new GeoVector(YAxisX, YAxisY, YAxisZ);
            if (value.Length < Precision.eps)
                return GeoVector.YAxis;
            value.Norm();
            return value;
        }

        public void SetPlacement(GeoPoint origin, GeoVector xAxis, GeoVector yAxis)
        {
            // Zero-length axes are replaced before Norm is called, so Norm never runs on a
            // degenerate vector. The stored axes are unit length.
            if (xAxis.Length < Precision.eps)
                xAxis = GeoVector.XAxis;
            if (yAxis.Length < Precision.eps)
                yAxis = GeoVector.YAxis;
            xAxis.Norm();
            yAxis.Norm();
            OriginX = origin.x;
            OriginY = origin.y;
            OriginZ = origin.z;
            XAxisX = xAxis.x;
            XAxisY = xAxis.y;
            XAxisZ = xAxis.z;
            YAxisX = yAxis.x;
            YAxisY = yAxis.y;
            YAxisZ = yAxis.z;
        }
    }

    /// <summary>
    /// Pairs the table data with a separate list of aggregated rows.
    /// </summary>
    public sealed class PartsListDialogData
    {
        public PartsListDialogData(PartsListData data, IList<PartsListRow> aggregatedRows)
        {
            // The data is kept by reference, while the aggregated rows are cloned, so edits to
            // them do not reach the caller's row objects.
            Data = data ?? new PartsListData();
            AggregatedRows = (aggregatedRows ?? new List<PartsListRow>()).Select(row => row.Clone()).ToList();
        }

        public PartsListData Data { get; set; }
        public List<PartsListRow> AggregatedRows { get; }
    }

    /// <summary>
    /// CSV output for parts-list rows. The shorter overloads use the default columns and leave
    /// hidden columns out.
    /// </summary>
    public static class PartsListCsv
    {
        public static string CreateText(IEnumerable<PartsListRow> rows)
        {
            return CreateText(rows, PartsListVariables.CreateDefaultColumns());
        }

        public static string CreateText(IEnumerable<PartsListRow> rows, IEnumerable<PartsListColumnDefinition> columns)
        {
            return CreateText(rows, columns, false);
        }

        public static string CreateText(
            IEnumerable<PartsListRow> rows,
            IEnumerable<PartsListColumnDefinition> columns,
            bool includeHiddenColumns)
        {
            // Hidden columns are included by taking every normalized column. Otherwise only the
            // enabled ones are used, with the single-Item fallback.
            List<PartsListColumnDefinition> activeColumns = includeHiddenColumns
                ? PartsListVariables.Normalize(columns)
                : PartsListVariables.ActiveColumns(columns);
            System.Text.StringBuilder text = new System.Text.StringBuilder();
            // The header line is always written. A null row sequence yields header-only text, and
            // null rows are skipped.
            AppendRow(text, activeColumns.Select(column => column.Header));
            if (rows == null)
                return text.ToString();
            foreach (PartsListRow row in rows)
            {
                if (row == null)
                    continue;
                AppendRow(text, activeColumns.Select(column => row.GetValue(column.Variable)));
            }
            return text.ToString();
        }

        public static byte[] CreateUtf8FileBytes(IEnumerable<PartsListRow> rows)
        {
            return CreateUtf8FileBytes(rows, PartsListVariables.CreateDefaultColumns());
        }

        public static byte[] CreateUtf8FileBytes(
            IEnumerable<PartsListRow> rows,
            IEnumerable<PartsListColumnDefinition> columns)
        {
            return CreateUtf8FileBytes(rows, columns, false);
        }

        public static byte[] CreateUtf8FileBytes(
            IEnumerable<PartsListRow> rows,
            IEnumerable<PartsListColumnDefinition> columns,
            bool includeHiddenColumns)
        {
            // Prepends the UTF-8 byte order mark from GetPreamble to the encoded text, and copies
            // both into one new array.
            byte[] bom = System.Text.Encoding.UTF8.GetPreamble();
            byte[] body = System.Text.Encoding.UTF8.GetBytes(CreateText(rows, columns, includeHiddenColumns));
            byte[] bytes = new byte[bom.Length + body.Length];
            Buffer.BlockCopy(bom, 0, bytes, 0, bom.Length);
            Buffer.BlockCopy(body, 0, bytes, bom.Length, body.Length);
            return bytes;
        }

        /// <summary>
        /// Joins the escaped fields with commas and ends every line with CRLF, the last line
        /// included.
        /// </summary>
        private static void AppendRow(System.Text.StringBuilder target, IEnumerable<string> values)
        {
            bool first = true;
            foreach (string value in values)
            {
                if (!first)
                    target.Append(',');
                target.Append(Escape(value));
                first = false;
            }
            target.Append("\r\n");
        }

        /// <summary>
        /// A field containing a comma, quote, CR or LF is wrapped in quotes, with inner quotes
        /// doubled. For example, 5" bolt, M6 becomes "5"" bolt, M6". Other text, including leading
        /// spaces, is written as it is.
        /// </summary>
        private static string Escape(string value)
        {
            if (value == null)
                value = string.Empty;
            if (value.IndexOfAny(new[] { ',', '"', '\r', '\n' }) < 0)
                return value;
            return "\"" + value.Replace("\"", "\"\"") + "\"";
        }
    }
}
