/*
 * Drives one sheet metal command inside the construct framework, from gathering its inputs to
 * writing the result into the model. OnSetAction builds the command's input fields. Each field
 * keeps its value in a closure and is registered by key, so an outside panel can read and set it
 * through the public key-based members, gated by IsFieldVisible and IsFieldEnabled. ApplyAsync
 * reads every value on the calling thread, clones the target solid and runs the geometry step in
 * Task.Run. It then returns to the canvas thread, checks that the model is still the one it
 * started from, and swaps the solid inside an undo frame. Model change events cancel a running
 * calculation unless the action's own publishing flag is set. Notify rebuilds the feedback guides
 * and then raises Changed.
 */
using RalveLin.Attribute;
using RalveLin.GeoObject;
using RalveLin.SheetMetal;
using RalveLin.UserInterface;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Text;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;

namespace RalveLin.Actions
{
	/// <summary>
	/// One instance serves a single command value fixed at construction. The switch in OnSetAction
	/// decides which keys exist, so key lookups elsewhere are only valid for the fields that
	/// command created.
	/// </summary>
	public sealed class SheetMetalCommandAction : ConstructAction
	{
		/// <summary>
		/// Every input in creation order. OnSetAction hands this list to SetInput, so the order of
		/// the helper calls in the switch is the order the inputs are registered.
		/// </summary>
		readonly List<object> inputs = new();
		/// <summary>
		/// Field key without the "SheetMetal." prefix mapped to its input. Public setters look keys
		/// up here and ignore unknown ones, and FieldKeys is built from these keys.
		/// </summary>
		readonly Dictionary<string, InputObject> namedInputs = new();
		/// <summary>
		/// Getter closures over the value captured by Length or Number. Lengths are stored in
		/// internal units, and only accepted values ever reach the closure.
		/// </summary>
		readonly Dictionary<string, Func<double>> numbers = new();
		readonly Dictionary<string, Func<int>> choices = new();
		/// <summary>
		/// Untranslated option names for each choice. SetChoice uses their count as the exclusive
		/// upper bound for an index.
		/// </summary>
		readonly Dictionary<string, string[]> choiceKeys = new();
		/// <summary>
		/// True for fields made by Length and false for those made by Number. DisplayNumber uses
		/// this to decide whether a unit conversion applies.
		/// </summary>
		readonly Dictionary<string, bool> lengths = new();
		const string Prefix = "MenuId.SheetMetal.";
		readonly SheetMetalCommand command;
		readonly IGeoObject[] preselection;
		/// <summary>
		/// Active model captured in OnSetAction. Every usability check and the final replacement
		/// compare against this exact instance.
		/// </summary>
		Model model;
		/// <summary>
		/// Solid the command currently works on. It is null after deselection or removal, and it is
		/// replaced by the result after a successful apply.
		/// </summary>
		Solid target;
		GeoObjectInput bodyInput;
		/// <summary>
		/// Non-null only while ApplyAsync runs its calculation, which is what makes IsBusy true.
		/// </summary>
		CancellationTokenSource cancellation;
		/// <summary>
		/// attached spans OnSetAction to OnRemoveAction. publishing is set while the action writes
		/// to the model itself, so its own change events do not cancel work or report a changed
		/// source.
		/// </summary>
		bool attached, publishing;
		/// <summary>
		/// Shared by the placement input, roll origin, forming centre and flat pattern location. It
		/// stays at the origin until a point is picked.
		/// </summary>
		GeoPoint placement = GeoPoint.Origin;
		Project project;
		/// <summary>
		/// Only Forming cares about this flag: creating a form is refused until a point has been
		/// picked since the last body change.
		/// </summary>
		bool placementPicked;
		/// <summary>
		/// Drawing plane captured when a BasePlate command starts. The plate is later built against
		/// this plane even if the active plane changes meanwhile.
		/// </summary>
		Plane basePlateReferencePlane;
		FlangeRangeGuide rangeFeedback;
		BendFaceGuide bendFaceFeedback;

		/// <summary>
		/// Default contour profile of two steps: one with default values and one turned by -90
		/// degrees.
		/// </summary>
		SheetMetalProfileStep[] profileSteps = new SheetMetalProfileStep[] { new SheetMetalProfileStep(), new SheetMetalProfileStep { Angle = -90 } };
		/// <summary>
		/// Returns fresh copies, so callers cannot change the stored steps. ApplyAsync captures
		/// this copy before leaving the calling thread.
		/// </summary>
		public SheetMetalProfileStep[] ProfileSteps => profileSteps.Select(s => new SheetMetalProfileStep { Angle = s.Angle, Length = s.Length, Radius = s.Radius }).ToArray();
		/// <summary>
		/// The same copy with Length and Radius converted to display units. Angle is left untouched
		/// because it is not a length.
		/// </summary>
		public SheetMetalProfileStep[] DisplayProfileSteps => profileSteps.Select(s => new SheetMetalProfileStep { Angle = s.Angle, Length = DrawingUnits.ToDisplay(s.Length, Frame), Radius = DrawingUnits.ToDisplay(s.Radius, Frame) }).ToArray();
		/// <summary>
		/// Replaces the whole profile, but is ignored while a calculation runs. With displayUnits
		/// set, Length and Radius are converted back to internal units before they are stored.
		/// </summary>
		public void SetProfileSteps(IEnumerable<SheetMetalProfileStep> steps, bool displayUnits = false)
		{
			if(IsBusy) return;
			profileSteps = steps.Select(s => new SheetMetalProfileStep { Angle = s.Angle, Length = displayUnits ? DrawingUnits.ToInternal(s.Length, Frame) : s.Length, Radius = displayUnits ? DrawingUnits.ToInternal(s.Radius, Frame) : s.Radius }).ToArray();
			Notify();
		}
		/// <summary>
		/// When true, Length and LengthReference are disabled. SetBendLengthMode keeps this flag
		/// and the inputs' ReadOnly state in step.
		/// </summary>
		public bool BendLengthFromOutline { get; private set; }
		/// <summary>
		/// Receives "dxf" or "dwg" and returns a target path. A null or empty answer ends
		/// ApplyAsync with false and no error message.
		/// </summary>
		public Func<string, string> ChooseExportPath { get; set; }
		/// <summary>
		/// Returns a CSV path for a bend table import. A null or empty answer ends ApplyAsync with
		/// false.
		/// </summary>
		public Func<string> ChooseBendTablePath { get; set; }

		public SheetMetalCommandAction(SheetMetalCommand command, IGeoObject[] preselection = null)
		{
			// Rejects numeric casts that do not name a defined command before any state is set.
			if(!Enum.IsDefined(typeof(SheetMetalCommand), command)) throw new ArgumentOutOfRangeException(nameof(command));
			this.command = command;
			// Copies the caller's array, so later changes to it do not affect which solid is
			// preselected.
			this.preselection = preselection?.ToArray() ?? Array.Empty<IGeoObject>();
		}
		public static string CommandId(SheetMetalCommand command) => Prefix + command;
		/// <summary>
		/// The out value is only meaningful when this returns true. The final comparison with
		/// CommandId rejects any text that parses but does not round-trip to the same name. For
		/// example, a numeric suffix such as "MenuId.SheetMetal.3" parses, but its CommandId uses
		/// the name, so the strings differ and the result is false.
		/// </summary>
		public static bool TryParseCommand(string id, out SheetMetalCommand command)
		{
			command = SheetMetalCommand.Settings;
			return id != null && id.StartsWith(Prefix, StringComparison.Ordinal) && Enum.TryParse(id[Prefix.Length..], false, out command) && Enum.IsDefined(typeof(SheetMetalCommand), command) && id == CommandId(command);
		}

		public SheetMetalCommand Command => command;
		public event System.Action Changed;
		public event System.Action Closed;
		public string Message { get; private set; }
		public bool IsBusy => cancellation is not null;
		/// <summary>
		/// Apply needs the action to be attached and active with no calculation running.
		/// </summary>
		public bool CanApply => attached && IsActive && !IsBusy && IsImplemented(command);

		/// <summary>
		/// Every defined command value counts as implemented, so the "not implemented" paths only
		/// apply to undefined values.
		/// </summary>
		public static bool IsImplemented(SheetMetalCommand command) => Enum.IsDefined(typeof(SheetMetalCommand), command);

