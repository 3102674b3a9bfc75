/*
 * Turns a closed shell into an IFC4 advanced boundary representation. It exports a moved copy of
 * the shell to STEP text, parses every instance line into entity records, and converts those
 * records on demand into IFC objects created through the builder. The constructor does all
 * exporting and parsing up front, so ClosedShell and PaintFaces only walk the parsed table.
 * Conversion recurses through instance references and shares one cache, so an entity referenced
 * from several places becomes a single IFC object, and the faces painted are the same objects the
 * shell holds.
 */
using System.Reflection;
using System.Text.RegularExpressions;
using RalveLin;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace CyneVia.Ifc;

/// <summary>付加オプションとして、元の曲面境界表現を STEP ADVANCED_BREP で補う。</summary>
internal sealed class AdvancedGeometry
{
	private readonly IfcBuilder b; private readonly CancellationToken token; private readonly Face[] faces;
	/// <summary>
	/// Parsed STEP instances keyed by instance number; the list holds one entity for a simple
	/// instance and several for a complex instance.
	/// </summary>
	private readonly Dictionary<int, List<Entity>> source = [];
	/// <summary>
	/// Maps an instance number to the IFC object built for it, so every later reference to that
	/// number returns the same object.
	/// </summary>
	private readonly Dictionary<int, object> converted = [];
	public AdvancedGeometry(IfcBuilder builder, Shell shell, GeoPoint origin, CancellationToken cancellation)
	{
		b = builder;
		token = cancellation;
		faces = shell.Faces;
		// Only watertight shells are accepted; a shell with open edges other than at poles is
		// rejected before any export work.
		if (!shell.IsClosed || shell.OpenEdgesExceptPoles.Length != 0) throw new InvalidOperationException(DialogText.Get("AdvancedBrepに出力するソリッドが閉じていません。"));
		// The copy is moved by the vector from origin to the world origin, so exported coordinates
		// are relative to the given origin and the caller's shell is left unchanged.
		Shell local = (Shell)shell.Clone();
		local.Modify(ModOp.Translate(GeoPoint.Origin - origin));
		// Names are blanked on the copy and its faces, so the exported name attributes carry no
		// shape or face names.
		local.Name = "";
		foreach (Face face in local.Faces) face.Name = "";
		Project project = Project.CreateSimpleProject();
		project.GetActiveModel().Add(local);
		ExportStep export = new() { IfcCompatibleSurfaces = true };
		// Each match is one instance of the form '#n = ...;' where group 1 is the number and group
		// 2 the definition; for example '#12 = CARTESIAN_POINT('',(0.,0.,0.))' is stored under key
		// 12 as one entity.
		foreach (Match match in Regex.Matches(System.Text.Encoding.UTF8.GetString(export.WriteToByteArray(project)), @"#(\d+)\s*=\s*(.*?);", RegexOptions.Singleline))
		{
			Parser p = new(match.Groups[2].Value.Trim());
			source.Add(int.Parse(match.Groups[1].Value, System.Globalization.CultureInfo.InvariantCulture), p.Entities());
		}
	}

	/// <summary>CLOSED_SHELL 定義から IFC4 表現を作る。</summary>
	public object ClosedShell()
	{
		// Single throws if the export holds no simple CLOSED_SHELL or holds more than one.
		int id = source.Single(s => s.Value.Count == 1 && s.Value[0].Name == "CLOSED_SHELL").Key;
		return Convert(id);
	}

	/// <summary>CLOSED_SHELL の CfsFaces 順で対応する面を描き分ける。</summary>
	public void PaintFaces(Action<object, Face> paint)
	{
		// Face instances are taken in the table's enumeration order and paired by position with
		// the original shell's faces, so both counts must agree before any painting starts.
		int[] ids = [.. source.Where(s => s.Value.Count == 1 && s.Value[0].Name == "ADVANCED_FACE").Select(s => s.Key)];
		if (ids.Length != faces.Length) throw new InvalidDataException(DialogText.Get("曲面BRepの面数が元の形状と一致しません。"));
		for (int i = 0; i < ids.Length; i++) paint(Convert(ids[i]), faces[i]);
	}

