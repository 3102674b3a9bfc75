/*
 * Parameters for a screw built from a profile; RightHanded defaults to true and DeleteSource to
 * false.
 */
namespace CyneVia.Api;

public sealed record ScrewParameters(
    string ProfileId,
    Point3 Origin,
    Point3 Axis,
    double Pitch,
    double Turns,
    bool RightHanded = true,
    bool DeleteSource = false);