		/// <summary>
		/// The extra keys "ProfileSteps", "BendList" and "LoftAccuracy" are not in namedInputs, so
		/// the key-based setters ignore them. A panel has to render them through ProfileSteps,
		/// BendListText and LoftAccuracyText instead.
		/// </summary>
		public string[] FieldKeys => command == SheetMetalCommand.ContourFlange
			? namedInputs.Keys.Append("ProfileSteps").ToArray()
			: command == SheetMetalCommand.BendManager
				? namedInputs.Keys.Append("BendList").ToArray()
				: command == SheetMetalCommand.Roll
					? namedInputs.Keys.Append("LoftAccuracy").ToArray()
					: namedInputs.Keys.ToArray();
		/// <summary>
		/// With sketch profiles, or smooth forming of loft kinds 1 to 3, a fixed info text is
		/// shown. Otherwise the text reports the sag of one facet, r·(1−cos(π/n)), where r is the
		/// larger of the radii relevant to the loft kind and n is Segments. For r = 30 and n = 32
		/// this is about 30·(1−0.99518) ≈ 0.145 in internal units, then converted for display.
		/// </summary>
		public string LoftAccuracyText => UsingLoftProfiles
			? StringTable.GetString("SheetMetal.SketchLoftInfo")
			: ChoiceValue("FormingMode") == 1 && ChoiceValue("LoftKind") is >= 1 and <= 3
				? StringTable.GetString(ChoiceValue("LoftKind") >= 2 ? "SheetMetal.RoundedLoftInfo" : "SheetMetal.SmoothLoftInfo")
				: string.Format(System.Globalization.CultureInfo.CurrentCulture, StringTable.GetString("SheetMetal.LoftAccuracyInfo"), DrawingUnits.ToDisplay((ChoiceValue("LoftKind") == 1 ? Math.Max(numbers["BottomRadius"](), numbers["TopRadius"]()) : ChoiceValue("LoftKind") == 2 ? Math.Max(numbers["CornerRadius"](), numbers["TopRadius"]()) : Math.Max(numbers["CornerRadius"](), numbers["TopCornerRadius"]())) * (1 - Math.Cos(Math.PI / numbers["Segments"]())), Frame), UnitSymbol);
		/// <summary>
		/// Sketch profiles only apply when creating a roll (RollMode 0) with the second profile
		/// source selected.
		/// </summary>
		bool UsingLoftProfiles => command == SheetMetalCommand.Roll && ChoiceValue("RollMode") == 0 && ChoiceValue("ProfileSource") == 1;
		public int RollSectionKind
		{
			get
			{
				// Without sketch profiles the kind comes straight from the LoftKind choice.
				// Otherwise it is derived from the sketched sections, and -1 stands for profiles
				// that cannot be read yet.
				if(!UsingLoftProfiles) return ChoiceValue("LoftKind");
				try { return RollDimensions().LoftKind; }
				catch(InvalidOperationException) { return -1; }
			}
		}
		/// <summary>
		/// The section input must hold exactly one curve. A closed curve is cloned as it is, and an
		/// open one is chained with connected model curves into a path. If that yields nothing, the
		/// profile error is thrown.
		/// </summary>
		ICurve ReadLoftProfile(string key)
		{
			IGeoObject[] objects = (namedInputs[key] as GeoObjectInput)?.GetGeoObjects();
			ICurve curve = objects?.SingleOrDefault() as ICurve;
			return curve is null ? throw SheetMetalOperations.Error("LoftProfiles") : curve.IsClosed ? curve.Clone() : RalveLin.GeoObject.Path.CreateFromModel(curve, model, true, ConstructAction.IsSolidPathSelectionCandidate) ?? throw SheetMetalOperations.Error("LoftProfiles");
		}
		/// <summary>
		/// Builds roll data in one of two ways: from two sketched sections, or from the numeric
		/// fields. In the numeric branch, fields that do not apply to the loft kind are zeroed:
		/// FormingMode and CornerRadius below kind 1 and 2 respectively, and TopCornerRadius unless
		/// the kind is 3. A non-integer Segments becomes 0, so 32 stays 32 but 32.5 becomes 0.
		/// </summary>
		SheetMetalRollData RollDimensions()
		{
			SheetMetalRollData data = UsingLoftProfiles ? SheetMetalLoftProfiles.FromProfiles(ReadLoftProfile("Section1"), ReadLoftProfile("Section2"), numbers["CornerRadius"](), numbers["SeamGap"](), ChoiceValue("FormingMode"), checked((int)numbers["Segments"]()), numbers["TopCornerRadius"]()) : new SheetMetalRollData { LoftKind = ChoiceValue("LoftKind"), FormingMode = ChoiceValue("LoftKind") is >= 1 and <= 3 ? ChoiceValue("FormingMode") : 0, CornerRadius = ChoiceValue("LoftKind") >= 2 ? numbers["CornerRadius"]() : 0, TopCornerRadius = ChoiceValue("LoftKind") == 3 ? numbers["TopCornerRadius"]() : 0, BottomRadius = numbers["BottomRadius"](), TopRadius = numbers["TopRadius"](), BottomWidth = numbers["BottomWidth"](), BottomDepth = numbers["BottomDepth"](), TopWidth = numbers["TopWidth"](), TopDepth = numbers["TopDepth"](), Height = numbers["Height"](), OffsetX = numbers["OffsetX"](), OffsetY = numbers["OffsetY"](), SeamGap = numbers["SeamGap"](), Segments = numbers["Segments"]() % 1 == 0 ? checked((int)numbers["Segments"]()) : 0, Angle = numbers["Angle"](), Origin = new[] { placement.x, placement.y, placement.z } };
			// Seam settings are applied after either branch, so both sources share them.
			data.SeamMode = ChoiceValue("SeamMode");
			data.SeamAngle = numbers["SeamAngle"]();
			return data;
		}
		/// <summary>
		/// One line per bend, numbered from 1, with its angle, display radius and length, and its
		/// parent bend or BASE. Suppressed bends carry " [OFF]". An example line is "B2  90°  R1
		/// L20 mm  → B1". A target that is not a part gives an empty string.
		/// </summary>
		public string BendListText => SheetMetalPart.Read(target) is { } part
			? string.Join(Environment.NewLine, part.Bends.Select((b, i) => $"B{i + 1}  {b.Angle:0.###}°  R{DrawingUnits.ToDisplay(b.Radius, Frame):0.###}  L{DrawingUnits.ToDisplay(b.Length, Frame):0.###} {UnitSymbol}  → {(b.ParentBend.HasValue ? "B" + (b.ParentBend.Value + 1) : "BASE")}" + (part.SuppressedBends.Contains(i) ? " [OFF]" : "")))
			: "";
		/// <summary>
		/// Returns a copy, and an empty array for keys that are not choices.
		/// </summary>
		public string[] ChoiceKeys(string key) => choiceKeys.TryGetValue(key, out var values) ? values.ToArray() : Array.Empty<string>();
		public bool IsLength(string key) => lengths.TryGetValue(key, out var length) && length;
		/// <summary>
		/// The key must exist in numbers, otherwise the dictionary indexer throws. Only fields
		/// marked as lengths are converted to display units.
		/// </summary>
		public double DisplayNumber(string key) => !IsLength(key) ? numbers[key]() : DrawingUnits.ToDisplay(numbers[key](), Frame);
		/// <summary>
		/// Throws for keys this command did not create with Choice. Callers therefore guard each
		/// call with a command check or by key membership.
		/// </summary>
		public int ChoiceValue(string key) => choices[key]();
		public string UnitSymbol => DrawingUnits.Symbol(DrawingUnits.ForFrame(Frame));
		/// <summary>
		/// A conjunction of per-command clauses. Each clause is true for every other command, so a
		/// key is hidden only by its own command's rules. In Roll with RollMode 0 and ProfileSource
		/// 1, for example, Height and Placement are hidden because the sketch sections define the
		/// shape. In Forming, Span shows for form types 2 to 4 and 6 to 7.
		/// </summary>
		public bool IsFieldVisible(string key) =>
			(command != SheetMetalCommand.Roll || key switch
			{
				"ProfileSource" => ChoiceValue("RollMode") == 0,
				"Section1" or "Section2" => UsingLoftProfiles,
				"LoftKind" or "TopWidth" or "TopDepth" or "Placement" or "TopRadius" or "BottomRadius" or "BottomWidth" or "BottomDepth" or "Height" or "OffsetX" or "OffsetY" or "Angle" => !UsingLoftProfiles,
				_ => true
			})
			&& (command != SheetMetalCommand.Roll || key switch
			{
				"BottomRadius" => ChoiceValue("LoftKind") <= 1,
				"TopRadius" => ChoiceValue("LoftKind") <= 2,
				"BottomWidth" or "BottomDepth" => ChoiceValue("LoftKind") >= 2,
				"TopWidth" or "TopDepth" => ChoiceValue("LoftKind") == 3,
				"CornerRadius" => ChoiceValue("LoftKind") >= 2 || UsingLoftProfiles,
				"TopCornerRadius" => ChoiceValue("LoftKind") == 3 || UsingLoftProfiles,
				"FormingMode" => ChoiceValue("LoftKind") is >= 1 and <= 3 || UsingLoftProfiles,
				"Segments" => (ChoiceValue("LoftKind") != 0 || UsingLoftProfiles) && !(ChoiceValue("LoftKind") is >= 1 and <= 3 && ChoiceValue("FormingMode") == 1) && !(UsingLoftProfiles && ChoiceValue("FormingMode") == 1),
				"LoftAccuracy" or "OffsetX" or "OffsetY" or "SeamGap" => ChoiceValue("LoftKind") != 0,
				"Angle" => ChoiceValue("LoftKind") == 0,
				"SeamAngle" or "SeamPoint" => ChoiceValue("SeamMode") == 1,
				_ => true
			})
			&& (command != SheetMetalCommand.Roll || key != "Placement" || ChoiceValue("RollMode") == 0)
			&& (command != SheetMetalCommand.BendManager || key != "ParentNumber" || ChoiceValue("BendOperation") == 3)
			&& (command != SheetMetalCommand.Unfold || key is not ("FixedFace" or "Bends") || ChoiceValue("UnfoldScope") == 1)
			&& (command != SheetMetalCommand.Forming || key switch
			{
				"BaseFace" or "Rotation" or "Placement" or "FormDirection" => ChoiceValue("FormMode") == 0,
				"FormNumber" => ChoiceValue("FormMode") != 0,
				"PilotDiameter" => ChoiceValue("FormType") == 0,
				"CrownRadius" => ChoiceValue("FormType") != 0,
				"Span" => ChoiceValue("FormType") is >= 2 and <= 4 or >= 6 and <= 7,
				"FormHoleDiameter" => ChoiceValue("FormType") == 7,
				"CornerRadius" or "WallAngle" => ChoiceValue("FormType") == 6,
				_ => true
			})
			&& (command != SheetMetalCommand.Recognize || key is not ("Radius" or "Gap") || ChoiceValue("RecognitionMode") == 1)
			&& (command != SheetMetalCommand.Rip || key switch
			{
				"Edges" => ChoiceValue("RipType") is 0 or 3,
				"Flanges" => ChoiceValue("RipType") == 1,
				"RipFace" or "SlitLine" => ChoiceValue("RipType") == 2,
				_ => true
			});
		/// <summary>
		/// Enabled means not busy, visible, and passing every command rule. Forming modes 2 and
		/// above only leave Body, FormMode and FormNumber. A roll body is only chosen in edit mode.
		/// LengthReference needs an Angle below 180. Range fields need EdgeFlange with the
		/// edge-range option and exactly one edge. Relief sizes are locked when relief type 2 is
		/// chosen.
		/// </summary>
		public bool IsFieldEnabled(string key) =>
			!IsBusy && IsFieldVisible(key) && (command != SheetMetalCommand.Forming || ChoiceValue("FormMode") < 2 || key is "Body" or "FormMode" or "FormNumber")
			&& (command != SheetMetalCommand.Roll || key != "Body" || ChoiceValue("RollMode") == 1)
			&& (key != "LengthReference" || !numbers.TryGetValue("Angle", out var angle) || angle() < 180)
			&& (command != SheetMetalCommand.EdgeFlange || key != "Gap" || ChoiceValue("AutoCorner") == 1)
			&& (!BendLengthFromOutline || (key is not ("Length" or "LengthReference")))
			&& (!IsRangeField(key) || command == SheetMetalCommand.EdgeFlange && ChoiceValue("FlangeExtent") == 1 && RangeEdge() is not null)
			&& ((key != "Body") || command is not (SheetMetalCommand.Settings or SheetMetalCommand.BendTable) || ChoiceValue("SettingsScope") != 0)
			&& (key is not ("ReliefWidth" or "ReliefDepth") || !choices.TryGetValue("ReliefType", out var relief) || relief() != 2);
		/// <summary>
		/// Unknown or disabled keys are ignored silently. A length input receives the value
		/// converted from display to internal units, while a plain number is passed through
		/// unchanged.
		/// </summary>
		public void SetNumber(string key, double value)
		{
			if(!IsFieldEnabled(key) || !namedInputs.TryGetValue(key, out var input)) return;
			if(input is LengthInput length) length.ForceValue(DrawingUnits.ToInternal(value, Frame));
			else if(input is DoubleInput number) number.ForceValue(value);
			Notify();
		}
		/// <summary>
		/// The index must lie in [0, number of options), so for a three-way choice only 0, 1 and 2
		/// are accepted.
		/// </summary>
		public void SetChoice(string key, int value)
		{
			if(!IsFieldEnabled(key) || value < 0 || value >= ChoiceKeys(key).Length) return;
			if(namedInputs.TryGetValue(key, out var input) && input is MultipleChoiceInput choice) choice.ForceValue(value);
		}
		/// <summary>
		/// Pick inputs and the seam point are unfixed before focusing, so they can take a new
		/// selection.
		/// </summary>
		public void FocusField(string key)
		{
			if(!IsFieldEnabled(key) || !namedInputs.TryGetValue(key, out var input)) return;
			// Unfixing here is what lets a pick input accept another selection after one has
			// already been made.
			if(input is GeoObjectInput or BRepObjectInput || key == "SeamPoint") input.Fixed = false;
			SetFocus(input, true);
			if(key == "SeamPoint")
			{
				Message = StringTable.GetString("SheetMetal.SeamPositionInfo");
				Notify();
			}
		}
		public int SelectionCount(string key)
		{
			// Placement always reports one selection, because it has a default point, except in
			// Forming, where it counts only after a pick.
			if(key == "Placement") return command == SheetMetalCommand.Forming ? placementPicked ? 1 : 0 : 1;
			if(!namedInputs.TryGetValue(key, out var input)) return 0;
			// Geometry and face/edge inputs report their current selection size. Every other input
			// reports 0.
			if(input is GeoObjectInput geo) return geo.GetGeoObjects()?.Length ?? 0;
			if(input is BRepObjectInput brep) return brep.GetBRepObjects()?.Length ?? 0;
			return 0;
		}
		/// <summary>
		/// Feedback guides are rebuilt before Changed fires, so listeners already see the guides
		/// that match the new values.
		/// </summary>
		void Notify()
		{
			RefreshRangeFeedback();
			RefreshBendFaceFeedback();
			Changed?.Invoke();
		}
		/// <summary>
		/// Keeps the orange outline guide in step with the picked bend face. The guide is only
		/// replaced when the face instance changes, so repeated Notify calls do not rebuild it.
		/// </summary>
		void RefreshBendFaceFeedback()
		{
			if(command != SheetMetalCommand.EditBend)
				return;
			// Pick keeps at most one object for BendFace, since that input is not multiple, so
			// SingleOrDefault sees zero or one face.
			Face face = namedInputs.TryGetValue("BendFace", out var input) && input is BRepObjectInput brep
				? brep.GetBRepObjects()?.OfType<Face>().SingleOrDefault()
				: null;
			if(ReferenceEquals(face, bendFaceFeedback?.Face))
				return;
			if(bendFaceFeedback != null)
				FeedBack.Remove(bendFaceFeedback);
			bendFaceFeedback = face is null ? null : new BendFaceGuide(face);
			if(bendFaceFeedback != null)
				FeedBack.Add(bendFaceFeedback);
		}
		static bool IsRangeField(string key) => key is "RangeStart" or "RangeEnd" or "RangeStartPoint" or "RangeEndPoint";
		/// <summary>
		/// Take(2) is enough to tell "exactly one edge" apart from zero or several. Any count other
		/// than one gives null, which disables the range fields.
		/// </summary>
		Edge RangeEdge()
		{
			object[] items = namedInputs.TryGetValue("Edges", out var input) && input is BRepObjectInput brep ? brep.GetBRepObjects() : null;
			Edge[] edges = items?.OfType<Edge>().Take(2).ToArray();
			return edges?.Length == 1 ? edges[0] : null;
		}
		/// <summary>
		/// A solid is usable only if the active model owns it directly, it is visible, and its
		/// layer is neither locked nor hidden in the active view. A missing view or projected model
		/// does not count as hidden.
		/// </summary>
		bool CanUse(Solid solid) => solid is not null && ReferenceEquals(solid.Owner, model) && solid.IsVisible && solid.Layer?.Locked != true && (solid.Layer is null || Frame.ActiveView?.ProjectedModel?.IsLayerVisible(solid.Layer) != false);

