/*
 * Matches the hole faces in a saved result against a current solid and, where holes have only slid
 * along their axes, rewrites the hole history to fit. TryAdapt walks every group one location at a
 * time. Locations whose faces are unchanged are kept as they are. Otherwise TryAdaptOne finds the
 * same faces in the current solid, measures their circular openings with Openings, and derives the
 * new position and depths. Groups are written back only after every location of every group has
 * adapted, so a false result leaves the groups as they were.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin {
  internal static class HoleThickness {
    /// <summary>
    /// Shared length tolerance for matching faces, ring positions, radii, edge distances and depth
    /// agreement.
    /// </summary>
    private const double Tolerance = 1e-7;

    internal static bool TryAdapt(
        GeoObject.Solid current, GeoObject.Solid saved,
        HoleHistory history, out HashSet<GeoObject.Face> holeFaces) {
      // Collects the hole faces of all locations; a face claimed by two locations fails the whole
      // adaptation.
      holeFaces = new HashSet<GeoObject.Face>();
      List<(HoleGroup Group, HoleDefinition Definition, HoleLocation[] Locations)>
          adapted = new List<(HoleGroup, HoleDefinition, HoleLocation[])>();
      foreach (HoleGroup group in history.Groups) {
        HoleDefinition definition = null;
        List<HoleLocation> locations = new List<HoleLocation>();
        foreach (HoleLocation location in group.Locations) {
          HoleGroup one = new HoleGroup {
            Definition = group.Definition,
            Locations = [location]
          };
          // Each location is checked through a single-location group, so the faces found belong to
          // that location only. A location with no faces in the saved result cannot be adapted.
          GeoObject.Face[] expected = HoleEditing.Faces(saved, one);
          GeoObject.Face[] actual = HoleEditing.Faces(current, one);
          if (expected.Length == 0) return false;
          // The JSON round trip gives each location its own definition, so depth changes made by
          // TryAdaptOne reach the group only at the final write-back.
          HoleDefinition local = HoleDefinition.FromJson(
              group.Definition.ToJson());
          HoleLocation point = location;
          if (!HoleEditing.SameFaces(actual, expected) &&
              !TryAdaptOne(current, expected, local, location, out actual, out point))
            return false;
          if (actual.Any(holeFaces.Contains)) return false;
          holeFaces.UnionWith(actual);
          // The direction of a curved wall has an arbitrary seam. Prefer a
          // cut-local line endpoint so replay is stable after edits.
          point = WithSeamDirection(actual, point, local.Diameter / 2);
          // All locations of a group share one definition, so their adapted Depth and EntryDepth
          // must agree within Tolerance; the last accepted copy becomes the group's definition.
          if (definition != null && (Math.Abs(definition.Depth - local.Depth) >
                Tolerance || Math.Abs(definition.EntryDepth -
                local.EntryDepth) > Tolerance)) return false;
          definition = local;
          locations.Add(point);
        }
        adapted.Add((group, definition, locations.ToArray()));
      }
      // Reached only after every group succeeded, so an earlier false leaves history untouched.
      foreach ((HoleGroup group, HoleDefinition definition, HoleLocation[] locations) in adapted) {
        group.Definition = definition;
        group.Locations = locations;
      }
      return true;
    }

    /// <summary>
    /// Looks for a straight edge of a cylindrical face that runs parallel to the axis (|cosine| at
    /// least 0.999999) and lies one radius from it. The radial direction to that edge becomes the
    /// reference; without such an edge the location is returned as given.
    /// </summary>
    private static HoleLocation WithSeamDirection(
        GeoObject.Face[] faces, HoleLocation point, double radius) {
      foreach (Edge edge in faces.Where(f => f.Surface is
          GeoObject.CylindricalSurface).SelectMany(f => f.AllEdges)) {
        GeoObject.Line line = edge.Curve3D as GeoObject.Line;
        if (line == null || line.StartDirection.IsNullVector() ||
            Math.Abs(line.StartDirection.Normalized * point.Axis) < 0.999999)
          continue;
        GeoVector radial = line.StartPoint - point.Position;
        // Drops the axial part, leaving only the perpendicular offset from the axis to the edge's
        // start point.
        radial -= radial * point.Axis * point.Axis;
        if (Math.Abs(radial.Length - radius) < Tolerance)
          return HoleLocation.Create(point.Position, point.Axis,
              point.Target, radial.Normalized);
      }
      return point;
    }

    /// <summary>
    /// Succeeds only when each saved face has a same-geometry counterpart in the current solid and
    /// the openings moved rigidly along the axis. Cylinders are matched with orientation, so a bore
    /// is not taken for a boss of equal radius.
    /// </summary>
    private static bool TryAdaptOne(
        GeoObject.Solid current, GeoObject.Face[] expected,
        HoleDefinition definition, HoleLocation location,
        out GeoObject.Face[] actual, out HoleLocation point) {
      point = location;
      actual = current.Shells.SelectMany(s => s.Faces)
          .Where(face => expected.Any(old => old.Surface is
              GeoObject.CylindricalSurface && face.Surface is
              GeoObject.CylindricalSurface
              ? SameOrientedSurface(old, face)
              : HoleEditing.SameFace(old, face, Tolerance)))
          .ToArray();
      GeoObject.Face[] candidates = actual;
      if (actual.Length != expected.Length ||
          expected.Any(old => !candidates.Any(face => old.Surface is
              GeoObject.CylindricalSurface && face.Surface is
              GeoObject.CylindricalSurface
              ? SameOrientedSurface(old, face)
              : HoleEditing.SameFace(old, face, Tolerance))))
        return false;
      // Both face sets must have the same ring sides with equal radii, and both must have a ring
      // on side -1.
      if (!Openings(expected, location, out Dictionary<int,
              (double Along, double Radius)> heights) ||
          !Openings(actual, location, out Dictionary<int,
              (double Along, double Radius)> currents) ||
          heights.Count != currents.Count || !heights.ContainsKey(-1) ||
          !currents.ContainsKey(-1)) return false;
      foreach (var old in heights) {
        if (!currents.TryGetValue(old.Key, out var now) ||
            Math.Abs(old.Value.Radius - now.Radius) > Tolerance) return false;
      }
      // shift is how far the -1 ring slid along the axis, and the saved ring must sit at the
      // location's position. Example: saved ring at 0 and current ring at 3 give shift 3, and the
      // position moves 3 along the axis.
      double shift = currents[-1].Along - heights[-1].Along;
      if (Math.Abs(heights[-1].Along) > Tolerance) return false;
      if (definition.Entry == HoleEntry.FixedToFace &&
          Math.Abs(shift) > Tolerance) return false;
      point = HoleLocation.Create(location.Position + shift *
          location.Axis, location.Axis, location.Target, location.Reference);
      // A side 1 ring keeps any drill depth beyond it. Example: depth 12 with the saved ring at 10
      // gives drilled 2; current ring at 8 with shift 3 gives 8 - 3 + 2 = 7. Without that ring the
      // depth shrinks by shift.
      if (!definition.Through) {
        if (heights.ContainsKey(1)) {
          double drilled = definition.Depth - heights[1].Along;
          if (drilled < -Tolerance) return false;
          definition.Depth = currents[1].Along - shift + Math.Max(0, drilled);
        } else definition.Depth -= shift;
      }
      if (definition.Entry == HoleEntry.MoveWithMaterial)
        definition.EntryDepth -= shift;
      // An adapted definition that Validate rejects with ArgumentException counts as not
      // adaptable.
      try { definition.Validate(); } catch (ArgumentException) { return false; }
      return true;
    }

    /// <summary>
    /// Equal geometry is not enough: outward normals at an inner point of b and at the matching
    /// point on a must point the same way.
    /// </summary>
    private static bool SameOrientedSurface(GeoObject.Face a, GeoObject.Face b) {
      if (!a.Surface.SameGeometry(a.Domain, b.Surface, b.Domain, Tolerance,
          out ModOp2D _)) return false;
      GeoPoint2D inner = b.Area.GetSomeInnerPoint();
      GeoPoint position = b.Surface.PointAt(inner);
      GeoVector normal = b.Surface.GetNormal(inner);
      GeoVector oldNormal = a.Surface.GetNormal(a.Surface.PositionOf(position));
      if (!a.OrientedOutward) oldNormal = -oldNormal;
      if (!b.OrientedOutward) normal = -normal;
      return !oldNormal.IsNullVector() && !normal.IsNullVector() &&
          oldNormal.Normalized * normal.Normalized > 0.999999;
    }

    /// <summary>
    /// Each boundary edge where the faces meet a neighbouring plane face must be a circle centred
    /// on the axis, in a plane square to it. Rings are filed under -1 or 1 by whether that
    /// neighbour's outward normal opposes or follows the axis. A non-circular or off-axis border, a
    /// non-planar neighbour, or a mismatch within one side returns false.
    /// </summary>
    private static bool Openings(GeoObject.Face[] faces,
        HoleLocation location, out Dictionary<int,
        (double Along, double Radius)> rings) {
      rings = new Dictionary<int, (double Along, double Radius)>();
      HashSet<GeoObject.Face> selections = new HashSet<GeoObject.Face>(faces);
      Dictionary<int, double> lengths = new Dictionary<int, double>();
      foreach (GeoObject.Face face in faces) {
        foreach (Edge edge in face.AllEdges) {
          // Degenerate edges are skipped; so are edges between two selected faces and seams, since
          // they are not openings.
          if (edge.Curve3D == null && edge.Vertex1 == edge.Vertex2) continue;
          GeoObject.Face other = edge.OtherFace(face);
          if (selections.Contains(other) || other == face) continue;
          if (!(other?.Surface is GeoObject.PlaneSurface) ||
              !(edge.Curve3D is GeoObject.Ellipse ellipse) ||
              !ellipse.IsCircle ||
              Geometry.DistPL(ellipse.Center, location.Position,
                  location.Axis) > Tolerance ||
              Math.Abs(ellipse.Plane.Normal.Normalized * location.Axis) <
                  0.999999) return false;
          GeoVector normal = other.Surface.GetNormal(other.Area
              .GetSomeInnerPoint());
          if (!other.OrientedOutward) normal = -normal;
          double side = normal.Normalized * location.Axis;
          if (Math.Abs(side) < 1 - 1e-6) return false;
          int key = side < 0 ? -1 : 1;
          double along = (ellipse.Center - location.Position) *
              location.Axis;
          double radius = ellipse.MajorRadius;
          if (rings.TryGetValue(key, out var old)) {
            if (Math.Abs(old.Along - along) > Tolerance ||
                Math.Abs(old.Radius - radius) > Tolerance) return false;
            // A ring may be split into arcs; their lengths are summed, and the final check demands
            // a full circumference 2πr within 1e-6 per side.
            lengths[key] += ellipse.Length;
          } else {
            rings.Add(key, (along, radius));
            lengths.Add(key, ellipse.Length);
          }
        }
      }
      return rings.All(r => Math.Abs(lengths[r.Key] - 2 * Math.PI * r.Value.Radius) < 1e-6);
    }
  }
}
