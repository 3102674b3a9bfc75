/*
 * Keeps a solid's hole-feature edit history in its UserData and turns it back into hole groups,
 * geometry and face sets. Store writes the history, its last group, a baseline string and a
 * geometry snapshot. Transform folds later rigid moves into one stored matrix, and Read and
 * ReadGeometry apply that matrix so that locations and geometry match the solid's current
 * placement. Faces and OnBoundary map hole locations to faces by geometry alone; Pick,
 * ExpandFeatureFaces and TryPlaceFeature build on them. SameFaces and its helpers compare solids
 * face by face within a tolerance.
 */
using System;
using System.Buffers;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.IO.MemoryMappedFiles;
using System.Linq;
using System.Text.Json;
using RalveLin.GeoObject;

namespace RalveLin
{
	public static class HoleEditing
	{
		internal const string HistoryKey = "CyneVia.Hole.History.v1";
		internal const string ResultKey = "CyneVia.Hole.Result.v1";
		internal const string EditKey = "CyneVia.HoleWorker.EditGroup";
		internal const string TransformKey = "CyneVia.Hole.Transform.v1";
		/// <summary>
		/// Every key the class owns. Store, CopyMetadata, RestoreMetadata, ReadGeometry and
		/// GeometrySnapshot clear or copy exactly this list, so a new key must be added here or it
		/// survives those steps.
		/// </summary>
		internal static readonly string[] MetadataKeys =
		[
			"CyneVia.Hole.Definition.v1",
			"CyneVia.Hole.Locations.v1",
			"CyneVia.Hole.Base.v1",
			"CyneVia.Hole.Id.v1",
			HistoryKey,
			ResultKey,
			TransformKey
		];

		/// <summary>
		/// Only solids holding a history or locations record moves. If the stored matrix cannot be
		/// read, the method returns without changing it.
		/// </summary>
		internal static void Transform(GeoObject.Solid solid, ModOp modification)
		{
			if (!solid.UserData.ContainsData(HistoryKey) &&
				!solid.UserData.ContainsData("CyneVia.Hole.Locations.v1"))
				return;
			if (!TryGetTransform(solid, out ModOp current)) return;
			// The new modification is applied after the accumulated one, so the stored value
			// always maps the saved coordinates to the present placement.
			ModOp aggregate = modification * current;
			double[,] matrix = aggregate.Matrix;
			double[] values = new double[12];
			// The top three rows of the 4x4 matrix are stored row-major, so a pure translation
			// (tx, ty, tz) lands in values[3], values[7] and values[11].
			for (int r = 0; r < 3; r++)
				for (int c = 0; c < 4; c++) values[4 * r + c] = matrix[r, c];
			solid.SetUserDataValue(TransformKey, values);
		}

		/// <summary>
		/// A missing key means identity and success. A value of the wrong type, a length other than
		/// 12 or any non-finite entry returns false, which Read treats as unreadable history and
		/// ReadGeometry turns into an exception.
		/// </summary>
		private static bool TryGetTransform(GeoObject.Solid solid, out ModOp transform)
		{
			transform = ModOp.Identity;
			if (!solid.UserData.ContainsData(TransformKey)) return true;
			if (solid.UserData.GetData(TransformKey) is not double[] values ||
				values.Length != 12 || values.Any(v => !double.IsFinite(v)))
				return false;
			transform = new ModOp(
				values[0], values[1], values[2], values[3],
				values[4], values[5], values[6], values[7],
				values[8], values[9], values[10], values[11]);
			return true;
		}
		/// <summary>
		/// Checks that the axes map to unit vectors that are pairwise orthogonal within 1e-9.
		/// Translation is ignored and reflections pass; a uniform scale of 2 fails because x*x is
		/// 4.
		/// </summary>
		private static bool IsRigid(ModOp transform)
		{
			GeoVector x = transform * GeoVector.XAxis;
			GeoVector y = transform * GeoVector.YAxis;
			GeoVector z = transform * GeoVector.ZAxis;
			return Math.Abs(x * x - 1) < 1e-9 && Math.Abs(y * y - 1) < 1e-9 && Math.Abs(z * z - 1) < 1e-9 &&
				Math.Abs(x * y) < 1e-9 && Math.Abs(y * z) < 1e-9 && Math.Abs(z * x) < 1e-9;
		}
		/// <summary>
		/// False when the solid is null or its stored matrix is unreadable.
		/// </summary>
		internal static bool HasReflectedPlacement(Solid solid)
			=> solid is not null && TryGetTransform(solid, out ModOp transform) && transform.Determinant < 0;
		/// <summary>
		/// Keys missing on the source are removed from the target so stale values cannot remain.
		/// Arrays are cloned so the two solids never share one transform array.
		/// </summary>
		internal static void CopyMetadata(GeoObject.Solid target, GeoObject.Solid source)
		{
			foreach (string key in MetadataKeys)
			{
				if (source.UserData.ContainsData(key))
				{
					object value = source.UserData.GetData(key);
					target.UserData[key] = value is double[] array ? array.Clone() : value;
				}
				else target.UserData.Remove(key);
			}
		}