		public override string GetID() => "SheetMetal." + command;
		public override bool AutoRepeat() => false;

		/// <summary>
		/// The order matters. The inputs must exist before SetInput, and Body may already set
		/// target from the preselection. Events are subscribed only after attaching, and LoadRules
		/// and the refresh calls need both the inputs and the target.
		/// </summary>
		public override void OnSetAction()
		{
			TitleId = GetID();
			project = Frame.Project;
			model = Frame.Project.GetActiveModel();
			// Captured now, so later changes of the drawing plane do not move the plate.
			if(command == SheetMetalCommand.BasePlate)
				basePlateReferencePlane = ActiveDrawingPlane;
			Message = StringTable.GetString(IsImplemented(command) ? "SheetMetal.SelectAndApply" : "SheetMetal.NotImplemented");
			switch(command)
			{
				case SheetMetalCommand.Roll:
					// The Roll choices come first because visibility, enabling and LoadRoll all
					// read RollMode, LoftKind and ProfileSource.
					Choice("RollMode", "CreateRoll", "EditRoll");
					Body(true);
					AddPlacement();
					Choice("ProfileSource", "DimensionProfiles", "TwoSketchProfiles");
					Curve("Section1", false, false, true);
					Curve("Section2", false, false, true);
					Choice("LoftKind", "SmoothRoll", "RoundRoundLoft", "RectangleRoundLoft", "RectangleRectangleLoft");
					Choice("FormingMode", "FacetedForming", "SmoothForming");
					Length("BottomRadius", 30, false);
					Length("BottomWidth", 80, false);
					Length("BottomDepth", 60, false);
					Length("CornerRadius", 5, true);
					Length("TopRadius", 30, false);
					Length("TopWidth", 50, false);
					Length("TopDepth", 40, false);
					Length("TopCornerRadius", 5, true);
					Length("Height", 50, false);
					// The last argument marks the offsets as signed, so negative values pass
					// validation, while the other roll lengths must be positive or, for corner
					// radii, at least zero.
					Length("OffsetX", 0, true, true);
					Length("OffsetY", 0, true, true);
					Choice("SeamMode", "AutomaticSeam", "SpecifiedSeam");
					Number("SeamAngle", 0, -360, 360);
					AddSeamPoint();
					Length("SeamGap", 1.0, false);
					// Segments is limited to 8–128, and the sweep Angle to 0.001–359.999 degrees,
					// so a full closed circle is never requested.
					Number("Segments", 32, 8, 128);
					Number("Angle", 350.0, 0.001, 359.999);
					Length("Thickness", 1, false);
					Number("KFactor", 0.4, 0, 1);
					break;
				case SheetMetalCommand.BendManager:
					Body(false);
					Number("BendNumber", 1, 1, 100000);
					Choice("BendOperation", "SuppressBend", "ResumeBend", "DeleteBend", "ChangeParent");
					Number("ParentNumber", 0, 0, 100000);
					break;
				case SheetMetalCommand.Hem:
					Body(false);
					Edge("Edges");
					Length("Length", 15, false);
					Length("Gap", 2, false);
					break;
				case SheetMetalCommand.Jog:
					Body(false);
					Edge("Edges");
					Length("Height", 10, false);
					Length("Length", 20, false);
					Length("Radius", 1, false);
					Number("Angle", 90, 1, 179);
					break;
				case SheetMetalCommand.ContourFlange:
					Body(false);
					Edge("Edges");
					break;
				case SheetMetalCommand.BendTable:
					// SettingsScope is created before Body because Body reads it to decide whether
					// the body input starts read-only.
					Choice("SettingsScope", "SessionDefaults", "SelectedPart");
					Body(true);
					Choice("TableOperation", "ImportTable", "RemoveTable");
					break;
				case SheetMetalCommand.Forming:
					Body(false);
					Choice("FormMode", "CreateForm", "EditForm", "SuppressForm", "ResumeForm", "DeleteForm");
					Face("BaseFace", true, false, false);
					AddPlacement();
					Number("FormNumber", 1, 1, 100000);
					// The option order fixes the indices used elsewhere: 0 is the only type with a
					// pilot diameter, 6 is the only one with corner radius and wall angle, and 7
					// is the only one with a hole diameter.
					Choice("FormType", "Burring", "Dimple", "Emboss", "Bead", "Louver", "RoundDraw", "RectangularDraw", "Bridge");
					Length("Diameter", 6, false);
					Length("Height", 4, false);
					Length("Radius", 1, false);
					Length("CrownRadius", 2, false);
					Length("Span", 10, true);
					Length("PilotDiameter", 4, false);
					Length("CornerRadius", 1, false);
					Length("FormHoleDiameter", 0, true);
					Number("Rotation", 0, -360, 360);
					Number("WallAngle", 90, .01, 90);
					Choice("FormDirection", "Positive", "Negative");
					break;
				case SheetMetalCommand.Settings:
					Choice("SettingsScope", "SessionDefaults", "SelectedPart");
					Body(true);
					Length("Thickness", 1, false);
					Length("Radius", 1, false);
					Number("KFactor", 0.4, 0, 1);
					Choice("ReliefType", "Rectangular", "Round", "None");
					Length("ReliefWidth", 1, false);
					Length("ReliefDepth", 1, false);
					break;
				case SheetMetalCommand.Recognize:
					// Index 1 unlocks Radius and Gap, index 0 makes them read-only, and index 2 is
					// routed to bend recognition in ApplyAsync.
					Choice("RecognitionMode", "FlatRecognition", "BoxConversion", "ExistingBends");
					Body(false);
					Face("BaseFace", true, false, false);
					Choice("ThicknessMode", "Detect", "Specify");
					Length("Thickness", 1, false);
					Number("KFactor", 0.4, 0, 1);
					Length("Radius", 1, false);
					Length("Gap", .1, false);
					break;
				case SheetMetalCommand.BasePlate:
					// BasePlate has no Body. Only closed plate profiles can be picked, and the
					// result is added as a new solid.
					Curve("Profile", true);
					Length("Thickness", 1, false);
					Choice("ThicknessSide", "Positive", "Negative", "Symmetric");
					break;
				case SheetMetalCommand.EdgeFlange:
					Body(false);
					Edge("Edges");
					Choice("FlangeExtent", "FullEdge", "EdgeRange");
					// Range bounds start at 0 and are reset to the full edge length when a single
					// edge is picked. The two points below only show and set these same values.
					Length("RangeStart", 0, true);
					Length("RangeEnd", 0, true);
					RangePoint("RangeStartPoint", "RangeStart");
					RangePoint("RangeEndPoint", "RangeEnd");
					Length("Length", 20);
					Number("Angle", 90, -180, 180);
					Length("Radius", 1, false);
					Choice("Position", "BendTangent", "VirtualInside", "VirtualOutside", "BendCenter");
					Choice("LengthReference", "StraightLength", "VirtualInside", "VirtualOutside");
					Choice("AutoCorner", "Off", "On");
					Length("Gap", .1, false);
					Choice("FlangeEndShape", "SquareEnds", "Narrow45Ends", "Widen45Ends");
					break;
				case SheetMetalCommand.Bend:
					Body(false);
					Face("FixedFace", true, false, false);
					Curve("BendLine", false, true);
					Number("Angle", 90, -179.9, 179.9);
					Length("Radius", 1, false);
					Choice("Position", "BendTangent", "VirtualInside", "VirtualOutside", "BendCenter");
					break;
				case SheetMetalCommand.EditBend:
					Body(false);
					Face("BendFace", false, false, false);
					Number("Angle", 90, -180, 180);
					Length("Radius", 1, false);
					Length("Length", 20);
					Choice("LengthReference", "StraightLength", "VirtualInside", "VirtualOutside");
					break;
				case SheetMetalCommand.Rip:
					// The option order gives the rip types used in ApplyAsync: 0 is an edge
					// corner, 1 a two-face corner, 2 a slit along a line and 3 a trim over edges.
					Choice("RipType", "RipCornerEdge", "RipCornerFaces", "RipSlit", "RipTrim");
					Body(false);
					Edge("Edges");
					Face("Flanges", true, true, true);
					Face("RipFace", true, false, true);
					Curve("SlitLine", false, true);
					Length("Gap", .1, false);
					Choice("GapSide", "RipSide1", "RipSide2", "Symmetric");
					break;
				case SheetMetalCommand.BendRelief:
					Body(false);
					Edge("BendEnds");
					Choice("ReliefType", "Rectangular", "Round", "None");
					Length("ReliefWidth", 1, false);
					Length("ReliefDepth", 1, false);
					break;
				case SheetMetalCommand.Corner:
					Body(false);
					Face("Flanges", false, true);
					Choice("CornerType", "Butt", "Miter");
					Length("Gap", .1, false);
					break;
				case SheetMetalCommand.Unfold:
					Body(false);
					Choice("UnfoldScope", "AllBends", "SelectedBends");
					Face("FixedFace", true, false, true);
					Face("Bends", false, true, true);
					break;
				case SheetMetalCommand.Refold:
					Body(false);
					break;
				case SheetMetalCommand.Check:
					Body(false);
					Choice("CheckScope", "Geometry", "FlatOverlap", "AllChecks");
					Length("MinimumRadius", 0, true);
					Length("HoleClearance", 0, true);
					break;
				case SheetMetalCommand.FlatPattern:
					Body(false);
					AddPlacement();
					Choice("BendLines", "Show", "Hide");
					Choice("Annotations", "Show", "Hide");
					Choice("BendTableDisplay", "Show", "Hide");
					break;
				case SheetMetalCommand.Export:
					Body(false);
					Choice("Format", "DXF", "DWG");
					Choice("ExportUnits", "ModelUnits", "Millimeters", "Inches");
					Choice("Annotations", "Show", "Hide");
					Choice("BendTableDisplay", "Show", "Hide");
					Choice("BendLines", "Show", "Hide");
					break;
			}
			// All inputs are registered at once, after the switch has built them in order.
			SetInput(inputs.ToArray());
			base.OnSetAction();
			attached = true;
			// Unsubscribed again in OnRemoveAction. They react only when publishing is false.
			model.GeoObjectDidChangeEvent += SourceChanged;
			model.GeoObjectRemovedEvent += SourceRemoved;
			// Restores a preselected solid into the body input and fixes it, so picking does not
			// begin on the body.
			if(target is not null && bodyInput is not null) { bodyInput.SetGeoObject(new IGeoObject[] { target }, target); bodyInput.Fixed = true; }
			LoadRules();
			RefreshRangeInputs();
			// SetChoice goes through IsFieldEnabled, which GapSide always passes, and selects
			// index 2, the symmetric gap.
			if(command == SheetMetalCommand.Rip) { SetChoice("GapSide", 2); RefreshRipInputs(); }
			if(command == SheetMetalCommand.Recognize) RefreshRecognitionInputs();
		}
		void AddPlacement()
		{
			// Optional with the origin as default. The value lives in the shared placement field
			// rather than in the input.
			var input = new GeoPointInput("SheetMetal.Placement") { Optional = true };
			input.GetGeoPointEvent += () => placement;
			input.SetGeoPointEvent += p =>
			{
				// Picks are ignored while busy, so the captured placement cannot change under a
				// running calculation.
				if(IsBusy) return;
				placement = p;
				placementPicked = true;
				Notify();
			};
			inputs.Add(input); namedInputs["Placement"] = input;
		}

