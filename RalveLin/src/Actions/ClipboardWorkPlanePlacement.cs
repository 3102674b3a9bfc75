using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Stores a copied selection together with the drawing plane it was copied from.
    /// When pasting, that plane is mapped onto the paste view's drawing plane.
    /// </summary>
    internal static class ClipboardWorkPlanePlacement
    {
        internal const string SourceDrawingPlaneKey = "RalveLin.Clipboard.SourceDrawingPlane";

        internal static GeoObjectList CreateClipboardPayload(GeoObjectList objects, Plane sourceDrawingPlane)
        {
            // The payload is a new list, so later changes to the caller's list don't reach the
            // clipboard copy.
            GeoObjectList payload = objects != null ? new GeoObjectList(objects) : new GeoObjectList();
            if (objects?.UserData != null)
            {
                payload.UserData.Add(objects.UserData.Clone());
            }

            // Written after the user data is copied so an older plane entry from the source list
            // is replaced; an invalid plane is stored as XY.
            payload.UserData[SourceDrawingPlaneKey] = ValidPlaneOrXY(sourceDrawingPlane);
            return payload;
        }

        internal static GeoObjectList CreatePasteObjects(GeoObjectList payload, Plane targetDrawingPlane)
        {
            if (payload == null)
            {
                return new GeoObjectList();
            }

            Plane sourceDrawingPlane = Plane.XYPlane;
            // A missing, foreign or invalid entry falls back to XY, so payloads without a stored
            // plane paste unchanged onto an XY target.
            if (payload.UserData?[SourceDrawingPlaneKey] is Plane storedPlane && storedPlane.IsValid())
            {
                sourceDrawingPlane = storedPlane;
            }

            Plane validTargetPlane = ValidPlaneOrXY(targetDrawingPlane);
            // Cloned so the same payload can be pasted again without being moved by this
            // transform.
            GeoObjectList pasteObjects = payload.CloneObjects();

            // map the source work plane onto the target work plane.
            ModOp workPlaneTransform = ModOp.Transform(
                sourceDrawingPlane.CoordSys,
                validTargetPlane.CoordSys);
            // Skipped when source and target planes coincide, so same-plane pastes keep their
            // exact coordinates.
            if (!workPlaneTransform.IsIdentity(Precision.eps))
            {
                pasteObjects.Modify(workPlaneTransform);
            }

            return pasteObjects;
        }

        private static Plane ValidPlaneOrXY(Plane plane) => plane.IsValid() ? plane : Plane.XYPlane;
    }
}