		/// <summary>
		/// Pairs with RestoreMetadata to save and put back the hole keys; arrays are cloned on both
		/// sides.
		/// </summary>
		internal static Dictionary<string, object> SnapshotMetadata(GeoObject.Solid solid)
			=> MetadataKeys.Where(solid.UserData.ContainsData)
				.ToDictionary(key => key, key =>
				{
					object value = solid.UserData.GetData(key);
					return value is double[] array ? (object)array.Clone() : value;
				});

		internal static void RestoreMetadata(GeoObject.Solid solid, Dictionary<string, object> values)
		{
			foreach (string key in MetadataKeys)
				if (values.TryGetValue(key, out object value))
					solid.UserData[key] = value is double[] array ? array.Clone() : value;
				else solid.UserData.Remove(key);
		}

		/// <summary>
		/// Every key, TransformKey included, is cleared first, so the stored snapshot and locations
		/// count as identity-placed. History must hold at least one group, or Last throws.
		/// </summary>
		internal static void Store(GeoObject.Solid solid, HoleHistory history, string baseline)
		{
			foreach (string key in MetadataKeys) solid.UserData.Remove(key);
			string geometry = GeometrySnapshot(solid);
			HoleGroup last = history.Groups.Last();
			// The last group is also written under the single-group keys, which Read uses when no
			// history entry exists.
			solid.UserData["CyneVia.Hole.Definition.v1"] = last.Definition.ToJson();
			solid.UserData["CyneVia.Hole.Locations.v1"] = JsonSerializer.Serialize(last.Locations);
			solid.UserData["CyneVia.Hole.Base.v1"] = baseline;
			solid.UserData["CyneVia.Hole.Id.v1"] = last.Id;
			solid.UserData[HistoryKey] = JsonSerializer.Serialize(history);
			solid.UserData[ResultKey] = geometry;
		}

		/// <summary>
		/// Grows a face selection to whole holes: if any face of one location's hole is selected,
		/// all faces of that hole are added. Without readable history the input set is returned as
		/// is.
		/// </summary>
		internal static HashSet<Face> ExpandFeatureFaces(Solid source, HashSet<Face> selected)
		{
			HoleHistory history = source is null ? null : Read(source);
			if (history == null) return selected;
			HashSet<Face> result = new(selected);
			foreach (HoleGroup group in history.Groups)
			{
				foreach (HoleLocation location in group.Locations)
				{
					// A one-location group limits Faces to the faces of this single hole.
					Face[] faces = Faces(source, new HoleGroup
					{
						Definition = group.Definition,
						Locations = [location]
					});
					if (faces.Any(selected.Contains)) result.UnionWith(faces);
				}
			}
			return result;
		}

