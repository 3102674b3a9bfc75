/*
 * Holds the project-wide default text size, font face and font style. It shows them as editable
 * entries in a property group and stores them through both binary serialization and a JSON
 * interface. Each setter ignores invalid or unchanged input and raises SettingChangedEvent only on
 * a real change. The two deserialization paths write the fields directly, then call EnsureValid to
 * repair size and font name before BuildProperties rebuilds the editor entries. Font choices come
 * from the installed families, with a language-dependent fallback face.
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
    /// The keys "TextSize", "FontName" and "FontStyle" are shared by the binary and JSON forms and
    /// by both read paths, so renaming one stops stored values from being read back.
    /// </summary>
    [Serializable]
    internal sealed class TextDefaultsSettings : ShowPropertyGroup, ISettingChanged, ISerializable, IJsonSerialize
    {
        /// <summary>
        /// Used as the constructor default, as the repair value in EnsureValid, and when JSON data
        /// has no TextSize.
        /// </summary>
        internal const double InitialTextSize = 5.0;
        private double textSize;
        private string fontName;
        private System.Drawing.FontStyle fontStyle;

        internal TextDefaultsSettings() : base("Project.TextDefaults")
        {
            textSize = InitialTextSize;
            // Fields are set before BuildProperties because fontName is passed to the font choice
            // list as the current selection.
            fontName = GetEnvironmentDefaultFont();
            fontStyle = System.Drawing.FontStyle.Regular;

            BuildProperties();
        }

        private TextDefaultsSettings(SerializationInfo info, StreamingContext context) :
            base("Project.TextDefaults")
        {
            // FontStyle is read as the int that GetObjectData wrote, and it is cast back without
            // masking. A null or blank FontName is replaced by EnsureValid before the properties
            // are built.
            textSize = info.GetDouble("TextSize");
            fontName = info.GetString("FontName");
            fontStyle =
                (System.Drawing.FontStyle)
                    info.GetInt32("FontStyle");

            EnsureValid();
            BuildProperties();
        }

        internal double TextSize
        {
            get => textSize;
            set
            {
                // Only finite sizes above Precision.eps are taken. Zero, negatives, NaN,
                // infinities and the current value are dropped silently with no event. For
                // example, setting 0 leaves the previous size in place.
                if (value > Precision.eps &&
                    !double.IsNaN(value) &&
                    !double.IsInfinity(value) &&
                    textSize != value)
                {
                    textSize = value;
                    SettingChangedEvent?.Invoke("TextSize", value);
                }
            }
        }

        internal string FontName
        {
            get => fontName;
            set
            {
                // Null, empty or whitespace names are rejected. The comparison is ordinal, so
                // changing "arial" to "Arial" counts as a change and raises the event.
                if (!string.IsNullOrWhiteSpace(value) &&
                    !string.Equals(
                        fontName,
                        value,
                        StringComparison.Ordinal))
                {
                    fontName = value;
                    SettingChangedEvent?.Invoke("FontName", value);
                }
            }
        }

        /// <summary>
        /// Exposes the combined flags read-only; single bits change only through the four bool
        /// properties below.
        /// </summary>
        internal System.Drawing.FontStyle TextFontStyle => fontStyle;

        public bool Bold
        {
            get => HasStyle(System.Drawing.FontStyle.Bold);
            set => SetStyle(
                System.Drawing.FontStyle.Bold,
                value,
                "Bold");
        }

        public bool Italic
        {
            get => HasStyle(System.Drawing.FontStyle.Italic);
            set => SetStyle(
                System.Drawing.FontStyle.Italic,
                value,
                "Italic");
        }

        public bool Underline
        {
            get => HasStyle(System.Drawing.FontStyle.Underline);
            set => SetStyle(
                System.Drawing.FontStyle.Underline,
                value,
                "Underline");
        }

        public bool Strikeout
        {
            get => HasStyle(System.Drawing.FontStyle.Strikeout);
            set => SetStyle(
                System.Drawing.FontStyle.Strikeout,
                value,
                "Strikeout");
        }

        private bool HasStyle(System.Drawing.FontStyle style)
        {
            // True when any bit of the given style is set; each caller passes a single flag.
            return (fontStyle & style) != 0;
        }

        private void SetStyle(
            System.Drawing.FontStyle style,
            bool enabled,
            string settingName)
        {
            // Sets or clears one bit and leaves the others as they are. For example, clearing
            // Italic from Bold|Italic gives Bold. Setting Bold when it is already on gives the
            // same value and returns without an event. The event carries the bool, not the
            // combined style.
            var value =
                enabled
                    ? fontStyle | style
                    : fontStyle & ~style;
            if (value == fontStyle)
            {
                return;
            }

            fontStyle = value;
            SettingChangedEvent?.Invoke(
                settingName,
                enabled);
        }

        internal void EnsureValid()
        {
            // Uses the same limits as the TextSize setter, so any size the setter would refuse is
            // reset to 5.0. fontStyle is not checked here.
            if (textSize <= Precision.eps ||
                double.IsNaN(textSize) ||
                double.IsInfinity(textSize))
            {
                textSize = InitialTextSize;
            }
            if (string.IsNullOrWhiteSpace(fontName))
            {
                fontName = GetEnvironmentDefaultFont();
            }
        }

        private void BuildProperties()
        {
            // Clearing first lets this run again from SetObjectData without duplicating entries
            // added by the constructor.
            ClearSubEntries();

            // Bound through the TextSize property, so edits pass its checks and raise the change
            // event.
            var textSizeProperty = new DoubleProperty(
                () => TextSize,
                value => TextSize = value,
                null,
                "TextDefaults.TextSize")
            {
                DecimalDigits = 4
            };

            // The choice list and initial selection are taken from fontName at the moment
            // BuildProperties runs.
            var fontNameProperty = new MultipleChoiceProperty(
                "Text.Font",
                GetInstalledFontNames(fontName),
                fontName);
            fontNameProperty.ValueChangedEvent += (sender, value) =>
            {
                // A non-string value becomes null through the cast, and the FontName setter then
                // ignores it.
                FontName = value as string;
            };

            var format =
                new ShowPropertyGroup("Text.Font.Format");
            // The bool entries name the public properties by nameof, so renaming Bold, Italic,
            // Underline or Strikeout keeps the binding in step.
            format.AddSubEntries(
                fontNameProperty,
                new BooleanProperty(this, nameof(Bold), "Text.Bold", "Text.Bold.Values"),
                new BooleanProperty(this, nameof(Italic), "Text.Italic", "Text.Italic.Values"),
                new BooleanProperty(this, nameof(Underline), "Text.Underline", "Text.Underline.Values"),
                new BooleanProperty(this, nameof(Strikeout), "Text.Strikeout", "Text.Strikeout.Values"));

            AddSubEntries(
                textSizeProperty,
                format);
        }

        private static string GetEnvironmentDefaultFont()
        {
            // Japanese is detected either from the application's active language or from the UI
            // culture's two-letter code.
            bool isJapanese =
                string.Equals(
                    StringTable.ActiveLanguage,
                    "japanese",
                    StringComparison.OrdinalIgnoreCase) ||
                string.Equals(
                    CultureInfo.CurrentUICulture.TwoLetterISOLanguageName,
                    "ja",
                    StringComparison.OrdinalIgnoreCase);

            var preferred =
                isJapanese
                    ? new[]
                    {
                        "游ゴシック",
                        "Yu Gothic",
                        "ＭＳ ゴシック",
                        "MS Gothic",
                        "Arial"
                    }
                    : new[]
                    {
                        "Arial"
                    };

            try
            {
                // Preferred names are tried in order. The installed family's own spelling is
                // returned, because the match ignores case.
                foreach (var name in preferred)
                {
                    foreach (var family in
                        System.Drawing.FontFamily.Families)
                    {
                        if (string.Equals(
                                family.Name,
                                name,
                                StringComparison.OrdinalIgnoreCase))
                        {
                            return family.Name;
                        }
                    }
                }
                // Without a preferred font the system's sans-serif face is taken: the first installed
                // family may be a symbol font, which draws letters and digits as other signs.
                return System.Drawing.FontFamily.GenericSansSerif.Name;
            }
#pragma warning disable CA1031
            catch
            {
            }
#pragma warning restore CA1031

            // Reached only when enumerating families throws; the first preferred name is then
            // returned without checking that it is installed.
            return preferred[0];
        }

        private static string[] GetInstalledFontNames(string currentFont)
        {
            // Collects distinct installed family names. If enumeration fails partway, the names
            // gathered so far are kept.
            var names = new List<string>();
            try
            {
                foreach (var family in
                    System.Drawing.FontFamily.Families)
                {
                    if (!names.Contains(family.Name))
                    {
                        names.Add(family.Name);
                    }
                }
            }
#pragma warning disable CA1031
            catch
            {
            }
#pragma warning restore CA1031

            // The current font is added even if it is not installed, so it still appears as a
            // choice. An empty list falls back to the environment default.
            if (!string.IsNullOrWhiteSpace(currentFont) &&
                !names.Contains(currentFont))
            {
                names.Add(currentFont);
            }
            if (names.Count == 0)
            {
                names.Add(GetEnvironmentDefaultFont());
            }

            // Sorting ignores case, but Contains above is case-sensitive, so names that differ
            // only in case both remain.
            names.Sort(StringComparer.CurrentCultureIgnoreCase);
            return names.ToArray();
        }
        #region ISettingChanged メンバ

        /// <summary>
        /// Raised by the TextSize, FontName and style setters with the setting name and new value;
        /// the deserialization paths never raise it.
        /// </summary>
        public event SettingChangedDelegate SettingChangedEvent;

        #endregion

        #region ISerializable メンバ

        public void GetObjectData(
            SerializationInfo info, StreamingContext context)
        {
            info.AddValue("TextSize", textSize);
            info.AddValue("FontName", fontName);
            // Written as int to match the GetInt32 call in the deserialization constructor.
            info.AddValue(
                "FontStyle",
                (int)fontStyle);
        }

        #endregion

        #region IJsonSerialize メンバ

        public void GetObjectData(IJsonWriteData data)
        {
            data.AddProperty("TextSize", textSize);
            data.AddProperty("FontName", fontName);
            // Written as the enum type, which SetObjectData reads back as the same enum.
            data.AddProperty("FontStyle", fontStyle);
        }

        public void SetObjectData(IJsonReadData data)
        {
            // Each missing key gets its default. A missing FontName becomes null, and EnsureValid
            // then replaces it with the environment font. No change events are raised while
            // loading.
            textSize =
                data.HasProperty("TextSize")
                    ? data.GetProperty<double>("TextSize")
                    : InitialTextSize;
            fontName =
                data.HasProperty("FontName")
                    ? data.GetProperty<string>("FontName")
                    : null;
            fontStyle =
                data.HasProperty("FontStyle")
                    ? data.GetProperty<
                        System.Drawing.FontStyle>("FontStyle")
                    : System.Drawing.FontStyle.Regular;

            EnsureValid();
            BuildProperties();
        }

        #endregion
    }
}
