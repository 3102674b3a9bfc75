using System.Text.Json;
using System.Text.Json.Serialization;

namespace CyneVia.Api;

/// <summary>Explode: breaks composite objects into their components.</summary>
public sealed record ExplodeParameters(string[] EntityIds);

/// <summary>Joins compatible curves into continuous curves.</summary>
public sealed record CurveJoinParameters(string[] EntityIds, double Tolerance = 1e-6);

/// <summary>Splits a curve at a parameter.</summary>
public sealed record CurveSplitParameters(string EntityId, double Parameter);

/// <summary>Offsets a curve by a distance.</summary>
public sealed record CurveOffsetParameters(
    string EntityId,
    Point3 PlaneNormal,
    double Distance,
    double Tolerance = 1e-3);

/// <summary>Shells a solid by removing selected faces and creating wall thickness.</summary>
public sealed record ShellParameters(
    string EntityId,
    SubobjectRef[] OpenFaces,
    double Thickness);

/// <summary>Moves selected faces of a solid in a direction.</summary>
public sealed record FaceMoveParameters(
    string EntityId,
    SubobjectRef[] Faces,
    Point3 Displacement,
    bool MoveConnected = false);

/// <summary>Rotates selected faces of a solid around an axis.</summary>
public sealed record FaceRotateParameters(
    string EntityId,
    SubobjectRef[] Faces,
    Point3 Origin,
    Point3 Axis,
    double AngleDegrees,
    bool MoveConnected = false);

/// <summary>Sets the radius of selected faces of a solid.</summary>
public sealed record FaceRadiusParameters(
    string EntityId,
    SubobjectRef[] Faces,
    double Radius);