		void AddSeamPoint()
		{
			// Starts read-only. Choosing the specified seam mode unlocks it.
			var input = new GeoPointInput("SheetMetal.SeamPoint") { Optional = true, ReadOnly = true };
			input.SetGeoPointExEvent += (p, _) =>
			{
				// A picked point becomes a seam angle around the roll axis. The point is taken
				// into the roll's local frame and atan2 of y and x is moved into [0, 360). Local
				// (0, 1) gives 90, and (0, −1) gives −90, which becomes 270.
				if(!IsFieldEnabled("SeamPoint")) return false;
				try
				{
					// Edit mode uses the roll stored on the positioned part, and create mode uses
					// the current dimensions. No roll means the pick is refused.
					SheetMetalRollData roll = ChoiceValue("RollMode") == 1 ? SheetMetalPart.Positioned(target)?.Roll : RollDimensions();
					if(roll is null) return false;
					GeoPoint local = roll.Placement.GetInverse() * p;
					// A point within 1e-7 of the axis has no defined direction, so it is rejected.
					if(Math.Sqrt(local.x * local.x + local.y * local.y) < 1e-7) return false;
					double angle = Math.Atan2(local.y, local.x) * 180 / Math.PI;
					((DoubleInput)namedInputs["SeamAngle"]).ForceValue((angle + 360) % 360);
					Message = StringTable.GetString("SheetMetal.SeamPositionInfo");
					Notify();
					return true;
				}
				catch(InvalidOperationException e)
				{
					Message = e.Message;
					Notify();
					return false;
				}
			};
			inputs.Add(input);
			namedInputs["SeamPoint"] = input;
		}