		/// <summary>
		/// Moves or copies selected holes by a rigid placement and rebuilds the solid. The
		/// selection must consist exactly of complete holes: a partly selected hole, or a face that
		/// belongs to no hole, returns false with result null.
		/// </summary>
		internal static bool TryPlaceFeature(
			Solid source, IEnumerable<Face> featureFaces, ModOp placement, bool copy, out Solid result)
		{
			result = null;
			if (source is null || source.Shells.Length != 1 || featureFaces is null || !IsRigid(placement)) return false;
			HoleHistory history = Read(source);
			if (history is null || source.UserData.GetData("CyneVia.Hole.Base.v1") is not string baseline)
				return false;
			HashSet<Face> selected = [.. featureFaces];
			HashSet<Face> matched = [];
			Dictionary<HoleGroup, List<HoleLocation>> transformed = [];
			foreach (HoleGroup group in history.Groups)
			{
				foreach (HoleLocation location in group.Locations)
				{
					Face[] faces = Faces(source, new HoleGroup
					{
						Definition = group.Definition,
						Locations = [location]
					});
					if (!faces.Any(selected.Contains)) continue;
					if (faces.Length == 0 || !faces.All(selected.Contains)) return false;
					matched.UnionWith(faces);
					if (!transformed.TryGetValue(group, out List<HoleLocation> values))
						transformed[group] = values = [];
					values.Add(location);
				}
			}
			// Rejects a selection with stray faces that matched no hole.
			if (matched.Count == 0 || !matched.SetEquals(selected)) return false;
			// A stored transform means the baseline text is still in saved coordinates. Reading it
			// through ReadGeometry and snapshotting it again puts it in the same frame as the
			// history that Read has already transformed.
			if (source.UserData.ContainsData(TransformKey))
				baseline = GeometrySnapshot(ReadGeometry(source, baseline));
			if (!HoleWorkerProcess.HistoryMatches(source, history, baseline)) return false;
			var additions = new List<HoleGroup>();
			foreach (var pair in transformed)
			{
				HoleGroup group = pair.Key;
				HoleLocation[] moved = pair.Value
					.Select(p => HoleLocation.Create(placement * p.Position, placement * p.Axis,
						p.Target, placement * p.Reference)).ToArray();
				// A JSON round-trip gives an independent definition, so flipping the thread hand
				// for a copy does not alter the original group.
				HoleDefinition definition = HoleDefinition.FromJson(group.Definition.ToJson());
				if (definition.Thread is not null && placement.Determinant < 0)
					definition.Thread.LeftHand = !definition.Thread.LeftHand;
				// Moving every location of a group rewrites that group in place and keeps its Id.
				// Otherwise the moved or copied locations form a new group with a fresh Id, and on
				// a move they are taken out of the old group.
				if (!copy && pair.Value.Count == group.Locations.Length)
				{
					group.Locations = moved;
					group.Definition = definition;
				}
				else
				{
					if (!copy)
						group.Locations = [.. group.Locations.Except(pair.Value)];
					additions.Add(new HoleGroup
					{
						Id = Guid.NewGuid().ToString("N"),
						Definition = definition,
						Locations = moved
					});
				}
			}
			// New groups are appended at the end, so they come last on replay and the last of them
			// fills the single-group keys in Store.
			history.Groups.AddRange(additions);
			result = HoleWorkerProcess.Replay(baseline, history);
			result.CopyAttributes(source);
			// The replayed result is stored with the current-frame baseline and no TransformKey,
			// so it starts with an identity placement.
			Store(result, history, baseline);
			return true;
		}

		/// <summary>
		/// Deserializes a stored snapshot, strips its hole keys and moves it by the owner's stored
		/// transform. Throws when that transform is unreadable or not rigid, or when the text is
		/// not a solid.
		/// </summary>
		internal static GeoObject.Solid ReadGeometry(GeoObject.Solid owner, string json)
		{
			if (!TryGetTransform(owner, out ModOp transform) || !IsRigid(transform))
				throw new InvalidOperationException("穴の編集情報の座標変換を読み込めません。");
			GeoObject.Solid result = JsonSerialize.FromString(json) as GeoObject.Solid
				?? throw new InvalidOperationException("穴の編集用形状を読み込めません。");
			foreach (string key in MetadataKeys) result.UserData.Remove(key);
			if (!transform.IsIdentity(0d)) result.Modify(transform);
			return result;
		}

