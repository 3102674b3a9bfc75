/*
 * Stores sheet-metal definitions as JSON user data on solids, and document-wide rules as JSON user
 * data on the project. Read deserializes a part and checks every structural constraint before
 * returning it: version gates, vector frames, bend parent chains, region counts, form ids and
 * index lists. ToJson picks a version from the features present and then serializes. A rigid
 * placement kept under a separate key lets Positioned and Prepared move the embedded bend frames,
 * form frames and geometry snapshots to the solid's current position, and RecordTransform composes
 * each new transform onto that placement.
 */
using RalveLin.GeoObject;
using MathNet.Numerics.LinearAlgebra.Double;
using MathNet.Numerics.LinearAlgebra;
using MathNet.Numerics;
using System;
using System.Buffers;
using System.Buffers.Binary;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Drawing.Drawing2D;
using System.IO.Compression;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.Serialization.Json;
using System.Security.Cryptography;
using System.Text.Encodings.Web;
using System.Text.Json;

namespace RalveLin.SheetMetal
{
  /// <summary>
  /// Durable definition stored on a solid. A part with bends, forms or a roll
  /// has both a BaseGeometry and a LastGeometry.
  /// </summary>
  public sealed class SheetMetalPart
  {
    /// <summary>User-data key for durable sheet-metal data.</summary>
    public const string Key = "CyneVia.SheetMetal.Part.v1";

    /// <summary>User-data key for the rigid transform of an owned-part proxy.</summary>
    internal const string PlacementKey = "CyneVia.SheetMetal.Placement.v1";

    /// <summary>
    /// Read accepts only versions 1 to 19, and ToJson overwrites this value from the features
    /// present, so setting it by hand before saving has no lasting effect unless no feature branch
    /// matches.
    /// </summary>
    public int Version { get; set; } = 1;
    public SheetMetalRules Rules { get; set; } = new SheetMetalRules();
    public string BaseGeometry { get; set; }
    public string LastGeometry { get; set; }
    /// <summary>
    /// Read accepts only "Flat", "Folded", "Unfolded" or "Partial", and rejects "Flat" once the
    /// part has any bend, form or roll.
    /// </summary>
    public string State { get; set; } = "Flat";
    public List<SheetMetalBend> Bends { get; set; } = new List<SheetMetalBend>();
    public List<string> FlatCuts { get; set; } = new List<string>();
    public List<SheetMetalForm> Forms { get; set; } = new List<SheetMetalForm>();
    /// <summary>
    /// Entries must be distinct indices into Bends, and a non-empty list requires State "Partial",
    /// DevelopedRegions and version 5 or later.
    /// </summary>
    public List<int> UnfoldedBends { get; set; } = new List<int>();
    public List<int> SuppressedBends { get; set; } = new List<int>();
    /// <summary>
    /// Must be -1 or a valid index into Bends.
    /// </summary>
    public int PartialFixedPanel { get; set; } = -1;
    /// <summary>
    /// When present, holds exactly one region per (Bend, Curved) pair: one flat region at Bend -1,
    /// plus a flat and a curved region for each bend. With 2 bends that is 5 entries: (-1,flat),
    /// (0,flat), (0,curved), (1,flat), (1,curved).
    /// </summary>
    public List<SheetMetalRegion> DevelopedRegions { get; set; }

    /// <summary>Optional authored cylindrical-roll dimensions on the base frame.</summary>
    public SheetMetalRollData Roll { get; set; }

    /// <summary>Unrolled planar geometry that remaps flat faces on an owned proxy.</summary>
    public string RollFlatGeometry { get; set; }

    /// <summary>Survivor-created cuts expressed on the unrolled plane.</summary>
    public List<SheetMetalLoftCut> RollCuts { get; set; }

    /// <summary>Whether the selected pose is the flat variant of one hinge.</summary>
    internal bool IsFlatBend(int index)
    {
      // An index that is in neither list, including one out of range, gives false.
      return UnfoldedBends.Contains(index) || SuppressedBends.Contains(index);
    }

