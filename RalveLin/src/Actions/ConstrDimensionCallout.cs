/*
 * Builds a location dimension drawn as a balloon or a marker callout from interactive point input.
 * OnSetAction creates the dimension and seeds its text with the next free value in the configured
 * sequence, looking at existing callouts of the same symbol type. It then applies the configured
 * prefix, suffix and attributes, and wires the point inputs and string properties to the
 * dimension. In balloon mode the user first picks a source point, and the object snapped there may
 * link the callout to a parts-list component, whose balloon number then replaces the text.
 * unlinkedText keeps the initial or user-typed text for when no component is linked, and OnDone
 * commits a linked balloon number inside an undo frame before the base action finishes.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Balloon mode asks for a source point and then a center; marker mode asks only for a center,
    /// which also becomes the dimension's single point.
    /// </summary>
    class ConstrDimensionCallout : ConstructAction
    {
        /// <summary>
        /// Fixed at construction; it selects the symbol type, the id string, the input order and
        /// whether OnDone commits a balloon number.
        /// </summary>
        private readonly bool balloon;
        private RalveLin.GeoObject.Dimension dimension;
        private GeoPointInput sourceInput;
        private GeoPointInput centerInput;
        private InputContainer propertiesInput;
        /// <summary>
        /// Used both as the TitleId and as the GetID result, so the two always agree.
        /// </summary>
        private readonly string idString;
        /// <summary>
        /// Text the callout returns to when no component is linked. It is set from the initial
        /// value and from every text edit, and it is handed to the numbering code when a component
        /// is linked or committed.
        /// </summary>
        private string unlinkedText;

        public ConstrDimensionCallout(bool balloon)
        {
            this.balloon = balloon;
            idString = balloon ? "Constr.Dimension.Balloon" : "Constr.Dimension.Marker";
        }

        public override void OnSetAction()
        {
            dimension = RalveLin.GeoObject.Dimension.Construct();
            dimension.DimType = RalveLin.GeoObject.Dimension.EDimType.DimLocation;
            dimension.LocationSymbolType = balloon
                ? RalveLin.GeoObject.Dimension.ELocationSymbolType.Balloon
                : RalveLin.GeoObject.Dimension.ELocationSymbolType.Marker;
            dimension.Normal = ActiveDrawingPlane.Normal;
            // Exactly one point is added here. SetSource and SetCenter overwrite point 0 rather
            // than adding further points.
            dimension.AddPoint(GeoPoint.Origin);
            dimension.DimLineRef = ConstrDefaults.DefaultDimPoint;
            // The sequence type must be set before GetInitialValue runs, because it decides
            // whether the next integer or the next letter is chosen.
            dimension.CalloutSequenceType = GetConfiguredSequenceType();
            // Used only when no existing callout text fits the sequence; the setting's default is
            // "1".
            string placeholder = Settings.GlobalSettings.GetStringValue(
                "Callout.DefaultValue", "1");
            string initialValue = GetInitialValue(
                Frame?.ActiveView?.Model,
                dimension.LocationSymbolType,
                dimension.CalloutSequenceType,
                placeholder);
            dimension.SetDimText(0, initialValue);
            unlinkedText = initialValue;
            if (balloon)
            {
                ComponentNumbering.For(Frame?.ActiveView?.Model);
            }
            dimension.SetPrefix(0,
                Settings.GlobalSettings.GetStringValue("Callout.Prefix", string.Empty));
            dimension.SetPostfix(0,
                Settings.GlobalSettings.GetStringValue("Callout.Suffix", string.Empty));
            // The names come from the Callout.Attributes setting first, followed by any active
            // parts-list columns not already named.
            ParseConfiguredAttributes(Frame?.Project, out string[] attrNames, out string[] attrValues);
            dimension.SetCalloutAttributes(attrNames, attrValues);
            TitleId = idString;
            ActiveObject = dimension;
            // Kept hidden until a point is given, so the default placement is never drawn.
            ShowActiveObject = false;

            sourceInput = new GeoPointInput("Constr.Dimension.Callout.Source");
            // The source uses the extended event, whose handler returns a bool and relinks to the
            // snapped object.
            sourceInput.SetGeoPointExEvent += SetSource;
            centerInput = new GeoPointInput("Constr.Dimension.Callout.Center");
            centerInput.SetGeoPointEvent += SetCenter;

            UserInterface.StringProperty textProperty =
                new UserInterface.StringProperty(GetText(), "Constr.Dimension.Callout.Text");
            // The delegates read and write the dimension directly, so the property shows the
            // current text even after linking replaces it.
            textProperty.OnGetValue = GetText;
            textProperty.OnSetValue = SetText;
            UserInterface.StringProperty prefixProperty =
                new UserInterface.StringProperty(GetPrefix(), "Constr.Dimension.Callout.Prefix");
            prefixProperty.OnGetValue = GetPrefix;
            prefixProperty.OnSetValue = SetPrefix;
            UserInterface.StringProperty suffixProperty =
                new UserInterface.StringProperty(GetSuffix(), "Constr.Dimension.Callout.Suffix");
            suffixProperty.OnGetValue = GetSuffix;
            suffixProperty.OnSetValue = SetSuffix;
            UserInterface.MultipleChoiceProperty sequenceProperty =
                new("Constr.Dimension.Callout.Sequence", (int)dimension.CalloutSequenceType);
            sequenceProperty.ValueChangedEvent +=
                delegate(object sender, object selected)
                {
                    // Any index outside 0..2 is ignored by SetSequence.
                    SetSequence(sequenceProperty.ChoiceIndex(selected as string));
                };

            propertiesInput = new InputContainer("Constr.Dimension.Callout.Properties");
            propertiesInput.SetShowProperties(new UserInterface.IPropertyEntry[]
                {
                    textProperty, prefixProperty, suffixProperty, sequenceProperty
                });

            // Marker mode has no source input; SetCenter supplies its only point.
            if (balloon)
                SetInput(sourceInput, centerInput, propertiesInput);
            else
                SetInput(centerInput, propertiesInput);
            ShowAttributes = true;
            base.OnSetAction();
            propertiesInput.Open(true);
        }

        /// <summary>
        /// Reads the stored sequence index and resets anything outside 0..2 to 0. For example, a
        /// stored 5 gives 0, so the cast only produces 0, 1 or 2.
        /// </summary>
        private Dimension.ECalloutSequenceType GetConfiguredSequenceType()
        {
            int sequenceIndex = Settings.GlobalSettings.GetIntValue("Callout.Sequence", 0);
            if (sequenceIndex < 0 || sequenceIndex > 2) sequenceIndex = 0;
            return (Dimension.ECalloutSequenceType)sequenceIndex;
        }

        /// <summary>
        /// Parses Callout.Attributes as semicolon-separated name=value pairs, then appends each
        /// active parts-list column not already named, with an empty value; Quantity is skipped.
        /// For example, "Material=Steel;Finish" gives the names Material and Finish with the values
        /// Steel and "". The two output arrays stay parallel by index.
        /// </summary>
        private static void ParseConfiguredAttributes(Project project, out string[] names, out string[] values)
        {
            List<string> attributeNames = new();
            List<string> attributeValues = new();
            string attributeSettings = Settings.GlobalSettings.GetStringValue(
                "Callout.Attributes", string.Empty);
            foreach (string pair in attributeSettings.Split(';', StringSplitOptions.RemoveEmptyEntries))
            {
                int equalIndex = pair.IndexOf('=');
                // Without '=', the whole trimmed entry is the name. Entries whose name is empty,
                // such as "=x" or "  ", are dropped.
                string variable = (equalIndex < 0 ? pair : pair.Substring(0, equalIndex)).Trim();
                if (variable.Length == 0) continue;

                attributeNames.Add(variable);
                attributeValues.Add(equalIndex < 0
                    ? string.Empty
                    : pair.Substring(equalIndex + 1).Trim());
            }

            // With no project, the default column definitions are used instead.
            IEnumerable<PartsListColumnDefinition> columns = project?.PartsListColumns
                ?? PartsListVariables.CreateDefaultColumns();
            foreach (PartsListColumnDefinition column in PartsListVariables.ActiveColumns(columns))
            {
                if (column.Variable == "Quantity") continue;
                // The match ignores case, so a configured "material" suppresses a column named
                // "Material". Duplicates inside the setting itself are kept.
                if (!attributeNames.Exists(name => string.Equals(
                    name, column.Variable, StringComparison.OrdinalIgnoreCase)))
                {
                    attributeNames.Add(column.Variable);
                    attributeValues.Add(string.Empty);
                }
            }

            names = attributeNames.ToArray();
            values = attributeValues.ToArray();
        }

        /// <summary>
        /// Puts point 0 at the picked source. While the center is not fixed, the text moves to
        /// WorldLength(20.0) along the sum of the drawing plane's X and Y directions. Returning
        /// true accepts the point.
        /// </summary>
        private bool SetSource(GeoPoint point, SnapPointFinder.DidSnapModes didSnap)
        {
            dimension.SetPoint(0, point);
            if (!centerInput.Fixed)
            {
                double offset = WorldLength(20.0);
                dimension.DimLineRef = point + offset * (ActiveDrawingPlane.DirectionX + ActiveDrawingPlane.DirectionY);
            }
            // The link is redone on every source pick, so moving the source to another object
            // updates or clears the link.
            LinkToComponent(LastSnapObject);
            ShowActiveObject = true;
            return true;
        }

        /// <summary>
        /// Removes any previous link first, so each call leaves exactly one of two states. Either
        /// the callout is unlinked, with unlinkedText and the configured attributes restored, or it
        /// is linked to the owning component and synchronized with it.
        /// </summary>
        private void LinkToComponent(IGeoObject snappedObject)
        {
            IGeoObject component = PartsListComponentData.FindOwningComponent(snappedObject);
            var additionalVariables = PartsListVariables.GetComponentVariables(
                Frame?.Project?.PartsListColumns ?? PartsListVariables.CreateDefaultColumns());
            PartsListComponentData effectiveData = PartsListComponentData.GetEffective(
                component,
                additionalVariables);

            dimension.UserData.RemoveUserData("RalveLin.PartsList.LinkedComponent");
            // A component qualifies if numbering treats it as a component, or if its effective
            // parts-list data has values for the column variables. Otherwise the callout falls
            // back to its unlinked state.
            if (component == null || (!ComponentNumbering.IsComponent(component) && !effectiveData.HasValuesFor(additionalVariables)))
            {
                dimension.SetDimText(0, unlinkedText);
                ParseConfiguredAttributes(Frame?.Project, out string[] configuredNames, out string[] configuredValues);
                dimension.SetCalloutAttributes(configuredNames, configuredValues);
                return;
            }

            dimension.UserData.Add("RalveLin.PartsList.LinkedComponent", component);
            PartsListOperations.SynchronizeLinkedCallout(dimension, component, additionalVariables);
            // Only numbered components replace the text, using the balloon number worked out from
            // the sequence type and unlinkedText.
            if (ComponentNumbering.IsComponent(component))
            {
                ComponentNumbering numbering = ComponentNumbering.For(ComponentNumbering.GetModel(component));
                if (numbering != null)
                    dimension.SetDimText(0, numbering.BalloonNumber(component, dimension.CalloutSequenceType, unlinkedText));
            }
        }

        /// <summary>
        /// The using-declared undo frame is disposed when the method ends, after base.OnDone. The
        /// balloon commit and the base completion therefore share one undo frame.
        /// </summary>
        public override void OnDone()
        {
            using var undoFrame = Frame.Project.Undo.UndoFrame;
            // A number is committed only for a shown balloon that is still linked; markers and
            // unlinked balloons finish through the base alone.
            if (balloon && ShowActiveObject
                && dimension.UserData.GetData("RalveLin.PartsList.LinkedComponent") is IGeoObject linkedComponent)
            {
                ComponentNumbering.For(ComponentNumbering.GetModel(linkedComponent))
                    ?.CommitBalloon(linkedComponent, dimension, unlinkedText);
            }
            base.OnDone();
        }

        /// <summary>
        /// In marker mode the center is also the dimension point, because there is no source input.
        /// In balloon mode only the text position moves.
        /// </summary>
        private void SetCenter(GeoPoint point)
        {
            dimension.DimLineRef = point;
            if (!balloon)
                dimension.SetPoint(0, point);
            ShowActiveObject = true;
        }

        private string GetText() => dimension.GetDimText(0);

        /// <summary>
        /// An edit also becomes the unlinked fallback text; null is stored as an empty string.
        /// </summary>
        private void SetText(string value)
        {
            unlinkedText = value ?? string.Empty;
            dimension.SetDimText(0, value ?? string.Empty);
        }

        private string GetPrefix() => dimension.GetPrefix(0);

        private void SetPrefix(string value) => dimension.SetPrefix(0, value ?? string.Empty);

        private string GetSuffix() => dimension.GetPostfix(0);

        private void SetSuffix(string value) => dimension.SetPostfix(0, value ?? string.Empty);

        /// <summary>
        /// Only indices 0..2 are accepted; any other index leaves the sequence unchanged. Existing
        /// text is not renumbered.
        /// </summary>
        private void SetSequence(int selection)
        {
            if (selection < 0 || selection > 2) return;

            dimension.CalloutSequenceType = (Dimension.ECalloutSequenceType)selection;
        }

        /// <summary>
        /// Collects the first text of each top-level location dimension with the same symbol type,
        /// so balloons and markers are numbered separately. With a null model the list stays empty
        /// and the configured value is returned.
        /// </summary>
        private static string GetInitialValue(
            Model model,
            Dimension.ELocationSymbolType symbolType,
            Dimension.ECalloutSequenceType sequenceType,
            string configuredValue)
        {
            var existingValues = new List<string>();
            if (model != null)
            {
                for (int i = 0; i < model.Count; i++)
                {
                    if (model[i] is not Dimension dim) continue;
                    if (dim.DimType != Dimension.EDimType.DimLocation
                        || dim.LocationSymbolType != symbolType) continue;

                    existingValues.Add(dim.GetDimText(0));
                }
            }

            return GetNextAvailableValue(existingValues, sequenceType, configuredValue);
        }

        /// <summary>
        /// For Integer, returns one more than the highest text that parses as an invariant integer.
        /// For example, "3", "10" and "A" give "11", and a highest value of long.MaxValue is
        /// returned unchanged. For Alphabetic, trimmed single letters A–Z count in any case, and
        /// the next letter is returned: "b" and "C" give "D", while "Z" stays "Z". Other sequence
        /// types, or no matching text, return the configured value.
        /// </summary>
        internal static string GetNextAvailableValue(
            IEnumerable<string> existingValues,
            Dimension.ECalloutSequenceType sequenceType,
            string configuredValue)
        {
            configuredValue ??= string.Empty;
            if (existingValues == null) return configuredValue;

            if (sequenceType == Dimension.ECalloutSequenceType.Integer)
            {
                bool haveValue = false;
                // The haveValue flag separates "nothing parsed" from a real value equal to
                // long.MinValue.
                long highestValue = long.MinValue;
                foreach (string value in existingValues)
                {
                    // NumberStyles.Integer allows surrounding whitespace and a leading sign, so "
                    // 7" and "-2" both count.
                    if (!long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out long number)) continue;

                    haveValue = true;
                    if (number > highestValue) highestValue = number;
                }
                if (haveValue)
                    return highestValue == long.MaxValue
                        ? highestValue.ToString(CultureInfo.InvariantCulture)
                        : (highestValue + 1).ToString(CultureInfo.InvariantCulture);
                return configuredValue;
            }

            if (sequenceType == Dimension.ECalloutSequenceType.Alphabetic)
            {
                char highestLetter = '\0';
                foreach (string value in existingValues)
                {
                    if (string.IsNullOrWhiteSpace(value) || value.Trim().Length != 1) continue;

                    char letter = char.ToUpperInvariant(value.Trim()[0]);
                    if (letter >= 'A' && letter <= 'Z' && letter > highestLetter) highestLetter = letter;
                }
                if (highestLetter != '\0')
                    return highestLetter >= 'Z' ? "Z" : ((char)(highestLetter + 1)).ToString();
                return configuredValue;
            }

            return configuredValue;
        }

        /// <summary>
        /// Steps a single value: "9" gives "10", "c" gives "D", and "Z" stays "Z". Non-numeric or
        /// multi-character text, long.MaxValue and other sequence types return the input unchanged,
        /// with null treated as empty.
        /// </summary>
        internal static string GetNextValue(string current, Dimension.ECalloutSequenceType sequenceType)
        {
            current ??= string.Empty;
            if (sequenceType == Dimension.ECalloutSequenceType.Integer &&
                long.TryParse(current, NumberStyles.Integer, CultureInfo.InvariantCulture, out long number) &&
                number < long.MaxValue)
                return (number + 1).ToString(CultureInfo.InvariantCulture);

            if (sequenceType == Dimension.ECalloutSequenceType.Alphabetic && current.Length == 1)
            {
                char letter = char.ToUpperInvariant(current[0]);
                if (letter >= 'A' && letter < 'Z') return ((char)(letter + 1)).ToString();
                if (letter == 'Z') return "Z";
            }

            return current;
        }

        public override string GetID() => idString;
    }
}