		/// <summary>
		/// Returns null for any malformed history instead of throwing for JSON, argument or
		/// arithmetic errors. Without a history entry, one group is built from the Id, Definition
		/// and Locations keys, with BodyId equal to that Id.
		/// </summary>
		internal static HoleHistory Read(GeoObject.Solid solid)
		{
			try
			{
				HoleHistory history;
				if (solid.UserData.GetData(HistoryKey) is string json)
					history = JsonSerializer.Deserialize<HoleHistory>(json);
				else
				{
					if (solid.UserData.GetData("CyneVia.Hole.Id.v1") is not string id) return null;
					if (solid.UserData.GetData("CyneVia.Hole.Definition.v1") is not string definition) return null;
					if (solid.UserData.GetData("CyneVia.Hole.Locations.v1") is not string locations) return null;
					history = new HoleHistory
					{
						BodyId = id,
						Groups = [new HoleGroup { Id = id, Definition = HoleDefinition.FromJson(definition),
							Locations = JsonSerializer.Deserialize<HoleLocation[]>(locations) }]
					};
				}
				// Each group needs a non-empty Id, a definition and at least one location.
				if (history?.Groups is null || history.Groups.Count == 0 || history.Groups.Any(g =>
					g is null || string.IsNullOrEmpty(g.Id) || g.Definition is null || g.Locations is null || g.Locations.Length == 0))
					return null;
				foreach (HoleGroup group in history.Groups)
				{
					group.Definition.Validate();
					foreach (HoleLocation location in group.Locations)
					{
						// Point and direction must each be three finite numbers, and the axis must
						// not be zero.
						if (location is null || location.Point?.Length != 3 || location.Direction?.Length != 3 ||
							location.Point.Concat(location.Direction).Any(v => !double.IsFinite(v)))
							return null;
						GeoVector axis = location.Axis;
						if (axis.IsNullVector()) return null;
						if (location.ReferenceDirection is null) continue;
						if (location.ReferenceDirection.Length != 3 ||
							location.ReferenceDirection.Any(v => !double.IsFinite(v)))
							return null;
						// An optional reference direction must be finite, non-zero and
						// perpendicular to the axis, with a dot product of at most 1e-6.
						axis = location.Reference;
						if (!axis.IsNullVector() && Math.Abs(location.Reference * location.Axis) <= 1e-6)
							continue;
						return null;
					}
				}
				// Mapping happens only after every check passes, so a rejected history is never
				// partly transformed.
				if (!TryGetTransform(solid, out ModOp transform) || !IsRigid(transform)) return null;
				foreach (HoleGroup group in history.Groups)
				{
					// The axis is normalized again after mapping. A mirroring transform flips the
					// thread hand, as in TryPlaceFeature.
					group.Locations = [.. group.Locations.Select(p =>
					    HoleLocation.Create(transform * p.Position,
					    (transform * p.Axis).Normalized, p.Target, transform * p.Reference))];
					if (group.Definition.Thread is not null && transform.Determinant < 0)
						group.Definition.Thread.LeftHand = !group.Definition.Thread.LeftHand;
				}
				return history;
			}
			catch (Exception ex) when (
				ex is System.Text.Json.JsonException or ArgumentException or ArithmeticException)
			{
				return null;
			}
		}

		/// <summary>
		/// Gives HoleThickness.TryAdapt the solid, its stored result geometry and the history. The
		/// history is returned whether that call succeeds or throws.
		/// </summary>
		internal static HoleHistory ReadForEdit(GeoObject.Solid solid)
		{
			HoleHistory history = Read(solid);
			if (history is null || solid.UserData.GetData(ResultKey) is not string resultJson)
				return history;
			try
			{
				HoleThickness.TryAdapt(
					solid, ReadGeometry(solid, resultJson), history, out _);
			}
			catch (Exception) { }
			return history;
		}

