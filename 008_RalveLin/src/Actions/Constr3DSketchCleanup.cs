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
        public static void RemoveOriginal(IFrame frame, IGeoObject original, IGeoObjectOwner owner, Path createdFromModel)
        {
            throw new NotImplementedException();
        }
    }
}
