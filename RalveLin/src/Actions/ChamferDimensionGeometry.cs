using RalveLin.GeoObject;
using System;
using System.Collections.Generic;

namespace RalveLin.Actions
{
    internal readonly struct ChamferDimensionResult
    {
        internal ChamferDimensionResult(
            double distance,
            GeoPoint anchor,
            GeoPoint virtualCorner,
            GeoVector normal)
        {
            Distance = distance;
            Anchor = anchor;
            VirtualCorner = virtualCorner;
            Normal = normal;
        }

        internal double Distance { get; }
        internal GeoPoint Anchor { get; }
        internal GeoPoint VirtualCorner { get; }
        internal GeoVector Normal { get; }
    }

    internal static class ChamferDimensionGeometry
    {
        private const double AngularTolerance = 1e-4;
        private const double RelativeTolerance = 1e-4;

        internal static bool TryCalculate(
            Line chamfer,
            IEnumerable<Line> connectedAtStart,
            IEnumerable<Line> connectedAtEnd,
            double endpointTolerance,
            out ChamferDimensionResult result)
        {
            result = default;
            if (chamfer is null || chamfer.Length <= endpointTolerance)
                return false;

            bool found = false;
            double bestScore = double.MaxValue;
            GeoPoint startConnection = chamfer.StartPoint;
            GeoPoint endConnection = chamfer.EndPoint;

            foreach (Line startLine in connectedAtStart)
            {
                if (!TryDirectionAwayFrom(startLine, startConnection, endpointTolerance,
                        out GeoVector startDirection))
                {
                    continue;
                }

                foreach (Line endLine in connectedAtEnd)
                {
                    if (ReferenceEquals(startLine, endLine))
                        continue;
                    if (!TryDirectionAwayFrom(endLine, endConnection, endpointTolerance,
                            out GeoVector endDirection))
                    {
                        continue;
                    }

                    // The dot product of two unit directions is the cosine of the angle between
                    // them. A value near 0 means the adjoining lines are perpendicular, which is
                    // the only corner this chamfer check accepts.
                    double parallelAngle = Math.Abs(startDirection * endDirection);
                    if (parallelAngle > AngularTolerance)
                        continue;

                    // The two lines must meet, within tolerance, at a corner that the chamfer cut
                    // away. The distances along the lines must be negative, which puts that corner
                    // behind each connection point, on the side away from the line's own
                    // direction.
                    double lineDistance = Geometry.DistLL(startConnection, startDirection, endConnection,
                        endDirection, out double startDistance, out double endDistance);
                    if (lineDistance > endpointTolerance * 4.0)
                        continue;
                    if (startDistance >= -endpointTolerance || endDistance >= -endpointTolerance)
                        continue;

                    double firstSetback = -startDistance;
                    double secondSetback = -endDistance;
                    // The setbacks must be equal, so this is an equal-sided chamfer. The tolerance
                    // is absolute for small parts and relative for large ones.
                    double setbackTolerance = Math.Max(endpointTolerance * 4.0,
                        Math.Max(firstSetback, secondSetback) * RelativeTolerance);
                    double setbackDifference = Math.Abs(firstSetback - secondSetback);
                    if (setbackDifference > setbackTolerance)
                        continue;

                    double distance = (firstSetback + secondSetback) * 0.5;
                    // With a 90° corner and equal setbacks d, the chamfer is the hypotenuse d·√2.
                    // For example, d = 5 gives a length of 7.071.
                    double expectedLength = Math.Sqrt(2.0) * distance;
                    double lengthDifference = Math.Abs(chamfer.Length - expectedLength);
                    double lengthTolerance = Math.Max(endpointTolerance * 4.0,
                        expectedLength * RelativeTolerance);
                    if (lengthDifference > lengthTolerance)
                        continue;

                    GeoPoint virtualStart = startConnection + startDistance * startDirection;
                    GeoPoint virtualEnd = endConnection + endDistance * endDirection;
                    GeoPoint virtualCorner = MidPoint(virtualStart, virtualEnd);
                    // The normal of the plane holding both lines. Parallel lines give a null
                    // normal and are rejected.
                    GeoVector normal = startDirection ^ endDirection;
                    if (Precision.IsNullVector(normal))
                        continue;
                    normal.Norm();

                    // When several line pairs qualify, the pair with the smallest combined
                    // deviation wins.
                    double candidateScore = lineDistance + setbackDifference + lengthDifference +
                        parallelAngle * distance;
                    if (candidateScore >= bestScore)
                        continue;

                    bestScore = candidateScore;
                    found = true;
                    result = new ChamferDimensionResult(
                        distance,
                        MidPoint(startConnection, endConnection),
                        virtualCorner,
                        normal);
                }
            }

            return found;
        }

        /// <summary>
        /// Unit direction pointing away from the connection point along the line. It fails when
        /// neither endpoint is within tolerance of that point, or when the line is too short.
        /// </summary>
        private static bool TryDirectionAwayFrom(
            Line line,
            GeoPoint connection,
            double tolerance,
            out GeoVector direction)
        {
            direction = GeoVector.NullVector;
            if (line is null || line.Length <= tolerance)
                return false;

            if (line.StartPoint.Distance(connection) <= tolerance)
                direction = line.EndPoint - line.StartPoint;
            else if (line.EndPoint.Distance(connection) <= tolerance)
                direction = line.StartPoint - line.EndPoint;
            else
                return false;

            if (Precision.IsNullVector(direction))
                return false;
            direction.Norm();
            return true;
        }

        private static GeoPoint MidPoint(GeoPoint first, GeoPoint second)
            => new(
                (first.x + second.x) * 0.5,
                (first.y + second.y) * 0.5,
                (first.z + second.z) * 0.5);
    }
}