		/// <summary>
		/// Finds the nearest visible face under the cursor, picks the hole group it belongs to, and
		/// gathers the same group on other solids.
		/// </summary>
		public static HoleEditSelection Pick(IView view, System.Drawing.Point screen)
		{
			if (view?.Model is null) return null;
			Axis beam = view.Projection.PointBeam(screen);
			double best = double.MaxValue; Face hitFace = null; GeoPoint hitPoint = GeoPoint.Origin;
			foreach (Face face in view.PickObjects(screen, PickMode.onlyFaces).OfType<Face>())
			{
				if (face.Owner is not Shell { Owner: Solid solid } || !Visible(solid, view) ||
					!face.IsVisible || face.Layer is { Locked: true }) continue;
				if (face.Layer != null && view.ProjectedModel is { } model &&
					!model.IsLayerVisible(face.Layer)) continue;
				foreach (GeoPoint2D topologyPoint in face.Surface.GetLineIntersection(beam.Location, beam.Direction))
				{
					GeoPoint2D point = topologyPoint;
					if (!face.Contains(ref point, true)) continue;
					GeoPoint geometry = face.Surface.PointAt(point);
					// Distance along the normalized beam; hits behind the beam origin are negative
					// and skipped.
					double distance = (geometry - beam.Location) * beam.Direction.Normalized;
					if (distance >= 0 && distance < best) { best = distance; hitFace = face; hitPoint = geometry; }
				}
			}
			if (hitFace is null || hitFace.Owner is not Shell { Owner: Solid owner }) return null;
			HoleHistory ownerHistory = ReadForEdit(owner);
			if (ownerHistory is null) return null;
			// LastOrDefault lets later groups win when several hole groups pass through the hit
			// point.
			HoleGroup group = ownerHistory.Groups.LastOrDefault(g =>
				g.Locations.Any(p => OnBoundary(hitFace, hitPoint, g.Definition, p)));
			if (group is null) return null;
			var owners = new List<GeoObject.Solid> { owner };
			var groups = new List<HoleGroup> { group };
			var matches = new List<(GeoObject.Solid Owner, HoleHistory History, HoleGroup Group)>();
			foreach (GeoObject.Solid other in view.Model.OfType<GeoObject.Solid>())
			{
				if (other == owner || !Visible(other, view)) continue;
				HoleHistory history = ReadForEdit(other);
				HoleGroup otherGroup = history?.Groups.FirstOrDefault(g => g.Id == group.Id);
				// A solid sharing the owner's BodyId is not added.
				if (otherGroup is not null && history.BodyId != ownerHistory.BodyId)
					matches.Add((other, history, otherGroup));
			}
			// A body carried by more than one other solid is left out, because the match would be
			// ambiguous.
			foreach (IGrouping<string, (GeoObject.Solid Owner, HoleHistory History, HoleGroup Group)> instance
				in matches.GroupBy(p => p.History.BodyId).Where(g => g.Count() == 1))
			{
				owners.Add(instance.Single().Owner);
				groups.Add(instance.Single().Group);
			}
			return new HoleEditSelection(owners.ToArray(), groups.ToArray());
		}

		/// <summary>
		/// The solid must sit directly in the view's model, be visible and unlocked, and have its
		/// layer shown in the projected model when one exists.
		/// </summary>
		private static bool Visible(GeoObject.Solid solid, IView view)
			=> solid is not null && ReferenceEquals(solid.Owner, view.Model) &&
				solid.IsVisible && solid.Layer is not { Locked: true } &&
				(solid.Layer == null || view.ProjectedModel is not { } model ||
				 model.IsLayerVisible(solid.Layer));

