/*
 * Lets the user pick a point on a face and adds a text label there through SurfaceLabel.Create and
 * Apply. The face input stores the face and the hit point only when the mouse button is released
 * over a face that the viewing ray hits. The text, size and rotation inputs are optional and keep
 * their values. OnDone builds the label and applies it inside one undo frame.
 */
using System;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Puts a text label onto the surface of a face (and the faces connected to it) at the clicked point, with
    /// its width, height and turn; one undo step. A label the face can't take (a point off the face, too many
    /// labels) shows the reason and changes nothing.
    /// </summary>
    internal class ConstrSurfaceLabel : ConstructAction
    {
        private Face face;
        private GeoPoint center;
        private double width, height;
        private Angle rotation = new Angle(0.0);
        private string text;

        public override string GetID()
        {
            return "Constr.SurfaceLabel";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            // The default width is a tenth of the visible world size, or 20 when that size is not
            // positive; the height is a quarter of the width.
            width = WorldViewSize > 0.0 ? WorldViewSize / 10.0 : 20.0;
            height = width / 4.0;
            // A text set earlier on this action is kept when the action is set again; only a null
            // text takes the default string.
            text = text ?? UserInterface.StringTable.GetString("Constr.SurfaceLabel.Text");
            GeoObjectInput faceInput = new GeoObjectInput("SurfaceLabel.Face") { ObjectPickMode = PickMode.singleFace };
            faceInput.MouseOverGeoObjectsEvent += (sender, picked, up) =>
            {
                Face picked0 = picked.OfType<Face>().FirstOrDefault();
                // Hovering only tests that the ray hits the face; face and centre change only on
                // button release.
                if (picked0 == null || !PointOn(picked0, out GeoPoint p)) return false;
                if (!up) return true;
                face = picked0;
                center = p;
                sender.SetGeoObject(new IGeoObject[] { face }, face);
                return true;
            };
            LengthInput widthInput = new LengthInput("SurfaceLabel.Width") { Optional = true };
            // Because && short-circuits, Set runs only when the length exceeds Precision.eps; a
            // rejected length returns false and the old width stays.
            widthInput.SetLengthEvent += l => l > Precision.eps && Set(() => width = l);
            widthInput.GetLengthEvent += () => width;
            LengthInput heightInput = new LengthInput("SurfaceLabel.Height") { Optional = true };
            heightInput.SetLengthEvent += l => l > Precision.eps && Set(() => height = l);
            heightInput.GetLengthEvent += () => height;
            AngleInput rotationInput = new AngleInput("SurfaceLabel.Rotation", rotation) { Optional = true };
            rotationInput.SetAngleEvent += a => Set(() => rotation = a);
            rotationInput.GetAngleEvent += () => rotation;
            StringInput textInput = new StringInput("SurfaceLabel.Text") { Optional = true };
            textInput.SetStringEvent += s => text = s;
            textInput.GetStringEvent += () => text;
            SetInput(faceInput, textInput, widthInput, heightInput, rotationInput);
            base.OnSetAction();
        }

        /// <summary>
        /// Runs an assignment inside an expression-bodied handler and reports it as accepted.
        /// </summary>
        private static bool Set(System.Action change)
        {
            change();
            return true;
        }

        /// <summary>The point of <paramref name="candidate"/> under the mouse.</summary>
        private bool PointOn(Face candidate, out GeoPoint p)
        {
            p = GeoPoint.Origin;
            IView view = CurrentMouseView;
            if (view == null) return false;
            Axis beam = view.Projection.PointBeam(CurrentMousePoint);
            // t is the hit parameter along the mouse ray, found with a tolerance of five device
            // units converted to world length; a non-finite value or double.MaxValue means no hit.
            double t = candidate.Position(beam.Location, beam.Direction, view.Projection.DeviceToWorldFactor * 5);
            if (!double.IsFinite(t) || t == double.MaxValue) return false;
            p = beam.Location + t * beam.Direction;
            return true;
        }

        public override void OnDone()
        {
            if (face == null || string.IsNullOrWhiteSpace(text)) return;
            try
            {
                // The rotation is passed in degrees, so π/2 radians becomes 90.
                SurfaceLabel label = SurfaceLabel.Create(face, center, width, height, rotation.Radian * 180.0 / Math.PI, text, null);
                using (Frame.Project.Undo.UndoFrame) SurfaceLabel.Apply(face, label, "add");
            }
            catch (Exception ex) when (ex is ArgumentException || ex is InvalidOperationException)
            {
                // Only these two exception types are shown to the user; any other exception leaves
                // OnDone.
                Frame.UIService?.ShowMessageBox(ex.Message, UserInterface.StringTable.GetString("MenuId.Constr.SurfaceLabel"), Substitutes.MessageBoxButtons.OK);
            }
            (CurrentMouseView ?? Frame.ActiveView)?.InvalidateAll();
        }
    }
}