    public static SheetMetalPart Read(Solid source)
    {
      // A null solid or a missing or non-string value gives null rather than an error, and a
      // malformed JSON text surfaces as the serializer's own exception.
      string data = source?.UserData.GetData(Key) as string;
      if (data == null) return null;
      SheetMetalPart value = JsonSerializer.Deserialize<SheetMetalPart>(data);
      bool invalid = value == null || value.Version < 1 || value.Version > 19 ||
        value.Rules == null || value.Bends == null || value.FlatCuts == null ||
        value.Forms == null || value.UnfoldedBends == null ||
        value.SuppressedBends == null ||
        (value.State != "Flat" && value.State != "Folded" &&
        value.State != "Unfolded" && value.State != "Partial");
      if (invalid) throw SheetMetalOperations.Error("InvalidData");
      value.Rules.Validate();
      // Unrolled flat geometry needs a roll, version 14 or later and non-blank text.
      if (value.RollFlatGeometry != null && (value.Roll == null || value.Version < 14 ||
        string.IsNullOrWhiteSpace(value.RollFlatGeometry)))
        throw SheetMetalOperations.Error("InvalidData");
      // Roll cuts need version 15, the unrolled flat geometry and a non-blank contour on every
      // cut.
      if (value.RollCuts != null && (value.Version < 15 || value.RollFlatGeometry == null ||
        value.RollCuts.Any(c => c == null || string.IsNullOrWhiteSpace(c.Contour))))
        throw SheetMetalOperations.Error("InvalidData");
      // A roll excludes bends, forms, developed regions and the Partial state, and needs at least
      // the roll's own minimum version.
      if (value.Roll != null)
      {
        value.Roll.Validate();
        if (value.Version < value.Roll.MinimumVersion || value.Bends.Count > 0 ||
          value.Forms.Count > 0 || value.DevelopedRegions != null || value.State == "Partial")
          throw SheetMetalOperations.Error("InvalidData");
      }
      // Any bend, form or roll needs both geometry snapshots so the part can return to its base
      // shape.
      if ((value.Bends.Count > 0 || value.Forms.Count > 0 || value.Roll != null) && (
        string.IsNullOrEmpty(value.BaseGeometry) ||
        string.IsNullOrEmpty(value.LastGeometry) || value.State == "Flat"))
        throw SheetMetalOperations.Error("InvalidData");
      foreach (SheetMetalBend bend in value.Bends)
      {
        if (bend == null) throw SheetMetalOperations.Error("InvalidData");
        // Each packed vector needs exactly 3 finite components. U and N must be unit length and
        // perpendicular to each other and to the axis direction, all within 1e-7. Tapers must stay
        // below 89 in magnitude, Angle in (0, 180], KFactor in [0, 1], LengthReference in 0 to 2,
        // and every relief must have a positive width and depth.
        if (new[] { bend.Start, bend.Along, bend.Outward, bend.Normal }.Any(a =>
          a == null || a.Length != 3 || a.Any(v => !double.IsFinite(v))) ||
          bend.Axis.Length < 1e-8 || Math.Abs(bend.U.Length - 1) > 1e-7 ||
          Math.Abs(bend.N.Length - 1) > 1e-7 || Math.Abs(bend.U * bend.N) > 1e-7 ||
          Math.Abs(bend.Axis.Normalized * bend.U) > 1e-7 ||
          Math.Abs(bend.Axis.Normalized * bend.N) > 1e-7 ||
          new[] { bend.Angle, bend.Length, bend.Radius, bend.Thickness, bend.KFactor,
            bend.TrimStart, bend.TrimEnd, bend.StartTaper, bend.EndTaper, bend.MiterStartInset,
            bend.MiterEndInset, bend.MiterStartSlope, bend.MiterEndSlope }.Any(v => !double.IsFinite(v)) ||
          Math.Abs(bend.StartTaper) >= 89 || Math.Abs(bend.EndTaper) >= 89 ||
          bend.LengthReference < 0 ||
          bend.LengthReference > 2 ||
          bend.Angle <= 0 || bend.Angle > 180 || bend.Length <= 0 ||
          bend.Radius <= 0 || bend.Thickness <= 0 || bend.KFactor < 0 ||
          bend.KFactor > 1 || bend.Reliefs == null ||
          bend.Reliefs.Any(r => r == null || !double.IsFinite(r.Width) ||
          !double.IsFinite(r.Depth) || r.Width <= 0 || r.Depth <= 0))
          throw SheetMetalOperations.Error("InvalidData");
      }
      // Walks each bend's parent chain, seeding the visited set with the bend itself so that a
      // self-parent or loop is rejected. Example: bend 0 has parent 1 and bend 1 has parent 0;
      // from 0 the set holds {0}, 1 is added, then 0 fails to add and Read throws.
      for (int i = 0; i < value.Bends.Count; i++)
      {
        var visited = new HashSet<int> { i };
        int? parent = value.Bends[i].ParentBend;
        while (parent.HasValue)
        {
          if (parent.Value < 0 || parent.Value >= value.Bends.Count || !visited.Add(parent.Value))
            throw SheetMetalOperations.Error("InvalidData");
          parent = value.Bends[parent.Value].ParentBend;
        }
      }
      // Region bends must lie in -1 to Count-1, a curved region needs a real bend, and no geometry
      // entry may be null or empty.
      if (value.DevelopedRegions != null && (value.Version < 3 ||
        value.DevelopedRegions.Any(r => r == null || r.Bend < -1 || r.Bend >= value.Bends.Count ||
        (r.Curved && r.Bend < 0) || r.Geometry == null || r.Geometry.Any(string.IsNullOrEmpty))))
        throw SheetMetalOperations.Error("InvalidData");
      // The count check together with uniqueness of (Bend, Curved) forces every possible pair to
      // appear exactly once.
      if (value.DevelopedRegions != null && (value.DevelopedRegions.Count != 1 + 2 * value.Bends.Count ||
        value.DevelopedRegions.GroupBy(r => (r.Bend, r.Curved)).Any(g => g.Count() != 1)))
        throw SheetMetalOperations.Error("InvalidData");
      foreach (SheetMetalForm form in value.Forms)
      {
        // Panel -1 means the base panel; otherwise it must index a bend.
        if (form == null || string.IsNullOrWhiteSpace(form.Id) || form.Panel < -1 || form.Panel >= value.Bends.Count)
          throw SheetMetalOperations.Error("InvalidData");
        form.Validate(value.Rules.Thickness, true);
        // Newer form kinds are gated by the version that introduced them, matching the ordering
        // used by ToJson.
        if (form.Kind == SheetMetalFormKind.Louver && value.Version < 17)
          throw SheetMetalOperations.Error("InvalidData");
        if ((form.Kind == SheetMetalFormKind.FormedTab ||
          form.Kind == SheetMetalFormKind.EmbossedText) && value.Version < 18)
          throw SheetMetalOperations.Error("InvalidData");
        if (form.Kind == SheetMetalFormKind.Bridge && value.Version < 19)
          throw SheetMetalOperations.Error("InvalidData");
      }
      // Form ids must be unique, compared with ordinary case-sensitive string equality.
      if (value.Forms.Select(f => f.Id).Distinct().Count() != value.Forms.Count)
        throw SheetMetalOperations.Error("InvalidData");
      // Suppressed bends need distinct valid indices, and a non-empty list needs version 8 and
      // developed regions.
      if (value.SuppressedBends.Any(i => i < 0 || i >= value.Bends.Count) ||
        value.SuppressedBends.Distinct().Count() != value.SuppressedBends.Count ||
        (value.SuppressedBends.Count > 0 && (value.Version < 8 || value.DevelopedRegions == null)))
        throw SheetMetalOperations.Error("InvalidData");
      if (value.PartialFixedPanel < -1 || value.PartialFixedPanel >= value.Bends.Count ||
        value.UnfoldedBends.Any(i => i < 0 || i >= value.Bends.Count) ||
        value.UnfoldedBends.Distinct().Count() != value.UnfoldedBends.Count ||
        (value.UnfoldedBends.Count > 0 && (value.State != "Partial" ||
        value.DevelopedRegions == null || value.Version < 5)))
        throw SheetMetalOperations.Error("InvalidData");
      return value;
    }

