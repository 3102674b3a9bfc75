namespace RalveLin.GeoObject;

// FirstFace/SecondFace
//   The owners of the two boundary paves.
// Edge
//   The shared section edge.
// MaxSurfaceGap
//   The maximum distance from sampled section points to the underlying surface.
// FirstBoundaryPaves/SecondBoundaryPaves
//   The endpoint contacts with the original face boundary edges.
internal sealed class BRepSectionEdgeCandidate {
    /// <summary>
    /// Only the two pave lists are normalised; faces, edge and gap are stored unchecked, so the
    /// caller supplies them.
    /// </summary>
    internal BRepSectionEdgeCandidate(
        Face firstFace,
        Face secondFace,
        Edge edge,
        double maxSurfaceGap,
        System.Collections.Generic.IReadOnlyList<BRepSectionBoundaryPave> firstBoundaryPaves,
        System.Collections.Generic.IReadOnlyList<BRepSectionBoundaryPave> secondBoundaryPaves) {
        FirstFace = firstFace;
        SecondFace = secondFace;
        Edge = edge;
        MaxSurfaceGap = maxSurfaceGap;
        // A null list becomes an empty collection, so readers can always enumerate without a null
        // check; a non-null list is kept as given, not copied.
        FirstBoundaryPaves = firstBoundaryPaves ?? [];
        SecondBoundaryPaves = secondBoundaryPaves ?? [];
    }

    /// <summary>
    /// All members are get-only and set once in the constructor, so a candidate does not change
    /// after construction.
    /// </summary>
    internal Face FirstFace { get; }
    internal Face SecondFace { get; }
    internal Edge Edge { get; }
    internal double MaxSurfaceGap { get; }
    internal System.Collections.Generic.IReadOnlyList<BRepSectionBoundaryPave> FirstBoundaryPaves { get; }
    internal System.Collections.Generic.IReadOnlyList<BRepSectionBoundaryPave> SecondBoundaryPaves { get; }
}

// A pave records a face-local contact.
// Face
//   The face whose boundary is touched by the section edge.
// BoundaryEdge
//   The boundary edge of Face that is touched.
// SectionParameter/BoundaryParameter
//   Parameters on the shared section curve and on the boundary edge curve.
// FacePoint
//   The same contact expressed in the face UV domain.
internal sealed class BRepSectionBoundaryPave {
    internal BRepSectionBoundaryPave(
        Face face,
        Edge boundaryEdge,
        double sectionParameter,
        double boundaryParameter,
        GeoPoint2D facePoint) {
        // Values are stored as given with no range or consistency check between the two parameters
        // and the UV point.
        Face = face;
        BoundaryEdge = boundaryEdge;
        SectionParameter = sectionParameter;
        BoundaryParameter = boundaryParameter;
        FacePoint = facePoint;
    }

    internal Face Face { get; }
    internal Edge BoundaryEdge { get; }
    internal double SectionParameter { get; }
    internal double BoundaryParameter { get; }
    internal GeoPoint2D FacePoint { get; }
}