		/// <summary>
		/// Copies a stored roll back into the fields, but only in Roll edit mode and only when the
		/// target carries roll data. Three values go through SetRangeDefault so a read-only state
		/// cannot block them.
		/// </summary>
		void LoadRoll()
		{
			if(command != SheetMetalCommand.Roll || ChoiceValue("RollMode") != 1) return;
			var roll = SheetMetalPart.Read(target)?.Roll;
			if(roll == null) return;
			SetRangeDefault("BottomRadius", roll.BottomRadius);
			SetRangeDefault("TopRadius", roll.TopRadius);
			SetRangeDefault("Height", roll.Height);
			((DoubleInput)namedInputs["Angle"]).ForceValue(roll.Angle);
			foreach(var item in new Dictionary<string, double> { ["BottomWidth"] = roll.BottomWidth, ["BottomDepth"] = roll.BottomDepth, ["TopWidth"] = roll.TopWidth, ["TopDepth"] = roll.TopDepth, ["OffsetX"] = roll.OffsetX, ["OffsetY"] = roll.OffsetY, ["SeamGap"] = roll.SeamGap }) ((LengthInput)namedInputs[item.Key]).ForceValue(item.Value);
			((DoubleInput)namedInputs["Segments"]).ForceValue(roll.Segments);
			((MultipleChoiceInput)namedInputs["LoftKind"]).ForceValue(roll.LoftKind);
			((MultipleChoiceInput)namedInputs["FormingMode"]).ForceValue(roll.FormingMode);
			((MultipleChoiceInput)namedInputs["SeamMode"]).ForceValue(roll.SeamMode);
			((DoubleInput)namedInputs["SeamAngle"]).ForceValue((roll.SeamAngle % 360 + 360) % 360);
			((LengthInput)namedInputs["CornerRadius"]).ForceValue(roll.CornerRadius);
			((LengthInput)namedInputs["TopCornerRadius"]).ForceValue(roll.TopCornerRadius);
		}
		/// <summary>
		/// Fills the form fields from the stored form selected by the 1-based FormNumber. A number
		/// outside the stored list leaves the fields as they are.
		/// </summary>
		void LoadForm()
		{
			if(!attached || command != SheetMetalCommand.Forming || ChoiceValue("FormMode") == 0) return;
			var forms = SheetMetalPart.Read(target)?.Forms;
			int index = (int)numbers["FormNumber"]() - 1;
			if(forms == null || index < 0 || index >= forms.Count) return;
			var form = forms[index];
			foreach(var item in new Dictionary<string, double> { ["Diameter"] = form.Diameter, ["Height"] = form.Height, ["Radius"] = form.RootRadius, ["CrownRadius"] = form.CrownRadius, ["Span"] = form.Span, ["PilotDiameter"] = form.PilotDiameter, ["CornerRadius"] = form.CornerRadius, ["FormHoleDiameter"] = form.BridgeHoleDiameter }) ((LengthInput)namedInputs[item.Key]).ForceValue(item.Value);
			((DoubleInput)namedInputs["WallAngle"]).ForceValue(form.WallAngleDegrees);
			((MultipleChoiceInput)namedInputs["FormType"]).ForceValue((int)form.Kind);
		}
		/// <summary>
		/// Flat recognition (mode 0) locks Radius and Gap, and box conversion (mode 1) shows only
		/// the body outline when it is picked.
		/// </summary>
		void RefreshRecognitionInputs()
		{
			foreach(var key in new[] { "Radius", "Gap" }) if(namedInputs.TryGetValue(key, out var input)) input.ReadOnly = ChoiceValue("RecognitionMode") == 0;
			if(bodyInput is not null) bodyInput.SelectionOutlineOnly = ChoiceValue("RecognitionMode") == 1;
		}
		/// <summary>
		/// Session-scope Settings and BendTable read the document defaults. Every other case
		/// prefers the rules stored on the target part and falls back to the defaults. Only the
		/// keys this command created are written back into inputs.
		/// </summary>
		void LoadRules()
		{
			SheetMetalRules rules = command is SheetMetalCommand.Settings or SheetMetalCommand.BendTable && ChoiceValue("SettingsScope") == 0
				? new SheetMetalDocumentSettings(project).Read()
				: SheetMetalPart.Read(target)?.Rules ?? new SheetMetalDocumentSettings(project).Read();
			Dictionary<string, double> values = new()
			{
				["Thickness"] = rules.Thickness,
				["Radius"] = rules.Radius,
				["KFactor"] = rules.KFactor,
				["ReliefWidth"] = rules.ReliefWidth,
				["ReliefDepth"] = rules.ReliefDepth,
			};
			foreach(KeyValuePair<string, double> item in values)
				if(namedInputs.TryGetValue(item.Key, out var input))
				{
					if(input is LengthInput length) length.ForceValue(item.Value);
					if(input is DoubleInput number) number.ForceValue(item.Value);
				}
			if(namedInputs.TryGetValue("ReliefType", out var kind) && kind is MultipleChoiceInput choice) choice.ForceValue(rules.ReliefType);
		}
		/// <summary>
		/// Creates the body input and sets target from the preselection when it holds exactly one
		/// usable solid. Several usable solids leave the target empty.
		/// </summary>
		void Body(bool optional = false)
		{
			// Session scope makes the body read-only. SettingsScope is only read for Settings and
			// BendTable, which create that choice before calling Body.
			var input = new GeoObjectInput("SheetMetal.Body") { Optional = optional, ModifiableOnly = true, MultipleInput = true, ReadOnly = command is SheetMetalCommand.Settings or SheetMetalCommand.BendTable && ChoiceValue("SettingsScope") == 0, SelectionOutlineOnly = command is SheetMetalCommand.Bend or SheetMetalCommand.EditBend or SheetMetalCommand.Rip or SheetMetalCommand.Forming };
			if(command == SheetMetalCommand.EditBend)
				input.SelectionColor = Color.LightSlateGray;
			bodyInput = input;
			Solid[] solids = preselection.OfType<Solid>().Where(CanUse).ToArray();
			if(solids.Length == 1) target = solids[0];
			// Hovering reports whether a usable solid lies under the cursor. On release, clicking
			// the current target deselects it, and clicking another solid selects that one.
			input.MouseOverGeoObjectsEvent += (sender, objects, up) =>
			{
				if(!IsFieldEnabled("Body")) return false;
				Solid solid = objects.OfType<Solid>().FirstOrDefault(CanUse);
				if(solid is null) return false;
				if(up)
				{
					Solid selected = ReferenceEquals(target, solid) ? null : solid;
					// Faces, edges and lines chosen on the old solid no longer belong to the new
					// one, so they are cleared whenever the target changes.
					if(!ReferenceEquals(target, selected))
					{
						foreach(var brep in inputs.OfType<BRepObjectInput>()) { brep.SetBRepObject(Array.Empty<object>(), null); brep.Fixed = false; }
						foreach(string key in new[] { "BendLine", "SlitLine" })
							if(namedInputs.TryGetValue(key, out var line) && line is GeoObjectInput curve) { curve.SetGeoObject(Array.Empty<IGeoObject>(), null); curve.Fixed = false; }
						SetBendLengthMode(false);
					}
					target = selected;
					// A new body needs a new forming centre.
					placementPicked = false;
					sender.SetGeoObject(selected is null ? Array.Empty<IGeoObject>() : new IGeoObject[] { selected }, selected);
					sender.Fixed = false;
					Message = StringTable.GetString("SheetMetal.SelectAndApply");
					// Rules, the stored form and the stored roll are reloaded for the new target
					// before the range inputs are refreshed and Notify runs.
					LoadRules();
					LoadForm();
					LoadRoll();
					RefreshRangeInputs();
					Notify();
				}
				return true;
			};
			inputs.Add(input);
			namedInputs["Body"] = input;
		}
		void Face(string key, bool planar = false, bool multiple = false, bool optional = false) => Pick(key, o => o is Face f && (!planar || f.Surface is PlaneSurface) && BelongsToTarget(f), multiple, optional);
		/// <summary>
		/// An edge must border a face of the target. Flange-type commands accept only straight
		/// lines, and BendEnds accepts only arcs next to a cylindrical face. Multiple picks are
		/// allowed except for EdgeFlange, Hem and Jog.
		/// </summary>
		void Edge(string key) => Pick(key, o => o is Edge e && e.Faces.Any(BelongsToTarget) && ((command is SheetMetalCommand.EdgeFlange or SheetMetalCommand.ContourFlange or SheetMetalCommand.Hem or SheetMetalCommand.Jog) ? e.Curve3D is Line : true) && (key != "BendEnds" || (e.Curve3D is Ellipse arc && arc.IsArc && e.Faces.Any(f => f.Surface is CylindricalSurface))), command is not (SheetMetalCommand.EdgeFlange or SheetMetalCommand.Hem or SheetMetalCommand.Jog));
		/// <summary>
		/// Requires the face to sit in a shell of the target, and the target to still be in the
		/// active model.
		/// </summary>
		bool BelongsToTarget(Face face) => target is not null && face.Owner is Shell shell && ReferenceEquals(shell.Owner, target) && ReferenceEquals(target.Owner, model);
		/// <summary>
		/// The input itself always allows several objects, so single selection is enforced in the
		/// handler by clearing earlier picks.
		/// </summary>
		void Pick(string key, Func<object, bool> accepts, bool multiple, bool optional = false)
		{
			var input = new BRepObjectInput("SheetMetal." + key) { MultipleInput = true, Optional = optional };
			if(command == SheetMetalCommand.Recognize && key == "BaseFace" || key is "Edges" or "BendEnds" or "BendFace") input.SelectionColor = Color.Orange;
			if(command == SheetMetalCommand.Bend && key == "FixedFace") { input.SelectionColor = Color.Orange; input.SelectionOutlineOnly = true; }
			if(command == SheetMetalCommand.Rip) { input.SelectionColor = Color.Orange; input.SelectionOutlineOnly = true; }
			input.MouseOverBRepObjectsEvent += (sender, objects, up) =>
			{
				if(!IsFieldEnabled(key)) return false;
				object item = objects.FirstOrDefault(accepts);
				if(item is null)
				{
					// For bend ends, an edge of the target that fails the arc test gets a specific
					// error message, not a silent refusal.
					if(up && key == "BendEnds" && objects.OfType<Edge>().Any(e => e.Faces.Any(BelongsToTarget))) { Message = StringTable.GetString("SheetMetal.Error.BendEnd"); Notify(); }
					return false;
				}
				if(up)
				{
					// Earlier picks that no longer pass the filter are dropped. Clicking a picked
					// item again removes it.
					var items = (sender.GetBRepObjects() ?? Array.Empty<object>()).Where(accepts).ToList() ?? new List<object>();
					if(items.Contains(item)) items.Remove(item);
					else
					{
						// Single-pick inputs replace their selection. EdgeFlange with the
						// full-edge option collects several edges even though its Edge input is
						// not multiple.
						if(!multiple && !(command == SheetMetalCommand.EdgeFlange && ChoiceValue("FlangeExtent") == 0)) items.Clear();
						items.Add(item);
					}
					sender.SetBRepObject(items.ToArray(), items.LastOrDefault());
					sender.Fixed = false;
					Message = StringTable.GetString("SheetMetal.SelectAndApply");
					if(command == SheetMetalCommand.EdgeFlange && key == "Edges")
					{
						// Resets the range to the whole edge: 0 to its length for one edge. With
						// several edges both ends are 0, and the range fields stay disabled.
						SetRangeDefault("RangeStart", 0);
						SetRangeDefault("RangeEnd", items.Count == 1 ? ((Edge)items[0]).Curve3D.Length : 0);
						RefreshRangeInputs();
					}
					if(command == SheetMetalCommand.EditBend)
					{
						SetBendLengthMode(false);
						if(items.SingleOrDefault() is Face selected)
						{
							try
							{
								// Loads the picked bend's angle and radius. The bend length comes
								// from its outline when the bend or part has flat geometry,
								// developed regions, a bend table or forms. In that case the
								// reference is forced to straight length and the length fields are
								// locked.
								var bend = SheetMetalPart.Read(target).Bends[SheetMetalBending.FindBend(target, selected)];
								((DoubleInput)namedInputs["Angle"]).ForceValue(bend.Angle);
								((LengthInput)namedInputs["Radius"]).ForceValue(bend.Radius);
								var partForReference = SheetMetalPart.Read(target);
								bool fromOutline = bend.MovingFlatGeometry is not null || partForReference.DevelopedRegions is not null || partForReference.Rules.BendTable is not null || partForReference.Forms.Count > 0;
								SetBendLengthMode(fromOutline);
								int reference = fromOutline ? 0 : bend.LengthReference;
								((MultipleChoiceInput)namedInputs["LengthReference"]).ForceValue(reference);
								// Length is shown as the stored length plus the setback for the
								// chosen reference, computed with a K factor of 0.4.
								SetRangeDefault("Length", bend.Length + SheetMetalDimensions.Setback(reference, bend.Angle, bend.Radius, bend.Thickness, 0.4));
								Message = StringTable.GetString(fromOutline ? "SheetMetal.BendLengthFromOutline" : "SheetMetal.SelectAndApply");
							}
							catch(InvalidOperationException e)
							{
								Message = e.Message;
							}
						}
					}
					Notify();
				}
				return true;
			};
			inputs.Add(input); namedInputs[key] = input;
		}
		/// <summary>
		/// Holds at most one model-owned curve and toggles it on a repeated click. closed requires
		/// a valid plate profile, lineOnly requires a Line, and profile sections may also use
		/// lightweight curves.
		/// </summary>
		void Curve(string key, bool closed = false, bool lineOnly = false, bool profileSection = false)
		{
			var input = new GeoObjectInput("SheetMetal." + key) { MultipleInput = true };
			if(profileSection) { input.Optional = true; input.ExcludeDraftLines = true; input.ObjectPickMode = PickMode.lightweightCurves; input.FallbackToNormalPickOnClick = true; }
			if(command == SheetMetalCommand.Bend && key == "BendLine")
				input.SelectionColor = Color.Magenta;
			if(command == SheetMetalCommand.Rip && key == "SlitLine")
				input.SelectionColor = Color.Magenta;
			input.MouseOverGeoObjectsEvent += (sender, objects, up) =>
			{
				if(!IsFieldEnabled(key)) return false;
				IGeoObject selected = objects.FirstOrDefault(o => ReferenceEquals(o.Owner, model) && o is ICurve c && (!closed || SheetMetalOperations.IsClosedPlateProfile(c)) && (!lineOnly || o is Line));
				if(selected is null) return false;
				if(up)
				{
					bool remove = sender.GetGeoObjects()?.Contains(selected) == true;
					sender.SetGeoObject(remove ? Array.Empty<IGeoObject>() : new IGeoObject[] { selected }, remove ? null : selected);
					sender.Fixed = false;
					Message = StringTable.GetString("SheetMetal.SelectAndApply");
					Notify();
				}
				return true;
			};
			inputs.Add(input); namedInputs[key] = input;
		}
		void Length(string key, double initial, bool allowZero = false, bool signed = false)
		{
			double value = initial;
			var input = new LengthInput("SheetMetal." + key, initial) { Optional = true };
			input.GetLengthEvent += () => value;
			// Accepts only finite values while idle. A signed field takes any sign, allowZero
			// takes ≥ 0, and any other field needs > 0, so a Gap of 0 is refused and keeps its old
			// value. Notify runs only when a value is accepted.
			input.SetLengthEvent += next => { if(!IsBusy && double.IsFinite(next) && (signed || (allowZero ? next >= 0 : next > 0))) { value = next; Notify(); return true; } return false; };
			inputs.Add(input); namedInputs[key] = input; numbers[key] = () => value;
			lengths[key] = true;
		}
		void RangePoint(string key, string numberKey)
		{
			var input = new GeoPointInput("SheetMetal." + key) { Optional = true, ReadOnly = true };
			// Shows the point at the stored distance. PointAt takes a 0–1 parameter, so a distance
			// of 25 on an edge of 100 maps to 0.25, and no single edge gives the origin.
			input.GetGeoPointEvent += () => { Edge edge = RangeEdge(); return edge is null ? GeoPoint.Origin : edge.Curve3D.PointAt(numbers[numberKey]() / edge.Curve3D.Length); };
			input.SetGeoPointExEvent += (p, _) =>
			{
				if(!IsFieldEnabled(key)) return false;
				// IsFieldEnabled has already required exactly one edge, so RangeEdge is not null
				// here. The pick is projected onto the edge direction, which is enough because
				// flange edges are lines.
				Edge edge = RangeEdge(); var curve = edge.Curve3D;
				double d = (p - curve.StartPoint) * curve.StartDirection.Normalized;
				// Up to 1e-6 outside either end is tolerated and then clamped. On an edge of 100,
				// a projection of 100.0000005 stores 100, while −0.5 is refused.
				if(d < -1e-6 || d > curve.Length + 1e-6) return false;
				((LengthInput)namedInputs[numberKey]).ForceValue(Math.Max(0, Math.Min(curve.Length, d)));
				return true;
			};
			inputs.Add(input); namedInputs[key] = input;
		}
		/// <summary>
		/// Range inputs are read-only whenever they are disabled, so they cannot be changed outside
		/// the edge-range mode.
		/// </summary>
		void RefreshRangeInputs()
		{
			if(command != SheetMetalCommand.EdgeFlange) return;
			foreach(string key in new[] { "RangeStart", "RangeEnd", "RangeStartPoint", "RangeEndPoint" })
				if(namedInputs.TryGetValue(key, out var input)) input.ReadOnly = !IsFieldEnabled(key);
		}
		void SetBendLengthMode(bool fromOutline)
		{
			BendLengthFromOutline = fromOutline;
			if(command == SheetMetalCommand.EditBend && namedInputs.TryGetValue("Length", out var length)) length.ReadOnly = fromOutline;
			if(command == SheetMetalCommand.EditBend && namedInputs.TryGetValue("LengthReference", out var reference)) reference.ReadOnly = fromOutline;
		}
		/// <summary>
		/// Picks for the other rip types become read-only and optional, so only the current type's
		/// picks are required.
		/// </summary>
		void RefreshRipInputs()
		{
			if(command != SheetMetalCommand.Rip) return;
			foreach(string key in new[] { "Edges", "Flanges", "RipFace", "SlitLine" })
				if(namedInputs.TryGetValue(key, out var input)) { input.ReadOnly = !IsFieldVisible(key); input.Optional = !IsFieldVisible(key); }
		}
		/// <summary>
		/// Lets a value be written even when the field is locked: ReadOnly is cleared around
		/// ForceValue, and the finally restores the previous state even if ForceValue throws. The
		/// key must belong to a LengthInput.
		/// </summary>
		void SetRangeDefault(string key, double value)
		{
			var input = (LengthInput)namedInputs[key];
			bool readOnly = input.ReadOnly;
			try { input.ReadOnly = false; input.ForceValue(value); }
			finally { input.ReadOnly = readOnly; }
		}
		void ClearRangeFeedback()
		{
			if(rangeFeedback is not null) FeedBack.Remove(rangeFeedback);
			rangeFeedback = null;
		}
		/// <summary>
		/// Runs on every Notify. The guide is rebuilt for a single straight edge on a usable
		/// target, and the span is added only for the edge-range option with 0 ≤ start &lt; end ≤
		/// length. On an edge of 100, a range of 20–60 marks the parameters 0.2 and 0.6.
		/// </summary>
		void RefreshRangeFeedback()
		{
			if(!attached || command != SheetMetalCommand.EdgeFlange)
				return;
			ClearRangeFeedback();
			Edge edge = RangeEdge();
			if(edge?.Curve3D is not Line || !CanUse(target))
				return;
			GeoPoint[] span = null;
			double start = numbers["RangeStart"]();
			double end = numbers["RangeEnd"]();
			double length = edge.Curve3D.Length;
			if(ChoiceValue("FlangeExtent") == 1 && start >= 0 && end <= length + 1e-7 && end > start)
				span = new[] { edge.Curve3D.PointAt(start / length), edge.Curve3D.PointAt(end / length) };
			rangeFeedback = new FlangeRangeGuide(edge.Curve3D.StartPoint, edge.Curve3D.EndPoint, span);
			FeedBack.Add(rangeFeedback);
		}
		void Number(string key, double initial, double min, double max)
		{
			double value = initial; var input = new DoubleInput("SheetMetal." + key, initial) { Optional = true }; input.GetDoubleEvent += () => value;
			// Bounds are inclusive. Changing FormNumber reloads that form's values before Notify.
			input.SetDoubleEvent += next => { if(!IsBusy && double.IsFinite(next) && next >= min && next <= max) { value = next; if(key == "FormNumber") LoadForm(); Notify(); return true; } return false; };
			inputs.Add(input); namedInputs[key] = input; numbers[key] = () => value;
			lengths[key] = false;
		}
		void Choice(string key, params string[] values)
		{
			// Labels are localized through the string table, while choices and choiceKeys keep the
			// raw index and the untranslated names.
			int selected = 0; var input = new MultipleChoiceInput("SheetMetal." + key, values.Select(v => StringTable.GetString("SheetMetal.Choice." + v)).ToArray(), 0) { Optional = true };
			input.GetChoiceEvent += () => selected;
			input.SetChoiceEvent += next =>
			{
				if(!IsBusy)
				{
					// Switching the length reference of a bend keeps the flange where it is by
					// moving Length by the difference of the two setbacks. A Length of 20 becomes
					// 20 + new setback − old setback. This only applies when 0 < Angle < 180 and
					// Radius > 0.
					if(command == SheetMetalCommand.EditBend && key == "LengthReference" && next != selected && numbers["Angle"]() > 0 && numbers["Angle"]() < 180 && numbers["Radius"]() > 0)
					{
						double thickness = SheetMetalPart.Read(target)?.Rules.Thickness ?? 1;
						((LengthInput)namedInputs["Length"]).ForceValue(numbers["Length"]() + SheetMetalDimensions.Setback(next, numbers["Angle"](), numbers["Radius"](), thickness, 0.4) - SheetMetalDimensions.Setback(selected, numbers["Angle"](), numbers["Radius"](), thickness, 0.4));
					}
					selected = next;
					// Session scope locks the body input, and any scope change reloads the rules
					// shown.
					if(key == "SettingsScope" && attached) { bodyInput.ReadOnly = next == 0; LoadRules(); }
					if(key == "ReliefType") foreach(var name in new[] { "ReliefWidth", "ReliefDepth" }) if(namedInputs.TryGetValue(name, out var length)) length.ReadOnly = next == 2;
					if(key == "FlangeExtent") RefreshRangeInputs();
					if(key == "RollMode") LoadRoll();
					if(key == "SeamMode")
					{
						if(namedInputs.TryGetValue("SeamPoint", out var point))
							point.ReadOnly = next == 0;
						if(next == 1)
							Message = StringTable.GetString("SheetMetal.SeamPositionInfo");
					}
					// Sketch sections force LoftKind 2 and FormingMode 1.
					if(key == "ProfileSource" && next == 1 && namedInputs.ContainsKey("LoftKind")) { ((MultipleChoiceInput)namedInputs["LoftKind"]).ForceValue(2); ((MultipleChoiceInput)namedInputs["FormingMode"]).ForceValue(1); }
					if(key == "FormMode") LoadForm();
					if(key == "RecognitionMode") RefreshRecognitionInputs();
					if(key == "RipType")
					{
						// Changing the rip type clears every face, edge and slit line pick. The
						// gap side becomes option 0 for trim (type 3) and the symmetric option 2
						// otherwise.
						foreach(var brep in inputs.OfType<BRepObjectInput>()) { brep.SetBRepObject(Array.Empty<object>(), null); brep.Fixed = false; }
						if(namedInputs.TryGetValue("SlitLine", out var line) && line is GeoObjectInput geo) { geo.SetGeoObject(Array.Empty<IGeoObject>(), null); geo.Fixed = false; }
						RefreshRipInputs();
						if(namedInputs.TryGetValue("GapSide", out var side)) ((MultipleChoiceInput)side).ForceValue(next == 3 ? 0 : 2); }
					Notify();
				}
			};
			inputs.Add(input); namedInputs[key] = input; choices[key] = () => selected; choiceKeys[key] = values;
		}
		/// <summary>
		/// Starts from a copy of the part's rules, so the stored part is not changed until
		/// ApplyAsync writes it. Fields present for this command are laid over that copy, and then
		/// it is validated.
		/// </summary>
		SheetMetalRules Rules()
		{
			var rules = SheetMetalPart.Read(target)?.Rules.Clone() ?? new SheetMetalDocumentSettings(project).Read();
			if(numbers.TryGetValue("Thickness", out var thickness)) rules.Thickness = thickness();
			if(numbers.TryGetValue("Radius", out var radius)) rules.Radius = radius();
			if(numbers.TryGetValue("KFactor", out var k)) rules.KFactor = k();
			if(numbers.TryGetValue("ReliefWidth", out var width)) rules.ReliefWidth = width();
			if(numbers.TryGetValue("ReliefDepth", out var depth)) rules.ReliefDepth = depth();
			if(choices.TryGetValue("ReliefType", out var relief)) rules.ReliefType = relief();
			rules.Validate();
			return rules;
		}
		public override void OnDone()
		{
			if(!IsBusy) Notify();
		}
		/// <summary>
		/// Starts the apply without awaiting it. ApplyAsync turns its own errors into Message, so
		/// nothing reaches this caller.
		/// </summary>
		public override bool OnEnter()
		{
			ApplyAsync();
			return true;
		}
		/// <summary>
		/// Every exit path of the main body clears cancellation and runs Notify in the finally.
		/// Errors and cancellation become Message text with a false result.
		/// </summary>
		public async Task<bool> ApplyAsync()
		{
			if(IsBusy)
				return false;
			if(!CanApply)
			{
				Message = StringTable.GetString("SheetMetal.NotImplemented");
				Notify();
				return false;
			}
			// Set only after a successful EditBend. The finally writes it into Length after
			// cancellation is cleared.
			double? recalculatedLength = null;
			try
			{
				var rules = Rules();
				if(command == SheetMetalCommand.Settings)
				{
					if(ChoiceValue("SettingsScope") == 0)
					{
						using(project.Undo.UndoFrame)
							new SheetMetalDocumentSettings(project).SetJson(JsonSerializer.Serialize(rules));
						Message = StringTable.GetString("SheetMetal.Applied");
						Notify();
						return true;
					}
					if(!CanUse(target)) throw SheetMetalOperations.Error("SelectBody");
					var part = SheetMetalPart.Read(target) ?? throw SheetMetalOperations.Error("NotRecognized");
					// When thickness is unchanged within 1e-7, only the stored rules are replaced
					// and no geometry is recalculated. A real thickness change falls through to
					// the geometry step.
					if(Math.Abs(part.Rules.Thickness - rules.Thickness) <= 1e-7)
					{
						part.Rules = rules;
						publishing = true;
						// publishing keeps this write from reaching SourceChanged as an outside
						// change.
						try { using(project.Undo.UndoFrame) target.SetUserDataValue("CyneVia.SheetMetal.Part.v1", part.ToJson()); }
						finally { publishing = false; }
						Message = StringTable.GetString("SheetMetal.Applied");
						Notify();
						return true;
					}
				}
				// The calculation only works on snapshot, a clone, so the model is not touched off
				// the calling thread. A new roll and the table defaults have no source at all.
				Solid source = target, snapshot;
				bool newRoll = command == SheetMetalCommand.Roll && ChoiceValue("RollMode") == 0;
				if(newRoll) source = null;
				bool tableDefaults = command == SheetMetalCommand.BendTable && ChoiceValue("SettingsScope") == 0;
				if(tableDefaults) source = null;
				if(command != SheetMetalCommand.BasePlate && !tableDefaults && !newRoll && !CanUse(source)) throw SheetMetalOperations.Error("SelectBody");
				snapshot = source?.Clone() as Solid;
				IGeoObject profile = null;
				if(command == SheetMetalCommand.BasePlate)
					profile = (namedInputs["Profile"] as GeoObjectInput)?.GetGeoObjects()?.FirstOrDefault()?.Clone() ?? throw SheetMetalOperations.Error("ClosedProfile");
				Face pickedFace = null;
				int formMode = command == SheetMetalCommand.Forming ? ChoiceValue("FormMode") : -1;
				int ripType = command == SheetMetalCommand.Rip ? ChoiceValue("RipType") : -1;
				bool partialUnfold = command == SheetMetalCommand.Unfold && ChoiceValue("UnfoldScope") == 1;
				// Picked faces belong to the model solid. They are mapped to the snapshot by their
				// index in the first shell, which requires the clone to list its faces in the same
				// order.
				if(command is SheetMetalCommand.Recognize or SheetMetalCommand.Bend or SheetMetalCommand.EditBend || ripType == 2 || formMode == 0 || partialUnfold)
				{
					string key = ripType == 2 ? "RipFace" : command is SheetMetalCommand.Recognize || formMode == 0 ? "BaseFace" : command == SheetMetalCommand.EditBend ? "BendFace" : "FixedFace";
					Face selected = (namedInputs[key] as BRepObjectInput)?.GetBRepObjects()?.OfType<Face>().FirstOrDefault() ?? throw SheetMetalOperations.Error("SelectBaseFace");
					int index = Array.IndexOf(source.Shells[0].Faces, selected);
					if(index < 0) throw SheetMetalOperations.Error("SelectBaseFace");
					pickedFace = snapshot.Shells[0].Faces[index];
				}
				Line bendLine = null;
				if(command == SheetMetalCommand.Bend)
					bendLine = (namedInputs["BendLine"] as GeoObjectInput)?.GetGeoObjects()?.FirstOrDefault()?.Clone() as Line ?? throw SheetMetalOperations.Error("BendLineAcross");
				if(ripType == 2)
					bendLine = (namedInputs["SlitLine"] as GeoObjectInput)?.GetGeoObjects()?.FirstOrDefault()?.Clone() as Line ?? throw SheetMetalOperations.Error("RipLine");
				Edge[] pickedEdges = null, selectedEdges = null;
				if(command is SheetMetalCommand.EdgeFlange or SheetMetalCommand.BendRelief or SheetMetalCommand.ContourFlange or SheetMetalCommand.Hem or SheetMetalCommand.Jog || ripType is 0 or 3)
				{
					object[] edges = (namedInputs[command == SheetMetalCommand.BendRelief ? "BendEnds" : "Edges"] as BRepObjectInput)?.GetBRepObjects();
					selectedEdges = edges?.OfType<Edge>().ToArray();
					if(selectedEdges is null || selectedEdges.Length == 0 || command == SheetMetalCommand.EdgeFlange && ChoiceValue("FlangeExtent") != 0 && selectedEdges.Length != 1) throw SheetMetalOperations.Error(command == SheetMetalCommand.BendRelief ? "BendEnd" : "OneEdge");
					if(ripType == 0 && selectedEdges.Length != 1) throw SheetMetalOperations.Error("OneEdge");
					if(command is SheetMetalCommand.Hem or SheetMetalCommand.Jog && selectedEdges.Length != 1) throw SheetMetalOperations.Error("OneEdge");
					// Edges are mapped to the snapshot by curve geometry within 1e-7 rather than
					// by index. Any edge without a match stops the command.
					pickedEdges = selectedEdges.Select(selected => snapshot.Shells[0].Edges.FirstOrDefault(e => e.Curve3D is not null && selected.Curve3D is not null && Curves.SameGeometry(e.Curve3D, selected.Curve3D, 1e-7, out _))).ToArray();
					if(pickedEdges.Any(e => e is null)) throw SheetMetalOperations.Error("OneEdge");
				}
				Edge pickedEdge = null;
				double rangeStart = 0, rangeEnd = 0;
				if(pickedEdges != null)
				{
					// The first selected edge is the one used by single-edge operations.
					Edge selected = selectedEdges[0];
					pickedEdge = snapshot.Shells[0].Edges.FirstOrDefault(e => e.Curve3D is not null && selected.Curve3D is not null && Curves.SameGeometry(e.Curve3D, selected.Curve3D, 1e-7, out _));
					if(pickedEdge is null) throw SheetMetalOperations.Error("OneEdge");
					if(command == SheetMetalCommand.EdgeFlange)
					{
						rangeStart = ChoiceValue("FlangeExtent") == 1 ? numbers["RangeStart"]() : 0;
						rangeEnd = ChoiceValue("FlangeExtent") == 1 ? numbers["RangeEnd"]() : selected.Curve3D.Length;
						if(rangeStart < 0 || rangeEnd > selected.Curve3D.Length + 1e-7 || rangeEnd - rangeStart < 1e-6) throw SheetMetalOperations.Error("FlangeRange");
						// When the snapshot edge runs the opposite way, the range is mirrored: on
						// an edge of 100, a range of 20–60 becomes 40–80.
						if(selected.Curve3D.StartDirection * pickedEdge.Curve3D.StartDirection < 0) { double start = selected.Curve3D.Length - rangeEnd; double end = selected.Curve3D.Length - rangeStart; rangeEnd = end; rangeStart = start; }
					}
				}
				Face[] pickedFaces = null;
				if(command == SheetMetalCommand.Corner || ripType == 1)
				{
					Face[] selectedFaces = (namedInputs["Flanges"] as BRepObjectInput)?.GetBRepObjects()?.OfType<Face>().ToArray();
					// Corners need at least two faces. Butt corners and face rips need exactly
					// two, while a miter may take more.
					if(selectedFaces == null || selectedFaces.Length < 2 || (command != SheetMetalCommand.Corner || ChoiceValue("CornerType") == 0) && selectedFaces.Length != 2) throw SheetMetalOperations.Error("TwoFlanges");
					pickedFaces = selectedFaces.Select(f => snapshot.Shells[0].Faces[Array.IndexOf(source.Shells[0].Faces, f)]).ToArray();
				}
				if(partialUnfold)
				{
					Face[] selectedFaces = (namedInputs["Bends"] as BRepObjectInput)?.GetBRepObjects()?.OfType<Face>().ToArray();
					if(selectedFaces == null || selectedFaces.Length == 0) throw SheetMetalOperations.Error("SelectBend");
					pickedFaces = selectedFaces.Select(f => snapshot.Shells[0].Faces[Array.IndexOf(source.Shells[0].Faces, f)]).ToArray();
				}
				// Every field value is read here, before Task.Run, because the input closures must
				// not be read from the worker thread. Values for fields this command lacks fall
				// back to defaults.
				int side = choices.TryGetValue("ThicknessSide", out var sideChoice) ? sideChoice() : 0;
				int thicknessMode = choices.TryGetValue("ThicknessMode", out var thicknessChoice) ? thicknessChoice() : 0;
				int recognitionMode = choices.TryGetValue("RecognitionMode", out var recognitionChoice) ? recognitionChoice() : 0;
				double flangeLength = numbers.TryGetValue("Length", out var length) ? length() : 0;
				double flangeAngle = numbers.TryGetValue("Angle", out var angle) ? angle() : 0;
				int shape = choices.TryGetValue("FlangeEndShape", out var shapeChoice) ? shapeChoice() : 0;
				// Narrow ends taper by 45 and widened ends by −45.
				double endTaper = shape == 2 ? -45 : shape == 1 ? 45 : 0;
				int checkScope = choices.TryGetValue("CheckScope", out var checkChoice) ? checkChoice() : 0;
				// Bend lines default to shown when the command has no such choice, while
				// annotations and the bend table default to hidden.
				bool showBends = !choices.TryGetValue("BendLines", out var bendsChoice) || bendsChoice() == 0;
				bool showNotes = choices.TryGetValue("Annotations", out var notesChoice) && notesChoice() == 0;
				double gap = numbers.TryGetValue("Gap", out var gapValue) ? gapValue() : 0;
				int gapSide = choices.TryGetValue("GapSide", out var gapSideValue) ? gapSideValue() : 0;
				int cornerType = choices.TryGetValue("CornerType", out var cornerValue) ? cornerValue() : 0;
				int position = choices.TryGetValue("Position", out var posChoice) ? posChoice() : 0;
				int lengthReference = choices.TryGetValue("LengthReference", out var lengthChoice) ? lengthChoice() : 0;
				bool autoCorner = choices.TryGetValue("AutoCorner", out var autoChoice) && autoChoice() == 1;
				var unit = model.DisplayLengthUnit;
				var capturedSteps = ProfileSteps;
				double minimumRadius = numbers.TryGetValue("MinimumRadius", out var minimum) ? minimum() : 0;
				double holeClearance = numbers.TryGetValue("HoleClearance", out var clearance) ? clearance() : 0;
				var rollDimensions = command == SheetMetalCommand.Roll ? RollDimensions() : null;
				// Bend numbers are 1-based in the fields and 0-based here. A missing field gives
				// −1.
				int managedBend = numbers.TryGetValue("BendNumber", out var number) ? checked((int)number()) - 1 : -1;
				int parentBend = numbers.TryGetValue("ParentNumber", out var parentNumber) ? checked((int)parentNumber()) - 1 : -1;
				int bendOperation = choices.TryGetValue("BendOperation", out var operationChoice) ? operationChoice() : 0;
				bool showTable = choices.TryGetValue("BendTableDisplay", out var tableChoice) && tableChoice() == 0;
				// Existing flat pattern objects are the non-solid model objects that carry the
				// same pattern id as the source. A source without an id matches none.
				IGeoObject[] existingPattern = source is null ? Array.Empty<IGeoObject>() : model.Cast<IGeoObject>().Where(o => o is not Solid && o.UserData.GetData("CyneVia.SheetMetal.PatternSource") is string patternId && patternId == source.UserData.GetData("CyneVia.SheetMetal.PatternSource") as string).ToArray();
				bool? patternCurrent = null;
				double profileHeight = numbers.TryGetValue("Height", out var height) ? height() : 0;
				SheetMetalForm form = null;
				string formId = null;
				double formRotation = 0;
				bool formReverse = false;
				GeoPoint formPoint = placement;
				if(formMode >= 0)
				{
					if(formMode == 0 && !placementPicked) throw SheetMetalForming.Error("成形の中心位置を指定してください。");
					form = new SheetMetalForm { Kind = (SheetMetalFormKind)ChoiceValue("FormType"), Diameter = numbers["Diameter"](), Height = numbers["Height"](), RootRadius = numbers["Radius"](), CrownRadius = numbers["CrownRadius"](), Span = numbers["Span"](), PilotDiameter = numbers["PilotDiameter"](), CornerRadius = numbers["CornerRadius"](), BridgeHoleDiameter = numbers["FormHoleDiameter"](), WallAngleDegrees = ChoiceValue("FormType") == 6 ? numbers["WallAngle"]() : 90 };
					formRotation = numbers["Rotation"]();
					formReverse = ChoiceValue("FormDirection") == 1;
					if(formMode > 0)
					{
						int index = checked((int)numbers["FormNumber"]()) - 1;
						var forms = SheetMetalPart.Read(snapshot)?.Forms;
						if(forms is null || index < 0 || index >= forms.Count) throw SheetMetalForming.Error("編集する成形番号を確認してください。");
						formId = forms[index].Id;
						// Suppress, resume and delete reuse the stored form. Only mode 2 marks it
						// suppressed, and mode 4 is passed on as the delete flag.
						if(formMode >= 2) { form = forms[index]; form.Suppressed = formMode == 2; }
					}
				}
				string tablePath = null;
				if(command == SheetMetalCommand.BendTable && ChoiceValue("TableOperation") == 0)
				{
					tablePath = ChooseBendTablePath?.Invoke();
					if(string.IsNullOrEmpty(tablePath)) return false;
				}
				string path = null, exportFormat = null;
				if(command == SheetMetalCommand.Export)
				{
					exportFormat = ChoiceValue("Format") == 0 ? "dxf" : "dwg";
					// A refused format or an empty path ends the apply with false and no error
					// message.
					if(!Project.CheckExportFormatPermission(exportFormat)) return false;
					path = ChooseExportPath?.Invoke(exportFormat);
					if(string.IsNullOrEmpty(path)) return false;
					int exportUnits = ChoiceValue("ExportUnits");
					if(exportUnits != 0) unit = exportUnits == 1 ? Model.Units.Millimeters : Model.Units.Inches;
				}
				IGeoObject[] pattern = null;
				using var cancel = new CancellationTokenSource();
				// From here IsBusy is true. The finally clears the field again before the using
				// block disposes the source.
				cancellation = cancel;
				// The canvas is what brings the continuation back to the UI thread after the
				// calculation.
				var canvas = Frame.ActiveView.Canvas as ISynchronizeInvoke ?? throw SheetMetalOperations.Error("UiThread");
				Message = StringTable.GetString("SheetMetal.Working"); Notify();
				Exception failure = null;
				Solid result = null;
				try
				{
					// モデル変更やUI操作はコンストラクトの構築スレッドへ戻して行う。ここでは計算だけを別スレッドに逃がす。
					result = await Task.Run(() =>
					{
						// Each command maps to exactly one calculation on the snapshot. The first
						// matching branch returns, so the order of the checks decides where a
						// command goes.
						cancel.Token.ThrowIfCancellationRequested();
						if(command == SheetMetalCommand.Roll)
							return newRoll ? SheetMetalRoll.Create(rules, rollDimensions) : SheetMetalRoll.Edit(snapshot, rollDimensions, rules);
						if(command == SheetMetalCommand.BendManager)
							return SheetMetalBendManagement.Apply(snapshot, managedBend, (SheetMetalBendOperation)bendOperation, parentBend);
						if(command == SheetMetalCommand.Hem)
							return SheetMetalProfiles.Hem(snapshot, pickedEdges, rules, flangeLength, gap);
						if(command == SheetMetalCommand.Jog)
							return SheetMetalProfiles.Jog(snapshot, pickedEdge, rules, profileHeight, flangeLength, flangeAngle);
						if(command == SheetMetalCommand.ContourFlange)
							return SheetMetalProfiles.Create(snapshot, pickedEdge, rules, capturedSteps);
						if(command == SheetMetalCommand.BendTable)
						{
							// Reads the CSV on the worker thread as UTF-8. The imported table is
							// also written into rules, so the default-scope path can save it after
							// the await.
							SheetMetalBendTable imported = tablePath is null ? null : SheetMetalBendTable.FromCsv(File.ReadAllText(tablePath, Encoding.UTF8));
							rules.BendTable = imported;
							return tableDefaults ? null : SheetMetalBendTable.Apply(snapshot, imported);
						}
						if(command == SheetMetalCommand.Settings)
							return SheetMetalMaterials.ChangeThickness(snapshot, rules);
						if(command == SheetMetalCommand.Forming)
							return formMode == 0 ? SheetMetalForming.Create(snapshot, pickedFace, formPoint, form, formRotation, formReverse) : SheetMetalForming.Edit(snapshot, formId, form, formMode == 4);
						if(command == SheetMetalCommand.Recognize && recognitionMode == 2)
							return SheetMetalRecognition.Recognize(snapshot, pickedFace, rules, thicknessMode == 1);
						if(command == SheetMetalCommand.Recognize && recognitionMode == 1)
							return SheetMetalBoxConversion.Convert(snapshot, pickedFace, rules, gap, thicknessMode == 1);
						if(command == SheetMetalCommand.BasePlate)
							return SheetMetalOperations.CreatePlate(profile, rules, side, basePlateReferencePlane);
						if(command == SheetMetalCommand.EdgeFlange)
							return pickedEdges.Length <= 1
								? SheetMetalBending.AddFlange(snapshot, pickedEdge, rules, flangeLength, flangeAngle, rangeStart, rangeEnd, endTaper, endTaper, autoCorner, gap, position, lengthReference)
								: SheetMetalBending.AddFlanges(snapshot, pickedEdges, rules, flangeLength, flangeAngle, endTaper, autoCorner, gap, position, lengthReference);
						if(command == SheetMetalCommand.Unfold)
							return !partialUnfold ? SheetMetalBending.Unfold(snapshot) : SheetMetalPartialUnfold.Unfold(snapshot, pickedFace, pickedFaces);
						if(command == SheetMetalCommand.Refold)
							return SheetMetalBending.Refold(snapshot);
						if(command == SheetMetalCommand.EditBend)
							return SheetMetalBending.Edit(snapshot, pickedFace, flangeAngle, rules.Radius, flangeLength, lengthReference);
						if(command == SheetMetalCommand.Bend)
							return SheetMetalLineBend.Create(snapshot, bendLine, pickedFace, rules, flangeAngle, position);
						if(command == SheetMetalCommand.Rip)
							return ripType == 0 ? SheetMetalRip.Corner(snapshot, pickedEdge, gap, gapSide) : ripType == 1 ? SheetMetalRip.Corner(snapshot, pickedFaces, gap, gapSide) : ripType == 2 ? SheetMetalRip.Slit(snapshot, pickedFace, bendLine, gap, gapSide) : SheetMetalCuts.Rip(snapshot, pickedEdges, gap, gapSide);
						if(command == SheetMetalCommand.BendRelief)
							return rules.ReliefType == 2 ? SheetMetalCuts.RemoveRelief(snapshot, pickedEdges) : SheetMetalCuts.Relief(snapshot, pickedEdges, rules.ReliefWidth, rules.ReliefDepth, rules.ReliefType == 1);
						if(command == SheetMetalCommand.Corner)
							return SheetMetalCuts.Corner(snapshot, pickedFaces, gap, cornerType);
						if(command == SheetMetalCommand.Check)
						{
							SheetMetalBending.Check(snapshot, checkScope);
							SheetMetalManufacturing.Check(snapshot, minimumRadius, holeClearance);
							// A pattern check only runs when pattern objects already exist.
							// Otherwise patternCurrent stays null and the message leaves that line
							// out.
							if(existingPattern.Length > 0) patternCurrent = SheetMetalFlatPattern.IsCurrent(snapshot, existingPattern);
							return snapshot;
						}
						if(command is SheetMetalCommand.FlatPattern or SheetMetalCommand.Export)
						{
							// Export always lays the pattern out at the origin, and FlatPattern
							// uses the picked placement. Both return the snapshot unchanged.
							pattern = SheetMetalFlatPattern.Create(snapshot, command == SheetMetalCommand.Export ? GeoPoint.Origin : placement, showBends, showNotes, unit, showTable);
							return snapshot;
						}
						// Recognize in flat mode (0) is the only case above that reaches this
						// point. It recognizes the flat plate from the base face and stores a new
						// part description with the measured thickness.
						var flat = SheetMetalOperations.RecognizeFlat(snapshot, pickedFace);
						if(command == SheetMetalCommand.Recognize)
						{
							// In specify mode, the entered thickness must match the measured one
							// within 1e-6.
							if(thicknessMode == 1 && Math.Abs(rules.Thickness - flat.Thickness) > 1e-6) throw SheetMetalOperations.Error("ThicknessMismatch");
							rules.Thickness = flat.Thickness;
							snapshot.UserData["CyneVia.SheetMetal.Part.v1"] = new SheetMetalPart { Rules = rules }.ToJson();
						}
						return snapshot;
					}, cancel.Token).ConfigureAwait(false); // 呼び出し元の画面コンテキストへ戻らない。
				}
				catch(Exception error)
				{
					// The error is held back so the thread switch happens first.
					// ExceptionDispatchInfo then rethrows it with its original stack on the UI
					// thread.
					failure = error;
				}
				// Once detached there is no UI thread to return to, and the staleness check below
				// rejects the result anyway.
				if(attached)
					await new CanvasThread(canvas);
				if(failure != null)
					ExceptionDispatchInfo.Capture(failure).Throw();
				// A cancel that arrived after the calculation finished still discards the result.
				cancel.Token.ThrowIfCancellationRequested();
				// The result is dropped if the action left, the project or active model changed,
				// or the source became unusable while the calculation ran.
				if(!attached || !IsActive || !ReferenceEquals(Frame.Project, project) || !ReferenceEquals(project.GetActiveModel(), model) || source is not null && !CanUse(source))
				{
					Message = StringTable.GetString("SheetMetal.SourceChanged");
					return false;
				}
				if(command == SheetMetalCommand.Check)
				{
					Message = StringTable.GetString("SheetMetal.CheckPassed") + (patternCurrent is null ? "" : Environment.NewLine + StringTable.GetString(patternCurrent.Value ? "SheetMetal.PatternCurrent" : "SheetMetal.PatternOutdated"));
					Notify();
					return true;
				}
				if(tableDefaults)
				{
					using(project.Undo.UndoFrame)
						new SheetMetalDocumentSettings(project).SetJson(JsonSerializer.Serialize(rules));
					Message = StringTable.GetString("SheetMetal.Applied");
					Notify();
					return true;
				}
				if(command == SheetMetalCommand.Export)
				{
					// Writes to a uniquely named temporary file in the target folder and then
					// moves it over the path. The finally deletes the temporary file if it is
					// still there.
					string temp = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(path), ".sheetmetal-" + Guid.NewGuid().ToString("N") + "." + exportFormat);
					try
					{
						if(!SheetMetalFlatPattern.Export(pattern, temp, exportFormat, unit)) return false;
						cancel.Token.ThrowIfCancellationRequested();
						File.Move(temp, path, true);
					}
					finally { if(File.Exists(temp)) File.Delete(temp); }
					Message = StringTable.GetString("SheetMetal.Exported") + Environment.NewLine + path;
					return true;
				}
				// 長さ参照は結果ソリッドに保存された折曲から取り出し、UIスレッドで元モデルへ反映する。
				double? newAdvance = null;
				// Reads the new bend through the snapshot face index and converts its length back
				// into the shown reference, so the field matches the rebuilt bend.
				if(command == SheetMetalCommand.EditBend)
				{
					var bend = SheetMetalPart.Read(result).Bends[SheetMetalBending.FindBend(snapshot, pickedFace)];
					newAdvance = bend.Length + SheetMetalDimensions.Setback(bend.LengthReference, bend.Angle, bend.Radius, bend.Thickness, 0.4);
				}
				// The model edits below raise change events of their own, and this flag keeps them
				// from cancelling or flagging the source.
				publishing = true;
				try
				{
					using(project.Undo.UndoFrame)
					{
						if(command == SheetMetalCommand.FlatPattern)
						{
							string id = source.UserData.GetData("CyneVia.SheetMetal.PatternSource") as string;
							// A missing id, or one shared by more than one solid, gets a fresh id.
							// That way the old pattern objects of this solid are found and removed
							// before the new pattern is added.
							if(id is null || model.OfType<Solid>().Count(s => s.UserData.GetData("CyneVia.SheetMetal.PatternSource") as string == id) > 1)
							{
								id = Guid.NewGuid().ToString("N");
								source.SetUserDataValue("CyneVia.SheetMetal.PatternSource", id);
							}
							foreach(var old in model.Cast<IGeoObject>().Where(o => o is not Solid && o.UserData.GetData("CyneVia.SheetMetal.PatternSource") as string == id).ToArray()) model.Remove(old);
							SheetMetalFlatPattern.AddToModel(project, pattern, id);
							Message = StringTable.GetString("SheetMetal.Applied");
							return true;
						}
						// A new solid takes the project defaults and is added. Otherwise the
						// source is replaced by the result inside the same undo frame.
						if(source is null) { project.SetDefaults(result); model.Add(result); } else { model.Remove(source); model.Add(result); }
					}
					// The result becomes the new target. Picks on the old solid are cleared, since
					// they no longer exist in the model.
					target = result;
					recalculatedLength = newAdvance;
					bodyInput?.SetGeoObject(new IGeoObject[] { result }, result);
					foreach(var brep in inputs.OfType<BRepObjectInput>()) { brep.SetBRepObject(Array.Empty<object>(), null); brep.Fixed = false; }
					SetBendLengthMode(false);
					RefreshRangeInputs();
				}
				finally { publishing = false; }
				Message = StringTable.GetString("SheetMetal.Applied");
				Notify();
				return true;
			}
			catch(OperationCanceledException)
			{
				Message = StringTable.GetString("SheetMetal.Cancelled");
				return false;
			}
			catch(Exception e)
			{
				Message = e.Message;
				return false;
			}
			finally { cancellation = null; if(recalculatedLength.HasValue) SetRangeDefault("Length", recalculatedLength.Value); Notify(); }
		}
		/// <summary>
		/// Any outside change cancels a running calculation. A change to the target itself also
		/// drops the selections tied to it.
		/// </summary>
		void SourceChanged(IGeoObject source, GeoObjectChange change)
		{
			if(!publishing)
			{
				cancellation?.Cancel();
				if(ReferenceEquals(source, target))
					ClearRecognitionSelection();
				Message = StringTable.GetString("SheetMetal.SourceChanged");
				Notify();
			}
		}
		/// <summary>
		/// Removing the target always clears it, so later applies ask for a body again.
		/// </summary>
		void SourceRemoved(IGeoObject source)
		{
			if(!publishing)
			{
				cancellation?.Cancel();
				if(ReferenceEquals(source, target)) { ClearRecognitionSelection(); target = null; }
				Notify();
			}
		}