    /// <summary>Attached placement of an owned proxy, if any.</summary>
    internal static bool TryReadPlacement(Solid solid, out ModOp matrix)
    {
      // The placement may be held directly as a ModOp or as a 14-item list of thirteen finite
      // numbers followed by the name of a defined ModificationMode value.
      object placement = solid.UserData.GetData(PlacementKey);
      matrix = ModOp.Identity;
      if (placement == null) return false;
      if (placement is ModOp value) { matrix = value; return true; }
      // The matrix is built from the first twelve numbers only.
      if (placement is List<object> items && items.Count == 14 &&
        items.Take(13).All(v => v is double d && double.IsFinite(d)) &&
        items[13] is string mode && Enum.TryParse(mode, out ModOp.ModificationMode parsed) &&
        Enum.IsDefined(typeof(ModOp.ModificationMode), parsed))
      { double[] m = items.Take(12).Cast<double>().ToArray(); matrix = new ModOp(m[0], m[1], m[2], m[3], m[4], m[5], m[6], m[7], m[8], m[9], m[10], m[11]); return true; }
      // A stored placement of any other shape is rejected instead of being ignored.
      throw SheetMetalOperations.Error("InvalidData");
    }

    /// <summary>
    /// Only solids carrying sheet-metal data keep a placement. The new transform is multiplied on
    /// the left, so after moves A then B the stored value is B*A.
    /// </summary>
    internal static void RecordTransform(Solid solid, ModOp transform)
    {
      if (!(solid.UserData.GetData(Key) is string)) return;
      ModOp current = TryReadPlacement(solid, out ModOp matrix) ? matrix : ModOp.Identity;
      solid.UserData[PlacementKey] = transform * current;
    }

