using System;
using System.Collections.Generic;
using RalveLin.Curve2D;

namespace RalveLin.GeoObject
{
    public partial class Make3D
    {
        /// <summary>
        /// Sweeps a profile along <paramref name="along"/>: a face as it is, a closed curve (or path) as the face it
        /// bounds; a circular profile gives the exact pipe. Null if the profile gives no face or the sweep fails.
        /// </summary>
        public static IGeoObject MakePipe(IGeoObject profile, Path along, Project project)
        {
            if (profile is Face face) return MakePipe(face, along, project);
            if (!(profile is ICurve curve) || along == null) return null;
            Path profilePath = curve as Path;
            if (profilePath == null)
            {
                profilePath = Path.Construct();
                if (!profilePath.Set(new ICurve[] { (ICurve)curve.Clone() })) return null;
            }
            if (TryMakeCircularPipe(profilePath, along, project, out IGeoObject pipe) && pipe != null) return pipe;
            Face profileFace = MakeFace(profile, project);
            return profileFace == null ? null : MakePipe(profileFace, along, project);
        }

        /// <summary>
        /// The solid of a screw thread: the closed profile <paramref name="path"/> (2D in <paramref name="profilePlane"/>,
        /// whose y axis is the screw axis through <paramref name="origin"/>) turned about the axis <paramref name="turns"/>
        /// times while it advances by <paramref name="pitchDirection"/> (2D in the plane, its length the pitch) per turn,
        /// right- or left-handed about the direction of advance. Made as a loft through the profile at 16 places per
        /// turn. Null if the profile is not closed or the loft fails.
        /// </summary>
        public static Solid MakeHelicalSolid(GeoPoint2D origin, GeoVector2D pitchDirection, Plane profilePlane, Path2D path, double turns, bool rightHanded)
        {
            if (path == null || !path.IsClosed || !(turns > 0.0) || pitchDirection.Length <= Precision.eps) return null;
            GeoPoint axisPoint = profilePlane.ToGlobal(origin);
            GeoVector advance = profilePlane.ToGlobal(pitchDirection);
            GeoVector axis = advance.Normalized;
            if (!(path.MakeGeoObject(profilePlane) is Path section))
            {
                if (!(path.MakeGeoObject(profilePlane) is ICurve single)) return null;
                section = Path.Construct();
                if (!section.Set(new ICurve[] { single })) return null;
            }
            int count = Math.Max(8, (int)Math.Ceiling(turns * 16));
            double sense = rightHanded ? 1.0 : -1.0;
            List<Path> sections = new List<Path>();
            for (int i = 0; i <= count; i++)
            {
                double t = turns * i / count;
                Path p = (Path)section.Clone();
                // a SweepAngle stops at a full turn: the part of a turn beyond the whole turns
                p.Modify(ModOp.Translate(t * advance) * ModOp.Rotate(axisPoint, axis, new SweepAngle(sense * 2.0 * Math.PI * (t - Math.Floor(t)))));
                sections.Add(p);
            }
            // the loft's own solid turns its caps away from the farthest section, which a helix has on both sides of
            // them: the open loft is closed with its end sections and turned outward
            if (!(MakeLoftShell(sections, null) is Shell shell) || !shell.CloseOpenEdges(shell.OpenEdges)) return null;
            shell.AssertOutwardOrientation();
            return Solid.MakeSolid(shell);
        }
    }
}