	/// <summary>
	/// References become converted IFC objects, and any other value, including null, is returned as
	/// is.
	/// </summary>
	private object Resolve(object? value) => value is Ref r ? Convert(r.Id) : value!;
	private object Convert(int id)
	{
		token.ThrowIfCancellationRequested();
		if (converted.TryGetValue(id, out object? already)) return already;
		List<Entity> selected = source[id];
		// 有理スプラインは B_SPLINE*/B_SPLINE*_WITH_KNOTS/RATIONAL* の複合定義に分かれる。
		// IFC4 は常に WithKnots 形式に正規化する。
		Entity entity = selected[0];
		// A complex instance is merged into one entity made of an empty name slot followed by the
		// plain, knot and weight parameter groups in that order, which matches the name arrays
		// below. For a curve that gives 5 + 3 + 1 = 9 values after the name, and for a surface 7 +
		// 5 + 1 = 13.
		if (selected.Count > 1)
		{
			string family = selected.Any(d => d.Name == "B_SPLINE_SURFACE") ? "SURFACE" : "CURVE";
			Entity basic = selected.Single(d => d.Name == $"B_SPLINE_{family}"), knots = selected.Single(d => d.Name == $"B_SPLINE_{family}_WITH_KNOTS"), rational = selected.Single(d => d.Name == $"RATIONAL_B_SPLINE_{family}");
			entity = new Entity($"RATIONAL_B_SPLINE_{family}_WITH_KNOTS", [.. new object?[] { "" }, .. basic.Args, .. knots.Args, .. rational.Args]);
		}
		// The first argument is the STEP name string, which none of the mapped IFC attributes
		// receives.
		object[] args = entity.Args.Skip(1).ToArray();
		(string type, string[] names) = entity.Name switch
		{
			"CARTESIAN_POINT" => ("IfcCartesianPoint", new[] { "Coordinates" }),
			"DIRECTION" => ("IfcDirection", new[] { "DirectionRatios" }),
			"AXIS2_PLACEMENT_3D" => ("IfcAxis2Placement3D", new[] { "Location", "Axis", "RefDirection" }),
			"AXIS1_PLACEMENT" => ("IfcAxis1Placement", new[] { "Location", "Axis" }),
			"VECTOR" => ("IfcVector", new[] { "Orientation", "Magnitude" }),
			"LINE" => ("IfcLine", new[] { "Pnt", "Dir" }),
			"CIRCLE" => ("IfcCircle", new[] { "Position", "Radius" }),
			"ELLIPSE" => ("IfcEllipse", new[] { "Position", "SemiAxis1", "SemiAxis2" }),
			"POLYLINE" => ("IfcPolyline", new[] { "Points" }),
			"VERTEX_POINT" => ("IfcVertexPoint", new[] { "VertexGeometry" }),
			"EDGE_CURVE" => ("IfcEdgeCurve", new[] { "EdgeStart", "EdgeEnd", "EdgeGeometry", "SameSense" }),
			"ORIENTED_EDGE" => ("IfcOrientedEdge", new[] { "EdgeElement", "Orientation" }),
			"EDGE_LOOP" => ("IfcEdgeLoop", new[] { "EdgeList" }),
			"FACE_BOUND" => ("IfcFaceBound", new[] { "Bound", "Orientation" }),
			"FACE_OUTER_BOUND" => ("IfcFaceOuterBound", new[] { "Bound", "Orientation" }),
			"ADVANCED_FACE" => ("IfcAdvancedFace", new[] { "Bounds", "FaceSurface", "SameSense" }),
			"CLOSED_SHELL" => ("IfcClosedShell", new[] { "CfsFaces" }),
			"PLANE" => ("IfcPlane", new[] { "Position" }),
			"CYLINDRICAL_SURFACE" => ("IfcCylindricalSurface", new[] { "Position", "Radius" }),
			"SPHERICAL_SURFACE" => ("IfcSphericalSurface", new[] { "Position", "Radius" }),
			"TOROIDAL_SURFACE" => ("IfcToroidalSurface", new[] { "Position", "MajorRadius", "MinorRadius" }),
			"B_SPLINE_CURVE_WITH_KNOTS" or "RATIONAL_B_SPLINE_CURVE_WITH_KNOTS" => (entity.Name.StartsWith("RATIONAL") ? "IfcRationalBSplineCurveWithKnots" : "IfcBSplineCurveWithKnots", entity.Name.StartsWith("RATIONAL") ? [.. new[] { "Degree", "ControlPointsList", "CurveForm", "ClosedCurve", "SelfIntersect", "KnotMultiplicities", "Knots", "KnotSpec" }, "WeightsData"] : new[] { "Degree", "ControlPointsList", "CurveForm", "ClosedCurve", "SelfIntersect", "KnotMultiplicities", "Knots", "KnotSpec" }),
			"B_SPLINE_SURFACE_WITH_KNOTS" or "RATIONAL_B_SPLINE_SURFACE_WITH_KNOTS" => (entity.Name.StartsWith("RATIONAL") ? "IfcRationalBSplineSurfaceWithKnots" : "IfcBSplineSurfaceWithKnots", entity.Name.StartsWith("RATIONAL") ? [.. new[] { "UDegree", "VDegree", "ControlPointsList", "SurfaceForm", "UClosed", "VClosed", "SelfIntersect", "UMultiplicities", "VMultiplicities", "UKnots", "VKnots", "KnotSpec" }, "WeightsData"] : new[] { "UDegree", "VDegree", "ControlPointsList", "SurfaceForm", "UClosed", "VClosed", "SelfIntersect", "UMultiplicities", "VMultiplicities", "UKnots", "VKnots", "KnotSpec" }),
			_ => throw new NotSupportedException(DialogText.Get("IFC4曲面BRepに未対応の形状定義です：") + entity.Name + $" (#{id})")
		};
		// ORIENTED_EDGE の始点・終点は導出属性 (*) のため読み飛ばす。
		if (entity.Name == "ORIENTED_EDGE") args = args.Skip(2).ToArray();
		// The mapping is purely positional, so each remaining argument must line up with exactly
		// one attribute name.
		if (args.Length != names.Length) throw new InvalidDataException(entity.Name + DialogText.Get("の属性数が一致しません。"));
		object created = b.New(type);
		// The object is stored before its attributes are filled, so references to this id met
		// during the loop below get this same object.
		converted[id] = created;
		for (int i = 0; i < names.Length; i++)
		{
			object? value = args[i];
			if (value is List<object?> list)
			{
				// A list whose first element is itself a list is treated as two-dimensional. For
				// example, a 4 by 3 surface control grid fills rows 0 to 3 with three resolved
				// points each. An empty list takes the one-dimensional branch.
				if (list.FirstOrDefault() is List<object?>)
				{
					// LIST の LIST は Ifc2DArray を要求するため内側コレクションへ直接追加する。
					object boundLists = created.GetType().GetProperty(names[i])!.GetValue(created)!;
					MethodInfo getAt = boundLists.GetType().GetMethod("GetAt", [typeof(int)])!;
					for (int row = 0; row < list.Count; row++)
					{
						object bounds = getAt.Invoke(boundLists, [row])!;
						// The one-parameter Add method is found by reflection, and each point is
						// converted to that parameter's type before it is added.
						MethodInfo add = bounds.GetType().GetMethods().First(m => m.Name == "Add" && m.GetParameters().Length == 1);
						foreach (object? point in (List<object?>)list[row]!) add.Invoke(bounds, [IfcBuilder.ConvertValue(add.GetParameters()[0].ParameterType, Resolve(point))]);
					}
				}
				else IfcBuilder.Add(created, names[i], [.. list.Select(v => Resolve(v))]);
			}
			else IfcBuilder.Set(created, names[i], Resolve(args[i]));
		}
		return created;
	}

