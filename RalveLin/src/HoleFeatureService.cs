/*
 * Models hole features. HoleLocation keeps a hole's point, axis and reference direction as plain
 * number arrays for JSON, and rebuilds vectors from them. HoleGeometry lays out circular and
 * rectangular point patterns, and turns a HoleDefinition plus a location into either a bounding
 * box or a revolved cutting-tool solid. Side supplies the default perpendicular direction both
 * when a location is created and when its stored reference is missing. Both tool methods validate
 * the definition first and share ToolDepth, so a through hole is sized from the body bounds.
 * HoleGroup, HoleHistory and HoleEditSelection bundle definitions with their locations.
 */
using System.Text.Json.Serialization;

namespace RalveLin {
	public sealed class HoleLocation {
		public double[] Point { get; set; }
		public double[] Direction { get; set; }
		public int Target { get; set; }
		public double[] ReferenceDirection { get; set; }

		[JsonIgnore]
		public GeoPoint Position => new GeoPoint(Point[0], Point[1], Point[2]);
		[JsonIgnore]
		public GeoVector Axis => new GeoVector(Direction[0], Direction[1], Direction[2]).Normalized;
		[JsonIgnore]
		public GeoVector Reference {
			get {
				// A null array (null?.Length is null, which is not 3) or an array of any other
				// length falls back to Side of the normalized axis.
				if (ReferenceDirection?.Length != 3) {
					return HoleGeometry.Side(Axis);
				}
				return new GeoVector(ReferenceDirection[0], ReferenceDirection[1], ReferenceDirection[2]).Normalized;
			}
		}

		public static HoleLocation Create(GeoPoint point, GeoVector axis, int target = 0, GeoVector? reference = null) {
			// When no reference is given, Side is computed now and stored, so later reads of
			// Reference return the vector used at creation.
			GeoVector actualReference = reference ?? HoleGeometry.Side(axis.Normalized);
			return new HoleLocation {
				Point = new double[] { point.x, point.y, point.z },
				Direction = new double[] { axis.x, axis.y, axis.z },
				Target = target,
				ReferenceDirection = new double[] { actualReference.x, actualReference.y, actualReference.z }
			};
		}
	}

	public static class HoleGeometry {
		/// <summary>
		/// Removes the helper's component along the axis, giving a unit vector perpendicular to it.
		/// The helper is X unless |axis.x| ≥ 0.8, then Y, so it is never close to parallel. Axis
		/// (0,0,1) gives (1,0,0); axis (1,0,0) gives (0,1,0).
		/// </summary>
		public static GeoVector Side(GeoVector axis) {
			var helper = Math.Abs(axis.x) < 0.8 ? GeoVector.XAxis : GeoVector.YAxis;
			return (helper - helper * axis * axis).Normalized;
		}

		public static GeoPoint[] Circular(GeoPoint center, GeoVector x, GeoVector y, double pcd, int count, double startDegrees, double sweepDegrees) {
			if (count < 1 || !double.IsFinite(pcd) || pcd <= 0 || !double.IsFinite(startDegrees) || !double.IsFinite(sweepDegrees) || Math.Abs(sweepDegrees) > 360 || (count > 1 && Math.Abs(sweepDegrees) < 1e-08)) {
				throw new ArgumentException("円形配置の個数・PCD・角度を確認してください。");
			}
			// A full 360° sweep divides by count so the last point does not land on the first: 4
			// over 360 gives 0, 90, 180, 270. Otherwise count−1 puts points at both ends: 4 over
			// 180 gives 0, 60, 120, 180.
			double step = count == 1 ? 0 : sweepDegrees / (Math.Abs(Math.Abs(sweepDegrees) - 360) < 1e-8 ? count : count - 1);
			return Enumerable.Range(0, count).Select(i => {
				double angle = (startDegrees + i * step) * Math.PI / 180;
				// pcd is a diameter, so points lie at pcd/2 from center in the plane of x and y.
				return center + pcd / 2 * (Math.Cos(angle) * x + Math.Sin(angle) * y);
			}).ToArray();
		}