		/// <summary>
		/// Only Recognize, EdgeFlange, EditBend and Rip drop their picks. Other commands keep their
		/// inputs, and the usability check in ApplyAsync rejects a changed source instead.
		/// </summary>
		void ClearRecognitionSelection()
		{
			if(command is not (SheetMetalCommand.Recognize or SheetMetalCommand.EdgeFlange or SheetMetalCommand.EditBend or SheetMetalCommand.Rip)) return;
			SetBendLengthMode(false);
			ClearRangeFeedback();
			bodyInput?.SetGeoObject(Array.Empty<IGeoObject>(), null);
			if(bodyInput != null) bodyInput.Fixed = false;
			foreach(var input in inputs.OfType<BRepObjectInput>())
			{
				input.SetBRepObject(Array.Empty<object>(), null);
				input.Fixed = false;
			}
			target = null;
			RefreshRangeInputs();
		}
		public void CancelCalculation() => cancellation?.Cancel();
		/// <summary>
		/// Leaving the action, even for a moment, cancels the calculation. The result is then
		/// reported as cancelled rather than applied.
		/// </summary>
		public override void OnInactivate(Action next, bool removing)
		{
			cancellation?.Cancel();
			base.OnInactivate(next, removing);
		}
		/// <summary>
		/// Detaching first makes a calculation still running skip the canvas return and discard its
		/// result. Afterwards the model events are unsubscribed and Closed is raised.
		/// </summary>
		public override void OnRemoveAction()
		{
			ClearRangeFeedback();
			attached = false; cancellation?.Cancel();
			if(model != null) { model.GeoObjectDidChangeEvent -= SourceChanged; model.GeoObjectRemovedEvent -= SourceRemoved; }
			base.OnRemoveAction();
			Closed?.Invoke();
		}

