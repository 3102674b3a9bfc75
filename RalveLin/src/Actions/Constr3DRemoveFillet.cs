/*
 * Lets the user pick fillet faces of one shell and rebuilds the shell with those fillets removed.
 * A face counts only if IsFilletRemoveCandidate accepts it, and each accepted face is expanded by
 * CollectConnectedFillets into its group of connected fillet faces, so selection and deselection
 * act on whole groups. targetShell locks the selection to the shell of the first accepted group
 * and is reset when the selection empties. UpdateFeedback syncs the list into the face input and
 * the highlights after every change, and OnDone passes the selected faces as a set to RemoveFillet
 * and swaps the result into the shell's owner inside an undo frame.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Remove constant fillets from an existing Shell/Solid and rebuild it.
    /// </summary>
    class Constr3DRemoveFillet : ConstructAction
    {
        BRepObjectInput? faceInput;
        /// <summary>
        /// Selected fillet faces, without duplicates, all owned by targetShell.
        /// </summary>
        readonly List<Face> selectedFilletFaces;
        /// <summary>
        /// Faces highlighted through FeedBack, so each refresh and OnDone can remove exactly those
        /// highlights.
        /// </summary>
        readonly List<IGeoObject> extraHighlightedFaces;
        readonly IEnumerable<Face>? preselectedFaces;
        /// <summary>
        /// Shell of the first accepted group; null while the selection is empty.
        /// </summary>
        Shell? targetShell;

        public Constr3DRemoveFillet() : this(null) { }

        public Constr3DRemoveFillet(IEnumerable<Face>? preselectedFaces)
        {
            this.preselectedFaces = preselectedFaces;
            selectedFilletFaces = new List<Face>();
            extraHighlightedFaces = new List<IGeoObject>();
        }

        public override string GetID() => "Constr.Fillet.Remove";

        public override void OnSetAction()
        {
            TitleId = "Constr.Fillet.Remove";
            faceInput = new BRepObjectInput("Constr.Fillet.Remove.Faces");
            faceInput.MultipleInput = true;
            faceInput.EnableFaceRectangleSelection = true;
            faceInput.Optional = false;
            faceInput.MouseOverBRepObjectsEvent += new BRepObjectInput.MouseOverBRepObjectsDelegate(OnMouseOverFaces);
            SetInput(faceInput);
            base.OnSetAction();
            if (preselectedFaces != null)
            {
                // Preselected faces that are not fillet candidates are dropped; each accepted one
                // brings in its whole connected group.
                foreach (Face face in preselectedFaces)
                {
                    if (IsFilletRemoveCandidate(face))
                        AddFilletGroup(face);
                }
                UpdateFeedback(null);
                // The input stays mandatory until at least one fillet face is selected.
                faceInput.Optional = selectedFilletFaces.Count > 0;
            }
        }

        /// <summary>
        /// A face under the cursor qualifies only as a fillet candidate of an acceptable shell;
        /// without one the method returns false, and only on release (up) is the selection changed.
        /// </summary>
        bool OnMouseOverFaces(BRepObjectInput sender, object[] bRepObjects, bool up)
        {
            Face? candidate = null;
            for (int i = 0; i < bRepObjects.Length; ++i)
            {
                if (bRepObjects[i] is Face face)
                {
                    if (!IsFilletRemoveCandidate(face)) continue;
                    if (!(face.Owner is Shell shell)) continue;
                    if (targetShell == null || ReferenceEquals(shell, targetShell))
                    {
                        candidate = face;
                        break;
                    }
                }
            }
            if (candidate == null) return false;
            if (up)
            {
                if (sender.IsRectangleSelectionCommit)
                {
                    // Rectangle faces are not shell-checked here; AddFilletGroup drops those
                    // belonging to a shell other than targetShell.
                    for (int i = 0; i < bRepObjects.Length; ++i)
                    {
                        if (bRepObjects[i] is Face face && IsFilletRemoveCandidate(face))
                            AddFilletGroup(face);
                    }
                }
                else
                {
                    ToggleFilletGroup(candidate);
                }
                UpdateFeedback(null);
                faceInput.Optional = selectedFilletFaces.Count > 0;
                ActiveObject = null;
            }
            return true;
        }

        /// <summary>
        /// If any face of the clicked face's group is selected, the whole group is removed;
        /// otherwise it is added. Example: group {A, B, C} with only B selected, clicking A removes
        /// A, B and C.
        /// </summary>
        void ToggleFilletGroup(Face face)
        {
            HashSet<Face> connected = CollectConnectedFillets(face);
            bool removed = false;
            foreach (Face f in connected)
            {
                if (selectedFilletFaces.Contains(f))
                {
                    removed = true;
                    break;
                }
            }
            if (removed)
            {
                foreach (Face f in connected)
                    selectedFilletFaces.Remove(f);
                // An empty selection frees the shell lock for the next pick.
                if (selectedFilletFaces.Count == 0) targetShell = null;
            }
            else
            {
                AddFilletGroup(face);
            }
        }

        /// <summary>
        /// The group is filtered by owner, so only faces of targetShell are added even if the
        /// connected set reaches other shells.
        /// </summary>
        void AddFilletGroup(Face face)
        {
            if (!(face.Owner is Shell shell)) return;
            if (targetShell != null && !ReferenceEquals(targetShell, shell)) return;
            HashSet<Face> connected = CollectConnectedFillets(face);
            if (connected.Count == 0) return;
            targetShell ??= shell;
            foreach (Face f in connected)
            {
                if (ReferenceEquals(f.Owner as Shell, targetShell) && !selectedFilletFaces.Contains(f))
                    selectedFilletFaces.Add(f);
            }
        }

        static HashSet<Face> CollectConnectedFillets(Face face)
        {
            HashSet<Face> connectedFillets = new HashSet<Face>();
            CollectConnectedFillets(face, connectedFillets);
            return connectedFillets;
        }

        /// <summary>
        /// Accepts a face whose Coons radius can be recognized, or one reported as a fillet, or any
        /// face on an arc-extrusion, cylindrical or spherical surface.
        /// </summary>
        static bool IsFilletRemoveCandidate(Face face)
        {
            if (face == null) return false;
            if (CoonsFilletRecognition.TryRadius(face, out _)) return true;
            return face.IsFillet()
                || face.Surface is ISurfaceOfArcExtrusion
                || face.Surface is ICylinder
                || face.Surface is SphericalSurface;
        }

        /// <summary>
        /// Depth-first walk with connectedFillets as the visited set; a face already in the set
        /// stops recursion, which also prevents endless loops around closed chains.
        /// </summary>
        static void CollectConnectedFillets(Face face, HashSet<Face> connectedFillets)
        {
            if (face == null || connectedFillets.Contains(face)) return;
            connectedFillets.Add(face);

            // The three specialized recognizers are tried in order; the first that succeeds
            // supplies the whole group and ends the walk for this face.
            if (AnnularShoulderFillet.TryConnected(face, out HashSet<Face> annularConnected))
            {
                connectedFillets.UnionWith(annularConnected);
                return;
            }

            if (CylinderBranchFillet.TryConnected(face, out HashSet<Face> cylinderBranchConnected))
            {
                connectedFillets.UnionWith(cylinderBranchConnected);
                return;
            }

            if (BoundedElbowFootFillet.TryConnected(face, out HashSet<Face> elbowFootConnected))
            {
                connectedFillets.UnionWith(elbowFootConnected);
                return;
            }
            // Rolling-ball and Coons-boundary fillets, or faces next to a Coons-boundary face, add
            // FilletRadiusEditing's connected faces; since those land in the visited set, the walk
            // never expands them further, but it does continue below for this face.
            if (face.Surface is RollingBallFilletSurface ||
                face.Surface is CoonsBoundarySurface ||
                face.OutlineEdges.Any(e => e.OtherFace(face)?.Surface is CoonsBoundarySurface))
            {
                connectedFillets.UnionWith(FilletRadiusEditing.Connected(face));
            }

            try
            {
                // An arc-extrusion face spreads to neighbouring arc-extrusion candidates of equal
                // radius, and to spherical neighbours across tangential edges whose RadiusX
                // matches. Example: radius 5 next to radius 5 joins the group; radius 5 next to
                // radius 3 does not.
                if (face.Surface is ISurfaceOfArcExtrusion arcSurface)
                {
                    foreach (Edge edge in face.OutlineEdges)
                    {
                        Face? otherFace = edge.OtherFace(face);
                        if (otherFace == null) continue;
                        if (IsFilletRemoveCandidate(otherFace))
                        {
                            if (otherFace.Surface is ISurfaceOfArcExtrusion otherArcSurface && Precision.IsEqual(arcSurface.Radius, otherArcSurface.Radius))
                            {
                                CollectConnectedFillets(otherFace, connectedFillets);
                                continue;
                            }
                        }
                        if (edge.IsTangentialEdge() && otherFace.Surface is SphericalSurface sphere && Precision.IsEqual(sphere.RadiusX, arcSurface.Radius))
                        {
                            CollectConnectedFillets(otherFace, connectedFillets);
                        }
                    }
                    // An arc-extrusion face never reaches the sphere branch below.
                    return;
                }

                // A spherical face, such as a corner ball, spreads only across tangential edges to
                // arc-extrusion candidates whose radius equals its RadiusX.
                if (face.Surface is SphericalSurface radialSphere)
                {
                    foreach (Edge edge in face.OutlineEdges)
                    {
                        Face? otherFace = edge.OtherFace(face);
                        if (otherFace == null) continue;
                        if (!edge.IsTangentialEdge()) continue;
                        if (!IsFilletRemoveCandidate(otherFace)) continue;
                        if (otherFace.Surface is ISurfaceOfArcExtrusion otherArcSurface && Precision.IsEqual(radialSphere.RadiusX, otherArcSurface.Radius))
                        {
                            CollectConnectedFillets(otherFace, connectedFillets);
                        }
                    }
                }
            }
            catch (Exception) { }
        }

        void ClearExtraHighlights()
        {
            for (int i = 0; i < extraHighlightedFaces.Count; ++i)
            {
                try
                {
                    FeedBack.RemoveSelected(extraHighlightedFaces[i]);
                }
                catch { }
            }
            extraHighlightedFaces.Clear();
        }

        /// <summary>
        /// All callers pass null for current, so every selected face is highlighted.
        /// </summary>
        void UpdateFeedback(Face? current)
        {
            ClearExtraHighlights();
            if (faceInput != null)
            {
                object[] objects = selectedFilletFaces.ToArray();
                faceInput.SetBRepObject(objects, current);
            }
            for (int i = 0; i < selectedFilletFaces.Count; ++i)
            {
                Face face = selectedFilletFaces[i];
                if (face != null && !ReferenceEquals(face, current))
                {
                    try
                    {
                        FeedBack.AddSelected(face);
                        extraHighlightedFaces.Add(face);
                    }
                    catch { }
                }
            }
        }

        /// <summary>
        /// Frees each face's cached data; exceptions are swallowed so they cannot abort the swap.
        /// </summary>
        static void ClearDisplayCache(Shell? shell)
        {
            if (shell == null) return;
            try
            {
                foreach (Face face in shell.Faces)
                    face?.FreeCachedMemory();
            }
            catch { }
        }

        /// <summary>
        /// A Solid owner takes the new shell via SetShell; another owner has the old shell removed
        /// and the new one added; without an owner false is returned and the new shell is not
        /// placed.
        /// </summary>
        static bool ReplaceShell(Shell? original, Shell? replacement)
        {
            if (original == null || replacement == null) return false;
            replacement.CopyAttributes(original);
            IGeoObjectOwner? owner = original.Owner;
            if (owner is Solid solid)
            {
                solid.SetShell(replacement);
                return true;
            }
            if (owner != null)
            {
                owner.Remove(original);
                owner.Add(replacement);
                return true;
            }
            return false;
        }

        public override void OnDone()
        {
            if (targetShell != null && selectedFilletFaces.Count > 0)
            {
                try
                {
                    // The list is copied into a set for RemoveFillet; the list already holds no
                    // duplicates.
                    HashSet<Face> filletSet = new HashSet<Face>(selectedFilletFaces);
                    RemoveFillet removedFillet = new RemoveFillet(targetShell, filletSet);
                    Shell? replacement = removedFillet.Result();
                    if (replacement != null)
                    {
                        // The undo frame groups the shell swap as one step; a null result or any
                        // exception leaves the shell in place, and highlights are cleared either
                        // way.
                        using (Frame.Project.Undo.UndoFrame)
                        {
                            ClearDisplayCache(targetShell);
                            if (ReplaceShell(targetShell, replacement))
                            {
                                ClearDisplayCache(replacement);
                                Frame?.ActiveView?.InvalidateAll();
                            }
                        }
                    }
                }
                catch (Exception) { }
            }
            ClearExtraHighlights();
            base.OnDone();
        }
    }
}
