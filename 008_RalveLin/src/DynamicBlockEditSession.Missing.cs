using System;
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
        throw new NotImplementedException();
    }
}