		/// <summary>
		/// Tests one inner point of each face against every location, so a face counts as a hole
		/// face when that single point lies on the hole's boundary.
		/// </summary>
		internal static Face[] Faces(GeoObject.Solid solid, HoleGroup group)
			=> [.. solid.Shells.SelectMany(s => s.Faces).Where(face =>
			{
				GeoPoint point = face.Surface.PointAt(face.Area.GetSomeInnerPoint());
				return group.Locations.Any(p => OnBoundary(face, point, group.Definition, p));
			})];

		/// <summary>
		/// Splits the point into axial depth along the hole axis and radius r from it, then checks
		/// the face type against the hole profile. The entry code selects the profile: 1 is a
		/// stepped entry of EntryDiameter to EntryDepth, and 2 is a conical entry with EntryAngle.
		/// </summary>
		private static bool OnBoundary(Face face, GeoPoint point, HoleDefinition d, HoleLocation location)
		{
			GeoVector axis = location.Axis;
			GeoVector v = point - location.Position;
			double axial = v * axis;
			GeoVector radial = v - axial * axis;
			double r = radial.Length, major = d.Diameter / 2, minor = d.EntryDiameter / 2;
			// Tolerance grows with size; for diameters of 10 or less it stays at 1e-6.
			double tol = Math.Max(1e-6, Math.Max(d.Diameter, d.EntryDiameter) * 1e-7);
			GeoVector outward = face.Surface.GetNormal(
				face.Surface.PositionOf(point));
			if (!face.OrientedOutward) outward = -outward;
			if (outward.IsNullVector()) return false;
			outward = outward.Normalized;
			double direction = outward * axis;
			// Points may lie up to the larger entry radius above the start plane.
			double end = -Math.Max(major, d.Entry == 0 ? major : minor);
			// A blind hole ends at the drill tip, Depth + major/tan(TipAngle/2); with diameter 10
			// and a tip angle of 118° this adds about 3.0.
			if (axial < end - tol || (!d.Through && axial > d.Depth +
				major / Math.Tan(d.TipAngle * Math.PI / 360) + tol)) return false;
			// Axial depth where the main bore starts. For a conical entry with minor 10, major 5
			// and angle 90°, (10-5)/tan 45° = -5.
			double entry = d.Entry == 1 ? d.EntryDepth :
				d.Entry == 2 ? (minor - major) / Math.Tan(d.EntryAngle * Math.PI / 360) : end;
			// Inner bore walls have outward normals pointing at the axis.
			if (face.Surface is ICylinder && outward * radial < -r * .99)
				return Math.Abs(r - major) < tol && axial >= entry - tol &&
					(d.Through || axial <= d.Depth + tol) ||
					(d.Entry == 1 && Math.Abs(r - minor) < tol && axial <= d.EntryDepth + tol);
			// Planar faces facing back along the axis: the step floor or a flat bottom.
			if (face.Surface is PlaneSurface && direction < -.999999)
				return (d.Entry == 1 && Math.Abs(axial - d.EntryDepth) < tol &&
					r >= major - tol && r <= minor + tol) ||
					(!d.Through && d.FlatBottom && Math.Abs(axial - d.Depth) < tol &&
					 r <= major + tol);
			// Cone faces are either the conical entry, whose radius shrinks from minor with depth,
			// or the drill tip below Depth.
			return face.Surface is ConicalSurface && outward * radial < 0 && direction < 0 &&
				((d.Entry == 2 && axial >= -tol && axial <= entry + tol &&
					Math.Abs(r - (minor - axial * Math.Tan(d.EntryAngle * Math.PI / 360))) < tol) ||
				 (!d.Through && !d.FlatBottom && axial >= d.Depth - tol &&
					Math.Abs(r - (major - (axial - d.Depth) * Math.Tan(d.TipAngle * Math.PI / 360))) < tol));
		}

		/// <summary>
		/// Serializes a clone with no hole keys and no remembered faces; the given solid is not
		/// changed.
		/// </summary>
		internal static string GeometrySnapshot(GeoObject.Solid solid)
		{
			GeoObject.Solid clone = (GeoObject.Solid)solid.Clone();
			foreach (string key in MetadataKeys) clone.UserData.Remove(key);
			foreach (Shell shell in clone.Shells) shell.ForgetRememberedFaces();
			return JsonSerialize.ToString(clone);
		}

