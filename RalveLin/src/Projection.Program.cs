using System;

namespace RalveLin
{
    public partial class Projection
    {
        /// <summary>
        /// Raised with the new state when the drawing plane is shown or hidden through <see cref="SetShowDrawingPlane"/>.
        /// </summary>
        public event Action<bool> ShowDrawingPlaneChanged;

        /// <summary>
        /// Shows or hides the drawing plane and tells the listeners when the state changes.
        /// </summary>
        public void SetShowDrawingPlane(bool show)
        {
            if (ShowDrawingPlane == show) return;
            ShowDrawingPlane = show;
            ShowDrawingPlaneChanged?.Invoke(show);
        }

        /// <summary>
        /// True when the drawing plane (the user coordinate system) is not the world XY plane at the origin.
        /// </summary>
        public bool HasUserCoordinateSystem
        {
            get
            {
                Plane world = Plane.XYPlane;
                return !Precision.IsEqual(DrawingPlane.Location, world.Location) ||
                    !Precision.SameDirection(DrawingPlane.DirectionX, world.DirectionX, false) ||
                    !Precision.SameDirection(DrawingPlane.DirectionY, world.DirectionY, false);
            }
        }
    }
}