    /// <summary>Metadata whose embedded geometry follows the retained rigid owner placement.</summary>
    internal static SheetMetalPart Positioned(Solid solid)
    {
      SheetMetalPart part = Read(solid);
      if (part == null || !TryReadPlacement(solid, out ModOp matrix)) return part;
      // Rejects any placement that is not orthogonal or that changes the length of a unit axis by
      // more than 1e-9, so scaling raises "RigidOnly".
      if (!matrix.IsOrthogonal || new[] { GeoVector.XAxis, GeoVector.YAxis, GeoVector.ZAxis }
        .Any(v => Math.Abs((matrix * v).Length - 1) > 1e-9))
        throw SheetMetalOperations.Error("RigidOnly");
      // Mutates only the freshly deserialized part. The roll, bend frames and form frames are
      // repacked into the placed coordinates, while the solid's stored JSON is left unchanged.
      part.Roll?.Transform(matrix);
      foreach (SheetMetalBend bend in part.Bends)
      {
        bend.Start = SheetMetalBend.Pack(matrix * bend.Origin);
        bend.Along = SheetMetalBend.Pack(matrix * bend.Axis);
        bend.Outward = SheetMetalBend.Pack(matrix * bend.U);
        bend.Normal = SheetMetalBend.Pack(matrix * bend.N);
      }
      foreach (SheetMetalForm form in part.Forms)
      {
        form.Center = SheetMetalBend.Pack(matrix * form.Origin);
        form.DirectionX = SheetMetalBend.Pack(matrix * form.X);
        form.Normal = SheetMetalBend.Pack(matrix * form.N);
      }
      return part;
    }

