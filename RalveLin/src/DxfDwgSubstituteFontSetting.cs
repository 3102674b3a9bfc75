/*
 * Keeps one substitute font name for DXF/DWG text and offers it as a multiple-choice property
 * whose choices are the installed font families. Each way of creating or loading the setting
 * (constructor, binary deserialization, JSON) resolves the stored name against the installed
 * families, falls back to a default when it is blank or unknown, and then rebuilds the label and
 * choices. When the user picks a different font, the field is updated and SettingChangedEvent is
 * raised. GetConfiguredFontName reads the active value from the global settings under the same
 * resource key.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Text;
using System.Linq;
using System.Runtime.Serialization;
using RalveLin.UserInterface;

namespace RalveLin
{
    [Serializable]
    internal sealed class DxfDwgSubstituteFontSetting : MultipleChoiceProperty, ISerializable, ISettingChanged, IJsonSerialize
    {
        private const string ResourceKey = "DxfDwg.SubstituteFont";
        private const string SettingName = "SubstituteFont";

        public event SettingChangedDelegate SettingChangedEvent;

        private string fontName;

        internal DxfDwgSubstituteFontSetting()
            : this(null)
        {
        }

        internal DxfDwgSubstituteFontSetting(string initialFontName)
        {
            // Matching ignores case, so "arial" is stored in the family's own spelling, "Arial".
            fontName = FindInstalledFontName(initialFontName) ?? GetDefaultFontName();
            BuildChoices();
        }

        private DxfDwgSubstituteFontSetting(SerializationInfo info, StreamingContext context)
        {
            try
            {
                // A stream without a FontName entry throws here. The null name left behind is
                // replaced by the default in EnsureValid.
                fontName = info.GetString("FontName");
            }
            catch (SerializationException)
            {
                fontName = null;
            }

            // This constructor does not chain to the others, so without this call the label and
            // choices would never be built.
            EnsureValid();
        }

        internal string FontName
        {
            get { return fontName; }
        }

        internal void EnsureValid()
        {
            // A name that is not installed on this machine goes back to the default here.
            fontName = FindInstalledFontName(fontName) ?? GetDefaultFontName();
            BuildChoices();
        }

        internal static string GetConfiguredFontName()
        {
            // If the global settings are not loaded or the entry holds another type, the default
            // is returned.
            DxfDwgSubstituteFontSetting setting = Settings.GlobalSettings?.GetValue(ResourceKey) as DxfDwgSubstituteFontSetting;
            if (setting == null)
            {
                return GetDefaultFontName();
            }

            if (!string.IsNullOrWhiteSpace(setting.FontName))
            {
                return setting.FontName;
            }

            return GetDefaultFontName();
        }

        private void BuildChoices()
        {
            resourceIdInternal = ResourceKey;
            propertyLabelText = StringTable.GetString(ResourceKey);
            // Passing the current name keeps it in the list even if it is not installed, so
            // SelectedText always names an existing choice.
            choices = GetInstalledFontNames(fontName);
            SelectedText = fontName;
        }

        protected override void OnSelectionChanged(string selected)
        {
            base.OnSelectionChanged(selected);

            // Blank selections and re-picking the same name are ignored, so the event fires only
            // on a real change. The comparison is ordinal, so a change in letter case alone counts
            // as a change.
            if (string.IsNullOrWhiteSpace(selected) || string.Equals(fontName, selected, StringComparison.Ordinal))
            {
                return;
            }

            fontName = selected;
            // The field is set before the event fires, so handlers that read FontName see the new
            // value.
            SettingChangedEvent?.Invoke(SettingName, fontName);
        }

        public override string ToString()
        {
            return fontName ?? string.Empty;
        }

        private static string GetDefaultFontName()
        {
            // The order is the priority: the first name found installed is returned.
            string[] preferred = new string[]
            {
                "游ゴシック",
                "Yu Gothic",
                "Yu Gothic UI",
                "ＭＳ ゴシック",
                "MS Gothic",
                "Meiryo",
                "Arial",
            };

            foreach (string name in preferred)
            {
                string installed = FindInstalledFontName(name);
                if (installed != null)
                {
                    return installed;
                }
            }

            try
            {
                // Without a preferred font the system's sans-serif face is taken: the first installed family may be a
                // symbol font, which draws letters and digits as other signs.
                return FontFamily.GenericSansSerif.Name;
            }
            catch
            {
            }

            // Reached only if the generic face throws. The first preferred name is returned even
            // if it is not installed.
            return preferred[0];
        }

        internal static string FindInstalledFontName(string requested)
        {
            if (string.IsNullOrWhiteSpace(requested))
            {
                return null;
            }

            try
            {
                // Failures while listing families are swallowed and treated as "not found".
                foreach (FontFamily family in FontFamily.Families)
                {
                    if (string.Equals(family.Name, requested, StringComparison.OrdinalIgnoreCase))
                    {
                        return family.Name;
                    }
                }
            }
            catch
            {
            }

            return null;
        }

        private static string[] GetInstalledFontNames(string currentFont)
        {
            List<string> names = new List<string>();

            try
            {
                foreach (FontFamily family in FontFamily.Families)
                {
                    // Duplicate family names are listed once. Contains compares case-sensitively.
                    if (!names.Contains(family.Name))
                    {
                        names.Add(family.Name);
                    }
                }
            }
            catch
            {
            }

            if (!string.IsNullOrWhiteSpace(currentFont) && !names.Contains(currentFont))
            {
                names.Add(currentFont);
            }

            // The list is empty only when enumeration failed and there was no current font.
            if (names.Count == 0)
            {
                names.Add(GetDefaultFontName());
            }

            // Sorting uses the current culture, so the order of choices follows the UI culture.
            names.Sort(StringComparer.CurrentCultureIgnoreCase);
            return names.ToArray();
        }

        #region ISerializable
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            // Only the name is stored, and choices are rebuilt on load.
            info.AddValue("FontName", fontName);
        }
        #endregion

        #region IJsonSerialize
        public void GetObjectData(IJsonWriteData data)
        {
            data.AddProperty("FontName", fontName);
        }

        public void SetObjectData(IJsonReadData data)
        {
            // A missing property gives null, which EnsureValid replaces with the default.
            fontName = data.HasProperty("FontName") ? data.GetProperty<string>("FontName") : null;
            EnsureValid();
        }
        #endregion
    }
}
