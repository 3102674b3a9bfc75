/*
 * Exposes editing and analysis operations to automation as static methods that mostly forward to
 * helpers used by the interactive tools. Inputs are checked, and a failed helper result is turned
 * into an ArgumentException with a user-readable message. Layout edits are built as
 * self-registering reversible changes: the closure flips between the before and after states, and
 * each call registers itself again as the next undo or redo step.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Actions;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin.Actions
{
    public static class AutomationDirectEditing
    {
        public static void ApplyUndoState(Project project, System.Action apply)
        {
            project.Undo.UpdateDerivedData(apply);
        }

        public static void SetDrivenObjects(IDrive drive, IGeoObject[] objects)
        {
            // The cast requires MovedObjects to be a ListWithEvents. Removal iterates over a copy
            // because the list changes inside the loop, and the driven set is then replaced
            // entirely by objects.
            ListWithEvents<IGeoObject> drivenObjects = (ListWithEvents<IGeoObject>)drive.MovedObjects;
            foreach (IGeoObject item in drivenObjects.ToArray()) drivenObjects.Remove(item);
            foreach (IGeoObject item in objects) drivenObjects.Add(item);
        }

        /// <summary>
        /// Mode "update" edits the patch at index in place, "remove" deletes it, "add" appends a
        /// new patch, and any other mode replaces the patch at index. Layers become hashtable keys
        /// with null values.
        /// </summary>
        public static void EditLayoutView(Layout layout, LayoutView view, string mode, int index, Model model,
            Projection projection, Shapes.Border area, Layer[] layers)
        {
            LayoutPatch[] before = layout.Patches;
            if (mode == "update")
            {
                LayoutPatch patch = before[index];
                Projection previousProjection = patch.Projection;
                Shapes.Border previousArea = patch.Area;
                Hashtable previousLayers = patch.visibleLayers;
                Hashtable nextLayers = new Hashtable();
                foreach (Layer layer in layers) nextLayers[layer] = null;
                bool updated = false;
                // The delegate is declared before it is assigned so the lambda can refer to itself
                // when registering its undo step.
                Func<bool> apply = null;
                // The first call flips updated to true and applies the new values; the undo call
                // flips it back and restores the previous ones. The patch is disconnected before
                // its fields change and reconnected afterwards, then its associative dimensions
                // are refreshed without notification.
                apply = () =>
                {
                    layout.project.Undo.AddUndoStep(new ReversibleChange(apply));
                    updated = !updated;
                    layout.project.Undo.UpdateDerivedData(() =>
                    {
                        patch.Disconnect(layout.project);
                        patch.Projection = updated ? projection : previousProjection;
                        patch.Area = updated ? area : previousArea;
                        patch.visibleLayers = updated ? nextLayers : previousLayers;
                        patch.Connect(layout, layout.project, view);
                        view.UpdateAssociativeDimensionsForPatch(patch, notify:false);
                    });
                    layout.project.IsModified = true;
                    ((IView)view).InvalidateAll();
                    return true;
                };
                apply();
                return;
            }
            List<LayoutPatch> changed = before.ToList();
            if (mode == "remove") changed.RemoveAt(index);
            else
            {
                LayoutPatch patch = new LayoutPatch(model, projection, area);
                foreach (Layer layer in layers) patch.visibleLayers[layer] = null;
                if (mode == "add") changed.Add(patch);
                else changed[index] = patch;
            }

            LayoutPatch[] changedPatches = changed.ToArray();
            bool applied = false;
            Func<bool> change = null;
            // Unlike the update branch, applied is read before it is flipped. The first call
            // installs changedPatches and sets applied to true, so the next call restores before.
            change = () =>
            {
                layout.project.Undo.AddUndoStep(new ReversibleChange(change));
                layout.RestorePatches(applied ? before : changedPatches, view);
                applied = !applied;
                layout.project.IsModified = true;
                ((IView)view).InvalidateAll();
                return true;
            };
            change();
        }

        /// <summary>
        /// Throws unless the seed and candidates resolve to one closed contour; the curves it was
        /// built from are returned through sources.
        /// </summary>
        public static ICurve ResolveContour(ICurve seed, IGeoObject[] candidates, out ICurve[] sources)
        {
            if (!CalculationContour.TryResolveWithSources(seed, candidates, null, out ICurve contour, out sources))
                throw new ArgumentException("Choose an unambiguous closed contour without gaps or branches.");
            return contour;
        }
        public static Block CreateSectionPlane(Plane plane,double width,double height)
        {
            return SectionPlaneManager.Create(plane,width,height);
        }
        /// <summary>
        /// Only an active plane is registered with the model through SetActive; an inactive one
        /// just gets its own user-data flag cleared.
        /// </summary>
        public static void UpdateSectionPlane(Model model,Block section,Plane plane,double width,double height,
            bool live,bool flipped,bool active)
        {
            if (!SectionPlaneManager.IsMarker(section)) throw new ArgumentException("Choose a section plane.");
            SectionPlaneManager.UpdateGeometry(section,plane,width,height);
            SectionPlaneManager.SetLive(section,live);
            SectionPlaneManager.SetFlipped(section,flipped);
            if (active) SectionPlaneManager.SetActive(model,section);
            else section.SetUserDataValue("RalveLin.SectionPlane.Active",false);
        }
        /// <summary>
        /// The three flags are always filled in; the return value reports only whether the plane
        /// and its size could be read.
        /// </summary>
        public static bool ReadSectionPlane(Block section,out Plane plane,out double width,out double height,
            out bool live,out bool flipped,out bool active)
        {
            live=SectionPlaneManager.IsLive(section);
            flipped=SectionPlaneManager.IsFlipped(section);
            active=SectionPlaneManager.IsActive(section);
            return SectionPlaneManager.TryGetPlane(section,out plane,out width,out height);
        }
        public static Block GenerateSection(Model detached,Block plane,GeoPoint insertionPoint)
        {
            // A null result means there is no intersection and is reported as an
            // ArgumentException.
            return SectionPlaneIntersection.Create2DBlock(detached,plane,insertionPoint,null)
                ?? throw new ArgumentException("The selected geometry does not intersect the section plane.");
        }
        public static void ReconnectBlockDefinition(BlockRef result,Block definition)
        {
            result.ReconnectAutomationDefinition(definition);
        }

        public static Solid Shell(Solid source,Face[] openFaces,double thickness)
        {
            return Constr3DShell.PrepareForAutomation(source,openFaces,thickness);
        }

        public static double[] MassProperties(Solid source,double tolerance)
        {
            if (!CalculationGeometry.TryGetSolidMassProperties(new[]{source},tolerance,out SolidMassProperties mass))
                throw new ArgumentException("Mass properties could not be calculated.");
            // The order is volume followed by the centroid's x, y and z.
            return [mass.Volume,mass.Centroid.x,mass.Centroid.y,mass.Centroid.z];
        }

        /// <summary>
        /// The curve is projected onto the plane, and the centroid is mapped back to global
        /// coordinates. The result is area, centroid x, y, z and the two inertia values from the
        /// section calculation.
        /// </summary>
        public static double[] SectionProperties(ICurve curve,Plane plane)
        {
            if (!CalculationGeometry.TryGetSectionProperties(curve.GetProjectedCurve(plane),out SectionProperties2D section))
                throw new ArgumentException("Closed planar section required.");
            GeoPoint centroid=plane.ToGlobal(section.Centroid);
            return [section.Area,centroid.x,centroid.y,centroid.z,section.InertiaX,section.InertiaY];
        }
        public static Solid Offset(Solid source,Face[] faces,double distance)
        {
            // Requires a solid with exactly one shell, at least one face and a finite distance.
            if (source==null || source.Shells.Length!=1 || faces==null || faces.Length==0 || !double.IsFinite(distance))
                throw new ArgumentException("A single-shell solid and selected faces are required.");
            return Constr3DOffsetFaces.PrepareForAutomation(source,faces,distance);
        }
        public static Solid ResizeFillet(Solid source,Face[] faces,double radius)
        {
            // A null source also fails, because the null-conditional length is not equal to 1.
            // Every face must sit on the solid's single shell and have a readable fillet radius.
            if (source?.Shells.Length!=1 || faces==null || faces.Length==0 || !double.IsFinite(radius)
                || radius<=Precision.eps || faces.Any(f=>f?.Owner!=source.Shells[0] || !FilletRadiusEditing.TryGetRadius(f,out _)))
                throw new ArgumentException("Select fillet faces on one solid and specify a positive radius.");
            // Each face is expanded to its connected fillet faces, and duplicates are removed
            // before the radius changes.
            Face[] boundOperands=faces.SelectMany(FilletRadiusEditing.Connected).Distinct().ToArray();
            Shell shell=FilletRadiusEditing.ChangeRadius(source.Shells[0],boundOperands,radius);
            // A result with open edges other than at poles is rejected, so only a closed shell is
            // turned into a solid that keeps the source's attributes.
            if (shell==null || shell.OpenEdgesExceptPoles.Length!=0)
                throw new ArgumentException("The selected fillet cannot be constructed at this radius.");
            Solid result=Solid.MakeSolid(shell);
            result.CopyAttributes(source);
            return result;
        }
    }
}