    /// <summary>Positioned metadata with embedded owner-frame geometry transformed.</summary>
    internal static SheetMetalPart Prepared(Solid solid)
    {
      // Positioned has already moved the frames; this step also moves every embedded geometry
      // snapshot by the same placement.
      SheetMetalPart part = Positioned(solid);
      if (part == null || !TryReadPlacement(solid, out ModOp matrix)) return part;
      // Parses a snapshot, strips the sheet-metal and placement keys so the copy carries no part
      // metadata, applies the placement and re-snapshots the result.
      string Transform(string json)
      {
        // Null passes through, covering absent roll geometry or bends without moving flat
        // geometry.
        if (json == null) return null;
        Solid copy = SheetMetalBending.Read(json);
        copy.UserData.RemoveUserData(Key);
        copy.UserData.RemoveUserData(PlacementKey);
        copy.Modify(matrix);
        return SheetMetalBending.Snapshot(copy);
      }
      part.BaseGeometry = Transform(part.BaseGeometry);
      part.LastGeometry = Transform(part.LastGeometry);
      part.RollFlatGeometry = Transform(part.RollFlatGeometry);
      part.FlatCuts = part.FlatCuts.Select(Transform).ToList();
      if (part.DevelopedRegions != null)
        foreach (var region in part.DevelopedRegions) region.Geometry = region.Geometry.Select(Transform).ToList();
      foreach (var bend in part.Bends)
        bend.MovingFlatGeometry = Transform(bend.MovingFlatGeometry);
      return part;
    }

    public string ToJson()
    {
      Rules.Validate();
      // Picks the first matching branch in order from newest feature to oldest, so the result is
      // the highest version any present feature needs. Example: a louver plus suppressed bends
      // gives 17, and a roll with roll cuts gives max(MinimumVersion, 15). If no branch matches,
      // Version is left as it was.
      if (Forms.Any(f => f.Kind == SheetMetalFormKind.Bridge)) Version = 19;
      else if (Forms.Any(f => f.Kind == SheetMetalFormKind.FormedTab ||
        f.Kind == SheetMetalFormKind.EmbossedText)) Version = 18;
      else if (Forms.Any(f => f.Kind == SheetMetalFormKind.Louver)) Version = 17;
        else if (Roll != null) Version = Math.Max(Roll.MinimumVersion,
          RollCuts != null ? 15 :
          RollFlatGeometry != null ? 14 : Roll.MinimumVersion);
      else if (SuppressedBends.Count > 0) Version = 8;
      else if (Bends.Any(b => b.Angle >= 180)) Version = 7;
      else if (Rules.BendTable != null) Version = 6;
      else if (UnfoldedBends.Count > 0) Version = 5;
      else if (Forms.Count > 0) Version = 4;
      else if (DevelopedRegions != null) Version = 3;
      else if (Bends.Any(b => b.ParentBend.HasValue)) Version = 2;
      return JsonSerializer.Serialize(this);
    }
  }

  /// <summary>
  /// Keeps the project-wide sheet-metal rules as JSON in the project's user data.
  /// </summary>
  public sealed class SheetMetalDocumentSettings
  {
    public const string Key = "CyneVia.SheetMetal.Rules.v1";
    private readonly Project project;
    public SheetMetalDocumentSettings(Project project) { this.project = project; }

    public SheetMetalRules Read()
    {
      object data = project.UserData.GetData(Key);
      // A missing key yields default rules, while a stored JSON "null" deserializes to null and is
      // rejected below.
      SheetMetalRules rules = data is string json ?
        JsonSerializer.Deserialize<SheetMetalRules>(json) : new SheetMetalRules();
      if (rules == null) throw SheetMetalOperations.Error("InvalidData");
      rules.Validate();
      return rules;
    }

    public void SetJson(string json)
    {
      // Validates the new text before anything changes, and null clears the stored rules.
      if (json != null) (JsonSerializer.Deserialize<SheetMetalRules>(json) ?? throw SheetMetalOperations.Error("InvalidData")).Validate();
      string old = project.UserData.GetData(Key) as string;
      // An unchanged value returns before an undo step is recorded or the project is marked
      // modified.
      if (old == json) return;
      // The undo step records the old text so that undoing calls SetJson again with it, which
      // restores or removes the key.
      project.Undo.AddUndoStep(new ReversibleChange(this, nameof(SetJson), old));
      if (json == null) project.UserData.RemoveUserData(Key);
      else project.UserData[Key] = json;
      project.IsModified = true;
    }
  }

  public sealed class FlatSheetInfo
  {
    public Face BaseFace { get; internal set; }
    public GeoVector Extrusion { get; internal set; }
    /// <summary>
    /// Derived from the extrusion vector, so an extrusion of (0, 0, 2) gives a thickness of 2.
    /// </summary>
    public double Thickness => Extrusion.Length;
  }
}