		/// <summary>
		/// Draws the picked bend face's edges in a thick orange line above the model, so the chosen
		/// bend stays visible through other geometry.
		/// </summary>
		sealed class BendFaceGuide : ITopmostFeedBack
		{
			internal readonly RalveLin.GeoObject.Face Face;
			private readonly IGeoObject[] curves;

			internal BendFaceGuide(RalveLin.GeoObject.Face face)
			{
				Face = face;
				var width = new LineWidth("BendFaceSelection", 3) { Scale = LineWidth.Scaling.Device };
				var color = new ColorDef("BendFaceSelection", Color.Orange);
				// Edge curves are cloned, so giving them a colour, width and pattern does not
				// alter the model's edges.
				curves = face.AllEdges.Select(e => e.Curve3D as IGeoObject)?.Where(c => c != null).Select(c => (IGeoObject)c.Clone()).ToArray() ?? Array.Empty<IGeoObject>();
				foreach(var curve in curves)
				{
					curve.Layer = null;
					if(curve is IColorDef colored) colored.ColorDef = color;
					if(curve is ILineWidth lined) lined.LineWidth = width;
					if(curve is ILinePattern patterned) patterned.LinePattern = null;
				}
			}

			/// <summary>
			/// The guide never changes once built, so no listeners are kept. A different face gets
			/// a new guide.
			/// </summary>
			public event FeedBackChangedDelegate FeedBackChangedEvent { add { } remove { } }
			public BoundingCube GetExtent() => Face.GetExtent(0);
			/// <summary>
			/// Selection mode and line width are saved before drawing, and both they and the paint
			/// state are restored in the finally.
			/// </summary>
			public void PaintTo3D(IPaintTo3D paint)
			{
				var mode = paint.SelectMode;
				var useWidth = paint.UseLineWidth;
				paint.PushState();
				try
				{
					paint.SelectMode = false;
					paint.UseLineWidth = true;
					paint.UseZBuffer(false);
					foreach(var curve in curves) curve.PaintTo3D(paint);
				}
				finally
				{
					paint.SelectMode = mode;
					paint.UseLineWidth = useWidth;
					paint.PopState();
				}
			}
		}

