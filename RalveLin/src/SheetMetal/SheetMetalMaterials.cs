/*
 * Changes the sheet thickness of a recognized sheet-metal part. Roll parts are rebuilt straight
 * from their roll data. Other parts first take in any edits made to the geometry. Then every
 * stored flat geometry (base, developed regions, moving bend flats, flat cuts) is re-extruded at
 * the new thickness, the bend data is updated, and the part is rebuilt in its current state.
 */
namespace RalveLin.SheetMetal;

using System;
using System.Linq;
using GeoObject;
using Shapes;

public static class SheetMetalMaterials
{
    /// <summary>
    /// Holds the reference normal and the new rules. regionRebuild caches the delegate that the
    /// region selection reuses.
    /// </summary>
    private sealed class ThicknessRebuild(){public GeoVector normal; public SheetMetalRules rules; public Func<string, string> regionRebuild;
        /// <summary>
        /// The base face is the largest planar face of the first shell whose normal matches the
        /// reference within a dot product of 0.999999. It is extruded again by the new thickness
        /// along the recognized extrusion direction.
        /// </summary>
        internal Solid Rebuild(Solid flat){var largest = flat.Shells[0].Faces.Where(f => f.Surface is PlaneSurface p && p.Normal.Normalized * normal> .999999).OrderByDescending(SheetMetalOperations.PlanarArea).FirstOrDefault() ?? throw SheetMetalOperations.Error("NotRecognized");var i = SheetMetalOperations.RecognizeFlat(flat, largest);var s = Make3D.MakePrism((Face)i.BaseFace.Clone(), rules.Thickness * i.Extrusion.Normalized) as Solid;SheetMetalOperations.ValidateSolid(s);return s;}
        internal string RebuildRegion(string json)=>SheetMetalBending.Snapshot(Rebuild(SheetMetalBending.Read(json)));
        /// <summary>
        /// Does the same as RebuildRegion. It is used for the flat-cut snapshots.
        /// </summary>
        internal string RebuildCut(string json)=>SheetMetalBending.Snapshot(Rebuild(SheetMetalBending.Read(json)));
    }
    public static Solid ChangeThickness(Solid source, SheetMetalRules rules) {rules.Validate();ThicknessRebuild rebuild=new(){rules=rules};
        // A roll part with a bend table is rejected. Otherwise both the unfolded base and the
        // result in the current state are rebuilt from the roll data.
        SheetMetalPart part = SheetMetalPart.Prepared(source) ?? throw SheetMetalOperations.Error("NotRecognized");if(part.Roll!=null){SheetMetalRoll.CheckUnchanged(source,part);part.Rules=rules.Clone();if(rebuild.rules.BendTable!=null)throw SheetMetalOperations.Error("InvalidRules");part.BaseGeometry=SheetMetalBending.Snapshot(SheetMetalRoll.Build(part,true));Solid f=SheetMetalRoll.Build(part,part.State=="Unfolded");SheetMetalBending.Store(f,source,part,part.State=="Unfolded");return f;}
        // A partly unfolded part must be fully re-bent before its thickness can change.
        if(part.State=="Partial")throw SheetMetalForming.Error("部分展開を再曲げしてから板厚を変更してください。");
        // If the solid no longer matches the last stored geometry, the edits are read back into
        // the part first, so they are not lost in the rebuild.
        if (part.LastGeometry != null && !SheetMetalBending.Same(source, SheetMetalBending.Read(part.LastGeometry)))
            if (part.State == "Unfolded") SheetMetalDevelopedEditing.AcceptFlat(part, source);
            else SheetMetalDevelopedEditing.AcceptFolded(part, source);
        part.BaseGeometry ??= SheetMetalBending.Snapshot(source); double oldThickness = part.Rules.Thickness;
        // The reference normal is the first bend's N. Without bends, it is the reverse of the flat
        // extrusion direction.
        rebuild.normal = part.Bends.Count > 0 ? part.Bends[0].N : -SheetMetalOperations.RecognizeFlat(SheetMetalBending.Read(part.BaseGeometry)).Extrusion.Normalized;
        if (part.Bends.Count > 0||part.DevelopedRegions!=null)
        {
            part.DevelopedRegions = SheetMetalDevelopedEditing.Regions(part);
            foreach (var r in part.DevelopedRegions) r.Geometry = r.Geometry.Select(rebuild.regionRebuild??=rebuild.RebuildRegion).ToList();
            foreach (var bend in part.Bends)
            {
                bend.Thickness = rules.Thickness;
                // K is taken from the new rules, since part.Rules still holds the old ones here.
                bend.KFactor = rules.EffectiveK(rules.Thickness, bend.Radius, bend.Angle);
            }
        }
        part.BaseGeometry = SheetMetalBending.Snapshot(rebuild.Rebuild(SheetMetalBending.Read(part.BaseGeometry)));
        foreach (var bend in part.Bends)
            if (bend.MovingFlatGeometry != null)
                bend.MovingFlatGeometry = SheetMetalBending.Snapshot(rebuild.Rebuild(SheetMetalBending.Read(bend.MovingFlatGeometry)));
        // Forms facing against the reference normal have their center moved by the change in
        // thickness. Example: going from 2 to 1.5 moves the center 0.5 along the normal.
        foreach (SheetMetalForm f in part.Forms) if(f.N*rebuild.normal<-.999999) f.Center=SheetMetalBend.Pack(f.Origin+(oldThickness-rules.Thickness)*rebuild.normal);
        part.Rules = rules.Clone();
        // Runs each bend again with its current angle and radius so the values that depend on
        // thickness are recomputed.
        for (int i = 0; i < part.Bends.Count; i++) SheetMetalDevelopedEditing.EditParameters(part, i, part.Bends[i].Angle, part.Bends[i].Radius);
        if (part.Bends.Count == 0) part.FlatCuts = part.FlatCuts.Select(rebuild.RebuildCut).ToList();
        bool flattened = part.State == "Unfolded"; Solid result = SheetMetalBending.Build(part, flattened);
        // The other state is also built and thrown away, so a failure there throws before anything
        // is stored.
        _ = SheetMetalBending.Build(part, !flattened);
        if (flattened && part.Bends.Count > 0) result = SheetMetalDevelopedEditing.WithRegionEdges(result, part);
        SheetMetalBending.Store(result, source, part, flattened); return result;
    }
}
