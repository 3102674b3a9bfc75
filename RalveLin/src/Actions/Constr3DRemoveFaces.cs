/*
 * Lets the user pick faces of one shell, either hovering and clicking, by rectangle selection or
 * from a preselected list, and on completion rebuilds that shell without them. Every selection
 * change goes through AddFace or ToggleFace, which keep selectedFaces free of duplicates and tied
 * to targetShell, the shell of the first accepted face. UpdateFeedback then pushes the list back
 * into the face input and the highlights, and the input's Optional flag is set so the action can
 * only finish once at least one face is chosen. OnDone builds a RemoveFaces on targetShell and,
 * when it yields a shell, swaps it into the shell's owner inside an undo frame.
 */
using System;
using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Remove faces from an existing Shell/Solid and rebuild it.
    /// </summary>
    class Constr3DRemoveFaces : ConstructAction
    {
        /// <summary>
        /// Faces handed to the constructor, applied once in OnSetAction after the input exists.
        /// </summary>
        readonly IEnumerable<Face>? preselectedFaces;
        readonly List<Face> selectedFaces;
        /// <summary>
        /// Faces highlighted through FeedBack, remembered so the next refresh and OnDone can remove
        /// exactly those highlights.
        /// </summary>
        readonly List<IGeoObject> extraHighlightedFaces;
        BRepObjectInput? faceInput;
        /// <summary>
        /// Null while nothing is selected; once set, faces of any other shell are rejected.
        /// </summary>
        Shell? targetShell;

        public Constr3DRemoveFaces() : this(null) { }

        public Constr3DRemoveFaces(IEnumerable<Face>? preselectedFaces)
        {
            this.preselectedFaces = preselectedFaces;
            selectedFaces = new List<Face>();
            extraHighlightedFaces = new List<IGeoObject>();
        }

        public override string GetID() => "Constr.Face.Remove";

        public override void OnSetAction()
        {
            TitleId = "Constr.Face.Remove";
            faceInput = new BRepObjectInput("Constr.Face.Remove.Faces");
            faceInput.MultipleInput = true;
            faceInput.EnableFaceRectangleSelection = true;
            faceInput.Optional = false;
            faceInput.MouseOverBRepObjectsEvent += new BRepObjectInput.MouseOverBRepObjectsDelegate(OnMouseOverFaces);
            SetInput(faceInput);
            base.OnSetAction();
            if (preselectedFaces != null)
            {
                // AddFace skips preselected faces that are null, not owned by a Shell, or owned by
                // a different shell than the first accepted one.
                foreach (Face face in preselectedFaces)
                    AddFace(face);
                UpdateFeedback(null);
                // With Optional false the input still demands a pick; it becomes optional only
                // when the selection is non-empty.
                faceInput.Optional = selectedFaces.Count > 0;
            }
        }

        /// <summary>
        /// Returns false when no face under the cursor belongs to an acceptable shell, true
        /// otherwise; only on release (up) does it change the selection.
        /// </summary>
        bool OnMouseOverFaces(BRepObjectInput sender, object[] bRepObjects, bool up)
        {
            Face? candidate = null;
            for (int i = 0; i < bRepObjects.Length; ++i)
            {
                if (bRepObjects[i] is Face face && face.Owner is Shell shell)
                {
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
                    // A rectangle commit adds every matching face and never deselects, unlike a
                    // click, which toggles just the first match.
                    for (int i = 0; i < bRepObjects.Length; ++i)
                    {
                        if (bRepObjects[i] is Face face && face.Owner is Shell shell)
                        {
                            if (targetShell == null || ReferenceEquals(shell, targetShell))
                                AddFace(face);
                        }
                    }
                }
                else
                {
                    ToggleFace(candidate);
                }
                UpdateFeedback(null);
                faceInput.Optional = selectedFaces.Count > 0;
                ActiveObject = null;
            }
            return true;
        }

        /// <summary>
        /// Removing the last face resets targetShell, so the next pick may come from any shell.
        /// </summary>
        void ToggleFace(Face face)
        {
            if (selectedFaces.Contains(face))
            {
                selectedFaces.Remove(face);
                if (selectedFaces.Count == 0) targetShell = null;
            }
            else
            {
                AddFace(face);
            }
        }

        void AddFace(Face? face)
        {
            if (face == null) return;
            if (!(face.Owner is Shell shell)) return;
            // Example: with faces of shell S selected, a face of shell T returns here and the
            // selection stays unchanged.
            if (targetShell != null && !ReferenceEquals(targetShell, shell)) return;
            targetShell ??= shell;
            if (!selectedFaces.Contains(face)) selectedFaces.Add(face);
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
        /// The current face goes to the input as the current object and is not highlighted; all
        /// callers here pass null, so every selected face is highlighted.
        /// </summary>
        void UpdateFeedback(Face? current)
        {
            ClearExtraHighlights();
            if (faceInput != null)
            {
                object[] objects = selectedFaces.ToArray();
                faceInput.SetBRepObject(objects, current);
            }
            for (int i = 0; i < selectedFaces.Count; ++i)
            {
                Face face = selectedFaces[i];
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
        /// Frees each face's cached data; any exception is swallowed, so a failure here does not
        /// stop the replacement.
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
        /// A Solid owner gets the new shell via SetShell; any other owner has the old shell removed
        /// and the new one added; with no owner nothing is placed and false is returned.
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
            if (targetShell != null && selectedFaces.Count > 0)
            {
                try
                {
                    // The undo frame groups the shell swap as one step; if RemoveFaces returns
                    // null or any exception occurs, the model is left to the code before that
                    // point and only highlights are cleared.
                    RemoveFaces removedFaces = new RemoveFaces(targetShell, selectedFaces);
                    Shell? replacement = removedFaces.Result(true);
                    if (replacement != null)
                    {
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