		/// <summary>
		/// Draws the whole edge in orange, the chosen span in magenta with end markers, and the
		/// edge start in cyan with its end in orange.
		/// </summary>
		sealed class FlangeRangeGuide : ITopmostFeedBack
		{
			readonly GeoPoint a;
			readonly GeoPoint b;
			readonly GeoPoint[] span;
			readonly LineWidth width = new LineWidth("FlangeRange", 3) { Scale = LineWidth.Scaling.Device };

			internal FlangeRangeGuide(GeoPoint a, GeoPoint b, GeoPoint[] span)
			{
				this.a = a;
				this.b = b;
				this.span = span;
			}
			public event FeedBackChangedDelegate FeedBackChangedEvent { add { } remove { } }
			/// <summary>
			/// The span lies on the edge, so the two edge end points are enough to bound the guide.
			/// </summary>
			public BoundingCube GetExtent()
			{
				BoundingCube cube = BoundingCube.EmptyBoundingCube;
				cube.MinMax(a);
				cube.MinMax(b);
				return cube;
			}
			public void PaintTo3D(IPaintTo3D paint)
			{
				bool mode = paint.SelectMode;
				bool useWidth = paint.UseLineWidth;
				paint.PushState();
				try
				{
					paint.SelectMode = false; paint.UseLineWidth = true; paint.UseZBuffer(false);
					paint.SetLinePattern(null, 0); paint.SetLineWidth(width); paint.SetColor(Color.Orange, 0);
					paint.Polyline(new[] { a, b });
					if(span != null)
					{
						// 帯だけ先に描くと折れ線先端の丸みで端点記号が隠れたため、帯を上に重ねる。
						paint.SetColor(Color.Magenta, 0); paint.Polyline(span);
						paint.PreparePointSymbol(PointSymbol.Plus | PointSymbol.Circle);
						paint.Points(span, 6, PointSymbol.Plus | PointSymbol.Circle);
					}
					paint.PreparePointSymbol(PointSymbol.Plus | PointSymbol.Circle);
					paint.SetColor(Color.Cyan, 0); paint.Points(new[] { a }, 6, PointSymbol.Plus | PointSymbol.Circle);
					paint.SetColor(Color.Orange, 0); paint.Points(new[] { b }, 6, PointSymbol.Plus | PointSymbol.Circle);
				}
				finally { paint.SelectMode = mode; paint.UseLineWidth = useWidth; paint.PopState(); }
			}
		}

		// 完了復帰は WinForms の同期呼出し先へ限定し、自然なモーダルループ内では既定の継続を使う。
		sealed class CanvasThread : INotifyCompletion
		{
			readonly ISynchronizeInvoke canvas;
			bool closed;
			internal CanvasThread(ISynchronizeInvoke canvas) { this.canvas = canvas; }
			/// <summary>
			/// Serves as its own awaiter, so "await new CanvasThread(canvas)" works without a
			/// separate type.
			/// </summary>
			public CanvasThread GetAwaiter() => this;
			/// <summary>
			/// When the code is already on the canvas thread, the continuation runs inline without
			/// posting.
			/// </summary>
			public bool IsCompleted => !canvas.InvokeRequired;
			/// <summary>
			/// Posts the continuation to the canvas. If BeginInvoke throws
			/// InvalidOperationException, the continuation runs on the thread pool and is marked
			/// closed.
			/// </summary>
			public void OnCompleted(System.Action continuation)
			{
				try
				{
					canvas.BeginInvoke(continuation, Array.Empty<object>());
				}
				catch(InvalidOperationException)
				{
					closed = true;
					ThreadPool.QueueUserWorkItem(_ => continuation());
				}
			}
			public void GetResult()
			{
				// A closed canvas turns the resume into OperationCanceledException, which
				// ApplyAsync reports as cancelled.
				if(closed) throw new OperationCanceledException();
			}
		}
	}
}
