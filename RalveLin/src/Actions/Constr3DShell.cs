/*
 * Runs an interactive command that hollows a solid with exactly one shell into a walled shell of a
 * chosen thickness, with the picked faces removed as openings. The user toggles release faces
 * through a multi-select face input, whose mouse events land in OnMouseOverOpenFaces, and enters a
 * thickness; openFaces, targetSolid and thickness are the state these inputs share. OnDone clones
 * the solid, maps the selected faces onto the clone by index and runs MakeShellResult on a
 * separate worker instance in a background task that can be cancelled. MakeShellResult tries a
 * chain of geometric strategies (prismatic side-open, extruded open cap, generic MakeThick, cavity
 * subtraction, planar sheet fallback, multi-face prism) and filters each candidate through shared
 * validity checks. A result that passes replaces the original solid inside one undo frame.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Linq;
using RalveLin.GeoObject;
using RalveLin.Curve2D;
using RalveLin.Shapes;
using RalveLin.UserInterface;

namespace RalveLin.Actions
{
    /// <summary>
    /// A construct action with two inputs: the faces to open, then the wall thickness. Apart from
    /// the instance fields it is built from static geometry helpers, which is why
    /// PrepareForAutomation and OnDone can run the algorithm on a fresh instance.
    /// </summary>
    internal class Constr3DShell : ConstructAction
    {
        /// <summary>
        /// Multi-select face input. Its mouse-over callback toggles faces in openFaces on mouse-up
        /// and previews a candidate on hover while nothing is selected yet.
        /// </summary>
        ConstructAction.BRepObjectInput openFacesInput;
        /// <summary>
        /// Wall-thickness input. Its getter and setter keep the value strictly positive, and mouse
        /// input is forwarded to the face input so faces can still be toggled while the thickness
        /// is being typed.
        /// </summary>
        ConstructAction.LengthInput thicknessInput;
        /// <summary>
        /// Release faces chosen by the user, stored as the faces owned by the target solid's shell
        /// (see FindCanonicalFace). The list cannot hold two entries that SameSelectableFace
        /// considers equal, because a second click on such a face removes it instead.
        /// </summary>
        readonly List<Face> openFaces;
        /// <summary>
        /// Every object handed to FeedBack.AddSelected by this action, both faces and edge curves,
        /// so ClearExtraFaceHighlights can take them all out again before new feedback is drawn or
        /// the action ends.
        /// </summary>
        readonly List<IGeoObject> extraHighlightedFaces;
        /// <summary>
        /// The solid being shelled. It is taken from the first face that passes CanShellFace,
        /// restricts later picks to faces of the same solid, and goes back to null when the last
        /// face is deselected.
        /// </summary>
        Solid targetSolid;
        /// <summary>
        /// Wall thickness in model units. OnSetAction, OnGetThickness and OnSetThickness never
        /// leave a non-positive value here, with 5.0 used as the replacement.
        /// </summary>
        double thickness;
        /// <summary>
        /// True while OnDone is waiting for the background computation. Thickness changes, face
        /// toggles, the Finish command and a second OnDone are all refused while it is set.
        /// </summary>
        bool completionInProgress;
        /// <summary>
        /// Set once the computed shell has replaced the original. After that, removing the action
        /// must not cancel anything or report an error.
        /// </summary>
        bool completionCompleted;
        /// <summary>
        /// Whether the cancellable progress overlay is currently shown, so HideShellProgress hides
        /// it at most once per display.
        /// </summary>
        bool shellProgressVisible;
        /// <summary>
        /// Cancellation source of the running computation. Escape, removing or deactivating the
        /// action, and any change to the original solid cancel it; OnDone disposes it and clears it
        /// when done.
        /// </summary>
        CancellationTokenSource shellCancellation;
        /// <summary>
        /// Frame whose UI service shows the progress overlay, kept so the overlay can be hidden on
        /// the same frame even if the active frame changes.
        /// </summary>
        IFrame shellProgressFrame;

        /// <summary>
        /// Static, so the last thickness entered carries over to later uses of this command; its
        /// starting value is derived from the view width.
        /// </summary>
        static ConstructAction.DefaultLength defaultThickness = new ConstructAction.DefaultLength(ConstructAction.DefaultLength.StartValue.ViewWidth40);

        /// <summary>
        /// Creates the two lists that stay with the instance. The inputs are created later in
        /// OnSetAction, so a worker instance built for background work has none of them.
        /// </summary>
        public Constr3DShell()
        {
            openFaces = new List<Face>();
            extraHighlightedFaces = new List<IGeoObject>();
        }

        /// <summary>
        /// Runs the shell construction synchronously without any user interface. The given faces
        /// are mapped onto the source's single shell by MakeShellResult, and null comes back
        /// whenever no strategy produces a valid closed result.
        /// </summary>
        internal static Solid PrepareForAutomation(Solid source, Face[] faces, double distance)
        {
            // The object initializer sets the private fields directly, bypassing OnSetThickness,
            // so a non-positive distance reaches MakeShellResult and makes it return null.
            var command = new Constr3DShell() { targetSolid = source, thickness = distance };
            command.openFaces.AddRange(faces);
            return command.MakeShellResult();
        }

        public override string GetID()
        {
            return "Constr.Solid.Shell";
        }
        /// <summary>
        /// Builds the inputs in the order the user meets them: release faces first, then thickness.
        /// Both are registered through SetInput before the base class activates the action.
        /// </summary>
        public override void OnSetAction()
        {
            TitleId = "Constr.Solid.Shell";
            // The face input is mandatory until a face has been picked; OnMouseOverOpenFaces later
            // sets Optional from the selection count.
            openFacesInput = new ConstructAction.BRepObjectInput("Constr.Solid.Shell.OpenFaces");
            openFacesInput.MultipleInput = true;
            openFacesInput.Optional = false;
            // Only this callback decides which hovered faces count; faces of other solids or of
            // multi-shell solids are ignored there.
            openFacesInput.MouseOverBRepObjectsEvent += new ConstructAction.BRepObjectInput.MouseOverBRepObjectsDelegate(OnMouseOverOpenFaces);
            // DefaultLength converts to its current value; a zero or negative result, for example
            // from an empty view, is replaced by 5.0 so the thickness is never invalid.
            thickness = defaultThickness;
            if (thickness <= 0.0) thickness = 5.0;
            thicknessInput = new ConstructAction.LengthInput("Constr.Solid.Shell.Thickness");
            thicknessInput.DefaultLength = defaultThickness;
            thicknessInput.GetLengthEvent += new ConstructAction.LengthInput.GetLengthDelegate(OnGetThickness);
            thicknessInput.SetLengthEvent += new ConstructAction.LengthInput.SetLengthDelegate(OnSetThickness);
            // Forwarding lets a click while the thickness field is active still toggle faces
            // through openFacesInput.
            thicknessInput.ForwardMouseInputTo = openFacesInput;
            // Order matters: the face input comes first and must be satisfied before the thickness
            // input becomes the active one.
            SetInput(openFacesInput, thicknessInput);
            base.OnSetAction();
        }
        /// <summary>
        /// Getter for the thickness field. It repairs a non-positive value to 5.0 before returning
        /// it, so the field never shows zero.
        /// </summary>
        double OnGetThickness()
        {
            if (thickness <= 0.0) thickness = 5.0;
            return thickness;
        }
        /// <summary>
        /// Setter for the thickness field. Returning false rejects the value and leaves the
        /// previous thickness in place.
        /// </summary>
        bool OnSetThickness(double length)
        {
            // While the background computation runs, the worker already holds a copy of the
            // thickness, so edits are refused rather than ignored without notice.
            if (completionInProgress) return false;
            // Rejects NaN, infinities, zero and negatives; for example typing -3 leaves the
            // thickness unchanged and the input reports the value as not accepted.
            if (!double.IsFinite(length) || length <= 0.0) return false;
            thickness = length;
            // Clears any preview object and the error message left by a failed earlier attempt,
            // because the new thickness may succeed.
            ActiveObject = null;
            thicknessInput?.SetError(null);
            return true;
        }
        /// <summary>
        /// Returns the shell that directly owns the face, or null if the face is unowned or owned
        /// by something other than a Shell.
        /// </summary>
        static Shell OwningShell(Face face)
        {
            return face?.Owner as Shell;
        }
        /// <summary>
        /// Walks face to shell to solid; null if either link is missing or of another type.
        /// </summary>
        static Solid OwningSolid(Face face)
        {
            Shell shell = OwningShell(face);
            return shell?.Owner as Solid;
        }
        /// <summary>
        /// A face can be shelled only when its solid has exactly one shell and that shell is the
        /// face's owner. The owning solid is returned even when the answer is false.
        /// </summary>
        static bool CanShellFace(Face face, out Solid solid)
        {
            solid = OwningSolid(face);
            if (face == null || solid == null) return false;
            // Checking the owner reference rules out a face that belongs to the solid's tree
            // through some other path than its only shell.
            return solid.Shells != null && solid.Shells.Length == 1 && ReferenceEquals(solid.Shells[0], OwningShell(face));
        }
        /// <summary>
        /// Removes every highlight this action added. Each removal is guarded on its own so one
        /// failing object does not keep the rest highlighted, and the tracking list is emptied in
        /// any case.
        /// </summary>
        void ClearExtraFaceHighlights()
        {
            for (int i = 0; i < extraHighlightedFaces.Count; ++i)
            {
                if (extraHighlightedFaces[i] != null)
                {
                    try { FeedBack.RemoveSelected(extraHighlightedFaces[i]); }
                    catch { }
                }
            }
            extraHighlightedFaces.Clear();
        }
        /// <summary>
        /// Highlights the outline of a selected face by adding each outline edge's 3D curve as a
        /// selected object. Edges without a curve, or whose curve is not an IGeoObject, are
        /// skipped.
        /// </summary>
        void AddOpenFaceOutlineFeedback(Face face)
        {
            if (face == null || face.OutlineEdges == null) return;
            for (int i = 0; i < face.OutlineEdges.Length; ++i)
            {
                Edge edge = face.OutlineEdges[i];
                if (edge == null || edge.Curve3D == null) continue;
                IGeoObject geoObject = edge.Curve3D as IGeoObject;
                if (geoObject == null) continue;
                try
                {
                    FeedBack.AddSelected(geoObject);
                    // Recorded only after AddSelected succeeds, so ClearExtraFaceHighlights
                    // removes only what was actually added.
                    extraHighlightedFaces.Add(geoObject);
                }
                catch { }
            }
        }
        /// <summary>
        /// Highlights a whole selected face and records it for later removal. Exceptions from the
        /// feedback layer are swallowed, so highlighting cannot abort a selection.
        /// </summary>
        void AddOpenFaceFeedback(Face face)
        {
            if (face == null) return;
            try
            {
                FeedBack.AddSelected(face);
                extraHighlightedFaces.Add(face);
            }
            catch { }
        }
        /// <summary>
        /// Rebuilds all selection feedback from scratch. The current face is shown by the input
        /// itself, and every other selected face plus every outline is drawn as extra highlighting.
        /// </summary>
        void UpdateOpenFacesFeedback(Face current)
        {
            ClearExtraFaceHighlights();
            // A current face that is no longer selected, such as the one just deselected, is
            // dropped so it is not shown as current.
            if (current != null && IndexOfOpenFace(openFaces, current) < 0) current = null;
            if (openFacesInput != null)
            {
                // With no valid current face, the most recently added face becomes current,
                // keeping the input's display tied to the selection.
                if (current == null && openFaces.Count > 0) current = openFaces[openFaces.Count - 1];
                openFacesInput.SetBRepObject(openFaces.ToArray(), current);
            }
            for (int i = 0; i < openFaces.Count; ++i)
            {
                Face face = openFaces[i];
                // The current face is skipped here because SetBRepObject already displays it; its
                // outline is still drawn on the next line.
                if (!ReferenceEquals(face, current)) AddOpenFaceFeedback(face);
                AddOpenFaceOutlineFeedback(face);
            }
        }
        /// <summary>
        /// Tells whether a shell can be built now: a target solid is known (set here from the faces
        /// if needed), at least one face is selected and the thickness is positive.
        /// </summary>
        bool ShellBuildInputsReady()
        {
            // EnsureTargetSolidFromOpenFaces runs first and can assign targetSolid, so this check
            // changes state.
            return EnsureTargetSolidFromOpenFaces() && openFaces.Count > 0 && thickness > 0.0;
        }
        /// <summary>
        /// Fills in targetSolid when it is missing, using the solid of the first selected face that
        /// passes CanShellFace. Returns false when no selected face qualifies.
        /// </summary>
        bool EnsureTargetSolidFromOpenFaces()
        {
            if (targetSolid != null) return true;
            for (int i = 0; i < openFaces.Count; ++i)
            {
                Face face = openFaces[i];
                if (!CanShellFace(face, out Solid solid)) continue;
                targetSolid = solid;
                return true;
            }
            return false;
        }
        /// <summary>
        /// Mouse callback of the face input. It picks the first hovered face that can be shelled
        /// and belongs to the current target; on mouse-up it toggles that face in the selection,
        /// otherwise it only previews it while nothing is selected. Returning false tells the input
        /// that nothing usable is under the cursor.
        /// </summary>
        bool OnMouseOverOpenFaces(ConstructAction.BRepObjectInput sender, object[] bRepObjects, bool up)
        {
            // No selection changes while the background computation is running.
            if (completionInProgress) return false;
            Face candidate = null;
            Solid candidateSolid = null;
            for (int i = 0; i < bRepObjects.Length; ++i)
            {
                // Pattern match and eligibility in one test: non-faces and faces on multi-shell or
                // unowned solids are skipped.
                if (!(bRepObjects[i] is Face face) || !CanShellFace(face, out Solid solid)) continue;
                // Once a target exists, faces of every other solid are ignored, so all release
                // faces come from one solid.
                if (targetSolid != null && !ReferenceEquals(solid, targetSolid)) continue;
                candidate = face;
                candidateSolid = solid;
                break;
            }
            if (candidate == null) return false;
            // Maps the hovered face to the face object the shell actually owns, so later index
            // lookups in the shell's Faces array work.
            candidate = FindCanonicalFace(OwningShell(candidate), candidate);
            if (candidate == null) return false;
            if (up)
            {
                // The first click fixes the target solid.
                if (targetSolid == null) targetSolid = candidateSolid;
                // Toggle: clicking a selected face removes it and clicking any other face adds it.
                // For example, clicking face A twice leaves the list empty and resets the target
                // to null.
                int openIndex = IndexOfOpenFace(openFaces, candidate);
                if (openIndex >= 0) openFaces.RemoveAt(openIndex);
                else openFaces.Add(candidate);
                if (openFaces.Count == 0) targetSolid = null;
                // The input becomes optional as soon as one face is selected, so the action can
                // move on to the thickness input; with no faces left it is mandatory again.
                openFacesInput.Optional = openFaces.Count > 0;
                // The clicked face becomes current; if it was just removed,
                // UpdateOpenFacesFeedback falls back to the last remaining face.
                UpdateOpenFacesFeedback(candidate);
                ActiveObject = null;
                thicknessInput?.SetError(null);
            }
            else if (openFaces.Count == 0)
            {
                // Hover preview, shown only before anything is selected, so existing selection
                // feedback is not overwritten by passing the mouse over faces.
                sender.SetBRepObject(openFaces.ToArray(), candidate);
            }
            // True on mouse-up or hover whenever an eligible face was found, even when no preview
            // was drawn.
            return true;
        }
        /// <summary>
        /// Position of a face in a list by geometric identity, not reference equality, so a
        /// different face object that covers the same region is found. Returns -1 for a null list,
        /// a null face or no match.
        /// </summary>
        static int IndexOfOpenFace(List<Face> faces, Face face)
        {
            if (faces == null || face == null) return -1;
            for (int i = 0; i < faces.Count; ++i)
            {
                if (SameSelectableFace(faces[i], face)) return i;
            }
            return -1;
        }
        /// <summary>
        /// Returns the face object the shell owns that matches the given face geometrically. The
        /// input face is returned unchanged when the shell already owns it, when nothing matches,
        /// or when an argument is null.
        /// </summary>
        static Face FindCanonicalFace(Shell shell, Face face)
        {
            if (shell == null || face == null) return face;
            if (ReferenceEquals(face.Owner, shell)) return face;
            Face[] shellFaces = shell.Faces;
            for (int i = 0; i < shellFaces.Length; ++i)
            {
                if (SameSelectableFace(shellFaces[i], face)) return shellFaces[i];
            }
            return face;
        }
        /// <summary>
        /// Decides whether two faces cover the same region using cheap tests first: extent centre
        /// and size, surface type, triangulated area, then plane or normal agreement. Any failing
        /// test means different faces; if no test can be applied, the faces count as equal.
        /// </summary>
        static bool SameSelectableFace(Face face1, Face face2)
        {
            if (face1 == null || face2 == null) return false;
            if (ReferenceEquals(face1, face2)) return true;

            // Extents with precision 0 give the boxes compared below.
            BoundingCube extent1 = face1.GetExtent(0.0);
            BoundingCube extent2 = face2.GetExtent(0.0);
            // Tolerance is the larger of Precision.eps·1000 and 1e-7 of the larger extent size;
            // for a face of size 200 with a small eps this is 2e-5.
            double tol = Math.Max(Precision.eps * 1000.0, Math.Max(extent1.Size, extent2.Size) * 1E-07);
            // The | operator is the distance between the two extent centres.
            if ((extent1.GetCenter() | extent2.GetCenter()) > tol) return false;
            if (Math.Abs(extent1.Size - extent2.Size) > tol) return false;
            // A plane and a cylinder with similar boxes are told apart here.
            if (face1.Surface.GetType() != face2.Surface.GetType()) return false;

            double area1 = GetTriangulatedFaceArea(face1);
            double area2 = GetTriangulatedFaceArea(face2);
            // Areas are compared only when both are positive, because a failed triangulation gives
            // 0. A relative difference over 1e-5, for example 100 against 100.01, rejects the
            // match.
            if (area1 > Precision.eps && area2 > Precision.eps && Math.Abs(area1 - area2) > Math.Max(area1, area2) * 1E-05)
            {
                return false;
            }

            // For two planar faces the planes must coincide within the tolerance, using
            // SamePlanarGeometry.
            if (GetFacePlane(face1, out Plane plane1) && GetFacePlane(face2, out Plane plane2))
            {
                return SamePlanarGeometry(plane1, plane2, tol);
            }

            // For other surfaces, normals at the domain centres must be parallel in either
            // direction, with |n1·n2| within 1e-4 of 1.
            if (TryGetFaceNormal(face1, out GeoVector n1) && TryGetFaceNormal(face2, out GeoVector n2))
            {
                return Math.Abs(Math.Abs(n1 * n2) - 1.0) <= 1E-04;
            }

            // Reached when neither planes nor normals can be compared; the earlier extent, type
            // and area tests decide alone.
            return true;
        }
        /// <summary>
        /// Maps each selected face to the shell's own face object and drops geometric duplicates,
        /// keeping first-seen order. Returns an empty list when either argument is null.
        /// </summary>
        static List<Face> NormalizeOpenFaces(Shell sourceShell, List<Face> selectedFaces)
        {
            List<Face> normalized = new List<Face>();
            if (sourceShell == null || selectedFaces == null) return normalized;
            for (int i = 0; i < selectedFaces.Count; ++i)
            {
                Face face = FindCanonicalFace(sourceShell, selectedFaces[i]);
                // A selected face with no shell counterpart keeps its own reference, which OnDone
                // later detects because Array.IndexOf returns -1 for it.
                if (face != null && IndexOfOpenFace(normalized, face) < 0) normalized.Add(face);
            }
            return normalized;
        }

        /// <summary>
        /// Clears any preview object when the user switches inputs, and clears a stale error when
        /// the thickness input becomes active with faces already selected.
        /// </summary>
        internal override void InputChanged(object activeInput)
        {
            base.InputChanged(activeInput);
            if (activeInput == openFacesInput)
            {
                ActiveObject = null;
            }
            else if (activeInput == thicknessInput && openFaces.Count > 0)
            {
                ActiveObject = null;
                thicknessInput?.SetError(null);
            }
        }
        public override void OnMouseLeave(EventArgs e, IView vw)
        {
            // With faces selected, the base mouse-leave handling is skipped so the selection
            // feedback stays visible while the cursor is outside the view.
            if (openFaces.Count > 0) return;
            base.OnMouseLeave(e, vw);
        }
        /// <summary>
        /// Creates a hollow shell result from the selected open boundary of the target solid.
        /// </summary>
        /// <returns>The resulting solid or null</returns>
        Solid MakeShellResult()
        {
            // Preconditions; any failing one gives null without trying a strategy.
            if (targetSolid == null || openFaces.Count == 0 || thickness <= 0.0) return null;
            // Every strategy below works on a single shell; solids with several shells are not
            // shelled.
            if (targetSolid.Shells == null || targetSolid.Shells.Length != 1) return null;

            Shell sourceShell = targetSolid.Shells[0];
            // Release faces are mapped onto sourceShell's own face objects and deduplicated; this
            // list, not openFaces, is what the strategies use.
            List<Face> releaseFaces = NormalizeOpenFaces(sourceShell, openFaces);
            if (releaseFaces.Count == 0) return null;

            try
            {
                // The source shell minus the release faces, cloned as an open shell. It is the
                // input for every MakeThick attempt below.
                Shell clonedShell = CloneShellWithoutReleaseFaces(sourceShell, releaseFaces);
                if (clonedShell == null || clonedShell.Faces == null || clonedShell.Faces.Length == 0) return null;

                // result holds the best candidate so far. Each later strategy in the single-face
                // chain runs only while result is still unusable, so the first accepted candidate
                // wins unless a later branch replaces it.
                Solid result = null;
                // Prevents the generic MakeThick after the chain from running a second time when a
                // curved-case MakeThick already failed.
                bool attemptedGenericMakeThick = false;
                // A result from MakeThick skips the ring-face merge near the end.
                bool genericMakeThickAccepted = false;
                // Single release face: the geometric case is classified first, and the flags below
                // decide which builders are attempted and in what order.
                if (releaseFaces.Count == 1)
                {
                    Face releaseFace = releaseFaces[0];
                    // True when the shell is a straight extrusion whose two end caps both share an
                    // edge with the release face, meaning the release face is a side wall of the
                    // extrusion.
                    bool hasExtrusionCaps = TryFindExtrusionCapFaces(sourceShell, releaseFace, out _, out _, out _);
                    // A rounded edge next to the release face keeps the prism-based builders away
                    // and sends the work toward MakeThick.
                    bool adjacentToroidal = HasAdjacentToroidalFace(releaseFace);
                    bool hasTorusFaces = CountToroidalFaces(sourceShell) > 0;
                    bool hasNonPlanarFaces = CountNonPlanarFaces(sourceShell) > 0;
                    // True when the shell is all planar, or contains only planes and cylinders.
                    bool cleanNonPlanarCandidateFaces = !hasNonPlanarFaces || HasOnlyPlanarAndCylindricalFaces(sourceShell);
                    bool hasRotationalSideOpenCandidate = false;

                    // hasRotationalSideOpenCandidate is set only for a planar release face and
                    // only if the shell matches the open-cap layout tested by
                    // CanMakeExtrudedOpenCapShell.
                    if (GetFacePlane(releaseFace, out Plane releasePlane))
                        hasRotationalSideOpenCandidate = CanMakeExtrudedOpenCapShell(sourceShell, releaseFace, thickness);
                    bool hasCurvedReleaseOutline = HasCurvedOutline(releaseFace);
                    // A side-open extrusion without tori whose other faces are planes or
                    // cylinders; it gets the prismatic builder first.
                    bool cleanPrismaticCandidate =
                        hasExtrusionCaps &&
                        !hasTorusFaces &&
                        !adjacentToroidal &&
                        cleanNonPlanarCandidateFaces;

                    if (cleanPrismaticCandidate)
                    {
                        // First attempt: open a side wall of an extrusion.
                        Solid prismaticResult = TryMakeExtrudedSideOpenShell(targetSolid, sourceShell, releaseFace, thickness);
                        if (AcceptSingleOpenShellResult(sourceShell, releaseFace, thickness, prismaticResult))
                        {
                            result = prismaticResult;
                        }
                    }
                    // Second attempt: the open-cap builder, which removes a cap of an extrusion.
                    // It is skipped next to a torus.
                    if (!IsUsableShellSolid(result) && hasRotationalSideOpenCandidate && !adjacentToroidal)
                    {
                        Solid rotationalCapResult = TryMakeExtrudedOpenCapShell(sourceShell, releaseFace, thickness);
                        if (AcceptSingleOpenShellResult(sourceShell, releaseFace, thickness, rotationalCapResult))
                        {
                            result = rotationalCapResult;
                        }
                    }
                    // When the shell has the open-cap layout but neither prism-based builder was
                    // accepted, the whole computation ends with null; MakeThick and the other
                    // fallbacks are not tried for this layout.
                    if (!IsUsableShellSolid(result) && hasRotationalSideOpenCandidate)
                    {
                        TraceShell("prismatic open-cap path failed; general MakeThick disabled for this extrusion");
                        return null;
                    }

                    // Shells containing curved faces or tori go to MakeThick on the open clone; a
                    // failure is only traced.
                    if (!IsUsableShellSolid(result) && (adjacentToroidal || hasTorusFaces || hasNonPlanarFaces))
                    {
                        try
                        {
                            attemptedGenericMakeThick = true;
                            TraceShell("MakeThick candidate: curved/non-planar");
                            // Same call and sign as every other MakeThick here; the result still
                            // has to pass AcceptSingleOpenShellResult.
                            Solid thickenedResult = clonedShell.MakeThick(-thickness, 0.0);
                            if (AcceptSingleOpenShellResult(sourceShell, releaseFace, thickness, thickenedResult))
                            {
                                result = thickenedResult;
                                genericMakeThickAccepted = true;
                            }
                        }
                        catch (Exception ex)
                        {
                            TraceShell("curved MakeThick failed: " + ex);
                        }
                    }
                    // An all-planar shell whose release face has curved edges but is not an
                    // extrusion side tries MakeThick too, for example a flat disc cap. This branch
                    // is not gated on result, so an accepted candidate from it replaces an earlier
                    // one.
                    if (!hasNonPlanarFaces && !hasTorusFaces && !adjacentToroidal && hasCurvedReleaseOutline && !hasExtrusionCaps)
                    {
                        try
                        {
                            attemptedGenericMakeThick = true;
                            TraceShell("MakeThick candidate: curved open cap");
                            Solid thickenedResult = clonedShell.MakeThick(-thickness, 0.0);
                            if (AcceptSingleOpenShellResult(sourceShell, releaseFace, thickness, thickenedResult))
                            {
                                result = thickenedResult;
                                genericMakeThickAccepted = true;
                            }
                        }
                        catch (Exception ex)
                        {
                            TraceShell("curved open cap MakeThick failed: " + ex);
                        }
                    }

                    // All-planar extrusion with the release face on a side: the side-open builder
                    // is tried (again) if nothing is usable yet.
                    if (!hasNonPlanarFaces && !hasTorusFaces && !adjacentToroidal && hasExtrusionCaps && !IsUsableShellSolid(result))
                    {
                        Solid sideOpenResult = TryMakeExtrudedSideOpenShell(targetSolid, sourceShell, releaseFace, thickness);
                        if (AcceptSingleOpenShellResult(sourceShell, releaseFace, thickness, sideOpenResult))
                        {
                            result = sideOpenResult;
                        }
                    }

                    // All-planar shells without tori: subtract an inset prism from the solid and
                    // keep the remainder.
                    if (!hasNonPlanarFaces && !hasTorusFaces && !adjacentToroidal && !IsUsableShellSolid(result))
                    {
                        Solid cavitySubtractResult = TryMakeCavitySubtractShellFallback(targetSolid, releaseFace, thickness);
                        if (AcceptSingleOpenShellResult(sourceShell, releaseFace, thickness, cavitySubtractResult))
                        {
                            result = cavitySubtractResult;
                        }
                    }

                    // Side-open builder for shells without detected caps, used only while nothing
                    // else succeeded.
                    if (!hasNonPlanarFaces && !hasTorusFaces && !adjacentToroidal && !IsUsableShellSolid(result) && !hasExtrusionCaps)
                    {
                        Solid sideOpenResult = TryMakeExtrudedSideOpenShell(targetSolid, sourceShell, releaseFace, thickness);
                        if (AcceptSingleOpenShellResult(sourceShell, releaseFace, thickness, sideOpenResult))
                        {
                            result = sideOpenResult;
                        }
                    }

                    // Last builder in the single-face chain: the extruded open cap.
                    if (!hasNonPlanarFaces && !hasTorusFaces && !adjacentToroidal && !IsUsableShellSolid(result))
                    {
                        Solid fallbackResult = TryMakeExtrudedOpenCapShell(sourceShell, releaseFace, thickness);
                        if (AcceptSingleOpenShellResult(sourceShell, releaseFace, thickness, fallbackResult))
                        {
                            result = fallbackResult;
                        }
                    }
                }
                else
                {
                    // Several release faces are handled only by the multi-face prismatic builder,
                    // which does not run AcceptSingleOpenShellResult; the generic checks below
                    // cover it.
                    result = TryMakePrismaticMultiOpenShell(sourceShell, releaseFaces, thickness);
                }

                // Stays false; together with attemptedGenericMakeThick it lets the generic
                // MakeThick run at most once.
                bool genericMakeThickAttemptedAfterPrimary = false;
                try
                {
                    // Generic MakeThick, run only if no candidate is usable and no MakeThick ran
                    // before.
                    if (!IsUsableShellSolid(result) && !genericMakeThickAttemptedAfterPrimary && !attemptedGenericMakeThick)
                    {
                        attemptedGenericMakeThick = true;
                        TraceShell("MakeThick candidate: generic");
                        result = clonedShell.MakeThick(-thickness, 0.0);
                        // A single-face result must pass the same acceptance as the other
                        // builders; a multi-face result counts as MakeThick-accepted when it is
                        // merely usable.
                        if (releaseFaces.Count == 1 && !AcceptSingleOpenShellResult(sourceShell, releaseFaces[0], thickness, result))
                        {
                            result = null;
                        }
                        else if (IsUsableShellSolid(result))
                        {
                            genericMakeThickAccepted = true;
                        }
                    }
                    else if (!IsUsableShellSolid(result) && attemptedGenericMakeThick)
                    {
                        TraceShell("generic MakeThick skipped: already attempted");
                    }
                }
                catch (Exception ex)
                {
                    // An exception from MakeThick is only traced; result keeps whatever was
                    // accepted earlier and the fallback below runs.
                    TraceShell("MakeThick failed, trying fallback: " + ex);
                    // Keep successful prism-based results and try post-hoc fallbacks.
                }
                // Planar sheet fallback, used only for a single release face when everything else
                // failed; its result is checked only by the validations that follow.
                if (!IsUsableShellSolid(result) && releaseFaces.Count == 1)
                {
                    result = TryMakePlanarShellFallback(sourceShell, releaseFaces[0], thickness);
                }

                // Repeated here because the multi-face, generic MakeThick and planar fallback
                // results did not go through AcceptSingleOpenShellResult.
                if (IsUsableShellSolid(result) && !IsResultInsideSourceExtent(sourceShell, result))
                {
                    TraceShell("rejected result outside source extent source=" + sourceShell.GetExtent(0.0).ToString() + " result=" + result.GetExtent(0.0).ToString());
                    result = null;
                }

                // A blind pocket must end in a planar floor at depth maxDepth − thickness; a
                // single-face result without that floor is discarded.
                if (IsUsableShellSolid(result) && releaseFaces.Count == 1)
                {
                    // RequiresInnerStopFace gives the floor plane; HasPlanarStopFace looks for a
                    // planar face lying on it.
                    if (RequiresInnerStopFace(sourceShell, releaseFaces[0], thickness, out GeoPoint stopLocation, out GeoVector stopNormal, out double stopTolerance) &&
                        !HasPlanarStopFace(result, stopLocation, stopNormal, stopTolerance))
                    {
                        result = null;
                    }
                }

                // A result in which some release face still appears unopened in its plane is
                // discarded.
                bool releaseFaceStillClosed = false;
                if (IsUsableShellSolid(result))
                {
                    TraceShell("release face validation start");
                    // Covers every release face, which matters for multi-face results that were
                    // never checked one face at a time.
                    releaseFaceStillClosed = HasAnyUnopenedReleaseFace(result, releaseFaces);
                    TraceShell("release face validation done=" + releaseFaceStillClosed);
                }
                if (IsUsableShellSolid(result) && releaseFaceStillClosed)
                {
                    TraceShell("rejected result: release face is still closed");
                    result = null;
                }
                // A rounded edge has a torus-like offset distance and an analytically distinct offset trim.
                // Accept only a result that actually created the expected additional toroidal source geometry.
                int sourceToroidalFaces = CountToroidalFaces(sourceShell);
                // Stays true, and so lets the result through, when the source has no torus.
                bool hasAddedToroidalOffsetFace = true;
                // The release face is passed only in the single-face case so the rounded-cap join
                // test in HasAddedToroidalOffsetFaces has a face to work from.
                if (IsUsableShellSolid(result) && sourceToroidalFaces > 0)
                {
                    TraceShell("toroidal offset validation start");
                    hasAddedToroidalOffsetFace = HasAddedToroidalOffsetFaces(
                        sourceShell,
                        result,
                        releaseFaces.Count == 1 ? releaseFaces[0] : null,
                        thickness);
                    TraceShell("toroidal offset validation done=" + hasAddedToroidalOffsetFace);
                }
                if (IsUsableShellSolid(result) && sourceToroidalFaces > 0 && !hasAddedToroidalOffsetFace)
                {
                    TraceShell("rejected result: rounded source face was not offset");
                    result = null;
                }

                // Same rule for every curved face type: a source with curved faces must gain more
                // curved faces, as offset copies, in the result.
                int sourceNonPlanarFaces = CountNonPlanarFaces(sourceShell);
                bool hasAddedNonPlanarOffsetFace = true;
                if (IsUsableShellSolid(result) && sourceNonPlanarFaces > 0)
                {
                    TraceShell("curved offset validation start");
                    hasAddedNonPlanarOffsetFace = HasAddedNonPlanarOffsetFaces(sourceShell, result);
                    TraceShell("curved offset validation done=" + hasAddedNonPlanarOffsetFace);
                }
                if (IsUsableShellSolid(result) && sourceNonPlanarFaces > 0 && !hasAddedNonPlanarOffsetFace)
                {
                    TraceShell("rejected result: curved source face was not offset");
                    result = null;
                }

                // Single-face results not produced by MakeThick may split the opening rim into
                // several faces; TryMergeOpeningPlaneRingFaces rebuilds it as one ring face when
                // the areas agree.
                if (IsUsableShellSolid(result) && releaseFaces.Count == 1 && !genericMakeThickAccepted)
                {
                    Solid mergedPlaneResult = TryMergeOpeningPlaneRingFaces(sourceShell, releaseFaces[0], thickness, result);
                    // The merged solid replaces the result only if it passes the full acceptance;
                    // otherwise the split version is kept.
                    if (IsUsableShellSolid(mergedPlaneResult) && AcceptSingleOpenShellResult(sourceShell, releaseFaces[0], thickness, mergedPlaneResult))
                    {
                        result = mergedPlaneResult;
                    }
                }

                TraceShellStage("final usable begin");
                // The final usability check is separate from earlier ones because the merge step
                // may have swapped the solid.
                bool finalUsable = IsUsableShellSolid(result);
                TraceShellStage("final usable end result=" + finalUsable);
                if (finalUsable)
                {
                    TraceShellStage("copy attributes begin");
                    // The new solid takes over the attributes of the target, not of the clone, so
                    // OnDone's replacement keeps them.
                    result.CopyAttributes(targetSolid);
                    TraceShellStage("copy attributes end");
                    return result;
                }
                return null;
            }
            catch (Exception)
            {
                // Any unexpected exception in the whole chain yields null, which OnDone reports as
                // a failed build.
                return null;
            }
        }
        /// <summary>
        /// Returns an open shell made of clones of every source face not matched by a release face,
        /// or null when nothing remains or an argument is null.
        /// </summary>
        static Shell CloneShellWithoutReleaseFaces(Shell sourceShell, List<Face> releaseFaces)
        {
            if (sourceShell == null || sourceShell.Faces == null || releaseFaces == null) return null;

            List<Face> retainedFaces = new List<Face>();
            for (int i = 0; i < sourceShell.Faces.Length; ++i)
            {
                Face sourceFace = sourceShell.Faces[i];
                // Matching uses IndexOfOpenFace, so release faces are excluded by geometry, not
                // just by reference.
                if (IndexOfOpenFace(releaseFaces, sourceFace) < 0) retainedFaces.Add(sourceFace);
            }
            if (retainedFaces.Count == 0) return null;
            // ClonePart copies the retained faces; MakeShell with false builds the open shell that
            // MakeThick receives.
            return Shell.MakeShell(sourceShell.ClonePart(retainedFaces).ToArray(), false);
        }
        /// <summary>
        /// Shared acceptance test for single-face candidates. The checks run in a fixed order and
        /// the first failure returns false: one usable shell, inside the source extent, valid face
        /// loops, a floor when one is required, offset tori, offset curved faces, and the release
        /// face actually opened.
        /// </summary>
        static bool AcceptSingleOpenShellResult(Shell sourceShell, Face openFace, double thickness, Solid result)
        {
            TraceShellStage("accept usable begin");
            // IsUsableShellSolid also rejects null, so a builder's null result fails here.
            if (!IsUsableShellSolid(result))
            {
                TraceShellStage("accept usable end result=false");
                TraceShell("rejected candidate: unusable solid");
                return false;
            }
            TraceShellStage("accept usable end result=true");

            TraceShellStage("accept extent begin");
            // A shell must never extend past the source; bulging candidates are rejected.
            if (!IsResultInsideSourceExtent(sourceShell, result))
            {
                TraceShellStage("accept extent end result=false");
                TraceShell("rejected candidate outside source extent");
                return false;
            }
            TraceShellStage("accept extent end result=true");

            TraceShellStage("accept face loops begin");
            // Face-local loop validation is delegated to BRepOffsetTrim; its detail output is
            // discarded.
            if (!HasValidCandidateFaceLoops(result))
            {
                TraceShellStage("accept face loops end result=false");
                TraceShell("rejected candidate: invalid face-local loops");
                return false;
            }
            TraceShellStage("accept face loops end result=true");

            TraceShellStage("accept stop face begin");
            // A floor is required only for planar release faces that are not the side of an
            // extrusion and have enough depth.
            if (RequiresInnerStopFace(sourceShell, openFace, thickness, out GeoPoint stopLocation, out GeoVector stopNormal, out double stopTolerance) &&
                !HasPlanarStopFace(result, stopLocation, stopNormal, stopTolerance))
            {
                TraceShellStage("accept stop face end result=false");
                TraceShell("rejected candidate: missing inner stop face");
                return false;
            }
            TraceShellStage("accept stop face end result=true");

            // Sources with tori must gain new tori, or a collapsed round cap join, for the
            // candidate to count as a real offset.
            if (CountToroidalFaces(sourceShell) > 0 &&
                !HasAddedToroidalOffsetFaces(sourceShell, result, openFace, thickness))
            {
                TraceShell("rejected candidate: rounded source face was not offset");
                return false;
            }
            if (CountNonPlanarFaces(sourceShell) > 0 &&
                !HasAddedNonPlanarOffsetFaces(sourceShell, result))
            {
                TraceShell("rejected candidate: curved source face was not offset");
                return false;
            }
            // Last check: the candidate must not keep a face that still closes the release plane.
            if (HasUnopenedReleaseFace(result, openFace))
            {
                TraceShell("rejected candidate: release face is still closed");
                return false;
            }
            TraceShell("accepted candidate faces=" + result.Shells[0].Faces.Length.ToString());
            return true;
        }
        static bool HasValidCandidateFaceLoops(Solid result)
        {
            // The message string names this caller in the validator's trace output.
            return BRepOffsetTrim.ValidateSolidCandidate(result, "shell command candidate", TraceShell, out _);
        }
        /// <summary>
        /// Writes a diagnostic line to standard error only when the shell trace environment
        /// variable is "1" or "true" in any letter case. Every exception is swallowed so tracing
        /// cannot change a result.
        /// </summary>
        static void TraceShell(string message)
        {
            try
            {
                string value = Environment.GetEnvironmentVariable("IXVITO_TRACE_SHELL");
                if (value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase))
                {
                    Console.Error.WriteLine("[Shell] " + message);
                }
            }
            catch { }
        }
        /// <summary>
        /// Tests whether the result fits inside the source's box with a small tolerance. If the
        /// plain boxes disagree, both shapes are sampled and the tighter sampled boxes decide.
        /// </summary>
        static bool IsResultInsideSourceExtent(Shell sourceShell, Solid result)
        {
            if (sourceShell == null || result == null) return false;
            BoundingCube sourceExtent = sourceShell.GetExtent(0.0);
            BoundingCube resultExtent = result.GetExtent(0.0);
            // Empty extents never count as inside.
            if (sourceExtent.IsEmpty || resultExtent.IsEmpty) return false;

            // Tolerance is the larger of Precision.eps·1000 and 1e-6 of the source size; a source
            // of size 500 allows 5e-4 outside each side when eps is small.
            double tol = Math.Max(Precision.eps * 1000.0, sourceExtent.Size * 1E-06);
            bool extentInside = IsExtentInside(sourceExtent, resultExtent, tol);
            // A hollowed tangent-arc body can have a bounding box slightly larger than a tilted source
            // even when all sampled material is inside the source. Do not reject those conservative boxes.
            if (extentInside) return true;

            // The sampled boxes use vertices, edge points and points inside faces, so they follow
            // the real geometry more closely than GetExtent.
            if (TryGetTrimmedShellSampleExtent(sourceShell, out BoundingCube sourceSampleExtent) &&
                TryGetTrimmedResultSampleExtent(result, out BoundingCube resultSampleExtent))
            {
                TraceShell("extent conservative result=" + resultExtent.ToString() +
                    " sampledSource=" + sourceSampleExtent.ToString() + " sampledResult=" + resultSampleExtent.ToString());
                return IsExtentInside(sourceSampleExtent, resultSampleExtent, tol);
            }

            // If sampling fails for either shape the result is rejected.
            return false;
        }
        /// <summary>
        /// Axis-by-axis containment of inner in outer, widened by the tolerance on all six sides.
        /// </summary>
        static bool IsExtentInside(BoundingCube outer, BoundingCube inner, double tolerance)
        {
            return inner.Xmin >= outer.Xmin - tolerance &&
                inner.Xmax <= outer.Xmax + tolerance &&
                inner.Ymin >= outer.Ymin - tolerance &&
                inner.Ymax <= outer.Ymax + tolerance &&
                inner.Zmin >= outer.Zmin - tolerance &&
                inner.Zmax <= outer.Zmax + tolerance;
        }
        /// <summary>
        /// Merges the sampled boxes of every shell in the result. Returns false when there are no
        /// shells, no sample, or sampling throws.
        /// </summary>
        static bool TryGetTrimmedResultSampleExtent(Solid result, out BoundingCube extent)
        {
            extent = BoundingCube.EmptyBoundingCube;
            if (result?.Shells == null) return false;
            bool hasSample = false;
            try
            {
                for (int i = 0; i < result.Shells.Length; ++i)
                {
                    if (TryGetTrimmedShellSampleExtent(result.Shells[i], out BoundingCube shellExtent))
                    {
                        extent.MinMax(shellExtent);
                        hasSample = true;
                    }
                }
            }
            catch { return false; }
            return hasSample && !extent.IsEmpty;
        }
        /// <summary>
        /// Builds a box from points that lie on the shell: every vertex, 33 points per edge curve
        /// (parameters 0, 1/32, …, 1), the points of a 13×13 parameter grid that fall inside each
        /// face's area, and one inner point per face. Faces with no surface or area are skipped,
        /// and an exception makes the whole call return false.
        /// </summary>
        static bool TryGetTrimmedShellSampleExtent(Shell shell, out BoundingCube extent)
        {
            extent = BoundingCube.EmptyBoundingCube;
            Face[] faces = shell?.Faces;
            if (faces == null) return false;
            bool hasSample = false;
            try
            {
                for (int i = 0; i < faces.Length; ++i)
                {
                    Face face = faces[i];
                    // Faces without a surface or a parameter area cannot be sampled and are
                    // skipped.
                    if (face?.Surface == null || face.Area == null) continue;
                    foreach (Vertex vertex in face.Vertices)
                    {
                        extent.MinMax(vertex.Position);
                        hasSample = true;
                    }
                    foreach (Edge edge in face.AllEdges)
                    {
                        ICurve curve = edge?.Curve3D;
                        if (curve == null) continue;
                        // Curve parameters run from 0 to 1, so i0/32 walks each edge in 32 equal
                        // parameter steps.
                        for (int i0 = 0; i0 <= 32; ++i0)
                        {
                            extent.MinMax(curve.PointAt((double)i0 / 32.0));
                            hasSample = true;
                        }
                    }

                    // Grid sampling uses the bounding rectangle of the face's 2D area; empty,
                    // infinite or invalid rectangles are skipped.
                    BoundingRect area = face.Area.GetExtent();
                    if (!area.IsEmpty() && !area.IsInfinite && !area.IsInvalid())
                    {
                        // Grid points outside the trimmed area are discarded by Contains, so holes
                        // and concave parts add no points.
                        for (int i0 = 0; i0 <= 12; ++i0)
                        {
                            double u = area.Left + area.Width * i0 / 12.0;
                            for (int i1 = 0; i1 <= 12; ++i1)
                            {
                                double v = area.Bottom + area.Height * i1 / 12.0;
                                GeoPoint2D p = new GeoPoint2D(u, v);
                                if (face.Area.Contains(p, true))
                                {
                                    extent.MinMax(face.Surface.PointAt(p));
                                    hasSample = true;
                                }
                            }
                        }
                    }
                    // One guaranteed interior point per face, so a face whose grid points all fell
                    // outside still contributes a sample.
                    GeoPoint2D interior = face.Area.GetSomeInnerPoint();
                    extent.MinMax(face.Surface.PointAt(interior));
                    hasSample = true;
                }
            }
            catch { return false; }
            // True only when at least one point was added and the box is not empty.
            return hasSample && !extent.IsEmpty;
        }

        /// <summary>
        /// Builds a shell for several planar release faces. The largest opening becomes the cap; a
        /// prism cutter is extruded inward from it; and the result is assembled from the remaining
        /// source faces, one rim ring per release face and the cutter faces that do not lie on an
        /// opening plane. Null on any failure.
        /// </summary>
        static Solid TryMakePrismaticMultiOpenShell(Shell sourceShell, List<Face> releaseFaces, double thickness)
        {
            // At least two release faces are required; single faces go through the other builders.
            if (sourceShell == null || releaseFaces == null || releaseFaces.Count <= 1 || thickness <= 0.0) return null;
            // Only all-planar shells are handled here.
            if (CountNonPlanarFaces(sourceShell) > 0) return null;

            // Reference set, valid because the release faces are already mapped to the shell's own
            // face objects.
            HashSet<Face> releaseFaceSet = new HashSet<Face>(releaseFaces);
            // The cap face sets the extrusion direction and depth of the cutter.
            Face capFace = ChooseMultiOpenCapFace(releaseFaces);
            if (!(capFace?.Surface is PlaneSurface capPlane)) return null;
            if (!GetFacePlane(capFace, out Plane capPlaneGeometry)) return null;

            // Inset of the cap opening. Edges shared with another release face are not inset, so
            // openings that meet stay joined.
            SimpleShape capShape = MakeReleaseOpeningShape(capFace, releaseFaceSet, thickness);
            if (capShape == null || capShape.Empty) return null;

            // Tolerance is the larger of Precision.eps and 1e-7 of the shell size.
            BoundingCube extent = sourceShell.GetExtent(0.0);
            double tol = Math.Max(Precision.eps, extent.Size * 1E-07);
            GeoPoint2D capCenter = capFace.Area.GetExtent().GetCenter();
            // The surface normal at the centre of the cap's parameter box serves as outward; the
            // plane normal is used if it is degenerate.
            GeoVector outward = capFace.Surface.GetNormal(capCenter);
            if (outward.IsNullVector()) outward = capPlaneGeometry.Normal;
            outward.NormIfNotNull();
            GeoVector inward = -outward;

            // Depth is the largest distance of any vertex beyond the cap plane along inward,
            // measured from 0, so vertices on the outward side never count.
            double maxDepth = 0.0;
            foreach (Vertex vertex in sourceShell.Vertices)
            {
                double d = (vertex.Position - capPlaneGeometry.Location) * inward;
                if (d > maxDepth) maxDepth = d;
            }
            // There must be room for a floor: for example with depth 40 and thickness 5 the cutter
            // is 35 long, but a depth of 5 or less gives null.
            if (maxDepth <= thickness + tol) return null;

            // Cutter profile on a clone of the cap plane with the inset shape.
            Face capCavityFace = MakeFacePreservingCurves(capPlane.Clone(), capShape);
            if (capCavityFace == null || !capCavityFace.CheckConsistency()) return null;

            // The cutter runs from the cap plane inward for depth minus thickness, leaving a floor
            // of exactly thickness.
            GeoVector extrusion = (maxDepth - thickness) * inward;
            // MakePrism with false; only a single-shell solid is accepted.
            Solid cutter = Make3D.MakePrism(capCavityFace, extrusion, null, false) as Solid;
            if (cutter == null || cutter.Shells == null || cutter.Shells.Length != 1) return null;

            Shell cutterShell = cutter.Shells[0];
            // The cutter's faces become cavity walls, so their orientation is reversed before they
            // join the result.
            cutterShell.ReverseOrientation();

            // Every release face must be planar, because its plane is used to discard cutter faces
            // lying on an opening.
            Plane[] releasePlanes = new Plane[releaseFaces.Count];
            for (int i = 0; i < releaseFaces.Count; ++i)
            {
                if (!GetFacePlane(releaseFaces[i], out releasePlanes[i])) return null;
            }

            // Source faces other than release faces are cloned unchanged.
            List<Face> candidateFaces = new List<Face>();
            for (int i = 0; i < sourceShell.Faces.Length; ++i)
            {
                if (releaseFaceSet.Contains(sourceShell.Faces[i])) continue;
                if (!(sourceShell.Faces[i].Clone() is Face clonedSourceFace)) return null;
                candidateFaces.Add(clonedSourceFace);
            }
            for (int i = 0; i < releaseFaces.Count; ++i)
            {
                // The cap reuses its already computed inset; every other release face is inset
                // with the same shared-edge rule.
                SimpleShape opening = ReferenceEquals(releaseFaces[i], capFace)
                    ? capShape
                    : MakeReleaseOpeningShape(releaseFaces[i], releaseFaceSet, thickness);
                if (opening == null || opening.Empty) return null;
                // The rim ring is the release face minus its opening, built on the release face's
                // own plane.
                List<Face> ringFaces = MakeOpenCapRingFaces(releaseFaces[i], opening);
                if (ringFaces == null || ringFaces.Count == 0) return null;
                candidateFaces.AddRange(ringFaces);
            }

            // Cutter faces whose extent centre lies on an opening plane, such as its cap on the
            // cap plane, are left out because the openings and rims replace them.
            for (int i = 0; i < cutterShell.Faces.Length; ++i)
            {
                Face cutterFace = cutterShell.Faces[i];
                if (IsFaceOnAnyOpeningPlane(cutterFace, releasePlanes, tol)) continue;
                if (!(cutterFace.Clone() is Face clonedCutterFace)) return null;
                candidateFaces.Add(clonedCutterFace);
            }

            // MakeSolidFromFaces tries to connect and sew the faces into one closed shell.
            Solid result = MakeSolidFromFaces(candidateFaces);
            if (!IsUsableShellSolid(result)) return null;
            return result;
        }
        /// <summary>
        /// Picks the planar release face with the largest triangulated area; faces with holes count
        /// double. For example a face of area 40 with a hole (weighted 80) beats a plain face of
        /// area 70. Non-planar faces are skipped, and null is returned when none is planar.
        /// </summary>
        static Face ChooseMultiOpenCapFace(List<Face> releaseFaces)
        {
            Face candidate = null;
            double bestArea = double.MinValue;
            for (int i = 0; i < releaseFaces.Count; ++i)
            {
                Face face = releaseFaces[i];
                if (face == null || !(face.Surface is PlaneSurface)) continue;
                double area = GetTriangulatedFaceArea(face);
                if (face.HoleCount > 0) area *= 2.0;
                if (area > bestArea)
                {
                    candidate = face;
                    bestArea = area;
                }
            }
            return candidate;
        }
        /// <summary>
        /// True when the centre of the face's extent lies within 100·precision of any of the
        /// planes. Exceptions count as false.
        /// </summary>
        static bool IsFaceOnAnyOpeningPlane(Face face, Plane[] planes, double precision)
        {
            if (face == null || planes == null) return false;
            try
            {
                GeoPoint center = face.GetExtent(0.0).GetCenter();
                for (int i = 0; i < planes.Length; ++i)
                {
                    if (Math.Abs(planes[i].Distance(center)) <= precision * 100.0) return true;
                }
            }
            catch { }
            return false;
        }
        /// <summary>
        /// Computes the opening shape inside a planar release face. Edges shared with another
        /// release face get no inset, so neighbouring openings meet; all other edges are inset by
        /// thickness. Falls back to a uniform inset when no edge is shared or the outline has fewer
        /// than three segments.
        /// </summary>
        static SimpleShape MakeReleaseOpeningShape(Face face, HashSet<Face> releaseSet, double thickness)
        {
            // Non-planar faces and faces with no area give null.
            if (!(face?.Surface is PlaneSurface plane) || face.Area == null || face.Area.Empty) return null;
            Curve2D.ICurve2D[] outlineSegments = face.Area.Outline.GetClonedSegments();
            if (outlineSegments == null || outlineSegments.Length == 0) return null;

            // A two-curve B-rep face, such as a round opening boundary, has no distinct adjacent bounded
            // polygon vertices.  Straight-segment metric insetting supersamples it and therefore
            // misshapes the source circle/ellipse.  Work directly on the analytic boundary and recover
            // the exact inset for its closed form.
            if (outlineSegments.Length < 3)
            {
                // One- or two-segment outlines, such as a full circle, always use the uniform
                // inset.
                return MakeInnerOffsetShape(face, thickness);
            }

            // One flag per outline segment, true where the segment lies on an edge toward another
            // release face.
            bool[] sharedWithRelease = GetSharedReleaseOutlineSegments(face, releaseSet, outlineSegments);
            bool hasSharedRelease = false;
            for (int i = 0; i < sharedWithRelease.Length; ++i)
            {
                if (sharedWithRelease[i])
                {
                    hasSharedRelease = true;
                    break;
                }
            }
            // No shared edge: the uniform inset is the exact answer.
            if (!hasSharedRelease) return MakeInnerOffsetShape(face, thickness);

            GeoPoint2D extentCenter = face.Area.GetExtent().GetCenter();
            // Lengths of the plane's u and v direction vectors, used to turn parameter units into
            // model units so the inset distance is measured in model space.
            double uScale = plane.UDirection(extentCenter).Length;
            double vScale = plane.VDirection(extentCenter).Length;
            if (uScale <= Precision.eps || vScale <= Precision.eps) return null;

            try
            {
                // Scales u and v so that one 2D unit equals one model unit; the inverse maps the
                // inset shape back to parameters.
                ModOp2D metricOp = new ModOp2D(uScale, 0.0, 0.0, 0.0, vScale, 0.0);
                ModOp2D inverseMetricOp = metricOp.GetInverse();
                SimpleShape metricSource = face.Area.GetModified(metricOp);
                metricSource = NormalizeCircularEllipseArcs(metricSource);
                Curve2D.ICurve2D[] metricOutline = metricSource.Outline.GetClonedSegments();
                // The per-segment flags are matched to segments by index, so the scaled outline
                // must keep the same segment count; otherwise null.
                if (metricOutline == null || metricOutline.Length != sharedWithRelease.Length) return null;

                // The variable inset works in model units; the result is mapped back to parameter
                // space.
                SimpleShape metricInset = MakeVariableInsetShape(metricSource, metricOutline, sharedWithRelease, thickness);
                if (metricInset == null || metricInset.Empty) return null;
                return metricInset.GetModified(inverseMetricOp);
            }
            catch
            {
                return null;
            }
        }
        /// <summary>
        /// Returns one flag per outline segment: true when the segment's midpoint, placed on the
        /// surface, lies within 100·tol of an outline edge whose other face is a release face. All
        /// false if any input is missing.
        /// </summary>
        static bool[] GetSharedReleaseOutlineSegments(Face face, HashSet<Face> releaseSet, Curve2D.ICurve2D[] outlineSegments)
        {
            bool[] result = new bool[outlineSegments.Length];
            if (face == null || releaseSet == null || outlineSegments == null) return result;
            Edge[] outlineEdges = face.OutlineEdges;
            if (outlineEdges == null || outlineEdges.Length == 0) return result;

            BoundingCube extent = face.GetExtent(0.0);
            // Tolerance is the larger of Precision.eps and 1e-7 of the face size (size 1 when
            // empty), so the test scales with the model.
            double tol = Math.Max(Precision.eps, (extent.IsEmpty ? 1.0 : extent.Size) * 1E-07);
            for (int i = 0; i < outlineSegments.Length; ++i)
            {
                Curve2D.ICurve2D curve2d = outlineSegments[i];
                if (curve2d == null) continue;
                GeoPoint samplePosition;
                // Segments whose midpoint cannot be evaluated keep the default false.
                try { samplePosition = face.Surface.PointAt(curve2d.PointAt(0.5)); }
                catch { continue; }
                for (int edgeIndex = 0; edgeIndex < outlineEdges.Length; ++edgeIndex)
                {
                    Edge edge = outlineEdges[edgeIndex];
                    if (edge == null || edge.Curve3D == null) continue;
                    Face other = edge.OtherFace(face);
                    // Only edges toward another release face can mark a segment as shared.
                    if (other == null || !releaseSet.Contains(other)) continue;
                    try
                    {
                        if (edge.Curve3D.DistanceTo(samplePosition) <= tol * 100.0)
                        {
                            result[i] = true;
                            break;
                        }
                    }
                    catch { }
                }
            }
            return result;
        }
        /// <summary>
        /// Insets a straight-edged outline while keeping segments flagged as boundary in place.
        /// Holes are offset uniformly, the outline is tried with both offset signs, and the larger
        /// valid candidate wins, so the result does not depend on the outline's winding.
        /// </summary>
        static SimpleShape MakeVariableInsetShape(SimpleShape metricSource, Curve2D.ICurve2D[] metricOutline, bool[] boundarySegments, double thickness)
        {
            if (metricSource == null || metricSource.Empty || metricOutline == null || boundarySegments == null) return null;
            if (metricOutline.Length != boundarySegments.Length || metricOutline.Length < 3) return null;

            // Holes stay as an empty array when the source has none.
            Border[] existingHoles = new Border[0];
            if (metricSource.NumHoles > 0)
            {
                // Holes are grown through the uniform inset of the whole shape; the hole count
                // must survive unchanged.
                SimpleShape offsetHoles = MakeInnerOffsetShape(metricSource, thickness);
                if (offsetHoles == null || offsetHoles.Empty || offsetHoles.NumHoles != metricSource.NumHoles) return null;
                existingHoles = offsetHoles.Holes;
            }

            SimpleShape best = null;
            double bestArea = 0.0;
            // One sign moves edges inward for this winding and the other outward; the outward
            // candidate fails the containment checks.
            TryVariableInsetCandidate(metricSource, metricOutline, boundarySegments, existingHoles, thickness, ref best, ref bestArea);
            TryVariableInsetCandidate(metricSource, metricOutline, boundarySegments, existingHoles, -thickness, ref best, ref bestArea);
            return best;
        }
        /// <summary>
        /// Builds one inset polygon: each edge line moves along its left normal by signedThickness,
        /// or by 0 for a flagged edge, and each corner becomes the intersection of its two moved
        /// neighbours. Accepts only a smaller polygon inside the source and keeps it when its area
        /// beats best.
        /// </summary>
        static void TryVariableInsetCandidate(
            SimpleShape metricSource,
            Curve2D.ICurve2D[] metricOutline,
            bool[] boundarySegments,
            Border[] holes,
            double signedThickness,
            ref SimpleShape best,
            ref double bestArea)
        {
            int segmentCount = metricOutline.Length;
            GeoPoint2D[] points = new GeoPoint2D[segmentCount];
            GeoVector2D[] directions = new GeoVector2D[segmentCount];
            for (int i = 0; i < segmentCount; ++i)
            {
                // Only polygons made of straight Line2D segments are handled; any curve ends the
                // attempt.
                if (!(metricOutline[i] is Curve2D.Line2D)) return;
                points[i] = metricOutline[i].StartPoint;
                GeoVector2D direction = metricOutline[i].EndPoint - metricOutline[i].StartPoint;
                if (direction.Length <= Precision.eps) return;
                direction.Norm();
                directions[i] = direction;
            }

            GeoPoint2D[] newPoints = new GeoPoint2D[segmentCount];
            // Example: square (0,0),(10,0),(10,10),(0,10) with t=1. The corner at (0,0) joins the
            // moved left edge x=1 and the moved bottom edge y=1, giving (1,1); if the left edge is
            // flagged, x=0 gives (0,1).
            for (int i = 0; i < segmentCount; ++i)
            {
                int previous = (i + segmentCount - 1) % segmentCount;
                GeoVector2D previousNormal = new GeoVector2D(-directions[previous].y, directions[previous].x);
                GeoVector2D currentNormal = new GeoVector2D(-directions[i].y, directions[i].x);
                // Flagged segments keep offset 0, so the shell wall is left out along edges that
                // border another opening.
                double previousOffset = boundarySegments[previous] ? 0.0 : signedThickness;
                double currentOffset = boundarySegments[i] ? 0.0 : signedThickness;
                GeoPoint2D previousPoint = points[previous] + previousOffset * previousNormal;
                GeoPoint2D currentPoint = points[i] + currentOffset * currentNormal;
                // For parallel neighbours, such as a vertex in the middle of a straight run, the
                // point moves along the combined offset direction by |t|, or stays put when both
                // offsets are 0.
                if (!IntersectLines2D(previousPoint, directions[previous], currentPoint, directions[i], out GeoPoint2D intersection))
                {
                    GeoVector2D bisector = previousOffset * previousNormal + currentOffset * currentNormal;
                    if (bisector.Length <= Precision.eps) newPoints[i] = points[i];
                    else
                    {
                        bisector.Norm();
                        newPoints[i] = points[i] + Math.Abs(signedThickness) * bisector;
                    }
                }
                else
                {
                    newPoints[i] = intersection;
                }
            }

            // Consecutive corners become the straight edges of the inset outline.
            Curve2D.ICurve2D[] lines = new Curve2D.ICurve2D[segmentCount];
            for (int i = 0; i < segmentCount; ++i)
            {
                lines[i] = new Curve2D.Line2D(newPoints[i], newPoints[(i + 1) % segmentCount]);
            }

            try
            {
                // Border built from the lines; any construction error is caught below and the
                // candidate is dropped.
                Border border = new Border(lines, true, false);
                SimpleShape candidate = holes != null && holes.Length > 0
                    ? new SimpleShape(border, holes)
                    : new SimpleShape(border);
                if (candidate == null || candidate.Empty) return;

                // The candidate must have positive area and be strictly smaller than the source;
                // an outward or degenerate offset fails here.
                double candidateArea = Math.Abs(candidate.Area);
                double sourceArea = Math.Abs(metricSource.Area);
                if (candidateArea <= Precision.eps || candidateArea >= sourceArea - Precision.eps) return;

                BoundingRect sourceBounds = metricSource.GetExtent();
                // Bounds tolerance is 1e-6 of the larger side of the source box, at least
                // Precision.eps.
                double boundsTol = Math.Max(Precision.eps, Math.Max(sourceBounds.Right - sourceBounds.Left, sourceBounds.Top - sourceBounds.Bottom) * 1E-06);
                for (int i = 0; i < newPoints.Length; ++i)
                {
                    // Each corner and each edge midpoint must lie in the source box and in the
                    // source shape.
                    if (!IsPointInsideSourceBoundsAndShape(metricSource, sourceBounds, boundsTol, newPoints[i])) return;
                    if (!IsPointInsideSourceBoundsAndShape(metricSource, sourceBounds, boundsTol, lines[i].PointAt(0.5))) return;
                }
                // The grown holes must also lie inside the source.
                if (holes != null)
                {
                    for (int i = 0; i < holes.Length; ++i)
                    {
                        if (!IsBorderInsideShape(metricSource, holes[i])) return;
                    }
                }

                // Of the two signed attempts, the larger valid area is kept.
                if (candidateArea > bestArea)
                {
                    best = candidate;
                    bestArea = candidateArea;
                }
            }
            catch { }
        }
        /// <summary>
        /// Returns the plane of a planar face and whether it is valid; for non-planar faces it
        /// returns false with XYPlane in plane.
        /// </summary>
        static bool GetFacePlane(Face face, out Plane plane)
        {
            plane = Plane.XYPlane;
            if (!(face?.Surface is PlaneSurface planeSurface)) return false;
            plane = planeSurface.Plane;
            return plane.IsValid();
        }
        /// <summary>
        /// A solid counts as usable when it has exactly one shell, no open edges apart from pole
        /// edges, no non-manifold face boundary, and the shell passes CheckConsistency.
        /// Inconsistent faces are listed in the trace before false is returned.
        /// </summary>
        static bool IsUsableShellSolid(Solid solid)
        {
            if (solid == null || solid.Shells == null || solid.Shells.Length != 1)
            {
                TraceShell("usable check failed: null or shell count");
                return false;
            }
            Shell shell = solid.Shells[0];
            if (shell == null)
            {
                TraceShell("usable check failed: null shell");
                return false;
            }
            TraceShellStage("usable open edges begin");
            // Both counts are read for the trace; only the count excluding poles decides.
            int openEdges = shell.OpenEdges.Length;
            int openEdgesExceptPoles = shell.OpenEdgesExceptPoles.Length;
            TraceShellStage("usable open edges end count=" + openEdges + " exceptPoles=" + openEdgesExceptPoles);
            TraceShellStage("usable closed begin");
            // IsClosed is read only for the trace message.
            bool isClosed = shell.IsClosed;
            TraceShellStage("usable closed end result=" + isClosed);
            if (openEdgesExceptPoles != 0)
            {
                TraceShell("usable check failed: open=" + openEdges.ToString() +
                    " exceptPoles=" + openEdgesExceptPoles.ToString() + " closed=" + isClosed.ToString());
                return false;
            }
            TraceShellStage("usable non-manifold begin");
            // An edge shared by more than two faces makes the shell unusable.
            bool myHasNonManifold = Shell.HasNonManifoldFaceBoundary(shell);
            TraceShellStage("usable non-manifold end result=" + myHasNonManifold);
            if (myHasNonManifold)
            {
                TraceShell("usable check failed: non-manifold boundary");
                return false;
            }
            try
            {
                TraceShellStage("usable consistency begin");
                // Consistency is the final test; an exception during it counts as failure.
                bool consistent = shell.CheckConsistency();
                TraceShellStage("usable consistency end result=" + consistent);
                if (!consistent)
                {
                    TraceShell("usable check failed: consistency false");
                    // Diagnostics only: each face is checked on its own so the trace names the
                    // faulty ones.
                    Face[] badFaces = shell.Faces;
                    for (int i = 0; i < badFaces.Length; ++i)
                    {
                        bool faceConsistent = false;
                        try { faceConsistent = badFaces[i] != null && badFaces[i].CheckConsistency(); }
                        catch { faceConsistent = false; }
                        if (!faceConsistent)
                        {
                            TraceShell("  inconsistent face[" + i.ToString() + "] surface=" + (badFaces[i]?.Surface?.GetType().Name ?? "null") + " outline=" + (badFaces[i]?.OutlineEdges?.Length ?? 0).ToString() + " holes=" + (badFaces[i]?.HoleCount ?? 0).ToString());
                        }
                    }
                }
                return consistent;
            }
            catch (Exception ex)
            {
                TraceShell("usable check failed: consistency exception " + ex.GetType().Name + ": " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Opens several planar faces one after another with the open-cap builder, each step
        /// working on the previous result. Each rotation of the face order is tried, and the first
        /// rotation whose final result is usable is returned.
        /// </summary>
        static Solid TryMakeSequentialOpenCapShell(Solid sourceSolid, Shell sourceShell, List<Face> releaseFaces, double thickness)
        {
            if (sourceSolid == null || sourceShell == null || releaseFaces == null || releaseFaces.Count <= 1 || thickness <= 0.0) return null;

            // For faces A,B,C the orders tried are A,B,C then B,C,A then C,A,B.
            for (int reversePass = 0; reversePass < releaseFaces.Count; ++reversePass)
            {
                Solid current = null;
                for (int step = 0; step < releaseFaces.Count; ++step)
                {
                    // Modulo wraps the index so each rotation visits every face exactly once.
                    int index = (reversePass + step) % releaseFaces.Count;
                    Face releaseFace = releaseFaces[index];
                    if (releaseFace == null || !(releaseFace.Surface is PlaneSurface)) return null;

                    Shell shell;
                    Face releaseFaceOnShell;
                    // The first step works on the source; later steps must find the release face
                    // again on the new shell because its face objects are new.
                    if (step == 0)
                    {
                        shell = sourceShell;
                        releaseFaceOnShell = releaseFace;
                    }
                    else
                    {
                        if (current == null || current.Shells == null || current.Shells.Length != 1) break;
                        shell = current.Shells[0];
                        // Matched by plane: the coplanar face nearest to the source face's centre.
                        releaseFaceOnShell = FindMatchingPlanarFace(shell, releaseFace);
                        if (releaseFaceOnShell == null) break;
                    }

                    // Any failing step breaks out and the next rotation starts from scratch.
                    current = TryMakeExtrudedOpenCapShell(shell, releaseFaceOnShell, thickness);
                    if (!IsUsableShellSolid(current)) break;
                }

                if (IsUsableShellSolid(current)) return current;
            }
            return null;
        }
        /// <summary>
        /// Finds the face of a shell lying in the same plane as sourceFace whose extent centre is
        /// nearest to sourceFace's. Null if sourceFace is not planar or no coplanar face exists.
        /// </summary>
        static Face FindMatchingPlanarFace(Shell shell, Face sourceFace)
        {
            if (shell == null || sourceFace == null || !GetFacePlane(sourceFace, out Plane sourcePlane)) return null;
            BoundingCube extent = shell.GetExtent(0.0);
            // Tolerance is the larger of Precision.eps and 1e-7 of the shell size;
            // SamePlanarGeometry allows 100 times that in distance.
            double tol = Math.Max(Precision.eps, (extent.IsEmpty ? 1.0 : extent.Size) * 1E-07);
            GeoPoint sourceCenter = sourceFace.GetExtent(0.0).GetCenter();
            Face best = null;
            double bestDistance = double.MaxValue;
            Face[] faces = shell.Faces;
            for (int i = 0; i < faces.Length; ++i)
            {
                if (!GetFacePlane(faces[i], out Plane facePlane)) continue;
                if (!SamePlanarGeometry(sourcePlane, facePlane, tol)) continue;
                GeoPoint faceCenter = faces[i].GetExtent(0.0).GetCenter();
                // Distance between extent centres decides between several coplanar faces.
                double distance = faceCenter | sourceCenter;
                if (distance < bestDistance)
                {
                    best = faces[i];
                    bestDistance = distance;
                }
            }
            return best;
        }
        /// <summary>
        /// Two planes coincide when their normals are parallel in either direction and plane1
        /// passes within 100·precision of plane2's location.
        /// </summary>
        static bool SamePlanarGeometry(Plane plane1, Plane plane2, double precision)
        {
            GeoVector n1 = plane1.Normal;
            GeoVector n2 = plane2.Normal;
            if (n1.IsNullVector() || n2.IsNullVector()) return false;
            n1.Norm();
            n2.Norm();
            // |n1·n2| ≥ 0.999999 allows roughly 0.08 degrees of tilt; opposite normals still
            // match.
            if (Math.Abs(n1 * n2) < 0.999999) return false;
            return Math.Abs(plane1.Distance(plane2.Location)) <= precision * 100.0;
        }
        /// <summary>
        /// Returns the face's plane moved by distance along the surface normal at the centre of its
        /// parameter box, keeping the plane's axes. A negative distance moves against that normal.
        /// </summary>
        static Plane OffsetFacePlane(Face face, double distance)
        {
            Plane basePlane = ((PlaneSurface)face.Surface).Plane;
            GeoPoint2D center = face.Area.GetExtent().GetCenter();
            GeoVector normal = face.Surface.GetNormal(center);
            // A degenerate normal at the centre falls back to the plane normal.
            if (normal.IsNullVector()) normal = basePlane.Normal;
            normal.NormIfNotNull();
            return new Plane(basePlane.Location + distance * normal, basePlane.DirectionX, basePlane.DirectionY);
        }
        /// <summary>
        /// Removes consecutive points closer than Precision.eps and drops a last point equal to the
        /// first, so a closed polygon given with a repeated start is handled.
        /// </summary>
        static GeoPoint[] CleanPolygon(GeoPoint[] points)
        {
            List<GeoPoint> cleaned = new List<GeoPoint>();
            for (int i = 0; i < points.Length; ++i)
            {
                if (cleaned.Count == 0 || (cleaned[cleaned.Count - 1] | points[i]) > Precision.eps) cleaned.Add(points[i]);
            }
            // A closing duplicate would otherwise create a zero-length edge.
            if (cleaned.Count > 1 && (cleaned[0] | cleaned[cleaned.Count - 1]) < Precision.eps) cleaned.RemoveAt(cleaned.Count - 1);
            return cleaned.ToArray();
        }
        /// <summary>
        /// Builds a planar face bounded by straight edges through the points. Null for fewer than
        /// three distinct points, collinear points, or a boundary that stays inconsistent in both
        /// traversal directions.
        /// </summary>
        static Face MakePlanarFace(params GeoPoint[] points)
        {
            points = CleanPolygon(points);
            if (points.Length < 3) return null;
            // When the points do not share a common plane within the library's test, the plane
            // through the first non-collinear triple is used.
            if (!PlaneRef.FindCommonPlane(points, out Plane plane))
            {
                bool found = false;
                // a^b is the cross product; a null result means points 0, i and i+1 are collinear.
                for (int i = 1; i < points.Length - 1; ++i)
                {
                    GeoVector a = points[i] - points[0];
                    GeoVector b = points[i + 1] - points[0];
                    if (!(a ^ b).IsNullVector())
                    {
                        plane = new Plane(points[0], points[i], points[i + 1]);
                        found = true;
                        break;
                    }
                }
                if (!found) return null;
            }

            // Each edge is built with this same face on both sides and the line's projection onto
            // the plane as its 2D curve.
            Face face = Face.Construct();
            PlaneSurface surface = new PlaneSurface(plane);
            Edge[] edges = new Edge[points.Length];
            for (int i = 0; i < points.Length; ++i)
            {
                GeoPoint p1 = points[i];
                GeoPoint p2 = points[(i + 1) % points.Length];
                Line line = Line.MakeLine(p1, p2);
                edges[i] = new Edge(face, line, face, surface.GetProjectedCurve(line, 0.0), true);
            }
            // The face takes the plane surface and the outline edges, with no holes.
            face.Set(surface, edges, null, false, true);
            if (!face.CheckConsistency())
            {
                // This fallback exists for faces whose forward boundary traversal is reversed.
                // Reversing an invalid boundary leaves it invalid, so retain the candidate only when valid.
                Array.Reverse(points);
                face = Face.Construct();
                surface = new PlaneSurface(plane);
                edges = new Edge[points.Length];
                for (int i = 0; i < points.Length; ++i)
                {
                    GeoPoint p1 = points[i];
                    GeoPoint p2 = points[(i + 1) % points.Length];
                    Line line = Line.MakeLine(p1, p2);
                    edges[i] = new Edge(face, line, face, surface.GetProjectedCurve(line, 0.0), true);
                }
                face.Set(surface, edges, null, false, true);
            }
            // Null when neither traversal direction gives a consistent face.
            if (!face.CheckConsistency()) return null;
            return face;
        }
        /// <summary>
        /// Hollows an all-planar single-shell solid by subtracting an inset prism from a clone. The
        /// prism starts just outside the release face and stops thickness short of the far side.
        /// The largest usable remainder is returned only if the opening is really open and a floor
        /// exists at the expected depth.
        /// </summary>
        static Solid TryMakeCavitySubtractShellFallback(Solid sourceSolid, Face openFace, double thickness)
        {
            if (sourceSolid == null || sourceSolid.Shells == null || sourceSolid.Shells.Length != 1) return null;
            // A release face with holes is not handled here.
            if (openFace == null || openFace.HoleCount != 0 || thickness <= 0.0) return null;
            if (!GetFacePlane(openFace, out Plane openPlane)) return null;

            Shell sourceShell = sourceSolid.Shells[0];
            // All faces must be planar, and the release face must have straight edges and no
            // adjacent torus.
            if (CountNonPlanarFaces(sourceShell) > 0) return null;
            Face openFaceOnSource = FindCanonicalFace(sourceShell, openFace);
            if (HasCurvedOutline(openFaceOnSource)) return null;
            if (HasAdjacentToroidalFace(openFaceOnSource)) return null;
            BoundingCube sourceExtent = sourceShell.GetExtent(0.0);
            double tol = Math.Max(Precision.eps, sourceExtent.Size * 1E-07);
            // Inward is the direction in which the shell reaches deepest from the release plane;
            // maxDepth is that reach.
            if (!TryGetOpenFaceDirections(sourceShell, openFaceOnSource, openPlane, out GeoVector outward, out GeoVector inward, out double maxDepth)) return null;

            // The solid must be deeper than the wall; for example a depth of 10 with thickness 10
            // gives null.
            if (maxDepth <= thickness + tol) return null;

            PlaneSurface openSurface = openFaceOnSource.Surface as PlaneSurface;
            // Opening outline inset by thickness in model units.
            SimpleShape innerShape = MakeInnerOffsetShape(openFaceOnSource, thickness);
            if (innerShape == null || innerShape.Empty) return null;

            // Start the tool slightly outside the opening face so the subtraction cuts through it.
            PlaneSurface toolSurface = new PlaneSurface(
                openSurface.Location + tol * outward,
                openSurface.DirectionX,
                openSurface.DirectionY,
                openSurface.Normal);
            // Tool profile on the shifted plane; it must be consistent.
            Face toolFace = Face.MakeFace(toolSurface, innerShape.Clone());
            if (toolFace == null || !toolFace.CheckConsistency()) return null;

            // The tool runs from tol outside to tol beyond maxDepth − thickness. Example: depth 50
            // and thickness 4 cut to 46 along inward, leaving a floor of 4.
            GeoVector extrusion = (maxDepth - thickness + tol * 2.0) * inward;
            Solid cavityTool = Make3D.MakePrism(toolFace, extrusion, null, false) as Solid;
            if (cavityTool == null || cavityTool.Shells == null || cavityTool.Shells.Length == 0) return null;

            // The subtraction works on a clone so targetSolid is left as it was.
            Solid solidClone = sourceSolid.Clone() as Solid;
            if (solidClone == null) return null;

            try
            {
                // Subtract can return several pieces; the largest usable one is taken.
                Solid[] remainders = Solid.Subtract(solidClone, cavityTool);
                // ChooseUsableShellResult returns null when no piece is usable, and the helpers
                // below then return null or false for it.
                Solid best = ChooseUsableShellResult(remainders);
                // A remainder in which the release plane is still covered means the tool missed
                // the opening.
                if (HasUnopenedReleaseFace(best, openFaceOnSource)) return null;
                if (HasAdjacentToroidalFace(openFaceOnSource) &&
                    !HasAddedToroidalOffsetFaces(sourceShell, best))
                {
                    return null;
                }
                // The floor plane lies at depth maxDepth − thickness along inward; example: 46 for
                // depth 50 and thickness 4.
                GeoPoint stopLocation = openPlane.Location + (maxDepth - thickness) * inward;
                // Floor tolerance is the larger of 1000·tol and 1e-4 of the thickness.
                double stopTolerance = Math.Max(tol * 1000.0, thickness * 1E-04);
                // Without a planar face at that depth the remainder is rejected.
                if (!HasPlanarStopFace(best, stopLocation, inward, stopTolerance)) return null;
                return best;
            }
            catch (Exception)
            {
                return null;
            }
        }
        /// <summary>
        /// Among the usable candidates, returns the one with the largest extent size; null when
        /// none is usable or the array is empty.
        /// </summary>
        static Solid ChooseUsableShellResult(Solid[] candidates)
        {
            if (candidates == null || candidates.Length == 0) return null;
            Solid best = null;
            double bestSize = double.MinValue;
            for (int i = 0; i < candidates.Length; ++i)
            {
                Solid candidate = candidates[i];
                if (!IsUsableShellSolid(candidate)) continue;
                // Extent size is the only ranking, so the largest piece beats smaller fragments.
                double size = candidate.GetExtent(0.0).Size;
                if (size > bestSize)
                {
                    best = candidate;
                    bestSize = size;
                }
            }
            return best;
        }
        /// <summary>
        /// Finds the unit direction pointing into the material from a planar release face, plus the
        /// deepest vertex distance along it. The outward normal of the face is a first guess, but
        /// the side on which the vertices actually lie decides.
        /// </summary>
        static bool TryGetOpenFaceDirections(Shell sourceShell, Face openFace, Plane openPlane, out GeoVector outward, out GeoVector inward, out double maxDepth)
        {
            outward = GeoVector.NullVector;
            inward = GeoVector.NullVector;
            maxDepth = 0.0;
            if (sourceShell == null || openFace == null || sourceShell.Vertices == null || sourceShell.Vertices.Length == 0) return false;

            GeoVector faceNormal = GeoVector.NullVector;
            try
            {
                GeoPoint2D center = openFace.Area.GetExtent().GetCenter();
                faceNormal = openFace.Surface.GetNormal(center);
            }
            catch
            {
            }
            // If the normal at the area centre cannot be evaluated, the plane normal is used.
            if (faceNormal.IsNullVector()) faceNormal = openPlane.Normal;
            if (faceNormal.IsNullVector()) return false;
            // OrientedOutward tells whether the surface normal points out of the solid; it is
            // flipped when it does not.
            if (!openFace.OrientedOutward) faceNormal = -faceNormal;
            faceNormal.NormIfNotNull();
            GeoVector candidateInward = -faceNormal;

            // Depth on the presumed inside, against the outward normal.
            double minDepth = GetMaxShellDepth(sourceShell, openPlane.Location, candidateInward);
            double maxCandidateDepth = GetMaxShellDepth(sourceShell, openPlane.Location, faceNormal);
            // Depth tolerance is the larger of Precision.eps·1000 and 1e-6 of that depth (or of
            // 1).
            double depthTol = Math.Max(Precision.eps * 1000.0, Math.Max(minDepth, 1.0) * 1E-06);
            // Only when the vertices reach clearly further along the outward normal is that side
            // taken as inward. Example: opening at z=0, solid down to z=−30, outward +z: depth 30
            // along −z against 0 along +z, so inward is −z.
            if (maxCandidateDepth > minDepth + depthTol)
            {
                inward = faceNormal;
                maxDepth = maxCandidateDepth;
            }
            else
            {
                inward = candidateInward;
                maxDepth = minDepth;
            }
            // A zero depth means a flat or degenerate shell; false.
            if (inward.IsNullVector() || maxDepth <= Precision.eps) return false;
            inward.NormIfNotNull();
            outward = -inward;
            return true;
        }
        /// <summary>
        /// Largest signed distance of any shell vertex from origin along direction. Starts at 0, so
        /// it never returns a negative value.
        /// </summary>
        static double GetMaxShellDepth(Shell sourceShell, GeoPoint origin, GeoVector direction)
        {
            if (sourceShell == null || sourceShell.Vertices == null || direction.IsNullVector()) return 0.0;
            // Vertices behind the origin contribute nothing.
            double max = 0.0;
            for (int i = 0; i < sourceShell.Vertices.Length; ++i)
            {
                double d = (sourceShell.Vertices[i].Position - origin) * direction;
                if (d > max) max = d;
            }
            return max;
        }
        /// <summary>
        /// Looks for a planar face whose extent centre lies within tolerance of the stop plane and
        /// whose normal is parallel to stopNormal in either direction. Faces that throw during the
        /// test are skipped.
        /// </summary>
        static bool HasPlanarStopFace(Solid solid, GeoPoint stopLocation, GeoVector stopNormal, double tolerance)
        {
            if (solid == null || solid.Shells == null || solid.Shells.Length != 1) return false;
            if (stopNormal.IsNullVector()) return false;
            stopNormal.NormIfNotNull();
            Face[] faces = solid.Shells[0].Faces;
            for (int i = 0; i < faces.Length; ++i)
            {
                if (!(faces[i].Surface is PlaneSurface)) continue;
                try
                {
                    BoundingCube extent = faces[i].GetExtent(0.0);
                    GeoPoint center = extent.GetCenter();
                    // Distance of the face centre from the stop plane, measured along the unit
                    // normal.
                    if (Math.Abs((center - stopLocation) * stopNormal) > tolerance) continue;
                    if (!TryGetFaceNormal(faces[i], out GeoVector normal)) continue;
                    // |normal·stopNormal| must be within 1e-4 of 1.
                    if (Math.Abs(Math.Abs(normal * stopNormal) - 1.0) > 1E-04) continue;
                    return true;
                }
                catch
                {
                    continue;
                }
            }
            return false;
        }
        /// <summary>
        /// Tests whether the result still covers a planar release face. A result face counts as
        /// covering it if it lies in the same plane, has at least 95% of its area and is centred
        /// nearby, unless one of its holes lies inside the release face and no other coplanar face
        /// fills that hole. Only the first such result face decides.
        /// </summary>
        static bool HasUnopenedReleaseFace(Solid solid, Face releaseFace)
        {
            if (solid == null || releaseFace == null || solid.Shells == null || solid.Shells.Length != 1) return false;
            // Non-planar release faces cannot be tested and count as open.
            if (!GetFacePlane(releaseFace, out Plane releasePlane)) return false;

            // A zero triangulated area (failed triangulation) also counts as open.
            double releaseArea = GetTriangulatedFaceArea(releaseFace);
            if (releaseArea <= Precision.eps) return false;
            BoundingCube releaseExtent = releaseFace.GetExtent(0.0);
            // Tolerance is the larger of Precision.eps and 1e-7 of the release face size.
            double tol = Math.Max(Precision.eps, releaseExtent.Size * 1E-07);

            Face[] resultFaces = solid.Shells[0].Faces;
            for (int i = 0; i < resultFaces.Length; ++i)
            {
                Face face = resultFaces[i];
                if (!GetFacePlane(face, out Plane facePlane)) continue;
                // Only faces in the release plane are candidates.
                if (!SamePlanarGeometry(releasePlane, facePlane, tol)) continue;

                double area = GetTriangulatedFaceArea(face);
                // Faces below 95% of the release area, such as an opening rim, are ignored.
                if (area < releaseArea * 0.95) continue;
                // The centre must lie within the larger of 1000·tol and 1e-5 of the release size.
                if ((releaseExtent.GetCenter() | face.GetExtent(0.0).GetCenter()) >
                    Math.Max(tol * 1000.0, releaseExtent.Size * 1E-05)) continue;

                // A hole through the covering face is an opening only if it lies inside the
                // release face and is not filled by another coplanar face.
                foreach (var hole in face.Area.Holes)
                {
                    GeoPoint2D holeCenter = hole.Extent.GetCenter();
                    // Holes whose box centre is not inside the hole itself, as can happen with
                    // concave holes, are skipped.
                    if (hole.GetPosition(holeCenter) != Border.Position.Inside) continue;
                    GeoPoint samplePoint = face.Surface.PointAt(holeCenter);
                    // The hole's centre is tested in 3D against the release face.
                    if (!releaseFace.Contains(samplePoint, false)) continue;

                    // Another coplanar face covering the same point means the hole is filled and
                    // the opening is still closed.
                    bool hasMatchingSideFace = Array.Exists(resultFaces, f =>
                        GetFacePlane(f, out Plane p) &&
                        SamePlanarGeometry(releasePlane, p, tol) &&
                        f.Contains(samplePoint, true));
                    // An unfilled hole inside the release face proves the opening exists.
                    if (!hasMatchingSideFace) return false;
                }

                // A covering face with no open hole means the release face is still closed.
                return true;
            }
            return false;
        }
        /// <summary>
        /// True when any outline edge of the face borders a toroidal face, meaning a rounded edge
        /// at the opening.
        /// </summary>
        static bool HasAdjacentToroidalFace(Face face)
        {
            if (face == null || face.OutlineEdges == null) return false;
            foreach (Edge edge in face.OutlineEdges)
            {
                Face other = edge?.OtherFace(face);
                if (other?.Surface is ToroidalSurface) return true;
            }
            return false;
        }
        /// <summary>
        /// True when any outline edge is not straight, either in 3D (not a Line) or in the face's
        /// parameter space (not a Line2D). Edges that throw while fetching the 2D curve are
        /// skipped.
        /// </summary>
        static bool HasCurvedOutline(Face face)
        {
            if (face == null || face.OutlineEdges == null) return false;
            foreach (Edge edge in face.OutlineEdges)
            {
                if (edge == null) continue;
                // A null 3D curve does not count as curved by itself; the 2D check below still
                // runs.
                if (edge.Curve3D != null && !(edge.Curve3D is Line)) return true;
                try
                {
                    ICurve2D curve2d = edge.Curve2D(face);
                    if (curve2d != null && !(curve2d is Line2D)) return true;
                }
                catch { }
            }
            return false;
        }
        /// <summary>
        /// True when any of the release faces is still closed in the solid according to
        /// HasUnopenedReleaseFace.
        /// </summary>
        static bool HasAnyUnopenedReleaseFace(Solid solid, List<Face> releaseFaces)
        {
            if (releaseFaces == null) return false;
            for (int i = 0; i < releaseFaces.Count; ++i)
            {
                if (HasUnopenedReleaseFace(solid, releaseFaces[i])) return true;
            }
            return false;
        }
        /// <summary>
        /// True when any release face has a toroidal neighbour; false for a null list.
        /// </summary>
        static bool AnyReleaseFaceHasAdjacentToroidalFace(List<Face> releaseFaces)
        {
            if (releaseFaces == null) return false;
            for (int i = 0; i < releaseFaces.Count; ++i)
            {
                if (HasAdjacentToroidalFace(releaseFaces[i])) return true;
            }
            return false;
        }
        /// <summary>
        /// Counts toroidal faces; null entries and faces without a surface are skipped, and a null
        /// shell counts 0.
        /// </summary>
        static int CountToroidalFaces(Shell shell)
        {
            if (shell == null || shell.Faces == null) return 0;
            int count = 0;
            Face[] faces = shell.Faces;
            for (int i = 0; i < faces.Length; ++i)
            {
                if (faces[i]?.Surface is ToroidalSurface) ++count;
            }
            return count;
        }
        /// <summary>
        /// Counts faces whose surface exists and is not a plane; cylinders, tori, spheres and any
        /// other surface all count.
        /// </summary>
        static int CountNonPlanarFaces(Shell shell)
        {
            if (shell == null || shell.Faces == null) return 0;
            int count = 0;
            Face[] faces = shell.Faces;
            for (int i = 0; i < faces.Length; ++i)
            {
                if (faces[i]?.Surface != null && !(faces[i].Surface is PlaneSurface)) ++count;
            }
            return count;
        }
        /// <summary>
        /// Counts cylindrical faces; used to confirm that a result gained an offset cylinder.
        /// </summary>
        static int CountCylindricalFaces(Shell shell)
        {
            if (shell == null || shell.Faces == null) return 0;
            int count = 0;
            Face[] faces = shell.Faces;
            for (int i = 0; i < faces.Length; ++i)
            {
                if (faces[i]?.Surface is CylindricalSurface) ++count;
            }
            return count;
        }
        /// <summary>
        /// Counts spherical faces; used to reject results that gain spheres.
        /// </summary>
        static int CountSphericalFaces(Shell shell)
        {
            if (shell == null || shell.Faces == null) return 0;
            int count = 0;
            Face[] faces = shell.Faces;
            for (int i = 0; i < faces.Length; ++i)
            {
                if (faces[i]?.Surface is SphericalSurface) ++count;
            }
            return count;
        }
        /// <summary>
        /// True only for a non-empty shell whose every face is a plane or a cylinder; a face
        /// without a surface makes it false.
        /// </summary>
        static bool HasOnlyPlanarAndCylindricalFaces(Shell shell)
        {
            if (shell == null || shell.Faces == null || shell.Faces.Length == 0) return false;
            for (int i = 0; i < shell.Faces.Length; ++i)
            {
                ISurface surface = shell.Faces[i]?.Surface;
                if (!(surface is PlaneSurface) && !(surface is CylindricalSurface)) return false;
            }
            return true;
        }
        /// <summary>
        /// Extrusion test with no faces excluded.
        /// </summary>
        static bool HasOnlyPlanarAndOpenNormalExtrusionFaces(Shell shell, Plane openPlane)
        {
            return HasOnlyPlanarAndOpenNormalExtrusionFacesExceptCaps(shell, openPlane, null);
        }
        /// <summary>
        /// Tests whether the shell is a straight extrusion along the opening plane's normal: every
        /// planar face is either parallel to the normal (a side) or perpendicular to it and lying
        /// at the nearest or farthest vertex depth (a cap), and every curved face is a linear
        /// extrusion or cylinder along the normal. Faces in boreBottoms are skipped.
        /// </summary>
        static bool HasOnlyPlanarAndOpenNormalExtrusionFacesExceptCaps(
            Shell shell,
            Plane openPlane,
            HashSet<Face> boreBottoms)
        {
            if (shell == null || shell.Faces == null || shell.Faces.Length == 0) return false;
            GeoVector openNormal = openPlane.Normal;
            if (openNormal.IsNullVector()) return false;
            openNormal.NormIfNotNull();

            // The range of vertex depths along the normal marks where the two caps must lie.
            double minPlane = double.MaxValue;
            double maxPlane = double.MinValue;
            Vertex[] vertices = shell.Vertices;
            for (int i = 0; i < vertices.Length; ++i)
            {
                double d = (vertices[i].Position - openPlane.Location) * openNormal;
                if (!double.IsFinite(d)) return false;
                minPlane = Math.Min(minPlane, d);
                maxPlane = Math.Max(maxPlane, d);
            }
            // Cap tolerance is the larger of Precision.eps and 1e-8 of the depth range; a depth
            // range of 40 allows 4e-7.
            double capTolerance = Math.Max(Precision.eps, (maxPlane - minPlane) * 1E-08);
            // A flat shell with no extent along the normal is not an extrusion.
            if (maxPlane - minPlane <= capTolerance) return false;

            for (int i = 0; i < shell.Faces.Length; ++i)
            {
                // Bore bottoms found by CanMakeExtrudedOpenCapShell sit at an intermediate depth
                // and would fail the cap test.
                if (boreBottoms != null && boreBottoms.Contains(shell.Faces[i])) continue;
                ISurface surface = shell.Faces[i]?.Surface;
                if (surface is PlaneSurface planeSurface)
                {
                    // Near 0 means the plane contains the extrusion direction; near 1 means it is
                    // a cap.
                    double oppositeCapAlignment = Math.Abs(planeSurface.Normal.Normalized * openNormal);
                    // Side walls parallel to the extrusion pass.
                    if (oppositeCapAlignment < 1.0E-08) continue;
                    // Any tilt between side and cap fails the test.
                    if (!double.IsFinite(oppositeCapAlignment) || oppositeCapAlignment < 1.0 - 1.0E-08) return false;

                    // A cap must sit at the minimum or maximum depth within capTolerance.
                    double location = (planeSurface.Location - openPlane.Location) * openNormal;
                    // A plane at an intermediate depth, such as a step, is not part of a plain
                    // extrusion.
                    if (Math.Abs(location - minPlane) > capTolerance && Math.Abs(location - maxPlane) > capTolerance) return false;
                    continue;
                }

                // Linear extrusion surfaces must run along the opening normal, in either
                // direction.
                if (surface is SurfaceOfLinearExtrusion linearSurface)
                {
                    GeoVector extrusion = linearSurface.Direction;
                    if (extrusion.IsNullVector() || !Precision.SameDirection(extrusion, openNormal, false)) return false;
                    continue;
                }

                // Cylinders must have their axis along the opening normal, in either direction.
                if (surface is CylindricalSurface cylinder)
                {
                    GeoVector axis = cylinder.Axis;
                    if (axis.IsNullVector() || !Precision.SameDirection(axis, openNormal, false)) return false;
                    continue;
                }

                // Any other surface type, such as a torus or sphere, fails the test.
                return false;
            }
            return true;
        }
        /// <summary>
        /// Decides whether the open-cap builder applies: the shell is a plain extrusion along the
        /// opening normal, or a collapsed round cap, or an opening with holes that lead into bores
        /// ending in planar bottoms at depth maxDepth − wallThickness, which are then excluded from
        /// the extrusion test.
        /// </summary>
        static bool CanMakeExtrudedOpenCapShell(Shell shell, Face openFace, double wallThickness)
        {
            if (shell == null || openFace == null || wallThickness <= 0.0 || !double.IsFinite(wallThickness)) return false;
            if (!GetFacePlane(openFace, out Plane openPlane)) return false;
            // Plain extrusion perpendicular to the release face.
            if (HasOnlyPlanarAndOpenNormalExtrusionFaces(shell, openPlane)) return true;
            // Layouts recognized by CollapsedRoundCapShell also qualify.
            if (CollapsedRoundCapShell.CanCreate(shell, openFace, wallThickness)) return true;
            // The bore case needs holes in the release face.
            if (openFace.HoleCount == 0) return false;
            // Fails without a direction into the material.
            if (!TryGetOpenFaceDirections(shell, openFace, openPlane, out GeoVector outward, out GeoVector inward, out double maxDepth)) return false;

            double planeTolerance = Math.Max(Precision.eps, maxDepth * 1E-08);
            // The bottoms must leave room for the wall.
            if (maxDepth <= wallThickness + planeTolerance) return false;
            // Point on the plane at which a bore bottom must lie: maxDepth − wallThickness along
            // inward from the release plane.
            GeoPoint boreBottomPoint = openPlane.Location + (maxDepth - wallThickness) * inward;
            var holeFaceSet = new HashSet<Face>();
            // For each hole, the faces across its edges are the bore walls, and the faces beyond
            // those walls are candidate bottoms.
            for (int holeIndex = 0; holeIndex < openFace.HoleCount; ++holeIndex)
            {
                var boreBottomCandidates = new HashSet<Face>();
                // A hole edge without a face on the other side, or one leading back to the release
                // face, rules the layout out.
                foreach (Edge edge in openFace.HoleEdges(holeIndex))
                {
                    Face boreFace = edge.OtherFace(openFace);
                    if (boreFace == null || boreFace == openFace) return false;
                    boreBottomCandidates.Add(boreFace);
                }

                // Faces beyond the bore walls, excluding the release face and the walls
                // themselves.
                var continuationCandidates = new HashSet<Face>();
                foreach (Face boreFace in boreBottomCandidates)
                {
                    foreach (Edge edge in boreFace.AllEdges)
                    {
                        Face candidate = edge.OtherFace(boreFace);
                        if (candidate == null) return false;
                        if (candidate == openFace || boreBottomCandidates.Contains(candidate)) continue;
                        continuationCandidates.Add(candidate);
                    }
                }

                // The bore's exterior continuation is the only face allowed besides the selected
                // opening and the toroidal cap. Never subtract the exterior annulus/torus itself.
                if (continuationCandidates.Count != 1) continue;
                foreach (Face candidate in continuationCandidates)
                {
                    // A bore bottom is a planar face without holes lying on the expected floor
                    // plane within planeTolerance.
                    if (!(candidate.Surface is PlaneSurface plane) ||
                        candidate.HoleCount != 0 ||
                        Math.Abs((plane.Location - boreBottomPoint) * inward) > planeTolerance) continue;
                    if (!TryGetFaceNormal(candidate, out GeoVector normal)) continue;
                    // Its normal must point the same way as outward, within 1e-8.
                    if (normal * outward < 1.0 - 1.0E-08) continue;
                    // The bottom may touch only bore wall faces; a face with no outline edges
                    // never qualifies.
                    bool coversOnlyBoreBottom = candidate.OutlineEdges.Length != 0;
                    foreach (Edge edge in candidate.AllEdges)
                    {
                        if (!boreBottomCandidates.Contains(edge.OtherFace(candidate)))
                        {
                            coversOnlyBoreBottom = false;
                            break;
                        }
                    }
                    // Accepted bottoms are collected and excluded from the extrusion test below.
                    if (coversOnlyBoreBottom) holeFaceSet.Add(candidate);
                }
            }
            // At least one bore bottom must be found and the rest of the shell must be an
            // extrusion along the opening normal.
            return holeFaceSet.Count > 0 &&
                HasOnlyPlanarAndOpenNormalExtrusionFacesExceptCaps(shell, openPlane, holeFaceSet);
        }
        /// <summary>
        /// Accepts a curved side-open result when source and result contain only planes and
        /// cylinders, the result gained both curved faces and cylinders, and no extra tori or
        /// spheres appeared. The source must have at least one curved face.
        /// </summary>
        static bool IsCleanPrismaticCurvedSideOpenCandidate(Shell sourceShell, Solid result)
        {
            if (sourceShell == null || result == null || result.Shells == null || result.Shells.Length != 1) return false;
            Shell resultShell = result.Shells[0];
            if (CountNonPlanarFaces(sourceShell) <= 0) return false;
            if (!HasOnlyPlanarAndCylindricalFaces(sourceShell)) return false;
            if (!HasOnlyPlanarAndCylindricalFaces(resultShell)) return false;
            if (!HasAddedNonPlanarOffsetFaces(sourceShell, result)) return false;
            // The result must have strictly more cylinders than the source, as its offset walls.
            if (CountCylindricalFaces(resultShell) <= CountCylindricalFaces(sourceShell)) return false;
            if (CountToroidalFaces(resultShell) > CountToroidalFaces(sourceShell)) return false;
            if (CountSphericalFaces(resultShell) > CountSphericalFaces(sourceShell)) return false;
            return true;
        }
        /// <summary>
        /// True when the source has no tori, or the result has more tori than the source, or
        /// CollapsedRoundCapShell finds an offset join for the release face and thickness. The
        /// optional arguments are needed only for that last test.
        /// </summary>
        static bool HasAddedToroidalOffsetFaces(
            Shell sourceShell,
            Solid result,
            Face openFace = null,
            double thickness = 0.0)
        {
            if (sourceShell == null || result == null || result.Shells == null || result.Shells.Length != 1) return false;
            int sourceCount = CountToroidalFaces(sourceShell);
            if (sourceCount <= 0) return true;
            // Short-circuit: the join test runs only when the torus count did not grow.
            return CountToroidalFaces(result.Shells[0]) > sourceCount ||
                CollapsedRoundCapShell.HasOffsetJoin(sourceShell, openFace, thickness, result);
        }
        /// <summary>
        /// True when the source has no curved faces, or the result has strictly more curved faces
        /// than the source.
        /// </summary>
        static bool HasAddedNonPlanarOffsetFaces(Shell sourceShell, Solid result)
        {
            if (sourceShell == null || result == null || result.Shells == null || result.Shells.Length != 1) return false;
            int sourceCount = CountNonPlanarFaces(sourceShell);
            if (sourceCount <= 0) return true;
            // Only the count is compared; which faces were added is not checked.
            return CountNonPlanarFaces(result.Shells[0]) > sourceCount;
        }
        /// <summary>
        /// Decides whether a result must contain a planar floor and where it lies: for a planar
        /// release face that is not the side of an extrusion and is deeper than thickness, the
        /// floor plane sits maxDepth − thickness along inward.
        /// </summary>
        static bool RequiresInnerStopFace(Shell sourceShell, Face openFace, double thickness, out GeoPoint stopLocation, out GeoVector stopNormal, out double tolerance)
        {
            stopLocation = GeoPoint.Origin;
            stopNormal = GeoVector.NullVector;
            tolerance = Precision.eps;
            if (sourceShell == null || openFace == null || thickness <= 0.0) return false;
            if (!(openFace.Surface is PlaneSurface)) return false;
            // Side openings of an extrusion have no floor.
            if (TryFindExtrusionCapFaces(sourceShell, openFace, out _, out _, out GeoVector extrusion)) return false;
            if (!GetFacePlane(openFace, out Plane openPlane)) return false;

            BoundingCube extent = sourceShell.GetExtent(0.0);
            double tol = Math.Max(Precision.eps, extent.Size * 1E-07);
            if (!TryGetOpenFaceDirections(sourceShell, openFace, openPlane, out _, out GeoVector inward, out double maxDepth)) return false;
            // No floor is required when the shell is not deeper than the wall plus tolerance.
            if (maxDepth <= thickness + tol) return false;

            stopNormal = inward;
            // Example: release plane at z=0, inward −z, depth 30 and thickness 3 put the floor at
            // z=−27.
            stopLocation = openPlane.Location + (maxDepth - thickness) * inward;
            // Tolerance is the larger of 1000·tol and 1e-4 of the thickness.
            tolerance = Math.Max(tol * 1000.0, thickness * 1E-04);
            return true;
        }
        /// <summary>
        /// Uniform inset of a planar face by thickness, with the sampled polygon fallback allowed.
        /// </summary>
        static SimpleShape MakeInnerOffsetShape(Face face, double thickness)
        {
            return MakeInnerOffsetShape(face, thickness, true);
        }
        /// <summary>
        /// Insets a planar face's area by thickness measured in model units. The parameter space is
        /// scaled so the offset distance is metric, the inset is mapped back, and unscaled
        /// offsetting is used if this fails. Null for non-planar or empty faces.
        /// </summary>
        static SimpleShape MakeInnerOffsetShape(Face face, double thickness, bool allowSampledFallback)
        {
            if (!(face?.Surface is PlaneSurface plane)) return null;
            SimpleShape source = face.Area;
            if (source == null || source.Empty) return null;
            TraceShell("inner offset start segments=" + source.Outline.Count.ToString() +
                " area=" + Math.Abs(source.Area).ToString("R") +
                " distance=" + thickness.ToString("R") +
                " sampled=" + allowSampledFallback.ToString());

            GeoPoint2D center = source.GetExtent().GetCenter();
            // Lengths of the u and v direction vectors at the area centre; a plane with unit axes
            // gives 1 and leaves the shape unchanged.
            double uScale = plane.UDirection(center).Length;
            double vScale = plane.VDirection(center).Length;
            if (uScale > Precision.eps && vScale > Precision.eps)
            {
                try
                {
                    // Scales x by uScale and y by vScale with no translation; the inverse brings
                    // the result back to parameters.
                    ModOp2D metricOp = new ModOp2D(uScale, 0.0, 0.0, 0.0, vScale, 0.0);
                    ModOp2D inverseMetricOp = metricOp.GetInverse();
                    SimpleShape metricSource = source.GetModified(metricOp);
                    metricSource = NormalizeCircularEllipseArcs(metricSource);
                    SimpleShape metricOffset = MakeInnerOffsetShape(metricSource, thickness);
                    // The sampled fallback turns curves into straight segments; it is disabled for
                    // curved openings, where an exact offset is required.
                    if (allowSampledFallback && (metricOffset == null || metricOffset.Empty)) metricOffset = MakeSampledInnerOffsetShape(metricSource, thickness);
                    if (metricOffset != null && !metricOffset.Empty)
                    {
                        return metricOffset.GetModified(inverseMetricOp);
                    }
                }
                catch (Exception ex)
                {
                    TraceShell("metric inner offset failed: " + ex.GetType().Name + ": " + ex.Message);
                }
            }
            // Reached when the scales are degenerate, scaling threw, or no offset succeeded; the
            // unscaled area is offset directly.
            return MakeInnerOffsetShape(source, thickness);
        }

        /// <summary>
        /// Polygon fallback for an inward offset: the outline is sampled into points, each edge is
        /// moved by distance, and corners are intersected. Both signs are tried and the larger
        /// valid result wins. Null for an empty shape, a distance of 0 or less, or fewer than three
        /// points.
        /// </summary>
        static SimpleShape MakeSampledInnerOffsetShape(SimpleShape source, double distance)
        {
            if (source == null || source.Empty || distance <= 0.0) return null;
            List<GeoPoint2D> points = new List<GeoPoint2D>();
            foreach (Curve2D.ICurve2D curve in source.Outline.Segments)
            {
                if (curve == null) continue;
                // Lines give one piece; curves give at least 4 pieces, or their length divided by
                // twice the distance. Example: an arc of length 31.4 at distance 2 gives
                // ceil(7.85) = 8 pieces.
                int pieces = curve is Curve2D.Line2D ? 1 : Math.Max(4, (int)Math.Ceiling(curve.Length / Math.Max(distance * 2.0, Precision.eps)));
                for (int i = 0; i <= pieces; ++i)
                {
                    // The start of each later curve is skipped because it repeats the previous
                    // curve's end.
                    if (points.Count > 0 && i == 0) continue;
                    GeoPoint2D point = curve.PointAt((double)i / (double)pieces);
                    if (points.Count == 0 || (points[points.Count - 1] | point) > Precision.eps) points.Add(point);
                }
            }
            // Do not count the duplicated closing endpoint as a segment. A rectangle has four
            // polygon segments; counting its repeated start point as a fifth corner would produce
            // a degenerate zero-length edge.
            if (points.Count > 2 && (points[0] | points[points.Count - 1]) < Precision.eps) points.RemoveAt(points.Count - 1);
            if (points.Count < 3) return null;

            // The sign of the polygon's area gives its winding, which fixes which normal points
            // inward.
            double signedArea = GeoPoint2D.Area(points.ToArray());
            if (Math.Abs(signedArea) <= Precision.eps) return null;
            // +1 for one winding and −1 for the other, applied to the left normals.
            double sourceOrientation = signedArea > 0.0 ? 1.0 : -1.0;
            GeoVector2D[] directions = new GeoVector2D[points.Count];
            for (int i = 0; i < points.Count; ++i)
            {
                GeoPoint2D start = points[i];
                GeoPoint2D end = points[(i + 1) % points.Count];
                GeoVector2D edgeDirection = end - start;
                if (edgeDirection.Length <= Precision.eps) return null;
                edgeDirection.Norm();
                directions[i] = edgeDirection;
            }

            SimpleShape best = null;
            double bestArea = 0.0;
            // Trying both signs makes the result independent of a wrong winding guess; only a
            // candidate inside the source survives.
            TrySampledInnerOffsetCandidate(source, points, directions, distance, sourceOrientation, ref best, ref bestArea);
            TrySampledInnerOffsetCandidate(source, points, directions, -distance, sourceOrientation, ref best, ref bestArea);
            return best;
        }

        /// <summary>
        /// Builds one offset polygon from sampled points: each edge moves along its oriented normal
        /// by signedDistance and each corner is the intersection of the moved neighbouring edges.
        /// Accepted only if smaller than the source, fully inside it and centred in it.
        /// </summary>
        static void TrySampledInnerOffsetCandidate(
            SimpleShape source,
            List<GeoPoint2D> points,
            GeoVector2D[] directions,
            double signedDistance,
            double orientation,
            ref SimpleShape best,
            ref double bestArea)
        {
            GeoPoint2D[] newPoints = new GeoPoint2D[points.Count];
            GeoVector2D[] normals = new GeoVector2D[points.Count];
            for (int i = 0; i < points.Count; ++i)
            {
                GeoVector2D direction = directions[i];
                // Select the inward direction from the outline orientation.
                normals[i] = orientation * new GeoVector2D(-direction.y, direction.x);
            }

            // Corner i joins the moved edge from the previous point with the moved edge to the
            // next point.
            for (int i = 0; i < points.Count; ++i)
            {
                int previous = (i + points.Count - 1) % points.Count;
                GeoPoint2D previousPoint = points[previous] + signedDistance * normals[previous];
                GeoVector2D previousDirection = points[i] - points[previous];
                GeoPoint2D currentPoint = points[i] + signedDistance * normals[i];
                GeoVector2D currentDirection = points[(i + 1) % points.Count] - points[i];
                // For nearly parallel edges the corner moves along the averaged normal, or along
                // the current normal when the two cancel.
                if (!IntersectLines2D(previousPoint, previousDirection, currentPoint, currentDirection, out GeoPoint2D intersection))
                {
                    // A bisector of zero length would mean a reversal of direction in the samples.
                    GeoVector2D bisector = normals[previous] + normals[i];
                    if (bisector.Length <= Precision.eps) bisector = normals[i];
                    bisector.Norm();
                    intersection = points[i] + signedDistance * bisector;
                }
                newPoints[i] = intersection;
            }

            Curve2D.ICurve2D[] lines = new Curve2D.ICurve2D[newPoints.Length];
            for (int i = 0; i < newPoints.Length; ++i)
            {
                lines[i] = new Curve2D.Line2D(newPoints[i], newPoints[(i + 1) % newPoints.Length]);
            }

            try
            {
                Border border = new Border(lines);
                SimpleShape candidate = new SimpleShape(border);
                double candidateArea = Math.Abs(candidate.Area);
                double sourceArea = Math.Abs(source.Area);
                // Degenerate or non-shrinking candidates are dropped.
                if (candidateArea <= Precision.eps || candidateArea >= sourceArea - Precision.eps) return;

                BoundingRect sourceBounds = source.GetExtent();
                double boundaryToleranceBase = Math.Max(Precision.eps, Math.Max(sourceBounds.Right - sourceBounds.Left, sourceBounds.Top - sourceBounds.Bottom) * 1E-06);
                for (int i = 0; i < newPoints.Length; ++i)
                {
                    // Every corner must lie in the source box, widened by 1e-6 of its larger side.
                    if (newPoints[i].x < sourceBounds.Left - boundaryToleranceBase || newPoints[i].x > sourceBounds.Right + boundaryToleranceBase ||
                        newPoints[i].y < sourceBounds.Bottom - boundaryToleranceBase || newPoints[i].y > sourceBounds.Top + boundaryToleranceBase) return;
                    if (!source.Contains(newPoints[i], true)) return;
                }
                GeoPoint2D candidateCenter = candidate.GetExtent().GetCenter();
                // The candidate's box centre must lie strictly inside the source, which rules out
                // offsets that turned inside out.
                if (!source.Contains(candidateCenter, false)) return;
                if (candidateArea > bestArea)
                {
                    best = candidate;
                    bestArea = candidateArea;
                }
            }
            catch { }
        }

        /// <summary>
        /// Intersects the lines p1 + t·d1 and p2 + s·d2. Returns false, with ip set to p1, when the
        /// 2D cross product of the directions is at most Precision.eps in magnitude.
        /// </summary>
        static bool IntersectLines2D(GeoPoint2D p1, GeoVector2D d1, GeoPoint2D p2, GeoVector2D d2, out GeoPoint2D ip)
        {
            ip = p1;
            // The cross product of the two directions; near zero means parallel lines.
            double denominator = d1.x * d2.y - d1.y * d2.x;
            if (Math.Abs(denominator) <= Precision.eps) return false;
            GeoVector2D diff = p2 - p1;
            // Solving p1 + t·d1 = p2 + s·d2 for t with 2D cross products. Example: p1=(0,1),
            // d1=(1,0), p2=(1,0), d2=(0,1) gives t=1 and the point (1,1).
            double t = (diff.x * d2.y - diff.y * d2.x) / denominator;
            ip = p1 + t * d1;
            return true;
        }
        /// <summary>
        /// Uniform inward offset of a 2D shape. Shapes with holes try the hole-aware offset first;
        /// then SimpleShape.Shrink; then direct parallels of the outline with both signs, including
        /// a two-step version. The largest valid candidate that is smaller than the source and
        /// inside it wins; null otherwise.
        /// </summary>
        static SimpleShape MakeInnerOffsetShape(SimpleShape source, double thickness)
        {
            TraceShellStage("MakeInnerOffsetShape enter");
            if (source == null || source.Empty) return null;
            // Ellipse arcs that are really circles become Arc2D before offsetting.
            source = NormalizeCircularEllipseArcs(source);
            double sourceArea = Math.Abs(source.Area);
            if (sourceArea <= Precision.eps) return null;

            // With holes, the outline shrinks and the holes grow; null from this path falls
            // through to Shrink.
            if (source.NumHoles > 0)
            {
                SimpleShape holeAwareOffset = MakeHoleAwareInnerOffsetShape(source, thickness, sourceArea);
                if (holeAwareOffset != null) return holeAwareOffset;
            }

            try
            {
                TraceShellStage("Shrink begin");
                // Shrink can return several pieces; ChooseInnerShape picks the largest one that is
                // smaller than the source and centred inside it.
                CompoundShape shrink = source.Shrink(thickness);
                TraceShellStage("Shrink end");
                // Pieces that are not smaller than the source, or whose centre lies outside it, do
                // not count.
                SimpleShape result = ChooseInnerShape(source, shrink, sourceArea);
                if (result != null)
                {
                    TraceShell("inner offset accepted from Shrink area=" + Math.Abs(result.Area).ToString("R"));
                    return result;
                }
                TraceShell("inner offset Shrink returned no acceptable shape");
            }
            catch (Exception ex)
            {
                TraceShell("inner offset Shrink failed: " + ex.GetType().Name + ": " + ex.Message);
            }

            // The direct-parallel fallback collects from both signs into one best candidate.
            SimpleShape fallback = null;
            double fallbackArea = 0.0;
            TraceShellStage("direct parallel positive begin");
            // Tries the positive offset, then the negative; either may fill fallback.
            TryCollectInnerOffsetShape(source, thickness, sourceArea, ref fallback, ref fallbackArea);
            TraceShellStage("direct parallel positive end");
            TraceShellStage("direct parallel negative begin");
            TryCollectInnerOffsetShape(source, -thickness, sourceArea, ref fallback, ref fallbackArea);
            TraceShellStage("direct parallel negative end");
            TraceShell(fallback == null ? "inner offset direct parallels returned no acceptable shape" : "inner offset direct parallel accepted area=" + fallbackArea.ToString("R"));
            return fallback;
        }

        /// <summary>
        /// Offsets a shape with holes by shrinking the outline and growing each hole by thickness.
        /// Each new boundary must lie inside the source, and the whole shape must be smaller than
        /// the source. Null when any boundary cannot be offset.
        /// </summary>
        static SimpleShape MakeHoleAwareInnerOffsetShape(SimpleShape source, double thickness, double sourceArea)
        {
            if (source == null || source.Empty || source.NumHoles == 0 || thickness <= 0.0) return null;

            // The largest shrunk outline that stays inside the source.
            Border outline = ChooseInnerOutlineBorder(source, thickness);
            if (outline == null) return null;

            Border[] existingHoles = source.Holes;
            Border[] expandedHoles = new Border[existingHoles.Length];
            for (int i = 0; i < existingHoles.Length; ++i)
            {
                // Each hole takes its smallest grown version; one failed hole makes the whole
                // offset fail.
                expandedHoles[i] = ChooseExpandedHoleBorder(source, existingHoles[i], thickness);
                if (expandedHoles[i] == null) return null;
            }

            try
            {
                SimpleShape candidate = new SimpleShape(outline, expandedHoles);
                double candidateArea = Math.Abs(candidate.Area);
                // The result must have positive area, less than the source.
                if (candidateArea <= Precision.eps || candidateArea >= sourceArea - Precision.eps) return null;
                if (!IsBorderInsideShape(source, candidate.Outline)) return null;
                for (int i = 0; i < candidate.NumHoles; ++i)
                {
                    if (!IsBorderInsideShape(source, candidate.Hole(i))) return null;
                }
                return candidate;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// From the parallels of the outline in both directions, returns the border with the
        /// largest area that is still smaller than the outline and inside the source. Null when
        /// none qualifies.
        /// </summary>
        static Border ChooseInnerOutlineBorder(SimpleShape source, double thickness)
        {
            double sourceOutlineArea = Math.Abs(source.Outline.Area);
            Border best = null;
            double bestArea = 0.0;
            foreach (Border border in GetOffsetBorderCandidates(source.Outline, thickness))
            {
                if (border == null || border.IsEmpty) continue;
                double area = Math.Abs(border.Area);
                // Equal or larger borders are outward offsets and are skipped.
                if (area <= Precision.eps || area >= sourceOutlineArea - Precision.eps) continue;
                if (!IsBorderInsideShape(source, border)) continue;
                if (area > bestArea)
                {
                    best = border;
                    bestArea = area;
                }
            }
            return best;
        }

        /// <summary>
        /// From the parallels of a hole in both directions, returns the border with the smallest
        /// area that is still larger than the hole and inside the source.
        /// </summary>
        static Border ChooseExpandedHoleBorder(SimpleShape source, Border sourceHole, double thickness)
        {
            if (sourceHole == null || sourceHole.IsEmpty) return null;
            double sourceHoleArea = Math.Abs(sourceHole.Area);

            Border best = null;
            double bestArea = double.MaxValue;
            foreach (Border border in GetOffsetBorderCandidates(sourceHole, thickness))
            {
                if (border == null || border.IsEmpty) continue;
                double area = Math.Abs(border.Area);
                // Borders not larger than the hole are inward offsets and are skipped.
                if (area <= sourceHoleArea + Precision.eps) continue;
                if (!IsBorderInsideShape(source, border)) continue;
                if (area < bestArea)
                {
                    best = border;
                    bestArea = area;
                }
            }
            return best;
        }

        /// <summary>
        /// Yields parallels at +thickness, then at −thickness, produced lazily as the caller
        /// iterates.
        /// </summary>
        static IEnumerable<Border> GetOffsetBorderCandidates(Border border, double thickness)
        {
            foreach (Border candidate in GetOffsetBorders(border, thickness)) yield return candidate;
            foreach (Border candidate in GetOffsetBorders(border, -thickness)) yield return candidate;
        }

        /// <summary>
        /// Returns the parallels of a border at a signed distance, splitting the offset into two
        /// half steps when the direct call throws or returns nothing. Both calls use Precision.eps
        /// and do not round corners.
        /// </summary>
        static IEnumerable<Border> GetOffsetBorders(Border border, double distance)
        {
            List<Border> borders = new List<Border>();
            Border[] directOffsets = null;
            try
            {
                directOffsets = border.GetParallel(distance, false, Precision.eps, 0.0);
            }
            catch
            {
                directOffsets = null;
            }
            if (directOffsets != null && directOffsets.Length > 0)
            {
                for (int i = 0; i < directOffsets.Length; ++i) borders.Add(directOffsets[i]);
                return borders;
            }

            // When IxviTo's internal parallel construction fails for a complete circle/ellipse, offset it in
            // two steps. SimpleShape.Shrink already does this collectively; this keeps direct hole offsets robust.
            try
            {
                Border[] intermediate = border.GetParallel(distance / 2.0, false, Precision.eps, 0.0);
                if (intermediate == null) return borders;
                for (int i = 0; i < intermediate.Length; ++i)
                {
                    if (intermediate[i] == null || intermediate[i].IsEmpty) continue;
                    Border[] final = intermediate[i].GetParallel(distance / 2.0, false, Precision.eps, 0.0);
                    if (final == null) continue;
                    for (int j = 0; j < final.Length; ++j) borders.Add(final[j]);
                }
            }
            catch { }
            return borders;
        }

        /// <summary>
        /// Checks the start, end and midpoint of every segment of border against the source shape.
        /// An empty border, a point outside, or an exception all give false.
        /// </summary>
        static bool IsBorderInsideShape(SimpleShape source, Border border)
        {
            if (source == null || border == null || border.IsEmpty) return false;
            try
            {
                foreach (Curve2D.ICurve2D curve in border.Segments)
                {
                    if (!source.Contains(curve.StartPoint, true)) return false;
                    if (!source.Contains(curve.EndPoint, true)) return false;
                    if (!source.Contains(curve.PointAt(0.5), true)) return false;
                }
            }
            catch
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns a new shape whose outline and holes have circular ellipse arcs replaced by
        /// Arc2D. Null or empty shapes are returned as given.
        /// </summary>
        static SimpleShape NormalizeCircularEllipseArcs(SimpleShape source)
        {
            if (source == null || source.Empty) return source;
            Border outline = NormalizeCircularEllipseArcs(source.Outline);
            Border[] holes = source.Holes;
            for (int i = 0; i < holes.Length; ++i) holes[i] = NormalizeCircularEllipseArcs(holes[i]);
            return new SimpleShape(outline, holes);
        }

        /// <summary>
        /// Replaces circular ellipse arcs in a border. An unchanged border is returned as a clone;
        /// a changed one becomes a new Border from the edited segments.
        /// </summary>
        static Border NormalizeCircularEllipseArcs(Border border)
        {
            if (border == null || border.IsEmpty) return border;
            Curve2D.ICurve2D[] segments = border.GetClonedSegments();
            bool changed = false;
            for (int i = 0; i < segments.Length; ++i)
            {
                Curve2D.ICurve2D normalized = NormalizeCircularEllipseArc(segments[i]);
                if (!ReferenceEquals(normalized, segments[i]))
                {
                    segments[i] = normalized;
                    changed = true;
                }
            }
            // Returning a clone means the caller never shares the source's border object.
            if (!changed) return border.Clone();
            return new Border(segments, true, false);
        }

        /// <summary>
        /// Returns an Arc2D equivalent to an ellipse arc whose two axes are equal within tolerance;
        /// any other curve is returned as given.
        /// </summary>
        static Curve2D.ICurve2D NormalizeCircularEllipseArc(Curve2D.ICurve2D curve)
        {
            if (!(curve is Curve2D.EllipseArc2D ellipseArc)) return curve;
            double major = ellipseArc.MajorAxis.Length;
            double minor = ellipseArc.MinorAxis.Length;
            // The two axis lengths are averaged to get the radius.
            double radius = (major + minor) * 0.5;
            double tolerance = Math.Max(Precision.eps, radius * 1E-08);
            // Tolerance is the larger of Precision.eps and 1e-8 of the radius; axes 10 and
            // 10.00000001 differ by 1e-8 and become an arc of radius 10.000000005.
            if (radius <= Precision.eps || Math.Abs(major - minor) > tolerance) return curve;

            // Same centre and end points, with the direction taken from the sign of the sweep.
            Curve2D.Arc2D arc = new Curve2D.Arc2D(ellipseArc.Center, radius, ellipseArc.StartPoint, ellipseArc.EndPoint, ellipseArc.Sweep > 0.0);
            // User data travels with the curve, so anything attached to the boundary curve
            // survives.
            arc.UserData.CloneFrom(ellipseArc.UserData);
            return arc;
        }

        /// <summary>
        /// Returns the largest candidate piece whose area lies between Precision.eps and the source
        /// area minus eps and whose box centre is inside the source. Null if none qualifies.
        /// </summary>
        static SimpleShape ChooseInnerShape(SimpleShape source, CompoundShape candidates, double sourceArea)
        {
            if (source == null || candidates == null || candidates.SimpleShapes == null) return null;
            SimpleShape best = null;
            double bestArea = 0.0;
            for (int i = 0; i < candidates.SimpleShapes.Length; ++i)
            {
                SimpleShape candidate = candidates.SimpleShapes[i];
                if (candidate == null || candidate.Empty) continue;
                double area = Math.Abs(candidate.Area);
                // A piece not smaller than the source cannot be an inward offset.
                if (area <= Precision.eps || area >= sourceArea - Precision.eps) continue;
                GeoPoint2D center = candidate.GetExtent().GetCenter();
                if (!source.Contains(center, false)) continue;
                if (area > bestArea)
                {
                    best = candidate;
                    bestArea = area;
                }
            }
            return best;
        }

        /// <summary>
        /// Offsets the outline by distance with Border.GetParallel and considers each border
        /// returned. If none improved best, the offset is repeated as two half steps. Errors and
        /// null returns are traced and end the attempt.
        /// </summary>
        static void TryCollectInnerOffsetShape(SimpleShape source, double distance, double sourceArea, ref SimpleShape best, ref double bestArea)
        {
            // Remembers the starting best area, so it can tell whether the direct parallel
            // contributed.
            double initialBestArea = bestArea;
            Border[] borders;
            try
            {
                TraceShellStage("Border.GetParallel begin distance=" + distance.ToString("R"));
                borders = source.Outline.GetParallel(distance, false, Precision.eps, 0.0);
                TraceShellStage("Border.GetParallel end distance=" + distance.ToString("R"));
            }
            catch (Exception ex)
            {
                TraceShell("inner parallel failed distance=" + distance.ToString("R") + " error=" + ex.GetType().Name + ": " + ex.Message);
                return;
            }
            if (borders == null)
            {
                TraceShell("inner parallel returned null distance=" + distance.ToString("R"));
                return;
            }
            TraceShell("inner parallel distance=" + distance.ToString("R") + " candidates=" + borders.Length.ToString());

            for (int i = 0; i < borders.Length; ++i)
            {
                ConsiderInnerOffsetCandidate(source, sourceArea, borders[i], ref best, ref bestArea);
            }

            // For rounded or independently long edges Border.GetParallel can converge only when
            // offset in smaller steps.
            if (bestArea > initialBestArea || Math.Abs(distance) <= Precision.eps) return;
            // The two-step path runs only when the direct offset produced nothing better and the
            // distance is not zero.
            try
            {
                Border[] intermediate = source.Outline.GetParallel(distance / 2.0, false, Precision.eps, 0.0);
                if (intermediate == null) return;
                for (int i = 0; i < intermediate.Length; ++i)
                {
                    if (intermediate[i] == null || intermediate[i].IsEmpty) continue;
                    // Wrapping each intermediate border in a shape gives an outline for the second
                    // half step.
                    SimpleShape intermediateShape = new SimpleShape(intermediate[i]);
                    double subDistance = distance / 2.0;
                    Border[] final = intermediateShape.Outline.GetParallel(subDistance, false, Precision.eps, 0.0);
                    if (final == null) continue;
                    for (int j = 0; j < final.Length; ++j)
                    {
                        ConsiderInnerOffsetCandidate(source, sourceArea, final[j], ref best, ref bestArea);
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Checks one offset border: it must be non-empty, have an area strictly between
        /// Precision.eps and the source area minus eps, lie inside the source along its segments,
        /// and be centred inside the source. It replaces best only if its area is larger.
        /// </summary>
        static void ConsiderInnerOffsetCandidate(SimpleShape source, double sourceArea, Border border, ref SimpleShape best, ref double bestArea)
        {
            if (border == null || border.IsEmpty)
            {
                TraceShell("inner candidate rejected: empty border");
                return;
            }
            SimpleShape candidate = new SimpleShape(border);
            double area = Math.Abs(candidate.Area);
            TraceShell("inner candidate segments=" + border.Count.ToString() + " area=" + area.ToString("R") + " sourceArea=" + sourceArea.ToString("R"));
            if (area <= Precision.eps || area >= sourceArea - Precision.eps)
            {
                TraceShell("inner candidate rejected: area");
                return;
            }
            if (!IsOffsetShapeInsideSource(source, candidate))
            {
                TraceShell("inner candidate rejected: not inside source");
                return;
            }
            GeoPoint2D center = candidate.GetExtent().GetCenter();
            if (!source.Contains(center, false))
            {
                TraceShell("inner candidate rejected: extent center outside " + center.ToString());
                return;
            }
            if (area > bestArea)
            {
                best = candidate;
                bestArea = area;
                TraceShell("inner candidate accepted area=" + area.ToString("R"));
            }
        }
        /// <summary>
        /// Like TraceShell, but with a separate environment variable and a UTC time stamp, used for
        /// timing individual stages of the computation.
        /// </summary>
        static void TraceShellStage(string message)
        {
            try
            {
                // "1" or "true" in any letter case enables the output; anything else keeps it
                // silent.
                string value = Environment.GetEnvironmentVariable("IXVITO_TRACE_SHELL_STAGE");
                if (value == "1" || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase))
                {
                    Console.Error.WriteLine("[ShellStage] " + DateTime.UtcNow.ToString("HH:mm:ss.fff") + " " + message);
                }
            }
            catch { }
        }
        /// <summary>
        /// Checks the start, end and midpoint of every subcurve of the candidate's outline against
        /// the source box and the source shape. Returns false at the first point outside, or when
        /// evaluation throws.
        /// </summary>
        static bool IsOffsetShapeInsideSource(SimpleShape source, SimpleShape candidate)
        {
            if (source == null || candidate == null || candidate.Empty) return false;
            BoundingRect sourceExtent = source.GetExtent();
            // Tolerance is 1e-6 of the larger side of the source box, at least Precision.eps.
            double tol = Math.Max(Precision.eps, Math.Max(sourceExtent.Right - sourceExtent.Left, sourceExtent.Top - sourceExtent.Bottom) * 1E-06);
            try
            {
                Curve2D.Path2D candidatePath = candidate.Outline.AsPath();
                for (int i = 0; i < candidatePath.SubCurvesCount; ++i)
                {
                    Curve2D.ICurve2D curveSegment = candidatePath.SubCurves[i];
                    if (!IsPointInsideSourceBoundsAndShape(source, sourceExtent, tol, curveSegment.StartPoint)) { TraceShell("inner candidate outside segment=" + i.ToString() + " position=start point=" + curveSegment.StartPoint.ToString()); return false; }
                    if (!IsPointInsideSourceBoundsAndShape(source, sourceExtent, tol, curveSegment.EndPoint)) { TraceShell("inner candidate outside segment=" + i.ToString() + " position=end point=" + curveSegment.EndPoint.ToString()); return false; }
                    if (!IsPointInsideSourceBoundsAndShape(source, sourceExtent, tol, curveSegment.PointAt(0.5))) { TraceShell("inner candidate outside segment=" + i.ToString() + " position=middle point=" + curveSegment.PointAt(0.5).ToString()); return false; }
                }
            }
            catch (Exception ex)
            {
                TraceShell("inner candidate containment failed: " + ex.GetType().Name + ": " + ex.Message);
                return false;
            }
            return true;
        }
        /// <summary>
        /// A point passes when it lies within the source box widened by boundsTolerance and
        /// Contains accepts it.
        /// </summary>
        static bool IsPointInsideSourceBoundsAndShape(SimpleShape source, BoundingRect sourceBounds, double boundsTolerance, GeoPoint2D point)
        {
            if (point.x < sourceBounds.Left - boundsTolerance || point.x > sourceBounds.Right + boundsTolerance ||
                point.y < sourceBounds.Bottom - boundsTolerance || point.y > sourceBounds.Top + boundsTolerance)
            {
                return false;
            }
            return source.Contains(point, true);
        }

        // Conservative fallback for sheet-like selections whose boundary does not satisfy MakeThick or offsetting.
        static Solid TryMakePlanarShellFallback(Shell sourceShell, Face openFace, double thickness)
        {
            // Invalid arguments give null.
            if (sourceShell == null || openFace == null || thickness <= 0.0) return null;

            // This shells only planar sheet models. More complicated B-rep input is left to the native path.
            if (openFace.HoleCount != 0) return null;
            if (!GetFacePlane(openFace, out Plane openPlane)) return null;

            // Every face of the source must be planar.
            foreach (Face face in sourceShell.Faces)
            {
                if (!(face.Surface is PlaneSurface)) return null;
            }

            Edge[] openOutlineEdges = openFace.OutlineEdges;
            // At least three outline edges are needed to form a polygonal opening.
            if (openOutlineEdges == null || openOutlineEdges.Length < 3) return null;

            // One side face per outline edge, in outline order; outerPoints[i] is the start vertex
            // of edge i on the release face.
            int sideFaceCount = openOutlineEdges.Length;
            Face[] sideFaceByIndex = new Face[sideFaceCount];
            GeoPoint[] outerPoints = new GeoPoint[sideFaceCount];
            for (int i = 0; i < sideFaceCount; ++i)
            {
                Edge outlineEdge = openOutlineEdges[i];
                // The side face is whichever of the edge's two faces is not the release face.
                Face sideFace = outlineEdge.PrimaryFace == openFace ? outlineEdge.SecondaryFace : outlineEdge.PrimaryFace;
                if (sideFace == null || sideFace == openFace || !(sideFace.Surface is PlaneSurface)) return null;
                sideFaceByIndex[i] = sideFace;
                // StartVertex with respect to the release face keeps the points in that face's
                // boundary order.
                outerPoints[i] = outlineEdge.StartVertex(openFace).Position;
            }

            // Set of side faces used to identify the one remaining face.
            HashSet<Face> sideFaceSet = new HashSet<Face>(sideFaceByIndex);
            Face oppositeFace = null;
            for (int i = 0; i < sourceShell.Faces.Length; ++i)
            {
                Face face = sourceShell.Faces[i];
                if (face == openFace || sideFaceSet.Contains(face))
                {
                    continue;
                }
                // More than one face besides the release face and its sides means this is not a
                // simple sheet.
                if (oppositeFace != null) return null; // Not the plain sheet shape this routine handles.
                oppositeFace = face;
            }
            if (oppositeFace == null || oppositeFace.HoleCount != 0 || !(oppositeFace.Surface is PlaneSurface)) return null;

            // Each side plane is moved by thickness against its normal at the face centre, giving
            // the inner wall planes.
            Plane[] sourceSidePlanes = new Plane[sideFaceCount];
            for (int i = 0; i < sideFaceCount; ++i)
            {
                sourceSidePlanes[i] = OffsetFacePlane(sideFaceByIndex[i], -thickness);
            }
            // The opposite face's plane, moved the same way, gives the inner floor plane.
            Plane oppositePlane = OffsetFacePlane(oppositeFace, -thickness);

            // Each inner corner is where two neighbouring inner wall planes meet the release plane
            // (openInner) or the inner floor plane (oppositeInner).
            GeoPoint[] openInner = new GeoPoint[outerPoints.Length];
            GeoPoint[] oppositeInner = new GeoPoint[outerPoints.Length];
            for (int i = 0; i < outerPoints.Length; ++i)
            {
                int previous = (i + outerPoints.Length - 1) % outerPoints.Length;
                // Corner i lies between side faces i−1 and i; parallel planes without a single
                // meeting point give null.
                if (!Plane.Intersect3Planes(sourceSidePlanes[previous].Location, sourceSidePlanes[previous].Normal, sourceSidePlanes[i].Location, sourceSidePlanes[i].Normal, openPlane.Location, openPlane.Normal, out openInner[i])) return null;
                if (!Plane.Intersect3Planes(sourceSidePlanes[previous].Location, sourceSidePlanes[previous].Normal, sourceSidePlanes[i].Location, sourceSidePlanes[i].Normal, oppositePlane.Location, oppositePlane.Normal, out oppositeInner[i])) return null;
            }

            // Clone with mapping tables, so the release face can be found in the clone and
            // removed.
            Dictionary<Edge, Edge> edgeMap = new Dictionary<Edge, Edge>();
            Dictionary<Vertex, Vertex> vertexMap = new Dictionary<Vertex, Vertex>();
            Dictionary<Face, Face> faceMap = new Dictionary<Face, Face>();
            Shell shellClone = sourceShell.Clone(edgeMap, vertexMap, faceMap);
            if (!faceMap.TryGetValue(openFace, out Face openFaceInShellClone)) return null;
            // The clone keeps all faces except the release face.
            shellClone.RemoveFace(openFaceInShellClone);

            // Remaining faces are cloned again one by one for the assembly.
            List<Face> candidateFaces = new List<Face>();
            for (int i = 0; i < shellClone.Faces.Length; ++i)
            {
                candidateFaces.Add(shellClone.Faces[i].Clone() as Face);
            }

            // For each edge, two quads are added: a rim strip in the release plane and an inner
            // wall from the rim down to the floor.
            for (int i = 0; i < outerPoints.Length; ++i)
            {
                int next = (i + 1) % outerPoints.Length;
                // Rim strip: outer edge, then the corresponding inner edge in reverse order.
                Face side = MakePlanarFace(outerPoints[i], outerPoints[next], openInner[next], openInner[i]);
                if (side == null) return null;
                candidateFaces.Add(side);
                // Inner wall from the rim corners down to the floor corners.
                Face inner = MakePlanarFace(openInner[i], oppositeInner[i], oppositeInner[next], openInner[next]);
                if (inner == null) return null;
                candidateFaces.Add(inner);
            }

            // The floor polygon is built in reverse order so its boundary runs the opposite way to
            // the source's corner order.
            GeoPoint[] reversedOppositeInner = new GeoPoint[oppositeInner.Length];
            for (int i = 0; i < oppositeInner.Length; ++i)
            {
                reversedOppositeInner[i] = oppositeInner[oppositeInner.Length - 1 - i];
            }
            // Inner floor; null if the points do not form a valid planar face.
            Face removeOppositeCap = MakePlanarFace(reversedOppositeInner);
            if (removeOppositeCap == null) return null;
            candidateFaces.Add(removeOppositeCap);

            try
            {
                // First try sewing; the first closed shell is oriented outward and returned as a
                // solid.
                Shell[] shells = Make3D.SewFaces(candidateFaces.ToArray(), Precision.eps, false);
                for (int i = 0; i < shells.Length; ++i)
                {
                    if (shells[i] != null && shells[i].OpenEdges.Length == 0)
                    {
                        shells[i].AssertOutwardOrientation();
                        Solid solid = Solid.Construct();
                        solid.SetShell(shells[i]);
                        return solid;
                    }
                }
            }
            catch (Exception)
            {
                // Continue with ConnectFaces fallback.
            }

            // Second try: connect clones of the faces and make a shell; it must have no open
            // edges.
            try
            {
                Face[] faces = new Face[candidateFaces.Count];
                for (int i = 0; i < candidateFaces.Count; ++i)
                {
                    faces[i] = candidateFaces[i].Clone() as Face;
                }
                // ConnectFaces works on fresh clones, so the faces sent to the failed sewing
                // attempt are not reused.
                Shell.ConnectFaces(faces, Precision.eps, 0.0);
                Shell shell = Shell.MakeShell(faces, false);
                if (shell.OpenEdges.Length == 0)
                {
                    shell.AssertOutwardOrientation();
                    Solid solid = Solid.Construct();
                    solid.SetShell(shell);
                    return solid;
                }
            }
            catch (Exception)
            {
            }

            // Both assembly attempts failed.
            return null;
        }
        /// <summary>
        /// Removes a planar cap of an extrusion-like shell: the opening is inset by thickness, a
        /// prism is extruded inward from the inset to depth maxDepth − thickness, and the result is
        /// assembled from the other source faces, the rim ring and the prism faces except its cap
        /// on the opening plane.
        /// </summary>
        static Solid TryMakeExtrudedOpenCapShell(Shell sourceShell, Face openFace, double thickness)
        {
            TraceShellStage("TryMakeExtrudedOpenCapShell enter");
            if (sourceShell == null || openFace == null || thickness <= 0.0) return null;
            if (!(openFace.Surface is PlaneSurface)) return null;
            if (!GetFacePlane(openFace, out Plane openPlane)) return null;
            // The layout test gates the whole builder.
            if (!CanMakeExtrudedOpenCapShell(sourceShell, openFace, thickness)) return null;

            // Curved openings must be offset exactly, so the sampled polygon fallback is switched
            // off for them.
            bool curvedOpeningOutline = HasCurvedOutline(openFace);
            TraceShellStage("open cap inner offset begin curved=" + curvedOpeningOutline.ToString());
            // allowSampledFallback is the negation of curvedOpeningOutline.
            SimpleShape innerShape = MakeInnerOffsetShape(openFace, thickness, !curvedOpeningOutline);
            TraceShellStage("open cap inner offset end");
            // For a curved opening, an empty inset means the exact offset failed, and the builder
            // stops.
            if ((innerShape == null || innerShape.Empty) && curvedOpeningOutline)
            {
                TraceShellStage("open cap rejected: curved inner offset is empty");
                TraceShell("extruded open cap rejected: exact curved inner offset failed");
                return null;
            }
            if (innerShape == null || innerShape.Empty)
            {
                TraceShellStage("open cap rejected: inner offset is empty");
                return null;
            }
            TraceShellStage("open cap inner offset accepted");

            BoundingCube sourceExtent = sourceShell.GetExtent(0.0);
            double tol = Math.Max(Precision.eps, sourceExtent.Size * 1E-07);
            TraceShellStage("open cap directions begin");
            // Direction into the material and its depth.
            if (!TryGetOpenFaceDirections(sourceShell, openFace, openPlane, out GeoVector outward, out GeoVector inward, out double maxDepth))
            {
                TraceShellStage("open cap rejected: directions failed");
                return null;
            }
            TraceShellStage("open cap directions end depth=" + maxDepth.ToString("R"));

            // Not deeper than thickness plus tolerance: no room for a floor.
            if (maxDepth <= thickness + tol)
            {
                TraceShellStage("open cap rejected: insufficient depth");
                return null;
            }

            TraceShellStage("open cap inner profile begin");
            // Inward and the release plane location serve as the prism origin and direction.
            GeoVector localInward = inward;
            GeoPoint localOpenLocation = openPlane.Location;
            // Keep the unmodified plane as the exact cap and prism base. An offset base is not
            // preserved after trimming curved openings, so its cleaned boundary can stop reflecting
            // the source opening. The cavity's xy coordinates are unchanged, which is the invariant.
            Face innerProfileFace = MakeFacePreservingCurves(openFace.Surface.Clone(), innerShape);
            if (innerProfileFace == null)
            {
                TraceShellStage("open cap rejected: inner profile is null");
                return null;
            }
            if (!innerProfileFace.CheckConsistency())
            {
                TraceShellStage("open cap rejected: inner profile inconsistent");
                return null;
            }
            TraceShell("extruded open cap inner areas shape=" + Math.Abs(innerShape.Area).ToString("R") +
                " profile=" + Math.Abs(innerProfileFace.Area.Area).ToString("R"));
            TraceShellStage("open cap inner profile end");
            // The prism depth leaves exactly thickness of floor; example: depth 30 and thickness 3
            // give a 27-deep cavity.
            GeoVector localExtrusion = (maxDepth - thickness) * localInward;
            TraceShell("extruded open cap prism origin=" + localOpenLocation.ToString() + " inward=" + localInward.ToString() + " depth=" + maxDepth.ToString("R") + " extrusion=" + localExtrusion.ToString());
            TraceShellStage("open cap inner prism begin");
            // Only a single-shell prism is usable.
            Solid innerPrism = Make3D.MakePrism(innerProfileFace, localExtrusion, null, false) as Solid;
            if (innerPrism == null || innerPrism.Shells == null || innerPrism.Shells.Length != 1)
            {
                TraceShellStage("open cap rejected: inner prism failed");
                return null;
            }
            TraceShellStage("open cap inner prism end faces=" + innerPrism.Shells[0].Faces.Length.ToString());

            // Always remove the closed material behind the opening. Orient the profile and prism
            // faces before assembling the Solid; ReverseOrientation on the cap would not
            // reorient the prism's ring faces and generated side faces and can leave an inconsistent shell.
            Shell innerPrismShell = innerPrism.Shells[0];
            TraceFaceAssembly("inner prism before reverse", new List<Face>(innerPrismShell.Faces));
            // The prism must have exactly one face on the opening plane; its cap there is dropped
            // from the assembly.
            Face innerOpeningCap = null;
            GeoVector localWallInward = localInward;
            for (int i = 0; i < innerPrismShell.Faces.Length; ++i)
            {
                Face innerFace = innerPrismShell.Faces[i];
                // A face counts as on the opening plane when its extent centre lies within 100·tol
                // of the plane, measured along inward.
                if (!IsFaceOnOpeningPlane(innerFace, openPlane, localWallInward, tol)) continue;
                if (innerOpeningCap != null)
                {
                    TraceShellStage("open cap rejected: multiple inner opening caps");
                    return null;
                }
                innerOpeningCap = innerFace;
            }
            if (innerOpeningCap == null)
            {
                TraceShellStage("open cap rejected: inner opening cap not found");
                return null;
            }
            // The source planar face may store its boundary in the opposite boundary direction from
            // the cloned profile face. Compare the oriented outward normals, not raw plane normals.
            if (!TryGetFaceNormal(openFace, out GeoVector openFaceOutward) ||
                !TryGetFaceNormal(innerOpeningCap, out GeoVector innerOpeningCapOutward))
            {
                TraceShellStage("open cap rejected: opening normal unavailable");
                return null;
            }
            // Dot product of the unit outward normals of the release face and the prism's opening
            // cap.
            double innerOpeningCapAlignment = openFaceOutward * innerOpeningCapOutward;
            // Below 0.5 in magnitude the cap is tilted by more than 60 degrees, which means the
            // wrong face was found.
            if (Math.Abs(innerOpeningCapAlignment) < 0.5)
            {
                TraceShellStage("open cap rejected: inner opening cap normal mismatch alignment=" + innerOpeningCapAlignment.ToString("R"));
                return null;
            }
            TraceShellStage("open cap inner orientation alignment=" + innerOpeningCapAlignment.ToString("R"));
            // When both point the same way the whole prism shell is reversed, so the cavity faces
            // take the opposite orientation of the prism.
            if (innerOpeningCapAlignment > 0.0)
            {
                TraceShellStage("open cap inner reverse begin");
                innerPrismShell.ReverseOrientation();
                TraceShellStage("open cap inner reverse end");
            }
            TraceFaceAssembly("inner prism cavity orientation", new List<Face>(innerPrismShell.Faces));
            TraceFaceAssembly("inner opening cap cavity orientation", new List<Face> { innerOpeningCap });

            // Create the preserved-boundary ring as part of the selected plane. Building the opening
            // by solid subtraction may create a face whose 3D image is inside the source opening.
            TraceShellStage("open cap ring faces begin");
            // Rim ring: the release face's area minus the inset, on the release face's own
            // surface.
            List<Face> openCapRingFaces = MakeOpenCapRingFaces(openFace, innerShape);
            if (openCapRingFaces == null || openCapRingFaces.Count == 0)
            {
                TraceShellStage("open cap rejected: ring faces failed");
                return null;
            }
            TraceShellStage("open cap ring faces end count=" + openCapRingFaces.Count.ToString());
            TraceFaceAssembly("open cap ring", openCapRingFaces);
            TraceFaceAssembly("inner prism after open cap ring", new List<Face>(innerPrismShell.Faces));

            // Source faces except the release face are cloned into the assembly.
            List<Face> candidateFaces = new List<Face>();
            for (int i = 0; i < sourceShell.Faces.Length; ++i)
            {
                // Reference comparison is enough because openFace is the shell's own face here.
                if (ReferenceEquals(sourceShell.Faces[i], openFace)) continue;
                Face clonedSourceFace = sourceShell.Faces[i].Clone() as Face;
                if (clonedSourceFace == null) return null;
                candidateFaces.Add(clonedSourceFace);
            }
            candidateFaces.AddRange(openCapRingFaces);
            // Clone the prism faces individually rather than the whole shell: Shell.Clone may reconstruct
            // equivalent but rotated circular edge start vertices, which makes the native B-rep consistency
            // scan reject the otherwise correct open-cap shell.
            for (int i = 0; i < innerPrismShell.Faces.Length; ++i)
            {
                Face innerFace = innerPrismShell.Faces[i];
                // The prism's opening cap is left out; the open hole it leaves is the opening.
                if (ReferenceEquals(innerFace, innerOpeningCap)) continue;
                TraceFaceAssembly("inner retained face before clone " + i.ToString(), new List<Face>{ innerFace });
                Face clonedInnerFace = innerFace.Clone() as Face;
                if (clonedInnerFace == null) return null;
                TraceFaceAssembly("inner retained face after clone " + i.ToString(), new List<Face>{ clonedInnerFace });
                candidateFaces.Add(clonedInnerFace);
            }
            TraceFaceAssembly("extruded open cap assembled", candidateFaces);
            TraceShellStage("open cap solid assembly begin faces=" + candidateFaces.Count.ToString());
            // MakeSolidFromFaces may return null, which is returned as is.
            Solid solid = MakeSolidFromFaces(candidateFaces);
            TraceShellStage("open cap solid assembly end result=" + (solid == null ? "null" : "solid"));
            return solid;
        }
        /// <summary>
        /// Overload without a source solid; the cavity-subtract path then clones the shell into a
        /// solid itself.
        /// </summary>
        static Solid TryMakeExtrudedSideOpenShell(Shell sourceShell, Face openFace, double thickness)
        {
            return TryMakeExtrudedSideOpenShell(null, sourceShell, openFace, thickness);
        }
        /// <summary>
        /// Opens a side wall of a straight extrusion. The start cap's outline without the edge on
        /// the opening, together with its inset, forms a U-shaped section. Three strategies follow:
        /// subtracting a cavity prism from the solid, assembling faces directly, and extruding the
        /// section and replacing its caps with strips. The first that preserves the source's faces
        /// is returned.
        /// </summary>
        static Solid TryMakeExtrudedSideOpenShell(Solid sourceSolid, Shell sourceShell, Face openFace, double thickness)
        {
            TraceShell("extruded side candidate: start");
            if (sourceShell == null || openFace == null || thickness <= 0.0)
            {
                TraceShell("extruded side rejected: invalid input");
                return null;
            }
            // Fewer than four faces cannot form an extrusion with a side opening.
            if (sourceShell.Faces == null || sourceShell.Faces.Length < 4)
            {
                TraceShell("extruded side rejected: too few faces");
                return null;
            }
            // Finds two parallel planar caps both touching the opening, and the extrusion vector
            // from one to the other.
            if (!TryFindExtrusionCapFaces(sourceShell, openFace, out Face startCap, out Face endCap, out GeoVector capPlaneVector) )
            {
                TraceShell("extruded side rejected: no extrusion caps");
                return null;
            }
            if (!(startCap.Surface is PlaneSurface capSurface))
            {
                TraceShell("extruded side rejected: cap not planar");
                return null;
            }
            TraceShell("extruded side caps found extrusion=" + capPlaneVector.Length.ToString("R"));

            // The edge between the start cap and the opening; its 2D curve on the cap is the
            // opening curve.
            Edge sharedEdge = FindCommonEdge(startCap, openFace);
            if (sharedEdge == null)
            {
                TraceShell("extruded side rejected: no open edge on cap");
                return null;
            }

            // Cloned so later edits do not touch the edge's own curve.
            ICurve2D sharedCurve = sharedEdge.Curve2D(startCap)?.Clone();
            if (sharedCurve == null)
            {
                TraceShell("extruded side rejected: null open curve");
                return null;
            }
            // The position of the shared edge in the cap outline fixes where the open path starts.
            Edge[] capOutlineEdges = startCap.OutlineEdges;
            int sharedIndex = -1;
            for (int i = 0; i < capOutlineEdges.Length; ++i)
            {
                if (ReferenceEquals(capOutlineEdges[i], sharedEdge))
                {
                    sharedIndex = i;
                    break;
                }
            }
            // A cap with fewer than four edges is not handled.
            if (sharedIndex < 0 || capOutlineEdges.Length < 4)
            {
                TraceShell("extruded side rejected: open index/cap edges");
                return null;
            }

            List<ICurve2D> outerOpen = new List<ICurve2D>();
            // Walks the cap outline from the edge after the shared one around to the edge before
            // it; for a rectangle with shared edge 0 that is edges 1, 2, 3.
            for (int i = 1; i < capOutlineEdges.Length; ++i)
            {
                int index = (sharedIndex + i) % capOutlineEdges.Length;
                ICurve2D curve = capOutlineEdges[index].Curve2D(startCap)?.Clone();
                if (curve == null)
                {
                    TraceShell("extruded side rejected: null cap curve");
                    return null;
                }
                outerOpen.Add(curve);
            }
            // The path must connect end to start; curves are reversed where needed.
            if (!EnsureConnectedOpenPath(outerOpen))
            {
                TraceShell("extruded side rejected: outer open disconnected");
                return null;
            }

            // Inset of the start cap by thickness.
            SimpleShape innerOpeningShape = MakeInnerOffsetShape(startCap, thickness);
            if (innerOpeningShape == null || innerOpeningShape.Empty)
            {
                TraceShell("extruded side rejected: inner offset shape");
                return null;
            }

            ICurve2D[] innerSegments = innerOpeningShape.Outline.GetClonedSegments();
            if (innerSegments.Length < 3)
            {
                TraceShell("extruded side rejected: too few inner segments");
                return null;
            }
            // Selects which inset segment lies along the opening; that segment is removed so the
            // inset becomes an open path matching the outer one.
            int innerOpenIndex = FindBestInnerOpenSegment(innerSegments, outerOpen, sharedCurve);
            if (innerOpenIndex < 0)
            {
                TraceShell("extruded side rejected: no inner open segment");
                return null;
            }
            // The inset outline without the chosen segment, starting after it.
            List<ICurve2D> innerOpen = BuildOpenPathWithoutSegment(innerSegments, innerOpenIndex);
            if (innerOpen == null)
            {
                TraceShell("extruded side rejected: inner open path");
                return null;
            }

            // The closed U-shaped section: outer path, connector, inner path, connector. It also
            // returns the inner path in the orientation that was used.
            Face sideOpenSection = MakeSideOpenSectionFace(capSurface, outerOpen, innerOpen, sharedCurve, out List<ICurve2D> orientedInnerOpen);
            if (sideOpenSection == null || !sideOpenSection.CheckConsistency())
            {
                TraceShell("extruded side rejected: section face");
                return null;
            }
            TraceShell("extruded side section ok outer=" + outerOpen.Count.ToString() + " inner=" + (orientedInnerOpen == null ? "null" : orientedInnerOpen.Count.ToString()));

            // Strategy one: subtract a cavity prism that leaves thickness at both caps.
            Solid cavityTrimResult = TryMakeExtrudedSideOpenShellByCavitySubtract(sourceSolid, sourceShell, openFace, capSurface, orientedInnerOpen, capPlaneVector, thickness);
            bool cavityTrimUsable = IsUsableShellSolid(cavityTrimResult);
            // Preserved faces means every source face except the opening reappears in the result
            // with matching area, normal and position.
            bool cavityTrimHasPreservedFaces = cavityTrimUsable && HasPreservedSourceFacesByArea(sourceShell, openFace, cavityTrimResult);
            bool cavityTrimHasCleanCurvedShape = cavityTrimUsable && IsCleanPrismaticCurvedSideOpenCandidate(sourceShell, cavityTrimResult);
            // Accepted when usable and either the faces are preserved or it is a clean curved
            // prismatic result.
            if (cavityTrimUsable && (cavityTrimHasPreservedFaces || cavityTrimHasCleanCurvedShape))
            {
                TraceShell("extruded side accepted: cavity subtract preservedFaces=" + cavityTrimHasPreservedFaces.ToString() + " cleanCurved=" + cavityTrimHasCleanCurvedShape.ToString());
                return cavityTrimResult;
            }
            TraceShell("extruded side cavity rejected usable=" + cavityTrimUsable.ToString() + " preservedFaces=" + cavityTrimHasPreservedFaces.ToString() + " cleanCurved=" + cavityTrimHasCleanCurvedShape.ToString());

            // Strategy two: assemble source faces, rim ring and reversed cavity prism directly.
            Solid faceAssemblyResult = TryMakeExtrudedSideOpenShellByFaceAssembly(sourceShell, openFace, capSurface, orientedInnerOpen, capPlaneVector, thickness);
            bool faceAssemblyUsable = IsUsableShellSolid(faceAssemblyResult);
            bool faceAssemblyHasPreservedFaces = faceAssemblyUsable && HasPreservedSourceFacesByArea(sourceShell, openFace, faceAssemblyResult);
            bool faceAssemblyHasCleanCurvedShape = faceAssemblyUsable && IsCleanPrismaticCurvedSideOpenCandidate(sourceShell, faceAssemblyResult);
            if (faceAssemblyUsable && (faceAssemblyHasPreservedFaces || faceAssemblyHasCleanCurvedShape))
            {
                TraceShell("extruded side accepted: face assembly preservedFaces=" + faceAssemblyHasPreservedFaces.ToString() + " cleanCurved=" + faceAssemblyHasCleanCurvedShape.ToString());
                return faceAssemblyResult;
            }
            TraceShell("extruded side assembly rejected usable=" + faceAssemblyUsable.ToString() + " preservedFaces=" + faceAssemblyHasPreservedFaces.ToString() + " cleanCurved=" + faceAssemblyHasCleanCurvedShape.ToString());

            // Strategy three: extrude the U section along the full extrusion vector.
            Solid prism = Make3D.MakePrism(sideOpenSection, capPlaneVector, null, false) as Solid;
            if (prism == null || prism.Shells == null || prism.Shells.Length != 1)
            {
                TraceShell("extruded side rejected: prism");
                return null;
            }
            // Orients the prism outward before its cap faces are replaced.
            prism.Shells[0].AssertOutwardOrientation();

            // The prism's two caps, which are whole U shapes, are replaced by strips, one per
            // outer/inner curve pair, on each end.
            Solid splitResult = ReplaceSideOpenPrismCaps(prism, capSurface, outerOpen, orientedInnerOpen, capPlaneVector);
            // The split result must be usable, its strip areas must match, and the source's side
            // faces and all source faces must be preserved.
            if (IsUsableShellSolid(splitResult) &&
                HasValidSideOpenCapStripAreas(capSurface, outerOpen, orientedInnerOpen, capPlaneVector, splitResult) &&
                HasPreservedSourceSideAreas(sourceShell, openFace, startCap, endCap, splitResult) &&
                HasPreservedSourceFacesByArea(sourceShell, openFace, splitResult))
            {
                TraceShell("extruded side accepted: split caps");
                return splitResult;
            }
            // The same checks are evaluated one by one for the trace and a second acceptance test.
            bool splitUsable = IsUsableShellSolid(splitResult);
            bool splitCapAreas = splitUsable && HasValidSideOpenCapStripAreas(capSurface, outerOpen, orientedInnerOpen, capPlaneVector, splitResult);
            bool splitPreservedSide = splitCapAreas && HasPreservedSourceSideAreas(sourceShell, openFace, startCap, endCap, splitResult);
            bool splitPreservedFaces = splitCapAreas && HasPreservedSourceFacesByArea(sourceShell, openFace, splitResult);
            bool splitCleanCurved = splitCapAreas && IsCleanPrismaticCurvedSideOpenCandidate(sourceShell, splitResult);
            // Same conditions as the first test of the split result; only the trace message
            // differs.
            if (splitUsable && splitCapAreas && splitPreservedSide && splitPreservedFaces)
            {
                TraceShell("extruded side accepted: split caps usable cap areas, preservedSide=" + splitPreservedSide.ToString() + " preservedFaces=" + splitPreservedFaces.ToString() + " cleanCurved=" + splitCleanCurved.ToString());
                return splitResult;
            }
            TraceShell("extruded side rejected: split cap validation");
            TraceShell("extruded side split validation details usable=" + splitUsable.ToString() + " capAreas=" + splitCapAreas.ToString() + " preservedSide=" + splitPreservedSide.ToString() + " preservedFaces=" + splitPreservedFaces.ToString() + " cleanCurved=" + splitCleanCurved.ToString());
            return null;
        }
        /// <summary>
        /// Builds a side opening by direct face assembly: a cavity prism bounded by the snapped
        /// inner path, shifted thickness in from the start cap and thickness shorter at the far
        /// end, is reversed and combined with the other source faces and a rim ring on the opening
        /// face.
        /// </summary>
        static Solid TryMakeExtrudedSideOpenShellByFaceAssembly(
            Shell sourceShell,
            Face openFace,
            PlaneSurface capSurface,
            List<ICurve2D> cavityOpenPath,
            GeoVector extrusion,
            double thickness)
        {
            if (sourceShell == null || sourceShell.Faces == null || openFace == null || capSurface == null ||
                cavityOpenPath == null || cavityOpenPath.Count == 0) return null;
            // The extrusion must be longer than two walls; example: length 20 with thickness 10
            // gives null.
            if (thickness <= 0.0 || extrusion.IsNullVector() || extrusion.Length <= 2.0 * thickness + Precision.eps) return null;
            if (!GetFacePlane(openFace, out Plane openPlane)) return null;
            // Only the inward direction is used, to recognize prism faces lying on the opening
            // plane.
            if (!TryGetOpenFaceDirections(sourceShell, openFace, openPlane, out _, out GeoVector openToInner, out _)) return null;

            List<ICurve2D> cavityPath = CloneOpenPath(cavityOpenPath);
            if (!EnsureConnectedOpenPath(cavityPath)) return null;
            // The path ends were projected onto the opening curve, so the closing line runs along
            // the opening.
            GeoPoint2D start = cavityPath[0].StartPoint;
            GeoPoint2D end = cavityPath[cavityPath.Count - 1].EndPoint;
            if ((start | end) <= Precision.eps) return null;
            // A closing line turns the open path into the cavity outline.
            cavityPath.Add(new Curve2D.Line2D(end, start));

            SimpleShape cavityShape;
            try { cavityShape = new SimpleShape(new Border(cavityPath.ToArray(), true, false)); }
            catch { return null; }
            if (cavityShape == null || cavityShape.Empty) return null;

            GeoVector extrusionUnit = extrusion;
            extrusionUnit.NormIfNotNull();
            // Cavity profile plane: the start cap plane moved thickness along the extrusion.
            PlaneSurface cavitySurface = new PlaneSurface(
                capSurface.Location + thickness * extrusionUnit,
                capSurface.DirectionX,
                capSurface.DirectionY,
                capSurface.Normal);
            Face cavityFace = MakeFacePreservingCurves(cavitySurface, cavityShape);
            if (cavityFace == null || !cavityFace.CheckConsistency()) return null;

            // Length extrusion − 2·thickness; example: 60 and 3 give a cavity from 3 to 57 along
            // the extrusion.
            Solid cavityPrism = Make3D.MakePrism(cavityFace, (extrusion.Length - 2.0 * thickness) * extrusionUnit, null, false) as Solid;
            if (cavityPrism == null || cavityPrism.Shells == null || cavityPrism.Shells.Length != 1) return null;
            Shell prismShell = cavityPrism.Shells[0];
            TraceFaceAssembly("prismatic face assembly inner before reverse", new List<Face>(prismShell.Faces));
            // Reversed so the prism faces act as inner walls of the hollow body.
            prismShell.ReverseOrientation();
            TraceFaceAssembly("prismatic face assembly inner after reverse", new List<Face>(prismShell.Faces));

            // The selected opening and its hole curves already form the exact cap annulus. Do not
            // clone the source cap and unmodified prism: their equal coordinate-plane cavity may
            // share a B-Rep boundary, which fails CheckConsistency for the combined shell.
            SimpleShape releaseShape = MakeReleaseOpeningShape(
                openFace, new HashSet<Face> { openFace }, thickness);
            // With only the opening itself in the release set no segment is shared, so this is a
            // uniform inset of the opening face.
            if (releaseShape == null || releaseShape.Empty) return null;
            List<Face> ringFaces = MakeOpenCapRingFaces(openFace, releaseShape);
            if (ringFaces == null || ringFaces.Count == 0) return null;
            TraceFaceAssembly("prismatic face assembly ring", ringFaces);

            BoundingCube sourceExtent = sourceShell.GetExtent(0.0);
            // Tolerance is the larger of Precision.eps and 1e-7 of the source size.
            double tol = Math.Max(Precision.eps, (sourceExtent.IsEmpty ? 1.0 : sourceExtent.Size) * 1E-07);
            List<Face> candidateFaces = new List<Face>();
            for (int i = 0; i < sourceShell.Faces.Length; ++i)
            {
                if (ReferenceEquals(sourceShell.Faces[i], openFace)) continue;
                Face clone = sourceShell.Faces[i].Clone() as Face;
                if (clone == null) return null;
                candidateFaces.Add(clone);
            }
            candidateFaces.AddRange(ringFaces);
            // Prism faces on the opening plane, such as the face along the closing line, are
            // dropped so the cavity opens through the rim.
            for (int i = 0; i < prismShell.Faces.Length; ++i)
            {
                Face innerFace = prismShell.Faces[i];
                // Tested along the opening's inward direction.
                if (IsFaceOnOpeningPlane(innerFace, openPlane, openToInner, tol)) continue;
                Face clone = innerFace.Clone() as Face;
                if (clone == null) return null;
                candidateFaces.Add(clone);
            }

            // Only usable solids are returned.
            Solid solid = MakeSolidFromFaces(candidateFaces);
            if (!IsUsableShellSolid(solid)) return null;
            return solid;
        }
        /// <summary>
        /// Same cavity prism as the face-assembly variant, but subtracted from a clone of the
        /// source solid; the largest usable remainder is returned.
        /// </summary>
        static Solid TryMakeExtrudedSideOpenShellByCavitySubtract(Solid sourceSolid, Shell sourceShell, Face openFace, PlaneSurface capSurface, List<ICurve2D> cavityOpenPath, GeoVector extrusion, double thickness)
        {
            if (sourceShell == null || openFace == null || capSurface == null || cavityOpenPath == null || cavityOpenPath.Count == 0) return null;
            // The extrusion must exceed two wall thicknesses.
            if (extrusion.IsNullVector() || extrusion.Length <= 2.0 * thickness + Precision.eps) return null;

            List<ICurve2D> cavityPath = CloneOpenPath(cavityOpenPath);
            if (!EnsureConnectedOpenPath(cavityPath)) return null;

            GeoPoint2D start = cavityPath[0].StartPoint;
            GeoPoint2D end = cavityPath[cavityPath.Count - 1].EndPoint;
            if ((start | end) <= Precision.eps) return null;
            cavityPath.Add(new Curve2D.Line2D(end, start));

            SimpleShape cavityShape;
            try { cavityShape = new SimpleShape(new Border(cavityPath.ToArray(), true, false)); }
            catch { return null; }
            if (cavityShape == null || cavityShape.Empty) return null;

            GeoVector extrusionUnit = extrusion;
            extrusionUnit.NormIfNotNull();
            PlaneSurface cavitySurface = new PlaneSurface(
                capSurface.Location + thickness * extrusionUnit,
                capSurface.DirectionX,
                capSurface.DirectionY,
                capSurface.Normal);
            Face cavityFace = MakeFacePreservingCurves(cavitySurface, cavityShape);
            if (cavityFace == null || !cavityFace.CheckConsistency()) return null;

            GeoVector cavityExtrusion = (extrusion.Length - 2.0 * thickness) * extrusionUnit;
            Solid cavityTool = Make3D.MakePrism(cavityFace, cavityExtrusion, null, false) as Solid;
            if (cavityTool == null || cavityTool.Shells == null || cavityTool.Shells.Length == 0) return null;

            // Uses the given solid if any, otherwise wraps a cloned shell in a new solid.
            Solid solidClone = CloneSourceSolid(sourceSolid, sourceShell);
            if (solidClone == null) return null;

            try
            {
                // Exceptions from Subtract give null.
                Solid[] remainders = Solid.Subtract(solidClone, cavityTool);
                return ChooseUsableShellResult(remainders);
            }
            catch (Exception)
            {
                return null;
            }
        }
        /// <summary>
        /// Clone of the source as a solid: the solid itself when given, otherwise a solid made from
        /// a clone of the shell. Null on failure.
        /// </summary>
        static Solid CloneSourceSolid(Solid sourceSolid, Shell sourceShell)
        {
            // A clone that is not a Solid comes back as null from the cast.
            if (sourceSolid != null) return sourceSolid.Clone() as Solid;
            if (sourceShell == null) return null;
            try
            {
                Dictionary<Edge, Edge> edgeMap = new Dictionary<Edge, Edge>();
                Dictionary<Vertex, Vertex> vertexMap = new Dictionary<Vertex, Vertex>();
                Dictionary<Face, Face> faceMap = new Dictionary<Face, Face>();
                // The mapping tables are filled by Clone and not used afterwards.
                Shell clonedShell = sourceShell.Clone(edgeMap, vertexMap, faceMap);
                return Solid.MakeSolid(clonedShell);
            }
            catch
            {
                return null;
            }
        }
        /// <summary>
        /// Finds the two parallel planar faces farthest apart along their normal, and the vector
        /// from the first to the second. They count as extrusion caps only if neither is the
        /// opening, the shell is a straight extrusion between them, and both share an edge with the
        /// opening.
        /// </summary>
        static bool TryFindExtrusionCapFaces(Shell sourceShell, Face openFace, out Face startCap, out Face endCap, out GeoVector extrusion)
        {
            startCap = null;
            endCap = null;
            extrusion = GeoVector.NullVector;
            // Only pairs strictly farther apart than the current best replace it; the first pair
            // found wins ties.
            double bestDistance = 0.0;
            Face[] faces = sourceShell.Faces;
            for (int i = 0; i < faces.Length; ++i)
            {
                PlaneSurface capSurface = faces[i].Surface as PlaneSurface;
                if (capSurface == null) continue;
                GeoVector capNormal = capSurface.Normal;
                if (capNormal.IsNullVector()) continue;
                capNormal.NormIfNotNull();
                for (int j = i + 1; j < faces.Length; ++j)
                {
                    PlaneSurface matchSurface = faces[j].Surface as PlaneSurface;
                    if (matchSurface == null) continue;
                    GeoVector matchNormal = matchSurface.Normal;
                    if (matchNormal.IsNullVector()) continue;
                    matchNormal.NormIfNotNull();
                    // Normals must be parallel in either direction within 1e-6.
                    if (Math.Abs(Math.Abs(capNormal * matchNormal) - 1.0) > 1E-06) continue;
                    GeoPoint p1 = faces[i].GetExtent(0.0).GetCenter();
                    GeoPoint p2 = faces[j].GetExtent(0.0).GetCenter();
                    // Separation of the extent centres along the cap normal.
                    double dist = Math.Abs((p2 - p1) * capNormal);
                    if (dist > bestDistance)
                    {
                        bestDistance = dist;
                        startCap = faces[i];
                        endCap = faces[j];
                        // The vector points from the earlier face to the later one; example:
                        // centres at z=0 and z=40 with normal −z give (0,0,40).
                        extrusion = ((p2 - p1) * capNormal >= 0.0) ? dist * capNormal : -dist * capNormal;
                    }
                }
            }
            // No pair, or coincident planes: no caps.
            if (startCap == null || endCap == null || bestDistance <= Precision.eps) return false;
            // If the opening itself is one of the farthest planes, it is a cap, not a side.
            if (ReferenceEquals(startCap, openFace) || ReferenceEquals(endCap, openFace)) return false;
            // A plane through the start cap with the extrusion as its normal, used for the
            // extrusion test.
            Plane extrusionPlane = new Plane(((PlaneSurface)startCap.Surface).Location, extrusion);
            if (!HasOnlyPlanarAndOpenNormalExtrusionFaces(sourceShell, extrusionPlane)) return false;
            // The opening must touch both caps, so it runs the full length of the extrusion.
            return FindCommonEdge(startCap, openFace) != null && FindCommonEdge(endCap, openFace) != null;
        }
        /// <summary>
        /// First outline edge of face1 whose other face is face2; hole edges are not searched.
        /// </summary>
        static Edge FindCommonEdge(Face face1, Face face2)
        {
            if (face1 == null || face2 == null) return null;
            Edge[] edges = face1.OutlineEdges;
            for (int i = 0; i < edges.Length; ++i)
            {
                if (ReferenceEquals(edges[i].OtherFace(face1), face2)) return edges[i];
            }
            return null;
        }
        /// <summary>
        /// Makes a list of curves a connected open path: each curve must start where the previous
        /// one ends, and a curve that ends there instead is reversed in place. The first curve sets
        /// the direction, and false is returned at the first gap.
        /// </summary>
        static bool EnsureConnectedOpenPath(List<ICurve2D> curves)
        {
            if (curves == null || curves.Count == 0) return false;
            for (int i = 1; i < curves.Count; ++i)
            {
                // | is the distance between the two points.
                if ((curves[i - 1].EndPoint | curves[i].StartPoint) <= Precision.eps) continue;
                // A gap at both ends means the curves do not connect.
                if ((curves[i - 1].EndPoint | curves[i].EndPoint) <= Precision.eps) curves[i].Reverse();
                else return false;
            }
            return true;
        }
        /// <summary>
        /// Reverses an open path in place: the order of the list and the direction of each curve,
        /// so the path runs end to start.
        /// </summary>
        static void ReverseOpenPath(List<ICurve2D> curves)
        {
            curves.Reverse();
            for (int i = 0; i < curves.Count; ++i) curves[i].Reverse();
        }
        /// <summary>
        /// Returns clones of all segments except the skipped one, starting after it and wrapping
        /// around, connected into an open path. Null for a bad index, a null segment or a gap.
        /// </summary>
        static List<ICurve2D> BuildOpenPathWithoutSegment(ICurve2D[] segments, int skippedIndex)
        {
            if (segments == null || skippedIndex < 0 || skippedIndex >= segments.Length) return null;
            List<ICurve2D> result = new List<ICurve2D>();
            // For 4 segments with index 1 skipped, the order is 2, 3, 0.
            for (int offset = 1; offset < segments.Length; ++offset)
            {
                int index = (skippedIndex + offset) % segments.Length;
                if (segments[index] == null) return null;
                result.Add(segments[index].Clone());
            }
            if (!EnsureConnectedOpenPath(result)) return null;
            return result;
        }
        /// <summary>
        /// Deep copy of a path: each curve is cloned, and null is returned if any entry is null.
        /// </summary>
        static List<ICurve2D> CloneOpenPath(List<ICurve2D> source)
        {
            if (source == null) return null;
            List<ICurve2D> result = new List<ICurve2D>(source.Count);
            for (int i = 0; i < source.Count; ++i)
            {
                if (source[i] == null) return null;
                result.Add(source[i].Clone());
            }
            return result;
        }
        /// <summary>
        /// Projects a point onto the opening curve, using its parameter position first and the
        /// nearest perpendicular foot second. The point comes back unchanged when the curve is null
        /// or both methods fail.
        /// </summary>
        static GeoPoint2D ProjectToOpeningCurve(GeoPoint2D point, ICurve2D openingCurve)
        {
            if (openingCurve == null) return point;
            try
            {
                // PositionOf gives the parameter of the nearest point; PointAt turns it back into
                // a point on the curve.
                double position = openingCurve.PositionOf(point);
                return openingCurve.PointAt(position);
            }
            catch
            {
                try
                {
                    // Among several perpendicular feet, the closest one wins.
                    GeoPoint2D[] feet = openingCurve.PerpendicularFoot(point);
                    if (feet != null && feet.Length > 0)
                    {
                        GeoPoint2D best = feet[0];
                        double bestDistance = best | point;
                        for (int i = 1; i < feet.Length; ++i)
                        {
                            double distance = feet[i] | point;
                            if (distance < bestDistance)
                            {
                                best = feet[i];
                                bestDistance = distance;
                            }
                        }
                        return best;
                    }
                }
                catch
                {
                }
                // Both methods failed; the point is left in place.
                return point;
            }
        }

        /// <summary>
        /// Total length of the two connectors needed to close outer and inner paths into one loop:
        /// outer end to inner start, plus inner end to outer start. double.MaxValue signals that a
        /// path is missing or empty.
        /// </summary>
        static double ConnectorCost(List<ICurve2D> outerOpen, List<ICurve2D> innerOpen, ICurve2D openingCurve)
        {
            if (outerOpen == null || innerOpen == null || outerOpen.Count == 0 || innerOpen.Count == 0) return double.MaxValue;
            GeoPoint2D outerStart = outerOpen[0].StartPoint;
            GeoPoint2D outerEnd = outerOpen[outerOpen.Count - 1].EndPoint;
            GeoPoint2D innerStart = ProjectToOpeningCurve(innerOpen[0].StartPoint, openingCurve);
            GeoPoint2D innerEnd = ProjectToOpeningCurve(innerOpen[innerOpen.Count - 1].EndPoint, openingCurve);
            // Example: outer ends at (10,0), inner starts at (8,2), inner ends at (2,2), outer
            // starts at (0,0): cost √8 + √8 ≈ 5.66.
            return (outerEnd | innerStart) + (innerEnd | outerStart);
        }
        /// <summary>
        /// Lowest connector cost over the inner path as given and reversed.
        /// </summary>
        static double BestConnectorCost(List<ICurve2D> outerOpen, List<ICurve2D> innerOpen, ICurve2D openingCurve)
        {
            double cost = ConnectorCost(outerOpen, innerOpen, openingCurve);
            List<ICurve2D> reversed = CloneOpenPath(innerOpen);
            if (reversed != null)
            {
                ReverseOpenPath(reversed);
                cost = Math.Min(cost, ConnectorCost(outerOpen, reversed, openingCurve));
            }
            return cost;
        }
        /// <summary>
        /// Builds the section face twice, once with the inner path as given and once reversed, and
        /// keeps the consistent one with lower connector cost; orientedInnerOpen returns the inner
        /// path that was used.
        /// </summary>
        static Face MakeSideOpenSectionFace(PlaneSurface capSurface, List<ICurve2D> outerOpen, List<ICurve2D> innerOpen, ICurve2D openingCurve, out List<ICurve2D> orientedInnerOpen)
        {
            Face best = null;
            orientedInnerOpen = null;
            double bestCost = double.MaxValue;
            TryMakeSideOpenSectionFaceCandidate(capSurface, outerOpen, innerOpen, openingCurve, ref best, ref orientedInnerOpen, ref bestCost);
            List<ICurve2D> reversedInner = CloneOpenPath(innerOpen);
            if (reversedInner != null)
            {
                ReverseOpenPath(reversedInner);
                // The reversed path competes with the first result through bestCost.
                TryMakeSideOpenSectionFaceCandidate(capSurface, outerOpen, reversedInner, openingCurve, ref best, ref orientedInnerOpen, ref bestCost);
            }
            return best;
        }

        /// <summary>
        /// Builds one U-section candidate from copies of the paths. Inner end points are snapped
        /// onto the opening curve, the loop is closed with two straight connectors, and the face
        /// replaces best only if its cost is lower and it is consistent.
        /// </summary>
        static void TryMakeSideOpenSectionFaceCandidate(PlaneSurface capSurface, List<ICurve2D> outerOpen, List<ICurve2D> innerOpen, ICurve2D openingCurve, ref Face best, ref List<ICurve2D> bestInnerOpen, ref double bestCost)
        {
            if (capSurface == null) return;
            List<ICurve2D> outer = CloneOpenPath(outerOpen);
            List<ICurve2D> inner = CloneOpenPath(innerOpen);
            // Both copies must connect; a gap drops the candidate.
            if (!EnsureConnectedOpenPath(outer) || !EnsureConnectedOpenPath(inner)) return;

            // Snap hole-side endpoints exactly onto the original opening curve. This prevents tiny
            // gaps/mismatches between the hole-side open curve and the opening curve.
            inner[0].StartPoint = ProjectToOpeningCurve(inner[0].StartPoint, openingCurve);
            inner[inner.Count - 1].EndPoint = ProjectToOpeningCurve(inner[inner.Count - 1].EndPoint, openingCurve);

            // Both ends of the inner path connect to the outer boundary with straight connectors,
            // so the resulting planar section is closed.
            double cost = ConnectorCost(outer, inner, null);
            // The cost is taken after snapping, with no further projection; a candidate that is
            // not cheaper is never built.
            if (cost >= bestCost) return;

            GeoPoint2D outerStart = outer[0].StartPoint;
            GeoPoint2D outerEnd = outer[outer.Count - 1].EndPoint;
            GeoPoint2D innerStart = inner[0].StartPoint;
            GeoPoint2D innerEnd = inner[inner.Count - 1].EndPoint;
            // Loop order: outer path, connector to the inner start, inner path, connector back to
            // the outer start.
            List<ICurve2D> lines = new List<ICurve2D>();
            lines.AddRange(outer);
            lines.Add(new Curve2D.Line2D(outerEnd, innerStart));
            lines.AddRange(inner);
            lines.Add(new Curve2D.Line2D(innerEnd, outerStart));

            try
            {
                Border border = new Border(lines.ToArray(), true, false);
                SimpleShape shape = new SimpleShape(border);
                if (shape == null || shape.Empty) return;
                Face candidate = MakeFacePreservingCurves(capSurface.Clone(), shape);
                if (candidate == null || !candidate.CheckConsistency()) return;

                // Stores the snapped inner path, so later builders use exactly the curves in this
                // section.
                best = candidate;
                bestInnerOpen = CloneOpenPath(inner);
                bestCost = cost;
            }
            catch
            {
            }
        }
        /// <summary>
        /// Replaces the two U-shaped end faces of the section prism with strip faces. Faces whose
        /// normal is parallel to the extrusion are removed, and the strips built from the outer and
        /// inner curves are added. Outer and inner paths must have the same number of curves.
        /// </summary>
        static Solid ReplaceSideOpenPrismCaps(Solid prism, PlaneSurface capSurface, List<ICurve2D> outerOpen, List<ICurve2D> innerOpen, GeoVector extrusion)
        {
            if (prism == null || prism.Shells == null || prism.Shells.Length != 1) return null;
            // Strips pair outer curve i with an inner curve, so the counts must match.
            if (capSurface == null || outerOpen == null || innerOpen == null || outerOpen.Count != innerOpen.Count) return null;
            if (extrusion.IsNullVector()) return null;
            // Returns 2·n strips, n on each end.
            List<Face> capStrips = MakeSideOpenCapStripFaces(capSurface, outerOpen, innerOpen, extrusion);
            if (capStrips == null || capStrips.Count == 0) return null;

            GeoVector extrusionNormal = extrusion;
            extrusionNormal.NormIfNotNull();
            List<Face> resultFaces = new List<Face>();
            // Every prism face that is not a cap is cloned into the result.
            Face[] lateralFaces = prism.Shells[0].Faces;
            for (int i = 0; i < lateralFaces.Length; ++i)
            {
                // Caps are recognized by a normal parallel to the extrusion.
                if (IsFaceNormalParallelTo(lateralFaces[i], extrusionNormal)) continue;
                Face clone = lateralFaces[i].Clone() as Face;
                if (clone == null) return null;
                resultFaces.Add(clone);
            }
            // The strips stand in for the removed caps.
            resultFaces.AddRange(capStrips);
            return MakeSolidFromFaces(resultFaces);
        }
        /// <summary>
        /// True when the face's normal at the centre of its domain is parallel or antiparallel to
        /// direction within 1e-6. direction is expected to be a unit vector. Exceptions and null
        /// inputs give false.
        /// </summary>
        static bool IsFaceNormalParallelTo(Face face, GeoVector direction)
        {
            if (face == null || direction.IsNullVector()) return false;
            try
            {
                GeoVector normal = face.Surface.GetNormal(face.Domain.GetCenter());
                if (normal.IsNullVector()) return false;
                normal.NormIfNotNull();
                // |normal·direction| within 1e-6 of 1.
                return Math.Abs(Math.Abs(normal * direction) - 1.0) < 1E-06;
            }
            catch { return false; }
        }
        /// <summary>
        /// Builds strip faces on the start cap and translated copies on the end cap, first n start
        /// strips then n end strips. The copies are reversed so they face the other way from the
        /// start strips.
        /// </summary>
        static List<Face> MakeSideOpenCapStripFaces(PlaneSurface capSurface, List<ICurve2D> outerOpen, List<ICurve2D> innerOpen, GeoVector extrusion)
        {
            List<Face> stripsOnCap = MakeSideOpenCapStripFacesOnSurface(capSurface, outerOpen, innerOpen);
            if (stripsOnCap == null || stripsOnCap.Count == 0) return null;

            List<Face> result = new List<Face>(stripsOnCap.Count * 2);
            result.AddRange(stripsOnCap);
            // Translation by the full extrusion vector moves each strip onto the end cap.
            ModOp translation = ModOp.Translate(extrusion);
            for (int i = 0; i < stripsOnCap.Count; ++i)
            {
                Face movedCap = stripsOnCap[i].Clone() as Face;
                if (movedCap == null) return null;
                // Modify changes the clone in place.
                movedCap.Modify(translation);
                // Reversed because the end cap faces away from the start cap.
                movedCap.ReverseOrientation();
                result.Add(movedCap);
            }
            return result;
        }
        /// <summary>
        /// Validates the strip caps of a split result. The expected strip areas at the start and
        /// end must match each other, and the result's faces parallel to the extrusion, split by
        /// distance from the start cap, must add up to the same two totals.
        /// </summary>
        static bool HasValidSideOpenCapStripAreas(PlaneSurface capSurface, List<ICurve2D> outerOpen, List<ICurve2D> innerOpen, GeoVector extrusion, Solid result)
        {
            if (capSurface == null || outerOpen == null || innerOpen == null || outerOpen.Count != innerOpen.Count) return false;
            if (result == null || result.Shells == null || result.Shells.Length != 1) return false;
            if (extrusion.IsNullVector()) return false;

            // The strips are rebuilt here just to measure them.
            List<Face> strips = MakeSideOpenCapStripFaces(capSurface, outerOpen, innerOpen, extrusion);
            // Every curve pair must give one strip on each end.
            if (strips == null || strips.Count != outerOpen.Count * 2) return false;

            double startArea = 0.0;
            double endArea = 0.0;
            for (int i = 0; i < strips.Count; ++i)
            {
                double area = GetTriangulatedFaceArea(strips[i]);
                if (area <= Precision.eps) return false;
                if (i < outerOpen.Count) startArea += area;
                else endArea += area;
            }
            // Start and end totals must agree within AreNearlyEqualAreas.
            if (!AreNearlyEqualAreas(startArea, endArea)) return false;

            GeoVector extrusionNormal = extrusion;
            extrusionNormal.NormIfNotNull();
            double resultStartArea = 0.0;
            double resultEndArea = 0.0;
            Face[] faces = result.Shells[0].Faces;
            for (int i = 0; i < faces.Length; ++i)
            {
                // Only cap-parallel faces of the result are summed.
                if (!IsFaceNormalParallelTo(faces[i], extrusionNormal)) continue;
                double distanceToCapPlane = GetFaceCenterSignedDistance(faces[i], capSurface.Plane.Location, extrusionNormal);
                double area = GetTriangulatedFaceArea(faces[i]);
                if (area <= Precision.eps) continue;
                // Faces nearer than half the extrusion length to the start cap count as start;
                // example: length 60, a centre at 2 is start and at 58 is end.
                if (distanceToCapPlane < extrusion.Length * 0.5) resultStartArea += area;
                else resultEndArea += area;
            }
            // Both totals must match the expected strip areas.
            bool valid = AreNearlyEqualAreas(startArea, resultStartArea) && AreNearlyEqualAreas(endArea, resultEndArea);
            return valid;
        }
        /// <summary>
        /// Checks that every source face except the opening and the two caps reappears in the
        /// result: same area, parallel normal, extent centre within tolerance. Each result face can
        /// match one source face at most, chosen as the nearest.
        /// </summary>
        static bool HasPreservedSourceSideAreas(Shell sourceShell, Face openFace, Face startCap, Face endCap, Solid result)
        {
            if (sourceShell == null || sourceShell.Faces == null || result == null || result.Shells == null || result.Shells.Length != 1) return false;

            // Match by area and normal, not by whole-extent equality. The prismatic extrusion legitimately
            // changes the overall x/y envelope. The preserved source faces are remaining flat regions.
            BoundingCube sourceExtent = BoundingCube.EmptyBoundingCube;
            for (int i = 0; i < sourceShell.Faces.Length; ++i)
            {
                try { sourceExtent.MinMax(sourceShell.Faces[i].GetExtent(0.0)); }
                catch { }
            }
            // Tolerance is the larger of Precision.eps·1000 and 1e-5 of the size of the source
            // faces' combined box; size 100 gives 1e-3 when eps is small.
            double tol = Math.Max(Precision.eps * 1000.0, (sourceExtent.IsEmpty ? 1.0 : sourceExtent.Size) * 1E-05);

            Face[] resultFaces = result.Shells[0].Faces;
            // Marks result faces already claimed, so two equal source faces cannot share one
            // match.
            bool[] usedResultFace = new bool[resultFaces.Length];
            for (int sourceIndex = 0; sourceIndex < sourceShell.Faces.Length; ++sourceIndex)
            {
                Face sourceFace = sourceShell.Faces[sourceIndex];
                // Opening and caps are expected to change, so they are not compared.
                if (ReferenceEquals(sourceFace, openFace) || ReferenceEquals(sourceFace, startCap) || ReferenceEquals(sourceFace, endCap)) continue;
                double sourceArea = GetTriangulatedFaceArea(sourceFace);
                if (sourceArea <= Precision.eps) continue;
                if (!TryGetFaceNormal(sourceFace, out GeoVector sourceNormal)) continue;
                GeoPoint sourceCenter = sourceFace.GetExtent(0.0).GetCenter();

                int match = -1;
                double bestDistance = double.MaxValue;
                for (int resultIndex = 0; resultIndex < resultFaces.Length; ++resultIndex)
                {
                    if (usedResultFace[resultIndex]) continue;
                    double resultArea = GetTriangulatedFaceArea(resultFaces[resultIndex]);
                    if (!AreNearlyEqualAreas(sourceArea, resultArea)) continue;
                    if (!TryGetFaceNormal(resultFaces[resultIndex], out GeoVector resultNormal)) continue;
                    // Normals parallel in either direction within 1e-4.
                    if (Math.Abs(Math.Abs(sourceNormal * resultNormal) - 1.0) > 1E-04) continue;
                    double distance = sourceCenter | resultFaces[resultIndex].GetExtent(0.0).GetCenter();
                    if (distance > tol) continue;
                    // Among qualifying faces, the nearest centre is taken.
                    if (distance < bestDistance)
                    {
                        bestDistance = distance;
                        match = resultIndex;
                    }
                }
                // A single unmatched source face fails the check.
                if (match < 0) return false;
                usedResultFace[match] = true;
            }
            return true;
        }
        /// <summary>
        /// Same matching as HasPreservedSourceSideAreas, but the caps must also reappear unchanged;
        /// only the opening is excluded.
        /// </summary>
        static bool HasPreservedSourceFacesByArea(Shell sourceShell, Face openFace, Solid result)
        {
            if (sourceShell == null || sourceShell.Faces == null || result == null || result.Shells == null || result.Shells.Length != 1) return false;
            BoundingCube sourceExtent = BoundingCube.EmptyBoundingCube;
            for (int i = 0; i < sourceShell.Faces.Length; ++i)
            {
                try { sourceExtent.MinMax(sourceShell.Faces[i].GetExtent(0.0)); }
                catch { }
            }
            double tol = Math.Max(Precision.eps * 1000.0, (sourceExtent.IsEmpty ? 1.0 : sourceExtent.Size) * 1E-05);
            Face[] resultFaces = result.Shells[0].Faces;
            bool[] usedResultFace = new bool[resultFaces.Length];
            for (int sourceIndex = 0; sourceIndex < sourceShell.Faces.Length; ++sourceIndex)
            {
                Face sourceFace = sourceShell.Faces[sourceIndex];
                // Only the opening is skipped here.
                if (ReferenceEquals(sourceFace, openFace)) continue;
                double sourceArea = GetTriangulatedFaceArea(sourceFace);
                if (sourceArea <= Precision.eps) continue;
                if (!TryGetFaceNormal(sourceFace, out GeoVector sourceNormal)) continue;
                GeoPoint sourceCenter = sourceFace.GetExtent(0.0).GetCenter();
                int match = -1;
                double bestDistance = double.MaxValue;
                for (int resultIndex = 0; resultIndex < resultFaces.Length; ++resultIndex)
                {
                    if (usedResultFace[resultIndex]) continue;

                    double resultArea = GetTriangulatedFaceArea(resultFaces[resultIndex]);
                    if (!AreNearlyEqualAreas(sourceArea, resultArea)) continue;
                    if (!TryGetFaceNormal(resultFaces[resultIndex], out GeoVector resultNormal)) continue;
                    if (Math.Abs(Math.Abs(sourceNormal * resultNormal) - 1.0) > 1E-04) continue;
                    double distance = sourceCenter | resultFaces[resultIndex].GetExtent(0.0).GetCenter();
                    if (distance > tol) continue;
                    if (distance < bestDistance)
                    {
                        bestDistance = distance;
                        match = resultIndex;
                    }
                }
                if (match < 0) return false;
                usedResultFace[match] = true;
            }
            return true;
        }
        /// <summary>
        /// Unit normal at the centre of the face's parameter domain. False for a null face, a
        /// degenerate normal or an exception.
        /// </summary>
        static bool TryGetFaceNormal(Face face, out GeoVector normal)
        {
            normal = GeoVector.NullVector;
            if (face == null) return false;
            try
            {
                // The domain centre is a rectangle centre and is not checked to lie inside the
                // trimmed face.
                normal = face.Surface.GetNormal(face.Domain.GetCenter());
                if (normal.IsNullVector()) return false;
                normal.NormIfNotNull();
                return true;
            }
            catch { return false; }
        }
        /// <summary>
        /// Signed distance of the face's extent centre from origin along direction; 0 if evaluation
        /// throws.
        /// </summary>
        static double GetFaceCenterSignedDistance(Face face, GeoPoint origin, GeoVector direction)
        {
            try
            {
                GeoPoint center = face.GetExtent(0.0).GetCenter();
                return (center - origin) * direction;
            }
            catch { return 0.0; }
        }
        /// <summary>
        /// Areas are equal when they differ by at most 1e-4 of the larger magnitude, and by at most
        /// 1e-4 absolute below 1.
        /// </summary>
        static bool AreNearlyEqualAreas(double expected, double actual)
        {
            // Example: 250 and 250.02 differ by 0.02 ≤ 0.025 and count as equal; 0.5 and 0.5002
            // differ by 2e-4 > 1e-4 and do not.
            double scale = Math.Max(1.0, Math.Max(Math.Abs(expected), Math.Abs(actual)));
            return Math.Abs(expected - actual) <= scale * 1E-04;
        }
        /// <summary>
        /// Face area as the sum of its triangles from a triangulation with precision 0.1. Returns 0
        /// for a null face, a failed triangulation or fewer than three indices.
        /// </summary>
        static double GetTriangulatedFaceArea(Face face)
        {
            if (face == null) return 0.0;
            try
            {
                // Only points and triangle indices are used; the other outputs are discarded.
                face.GetTriangulation(0.1, out GeoPoint[] points, out _, out int[] indices, out _);
                if (points == null || indices == null || indices.Length < 3) return 0.0;
                double area = 0.0;
                for (int i = 0; i + 2 < indices.Length; i += 3)
                {
                    int i0 = indices[i];
                    int i1 = indices[i + 1];
                    int i2 = indices[i + 2];
                    // Triangles with out-of-range indices are skipped instead of failing the whole
                    // sum.
                    if (i0 < 0 || i0 >= points.Length || i1 < 0 || i1 >= points.Length || i2 < 0 || i2 >= points.Length) continue;
                    GeoVector a = points[i1] - points[i0];
                    GeoVector b = points[i2] - points[i0];
                    // Half the length of the cross product is the triangle's area.
                    area += 0.5 * (a ^ b).Length;
                }
                return area;
            }
            catch { return 0.0; }
        }
        /// <summary>
        /// Builds one strip face per curve pair on the cap plane: outer curve, connector to the
        /// inner curve, the inner curve, and a connector back. Null if the counts differ, a curve
        /// is missing or any strip is inconsistent.
        /// </summary>
        static List<Face> MakeSideOpenCapStripFacesOnSurface(PlaneSurface capSurface, List<ICurve2D> outerOpen, List<ICurve2D> innerOpen)
        {
            if (capSurface == null || outerOpen == null || innerOpen == null || outerOpen.Count != innerOpen.Count) return null;
            List<Face> result = new List<Face>(outerOpen.Count);
            for (int i = 0; i < outerOpen.Count; ++i)
            {
                ICurve2D outerCurve = outerOpen[i]?.Clone();
                // Side i is created by translating innerOpen[innerOpen.Count - 1 - i] along the extrusion.
                // Closing cap uses that inner curve oriented from the translated end back to the source end.
                ICurve2D innerCurve = innerOpen[innerOpen.Count - 1 - i]?.Clone();
                if (outerCurve == null || innerCurve == null) return null;

                // The outer curve's ends anchor both connectors.
                GeoPoint2D startPoint = outerCurve.StartPoint;
                GeoPoint2D endPoint = outerCurve.EndPoint;
                // Closed loop of four curves.
                List<ICurve2D> loop = new List<ICurve2D>
                {
                    outerCurve,
                    new Curve2D.Line2D(endPoint, innerCurve.StartPoint),
                    innerCurve,
                    new Curve2D.Line2D(innerCurve.EndPoint, startPoint)
                };
                // Each strip is made on its own clone of the cap surface.
                Face face = MakeFacePreservingCurves(capSurface.Clone(), new SimpleShape(new Border(loop.ToArray(), true, false)));
                if (face == null || !face.CheckConsistency()) return null;
                result.Add(face);
            }
            return result;
        }
        /// <summary>
        /// Finds the inset segment that corresponds to the opening edge by the lowest score:
        /// connector cost of the remaining path, plus the distance from the segment's midpoint to
        /// the opening curve, plus a penalty for direction mismatch. Returns -1 if the opening
        /// curve has no direction or no segment qualifies.
        /// </summary>
        static int FindBestInnerOpenSegment(ICurve2D[] innerSegments, List<ICurve2D> outerOpen, ICurve2D openCurve)
        {
            GeoVector2D openDirection = openCurve.DirectionAt(0.5);
            if (openDirection.Length <= Precision.eps) openDirection = openCurve.EndPoint - openCurve.StartPoint;
            if (openDirection.Length <= Precision.eps) return -1;
            openDirection.Norm();

            double bestScore = double.MaxValue;
            int bestIndex = -1;
            for (int i = 0; i < innerSegments.Length; ++i)
            {
                ICurve2D candidate = innerSegments[i];
                GeoVector2D candidateDirection = candidate.DirectionAt(0.5);
                if (candidateDirection.Length <= Precision.eps) candidateDirection = candidate.EndPoint - candidate.StartPoint;
                if (candidateDirection.Length <= Precision.eps) continue;
                candidateDirection.Norm();

                // Absolute 2D cross product of unit directions, the sine of the angle between
                // them: 0 for parallel, 1 for perpendicular.
                double angleForm = Math.Abs(openDirection.x * candidateDirection.y - openDirection.y * candidateDirection.x);
                GeoPoint2D mid = candidate.PointAt(0.5);
                // How far the segment's midpoint lies from the opening curve.
                double openDistance = DistancePointToCurve(mid, openCurve);

                List<ICurve2D> innerOpen = BuildOpenPathWithoutSegment(innerSegments, i);
                if (innerOpen == null) continue;
                double connectorCost = BestConnectorCost(outerOpen, innerOpen, openCurve);
                if (connectorCost == double.MaxValue) continue;
                // The angle penalty is scaled by the longer length; a perpendicular segment of
                // length 10 against an opening of length 20 adds 20.
                double score = connectorCost + openDistance + angleForm * Math.Max(openCurve.Length, candidate.Length);
                if (score < bestScore)
                {
                    bestScore = score;
                    bestIndex = i;
                }
            }
            return bestIndex;
        }
        /// <summary>
        /// Distance from a point to a curve: exact perpendicular distance to the infinite line for
        /// Line2D, otherwise the smallest distance to the start, end and midpoint.
        /// </summary>
        static double DistancePointToCurve(GeoPoint2D point, ICurve2D curve)
        {
            if (curve is Curve2D.Line2D)
            {
                GeoVector2D direction = curve.EndPoint - curve.StartPoint;
                if (direction.Length <= Precision.eps) return point | curve.StartPoint;
                // Cross product divided by the line length gives the perpendicular distance.
                double distance = Math.Abs((point.x - curve.StartPoint.x) * direction.y - (point.y - curve.StartPoint.y) * direction.x) / direction.Length;
                return distance;
            }
            double distStart = point | curve.StartPoint;
            double distEnd = point | curve.EndPoint;
            double distMid = point | curve.PointAt(0.5);
            // For curves, three samples approximate the nearest distance.
            return Math.Min(distStart, Math.Min(distEnd, distMid));
        }
        /// <summary>
        /// Builds the rim faces left when innerShape is cut out of the release face's area, each on
        /// a clone of the release surface. Null on any failure.
        /// </summary>
        static List<Face> MakeOpenCapRingFaces(Face openFace, SimpleShape innerShape)
        {
            if (openFace == null || innerShape == null || innerShape.Empty) return null;

            // Prefer an exact 2D subtraction of the inner offset from the original selected opening.
            // It keeps the raw source boundaries, including circular hole/openings.
            try
            {
                // Subtraction works on clones so neither source shape is changed.
                CompoundShape ringShape = SimpleShape.Subtract(openFace.Area.Clone(), innerShape.Clone(), Precision.eps);
                if (ringShape == null || ringShape.Empty || ringShape.SimpleShapes == null || ringShape.SimpleShapes.Length == 0) return null;
                List<Face> ringFaces = new List<Face>();
                for (int i = 0; i < ringShape.SimpleShapes.Length; ++i)
                {
                    SimpleShape candidate = ringShape.SimpleShapes[i];
                    // Pieces with almost no area are skipped.
                    if (candidate == null || candidate.Empty || Math.Abs(candidate.Area) <= Precision.eps) continue;
                    Face ringFace = MakeFacePreservingCurves(openFace.Surface.Clone(), candidate);
                    if (ringFace == null || !ringFace.CheckConsistency()) return null;
                    ringFaces.Add(ringFace);
                }
                if (ringFaces.Count > 0) return ringFaces;
            }
            catch { }

            // Fallback for simple rectangular selections without holes.
            if (openFace.HoleCount == 0)
            {
                try
                {
                    // Outline with the inset as its only hole, used when subtraction gave nothing.
                    SimpleShape holedShape = new SimpleShape(openFace.Area.Outline.Clone(), new[] { innerShape.Outline.Clone() });
                    Face ringFace = MakeFacePreservingCurves(openFace.Surface.Clone(), holedShape);
                    if (ringFace != null && ringFace.CheckConsistency()) return new List<Face> { ringFace };
                }
                catch { }
            }
            return null;
        }
        /// <summary>
        /// Replaces several faces of a result that lie on the opening plane with one rim face, when
        /// their total area matches the expected rim area. Returns null when the opening has curved
        /// edges, the rim is not a single face or the areas differ.
        /// </summary>
        static Solid TryMergeOpeningPlaneRingFaces(Shell sourceShell, Face openFace, double thickness, Solid result)
        {
            if (sourceShell == null || openFace == null || thickness <= 0.0 || !IsUsableShellSolid(result)) return null;
            if (!(openFace.Surface is PlaneSurface)) return null;
            if (!GetFacePlane(openFace, out Plane openPlane)) return null;
            // Only straight-edged openings are merged.
            if (HasCurvedOutline(openFace)) return null;
            if (!TryGetOpenFaceDirections(sourceShell, openFace, openPlane, out GeoVector outward, out GeoVector inward, out double depth)) return null;

            // Opening shape with no shared edges, so a uniform inset.
            SimpleShape innerShape = MakeReleaseOpeningShape(openFace, new HashSet<Face> { openFace }, thickness);
            if (innerShape == null || innerShape.Empty) return null;
            List<Face> capFaces = MakeOpenCapRingFaces(openFace, innerShape);
            // Only a rim that is one face can be merged.
            if (capFaces == null || capFaces.Count != 1) return null;
            // A rim face with a non-manifold boundary is rejected.
            if (Shell.HasNonManifoldFaceBoundary(capFaces[0])) return null;

            // Expected rim area; zero means the triangulation failed.
            double expectedArea = GetTriangulatedFaceArea(capFaces[0]);
            if (expectedArea <= Precision.eps) return null;

            Shell resultShell = result.Shells[0];
            BoundingCube resultExtent = resultShell.GetExtent(0.0);
            double tol = Math.Max(Precision.eps, (resultExtent.IsEmpty ? 1.0 : resultExtent.Size) * 1E-07);
            List<int> remainingCapIndices = new List<int>();
            double remainingCapArea = 0.0;
            Face[] resultFaces = resultShell.Faces;
            for (int i = 0; i < resultFaces.Length; ++i)
            {
                Face face = resultFaces[i];
                // Result faces whose centre lies on the opening plane make up the current rim.
                if (!IsFaceOnOpeningPlane(face, openPlane, inward, tol)) continue;
                double area = GetTriangulatedFaceArea(face);
                if (area <= Precision.eps) continue;
                remainingCapIndices.Add(i);
                remainingCapArea += area;
            }
            // Nothing to merge when the rim is already one face or missing.
            if (remainingCapIndices.Count <= 1) return null;
            // Areas must agree within AreNearlyEqualAreas or within 2%; example: expected 400 and
            // found 396 differ by 4 ≤ 8, which is accepted.
            if (!AreNearlyEqualAreas(expectedArea, remainingCapArea) && Math.Abs(expectedArea - remainingCapArea) > Math.Max(expectedArea, remainingCapArea) * 0.02)
            {
                return null;
            }

            // All other result faces are kept as clones.
            List<Face> resultFaceList = new List<Face>();
            for (int i = 0; i < resultFaces.Length; ++i)
            {
                if (remainingCapIndices.Contains(i)) continue;
                Face retained = resultFaces[i].Clone() as Face;
                if (retained == null) return null;
                resultFaceList.Add(retained);
            }
            // The single new rim face replaces the ones removed.
            resultFaceList.Add(capFaces[0]);
            return MakeSolidFromFaces(resultFaceList);
        }
        /// <summary>
        /// Makes a face from a 2D shape on a surface, first from the shape's own curves as loops
        /// and then from the shape object. Returns the first consistent face, or null.
        /// </summary>
        static Face MakeFacePreservingCurves(ISurface surface, SimpleShape shape)
        {
            if (surface == null || shape == null || shape.Empty) return null;
            // First construct directly from the source boundary curves so their geometry is preserved;
            // fall back to the shape-based construction.
            try
            {
                // The surface's bounds are set to the shape's box before the face is made.
                surface.SetBounds(shape.GetExtent());
                List<List<ICurve2D>> loops = new List<List<ICurve2D>>();
                // The outline is passed in its own direction and holes reversed.
                loops.Add(GetBorderCurves(shape.Outline, false));
                Border[] holes = shape.Holes;
                for (int i = 0; i < holes.Length; ++i)
                {
                    // reverse=true flips each hole's direction.
                    loops.Add(GetBorderCurves(holes[i], true));
                }
                Face direct = Face.MakeFace(surface, loops);
                if (direct != null && direct.CheckConsistency()) return direct;
            }
            catch { }

            try
            {
                // Second try, from a clone of the shape.
                Face shaped = Face.MakeFace(surface, shape.Clone());
                if (shaped != null && shaped.CheckConsistency()) return shaped;
            }
            catch { }

            return null;
        }

        /// <summary>
        /// Cloned segments of a border, optionally reversed in order and in each curve's direction.
        /// </summary>
        static List<ICurve2D> GetBorderCurves(Border border, bool reverse)
        {
            ICurve2D[] original = border.GetClonedSegments();
            if (reverse)
            {
                Array.Reverse(original);
                for (int i = 0; i < original.Length; ++i) original[i].Reverse();
            }
            return new List<ICurve2D>(original);
        }
        /// <summary>
        /// True when the face's extent centre lies within 100·precision of the opening plane,
        /// measured along inward; false on exceptions.
        /// </summary>
        static bool IsFaceOnOpeningPlane(Face face, Plane openPlane, GeoVector inward, double precision)
        {
            if (face == null) return false;
            try
            {
                GeoPoint center = face.GetExtent(0.0).GetCenter();
                // Absolute value, so faces on either side within the tolerance count.
                double signedDistance = Math.Abs((center - openPlane.Location) * inward);
                return signedDistance <= precision * 100.0;
            }
            catch { return false; }
        }
        /// <summary>
        /// Joins faces into one closed, valid solid. ConnectFaces is tried with increasing
        /// tolerances, then SewFaces with the same series; each attempt works on fresh clones. Null
        /// if any face is null or every attempt fails.
        /// </summary>
        static Solid MakeSolidFromFaces(List<Face> faces)
        {
            if (faces == null || faces.Count == 0) return null;
            BoundingCube extent = BoundingCube.EmptyBoundingCube;
            for (int i = 0; i < faces.Count; ++i)
            {
                if (faces[i] == null) return null;
                extent.MinMax(faces[i].GetExtent(0.0));
            }
            // tol is the larger of Precision.eps and 1e-8 of the combined size; size 1000 gives
            // 1e-5, so the attempts use eps, 1e-5, 1e-4 and 1e-3 when eps is small.
            double tol = extent.IsEmpty ? Precision.eps : Math.Max(Precision.eps, extent.Size * 1E-08);

            // Connect with the exact tolerance first, then with increasing relative tolerances.
            double[] tolerances = new double[] { Precision.eps, tol, tol * 10.0, tol * 100.0 };
            for (int attempt = 0; attempt < tolerances.Length; ++attempt)
            {
                // Fresh clones per attempt, so a failed attempt does not leave edges connected on
                // the next one.
                Face[] cloneFaces = CloneFaces(faces);
                if (cloneFaces == null) return null;
                try
                {
                    if (attempt == 0) TraceFaceAssembly("before ConnectFaces", new List<Face>(cloneFaces));
                    // Connects edges whose ends lie within the tolerance.
                    Shell.ConnectFaces(cloneFaces, tolerances[attempt], 0.0);
                    if (attempt == 0) TraceFaceAssembly("after ConnectFaces", new List<Face>(cloneFaces));
                    Shell shell = Shell.MakeShell(cloneFaces, false);
                    Solid candidate = MakeSolidIfClosed(shell);
                    if (candidate != null) return candidate;
                }
                catch
                {
                }
            }

            // Fall back to sewing with the same tolerance progression.
            for (int attempt = 0; attempt < tolerances.Length; ++attempt)
            {
                // The sewing attempts also start from clean clones.
                Face[] cloneFaces = CloneFaces(faces);
                if (cloneFaces == null) return null;
                try
                {
                    // Any sewn shell that passes MakeSolidIfClosed is returned.
                    Shell[] sewn = Make3D.SewFaces(cloneFaces, tolerances[attempt], false);
                    for (int shellIndex = 0; shellIndex < sewn.Length; ++shellIndex)
                    {
                        Solid candidate = MakeSolidIfClosed(sewn[shellIndex]);
                        if (candidate != null) return candidate;
                    }
                }
                catch
                {
                }
            }
            return null;
        }

        /// <summary>
        /// Writes each face's surface, areas, extent, orientation and edge loops to standard error,
        /// only when the separate identity trace variable is set.
        /// </summary>
        static void TraceFaceAssembly(string stage, List<Face> faces)
        {
            // "1" or "true" in any letter case enables it.
            string value = Environment.GetEnvironmentVariable("IXVITO_TRACE_SHELL_IDENTITY");
            if (value != "1" && !string.Equals(value, "true", StringComparison.OrdinalIgnoreCase)) return;
            Action<string> write = message => Console.Error.WriteLine("[ShellIdentity] " + message);
            if (faces == null)
            {
                write(stage + ": null faces");
                return;
            }
            write(stage + ": faceCount=" + faces.Count.ToString());
            for (int faceIndex = 0; faceIndex < faces.Count; ++faceIndex)
            {
                Face face = faces[faceIndex];
                if (face == null)
                {
                    write("  face[" + faceIndex.ToString() + "] null");
                    continue;
                }
                // Raw parameter-curve area, or "invalid" when it cannot be computed.
                string rawPCurveArea = GetRawPCurveArea(face, out double rawArea) ? rawArea.ToString("R") : "invalid";
                BoundingCube extent = face.GetExtent(0.0);
                string normal = "unavailable";
                try
                {
                    GeoPoint2D p = face.Area.GetSomeInnerPoint();
                    normal = face.Surface.GetNormal(p).ToString();
                }
                catch { }
                write("  face[" + faceIndex.ToString() + "] hash=" + face.GetHashCode().ToString() +
                    " surface=" + (face.Surface?.GetType().Name ?? "null") +
                    " area=" + Math.Abs(face.Area.Area).ToString("R") + " rawPCurveArea=" + rawPCurveArea +
                    " extent=" + extent.ToString() + " holes=" + face.HoleCount.ToString() +
                    " orientedOutward=" + face.OrientedOutward.ToString() + " normal=" + normal);
                TraceFaceAssemblyLoop(write, face, "outline", face.OutlineEdges);
                for (int holeIndex = 0; holeIndex < face.HoleCount; ++holeIndex)
                {
                    TraceFaceAssemblyLoop(write, face, "hole[" + holeIndex.ToString() + "]", face.HoleEdges(holeIndex));
                }
            }
        }

        /// <summary>
        /// Sums the GetArea values of the 2D curves of the outline and every hole loop. False when
        /// a curve is missing, throws, or the sum is not finite.
        /// </summary>
        static bool GetRawPCurveArea(Face face, out double area)
        {
            area = 0.0;
            if (face == null) return false;
            // A missing curve in any loop makes the whole sum invalid.
            if (!AddRawPCurveArea(face, face.OutlineEdges, ref area)) return false;
            for (int holeIndex = 0; holeIndex < face.HoleCount; ++holeIndex)
            {
                if (!AddRawPCurveArea(face, face.HoleEdges(holeIndex), ref area)) return false;
            }
            // Positive and negative winding may legitimately cancel to zero. Reject only NaN/Infinity.
            return !double.IsNaN(area) && !double.IsInfinity(area);
        }

        /// <summary>
        /// Adds each edge's 2D curve GetArea value on the face to area; false at the first missing
        /// curve or non-finite value.
        /// </summary>
        static bool AddRawPCurveArea(Face face, Edge[] edges, ref double area)
        {
            if (face == null || edges == null) return false;
            for (int edgeIndex = 0; edgeIndex < edges.Length; ++edgeIndex)
            {
                ICurve2D curve = null;
                try { curve = edges[edgeIndex]?.Curve2D(face); }
                catch { }
                if (curve == null) return false;
                double contribution;
                try { contribution = curve.GetArea(); }
                catch { return false; }
                // NaN or infinite values stop the sum.
                if (double.IsNaN(contribution) || double.IsInfinity(contribution)) return false;
                area += contribution;
            }
            return true;
        }
        /// <summary>
        /// Writes one trace line per edge: the 3D curve ends, the vertex positions, the 2D curve
        /// ends and their 3D images, the direction flag, both face hashes and whether the
        /// connection is oriented.
        /// </summary>
        static void TraceFaceAssemblyLoop(Action<string> write, Face face, string loopName, Edge[] edges)
        {
            if (write == null || face == null || edges == null) return;
            for (int edgeIndex = 0; edgeIndex < edges.Length; ++edgeIndex)
            {
                Edge edge = edges[edgeIndex];
                if (edge == null)
                {
                    write("    " + loopName + " edge[" + edgeIndex.ToString() + "] null");
                    continue;
                }
                string curve = edge.Curve3D == null ? "null" : edge.Curve3D.StartPoint.ToString() + " -> " + edge.Curve3D.EndPoint.ToString();
                string vertices = edge.Vertex1 == null || edge.Vertex2 == null ? "null" : edge.Vertex1.Position.ToString() + " -> " + edge.Vertex2.Position.ToString();
                string pcurve = "null";
                try
                {
                    ICurve2D pcurve2d = edge.Curve2D(face);
                    if (pcurve2d != null)
                    {
                        write("    " + loopName + " edge[" + edgeIndex.ToString() + "] pcurve2d=" +
                            pcurve2d.StartPoint.x.ToString("G9") + "," + pcurve2d.StartPoint.y.ToString("G9") + " -> " +
                            pcurve2d.EndPoint.x.ToString("G9") + "," + pcurve2d.EndPoint.y.ToString("G9"));
                        GeoPoint a = face.Surface.PointAt(pcurve2d.StartPoint);
                        GeoPoint b = face.Surface.PointAt(pcurve2d.EndPoint);
                        pcurve = a.ToString() + " -> " + b.ToString();
                    }
                }
                catch { }
                bool forward = false;
                try { forward = edge.Forward(face); }
                catch { }
                string primary = edge.PrimaryFace == null ? "null" : edge.PrimaryFace.GetHashCode().ToString();
                string secondary = edge.SecondaryFace == null ? "null" : edge.SecondaryFace.GetHashCode().ToString();
                // "open" marks an edge with only one face.
                string orientedConnection = edge.SecondaryFace == null ? "open" : edge.IsOrientedConnection.ToString();
                write("    " + loopName + " edge[" + edgeIndex.ToString() + "] hash=" + edge.GetHashCode().ToString() +
                    " curveHash=" + (edge.Curve3D?.GetHashCode().ToString() ?? "null") +
                    " curve=" + curve + " vertices=" + vertices + " pcurve=" + pcurve + " forward=" + forward.ToString() +
                    " primary=" + primary + " secondary=" + secondary + " orientedConnection=" + orientedConnection);
            }
        }

        /// <summary>
        /// Clones every face; null if any clone is not a Face.
        /// </summary>
        static Face[] CloneFaces(List<Face> faces)
        {
            Face[] array = new Face[faces.Count];
            for (int i = 0; i < faces.Count; ++i)
            {
                array[i] = faces[i].Clone() as Face;
                if (array[i] == null) return null;
            }
            return array;
        }

        /// <summary>
        /// Turns a shell into a solid only if it has no open edges, is closed, has a manifold
        /// boundary, passes BRepOffsetTrim's shell validation and CheckConsistency. The shell is
        /// then oriented outward.
        /// </summary>
        static Solid MakeSolidIfClosed(Shell shell)
        {
            // The open edge count and IsClosed are both required.
            if (shell == null || shell.OpenEdges.Length != 0 || !shell.IsClosed) return null;
            if (Shell.HasNonManifoldFaceBoundary(shell)) return null;
            // Validation output is discarded; only the verdict matters.
            if (!BRepOffsetTrim.ValidateShellCandidate(shell, "shell command fallback", TraceShell, out _)) return null;
            try
            {
                if (!shell.CheckConsistency()) return null;
            }
            catch
            {
                return null;
            }
            // Orientation is fixed only after all checks pass.
            shell.AssertOutwardOrientation();

            return Solid.MakeSolid(shell);
        }

        /// <summary>
        /// Clears any preview object and reports whether target, faces and thickness are set.
        /// Unlike ShellBuildInputsReady, it does not fill in the target.
        /// </summary>
        private bool Recalc()
        {
            ActiveObject = null;
            return targetSolid != null && openFaces.Count > 0 && thickness > 0.0;
        }
        /// <summary>
        /// Enter finishes the command when the inputs are ready; otherwise the base class handles
        /// it, for example by moving to the next input.
        /// </summary>
        public override bool OnEnter(object sender)
        {
            if (ShellBuildInputsReady())
            {
                OnDone();
                return true;
            }
            return base.OnEnter(sender);
        }

        /// <summary>
        /// Escape cancels a running computation and hides its progress before the base class
        /// handles the key.
        /// </summary>
        public override bool OnEscape(object sender)
        {
            CancelShellOperation();
            return base.OnEscape(sender);
        }
        /// <summary>
        /// Parameterless overload, forwarded with a null sender.
        /// </summary>
        public override bool OnEscape()
        {
            return OnEscape(null);
        }

        /// <summary>
        /// Finish starts the build, or shows an error when inputs are missing; Abort behaves like
        /// Escape.
        /// </summary>
        public override bool OnCommand(string MenuId)
        {
            switch (MenuId)
            {
                case "MenuId.Construct.Finish":
                    if (!ShellBuildInputsReady())
                    {
                        // The message tells the user what is missing; the command counts as
                        // handled either way.
                        thicknessInput?.SetError("Select a release face and enter a positive shell thickness.");
                        return true;
                    }
                    OnDone();
                    return true;
                case "MenuId.Construct.Abort":
                    return OnEscape();
            }
            return base.OnCommand(MenuId);
        }

        /// <summary>
        /// Finish is enabled only when inputs are ready and no build is running; Abort is always
        /// enabled.
        /// </summary>
        public override bool OnUpdateCommand(string MenuId, CommandState CommandState)
        {
            switch (MenuId)
            {
                case "MenuId.Construct.Finish":
                    // This also runs EnsureTargetSolidFromOpenFaces as a side effect.
                    CommandState.Enabled = !completionInProgress && ShellBuildInputsReady();
                    return true;
                case "MenuId.Construct.Abort":
                    CommandState.Enabled = true;
                    return true;
            }
            return base.OnUpdateCommand(MenuId, CommandState);
        }

        /// <summary>
        /// Hides the cancellable progress overlay once and forgets its frame.
        /// </summary>
        private void HideShellProgress()
        {
            // The flag makes repeated calls from cancellation, completion and cleanup harmless.
            if (!shellProgressVisible) return;
            shellProgressVisible = false;

            // Hide the native cancel progress overlay.
            try { shellProgressFrame?.UIService?.ShowProgressBar(false, 0.0, null); }
            catch (Exception) { }

            shellProgressFrame = null;
        }
        /// <summary>
        /// Cancels the running computation and hides the overlay; also the cancel callback of the
        /// overlay.
        /// </summary>
        private void CancelShellOperation()
        {
            shellCancellation?.Cancel();
            HideShellProgress();
        }
        /// <summary>
        /// Cleanup when the action ends: the build is cancelled unless it already completed, and
        /// the overlay and highlights are removed.
        /// </summary>
        public override void OnRemoveAction()
        {
            // After a successful replacement there is nothing to cancel.
            if (!completionCompleted) CancelShellOperation();
            HideShellProgress();
            ClearExtraFaceHighlights();
            base.OnRemoveAction();
        }
        /// <summary>
        /// Deactivating during a running build cancels it, so the result is not applied to an
        /// inactive action.
        /// </summary>
        public override void OnInactivate(Action next, bool removing)
        {
            // Only a build still in progress is cancelled.
            if (completionInProgress && !completionCompleted) CancelShellOperation();
            base.OnInactivate(next, removing);
        }

        /// <summary>
        /// Builds the shell in the background and swaps it into the model. The selection is mapped
        /// to face indices, the original is cloned, a worker computes on the clone, and after the
        /// await the code checks that nothing relevant changed before replacing the original in one
        /// undo step. On failure the action stays active with an error message.
        /// </summary>
        public override async void OnDone()
        {
            // Guards against a second start and against missing inputs.
            if (completionInProgress || completionCompleted || !ShellBuildInputsReady()) return;
            // Keep the action alive while the native kernel runs off the UI thread.
            // Enter may be pressed again during the short completion interval; completionInProgress prevents
            // a second native shell attempt. Build failure intentionally stays active with an error.
            completionInProgress = true;
            // A fresh token source per run; the field points to it so Escape can cancel it.
            CancellationTokenSource cancellation = new CancellationTokenSource();
            shellCancellation = cancellation;
            // Frame, project and model are captured so the code after the await can detect a
            // switch to another document.
            IFrame operationFrame = Frame;
            Project project = operationFrame.Project;
            Model model = project.GetActiveModel();
            // original is the solid the user picked; it is never shelled directly.
            Solid original = targetSolid;
            // The owner is recorded to tell whether the solid was moved while computing.
            IGeoObjectOwner owner = original.Owner;
            // Any change to the original while computing cancels the build, since the result would
            // be based on stale geometry.
            ChangeDelegate changed = (sender, change) => cancellation.Cancel();
            bool watching = false;
            try
            {
                Face[] sourceFaces = original.Shells[0].Faces;
                // Release faces mapped onto the original's shell, deduplicated.
                List<Face> releaseFaces = NormalizeOpenFaces(original.Shells[0], openFaces);
                // Indices into the face array carry the selection over to the clone, whose faces
                // are different objects.
                int[] selectedIndices = releaseFaces.ConvertAll(face => System.Array.IndexOf(sourceFaces, face)).ToArray();
                // A face that is not found by reference gives -1 and stops the build without an
                // error; the finally block still runs.
                if (selectedIndices.Length == 0 || Array.Exists(selectedIndices, i => i < 0)) return;

                // Subscribed only now, so the early return above needs no unsubscribe; watching
                // records that one is needed.
                original.DidChangeEvent += changed;
                watching = true;

                // The computation runs on this clone.
                Solid working = original.Clone() as Solid;
                // The clone must have one shell with the same face count, or the indices would
                // point to the wrong faces.
                if (working?.Shells.Length != 1 || working.Shells[0].Faces.Length != sourceFaces.Length) return;

                // A separate instance with only the fields MakeShellResult reads, so the
                // background thread does not touch this action's inputs or feedback.
                Constr3DShell shellWorker = new Constr3DShell() { targetSolid = working, thickness = thickness };
                // The clone's faces at the same indices become the worker's release faces.
                foreach (int index in selectedIndices) shellWorker.openFaces.Add(working.Shells[0].Faces[index]);

                // Recorded before the overlay is shown, so HideShellProgress can hide it on this
                // frame.
                shellProgressFrame = operationFrame;
                shellProgressVisible = true;
                // Shows a progress message with a cancel button wired to CancelShellOperation.
                operationFrame.UIService.ShowCancellableProgress("シェルを計算しています（Escで中止）", CancelShellOperation);
                // The token is checked before starting and also passed to Task.Run; a cancelled
                // run throws OperationCanceledException at the await.
                Solid result = await Task.Run(() =>
                {
                    // Stops before the expensive work if cancellation came in while the task was
                    // queued.
                    cancellation.Token.ThrowIfCancellationRequested();
                    return shellWorker.MakeShellResult();
                }, cancellation.Token);
                // After the await the result is dropped without a message if the build was
                // cancelled, the action is no longer active, the project or active model changed,
                // or the original moved to another owner.
                if (cancellation.IsCancellationRequested || !IsActive || operationFrame.Project != project ||
                    project.GetActiveModel() != model || original.Owner != owner) return;
                // A null result keeps the action active with an error, so the user can change
                // faces or thickness and try again.
                if (result == null)
                {
                    thicknessInput?.SetError("Shell could not be created for the selected face and thickness.");
                    return;
                }

                // Stop watching the source before replacing it, so the replacement does not cancel the operation.
                original.DidChangeEvent -= changed;
                watching = false;

                // Clears any preview before the model is changed.
                ActiveObject = null;

                // Removing the original and adding the result happen in one undo frame, so a
                // single undo restores the original.
                using (var undo = project.Undo.UndoFrame)
                {
                    // The result goes into the same owner as the original, so it keeps the
                    // original's place, for example inside a block.
                    if (owner != null)
                    {
                        owner.Remove(original);
                        owner.Add(result);
                    }
                    else
                    {
                        // Without an owner, the active model is used.
                        model.Remove(original);
                        model.Add(result);
                    }
                }

                // Marks success before cleanup, so OnRemoveAction called from base.OnDone does not
                // cancel anything.
                completionCompleted = true;
                ClearExtraFaceHighlights();
                HideShellProgress();
                // The base class ends the action.
                base.OnDone();
                operationFrame.ActiveView?.InvalidateAll();
            }
            catch (OperationCanceledException) { return; }
            catch (Exception ex) when (!(ex is ThreadAbortException))
            {
                // Other exceptions show the error only when the action is still active in the same
                // project.
                if (IsActive && operationFrame.Project == project)
                    thicknessInput?.SetError("Shell could not be created for the selected face and thickness.");
            }
            finally
            {
                // Unsubscribes on every path, including early returns and exceptions.
                if (watching) original.DidChangeEvent -= changed;
                // Only clear the token for the same wait that created this operation.
                if (ReferenceEquals(shellCancellation, cancellation))
                {
                    // A newer run may have replaced the token; then its overlay and token are left
                    // alone.
                    HideShellProgress();
                    shellCancellation = null;
                }
                // This run's token source is disposed on every path.
                cancellation.Dispose();
                // Cleared last, so a new build can start only after all cleanup is done.
                completionInProgress = false;
            }
        }
    }
}
