/*
 * Sets up the face-moving construction to use the surface-feature operation, optionally starting
 * from faces picked before the action began.
 */
using RalveLin.GeoObject;

namespace RalveLin.Actions;

internal sealed class Constr3DMoveSurfaceFeatures : Constr3DMoveFaces
{
    public Constr3DMoveSurfaceFeatures() : this(null) { }

    public Constr3DMoveSurfaceFeatures(System.Collections.Generic.IEnumerable<Face> preselectedFaces)
        : base(preselectedFaces, FaceMoveOperation.MoveSurfaceFeature)
    {
    }
}