		public static GeoPoint[] Rectangular(GeoPoint start, GeoVector x, GeoVector y, int nx, int ny, double dx, double dy) {
			if (nx < 1 || ny < 1 || !double.IsFinite(dx) || !double.IsFinite(dy) || (nx > 1 && dx <= 0) || (ny > 1 && dy <= 0)) {
				throw new ArgumentException("矩形配置の個数・間隔を確認してください。");
			}
			// checked makes an overflowing nx*ny throw instead of allocating a wrong size.
			var points = new GeoPoint[checked(nx * ny)];
			for (int row = 0; row < ny; row++) {
				for (int column = 0; column < nx; column++) {
					// Row-major order: index row*nx+column, so with nx=3 the point at row 1,
					// column 2 is index 5.
					points[row * nx + column] = start + column * dx * x + row * dy * y;
				}
			}
			return points;
		}

		private static double ToolDepth(HoleDefinition definition, GeoPoint origin, BoundingCube bounds) {
			if (!definition.Through) {
				return definition.Depth;
			}
			// A through hole reaches past the body wherever the origin is: bounds size 10 with the
			// origin 3 from the center gives 2*10+3 = 23.
			return Math.Max(1, bounds.Size) * 2 + origin.Distance(bounds.GetCenter());
		}

		internal static BoundingCube GetToolEnvelope(HoleDefinition definition, HoleLocation location, BoundingCube bounds) {
			definition.Validate();
			var origin = location.Position;
			var axis = location.Axis;
			double maximumRadius = Math.Max(definition.Diameter, definition.Entry == HoleEntry.None ? 0 : definition.EntryDiameter) / 2;
			double depth = ToolDepth(definition, origin, bounds);
			// TipAngle is the full point angle in degrees, so *π/360 gives the half angle.
			// Diameter 10 with 118° gives 5/tan 59° ≈ 3.0 of cone beyond depth.
			double drill = definition.Through || definition.FlatBottom ? 0 : definition.Diameter / 2 / Math.Tan(definition.TipAngle * Math.PI / 360);
			double entry = definition.Entry == HoleEntry.Chamfer ? definition.EntryDepth
				: definition.Entry == HoleEntry.CounterBore ? ((definition.EntryDiameter - definition.Diameter) / 2 / Math.Tan(definition.EntryAngle * Math.PI / 360)) : 0;
			var cube = BoundingCube.EmptyBoundingCube;
			cube.MinMax(origin - maximumRadius * axis);
			// The box starts one maximum radius above the origin and ends at the deeper of the
			// body depth and the entry depth, plus the tip. Expanding by that radius covers the
			// sides.
			cube.MinMax(origin + (Math.Max(depth, entry) + drill) * axis);
			cube.Expand(maximumRadius);
			return cube;
		}

