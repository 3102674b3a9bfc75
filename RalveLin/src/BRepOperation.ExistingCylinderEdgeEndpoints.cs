/*
 * Counts how many of an edge's two endpoints touch a cylindrical face of the source shell that is
 * tangent there to one of the edge's two faces, or linked to one through a tangent planar bridge
 * face. The single method walks each endpoint's faces, compares unit normals at the vertex
 * position, and stops at the first cylinder that qualifies for that endpoint.
 */
#nullable enable

using RalveLin.GeoObject;
using ParVector2 = RalveLin.GeoPoint2D;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        static int IxviToCountExistingCylinderSelectedEdgeEndpoints(Shell sourceShell, Edge edge)
        {
            // A null shell or edge gives 0 instead of throwing.
            if (sourceShell == null || edge == null)
                return 0;

            // The set gives fast lookups, so faces outside the source shell are ignored.
            HashSet<Face> sourceFaces = new HashSet<Face>(sourceShell.Faces);
            int count = 0;
            // If both vertex slots hold the same vertex, it is checked and can be counted twice.
            foreach (Vertex endpoint in new[] { edge.Vertex1, edge.Vertex2 })
            {
                if (endpoint == null || endpoint.InvolvedFaces == null)
                    continue;

                bool hasFilletContract = false;
                foreach (Face face in endpoint.InvolvedFaces)
                {
                    // Only other cylinders at the vertex can qualify, never the edge's own faces.
                    if (face == null || face == edge.PrimaryFace || face == edge.SecondaryFace
                        || !sourceFaces.Contains(face) || !(face.Surface is ICylinder))
                        continue;

                    // Any exception while projecting or taking a normal skips only this face, and
                    // the loop goes on to the next one.
                    try
                    {
                        ParVector2 cylinderUv = face.Surface.PositionOf(endpoint.Position);
                        GeoVector cylinderNormal = face.Surface.GetNormal(cylinderUv).Normalized;
                        bool availablePostJoin = new[] { edge.PrimaryFace, edge.SecondaryFace }
                            .Where(support => support?.Surface != null)
                            .Any(support =>
                            {
                                ParVector2 supportUv = support.Surface.PositionOf(endpoint.Position);
                                GeoVector supportNormal = support.Surface.GetNormal(supportUv).Normalized;
                                // Unit normals whose ^ product is shorter than 1e-06 are treated
                                // as parallel, meaning the surfaces are tangent at the endpoint.
                                return (cylinderNormal ^ supportNormal).Length < 1e-06;
                            });

                        // This is tried only without direct tangency. It needs another edge at the
                        // vertex shared by the cylinder and a support face, plus a tangent plane
                        // from the cylinder that meets the edge's other face at the vertex.
                        bool existingBridgeWouldJoin = !availablePostJoin && new[]
                        {
                            edge.PrimaryFace, edge.SecondaryFace
                        }.Any(support => endpoint.Edges.Any(boundary =>
                            boundary != edge && boundary.Faces.Contains(face)
                            && boundary.Faces.Contains(support)) && endpoint.Edges.Any(boundary =>
                        {
                            if (!boundary.Faces.Contains(face))
                                return false;

                            Face bridge = boundary.OtherFace(face);
                            if (bridge == null || !sourceFaces.Contains(bridge)
                                || bridge == edge.PrimaryFace || bridge == edge.SecondaryFace
                                || !(bridge.Surface is PlaneSurface))
                                return false;

                            ParVector2 bridgeUv = bridge.Surface.PositionOf(endpoint.Position);
                            GeoVector bridgeNormal = bridge.Surface.GetNormal(bridgeUv).Normalized;
                            if ((cylinderNormal ^ bridgeNormal).Length >= 1e-06)
                                return false;

                            return endpoint.Edges.Any(join => join.Faces.Contains(bridge)
                                && join.Faces.Contains(edge.OtherFace(support)));
                        }));

                        if (availablePostJoin || existingBridgeWouldJoin)
                        {
                            // The break means each endpoint adds at most one, however many
                            // cylinders qualify.
                            hasFilletContract = true;
                            break;
                        }
                    }
                    catch
                    {
                    }
                }

                if (hasFilletContract)
                    ++count;
            }

            // The result is 0, 1 or 2.
            return count;
        }
    }
}
