using System;
using System.Linq;
using System.Text.Json.Nodes;

namespace RalveLin;

using Ent = GeoObject;

public sealed partial class DynamicBlockEditSession
{
    /// <summary>
    /// The target record of a face action (move, offset, rotate, hole diameter) for the selected faces
    /// of one solid: the ids of the faces and the data the action kind needs from the parameter.
    /// </summary>
    private static JsonObject CreateFaceTarget(Ent.Solid solid, Ent.Face[] faces, DynamicActionKind kind, JsonObject parameter)
    {
        // faces without an id get a new one, so that the action finds them again after earlier actions
        foreach (Ent.Face face in faces.Where(f => !DynamicBlockDefinition.FaceIds(f).Any())) face.UserData[DynamicBlockDefinition.FaceIdentityKey] = Guid.NewGuid().ToString("N");
        JsonObject target = new() { ["FaceIds"] = new JsonArray([.. faces.SelectMany(DynamicBlockDefinition.FaceIds).Distinct().Select(id => JsonValue.Create(id))]) };
        HoleHistory? history = HoleEditing.Read(solid);
        if (history is null) return target;
        // a registered hole is changed through its history: the diameter of the group whose faces are selected,
        // the moved or rotated hole locations one by one
        if (kind == DynamicActionKind.HoleDiameter)
        {
            HoleGroup[] groups = [.. history.Groups.Where(g => HoleEditing.Faces(solid, g).Intersect(faces).Any())];
            if (groups.Length == 1) target["HoleGroup"] = groups[0].Id;
        }
        else if (kind is DynamicActionKind.FaceMove or DynamicActionKind.FaceRotate)
        {
            JsonArray locations = new();
            foreach (HoleGroup group in history.Groups)
            {
                for (int index = 0; index < group.Locations.Length; index++)
                {
                    HoleGroup single = new() { Definition = group.Definition, Locations = [group.Locations[index]] };
                    if (HoleEditing.Faces(solid, single).Intersect(faces).Any()) locations.Add(new JsonObject { ["Group"] = group.Id, ["Location"] = index });
                }
            }
            if (locations.Count > 0) target["HoleTargets"] = locations;
        }
        return target;
    }
}