		public static RalveLin.GeoObject.Solid MakeTool(HoleDefinition definition, HoleLocation location, BoundingCube bounds) {
			definition.Validate();
			var origin = location.Position;
			var axis = location.Axis;
			var side = location.Reference;
			double size = Math.Max(1, bounds.Size);
			double margin = Math.Max(1e-4, size * 1e-6);
			double minimumRadius = Math.Max(definition.Diameter, definition.Entry == HoleEntry.None ? 0 : definition.EntryDiameter) / 2;
			double depth = ToolDepth(definition, origin, bounds);
			double radius = definition.Diameter / 2;
			double entryRadius = definition.Entry == HoleEntry.None ? radius : definition.EntryDiameter / 2;
			// The profile starts on the axis, one largest radius outside the entry, so the
			// revolved tool clears the surface it enters.
			var profilePoints = new List<GeoPoint> { origin - minimumRadius * axis, origin - minimumRadius * axis + entryRadius * side };
			// Chamfer runs at the entry radius down to EntryDepth, then steps in to the hole
			// radius. CounterBore slopes from the entry radius at the origin to the hole radius,
			// using half of EntryAngle.
			if (definition.Entry == HoleEntry.Chamfer) {
				profilePoints.Add(origin + definition.EntryDepth * axis + entryRadius * side);
				profilePoints.Add(origin + definition.EntryDepth * axis + radius * side);
			} else if (definition.Entry == HoleEntry.CounterBore) {
				profilePoints.Add(origin + entryRadius * side);
				double slope = (entryRadius - radius) / Math.Tan(definition.EntryAngle * Math.PI / 360);
				profilePoints.Add(origin + slope * axis + radius * side);
			}
			profilePoints.Add(origin + depth * axis + radius * side);
			double drill = definition.Through || definition.FlatBottom ? 0 : radius / Math.Tan(definition.TipAngle * Math.PI / 360);
			profilePoints.Add(origin + (depth + drill) * axis);
			var curves = new List<RalveLin.GeoObject.ICurve>();
			for (int index = 0; index < profilePoints.Count; index++) {
				var start = profilePoints[index];
				// The modulo closes the profile back along the axis. Zero-length segments are
				// dropped, e.g. CounterBore with EntryDiameter equal to Diameter, where slope is 0
				// and a point repeats.
				var end = profilePoints[(index + 1) % profilePoints.Count];
				if (start.Distance(end) <= margin * 1e-6) {
					continue;
				}
				var line = RalveLin.GeoObject.Line.Construct();
				line.SetTwoPoints(start, end);
				curves.Add(line);
			}
			var path = RalveLin.GeoObject.Path.Construct();
			path.Set(curves.ToArray());
			if (RalveLin.GeoObject.Make3D.Rotate(path, new Axis(origin, axis), SweepAngle.Deg(360), SweepAngle.Deg(0), null) is not RalveLin.GeoObject.Solid solid) {
				throw new InvalidOperationException("穴工具の形状を作成できませんでした。");
			}
			// The revolved tip cone is swapped for two half-cone faces on a new ConicalSurface
			// aligned with the shoulder circle's start point. Each half spans π in u and the slant
			// length in v, and the faces are then sewn back into one solid.
			if (drill > 0) {
				var apex = origin + (depth + drill) * axis;
				var surfaces = solid.Shells.SelectMany(s => s.Faces).Where(f => !(f.Surface is RalveLin.GeoObject.ConicalSurface cone
						&& (cone.Location.Distance(apex) <= margin && Math.Abs(cone.OpeningAngle.Radian - definition.TipAngle * Math.PI / 180) <= 1e-8))).Select(f => (RalveLin.GeoObject.Face)f.Clone()).ToList();
				var shoulder = origin + depth * axis;
				var circle = surfaces.SelectMany(f => f.AllEdges).Select(e => e.Curve3D).OfType<RalveLin.GeoObject.Ellipse>().First(e => e.Center.Distance(shoulder) < margin);
				var tangent = (circle.StartPoint - shoulder).Normalized;
				var tapered = new RalveLin.GeoObject.ConicalSurface(apex, tangent, -axis ^ tangent, -axis, definition.TipAngle * Math.PI / 360, 0);
				double vLength = Math.Sqrt(radius * radius + drill * drill);
				surfaces.Add(RalveLin.GeoObject.Face.MakeFace(tapered, new BoundingRect(0, 0, Math.PI, vLength)));
				surfaces.Add(RalveLin.GeoObject.Face.MakeFace(tapered.Clone(), new BoundingRect(Math.PI, 0, 2 * Math.PI, vLength)));
				foreach (var face in surfaces) {
					// The value is discarded; only reading it on every face before sewing matters
					// here.
					_ = face.Vertices;
				}
				var shells = RalveLin.GeoObject.Make3D.SewFaces(surfaces.ToArray(), Math.Max(1e-7, size * 1e-9), true);
				// Anything other than exactly one sewn shell means the tip did not join the rest
				// of the tool.
				if (shells.Length != 1) {
					throw new InvalidOperationException("ドリル先端を接続できませんでした。");
				}
				solid = RalveLin.GeoObject.Solid.MakeSolid(shells[0]);
			}
			return solid;
		}
	}

	sealed class HoleGroup {
		public string Id { get; set; }
		public HoleDefinition Definition { get; set; }
		public HoleLocation[] Locations { get; set; }
	}
	sealed class HoleHistory {
		/// <summary>
		/// The "N" format gives 32 hex digits without hyphens, and a new id for each new history.
		/// </summary>
		public string BodyId { get; set; } = Guid.NewGuid().ToString("N");
		public List<HoleGroup> Groups { get; set; } = new();
	}
	public sealed class HoleEditSelection {
		internal RalveLin.GeoObject.Solid[] Solids { get; }
		internal HoleGroup[] Groups { get; }
		/// <summary>
		/// Uses the first group only and throws if Groups is empty.
		/// </summary>
		internal string GroupId => Groups[0].Id;
		public int Count => Groups.Sum(g => g.Locations.Length);
		internal HoleEditSelection(RalveLin.GeoObject.Solid[] solids, HoleGroup[] groups) {
			Solids = solids;
			Groups = groups;
		}
	}
}
