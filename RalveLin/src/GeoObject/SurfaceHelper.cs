using System;
using RalveLin.Shapes;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Helpers for (u,v) positions on periodic surfaces.
    /// </summary>
    public static class SurfaceHelper
    {
        /// <summary>
        /// The multiple of the period to add to <paramref name="value"/> so that it comes closest to <paramref name="center"/>.
        /// </summary>
        private static double PeriodShift(double value, double center, double period)
        {
            return Math.Round((center - value) / period) * period;
        }
        /// <summary>
        /// Moves <paramref name="uv"/> by whole periods of the surface so that it lies in (or nearest to) <paramref name="bounds"/>.
        /// </summary>
        public static void AdjustPeriodic(ISurface surface, BoundingRect bounds, ref GeoPoint2D uv)
        {
            GeoPoint2D c = bounds.GetCenter();
            if (surface.IsUPeriodic && surface.UPeriod > 0.0 && !bounds.Contains(uv)) uv.x += PeriodShift(uv.x, c.x, surface.UPeriod);
            if (surface.IsVPeriodic && surface.VPeriod > 0.0 && !bounds.Contains(uv)) uv.y += PeriodShift(uv.y, c.y, surface.VPeriod);
        }
        /// <summary>
        /// Moves the 2D curve by whole periods of the surface so that it lies in (or nearest to) <paramref name="bounds"/>.
        /// </summary>
        public static void AdjustPeriodic(ISurface surface, BoundingRect bounds, ICurve2D curve)
        {
            if (curve == null || bounds.IsEmpty()) return;
            GeoPoint2D m = curve.PointAt(0.5);
            GeoPoint2D c = bounds.GetCenter();
            double dx = 0.0, dy = 0.0;
            if (surface.IsUPeriodic && surface.UPeriod > 0.0) dx = PeriodShift(m.x, c.x, surface.UPeriod);
            if (surface.IsVPeriodic && surface.VPeriod > 0.0) dy = PeriodShift(m.y, c.y, surface.VPeriod);
            if (dx != 0.0 || dy != 0.0) curve.Move(dx, dy);
        }
        /// <summary>
        /// Moves the 2D curve by whole periods of the surface so that it starts as near as possible to <paramref name="startPoint"/>.
        /// </summary>
        public static void AdjustPeriodicStartPoint(ISurface surface, GeoPoint2D startPoint, ICurve2D curve)
        {
            if (curve == null) return;
            GeoPoint2D s = curve.StartPoint;
            double dx = 0.0, dy = 0.0;
            if (surface.IsUPeriodic && surface.UPeriod > 0.0) dx = PeriodShift(s.x, startPoint.x, surface.UPeriod);
            if (surface.IsVPeriodic && surface.VPeriod > 0.0) dy = PeriodShift(s.y, startPoint.y, surface.VPeriod);
            if (dx != 0.0 || dy != 0.0) curve.Move(dx, dy);
        }
        /// <summary>
        /// Moves <paramref name="uv"/> by whole periods of the surface so that it comes as near as possible to <paramref name="startPoint"/>.
        /// </summary>
        public static void AdjustPeriodicStartPoint(ISurface surface, GeoPoint2D startPoint, ref GeoPoint2D uv)
        {
            if (surface.IsUPeriodic && surface.UPeriod > 0.0) uv.x += PeriodShift(uv.x, startPoint.x, surface.UPeriod);
            if (surface.IsVPeriodic && surface.VPeriod > 0.0) uv.y += PeriodShift(uv.y, startPoint.y, surface.VPeriod);
        }
        /// <summary>
        /// Moves the region by whole periods of the surface so that it lies in (or nearest to) <paramref name="bounds"/>.
        /// </summary>
        public static void AdjustPeriodic(ISurface surface, BoundingRect bounds, SimpleShape region)
        {
            if (region == null || bounds.IsEmpty()) return;
            GeoPoint2D m = region.GetExtent().GetCenter();
            GeoPoint2D c = bounds.GetCenter();
            double dx = 0.0, dy = 0.0;
            if (surface.IsUPeriodic && surface.UPeriod > 0.0) dx = PeriodShift(m.x, c.x, surface.UPeriod);
            if (surface.IsVPeriodic && surface.VPeriod > 0.0) dy = PeriodShift(m.y, c.y, surface.VPeriod);
            if (dx != 0.0 || dy != 0.0) region.Move(dx, dy);
        }
    }
}