		/// <summary>
		/// False when saved is null; otherwise shell counts must agree and the faces must pair up.
		/// </summary>
		internal static bool Unchanged(GeoObject.Solid current, GeoObject.Solid saved)
			=> saved != null && current.Shells.Length == saved.Shells.Length &&
				SameFaces(current.Shells.SelectMany(s => s.Faces), saved.Shells.SelectMany(s => s.Faces));

		/// <summary>
		/// Greedy one-to-one pairing: each saved face can match only one current face, so
		/// duplicated faces must appear equally often on both sides.
		/// </summary>
		internal static bool SameFaces(IEnumerable<Face> current, IEnumerable<Face> saved)
		{
			var unmatched = saved.ToList(); var faces = current.ToArray();
			if (faces.Length != unmatched.Count) return false;
			foreach (Face face in faces)
			{
				int index = unmatched.FindIndex(other => SameFace(face, other, 1e-7));
				if (index < 0) return false;
				unmatched.RemoveAt(index);
			}
			return true;
		}

		/// <summary>
		/// Faces match when hole and edge counts agree, the surfaces coincide, the outward normals
		/// at an inner point of a agree within 0.999999, and the outline and each hole loop pair
		/// up.
		/// </summary>
		internal static bool SameFace(Face a, Face b, double tolerance)
		{
			if (a.HoleCount != b.HoleCount || a.AllEdges.Length != b.AllEdges.Length ||
				!a.Surface.SameGeometry(a.Domain, b.Surface, b.Domain, tolerance, out ModOp2D _)) return false;
			GeoPoint2D point = a.Area.GetSomeInnerPoint();
			GeoPoint position = a.Surface.PointAt(point);
			GeoVector an = a.Surface.GetNormal(point);
			GeoVector bn = b.Surface.GetNormal(b.Surface.PositionOf(position));
			if (!a.OrientedOutward) an = -an;
			if (!b.OrientedOutward) bn = -bn;
			if (an.IsNullVector() || bn.IsNullVector() ||
				an.Normalized * bn.Normalized < .999999) return false;
			if (!SameLoop(a.OutlineEdges, b.OutlineEdges, tolerance)) return false;
			var holes = Enumerable.Range(0, b.HoleCount)
				.Select(b.GetHoleEdgesReference).ToList();
			for (int i = 0; i < a.HoleCount; i++)
			{
				int index = holes.FindIndex(loop => SameLoop(a.GetHoleEdgesReference(i), loop, tolerance));
				if (index < 0) return false;
				holes.RemoveAt(index);
			}
			return true;
		}

		/// <summary>
		/// Edges are paired without regard to order. Edges without a 3D curve are compared by the
		/// position of their first vertex.
		/// </summary>
		private static bool SameLoop(Edge[] a, Edge[] b, double tolerance)
		{
			if (a.Length != b.Length) return false;
			var remaining = b.ToList();
			foreach (Edge edge in a)
			{
				int index = remaining.FindIndex(other => edge.Curve3D is not null
						? other.Curve3D is not null && Math.Abs(edge.Curve3D.Length - other.Curve3D.Length) < tolerance &&
							SameBoundaryCurve(edge.Curve3D, other.Curve3D, tolerance)
						: other.Curve3D is null && edge.Vertex1.Position.Distance(other.Vertex1.Position) < tolerance);
				if (index < 0) return false;
				remaining.RemoveAt(index);
			}
			return true;
		}
		/// <summary>
		/// When general comparison fails, two surface curves still match if their serialized text
		/// is identical.
		/// </summary>
		private static bool SameBoundaryCurve(ICurve a, ICurve b, double tolerance)
			=> Curves.SameGeometry(a, b, tolerance, out _) ||
				(a is SurfaceCurve && b is SurfaceCurve &&
				 JsonSerialize.ToString(a) == JsonSerialize.ToString(b));
	}
}
