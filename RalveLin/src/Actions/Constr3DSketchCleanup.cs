using System;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Removing the sketch curves a solid or surface was made from, when the settings say so.
    /// </summary>
    public static class Constr3DSketchCleanup
    {
        /// <summary>True if the setting says that sketches are deleted after a solid was made from them.</summary>
        public static bool DeleteAfterSolidCreated(IFrame frame)
        {
            return frame != null && frame.GetBooleanSetting("Construct.DeleteSketchAfterSolid", false);
        }

        /// <summary>Removes the original curve (or the model curves the path was made from) from its owner.</summary>
        /// <remarks>Only when <see cref="DeleteAfterSolidCreated"/>. A path assembled from several model curves has no
        /// original; its pieces are the curves of the active model that run like one of its sub-curves.</remarks>
        public static void RemoveOriginal(IFrame frame, IGeoObject original, IGeoObjectOwner owner, Path createdFromModel)
        {
            if (!DeleteAfterSolidCreated(frame)) return;
            if (original != null && owner != null)
            {
                owner.Remove(original);
                return;
            }
            Model model = frame.ActiveView?.Model ?? frame.Project?.GetActiveModel();
            if (createdFromModel == null || model == null) return;
            foreach (ICurve piece in createdFromModel.Curves)
            {
                foreach (IGeoObject go in model.AllObjects)
                {
                    if (go is ICurve curve && SameCurve(curve, piece))
                    {
                        model.Remove(go);
                        break;
                    }
                }
            }
        }

        /// <summary>True if both curves have the same ends (in either direction), the same middle point and length.</summary>
        private static bool SameCurve(ICurve a, ICurve b)
        {
            bool sameEnds = Precision.IsEqual(a.StartPoint, b.StartPoint) && Precision.IsEqual(a.EndPoint, b.EndPoint)
                || Precision.IsEqual(a.StartPoint, b.EndPoint) && Precision.IsEqual(a.EndPoint, b.StartPoint);
            return sameEnds && Math.Abs(a.Length - b.Length) < Precision.eps * Math.Max(1.0, a.Length) && Precision.IsEqual(a.PointAt(0.5), b.PointAt(0.5));
        }
    }
}
