/*
 * Keeps named values of mixed types in one dictionary and turns them into typed reads, a JSON file
 * and property-page entries. GlobalSettings loads lazily: LoadFile parses the file into plain
 * values, ColorSetting objects or kernel-JSON objects, AddDefaults then fills in typed entries
 * that are missing, and the stored language is applied. SaveGlobalSettings writes the same shapes
 * back in key order, so a reload yields entries of the same kinds, though enums and longs come
 * back as int or double. The typed getters unwrap colours and text properties first and fall back
 * to the default when a value cannot be converted.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.Json;

using RalveLin.Attribute;
using RalveLin.UserInterface;

namespace RalveLin
{
    /// <summary>
    /// Named settings. Settings.GlobalSettings holds the settings of the application; it is read from
    /// and written to the file that SettingsGlobalFileName gives (never written when
    /// SettingsGlobalFileName.neverSaveGlobalSettings is set).
    /// </summary>
    public class Settings : ISettingChanged, IAttributeListContainer
    {
        private static Settings globalSettings;
        /// <summary>
        /// Values may be bools, ints, doubles, strings, string arrays, ColorSetting, StringProperty
        /// or objects kept in kernel JSON; the typed getters accept several of these for one
        /// setting.
        /// </summary>
        private readonly Dictionary<string, object> entries = new Dictionary<string, object>();

        /// <summary>
        /// Raised by SetValue and by the auto save folder entry; AddSetting, RemoveSetting and lazy
        /// list creation raise nothing.
        /// </summary>
        public event SettingChangedDelegate SettingChangedEvent;

        public static Settings GlobalSettings
        {
            get
            {
                // If Load throws SettingsException the field stays null, so the next access reads
                // the file again.
                if (globalSettings == null) globalSettings = Load();
                return globalSettings;
            }
        }

        /// <summary>
        /// Each list is created empty and stored on first access when missing or of another type,
        /// replacing that entry without an event.
        /// </summary>
        public LayerList LayerList => GetOrCreate<LayerList>("LayerList");
        public ColorList ColorList => GetOrCreate<ColorList>("ColorList");
        public LineWidthList LineWidthList => GetOrCreate<LineWidthList>("LineWidthList");
        public LinePatternList LinePatternList => GetOrCreate<LinePatternList>("LinePatternList");
        public HatchStyleList HatchStyleList => GetOrCreate<HatchStyleList>("HatchStyleList");
        public DimensionStyleList DimensionStyleList => GetOrCreate<DimensionStyleList>("DimensionStyleList");
        public StyleList StyleList => GetOrCreate<StyleList>("StyleList");

        private T GetOrCreate<T>(string name) where T : class, new()
        {
            if (GetValue(name) is T existing) return existing;
            T created = new T();
            entries[name] = created;
            return created;
        }

        public bool ContainsSetting(string name)
        {
            return name != null && entries.ContainsKey(name);
        }

        public void AddSetting(string name, object value)
        {
            entries[name] = value;
        }

        public void RemoveSetting(string name)
        {
            if (name != null) entries.Remove(name);
        }

        public object GetValue(string name)
        {
            if (name != null && entries.TryGetValue(name, out object value)) return value;
            return null;
        }

        public void SetValue(string name, object value)
        {
            // Stored before the event so handlers reading it back see the new value.
            entries[name] = value;
            SettingChangedEvent?.Invoke(name, value);
        }

        public bool GetBoolValue(string name, bool defaultValue)
        {
            // Unwrap turns a ColorSetting into its ARGB int and a StringProperty into its text.
            object value = Unwrap(GetValue(name));
            try
            {
                // Text is parsed first, so "True" or "false" in any case gives its value and other
                // text the default rather than a FormatException.
                if (value is string s) return bool.TryParse(s, out bool b) ? b : defaultValue;
                // Numbers convert as 0 to false and anything else, a non-zero colour included, to
                // true; null is not IConvertible and gives the default.
                if (value is IConvertible) return Convert.ToBoolean(value, CultureInfo.InvariantCulture);
            }
            catch (Exception ex) when (ex is FormatException || ex is InvalidCastException) { }
            return defaultValue;
        }

        public int GetIntValue(string name, int defaultValue)
        {
            object value = Unwrap(GetValue(name));
            try
            {
                if (value is Enum) return Convert.ToInt32(value, CultureInfo.InvariantCulture);
                // Doubles round to even, so 2.5 gives 2 and 3.5 gives 4; text such as "1,000", or
                // a value beyond Int32 such as 3000000000.0, gives the default.
                if (value is IConvertible) return Convert.ToInt32(value, CultureInfo.InvariantCulture);
            }
            catch (Exception ex) when (ex is FormatException || ex is InvalidCastException || ex is OverflowException) { }
            return defaultValue;
        }

        public double GetDoubleValue(string name, double defaultValue)
        {
            object value = Unwrap(GetValue(name));
            try
            {
                // The invariant culture needs a point as decimal separator: "1.5" gives 1.5, while
                // true gives 1.
                if (value is IConvertible) return Convert.ToDouble(value, CultureInfo.InvariantCulture);
            }
            catch (Exception ex) when (ex is FormatException || ex is InvalidCastException || ex is OverflowException) { }
            return defaultValue;
        }

        public string GetStringValue(string name, string defaultValue)
        {
            object value = Unwrap(GetValue(name));
            if (value == null) return defaultValue;
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        private static object Unwrap(object value)
        {
            if (value is ColorSetting color) return color.Color.ToArgb();
            if (value is StringProperty text) return text.Value;
            return value;
        }

        /// <summary>
        /// Writes the global settings to the file that SettingsGlobalFileName gives.
        /// </summary>
        public static void SaveGlobalSettings()
        {
            // Nothing is written in a process that set neverSaveGlobalSettings or before the
            // settings were loaded.
            if (SettingsGlobalFileName.neverSaveGlobalSettings || globalSettings == null) return;
            string fileName = SettingsGlobalFileName.GetName();
            if (string.IsNullOrEmpty(fileName)) return;
            string directory = System.IO.Path.GetDirectoryName(fileName);
            if (!string.IsNullOrEmpty(directory)) Directory.CreateDirectory(directory);
            // File.Create truncates an existing file, and the ordinal key order keeps unchanged
            // settings in the same file order.
            using (FileStream stream = File.Create(fileName))
            using (Utf8JsonWriter writer = new Utf8JsonWriter(stream, new JsonWriterOptions { Indented = true }))
            {
                writer.WriteStartObject();
                foreach (KeyValuePair<string, object> entry in globalSettings.entries.OrderBy(e => e.Key, StringComparer.Ordinal))
                {
                    object value = entry.Value;
                    switch (value)
                    {
                        case bool b: writer.WriteBoolean(entry.Key, b); break;
                        // LoadFile reads numbers back as int when they fit Int32 and as double
                        // otherwise, so a long or float may change type.
                        case int i: writer.WriteNumber(entry.Key, i); break;
                        case long l: writer.WriteNumber(entry.Key, l); break;
                        case double d: writer.WriteNumber(entry.Key, d); break;
                        case float f: writer.WriteNumber(entry.Key, f); break;
                        case string s: writer.WriteString(entry.Key, s); break;
                        case StringProperty sp: writer.WriteString(entry.Key, sp.Value); break;
                        // Written as its number, so after a reload the entry is an int, which
                        // GetIntValue still reads.
                        case Enum e: writer.WriteNumber(entry.Key, Convert.ToInt64(e, CultureInfo.InvariantCulture)); break;
                        case ColorSetting c:
                            // The {"Color": argb} shape that LoadFile turns back into a
                            // ColorSetting.
                            writer.WriteStartObject(entry.Key);
                            writer.WriteNumber("Color", c.Color.ToArgb());
                            writer.WriteEndObject();
                            break;
                        case string[] lines:
                            writer.WriteStartArray(entry.Key);
                            foreach (string line in lines) writer.WriteStringValue(line);
                            writer.WriteEndArray();
                            break;
                        // A null entry is left out, so after a reload the name no longer exists.
                        case null: break;
                        default:
                            // lists, styles and the settings objects are kept in the kernel's JSON form
                            writer.WriteStartObject(entry.Key);
                            // A single "Json" member lets LoadFile tell this from a colour and
                            // pass it to JsonSerialize.FromString.
                            writer.WriteString("Json", JsonSerialize.ToString(value));
                            writer.WriteEndObject();
                            break;
                    }
                }
                writer.WriteEndObject();
            }
        }

        /// <summary>
        /// Discards the global settings in memory and reads them again from their file.
        /// </summary>
        public static void ReloadGlobalSettings()
        {
            // A read failure throws here, before the current entries are touched.
            Settings reloaded = Load();
            if (globalSettings == null)
            {
                globalSettings = reloaded;
                return;
            }
            // Copied into the existing instance, so references to GlobalSettings and its event
            // subscribers stay valid; names missing from the file are dropped unless AddDefaults
            // adds them back.
            globalSettings.entries.Clear();
            foreach (KeyValuePair<string, object> entry in reloaded.entries) globalSettings.entries[entry.Key] = entry.Value;
        }

        /// <summary>
        /// The typed entries that the program looks up by name and changes in place: colours and the
        /// auto save folder (as an editable property), the auto save's switch and interval, and the
        /// DXF/DWG substitute font. A value read from the file is kept.
        /// </summary>
        private void AddDefaults()
        {
            // A colour read from the file is already a ColorSetting and is kept; any other value
            // under these names is replaced by the default.
            foreach ((string name, Color color) in new[] { ("Select.HandleColor", Color.Blue), ("Colors.Feedback", Color.Red) })
            {
                if (!(GetValue(name) is ColorSetting)) entries[name] = new ColorSetting(name, color);
            }
            // Text saved for the folder becomes the new property's initial text; otherwise the
            // folder starts empty.
            if (!(GetValue("AutoSave.Folder") is StringProperty))
                entries["AutoSave.Folder"] = new StringProperty(GetValue("AutoSave.Folder") as string ?? string.Empty, "AutoSave.Folder");
            // a folder typed on the "Global" page is a change of the setting, as one chosen with its browse command
            // (these entries are made for the global settings only, also when they are read again)
            StringProperty folder = (StringProperty)entries["AutoSave.Folder"];
            // The global instance is looked up when the folder is set, and the StringProperty
            // itself, not the new text, is passed as the value.
            folder.OnSetValue = value => GlobalSettings.SettingChangedEvent?.Invoke("AutoSave.Folder", folder);
            // the main window's auto save reads these; as entries they can be changed on the "Global" page
            if (!ContainsSetting("AutoSave.Enabled")) entries["AutoSave.Enabled"] = true;
            if (!ContainsSetting("AutoSave.IntervalMinutes")) entries["AutoSave.IntervalMinutes"] = 10;
            // the font that DXF/DWG texts get whose style names no installed font
            if (!(GetValue("DxfDwg.SubstituteFont") is DxfDwgSubstituteFontSetting)) entries["DxfDwg.SubstituteFont"] = new DxfDwgSubstituteFontSetting();
        }

        /// <summary>
        /// The entries of the "Global" page of the properties explorer, by name: a setting that is an entry itself, and
        /// a yes/no, whole number, number or text setting as the entry of its type that changes the setting. Lists,
        /// colours and the recent files have no entry.
        /// </summary>
        public IPropertyEntry[] GetShowProperties()
        {
            List<IPropertyEntry> res = new List<IPropertyEntry>();
            // Ordinal name order; a type not matched below, such as a string array, gets no entry.
            foreach (string name in entries.Keys.OrderBy(n => n, StringComparer.Ordinal).ToList())
            {
                switch (entries[name])
                {
                    case IPropertyEntry entry:
                        res.Add(entry);
                        break;
                    case bool _:
                        // The lambdas capture this iteration's name and read the dictionary on
                        // each call, so entries follow later changes and edits go through SetValue
                        // and its event.
                        BooleanProperty yesNo = new BooleanProperty(name, "YesNo.Values");
                        yesNo.GetBooleanEvent += () => GetBoolValue(name, false);
                        yesNo.SetBooleanEvent += value => SetValue(name, value);
                        res.Add(yesNo);
                        break;
                    case int _:
                        IntegerProperty integer = new IntegerProperty(0, name);
                        integer.GetIntEvent += sender => GetIntValue(name, 0);
                        integer.SetIntEvent += (sender, value) => SetValue(name, value);
                        res.Add(integer);
                        break;
                    case double _:
                        res.Add(new DoubleProperty(() => GetDoubleValue(name, 0.0), value => SetValue(name, value), null, name));
                        break;
                    case string _:
                        res.Add(new StringProperty(null, name) { OnGetValue = () => GetStringValue(name, string.Empty), OnSetValue = value => SetValue(name, value) });
                        break;
                }
            }
            return res.ToArray();
        }

        private static Settings Load()
        {
            Settings res = LoadFile();
            // Defaults come after the file, so a stored value of the expected type wins.
            res.AddDefaults();
            if (res.GetValue(StringTable.LanguageSetting) is string language) StringTable.SetLanguage(language);
            return res;
        }

        private static Settings LoadFile()
        {
            Settings res = new Settings();
            // With neverSaveGlobalSettings set the file is not read either, so the process starts
            // from defaults.
            if (SettingsGlobalFileName.neverSaveGlobalSettings) return res;
            string fileName = SettingsGlobalFileName.GetName();
            // A missing file is no error and gives empty settings.
            if (string.IsNullOrEmpty(fileName) || !File.Exists(fileName)) return res;
            try
            {
                using (JsonDocument document = JsonDocument.Parse(File.ReadAllText(fileName)))
                {
                    if (document.RootElement.ValueKind != JsonValueKind.Object) return res;
                    foreach (JsonProperty property in document.RootElement.EnumerateObject())
                    {
                        JsonElement value = property.Value;
                        switch (value.ValueKind)
                        {
                            case JsonValueKind.True: res.entries[property.Name] = true; break;
                            case JsonValueKind.False: res.entries[property.Name] = false; break;
                            case JsonValueKind.String: res.entries[property.Name] = value.GetString(); break;
                            case JsonValueKind.Number:
                                // 3 becomes int; 2.5 or 3000000000 becomes double.
                                if (value.TryGetInt32(out int i)) res.entries[property.Name] = i;
                                else res.entries[property.Name] = value.GetDouble();
                                break;
                            case JsonValueKind.Array:
                                // String elements give their text, others their raw JSON, so [1,
                                // "a"] gives "1" and "a".
                                res.entries[property.Name] = value.EnumerateArray().Select(e => e.ValueKind == JsonValueKind.String ? e.GetString() : e.GetRawText()).ToArray();
                                break;
                            case JsonValueKind.Object:
                                // A "Color" member is tried before "Json"; an object matching
                                // neither is dropped.
                                if (value.TryGetProperty("Color", out JsonElement color) && color.TryGetInt32(out int argb))
                                    res.entries[property.Name] = new ColorSetting(property.Name, Color.FromArgb(argb));
                                else if (value.TryGetProperty("Json", out JsonElement json) && json.ValueKind == JsonValueKind.String)
                                    res.entries[property.Name] = JsonSerialize.FromString(json.GetString());
                                break;
                        }
                    }
                }
            }
            catch (Exception ex) when (ex is JsonException || ex is IOException || ex is UnauthorizedAccessException || ex is System.Runtime.Serialization.SerializationException)
            {
                // Parse, read and kernel deserialization failures become one SettingsException
                // naming the file; others pass through.
                throw new SettingsException("Global settings file " + fileName + " could not be read: " + ex.Message);
            }
            return res;
        }
    }
}