	private record Ref(int Id);
	private record Entity(string Name, List<object?> Args);
	/// <summary>
	/// Recursive-descent reader over a single instance definition; all methods share the cursor i,
	/// which only moves forward through text.
	/// </summary>
	private sealed class Parser(string text)
	{
		private int i;
		private void White() { while (i < text.Length && char.IsWhiteSpace(text[i])) i++; }
		public List<Entity> Entities()
		{
			// A definition starting with '(' is a complex instance made of several NAME(...)
			// parts, read until the closing parenthesis. Otherwise one NAME(...) is read and the
			// loop runs once.
			White(); bool group = text[i] == '(';
			if (group) i++;
			List<Entity> list = [];
			do
			{
				White(); if (i >= text.Length || text[i] == ')') break; string name = Word(); list.Add(new(name, List())); White();
			} while (group);
			return list;
		}
		private string Word() { White(); int s = i; while (i < text.Length && (char.IsLetterOrDigit(text[i]) || text[i] == '_')) i++; if (s == i) throw new InvalidDataException(DialogText.Get("STEP識別子を読めません。")); return text[s..i]; }
		private List<object?> List()
		{
			White(); if (text[i++] != '(') throw new InvalidDataException(DialogText.Get("STEP括弧を読めません。"));
			List<object?> values = [];
			while (true)
			{
				White(); if (text[i] == ')') { i++; return values; } values.Add(Value()); White();
				if (text[i] == ',') i++; else if (text[i] != ')') break;
			}
			throw new InvalidDataException(DialogText.Get("STEPリストを読めません。"));
		}
		private object? Value()
		{
			// '$' (unset) and '*' (derived) are both read as null.
			White(); char c = text[i]; if (c == '(') return List(); if (c == '$' || c == '*') { i++; return null; }
			if (c == '#') { i++; return new Ref(int.Parse(Word(), System.Globalization.CultureInfo.InvariantCulture)); }
			// A keyword followed by parentheses is a typed value and comes back as a nested
			// Entity.
			if (char.IsLetter(c)) return new Entity(Word(), List());
			// STEP の文字列は ' で囲み、' 内の ' は ''（2つ重ねた文字）
			// で表す。これを読めないと、文字列を含む定義で以降のすべてが
			// 正しく読めなくなる。
			if (c == '\'')
			{
				i++;
				System.Text.StringBuilder s = new();
				while (i < text.Length)
				{
					if (text[i] == '\'')
					{
						i++;
						if (i < text.Length && text[i] == '\'') { i++; s.Append('\''); }  // エスケープ
						else return s.ToString();                                       // 終端
					}
					else s.Append(text[i++]);
				}
				throw new InvalidDataException(DialogText.Get("STEP文字列を読めません。"));
			}
			// Enumerations map .T. to true, .F. to false and .U. to null; any other name is
			// returned as its text without the dots.
			if (c == '.') { i++; int s = i; while (text[i] != '.') i++; string p = text[s..i++]; return p == "T" ? true : p == "F" ? false : p == "U" ? null : (object)p; }
			// Anything else is read as a number up to the next comma, closing parenthesis or
			// whitespace, so an integer such as 3 comes back as the double 3.0.
			int start = i; while (i < text.Length && text[i] != ',' && text[i] != ')' && !char.IsWhiteSpace(text[i])) i++;
			return double.Parse(text[start..i], System.Globalization.CultureInfo.InvariantCulture);
		}
	}
}
