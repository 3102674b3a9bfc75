/*
 * Creates section-plane markers, resizes an existing marker, or inserts the 2D section drawing of
 * a marker, depending on the mode. OnSetAction picks a default size from the model's extent and
 * chooses the inputs for the mode. TakeSection copies a picked marker's stored width and height
 * into the size fields, so size inputs start from the marker's values. OnDone reads the shared
 * location, size and section fields and changes the model inside one undo frame.
 */
using System;
using System.Linq;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Section planes: a new one in the drawing plane at a clicked point, as large as the model; the size of the
    /// selected (or picked) one; the 2D section drawing of the selected (or picked) one, placed at a clicked point.
    /// Each is one undo step.
    /// </summary>
    internal class ConstrSectionPlane : ConstructAction
    {
        /// <summary>
        /// Chosen in the constructor. Its name also forms the action ID, for example
        /// "SectionPlane.Settings".
        /// </summary>
        internal enum SectionMode
        {
            Create,
            Settings,
            Generate2D
        }

        private readonly SectionMode mode;
        /// <summary>
        /// The marker block to edit or section; it comes from the selection or a pick.
        /// </summary>
        private Block section;
        private GeoPoint location;
        private double width, height;
        private Block result;

        public ConstrSectionPlane(SectionMode mode, GeoObjectList selection)
        {
            this.mode = mode;
            // The first selected block that is a section marker, or null when none is selected.
            section = selection.OfType<Block>().FirstOrDefault(SectionPlaneManager.IsMarker);
        }

        public override string GetID()
        {
            return "SectionPlane." + mode;
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            Model model = Frame.ActiveView?.Model ?? Frame.Project.GetActiveModel();
            // The default size is 1.2 times the model extent's size, so an extent of size 50 gives
            // 60. An empty or missing model falls back to half the view size, or 100 when there is
            // no view.
            double size = model != null && !model.Extent.IsEmpty ? model.Extent.Size * 1.2 : (WorldViewSize > 0.0 ? WorldViewSize / 2.0 : 100.0);
            // A floor keeps the default size from being zero.
            width = height = Math.Max(size, Precision.eps * 1000);
            location = ActiveDrawingPlane.Location;
            GeoObjectInput sectionInput = new GeoObjectInput("SectionPlane.Section");
            sectionInput.MouseOverGeoObjectsEvent += (sender, picked, up) =>
            {
                Block block = picked.OfType<Block>().FirstOrDefault(SectionPlaneManager.IsMarker);
                if (block == null) return false;
                sender.SetGeoObject(new IGeoObject[] { block }, block);
                // Picking a marker replaces the width and height with the marker's own.
                TakeSection(block);
                return true;
            };
            if (section != null)
            {
                sectionInput.SetGeoObject(new IGeoObject[] { section }, section);
                // A preselected marker is fixed, so the pick step is skipped.
                sectionInput.Fixed = true;
                TakeSection(section);
            }
            // In Create mode the point is the plane's location; in Generate2D mode it is where the
            // drawing is inserted.
            GeoPointInput pointInput = new GeoPointInput(mode == SectionMode.Create ? "SectionPlane.Location" : "SectionPlane.InsertionPoint") { DefinesBasePoint = true };
            pointInput.SetGeoPointEvent += p => location = p;
            pointInput.GetGeoPointEvent += () => location;
            LengthInput widthInput = SizeInput("SectionPlane.Width", () => width, l => width = l);
            LengthInput heightInput = SizeInput("SectionPlane.Height", () => height, l => height = l);
            // Create asks for a point plus optional sizes, so the default size can be kept.
            // Settings asks for a marker and sizes. Generate2D asks for a marker and an insertion
            // point.
            switch (mode)
            {
                case SectionMode.Create:
                    widthInput.Optional = heightInput.Optional = true;
                    SetInput(pointInput, widthInput, heightInput);
                    break;
                case SectionMode.Settings:
                    SetInput(sectionInput, widthInput, heightInput);
                    break;
                default:
                    SetInput(sectionInput, pointInput);
                    break;
            }
            base.OnSetAction();
        }

        private void TakeSection(Block block)
        {
            section = block;
            // When the marker's plane can't be read, the previous width and height stay.
            if (SectionPlaneManager.TryGetPlane(block, out _, out double w, out double h))
            {
                width = w;
                height = h;
            }
        }

        private LengthInput SizeInput(string resourceId, Func<double> get, System.Action<double> set)
        {
            LengthInput input = new LengthInput(resourceId);
            input.SetLengthEvent += l =>
            {
                // Zero or negative sizes are refused and leave the field unchanged.
                if (l <= Precision.eps) return false;
                set(l);
                return true;
            };
            input.GetLengthEvent += () => get();
            return input;
        }

        public override void OnDone()
        {
            Model model = Frame.ActiveView?.Model ?? Frame.Project.GetActiveModel();
            if (model == null) return;
            switch (mode)
            {
                case SectionMode.Create:
                    Plane drawingPlane = ActiveDrawingPlane;
                    // The new plane takes the drawing plane's axes but sits at the chosen
                    // location.
                    Block created = SectionPlaneManager.Create(new Plane(location, drawingPlane.DirectionX, drawingPlane.DirectionY), width, height);
                    Frame.Project.SetDefaults(created);
                    using (Frame.Project.Undo.UndoFrame) model.Add(created);
                    break;
                case SectionMode.Settings:
                    // Nothing changes without a marker or a readable plane.
                    if (section == null || !SectionPlaneManager.TryGetPlane(section, out Plane plane, out _, out _)) return;
                    // the stored plane is the unflipped one
                    if (SectionPlaneManager.IsFlipped(section)) plane = new Plane(plane.Location, plane.DirectionX, -plane.DirectionY);
                    using (Frame.Project.Undo.UndoFrame) SectionPlaneManager.UpdateGeometry(section, plane, width, height);
                    break;
                default:
                    if (section == null) return;
                    // A null result means the section gave no drawing; the user is told, and
                    // nothing is added.
                    result = SectionPlaneIntersection.Create2DBlock(model, section, location);
                    if (result == null)
                    {
                        Frame.UIService?.ShowMessageBox(UserInterface.StringTable.GetString("SectionPlane.Generate2D.Empty"), UserInterface.StringTable.GetString("MenuId.SectionPlane.Generate2D"), Substitutes.MessageBoxButtons.OK);
                        return;
                    }
                    using (Frame.Project.Undo.UndoFrame) model.Add(result);
                    break;
            }
        }
    }
}
