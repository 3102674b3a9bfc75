/*
 * Lets the user tilt (draft) chosen planar or cylindrical faces of a shell by an angle about a
 * neutral plane, with a live preview. The steps run in order: pick faces, then pick a reference
 * edge (its neighbouring plane, or a plane built for sheet-metal outlines, becomes the neutral
 * face), then type an angle or drag it on a rotation gizmo. Each of these steps calls
 * UpdateLightweightPreview, which redraws translucent rotated copies of the planar faces and
 * repositions the gizmo. OnDone groups the selection by owning shell and gives each group a
 * detached copy of this action from CreateShellDraft. On that copy TryBuildDraft tries, in turn, a
 * cylindrical band radius change, a ruled extrusion of an offset profile, a sheet-metal taper,
 * parametric face rotation and plane cutting of convex shells. FaceEditResult.ApplyAll runs only
 * after every shell has produced a replacement.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Actions;
using RalveLin.Attribute;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin.Actions
{
    /// <summary>
    /// 物体の変形
    /// </summary>
    class Constr3DTaperFaces : ConstructAction
    {
        /// <summary>
        /// Faces handed to the constructor; may be null. They pass through AddFace once in
        /// OnSetAction, so unsuitable ones are dropped silently.
        /// </summary>
        readonly IEnumerable<Face> preselectedFaces;
        /// <summary>
        /// Current selection, kept in pick order and without duplicates because AddFace checks
        /// Contains. The order matters: the sheet-outline logic treats element 0 as the selected
        /// side, and ToggleFace takes the target shell from the first entry.
        /// </summary>
        readonly List<Face> selectedFaces;
        /// <summary>
        /// Exactly the faces this action added to FeedBack's selected highlighting, so
        /// ClearExtraHighlights can remove those and nothing else.
        /// </summary>
        readonly List<IGeoObject> extraHighlightedFaces;
        /// <summary>
        /// Translucent rotated clones shown by UpdateLightweightPreview; they are owned here and
        /// removed from FeedBack by ClearPreviewFaces before each rebuild and when the action ends.
        /// </summary>
        readonly List<Face> previewFaces;
        BRepObjectInput faceInput;
        BRepObjectInput axisEdgeInput;
        AngleInput angleInput;
        /// <summary>
        /// Shell of the first accepted face. AddFace sets it only while it is null, so faces of
        /// other shells can still be selected; preview and OnDone therefore group faces by their
        /// owner, and each per-shell copy gets its own targetShell.
        /// </summary>
        Shell targetShell;
        /// <summary>
        /// These three fields form one triple. OnMouseOverAxisEdge sets all three together, and
        /// ClearReferenceEdge resets all three. neutralFace may be a face built on the fly with no
        /// Owner, which TryGetGizmoBasis detects.
        /// </summary>
        Edge referenceEdge;
        Face referenceSelectedFace;
        Face neutralFace;
        /// <summary>
        /// Draft angle in radians; code converts it to double and passes it to Math.Tan and to
        /// SweepAngle. It starts at zero, and OnDone refuses to build while it is within
        /// Precision.eps of zero.
        /// </summary>
        Angle taperAngle;
        /// <summary>
        /// Outputs of TryBuildDraft on a per-shell copy: the sheet-metal solid when that path
        /// succeeds, or the exception message when it fails. OnDone reads both from the copy.
        /// </summary>
        RalveLin.GeoObject.Solid sheetMetalResult;
        string sheetMetalEditError;
        Constr3DFaceRotate.RotationGizmoFeedback rotationGizmo;
        /// <summary>
        /// State of a gizmo drag, captured on mouse down and used to turn each later pointer
        /// position into an absolute angle relative to the press point.
        /// </summary>
        bool gizmoDragging;
        int gizmoDragSign;
        int gizmoDragStartX;
        int gizmoDragStartY;
        double gizmoDragStartAngle;
        double gizmoDragTangentX;
        double gizmoDragTangentY;
        double gizmoDragRadiusPixels;

        /// <summary>
        /// Also used by CreateShellDraft through an object initializer. Such copies never get
        /// OnSetAction, so their inputs and gizmo stay null; they are used only for computation.
        /// </summary>
        public Constr3DTaperFaces() : this(null)
        {
        }

        /// <summary>
        /// The lists are created here rather than in OnSetAction, so every detached copy has its
        /// own collections and filling a copy's selectedFaces never touches the interactive
        /// instance.
        /// </summary>
        public Constr3DTaperFaces(IEnumerable<Face> preselectedFaces)
        {
            this.preselectedFaces = preselectedFaces;
            this.selectedFaces = new List<Face>();
            this.extraHighlightedFaces = new List<IGeoObject>();
            this.previewFaces = new List<Face>();
            // A zero angle means no preview faces are drawn, and OnDone sends focus to the angle
            // input instead of building.
            this.taperAngle = new Angle(0.0);
        }

        public override string GetID()
        {
            return "Constr.Face.Taper";
        }

        public override void OnSetAction()
        {
            this.TitleId = "Constr.Face.Taper";
            // Sets the cursor named "RotateSmall" for the case where nothing was snapped.
            base.SetCursor(RalveLin.GeoObject.SnapPointFinder.DidSnapModes.DidNotSnap, "RotateSmall");
            this.faceInput = new BRepObjectInput("Constr.Face.Taper.Faces");
            // The face input accepts many faces, including rectangle selection, and starts as
            // required until at least one face is selected.
            this.faceInput.MultipleInput = true;
            this.faceInput.EnableFaceRectangleSelection = true;
            this.faceInput.Optional = false;
            this.faceInput.MouseOverBRepObjectsEvent += new BRepObjectInput.MouseOverBRepObjectsDelegate(this.OnMouseOverFaces);
            // The edge input takes a single edge; OnMouseOverAxisEdge accepts only edges that
            // TryGetNeutralFace can resolve against the current selection.
            this.axisEdgeInput = new BRepObjectInput("Constr.Face.Taper.AxisEdge");
            this.axisEdgeInput.MultipleInput = false;
            this.axisEdgeInput.Optional = false;
            this.axisEdgeInput.MouseOverBRepObjectsEvent += new BRepObjectInput.MouseOverBRepObjectsDelegate(this.OnMouseOverAxisEdge);
            // The angle input has no storage of its own here: it reads through GetTaperAngle and
            // writes through SetTaperAngle, so taperAngle is the single source of truth.
            this.angleInput = new AngleInput("Constr.Face.Taper.Angle", this.taperAngle);
            this.angleInput.SetAngleEvent += new AngleInput.SetAngleDelegate(this.SetTaperAngle);
            this.angleInput.GetAngleEvent += new AngleInput.GetAngleDelegate(this.GetTaperAngle);
            base.SetInput(new object[]
            {
                this.faceInput,
                this.axisEdgeInput,
                this.angleInput
            });
            // The gizmo lives in FeedBack for the whole action; UpdateLightweightPreview either
            // sets it from TryGetGizmoBasis or hides it.
            this.rotationGizmo = new Constr3DFaceRotate.RotationGizmoFeedback();
            base.FeedBack.Add(this.rotationGizmo);
            base.OnSetAction();
            // Preselected faces go through AddFace, which skips null faces, faces that are neither
            // planar nor cylindrical, and faces not owned by a Shell.
            if (this.preselectedFaces != null)
            {
                foreach (Face face in this.preselectedFaces)
                {
                    this.AddFace(face);
                }

                this.UpdateFaceFeedback(null);
            }

            // If at least one preselected face survived, face picking is finished: the input is
            // made optional and fixed, and focus jumps to the edge. For example, a preselection of
            // only a spherical face leaves the count at zero, so focus stays on face picking.
            if (this.selectedFaces.Count > 0)
            {
                this.faceInput.Optional = true;
                this.faceInput.Fixed = true;
                base.SetFocus(this.axisEdgeInput, true);
            }
            else
            {
                base.SetFocus(this.faceInput, true);
            }

            // Pushes the current angle (zero for a fresh action) into the input's display, then
            // builds the first preview and places or hides the gizmo.
            this.angleInput.RefreshValueFromSource();
            this.UpdateLightweightPreview();
        }

        /// <summary>
        /// Hover and click handler for faces. It returns true when the hit list holds at least one
        /// planar or cylindrical face owned by a Shell, and false otherwise so the input reports
        /// nothing under the cursor. The selection changes only when up is true.
        /// </summary>
        bool OnMouseOverFaces(BRepObjectInput sender, object[] bRepObjects, bool up)
        {
            Face pickedFace = null;
            for (int i = 0; i < bRepObjects.Length; ++i)
            {
                Face face = bRepObjects[i] as Face;
                if (face != null && IsDraftableFace(face) && face.Owner as Shell != null)
                {
                    pickedFace = face;
                    break;
                }
            }

            if (pickedFace == null)
            {
                return false;
            }

            if (up)
            {
                // A rectangle commit only adds the qualifying faces and never removes any; a
                // single click toggles the first qualifying face under the cursor.
                if (sender.IsRectangleSelectionCommit)
                {
                    for (int i = 0; i < bRepObjects.Length; ++i)
                    {
                        Face face = bRepObjects[i] as Face;
                        if (face != null && IsDraftableFace(face) && face.Owner as Shell != null)
                        {
                            this.AddFace(face);
                        }
                    }
                }
                else
                {
                    this.ToggleFace(pickedFace);
                }

                // TryGetNeutralFace depends on which faces are selected, so any change to the
                // selection drops the reference edge and the user must pick it again.
                this.ClearReferenceEdge();
                this.UpdateFaceFeedback(null);
                // The face input becomes optional once something is selected, letting the action
                // move on; after all faces are removed by toggling, it becomes required again.
                this.faceInput.Optional = this.selectedFaces.Count > 0;
                this.ActiveObject = null;
                this.UpdateLightweightPreview();
            }

            return true;
        }

        /// <summary>
        /// Removing a face recomputes targetShell from the first remaining face, or sets it to null
        /// when the list is empty, so the next AddFace sets it again.
        /// </summary>
        void ToggleFace(Face face)
        {
            if (this.selectedFaces.Contains(face))
            {
                this.selectedFaces.Remove(face);
                this.targetShell = this.selectedFaces.FirstOrDefault()?.Owner as Shell;
            }
            else
            {
                this.AddFace(face);
            }
        }

        /// <summary>
        /// The only path that grows the selection. It accepts a face only if it is planar or
        /// cylindrical and owned by a Shell, and it adds a face that is already present just once.
        /// </summary>
        void AddFace(Face face)
        {
            if (face == null || !IsDraftableFace(face))
            {
                return;
            }

            Shell shell = face.Owner as Shell;
            if (shell == null)
            {
                return;
            }

            if (this.targetShell == null)
            {
                this.targetShell = shell;
            }

            if (!this.selectedFaces.Contains(face))
            {
                this.selectedFaces.Add(face);
            }
        }

        /// <summary>
        /// Sends the whole selection to the face input with current marked, then adds every other
        /// selected face to FeedBack's selected set. Callers here pass null, so every selected face
        /// gets the extra highlight. Old highlights are cleared first so the same face is not added
        /// twice.
        /// </summary>
        void UpdateFaceFeedback(Face current)
        {
            this.ClearExtraHighlights();
            BRepObjectInput input = this.faceInput;
            if (input != null)
            {
                object[] selected = this.selectedFaces.ToArray();
                input.SetBRepObject(selected, current);
            }

            for (int i = 0; i < this.selectedFaces.Count; ++i)
            {
                Face face = this.selectedFaces[i];
                if (!object.ReferenceEquals(face, current))
                {
                    // A FeedBack failure only loses that one highlight; the face stays selected.
                    try
                    {
                        this.FeedBack.AddSelected(face);
                        this.extraHighlightedFaces.Add(face);
                    }
                    catch
                    {
                    }
                }
            }
        }

        /// <summary>
        /// Removal errors are swallowed so the list is always emptied and does not hold faces that
        /// can no longer be removed.
        /// </summary>
        void ClearExtraHighlights()
        {
            for (int i = 0; i < this.extraHighlightedFaces.Count; ++i)
            {
                try
                {
                    this.FeedBack.RemoveSelected(this.extraHighlightedFaces[i]);
                }
                catch
                {
                }
            }

            this.extraHighlightedFaces.Clear();
        }

        /// <summary>
        /// Picks the first edge in the hit list for which TryGetNeutralFace succeeds, and
        /// highlights it even on hover. On release it stores the edge, the selected side and the
        /// neutral side, then unlocks the angle and moves focus there.
        /// </summary>
        bool OnMouseOverAxisEdge(BRepObjectInput sender, object[] bRepObjects, bool up)
        {
            Edge edge = null;
            Face selectedSide = null;
            Face neutralSide = null;
            for (int i = 0; i < bRepObjects.Length; ++i)
            {
                Edge candidate = bRepObjects[i] as Edge;
                if (candidate != null && this.TryGetNeutralFace(candidate, out selectedSide, out neutralSide))
                {
                    edge = candidate;
                    break;
                }
            }

            if (edge == null)
            {
                return false;
            }

            sender.SetBRepObject(new object[] { edge }, edge);
            if (up)
            {
                this.referenceEdge = edge;
                this.referenceSelectedFace = selectedSide;
                this.neutralFace = neutralSide;
                // Fixing the edge input and freeing the angle input moves the action forward;
                // ClearReferenceEdge undoes this when the face selection changes.
                this.axisEdgeInput.Fixed = true;
                this.angleInput.Fixed = false;
                base.SetFocus(this.angleInput, true);
                this.UpdateLightweightPreview();
            }

            return true;
        }

        /// <summary>
        /// Resolves an edge into a selected side and a neutral plane side, trying the sheet-metal
        /// outline case first. Otherwise exactly one of the edge's two faces must be selected. For
        /// example, an edge between two selected faces, or between two unselected ones, is
        /// rejected.
        /// </summary>
        bool TryGetNeutralFace(Edge edge, out Face selectedSide, out Face neutralSide)
        {
            selectedSide = null;
            neutralSide = null;
            if (edge == null)
            {
                return false;
            }

            if (this.TryGetSheetOutlineReference(edge, out selectedSide, out neutralSide))
            {
                return true;
            }

            Face face1 = edge.PrimaryFace;
            Face face2 = edge.SecondaryFace;
            bool face1Selected = face1 != null && this.selectedFaces.Contains(face1);
            bool face2Selected = face2 != null && this.selectedFaces.Contains(face2);
            if (face1Selected == face2Selected)
            {
                return false;
            }

            selectedSide = face1Selected ? face1 : face2;
            neutralSide = face1Selected ? face2 : face1;
            if (selectedSide == null || neutralSide == null)
            {
                return false;
            }

            // The neutral side must be a plane. A planar selected side needs a straight edge, and
            // a cylindrical side needs an Ellipse edge (a rim); both faces must belong to the same
            // Shell.
            if (!IsDraftableFace(selectedSide) || !(neutralSide.Surface is PlaneSurface))
            {
                return false;
            }

            if (selectedSide.Surface is PlaneSurface && !(edge.Curve3D is RalveLin.GeoObject.Line))
            {
                return false;
            }

            if (selectedSide.Surface is CylindricalSurface && !(edge.Curve3D is Ellipse))
            {
                return false;
            }

            if (!(selectedSide.Owner is Shell) || selectedSide.Owner != neutralSide.Owner)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Handles a straight edge on sheet-metal parts whose metadata state is "Folded" or
        /// "Unfolded". It returns a neutral face built on the fly, with no owner, from the edge
        /// direction and a supporting plane.
        /// </summary>
        bool TryGetSheetOutlineReference(Edge edge, out Face selectedSide, out Face neutralSide)
        {
            selectedSide = null;
            neutralSide = null;
            Shell shell = null;
            Solid solid;
            bool metadataPermitsOutlineReference = false;
            if (edge.Curve3D is RalveLin.GeoObject.Line && this.selectedFaces.Count > 0
                && (shell = this.selectedFaces[0].Owner as Shell) != null
                && (solid = shell.Owner as Solid) != null)
            {
                string state = RalveLin.SheetMetal.SheetMetalPart.Read(solid)?.State;
                metadataPermitsOutlineReference = state == "Folded" || state == "Unfolded";
            }

            // The metadata test comes first in this chain, so shell, which stays null when the
            // test above failed, is never dereferenced in that case. Every selected face must be
            // planar and lie in the same shell as the edge.
            if (!metadataPermitsOutlineReference
                || !shell.Edges.Contains(edge)
                || this.selectedFaces.Any(f => f.Owner != shell || !(f.Surface is PlaneSurface)))
            {
                return false;
            }

            // Unit direction from the edge's start to its end; its sign only flips the sign of the
            // normals built from it.
            GeoVector edgeDirection = (edge.Curve3D.EndPoint - edge.Curve3D.StartPoint).Normalized;
            // Each unselected planar face on the edge is tried as a support. The face on the
            // edge's other side must be cylindrical or a plane parallel to the support, with an
            // absolute dot product above 0.999999.
            foreach (Face support in edge.Faces.Where(f => f.Surface is PlaneSurface && !this.selectedFaces.Contains(f)))
            {
                GeoVector normal = ((PlaneSurface)support.Surface).Normal.Normalized;
                Face otherSide = edge.OtherFace(support);
                if (otherSide == null)
                {
                    continue;
                }

                if (!(otherSide.Surface is CylindricalSurface))
                {
                    PlaneSurface otherPlane = otherSide.Surface as PlaneSurface;
                    if (otherPlane == null || !(Math.Abs(otherPlane.Normal.Normalized * normal) > 0.999999))
                    {
                        continue;
                    }
                }

                // Every selected face must stand perpendicular to the support (absolute normal dot
                // product at most 1e-6) and share an edge with it; otherwise the next support is
                // tried.
                if (this.selectedFaces.Any(f =>
                    Math.Abs(((PlaneSurface)f.Surface).Normal.Normalized * normal) > 1e-6
                    || !f.Edges.Any(e => e.OtherFace(f) == support)))
                {
                    continue;
                }

                // The cross product of the edge direction and the support normal is perpendicular
                // to both; it is near zero only when the edge runs along the support normal, and
                // then that support is skipped.
                GeoVector neutralDirection = edgeDirection ^ normal;
                if (neutralDirection.Length < 1e-7)
                {
                    continue;
                }

                // The neutral face is a small plane face through the edge's start point; only its
                // surface plane is used later. Its missing Owner tells TryGetGizmoBasis to place
                // the axis on the true plane intersection.
                selectedSide = this.selectedFaces[0];
                neutralSide = Face.MakeFace(
                    new PlaneSurface(new Plane(edge.Curve3D.StartPoint, neutralDirection)),
                    new BoundingRect(-1, -1, 1, 1));
                return true;
            }

            // Fallback when no support qualifies: the selected face on the edge and its neighbour
            // must be parallel planes, and the neutral normal is the edge direction crossed with
            // the selected plane's normal.
            Face selected = edge.Faces.FirstOrDefault(this.selectedFaces.Contains);
            Face other = selected == null ? null : edge.OtherFace(selected);
            if (selected?.Surface is PlaneSurface selectedPlane
                && other?.Surface is PlaneSurface otherSidePlane
                && Math.Abs(selectedPlane.Normal.Normalized * otherSidePlane.Normal.Normalized) > 0.999999)
            {
                GeoVector neutralDirection = edgeDirection ^ selectedPlane.Normal.Normalized;
                selectedSide = selected;
                neutralSide = Face.MakeFace(
                    new PlaneSurface(new Plane(edge.Curve3D.StartPoint, neutralDirection)),
                    new BoundingRect(-1, -1, 1, 1));
                return true;
            }

            return false;
        }

        /// <summary>
        /// A null face yields false, because both pattern tests fail on a null surface.
        /// </summary>
        static bool IsDraftableFace(Face face)
        {
            return face?.Surface is PlaneSurface || face?.Surface is CylindricalSurface;
        }

        /// <summary>
        /// Resets the reference triple and empties and unlocks the edge input; the angle value is
        /// kept.
        /// </summary>
        void ClearReferenceEdge()
        {
            this.referenceEdge = null;
            this.referenceSelectedFace = null;
            this.neutralFace = null;
            if (this.axisEdgeInput != null)
            {
                this.axisEdgeInput.SetBRepObject(new object[0], null);
                this.axisEdgeInput.Fixed = false;
            }
        }

        /// <summary>
        /// Rejects NaN and infinities, using Angle's conversion to double. Any finite value is
        /// stored and previewed even before an edge exists, but false is returned until a reference
        /// edge and neutral face are set.
        /// </summary>
        bool SetTaperAngle(Angle angle)
        {
            if (!double.IsFinite(angle))
            {
                return false;
            }

            this.angleInput?.SetError(null);
            this.taperAngle = angle;
            this.UpdateLightweightPreview();
            if (this.referenceEdge == null || this.neutralFace == null)
            {
                return false;
            }

            return true;
        }

        Angle GetTaperAngle()
        {
            return this.taperAngle;
        }

        /// <summary>
        /// Returns a point inside the face's parameter area, not its centroid, together with the
        /// unit surface normal there. The normal is flipped when the face is not oriented outward,
        /// so it always points out of the solid. Any exception, or a zero normal, gives false.
        /// </summary>
        static bool TryGetFaceCenterAndNormal(Face face, out GeoPoint center, out GeoVector outwardNormal)
        {
            center = GeoPoint.Origin;
            outwardNormal = GeoVector.NullVector;
            if (face?.Surface == null)
            {
                return false;
            }

            try
            {
                GeoPoint2D uv = face.Area.GetSomeInnerPoint();
                center = face.Surface.PointAt(uv);
                outwardNormal = face.Surface.GetNormal(uv);
                if (!face.OrientedOutward)
                {
                    outwardNormal.Reverse();
                }

                if (outwardNormal.IsNullVector())
                {
                    return false;
                }

                outwardNormal.Norm();
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Orients the neutral plane's unit normal toward the side where the selected faces'
        /// vertices reach farthest. For example, vertex distances of -5, 0 and +2 give a maximum
        /// magnitude of -5, so the normal is reversed. An equal magnitude does not replace the
        /// earlier value, and if every vertex lies on the plane the normal is kept as is.
        /// </summary>
        bool TryGetPullDirection(Plane neutralPlane, out GeoVector pullDirection)
        {
            pullDirection = neutralPlane.Normal;
            if (pullDirection.IsNullVector())
            {
                return false;
            }

            pullDirection.Norm();
            double maxProjectedDistance = 0.0;
            for (int i = 0; i < this.selectedFaces.Count; ++i)
            {
                Face face = this.selectedFaces[i];
                foreach (Vertex vertex in face.Vertices)
                {
                    double signedDistance = (vertex.Position - neutralPlane.Location) * pullDirection;
                    if (Math.Abs(signedDistance) > Math.Abs(maxProjectedDistance))
                    {
                        maxProjectedDistance = signedDistance;
                    }
                }
            }

            // 選択面の頂点が最も遠くまで伸びている側を正方向にする。
            if (maxProjectedDistance < 0.0)
            {
                pullDirection.Reverse();
            }

            return true;
        }

        /// <summary>
        /// Builds one rotation per selected face for the planar path, and fails as soon as any face
        /// is not a plane. Each face turns about the line where its plane meets the neutral plane.
        /// The axis sign comes from outward normal × pull direction, so the same angle tilts every
        /// face the same way relative to its outward side.
        /// </summary>
        bool TryBuildDraftTransforms(double angle, out Dictionary<Face, ModOp> faceRotations, out Plane neutralPlane, out GeoVector pullDirection)
        {
            faceRotations = new Dictionary<Face, ModOp>();
            neutralPlane = Plane.XYPlane;
            pullDirection = GeoVector.NullVector;
            if (this.neutralFace == null || !(this.neutralFace.Surface is PlaneSurface neutralSurface))
            {
                return false;
            }

            neutralPlane = neutralSurface.Plane;
            if (!this.TryGetPullDirection(neutralPlane, out pullDirection))
            {
                return false;
            }

            for (int i = 0; i < this.selectedFaces.Count; ++i)
            {
                Face face = this.selectedFaces[i];
                if (!(face.Surface is PlaneSurface facePlaneSurface))
                {
                    return false;
                }

                GeoPoint center;
                GeoVector outwardNormal;
                if (!TryGetFaceCenterAndNormal(face, out center, out outwardNormal))
                {
                    return false;
                }

                Plane facePlane = facePlaneSurface.Plane;
                GeoPoint intersectionLocation;
                GeoVector intersectionDirection;
                // Fails for a face plane parallel to the neutral plane, since such a face has no
                // hinge line on it.
                if (!facePlane.Intersect(neutralPlane, out intersectionLocation, out intersectionDirection))
                {
                    return false;
                }

                GeoVector rotationAxisDirection = outwardNormal ^ pullDirection;
                if (rotationAxisDirection.IsNullVector())
                {
                    return false;
                }

                rotationAxisDirection.Norm();
                faceRotations[face] = ModOp.Rotate(intersectionLocation, rotationAxisDirection, new SweepAngle(angle));
            }

            return faceRotations.Count > 0;
        }

        /// <summary>
        /// Computes where to draw the gizmo and what axis the sheet-metal and parametric paths
        /// rotate about. sourceCenter and sourceNormal come from the reference face, and the axis
        /// direction is sourceNormal × pull. faceSize defaults to 1.0 and otherwise is the face
        /// extent's largest side, with a floor of Precision.eps × 100.
        /// </summary>
        bool TryGetGizmoBasis(out GeoPoint sourceCenter, out GeoVector sourceNormal, out GeoPoint axisPoint, out GeoVector axisDirection, out double faceSize)
        {
            sourceCenter = GeoPoint.Origin;
            sourceNormal = GeoVector.NullVector;
            axisPoint = GeoPoint.Origin;
            axisDirection = GeoVector.NullVector;
            faceSize = 1.0;
            if (this.referenceEdge?.Curve3D == null || this.referenceSelectedFace == null)
            {
                return false;
            }

            if (!TryGetFaceCenterAndNormal(this.referenceSelectedFace, out sourceCenter, out sourceNormal))
            {
                return false;
            }

            if (!(this.neutralFace?.Surface is PlaneSurface neutralSurface))
            {
                return false;
            }

            Plane neutralPlane = neutralSurface.Plane;
            GeoVector pullDirection;
            if (!this.TryGetPullDirection(neutralPlane, out pullDirection))
            {
                return false;
            }

            // By default the axis point is the middle of the reference edge; an owned neutral face
            // lies along that edge, so the midpoint is on the hinge.
            axisPoint = this.referenceEdge.Curve3D.PointAt(0.5);
            // 選択側平面と中立平面の交線の最近点を、実際の回転直線に一致させる。
            if (this.neutralFace.Owner is null
                && this.referenceSelectedFace.Surface is PlaneSurface selectedPlaneSurface
                && selectedPlaneSurface.Plane.Intersect(neutralPlane, out GeoPoint intersectionLocation, out GeoVector intersectionDirection))
            {
                // Projects the face point onto the intersection line: L + ((C − L)·d)d. For
                // example, L = (0,0,0), d = (1,0,0) and C = (3,4,0) give (3,0,0).
                axisPoint = intersectionLocation + ((sourceCenter - intersectionLocation) * intersectionDirection.Normalized) * intersectionDirection.Normalized;
            }
            axisDirection = sourceNormal ^ pullDirection;
            if (axisDirection.IsNullVector())
            {
                return false;
            }

            axisDirection.Norm();
            BoundingCube extent = this.referenceSelectedFace.GetExtent(0.0);
            if (!extent.IsEmpty)
            {
                faceSize = Math.Max(extent.MaxSide, Precision.eps * 100.0);
            }

            return true;
        }

        /// <summary>
        /// Rebuilds the translucent preview and the gizmo after every change of selection, edge or
        /// angle. Rotations come from per-shell copies; a shell group with any cylindrical face
        /// makes TryBuildDraftTransforms fail, so such groups show no rotated faces. Groups for
        /// which CreateShellDraft returns null are skipped too.
        /// </summary>
        void UpdateLightweightPreview()
        {
            this.ClearPreviewFaces();
            Dictionary<Face, ModOp> rotations = new Dictionary<Face, ModOp>();
            if (this.neutralFace != null)
            {
                foreach (var shellFaces in this.selectedFaces.GroupBy(face => face.Owner as Shell))
                {
                    Constr3DTaperFaces shellDraft = this.CreateShellDraft(shellFaces.Key, shellFaces);
                    if (shellDraft != null && shellDraft.TryBuildDraftTransforms((double)this.taperAngle,
                        out Dictionary<Face, ModOp> shellRotations, out _, out _))
                    {
                        foreach (var rotation in shellRotations)
                        {
                            rotations[rotation.Key] = rotation.Value;
                        }
                    }
                }
            }

            // Nothing is drawn while the angle is within Precision.eps of zero, because the copies
            // would sit exactly on their originals.
            if (rotations.Count > 0 && Math.Abs((double)this.taperAngle) > Precision.eps)
            {
                foreach (var rotation in rotations)
                {
                    try
                    {
                        // Only clones are transformed; the model's faces are never modified by the
                        // preview. A clone that fails to transform or to register is dropped on
                        // its own, so the rest of the preview remains.
                        Face preview = rotation.Key.Clone() as Face;
                        if (preview == null)
                        {
                            continue;
                        }

                        preview.Modify(rotation.Value);
                        preview.ColorDef = new ColorDef("FaceTaperPreview", System.Drawing.Color.FromArgb(160, System.Drawing.Color.Cyan));
                        this.previewFaces.Add(preview);
                        this.FeedBack.AddTransparent(preview);
                    }
                    catch
                    {
                    }
                }
            }

            // The gizmo is hidden whenever no reference edge, outward normal, neutral plane or
            // non-zero axis is available; the null check matters for copies that never created a
            // gizmo.
            if (this.TryGetGizmoBasis(out GeoPoint sourceCenter, out GeoVector sourceNormal, out GeoPoint axisPoint, out GeoVector axisDirection, out double faceSize))
            {
                this.rotationGizmo.Set(sourceCenter, sourceNormal, axisPoint, axisDirection, (double)this.taperAngle, faceSize);
            }
            else
            {
                this.rotationGizmo?.Hide();
            }

            this.Frame?.ActiveView?.InvalidateAll();
        }

        void ClearPreviewFaces()
        {
            for (int i = 0; i < this.previewFaces.Count; ++i)
            {
                try
                {
                    this.FeedBack.RemoveTransparent(this.previewFaces[i]);
                }
                catch
                {
                }
            }

            this.previewFaces.Clear();
        }

        /// <summary>
        /// Distance in screen pixels from a point to a segment, with the projection parameter
        /// clamped to [0,1]. For example, point (5,5) and segment (0,0)–(10,0) give t = 0.5 and
        /// distance 5. Point (15,3) clamps to t = 1 and gives the distance to (10,0), √34 ≈ 5.83. A
        /// segment whose squared length is below 1e-12 is treated as its start point.
        /// </summary>
        static double DistanceToRotationGizmoSegment(double px, double py, double x0, double y0, double x1, double y1, out double parameter)
        {
            double segmentX = x1 - x0;
            double segmentY = y1 - y0;
            double lengthSquared = segmentX * segmentX + segmentY * segmentY;
            if (lengthSquared < 1e-12)
            {
                parameter = 0.0;
                double deltaX = px - x0;
                double deltaY = py - y0;
                return Math.Sqrt(deltaX * deltaX + deltaY * deltaY);
            }

            parameter = ((px - x0) * segmentX + (py - y0) * segmentY) / lengthSquared;
            parameter = Math.Max(0.0, Math.Min(1.0, parameter));
            double projectedX = x0 + parameter * segmentX;
            double projectedY = y0 + parameter * segmentY;
            double distanceX = px - projectedX;
            double distanceY = py - projectedY;
            return Math.Sqrt(distanceX * distanceX + distanceY * distanceY);
        }

        /// <summary>
        /// 回転ギズモ（扇形弧）へのマウスヒット検査。弧テッセレーションをスクリーン座標へ
        /// 投影し線分途上まで含めた最短距離ヒットを行うことにより、扇形の弦のような
        /// 平坦な斜線のデッドゾーンを排除し、近接レイアウトでも安定した操作を可能とする。
        /// </summary>
        bool TryHitRotationGizmo(int mouseX, int mouseY, IView view, out int sign, out double tangentX, out double tangentY, out double radiusPixels)
        {
            // All outputs are zero unless a segment is close enough; a zero sign means no hit.
            sign = 0;
            tangentX = 0.0;
            tangentY = 0.0;
            radiusPixels = 0.0;
            if (this.rotationGizmo == null || !this.rotationGizmo.Visible || view == null)
            {
                return false;
            }

            // The gizmo centre in screen coordinates, used below to measure the pixel radius of
            // the point that was hit.
            var centerScreen = view.Projection.WorldToWindow(this.rotationGizmo.Center);
            double best = double.MaxValue;
            // The two arcs are side −1 and side +1. Each is sampled at 37 parameters i/36 and
            // tested as 36 projected segments.
            for (int side = -1; side <= 1; side += 2)
            {
                var previous = view.Projection.WorldToWindow(this.rotationGizmo.ArcPoint(side, 0.0));
                for (int i = 1; i <= 36; ++i)
                {
                    var current = view.Projection.WorldToWindow(this.rotationGizmo.ArcPoint(side, i / 36.0));
                    double distance = DistanceToRotationGizmoSegment(mouseX, mouseY, previous.x, previous.y, current.x, current.y, out double parameter);
                    // Only an improvement over the best distance so far across both arcs replaces
                    // the hit data. The sign names the arc, the tangent is the unit direction of
                    // the winning segment, and the radius runs from the screen centre to the
                    // closest point.
                    if (distance < best)
                    {
                        double segmentX = current.x - previous.x;
                        double segmentY = current.y - previous.y;
                        double segmentLength = Math.Sqrt(segmentX * segmentX + segmentY * segmentY);
                        // Segments that collapse on screen are skipped, so the tangent never comes
                        // from a zero-length division.
                        if (segmentLength > 1e-6)
                        {
                            double projectedX = previous.x + parameter * segmentX;
                            double projectedY = previous.y + parameter * segmentY;
                            best = distance;
                            sign = side;
                            tangentX = segmentX / segmentLength;
                            tangentY = segmentY / segmentLength;
                            double radialX = projectedX - centerScreen.x;
                            double radialY = projectedY - centerScreen.y;
                            radiusPixels = Math.Sqrt(radialX * radialX + radialY * radialY);
                        }
                    }

                    previous = current;
                }
            }

            // A hit needs to lie within 12 pixels of an arc and at least 6 pixels from the centre;
            // an arc drawn nearly edge-on to the view, too close to its centre, cannot start a
            // drag.
            return sign != 0 && best <= 12.0 && radiusPixels >= 6.0;
        }

        /// <summary>
        /// ドラッグ量から角度[rad]を算出する。回転軸がカメラ方向を向くほど押入（退避）量は
        /// 0 に近づき、かつ回転半径も縮まるため一定比を用いると角度感度が不安定になる。
        /// 半径への射影に下限を持たせ、ドローイング径に依存しない安定した感度を保つ。
        /// </summary>
        double CalculateRotationGizmoAngle(int mouseX, int mouseY)
        {
            // Signed number of pixels the pointer has moved along the arc tangent captured at the
            // press.
            double projectedDistance = (mouseX - this.gizmoDragStartX) * this.gizmoDragTangentX
                + (mouseY - this.gizmoDragStartY) * this.gizmoDragTangentY;
            // Arc length divided by radius gives radians, added to the start angle with the arc's
            // sign. For example, with a 100-pixel radius, 50 pixels along the tangent on side +1
            // add 0.5 rad; with a 4-pixel radius the divisor is raised to 12.
            return this.gizmoDragStartAngle
                + this.gizmoDragSign * projectedDistance / Math.Max(12.0, this.gizmoDragRadiusPixels);
        }

        /// <summary>
        /// Writes taperAngle directly, not through SetTaperAngle, then lets the input re-read it
        /// and rebuilds the preview.
        /// </summary>
        void ApplyRotationGizmoDrag(int mouseX, int mouseY)
        {
            this.taperAngle = new Angle(this.CalculateRotationGizmoAngle(mouseX, mouseY));
            this.angleInput?.RefreshValueFromSource();
            this.UpdateLightweightPreview();
        }

        public override void OnMouseDown(RalveLin.Substitutes.MouseEventArgs e, IView vw)
        {
            // 回転ボタン（扇形弧）への左ボタンドラッグで角度を共有する。ドラッグ中は状態
            // スプリング（他操作）との干渉を避けるため、状態を移行させずイベントを消化する。
            if (e.Button == RalveLin.Substitutes.MouseButtons.Left
                && this.TryHitRotationGizmo(e.X, e.Y, vw, out int sign, out double tangentX, out double tangentY, out double radiusPixels))
            {
                // Recording the press point, tangent, radius and start angle makes every later
                // move compute an absolute angle, so rounding does not build up over many mouse
                // events.
                this.gizmoDragging = true;
                this.gizmoDragSign = sign;
                this.gizmoDragStartX = e.X;
                this.gizmoDragStartY = e.Y;
                this.gizmoDragStartAngle = (double)this.taperAngle;
                this.gizmoDragTangentX = tangentX;
                this.gizmoDragTangentY = tangentY;
                this.gizmoDragRadiusPixels = radiusPixels;
                // Returning here keeps the base action from treating the press as a pick.
                return;
            }

            base.OnMouseDown(e, vw);
        }

        /// <summary>
        /// While a drag runs, every move sets a new angle and preview, and the base action never
        /// sees the move.
        /// </summary>
        public override void OnMouseMove(RalveLin.Substitutes.MouseEventArgs e, IView vw)
        {
            if (this.gizmoDragging)
            {
                this.ApplyRotationGizmoDrag(e.X, e.Y);
                return;
            }

            base.OnMouseMove(e, vw);
        }

        /// <summary>
        /// The release applies the final position once more before ending the drag; releases
        /// outside a drag go to the base action.
        /// </summary>
        public override void OnMouseUp(RalveLin.Substitutes.MouseEventArgs e, IView vw)
        {
            if (this.gizmoDragging)
            {
                this.ApplyRotationGizmoDrag(e.X, e.Y);
                this.gizmoDragging = false;
                return;
            }

            base.OnMouseUp(e, vw);
        }

        /// <summary>
        /// Dot product of the offset with the normal. It equals the true distance only for a unit
        /// normal, and it is positive on the side the normal points to.
        /// </summary>
        static double SignedPlaneDistance(GeoPoint point, GeoPoint planePoint, GeoVector planeNormal)
        {
            return (point - planePoint) * planeNormal;
        }

        /// <summary>
        /// Returns the first edge of side whose opposite face is cap, or null when the faces do not
        /// touch or either one is null.
        /// </summary>
        static Edge FindCommonBoundaryEdge(Face side, Face cap)
        {
            if (side == null || cap == null)
            {
                return null;
            }

            Edge[] sideEdges = side.AllEdges;
            for (int i = 0; i < sideEdges.Length; ++i)
            {
                if (sideEdges[i].OtherFace(side) == cap)
                {
                    return sideEdges[i];
                }
            }

            return null;
        }

        /// <summary>
        /// Looks for the one planar cap opposite the neutral face. It must not be the neutral face
        /// or a drafted face, its normal must be parallel to the pull direction within 1e-6, its
        /// inner point must lie more than tolerance above the neutral plane, and every vertex must
        /// lie within 10 × tolerance of that height. height is the signed distance of the inner
        /// point.
        /// </summary>
        static Face FindParallelCap(Shell shell, Face neutral, IList<Face> draftedFaces, Plane neutralPlane, GeoVector pullDirection, double tolerance, out double height)
        {
            height = 0.0;
            Face result = null;
            for (int i = 0; i < shell.Faces.Length; ++i)
            {
                Face candidate = shell.Faces[i];
                if (object.ReferenceEquals(candidate, neutral) || draftedFaces.Contains(candidate) || !(candidate.Surface is PlaneSurface)
                    || !TryGetFaceCenterAndNormal(candidate, out GeoPoint center, out GeoVector normal)
                    || Math.Abs(Math.Abs(normal * pullDirection) - 1.0) > 1e-6)
                {
                    continue;
                }

                double currentHeight = SignedPlaneDistance(center, neutralPlane.Location, pullDirection);
                if (currentHeight <= tolerance)
                {
                    continue;
                }

                bool constantHeight = true;
                foreach (Vertex vertex in candidate.Vertices)
                {
                    double vertexHeight = SignedPlaneDistance(vertex.Position, neutralPlane.Location, pullDirection);
                    if (Math.Abs(vertexHeight - currentHeight) > tolerance * 10.0)
                    {
                        constantHeight = false;
                        break;
                    }
                }

                if (!constantHeight)
                {
                    continue;
                }

                // A second qualifying cap makes the result ambiguous, so null is returned instead
                // of choosing one.
                if (result != null)
                {
                    // 平行な帽フェースが複数ある場合は曖昧なので扱わない。
                    return null;
                }

                result = candidate;
                height = currentHeight;
            }

            return result;
        }

        /// <summary>
        /// Carries face attributes from the original shell onto the newly built ruled shell. The
        /// result's bottom and top are found by normals that are antiparallel or parallel to the
        /// pull, within 0.999; if several faces qualify, the last one found wins.
        /// </summary>
        static void CopyExtrudedDraftAttributes(Shell source, Shell result, Face sourceNeutral, Face sourceTop, IList<Face> sourceSides, GeoVector pullDirection, double tolerance)
        {
            if (source == null || result == null)
            {
                return;
            }

            result.CopyAttributes(source);
            Face resultNeutral = null;
            Face resultTop = null;
            for (int i = 0; i < result.Faces.Length; ++i)
            {
                Face resultFace = result.Faces[i];
                if (!(resultFace.Surface is PlaneSurface)
                    || !TryGetFaceCenterAndNormal(resultFace, out _, out GeoVector normal))
                {
                    continue;
                }

                double agreement = normal * pullDirection;
                if (agreement < -0.999)
                {
                    resultNeutral = resultFace;
                }
                else if (agreement > 0.999)
                {
                    resultTop = resultFace;
                }
            }

            try
            {
                // Attribute copying for one face is allowed to fail without stopping the others.
                resultNeutral?.CopyAttributes(sourceNeutral);
            }
            catch
            {
            }

            try
            {
                resultTop?.CopyAttributes(sourceTop);
            }
            catch
            {
            }

            // Side faces are matched through their boundary with the bottom face, so without a
            // bottom face they keep only the shell-level attributes.
            if (resultNeutral == null)
            {
                return;
            }

            // 側壁は中立面との共通境界の中点で元の面と対応づける。
            for (int i = 0; i < result.Faces.Length; ++i)
            {
                Face resultSide = result.Faces[i];
                if (ReferenceEquals(resultSide, resultNeutral) || ReferenceEquals(resultSide, resultTop))
                {
                    continue;
                }

                // The bottom of the ruled shell is the source outline on the neutral plane, so a
                // result side and its source side share the same base edge position even after
                // drafting.
                Edge sideToNeutral = FindCommonBoundaryEdge(resultSide, resultNeutral);
                if (sideToNeutral?.Curve3D == null)
                {
                    continue;
                }

                GeoPoint observedBoundaryPoint = sideToNeutral.Curve3D.PointAt(0.5);
                Face matchedSource = null;
                double bestDistance = double.MaxValue;
                for (int j = 0; j < sourceSides.Count; ++j)
                {
                    Edge sourceSideToNeutral = FindCommonBoundaryEdge(sourceSides[j], sourceNeutral);
                    if (sourceSideToNeutral?.Curve3D == null)
                    {
                        continue;
                    }

                    double distance = sourceSideToNeutral.Curve3D.PointAt(0.5) | observedBoundaryPoint;
                    if (distance < bestDistance)
                    {
                        bestDistance = distance;
                        matchedSource = sourceSides[j];
                    }
                }

                // Only the nearest source side within 100 × tolerance supplies attributes; a side
                // with no close match keeps what the shell gave it.
                if (matchedSource != null && bestDistance <= tolerance * 100.0)
                {
                    try
                    {
                        resultSide.CopyAttributes(matchedSource);
                    }
                    catch
                    {
                    }
                }
            }
        }

        /// <summary>
        /// Compares a 2D profile segment, mapped into space by plane.ToGlobal, with an edge's 3D
        /// curve at parameters 0, 0.5 and 1. It checks both the same and the reversed direction and
        /// returns the largest deviation of the better direction. For example, a segment that
        /// matches the edge traced backwards gives 0. Invalid input gives double.MaxValue.
        /// </summary>
        static double ProfileEdgeMatchError(Border border, int segmentIndex, Plane plane, Edge edge)
        {
            if (border == null || segmentIndex < 0 || segmentIndex >= border.Count || edge?.Curve3D == null)
            {
                return double.MaxValue;
            }

            var curve = border[segmentIndex];
            double sameOrientation = 0.0;
            double reversedOrientation = 0.0;
            double[] samples = { 0.0, 0.5, 1.0 };
            for (int i = 0; i < samples.Length; ++i)
            {
                GeoPoint onProfile = plane.ToGlobal(curve.PointAt(samples[i]));
                sameOrientation = Math.Max(sameOrientation, onProfile | edge.Curve3D.PointAt(samples[i]));
                reversedOrientation = Math.Max(reversedOrientation, onProfile | edge.Curve3D.PointAt(1.0 - samples[i]));
            }

            return Math.Min(sameOrientation, reversedOrientation);
        }

        /// <summary>
        /// Assigns a side face to each profile segment greedily, in profile order, taking the best
        /// unclaimed face by how its edge with the neutral face matches the segment. The segment
        /// count and side count must be equal. For example, tolerance 1e-8 with a 200-unit extent
        /// gives max(1e-6, 2e-5) = 2e-5 as the limit.
        /// </summary>
        static bool TryMapProfileSides(Border border, Plane plane, Face neutral, IList<Face> sideFaces, double tolerance, out Face[] segmentFaces)
        {
            segmentFaces = null;
            if (border == null || sideFaces == null || border.Count != sideFaces.Count)
            {
                return false;
            }

            Face[] mapped = new Face[border.Count];
            HashSet<Face> assigned = new HashSet<Face>();
            double mappingTolerance = Math.Max(tolerance * 100.0, Math.Max(border.Extent.Size, 1.0) * 1e-7);
            for (int profileIndex = 0; profileIndex < border.Count; ++profileIndex)
            {
                Face best = null;
                double bestError = double.MaxValue;
                for (int faceIndex = 0; faceIndex < sideFaces.Count; ++faceIndex)
                {
                    Face candidate = sideFaces[faceIndex];
                    if (assigned.Contains(candidate))
                    {
                        continue;
                    }

                    Edge cap = FindCommonBoundaryEdge(candidate, neutral);
                    if (cap == null)
                    {
                        continue;
                    }

                    double error = ProfileEdgeMatchError(border, profileIndex, plane, cap);
                    if (error < bestError)
                    {
                        bestError = error;
                        best = candidate;
                    }
                }

                // A segment with no unclaimed candidate within the limit makes the whole mapping
                // fail, so segmentFaces stays null.
                if (best == null || bestError > mappingTolerance)
                {
                    return false;
                }

                mapped[profileIndex] = best;
                assigned.Add(best);
            }

            segmentFaces = mapped;
            return true;
        }

        /// <summary>
        /// Finds where two neighbouring profile curves should meet. Endpoints already within
        /// tolerance are joined at a point built from both. Otherwise the curves are intersected,
        /// and the finite intersection with the smallest summed distance to first's end and
        /// second's start wins.
        /// </summary>
        static bool TryJoinProfileCurves(ICurve2D first, ICurve2D second, double tolerance, out GeoPoint2D joinPoint)
        {
            joinPoint = GeoPoint2D.Origin;
            if (first == null || second == null)
            {
                return false;
            }

            if ((first.EndPoint | second.StartPoint) <= tolerance)
            {
                joinPoint = new GeoPoint2D(first.EndPoint, second.StartPoint);
                return true;
            }

            GeoPoint2DWithParameter[] intersections;
            try
            {
                // When either curve is a Line2D, that line's own Intersect is called with the
                // other curve; any exception means no join.
                if (first is Line2D firstLine)
                {
                    intersections = firstLine.Intersect(second);
                }
                else if (second is Line2D secondLine)
                {
                    intersections = secondLine.Intersect(first);
                }
                else
                {
                    intersections = first.Intersect(second);
                }
            }
            catch
            {
                return false;
            }

            if (intersections == null || intersections.Length == 0)
            {
                return false;
            }

            double bestError = double.MaxValue;
            bool found = false;
            for (int i = 0; i < intersections.Length; ++i)
            {
                GeoPoint2D candidate = intersections[i].p;
                if (double.IsNaN(candidate.x) || double.IsNaN(candidate.y) || double.IsInfinity(candidate.x) || double.IsInfinity(candidate.y))
                {
                    continue;
                }

                double error = (candidate | first.EndPoint) + (candidate | second.StartPoint);
                if (error < bestError)
                {
                    bestError = error;
                    joinPoint = candidate;
                    found = true;
                }
            }

            return found;
        }

        /// <summary>
        /// 平面プロファイルの一部線分だけを面法線方向へ移す。未処理線分は元幾何を
        /// 共有し、処理済み線分との交点へ頂点を再調整して境界を閉じた状態で維持する。
        /// </summary>
        static bool TryBuildPartiallyOffsetBorder(Border source, bool[] draftedSegments, double distance, double tolerance, out Border result)
        {
            result = null;
            // Needs one flag per border segment; a mismatched array means no result.
            if (source == null || draftedSegments == null || draftedSegments.Length != source.Count)
            {
                return false;
            }

            ICurve2D[] adjusted = new ICurve2D[source.Count];
            try
            {
                for (int i = 0; i < source.Count; ++i)
                {
                    // Flagged segments are offset in parallel by distance; the others are cloned,
                    // so the source border is never modified. The parallel tolerance grows with
                    // the offset, at 1e-6 of its magnitude.
                    adjusted[i] = draftedSegments[i]
                        ? source[i].Parallel(distance, false, Math.Max(tolerance, Math.Abs(distance) * 1e-6), 0.0)
                        : source[i].Clone();
                    // Fails when an offset segment is missing, has shrunk to tolerance or less, or
                    // points the other way. For example, an arc offset past its radius turns
                    // around and is rejected.
                    if (adjusted[i] == null || adjusted[i].Length <= tolerance
                        || (draftedSegments[i] && !Precision.SameDirection(source[i].MiddleDirection, adjusted[i].MiddleDirection, false)))
                    {
                        return false;
                    }
                }

                // Every neighbouring pair is rejoined, including the last segment with the first
                // through the modulo. For example, with three segments, i = 2 pairs with index 0.
                for (int i = 0; i < adjusted.Length; ++i)
                {
                    int nextIndex = (i + 1) % adjusted.Length;
                    if (!TryJoinProfileCurves(adjusted[i], adjusted[nextIndex], tolerance, out GeoPoint2D joinPoint))
                    {
                        return false;
                    }

                    // Moving the shared endpoints trims or extends both curves to the join point,
                    // which closes the loop again after the offset. A segment that collapses here
                    // fails the build.
                    adjusted[i].EndPoint = joinPoint;
                    adjusted[nextIndex].StartPoint = joinPoint;
                    if (adjusted[i].Length <= tolerance || adjusted[nextIndex].Length <= tolerance)
                    {
                        return false;
                    }
                }

                // The result must come out unchanged by the Border constructor, closed, with the
                // same segment count, an area above tolerance², and no self-intersection at 10 ×
                // tolerance.
                Border candidate = new Border(out bool wasModified, adjusted);
                if (wasModified || !candidate.IsClosed || candidate.Count != source.Count
                    || Math.Abs(candidate.Area) <= tolerance * tolerance
                    || candidate.GetSelfIntersection(tolerance * 10.0).Length != 0)
                {
                    return false;
                }

                result = candidate;
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Writes a tagged diagnostic line to standard error, but only when a certain environment
        /// variable is exactly "1" under ordinal comparison; otherwise it does nothing.
        /// </summary>
        static void TraceLocalCylindricalDraft(string message)
        {
            if (!string.Equals(Environment.GetEnvironmentVariable("IXVITO_TRACE_FACE_TAPER_LOCAL_CYLINDER"), "1", StringComparison.Ordinal))
            {
                return;
            }

            Console.Error.WriteLine("[FaceTaperLocalCylinder] " + message);
        }

        /// <summary>
        /// Rebuilds the 2D parameter curve of an edge on one of its two faces from the edge's 3D
        /// curve. The curve is reversed when the edge runs backwards on that face, adjusted into
        /// the face's periodic domain, and stored in the primary or secondary slot that matches the
        /// face. Any exception gives false.
        /// </summary>
        static bool ReprojectEdgeOnFace(Edge edge, Face face, double tolerance)
        {
            if (edge?.Curve3D == null || face?.Surface == null || (edge.PrimaryFace != face && edge.SecondaryFace != face))
            {
                return false;
            }

            try
            {
                ICurve2D projection = face.Surface.GetProjectedCurve(edge.Curve3D, tolerance);
                if (projection == null)
                {
                    return false;
                }

                if (!edge.Forward(face))
                {
                    projection.Reverse();
                }

                SurfaceHelper.AdjustPeriodic(face.Surface, face.Domain, projection);
                if (edge.PrimaryFace == face)
                {
                    edge.PrimaryCurve2D = projection;
                }
                else
                {
                    edge.SecondaryCurve2D = projection;
                }

                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Moves a vertex and drops its stored parameter positions on every face that uses it. The
        /// face list is copied to an array first, so the removals do not change what is being
        /// looped over.
        /// </summary>
        static void MoveVertexAndClearUv(Vertex vertex, GeoPoint position)
        {
            if (vertex == null)
            {
                return;
            }

            vertex.Position = position;
            Face[] faces = vertex.InvolvedFaces.ToArray<Face>();
            for (int i = 0; i < faces.Length; ++i)
            {
                vertex.RemovePositionOnFace(faces[i]);
            }
        }

        /// <summary>
        /// Finishes the shell that Parametric produced for the cylindrical band. Each changing rim
        /// gets an exact circle with the new radius, the edges between two selected faces become
        /// straight lines between their moved vertices, and changed edges are projected and
        /// oriented again. Areas are recomputed for the conical faces and the opposite cap. Any
        /// missing mapping or failed step returns false.
        /// </summary>
        static bool TryFinalizeLocalCylindricalBandGeometry(
            Parametric parametric,
            IList<Face> sourceSelectedFaces,
            Face sourceOppositeCap,
            IEnumerable<Edge> sourceChangingEdges,
            HashSet<Face> sourceSelectedSet,
            double newRadius,
            double tolerance,
            Shell candidate)
        {
            if (parametric == null || sourceSelectedFaces == null || sourceOppositeCap == null || candidate == null)
            {
                return false;
            }

            // The dictionaries map source faces and edges to their counterparts in the result; the
            // opposite cap must have one.
            parametric.GetDictionaries(out Dictionary<Face, Face> faceMap, out Dictionary<Edge, Edge> edgeMap, out Dictionary<Vertex, Vertex> vertexMap);
            if (faceMap == null || edgeMap == null || !faceMap.TryGetValue(sourceOppositeCap, out Face oppositeCap))
            {
                return false;
            }

            HashSet<Edge> transformedChangingEdges = new HashSet<Edge>();
            foreach (Edge sourceEdge in sourceChangingEdges)
            {
                if (!(sourceEdge?.Curve3D is Ellipse sourceEllipse) || !edgeMap.TryGetValue(sourceEdge, out Edge changingEdge))
                {
                    return false;
                }

                // The source ellipse is cloned, so only the result edge receives the new radius;
                // its vertices are moved onto the clone's endpoints.
                if (!(sourceEllipse.Clone() is Ellipse transformedEllipse))
                {
                    return false;
                }

                transformedEllipse.Radius = newRadius;
                MoveVertexAndClearUv(changingEdge.Vertex1, transformedEllipse.StartPoint);
                MoveVertexAndClearUv(changingEdge.Vertex2, transformedEllipse.EndPoint);
                changingEdge.Curve3D = transformedEllipse;
                transformedChangingEdges.Add(changingEdge);
            }

            HashSet<Edge> verticalEdges = new HashSet<Edge>();
            // Edges shared by two selected faces run between the fixed and changing rims; since
            // one end moved, each is replaced once (HashSet.Add) by a line through its current
            // vertex positions, keeping the old curve's attributes.
            for (int i = 0; i < sourceSelectedFaces.Count; ++i)
            {
                Face sourceFace = sourceSelectedFaces[i];
                foreach (Edge sourceEdge in sourceFace.AllEdges)
                {
                    if (!sourceSelectedSet.Contains(sourceEdge.OtherFace(sourceFace)))
                    {
                        continue;
                    }

                    if (!edgeMap.TryGetValue(sourceEdge, out Edge verticalEdge))
                    {
                        return false;
                    }

                    if (verticalEdges.Add(verticalEdge))
                    {
                        if (!(verticalEdge.Curve3D is RalveLin.GeoObject.Line sourceLine))
                        {
                            return false;
                        }

                        RalveLin.GeoObject.Line adjustedLine = RalveLin.GeoObject.Line.TwoPoints(verticalEdge.Vertex1.Position, verticalEdge.Vertex2.Position);
                        if (adjustedLine == null || adjustedLine.Length <= tolerance)
                        {
                            return false;
                        }

                        adjustedLine.CopyAttributes(sourceLine);
                        verticalEdge.Curve3D = adjustedLine;
                    }
                }
            }

            HashSet<Face> changedFaces = new HashSet<Face> { oppositeCap };
            HashSet<Edge> faceEdgesToOrient = new HashSet<Edge>(transformedChangingEdges);
            faceEdgesToOrient.UnionWith(verticalEdges);
            for (int i = 0; i < sourceSelectedFaces.Count; ++i)
            {
                Face sourceFace = sourceSelectedFaces[i];
                // After the radius change every selected face must have become conical; a result
                // face still cylindrical means the modification did not take.
                if (!faceMap.TryGetValue(sourceFace, out Face changedFace) || !(changedFace.Surface is ConicalSurface))
                {
                    return false;
                }

                changedFaces.Add(changedFace);
                foreach (Edge edge in changedFace.AllEdges)
                {
                    if (!ReprojectEdgeOnFace(edge, changedFace, tolerance))
                    {
                        return false;
                    }

                    faceEdgesToOrient.Add(edge);
                }
            }

            foreach (Edge transformedEdge in transformedChangingEdges)
            {
                if (!ReprojectEdgeOnFace(transformedEdge, oppositeCap, tolerance))
                {
                    return false;
                }
            }

            // Orientation runs only after all curves and parameter curves are final, for every
            // edge touched above.
            foreach (Edge edge in faceEdgesToOrient)
            {
                try
                {
                    edge.Orient();
                }
                catch
                {
                    return false;
                }
            }

            foreach (Face changedFace in changedFaces)
            {
                // Cached vertices and memory are dropped before ForceAreaRecalc, so the area is
                // rebuilt from the new parameter curves and not from stale data.
                changedFace.ClearVertices();
                changedFace.FreeCachedMemory();
                try
                {
                    // Recompute from the mapped PCurves and surface.
                    changedFace.ForceAreaRecalc();
                }
                catch
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Drafts a band of cylindrical faces sharing one circular tube. One rim (on the neutral
        /// face) stays fixed, and the rim on the single opposite planar cap changes radius, so the
        /// band becomes conical. It checks the shape, runs Parametric.ModifyEdgeRadius, then
        /// finalizes and validates the result.
        /// </summary>
        bool TryBuildLocalCylindricalBandDraft(double angle, out Shell result)
        {
            result = null;
            TraceLocalCylindricalDraft("begin selected=" + this.selectedFaces.Count.ToString() + " angle=" + angle.ToString("R", System.Globalization.CultureInfo.InvariantCulture));
            if (this.targetShell == null
                || !(this.referenceEdge?.Curve3D is Ellipse neutralEllipse)
                || this.referenceSelectedFace == null
                || !this.selectedFaces.Contains(this.referenceSelectedFace)
                || !(this.neutralFace?.Surface is PlaneSurface neutralSurface)
                || this.selectedFaces.Count == 0
                || this.selectedFaces.Any(face => !(face.Surface is CylindricalSurface)))
            {
                return false;
            }

            BoundingCube extent = this.targetShell.GetExtent(0.0);
            // Tolerance grows with model size: max(Precision.eps × 100, max(largest side, 1) ×
            // 1e-8). For example, a 500-unit extent gives 5e-6 when that exceeds the eps term.
            double tolerance = Math.Max(Precision.eps * 100.0, Math.Max(extent.MaxSide, 1.0) * 1e-8);
            if (this.targetShell.OpenEdges.Length != 0
                || !this.TryGetPullDirection(neutralSurface.Plane, out GeoVector pullDirection))
            {
                return false;
            }

            CylindricalSurface referenceSurface = this.referenceSelectedFace.Surface as CylindricalSurface;
            // The radius is the average of the absolute semi-axes; the surface must be circular,
            // with semi-axes differing by no more than radiusTolerance.
            double baseRadius = (Math.Abs(referenceSurface.RadiusX) + Math.Abs(referenceSurface.RadiusY)) / 2.0;
            double radiusTolerance = Math.Max(tolerance, baseRadius * 1e-8);
            if (baseRadius <= radiusTolerance || Math.Abs(Math.Abs(referenceSurface.RadiusX) - Math.Abs(referenceSurface.RadiusY)) > radiusTolerance)
            {
                return false;
            }

            HashSet<Face> selectedSet = new HashSet<Face>(this.selectedFaces);

            // Every selected face must lie on the same circular tube as the reference face.
            for (int i = 0; i < this.selectedFaces.Count; ++i)
            {
                CylindricalSurface surface = this.selectedFaces[i].Surface as CylindricalSurface;
                double memberRadius = (Math.Abs(surface.RadiusX) + Math.Abs(surface.RadiusY)) / 2.0;
                GeoVector memberAxis = surface.Axis;
                if (memberAxis.IsNullVector() || Math.Abs(memberRadius - baseRadius) > radiusTolerance
                    || Math.Abs(Math.Abs(surface.RadiusX) - Math.Abs(surface.RadiusY)) > radiusTolerance)
                {
                    return false;
                }

                memberAxis.Norm();
                // Each tube's axis must be parallel or antiparallel to the pull direction within
                // 1e-6.
                if (Math.Abs(Math.Abs(memberAxis * pullDirection) - 1.0) > 1e-6)
                {
                    return false;
                }

                // Only coaxial cylinders are accepted; radially offset cylinders are rejected.
                GeoVector surfaceOffset = surface.Location - referenceSurface.Location;
                // Removes the offset's component along the pull, leaving the sideways shift
                // between cylinder locations; tubes stacked along the axis pass, while shifted
                // ones fail.
                GeoVector radialOffset = surfaceOffset - surfaceOffset * pullDirection * pullDirection;
                if (radialOffset.Length > tolerance * 10.0)
                {
                    return false;
                }
            }

            // Circular edges of the selected faces are sorted: those on the neutral face form the
            // fixed rim, and those on any other planar face form the changing rim, grouped by that
            // face. Circular edges on non-planar neighbours are ignored here.
            HashSet<Edge> fixedEdges = new HashSet<Edge>();
            Dictionary<Face, List<Edge>> neutralEdgesByFace = new Dictionary<Face, List<Edge>>();
            for (int i = 0; i < this.selectedFaces.Count; ++i)
            {
                Face selectedFace = this.selectedFaces[i];
                foreach (Edge edge in selectedFace.AllEdges)
                {
                    if (!(edge?.Curve3D is Ellipse))
                    {
                        continue;
                    }

                    Face other = edge.OtherFace(selectedFace);
                    if (ReferenceEquals(other, this.neutralFace))
                    {
                        fixedEdges.Add(edge);
                    }
                    else if (other?.Surface is PlaneSurface)
                    {
                        if (!neutralEdgesByFace.TryGetValue(other, out List<Edge> changingEdges))
                        {
                            changingEdges = new List<Edge>();
                            neutralEdgesByFace.Add(other, changingEdges);
                        }

                        if (!changingEdges.Contains(edge))
                        {
                            changingEdges.Add(edge);
                        }
                    }
                }
            }

            // The picked edge must be a fixed rim, and all changing rims must lie on exactly one
            // opposite face.
            if (!fixedEdges.Contains(this.referenceEdge) || fixedEdges.Count == 0 || neutralEdgesByFace.Count != 1)
            {
                return false;
            }

            Face sourceOppositeCap = neutralEdgesByFace.Keys.First();
            List<Edge> changingEdgeList = neutralEdgesByFace[sourceOppositeCap];
            // The opposite cap's inner point and outward normal are needed for its height, and its
            // normal must be parallel to the pull within 1e-6.
            if (!(sourceOppositeCap.Surface is PlaneSurface)
                || changingEdgeList.Count == 0
                || !TryGetFaceCenterAndNormal(sourceOppositeCap, out GeoPoint oppositeCenter, out GeoVector oppositeOutwardNormal)
                || Math.Abs(Math.Abs(oppositeOutwardNormal * pullDirection) - 1.0) > 1e-6)
            {
                return false;
            }

            // Each selected face must touch both the fixed and the changing rim and
            // otherwise border only other selected faces.
            HashSet<Edge> changingSet = new HashSet<Edge>(changingEdgeList);
            // A selected face may border only other selected faces, apart from fixed and changing
            // rim edges; a band that touches anything else is refused.
            for (int i = 0; i < this.selectedFaces.Count; ++i)
            {
                Face selectedFace = this.selectedFaces[i];
                if (!selectedFace.AllEdges.Any(edge => fixedEdges.Contains(edge)) || !selectedFace.AllEdges.Any(edge => changingSet.Contains(edge)))
                {
                    return false;
                }

                foreach (Edge edge in selectedFace.AllEdges)
                {
                    Face other = edge.OtherFace(selectedFace);
                    if (!this.selectedFaces.Contains(other) && !fixedEdges.Contains(edge) && !changingSet.Contains(edge))
                    {
                        return false;
                    }
                }
            }

            // The reference rim supplies the shared axis point and the radius that every other rim
            // must match.
            GeoPoint axisLocation = neutralEllipse.Center;
            double sourceRadius = neutralEllipse.Radius;
            // The opposite cap must lie on the pull side of the neutral plane, more than tolerance
            // away; that height drives the radius change.
            double signedHeight = SignedPlaneDistance(oppositeCenter, neutralSurface.Plane.Location, pullDirection);
            if (signedHeight <= tolerance)
            {
                return false;
            }

            // All rims must share the source radius and lie on the common axis.
            foreach (Edge edge in fixedEdges.Concat(changingSet))
            {
                if (!(edge.Curve3D is Ellipse ellipse)
                    || Math.Abs(ellipse.Radius - sourceRadius) > radiusTolerance)
                {
                    return false;
                }

                GeoVector centerOffset = ellipse.Center - axisLocation;
                GeoVector radialOffset = centerOffset - centerOffset * pullDirection * pullDirection;
                if (radialOffset.Length > tolerance * 10.0)
                {
                    return false;
                }
            }

            // The sign of selectedSense tells which side of the band is solid: positive when the
            // outward normal points away from the axis (outer wall), negative when it points
            // toward it (bore). A magnitude below 0.68 is too unclear to decide.
            GeoPoint selectedStablePoint = this.referenceEdge.Curve3D.PointAt(0.5);
            GeoVector toSelectedStable = selectedStablePoint - referenceSurface.Location;
            GeoVector radialToSelectedStable = toSelectedStable - toSelectedStable * pullDirection * pullDirection;
            if (radialToSelectedStable.IsNullVector())
            {
                return false;
            }

            radialToSelectedStable.Norm();
            GeoVector selectedOutwardNormal = referenceSelectedFace.Surface.GetNormal(referenceSelectedFace.Surface.PositionOf(selectedStablePoint));
            if (!referenceSelectedFace.OrientedOutward)
            {
                selectedOutwardNormal.Reverse();
            }
            if (selectedOutwardNormal.IsNullVector())
            {
                return false;
            }

            selectedOutwardNormal.Norm();
            double selectedSense = selectedOutwardNormal * radialToSelectedStable;
            // The reference face must point clearly inward or outward at the reference edge.
            if (Math.Abs(selectedSense) < 0.68)
            {
                return false;
            }

            // Radius change at the cap is height × tan(angle). For example, radius 10, height 20
            // and angle 0.1 rad give a change of about 2.007, so an outer wall becomes about 7.993
            // and a bore about 12.007.
            double heightDelta = signedHeight * Math.Tan(angle);
            if (double.IsNaN(heightDelta) || double.IsInfinity(heightDelta))
            {
                return false;
            }

            double newChangingRadius = sourceRadius - Math.Sign(selectedSense) * heightDelta;
            // A new radius that is not positive, or that equals the old one within tolerance,
            // means there is no usable result.
            if (newChangingRadius <= radiusTolerance || Math.Abs(newChangingRadius - sourceRadius) <= tolerance)
            {
                return false;
            }

            TraceLocalCylindricalDraft("recognized fixedEdges=" + fixedEdges.Count.ToString()
                + " changingEdges=" + changingEdgeList.Count.ToString()
                + " height=" + signedHeight.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
                + " radialSense=" + selectedSense.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
                + " radius=" + sourceRadius.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
                + "->" + newChangingRadius.ToString("R", System.Globalization.CultureInfo.InvariantCulture));

            try
            {
                Parametric parametric = new Parametric(this.targetShell);
                if (!parametric.ModifyEdgeRadius(changingEdgeList, newChangingRadius))
                {
                    TraceLocalCylindricalDraft("Parametric radius modification failed");
                    return false;
                }

                bool parametricApplied = parametric.Apply();
                // If Parametric.Result returns null, the shell owning any mapped face is used
                // instead.
                Shell candidate = parametric.Result();
                if (candidate == null)
                {
                    parametric.GetDictionaries(out Dictionary<Face, Face> faceMap, out _, out _);
                    candidate = faceMap?.Values.Select(face => face?.Owner as Shell).FirstOrDefault(shell => shell != null);
                }

                if (candidate == null)
                {
                    return false;
                }

                // Set the exact changing rims, then project the changed faces' edges again.
                if (!TryFinalizeLocalCylindricalBandGeometry(
                    parametric,
                    this.selectedFaces,
                    sourceOppositeCap,
                    changingEdgeList,
                    selectedSet,
                    newChangingRadius,
                    tolerance,
                    candidate))
                {
                    TraceLocalCylindricalDraft("exact edge/pcurve finalization failed");
                    return false;
                }

                // Even after finalizing, the shell must be closed and pass CheckConsistency before
                // loop validation.
                if (candidate.OpenEdges.Length != 0 || !candidate.CheckConsistency())
                {
                    TraceLocalCylindricalDraft("finalized topology failed; parametricApplied="
                        + parametricApplied.ToString());
                    return false;
                }

                // Strict loop validation runs at 10 × tolerance. If it fails, the shell is
                // accepted only when the parameter-curve repair replaced at least one curve and
                // validation then passes.
                bool validStrict = BRepFaceLoopValidator.ValidateShell(candidate, tolerance * 10.0, out var strictProbe);
                if (!validStrict)
                {
                    TraceLocalCylindricalDraft("initial strict failed: " + strictProbe);
                    // After repairing the PCurves from the 3D curves, the shell must validate again.
                    bool repairApplied = BRepFaceLoopValidator.TryRepairShellPCurvesFrom3DCurves(
                        candidate,
                        tolerance * 10.0,
                        out int replaced,
                        out var repairReport);
                    bool repairedStrict = repairApplied && replaced > 0
                        && BRepFaceLoopValidator.ValidateShell(candidate, tolerance * 10.0, out _);
                    if (!repairedStrict)
                    {
                        TraceLocalCylindricalDraft("repair failed success=" + repairApplied.ToString()
                            + " count=" + replaced.ToString() + " report=" + repairReport);
                        return false;
                    }
                }

                TraceLocalCylindricalDraft("success");
                result = candidate;
                return true;
            }
            catch
            {
                result = null;
                return false;
            }
        }

        /// <summary>
        /// Rebuilds a prism-like shell as a ruled shell between the neutral outline and an offset
        /// copy of it on the top cap. The selected sides lean inward while unselected sides keep
        /// their geometry. It requires a hole-free neutral face, one parallel hole-free cap, and
        /// sides that each touch both caps. This path only runs when at least one selected face is
        /// cylindrical.
        /// </summary>
        bool TryBuildExtrudedProfileDraft(double angle, out Shell result)
        {
            result = null;
            if (this.targetShell == null
                || !(this.neutralFace?.Surface is PlaneSurface neutralPlaneSurface)
                || this.selectedFaces.Count == 0
                || this.neutralFace.Area.NumHoles != 0
                || !(this.selectedFaces.Any(face => face.Surface is CylindricalSurface)))
            {
                return false;
            }

            BoundingCube extent = this.targetShell.GetExtent(0.0);
            double tolerance = Math.Max(Precision.eps * 100.0, Math.Max(extent.MaxSide, 1.0) * 1e-8);
            if (this.targetShell.OpenEdges.Length != 0 || !this.TryGetPullDirection(neutralPlaneSurface.Plane, out GeoVector pullDirection))
            {
                return false;
            }

            Face topFace = FindParallelCap(this.targetShell, this.neutralFace, this.selectedFaces, neutralPlaneSurface.Plane, pullDirection, tolerance, out double height);
            if (topFace == null || topFace.Area.NumHoles != 0 || height <= tolerance)
            {
                return false;
            }

            // Every face except the two caps counts as a side, and every selected face must be one
            // of them.
            List<Face> sideFaces = this.targetShell.Faces.Where(face => !ReferenceEquals(face, this.neutralFace) && !ReferenceEquals(face, topFace)).ToList();
            if (sideFaces.Count == 0 || this.selectedFaces.Any(face => !sideFaces.Contains(face)))
            {
                return false;
            }

            for (int i = 0; i < sideFaces.Count; ++i)
            {
                Face side = sideFaces[i];
                if (!IsDraftableFace(side) || FindCommonBoundaryEdge(side, this.neutralFace) == null || FindCommonBoundaryEdge(side, topFace) == null)
                {
                    return false;
                }

                // Cylindrical sides must be circular and run along the pull direction.
                if (side.Surface is CylindricalSurface sideCylinder)
                {
                    // Cylindrical sides must be circular within a tolerance that grows with
                    // radius, and their axis must run along the pull.
                    double sideRadiusTolerance = Math.Max(tolerance, Math.Max(Math.Abs(sideCylinder.RadiusX), Math.Abs(sideCylinder.RadiusY)) * 1e-8);
                    if (Math.Abs(sideCylinder.RadiusX - sideCylinder.RadiusY) > sideRadiusTolerance)
                    {
                        return false;
                    }

                    GeoVector sideAxis = sideCylinder.Axis;
                    if (sideAxis.IsNullVector())
                    {
                        return false;
                    }

                    sideAxis.Norm();
                    if (Math.Abs(Math.Abs(sideAxis * pullDirection) - 1.0) > 1e-6)
                    {
                        return false;
                    }
                }
            }

            // Inward offset of the profile at the top cap.
            double currentHeight = height * Math.Tan(angle);
            // Offset at the top cap is height × tan(angle). For example, height 30 and angle 0.05
            // rad give about 1.501. An offset within tolerance, or one that is not finite, is
            // refused.
            if (double.IsNaN(currentHeight) || double.IsInfinity(currentHeight) || Math.Abs(currentHeight) <= tolerance)
            {
                return false;
            }

            Border sourceOuterBorder = this.neutralFace.Area.Outline;
            Plane neutralPlane = neutralPlaneSurface.Plane;
            // Puts the side faces in the order of the outline's segments, so the selection can
            // become per-segment flags.
            if (!TryMapProfileSides(sourceOuterBorder, neutralPlane, this.neutralFace, sideFaces, tolerance, out Face[] sideFacesInProfileOrder))
            {
                return false;
            }

            // True for segments whose side face is selected; at least one must be true.
            bool[] removedSegments = sideFacesInProfileOrder.Select(face => this.selectedFaces.Contains(face)).ToArray();
            if (!removedSegments.Any(selected => selected))
            {
                return false;
            }

            // Where selected and unselected sides meet, both sides must be planar.
            for (int i = 0; i < removedSegments.Length; ++i)
            {
                // The comparison wraps from the last segment to the first, so the join between
                // them is checked as well.
                int nextIndex = (i + 1) % removedSegments.Length;
                if (removedSegments[i] != removedSegments[nextIndex]
                    && (!(sideFacesInProfileOrder[i].Surface is PlaneSurface)
                        || !(sideFacesInProfileOrder[nextIndex].Surface is PlaneSurface)))
                {
                    return false;
                }
            }

            Border innerBorder;
            // With every side selected, the whole outline is offset at once and must give exactly
            // one border; otherwise only the flagged segments move.
            if (removedSegments.All(selected => selected))
            {
                Border[] parallelBorders;
                try
                {
                    parallelBorders = sourceOuterBorder.GetParallel(-currentHeight, false, 1e-6, 0.0);
                }
                catch
                {
                    return false;
                }

                if (parallelBorders == null || parallelBorders.Length != 1)
                {
                    return false;
                }
                innerBorder = parallelBorders[0];
            }
            else if (!TryBuildPartiallyOffsetBorder(sourceOuterBorder, removedSegments, -currentHeight, tolerance, out innerBorder))
            {
                return false;
            }

            // The top border must keep a real area and the outline's segment count, so the ruled
            // shell can pair curves one to one.
            if (innerBorder == null || Math.Abs(innerBorder.Area) <= tolerance * tolerance || innerBorder.Count != sourceOuterBorder.Count)
            {
                return false;
            }

            // The top plane keeps the neutral plane's axes and is shifted by height along the
            // pull, so matching 2D coordinates on the two plans stand directly above each other.
            Plane innerPlane = new Plane(neutralPlane.Location + height * pullDirection, neutralPlane.DirectionX, neutralPlane.DirectionY);
            Path outerPath;
            Path innerPath;
            try
            {
                outerPath = sourceOuterBorder.MakePath(neutralPlane);
                innerPath = innerBorder.MakePath(innerPlane);
            }
            catch
            {
                return false;
            }

            if (outerPath == null || innerPath == null || !outerPath.IsClosed || !innerPath.IsClosed || outerPath.CurveCount != innerPath.CurveCount)
            {
                return false;
            }

            Solid candidateSolid;
            try
            {
                // The ruled shell between the two closed paths must come back as a Solid with
                // exactly one shell, which must then be closed and consistent.
                candidateSolid = Make3D.MakeRuledShellX(outerPath, innerPath, true, null) as Solid;
            }
            catch
            {
                return false;
            }

            if (candidateSolid == null || candidateSolid.Shells.Length != 1)
            {
                return false;
            }

            Shell candidate = candidateSolid.Shells[0];
            if (candidate.OpenEdges.Length != 0 || !candidate.CheckConsistency())
            {
                return false;
            }

            CopyExtrudedDraftAttributes(this.targetShell, candidate, this.neutralFace, topFace, sideFaces, pullDirection, tolerance);

            result = candidate;
            return true;
        }

        /// <summary>
        /// True only for a closed shell whose faces are all planar and whose every vertex lies on
        /// or behind every face plane, within tolerance. The planar cutting method depends on this.
        /// </summary>
        static bool IsConvexPlanarShell(Shell shell, double tolerance)
        {
            if (shell == null || shell.OpenEdges.Length != 0)
            {
                return false;
            }

            Vertex[] vertices = shell.Vertices;
            for (int i = 0; i < shell.Faces.Length; ++i)
            {
                Face face = shell.Faces[i];
                if (!(face.Surface is PlaneSurface)
                    || !TryGetFaceCenterAndNormal(face, out GeoPoint facePoint, out GeoVector outwardNormal))
                {
                    return false;
                }

                for (int j = 0; j < vertices.Length; ++j)
                {
                    if (SignedPlaneDistance(vertices[j].Position, facePoint, outwardNormal) > tolerance)
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Among closed pieces lying entirely on the non-positive side of the plane, within
        /// tolerance, returns the one with the largest absolute volume above tolerance³. Pieces
        /// whose volume cannot be computed are skipped.
        /// </summary>
        static Shell SelectNegativeHalf(IEnumerable<Shell> candidates, GeoPoint planePoint, GeoVector outwardNormal, double tolerance)
        {
            Shell result = null;
            double bestVolume = 0.0;
            if (candidates == null)
            {
                return null;
            }

            foreach (Shell candidate in candidates)
            {
                if (candidate == null || candidate.OpenEdges.Length != 0)
                {
                    continue;
                }

                bool fullyNegative = true;
                foreach (Vertex vertex in candidate.Vertices)
                {
                    if (SignedPlaneDistance(vertex.Position, planePoint, outwardNormal) > tolerance)
                    {
                        fullyNegative = false;
                        break;
                    }
                }

                if (!fullyNegative)
                {
                    continue;
                }

                double volume;
                try
                {
                    volume = Math.Abs(candidate.Volume(tolerance));
                }
                catch
                {
                    continue;
                }

                if (volume <= tolerance * tolerance * tolerance)
                {
                    continue;
                }

                if (result == null || volume > bestVolume)
                {
                    result = candidate;
                    bestVolume = volume;
                }
            }

            return result;
        }

        /// <summary>
        /// Gives the drafted face's attributes to every planar face of the piece that lies in the
        /// cut plane (within 10 × tolerance at all vertices) and faces the same way (normal dot
        /// product at least 0.999).
        /// </summary>
        static void CopyDraftFaceAttributes(Shell shell, Face sourceFace, GeoPoint planePoint, GeoVector outwardNormal, double tolerance)
        {
            if (shell == null || sourceFace == null)
            {
                return;
            }

            for (int i = 0; i < shell.Faces.Length; ++i)
            {
                Face candidate = shell.Faces[i];
                if (!(candidate.Surface is PlaneSurface)
                    || !TryGetFaceCenterAndNormal(candidate, out GeoPoint candidatePoint, out GeoVector normal)
                    || Math.Abs(SignedPlaneDistance(candidatePoint, planePoint, outwardNormal)) > tolerance * 10.0
                    || normal * outwardNormal < 0.999)
                {
                    continue;
                }

                bool coplanar = true;
                foreach (Vertex vertex in candidate.Vertices)
                {
                    if (Math.Abs(SignedPlaneDistance(vertex.Position, planePoint, outwardNormal)) > tolerance * 10.0)
                    {
                        coplanar = false;
                        break;
                    }
                }

                if (!coplanar)
                {
                    continue;
                }

                try
                {
                    candidate.CopyAttributes(sourceFace);
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Fallback for convex all-planar shells. Each face's rotated plane cuts the shell, and the
        /// largest piece behind it is kept. Cuts run one after another on the shrinking candidate,
        /// in dictionary order. A rotation whose plane leaves every vertex behind it removes
        /// nothing and is skipped, so that face stays unchanged.
        /// </summary>
        static bool TryBuildTopologyChangingPlanarDraft(Shell source, Dictionary<Face, ModOp> rotations, out Shell result)
        {
            result = null;
            if (source == null || rotations == null || rotations.Count == 0)
            {
                return false;
            }

            BoundingCube extent = source.GetExtent(0.0);
            double tolerance = Math.Max(Precision.eps * 100.0, Math.Max(extent.MaxSide, 1.0) * 1e-8);
            if (!IsConvexPlanarShell(source, tolerance))
            {
                return false;
            }
            Shell candidate = source;
            bool cut = false;
            foreach (var entry in rotations)
            {
                Face face = entry.Key;
                if (!(face?.Surface is PlaneSurface surface)
                    || !TryGetFaceCenterAndNormal(face, out _, out GeoVector outwardNormal))
                {
                    return false;
                }

                ModOp modification = entry.Value;
                // The rotated face plane is rebuilt from its transformed location, axes and
                // outward normal; the normal decides which side is kept.
                GeoPoint transformedPoint = modification * surface.Plane.Location;
                GeoVector transformedXAxis = modification * surface.Plane.DirectionX;
                GeoVector transformedYAxis = modification * surface.Plane.DirectionY;
                GeoVector transformedNormal = modification * outwardNormal;
                if (transformedNormal.IsNullVector())
                {
                    return false;
                }

                transformedNormal.Norm();
                double minimumDistance = double.MaxValue;
                double maximumDistance = double.MinValue;
                foreach (Vertex vertex in candidate.Vertices)
                {
                    double distance = SignedPlaneDistance(vertex.Position, transformedPoint, transformedNormal);
                    minimumDistance = Math.Min(minimumDistance, distance);
                    maximumDistance = Math.Max(maximumDistance, distance);
                }

                if (maximumDistance <= tolerance)
                {
                    continue;
                }

                // If every vertex lies on or in front of the rotated plane, the cut would remove
                // the whole shell, so the method fails.
                if (minimumDistance >= -tolerance)
                {
                    return false;
                }

                Plane cutPlane = new Plane(transformedPoint, transformedXAxis, transformedYAxis);
                Shell[] positivePieces;
                Shell[] negativePieces;
                try
                {
                    (positivePieces, negativePieces) = BRepOperation.SplitByPlane(candidate, cutPlane);
                }
                catch
                {
                    return false;
                }

                List<Shell> allPieces = new List<Shell>();
                if (positivePieces != null)
                {
                    allPieces.AddRange(positivePieces);
                }

                if (negativePieces != null)
                {
                    allPieces.AddRange(negativePieces);
                }

                // The retained half must be closed and lie behind the cut plane. Its new cut face
                // takes over the drafted face's attributes before the next cut runs.
                Shell retainedHalf = SelectNegativeHalf(allPieces, transformedPoint, transformedNormal, tolerance);
                if (retainedHalf == null)
                {
                    return false;
                }

                CopyDraftFaceAttributes(retainedHalf, face, transformedPoint, transformedNormal, tolerance);
                candidate = retainedHalf;
                cut = true;
            }

            // At least one real cut is required; the final shell must be closed and consistent,
            // and it takes the source shell's attributes.
            if (!cut || candidate == null || candidate.OpenEdges.Length != 0 || !candidate.CheckConsistency())
            {
                return false;
            }

            candidate.CopyAttributes(source);
            result = candidate;
            return true;
        }

        /// <summary>
        /// Chooses and runs a build path for this copy's one shell, and clears earlier sheet-metal
        /// outputs first. Any cylindrical face sends the build to the band path and then the
        /// extruded-profile path. All-planar selections need both rotations and a gizmo axis, then
        /// try sheet-metal editing, Parametric.RotateFaces, and finally plane cutting.
        /// </summary>
        bool TryBuildDraft(out Shell result)
        {
            result = null;
            this.sheetMetalResult = null;
            this.sheetMetalEditError = null;
            try
            {
                if (this.selectedFaces.Any(face => face.Surface is CylindricalSurface))
                {
                    if (!TryBuildLocalCylindricalBandDraft((double)this.taperAngle, out result))
                    {
                        TryBuildExtrudedProfileDraft((double)this.taperAngle, out result);
                    }
                }
                else if (TryBuildDraftTransforms((double)this.taperAngle, out Dictionary<Face, ModOp> rotations,
                    out Plane neutralPlane, out GeoVector pullDirection)
                    && TryGetGizmoBasis(out _, out _, out GeoPoint axisPoint,
                        out GeoVector axisDirection, out _))
                {
                    // Sheet-metal parts are handled only by SheetMetalFaceEditing. An
                    // InvalidOperationException's message is kept for OnDone, and any other
                    // exception reaches the outer catch, so the generic message is shown.
                    if (RalveLin.SheetMetal.SheetMetalFaceEditing.IsEditable(this.targetShell))
                    {
                        try
                        {
                            this.sheetMetalResult = RalveLin.SheetMetal.SheetMetalFaceEditing.Taper(
                                (RalveLin.GeoObject.Solid)this.targetShell.Owner,
                                rotations, new Axis(axisPoint, axisDirection));
                        }
                        catch (InvalidOperationException ex)
                        {
                            this.sheetMetalEditError = ex.Message;
                            return false;
                        }

                        result = this.sheetMetalResult.Shells[0];
                        return true;
                    }
                    // The parametric result is used only when Apply succeeds and the shell has no
                    // open edges; otherwise the cutting fallback runs.
                    Parametric parametric = new Parametric(this.targetShell);
                    parametric.RotateFaces(rotations, new Axis(axisPoint, axisDirection), false);
                    if (parametric.Apply())
                    {
                        Shell candidate = parametric.Result();
                        if (candidate != null && candidate.OpenEdges.Length == 0)
                        {
                            result = candidate;
                        }
                    }

                    if (result == null)
                    {
                        TryBuildTopologyChangingPlanarDraft(this.targetShell, rotations, out result);
                    }
                }
            }
            catch
            {
                result = null;
            }

            return result != null;
        }

        /// <summary>
        /// Makes a detached copy of this action for one shell's faces, sharing the angle, reference
        /// edge and neutral face. For planar groups, or when the neutral face belongs to this
        /// shell, that is enough. A cylindrical group on another shell needs its own reference
        /// edge, found below.
        /// </summary>
        Constr3DTaperFaces CreateShellDraft(Shell shell, IEnumerable<Face> faces)
        {
            Constr3DTaperFaces result = new Constr3DTaperFaces
            {
                targetShell = shell,
                taperAngle = this.taperAngle,
                referenceEdge = this.referenceEdge,
                referenceSelectedFace = this.referenceSelectedFace,
                neutralFace = this.neutralFace
            };
            result.selectedFaces.AddRange(faces);

            bool hasCylindricalFace = result.selectedFaces.Any(face => face.Surface is CylindricalSurface);
            if (!hasCylindricalFace || ReferenceEquals(this.neutralFace.Owner, shell))
            {
                return result;
            }

            PlaneSurface neutralSurface = (PlaneSurface)this.neutralFace.Surface;
            Plane neutralPlane = neutralSurface.Plane;
            double planeTolerance = Math.Max(Precision.eps * 100.0, shell.GetExtent(0.0).MaxSide * 1e-8);
            // Searches the group's edges for a neutral face in this shell that lies in the chosen
            // neutral plane. Its normal must pass Precision.SameDirection, and its offset along
            // the normal must be within planeTolerance. The first match replaces the copied
            // triple.
            foreach (Edge edge in result.selectedFaces.SelectMany(face => face.Edges).Distinct())
            {
                if (!result.TryGetNeutralFace(edge, out Face selectedFace, out Face sameShellNeutral)
                    || !(sameShellNeutral.Surface is PlaneSurface sameShellPlane)
                    || !Precision.SameDirection(sameShellPlane.Plane.Normal, neutralPlane.Normal, false)
                    || Math.Abs((sameShellPlane.Plane.Location - neutralPlane.Location) * neutralPlane.Normal.Normalized) > planeTolerance)
                {
                    continue;
                }

                result.referenceEdge = edge;
                result.referenceSelectedFace = selectedFace;
                result.neutralFace = sameShellNeutral;
                return result;
            }

            // No neutral plane of this shell matches the chosen one.
            return null;
        }

        /// <summary>
        /// Confirms the whole edit. Missing faces, a missing reference edge or a near-zero angle
        /// send focus back to that input. Otherwise every shell's replacement is built before any
        /// is applied, and the first failure shows an error on the angle input and leaves the
        /// action running.
        /// </summary>
        public override void OnDone()
        {
            if (this.selectedFaces.Count == 0)
            {
                this.SetFocus(this.faceInput, true);
                return;
            }

            if (this.referenceEdge == null || this.neutralFace == null)
            {
                this.SetFocus(this.axisEdgeInput, true);
                return;
            }

            if (Math.Abs((double)this.taperAngle) <= Precision.eps)
            {
                this.SetFocus(this.angleInput, true);
                return;
            }

            // Build the results for every shell first; if any fails, nothing in the model is changed.
            List<FaceEditResult> results = new List<FaceEditResult>();
            foreach (var shellFaces in this.selectedFaces.GroupBy(face => face.Owner as Shell))
            {
                Constr3DTaperFaces shellDraft = this.CreateShellDraft(shellFaces.Key, shellFaces);
                if (shellDraft == null || !shellDraft.TryBuildDraft(out Shell replacement))
                {
                    // The sheet-metal exception message is preferred; otherwise a fixed message
                    // tells the user that the faces could not be tapered and the shape was not
                    // changed.
                    angleInput.SetError(shellDraft?.sheetMetalEditError ??
                        "選択した面にテーパーを付けられません。角度・基準稜線・選択面を確認してください。図形は変更していません。");
                    this.SetFocus(this.angleInput, true);
                    return;
                }

                results.Add(new FaceEditResult
                {
                    Original = shellFaces.Key,
                    Replacement = replacement,
                    SheetMetalResult = shellDraft.sheetMetalResult
                });
            }

            // If applying the results fails, the action stays open with its previews and
            // highlights in place.
            if (!FaceEditResult.ApplyAll(this.Frame, results))
            {
                return;
            }

            // Previews, highlights and the gizmo are removed only after the model has been
            // updated, just before the base class finishes.
            this.ActiveObject = null;
            this.ShowActiveObject = false;
            this.ClearPreviewFaces();
            this.ClearExtraHighlights();
            this.rotationGizmo?.Hide();
            base.OnDone();
        }

        /// <summary>
        /// Reports that this action does not repeat after it completes.
        /// </summary>
        public override bool AutoRepeat()
        {
            return false;
        }

        /// <summary>
        /// Removes the translucent previews, the extra highlights and the gizmo on every exit path,
        /// then lets the base class remove the action.
        /// </summary>
        public override void OnRemoveAction()
        {
            this.ClearPreviewFaces();
            this.ClearExtraHighlights();
            this.rotationGizmo?.Hide();
            base.OnRemoveAction();
        }
    }
}
