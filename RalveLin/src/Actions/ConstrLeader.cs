/*
 * Builds a leader-type dimension in the active drawing plane and keeps it as the active object.
 * Every accepted point or text calls Update, which gives the dimension the target as its only
 * point and the second point as the text position. In coordinates mode no text input is offered,
 * and the text is made again from the target's plane coordinates on each update.
 */
using System;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// A leader (a line with a text at its end) from a point to where the text goes: with a typed text, or
    /// with the coordinates of the point (in the drawing plane) as its text.
    /// </summary>
    internal class ConstrLeader : ConstructAction
    {
        private readonly bool coordinates;
        private Dimension leader;
        private GeoPoint target, place;
        private string text;

        public ConstrLeader(bool coordinates)
        {
            this.coordinates = coordinates;
        }

        public override string GetID()
        {
            return coordinates ? "Constr.Point.Dimension" : "Constr.Labeling.Dimension";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            leader = Dimension.Construct();
            leader.DimType = Dimension.EDimType.DimLeader;
            leader.Normal = ActiveDrawingPlane.Normal;
            leader.DimLineDirection = ActiveDrawingPlane.DirectionX;
            Frame.Project?.SetDefaults(leader);
            if (Frame.Project?.DimensionStyleList?.Current != null) leader.DimensionStyle = Frame.Project.DimensionStyleList.Current;
            // A text this instance already holds is kept when OnSetAction runs again. Only the
            // first run loads the default caption.
            text = text ?? UserInterface.StringTable.GetString("Constr.Labeling.Text");
            GeoPointInput targetInput = new GeoPointInput("Leader.Point") { DefinesBasePoint = true };
            // Setting the target also moves the text position onto it, so the leader has no length
            // until the second point is given.
            targetInput.SetGeoPointEvent += p => { target = p; place = p; Update(); };
            targetInput.GetGeoPointEvent += () => target;
            GeoPointInput placeInput = new GeoPointInput("Leader.TextPosition");
            placeInput.SetGeoPointExEvent += (p, didSnap) =>
            {
                // A text position equal to the target is refused, since it would give a leader of
                // no length.
                if (Precision.IsEqual(p, target)) return false;
                place = p;
                Update();
                return true;
            };
            placeInput.GetGeoPointEvent += () => place;
            if (coordinates)
            {
                SetInput(targetInput, placeInput);
            }
            else
            {
                StringInput textInput = new StringInput("Leader.Text") { Optional = true };
                textInput.SetStringEvent += s => { text = s ?? string.Empty; Update(); };
                textInput.GetStringEvent += () => text;
                SetInput(targetInput, placeInput, textInput);
            }
            ActiveObject = leader;
            base.OnSetAction();
        }

        private void Update()
        {
            while (leader.PointCount > 0) leader.RemovePoint(0);
            leader.AddPoint(target);
            leader.DimLineRef = place;
            if (coordinates)
            {
                GeoPoint2D p = ActiveDrawingPlane.Project(target);
                // A target that projects to (12.5, 4) gives "X", the formatted 12.5, ", Y" and the
                // formatted 4. The number format comes from the dimension.
                text = "X" + leader.FormatLengthForDisplay(p.x) + ", Y" + leader.FormatLengthForDisplay(p.y);
            }
            leader.ExplicitCalloutText = text;
            leader.Recalc();
        }
    }
}
