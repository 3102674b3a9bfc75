/*
 * Lets the user rotate a feature of a 3D shell: pick faces of one shell, fix a center point, then
 * give an angle by typing or with the mouse. The picked faces are grown into a feature (feature
 * faces, connection faces and a gap flag), which is cached together with a closed feature shell
 * and the connection face nearest the center. The rotation axis is the outward surface normal of
 * that connection face at the center, and the center itself is moved onto that surface. Refresh
 * shows a translucent rotated preview and, when asked, checks that the rotated connection still
 * lies on its surrounding faces, then builds the new shell. OnDone replaces the original shell
 * inside an undo frame.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using Substitutes=RalveLin.Substitutes;
using Point = System.Drawing.Point;

namespace RalveLin.Actions
{
	/// <summary>
	/// Constructs a rotated result from one face or several faces of a 3D model.
	/// </summary>
	class Constr3DRotateFaces : ConstructAction
	{
		/// <summary>
		/// Faces handed in by the caller; may be null. They are added in OnSetAction, where faces
		/// from a second shell are dropped by AddFace.
		/// </summary>
		private readonly IEnumerable<GeoObject.Face> preselectedFaces;
		/// <summary>
		/// Current selection; AddFace keeps every entry owned by targetShell and free of
		/// duplicates.
		/// </summary>
		private readonly List<GeoObject.Face> selectedFaces;
		/// <summary>
		/// Faces this action put into the FeedBack selection display, kept so ClearExtraHighlights
		/// can take exactly those out again.
		/// </summary>
		private readonly List<GeoObject.IGeoObject> extraHighlightedFaces;

		private BRepObjectInput faceInput;
		private GeoPointInput centerPointInput;
		private AngleInput angleInput;

		private GeoObject.Line feedbackLine;
		private GeoObject.IGeoObject previewFeatureObject;
		/// <summary>
		/// Owner shell of the first accepted face; faces of any other shell are refused until the
		/// selection is emptied and this is reset to null.
		/// </summary>
		private GeoObject.Shell targetShell;

		private GeoPoint centerPoint;
		private Angle rotationAngle;
		/// <summary>
		/// Set by a center click or by EnsureCenterPointFixedFromInput; the rotation plane, preview
		/// and mouse angle all depend on it.
		/// </summary>
		private bool centerPointFixed;
		private bool angleFixed;
		/// <summary>
		/// angleWasSet records a confirmed angle, angleFixed the locked angle state, and
		/// angleMousePreviewValue marks the next angle value as a mouse preview that must not lock
		/// anything.
		/// </summary>
		private bool angleWasSet;
		private bool angleMousePreviewValue;
		private bool validResult;
		private GeoObject.Solid holeFeatureResult;
		/// <summary>
		/// Set when the angle input reports a mouse-up, then consumed in OnMouseUp after base
		/// handling.
		/// </summary>
		private bool finishAfterAngleMouseUp;

		/// <summary>
		/// Feature cache: valid until ClearFeatureCache. It depends on the selection and on the
		/// center point, because the source face is the connection face nearest the center.
		/// </summary>
		private bool featureCacheValid;
		private List<GeoObject.Face> cachedFeatureFaces;
		private List<GeoObject.Face> cachedConnectionFaces;
		private bool cachedIsGap;
		private GeoObject.Face cachedSourceFace;
		private GeoObject.Shell cachedOriginalFeatureShell;
		private GeoObject.Shell cachedBaseShellWithoutFeature;
		private GeoPoint cachedSourcePoint;

		/// <summary>
		/// Plane through the center spanned by the surface frame's X and Y; rotationAxis is its
		/// outward normal.
		/// </summary>
		private Plane rotationPlane;
		private bool hasRotationPlane;
		private GeoVector rotationAxis;

		public Constr3DRotateFaces()
			: this(null)
		{
		}

		public Constr3DRotateFaces(IEnumerable<GeoObject.Face> preselectedFaces)
		{
			this.preselectedFaces = preselectedFaces;
			this.selectedFaces = new List<GeoObject.Face>();
			this.extraHighlightedFaces = new List<GeoObject.IGeoObject>();
			// The center stays invalid until a point is given, so PrepareRotationPlane refuses to
			// build a plane before then.
			this.centerPoint = GeoPoint.Invalid;
			this.rotationAngle = new Angle(0.0);
			this.rotationAxis = GeoVector.Invalid;
		}

		public override string GetID()
		{
			return "Constr.Face.Rotate";
		}

		public override void OnSetAction()
		{
			TitleId = "Constr.Face.Rotate";
			SetCursor(GeoObject.SnapPointFinder.DidSnapModes.DidNotSnap, "RotateSmall");

			feedbackLine = GeoObject.Line.Construct();
			feedbackLine.ColorDef = new Attribute.ColorDef("", Frame.GetColorSetting("Colors.Feedback", Color.DarkGray));
			FeedBack.Add(feedbackLine);

			faceInput = new BRepObjectInput("Constr.Face.Rotate.Faces");
			faceInput.MultipleInput = true;
			faceInput.EnableFaceRectangleSelection = true;
			faceInput.Optional = false;
			faceInput.MouseOverBRepObjectsEvent += OnMouseOverFaces;

			centerPointInput = new GeoPointInput("Constr.Face.Rotate.CenterPoint");
			centerPointInput.SetGeoPointEvent += SetCenterPoint;
			centerPointInput.MouseClickEvent += CenterPointMouseClick;
			centerPointInput.DefinesBasePoint = true;

			angleInput = new AngleInput("Constr.Face.Rotate.Angle", rotationAngle);
			angleInput.SetAngleEvent += SetRotationAngle;
			angleInput.GetAngleEvent += GetRotationAngle;
			angleInput.CalculateAngleEvent += CalculateRotationAngle;
			angleInput.MouseClickEvent += RotationAngleMouseClick;

			// Inputs are set before preselected faces are added, because UpdateFeedback passes the
			// selection to faceInput.
			SetInput(faceInput, centerPointInput, angleInput);
			base.OnSetAction();

			if (preselectedFaces != null)
			{
				foreach (GeoObject.Face face in preselectedFaces)
				{
					AddFace(face);
				}
				UpdateFeedback(null);
			}

			// With faces already chosen, face input is fixed and skipped so the user starts at the
			// center point.
			if (selectedFaces.Count > 0)
			{
				faceInput.Optional = true;
				faceInput.Fixed = true;
				SetFocus(centerPointInput, true);
			}
			else
			{
				SetFocus(faceInput, true);
			}
		}

		/// <summary>
		/// Returns true when a hovered object is a face of a shell (and of targetShell once one
		/// exists), so hover highlighting happens; the selection changes only on mouse-up.
		/// </summary>
		private bool OnMouseOverFaces(BRepObjectInput sender, object[] bRepObjects, bool up)
		{
			GeoObject.Face face = null;

			for (int i = 0; i < bRepObjects.Length; ++i)
			{
				GeoObject.Face candidate = bRepObjects[i] as GeoObject.Face;
				if (candidate == null)
					continue;
				if (candidate.Owner as GeoObject.Shell == null)
					continue;
				if (targetShell != null && (object)(candidate.Owner as GeoObject.Shell) != (object)targetShell)
					continue;

				face = candidate;
				break;
			}
			if (face == null)
				return false;

			if (up)
			{
				// A rectangle commit adds every qualifying face without toggling, while a single
				// click toggles only the first qualifying face.
				if (sender.IsRectangleSelectionCommit)
				{
					ClearFeatureCache();
					for (int i = 0; i < bRepObjects.Length; ++i)
					{
						GeoObject.Face candidate = bRepObjects[i] as GeoObject.Face;
						if (candidate == null)
							continue;
						if (candidate.Owner as GeoObject.Shell == null)
							continue;
						if (targetShell != null && (object)(candidate.Owner as GeoObject.Shell) != (object)targetShell)
							continue;
						AddFace(candidate);
					}
				}
				else
				{
					ToggleFace(face);
				}

				UpdateFeedback(null);
				// The face input turns optional once something is picked, so the user can move on
				// to the center point.
				faceInput.Optional = selectedFaces.Count > 0;
				// Any earlier result was built for a different selection and is dropped.
				validResult = false;
				ActiveObject = null;
			}

			return true;
		}

		private void ToggleFace(GeoObject.Face face)
		{
			// The feature is derived from the selection, so any change invalidates the cache.
			ClearFeatureCache();
			if (selectedFaces.Contains(face))
			{
				selectedFaces.Remove(face);
				// Emptying the selection releases the shell, so the next pick may come from a
				// different shell.
				if (selectedFaces.Count == 0)
					targetShell = null;
				return;
			}

			AddFace(face);
		}

		private void AddFace(GeoObject.Face face)
		{
			if (face == null)
				return;

			GeoObject.Shell shell = face.Owner as GeoObject.Shell;
			if (shell == null)
				return;
			if (targetShell != null && (object)targetShell != (object)shell)
				return;
			if (targetShell == null)
				targetShell = shell;
			if (!selectedFaces.Contains(face))
				selectedFaces.Add(face);
		}

		private void ClearExtraHighlights()
		{
			// Each removal has its own try, so one failing face does not stop the rest from being
			// cleared.
			for (int i = 0; i < extraHighlightedFaces.Count; ++i)
			{
				try
				{
					FeedBack.RemoveSelected(extraHighlightedFaces[i]);
				}
				catch
				{
				}
			}
			extraHighlightedFaces.Clear();
		}

		/// <summary>
		/// The preview may sit in any of three feedback lists; each removal is tried on its own so
		/// a failure in one still lets the others run.
		/// </summary>
		private void ClearPreviewFeature()
		{
			if (previewFeatureObject == null)
				return;

			try
			{
				IFeedBack feedback = previewFeatureObject as IFeedBack;
				if (feedback != null)
					FeedBack.Remove(feedback);
			}
			catch
			{
			}
			try
			{
				FeedBack.RemoveTransparent(previewFeatureObject);
			}
			catch
			{
			}
			try
			{
				FeedBack.RemoveSelected(previewFeatureObject);
			}
			catch
			{
			}
			previewFeatureObject = null;
		}

		/// <summary>
		/// Replaces any previous preview with the given shell, drawn in cyan with alpha 160 of 255
		/// so the model stays visible through it.
		/// </summary>
		private void SetPreviewFeature(GeoObject.Shell shell)
		{
			ClearPreviewFeature();
			if (shell == null)
				return;

			try
			{
				shell.ColorDef = new Attribute.ColorDef("FaceRotatePreview", Color.FromArgb(160, Color.Cyan));
				previewFeatureObject = shell;
				FeedBack.AddTransparent(shell);
			}
			catch
			{
				previewFeatureObject = null;
			}
		}

		/// <summary>
		/// Gives the face input the whole selection plus the current face, then highlights every
		/// other selected face separately and records it for later removal.
		/// </summary>
		private void UpdateFeedback(GeoObject.Face current)
		{
			ClearExtraHighlights();

			if (faceInput != null)
			{
				faceInput.SetBRepObject(selectedFaces.ToArray(), current);
			}

			for (int i = 0; i < selectedFaces.Count; ++i)
			{
				GeoObject.Face selected = selectedFaces[i];
				if (selected == null)
					continue;
				if ((object)selected == (object)current)
					continue;

				try
				{
					FeedBack.AddSelected(selected);
					extraHighlightedFaces.Add(selected);
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Called while the center is being entered. Unless it is fixed, the cache is cleared
		/// because a new center may pick another source face. PrepareRotationPlane can then replace
		/// centerPoint with its projection onto the source face.
		/// </summary>
		private void SetCenterPoint(GeoPoint p)
		{
			if (!centerPointFixed)
				ClearFeatureCache();
			centerPoint = p;
			PrepareRotationPlane();
			if (feedbackLine != null)
				feedbackLine.SetTwoPoints(centerPoint, GetAngleFeedbackPoint());
		}

		/// <summary>
		/// On mouse-up the center becomes fixed and all angle state is reset, so an angle from an
		/// earlier center is not reused; focus then moves to the angle input.
		/// </summary>
		private void CenterPointMouseClick(bool up, GeoPoint mousePosition, IView view)
		{
			if (!up)
				return;

			ClearFeatureCache();
			centerPoint = mousePosition;
			BasePoint = mousePosition;
			centerPointFixed = true;
			if (centerPointInput != null)
				centerPointInput.Fixed = true;
			angleFixed = false;
			angleWasSet = false;
			angleMousePreviewValue = false;
			if (angleInput != null)
				angleInput.Fixed = false;

			// Gives the angle input the rotation plane so angles are measured in the same frame as
			// the rotation.
			if (PrepareRotationPlane() && hasRotationPlane)
				angleInput.SetAngleFromPlane(rotationPlane);
			if (feedbackLine != null)
				feedbackLine.SetTwoPoints(centerPoint, GetAngleFeedbackPoint());
			SetFocus(angleInput, true);
		}

		/// <summary>
		/// Stores the angle. A value marked as a mouse preview is shown but does not count as set;
		/// any other value counts as set, and also locks the angle once the center is fixed. The
		/// preview mark is cleared after every call and only the preview is refreshed.
		/// </summary>
		private bool SetRotationAngle(Angle angle)
		{
			rotationAngle = angle;
			EnsureCenterPointFixedFromInput();
			if (!angleMousePreviewValue)
			{
				angleWasSet = true;
				if (centerPointFixed)
				{
					angleFixed = true;
					if (angleInput != null)
						angleInput.Fixed = true;
				}
			}
			angleMousePreviewValue = false;
			Refresh(false);
			return true;
		}

		private Angle GetRotationAngle()
		{
			return rotationAngle;
		}

		/// <summary>
		/// Fixes a valid center once the center input is fixed or an angle has been given, then
		/// rebuilds the plane and feedback line; returns whether the center is now fixed.
		/// </summary>
		private bool EnsureCenterPointFixedFromInput()
		{
			if (centerPointFixed)
				return true;
			if (!centerPoint.IsValid)
				return false;

			bool centerDone = centerPointInput != null && centerPointInput.Fixed;
			bool angleDone = angleWasSet || (angleInput != null && angleInput.Fixed);
			if (!centerDone && !angleDone)
				return false;

			centerPointFixed = true;
			if (centerPointInput != null)
				centerPointInput.Fixed = true;
			BasePoint = centerPoint;
			PrepareRotationPlane();
			if (feedbackLine != null)
				feedbackLine.SetTwoPoints(centerPoint, GetAngleFeedbackPoint());
			return true;
		}

		/// <summary>
		/// Projects the mouse into plane coordinates whose origin is the center, and returns the
		/// direction of that 2D vector measured from the plane's X axis. For example, plane
		/// coordinates (0, 5) give π/2. A point within eps of the center, or any failure, keeps the
		/// current angle.
		/// </summary>
		private double CalculateRotationAngle(GeoPoint mousePosition)
		{
			if (!centerPointFixed)
				EnsureCenterPointFixedFromInput();
			if (!centerPointFixed || !PrepareRotationPlane() || !hasRotationPlane)
				return rotationAngle.Radian;

			try
			{
				GeoVector2D relative = rotationPlane.Project(mousePosition) - GeoPoint2D.Origin;
				if (relative.Length < Precision.eps)
					return rotationAngle.Radian;

				// Marks the result as a mouse preview so the SetRotationAngle call that follows
				// does not lock the angle.
				angleMousePreviewValue = true;
				return relative.Angle.Radian;
			}
			catch
			{
				return rotationAngle.Radian;
			}
		}

		private bool IsReadyForMouseAngle()
		{
			// Mouse angle entry needs a selection, a shell and a fixed center, and stops once the
			// angle has been both set and fixed.
			return selectedFaces.Count > 0 && targetShell != null && centerPointFixed && (!angleFixed || !angleWasSet) && angleInput != null;
		}

		private void ActivateAngleInputForMouse()
		{
			// Once an angle has been confirmed, the mouse can no longer reopen the angle input.
			if (angleInput == null || !centerPointFixed || angleWasSet)
				return;
			angleFixed = false;
			angleInput.Fixed = false;
			SetFocus(angleInput, true);
		}

		/// <summary>
		/// Intersects the view ray through the pixel with the rotation plane; fails when there is
		/// no projection, no plane or no intersection.
		/// </summary>
		private bool TryGetMousePointOnRotationPlane(Substitutes.MouseEventArgs e, IView view, out GeoPoint mousePosition)
		{
			mousePosition = GeoPoint.Invalid;
			if (view == null || view.Projection == null)
				return false;
			if (!PrepareRotationPlane() || !hasRotationPlane)
				return false;

			try
			{
				Axis ray = view.Projection.PointBeam(new Point(e.X, e.Y));
				if (rotationPlane.Intersect(ray.Location, ray.Direction, out mousePosition))
					return mousePosition.IsValid;
			}
			catch
			{
			}
			return false;
		}

		/// <summary>
		/// Turns a mouse position into an angle and forces it into the angle input. With fixAngle
		/// false, the value is only a preview that follows the mouse. With fixAngle true, the angle
		/// is confirmed, locked and the preview refreshed. Returns false when not ready or when the
		/// mouse ray misses the plane.
		/// </summary>
		private bool UpdateAngleFromMouse(Substitutes.MouseEventArgs e, IView view, bool fixAngle)
		{
			ActivateAngleInputForMouse();
			if (!IsReadyForMouseAngle())
				return false;

			try
			{
				GeoPoint mousePosition;
				if (!TryGetMousePointOnRotationPlane(e, view, out mousePosition))
					return false;

				double rad = CalculateRotationAngle(mousePosition);
				// Overrides the flag set by CalculateRotationAngle, so a final click is not
				// treated as a preview.
				angleMousePreviewValue = !fixAngle;
				angleInput.ForceValue(new Angle(rad));
				if (fixAngle)
				{
					angleWasSet = true;
					angleFixed = true;
					angleInput.Fixed = true;
					Refresh(false);
				}
				return true;
			}
			catch
			{
				angleMousePreviewValue = false;
			}
			return false;
		}

		private void RotationAngleMouseClick(bool up, GeoPoint mousePosition, IView view)
		{
			// Only records the mouse-up; OnMouseUp finishes the action after the base class has
			// processed the click.
			if (up)
				finishAfterAngleMouseUp = true;
		}

		/// <summary>
		/// End point of the feedback line: the plane's X direction scaled to length len from the
		/// center, then rotated by the current angle about the axis. len is 15% of the shell extent
		/// with a minimum of 10, so extent 200 gives 30 and extent 40 gives 10; 100 is used if the
		/// extent fails.
		/// </summary>
		private GeoPoint GetAngleFeedbackPoint()
		{
			if (!centerPoint.IsValid)
				return GeoPoint.Origin;
			if (!PrepareRotationPlane() || !hasRotationPlane)
				return centerPoint;

			try
			{
				GeoVector direction = rotationPlane.DirectionX;
				if (!direction.IsValid() || direction.Length < Precision.eps)
					return centerPoint;

				ModOp rotation = ModOp.Rotate(centerPoint, rotationAxis, new SweepAngle(rotationAngle.Radian));
				double len = 100.0;
				if (targetShell != null)
				{
					try
					{
						len = Math.Max(10.0, targetShell.GetExtent(0.0).Size * 0.15);
					}
					catch
					{
					}
				}
				return rotation * (centerPoint + len * direction.Normalized);
			}
			catch
			{
				return centerPoint;
			}
		}

		/// <summary>
		/// Rebuilds the rotation frame on every call. The center is projected onto the source face
		/// surface, or the cached source point is used instead, and the frame origin there becomes
		/// the new center and base point. This keeps the center on the surface the feature rotates
		/// on.
		/// </summary>
		private bool PrepareRotationPlane()
		{
			if (!centerPointFixed && !centerPoint.IsValid)
				return false;
			if (!EnsureFeatureCache())
				return false;

			GeoPoint referencePoint = centerPoint;
			if (!TryProjectPointToFace(cachedSourceFace, centerPoint, out referencePoint))
				referencePoint = cachedSourcePoint;
			if (!referencePoint.IsValid)
				return false;

			GeoPoint origin;
			GeoVector ux;
			GeoVector vy;
			GeoVector nz;
			if (!TryGetSurfaceFrame(cachedSourceFace, referencePoint, out origin, out ux, out vy, out nz))
				return false;

			centerPoint = origin;
			BasePoint = centerPoint;
			rotationAxis = nz;
			rotationPlane = new Plane(centerPoint, ux, vy);
			hasRotationPlane = true;
			return true;
		}

		/// <summary>
		/// Grows the selection into a feature: connected faces of the same geometry, expanded with
		/// the owning solid, then split by the shell into feature faces, connection faces and a gap
		/// flag. Succeeds only when both face lists are non-empty.
		/// </summary>
		private bool TryExtractFeature(out List<GeoObject.Face> featureFaces, out List<GeoObject.Face> connection, out bool isGap)
		{
			featureFaces = null;
			connection = null;
			isGap = false;
			if (targetShell == null || selectedFaces.Count == 0)
				return false;

			HashSet<GeoObject.Face> check = GeoObject.Shell.ConnectedSameGeometryFaces(selectedFaces.Where(face => face != null));
			if (check.Count == 0)
				return false;

			check = HoleEditing.ExpandFeatureFaces(targetShell.Owner as GeoObject.Solid, check);
			if (!targetShell.FeatureFromFaces(check, out IEnumerable<GeoObject.Face> faces, out connection, out isGap))
				return false;

			featureFaces = faces?.Where(face => face != null).ToList();
			return featureFaces != null && featureFaces.Count > 0 && connection != null && connection.Count > 0;
		}

		private void ClearFeatureCache()
		{
			featureCacheValid = false;
			cachedFeatureFaces = null;
			cachedConnectionFaces = null;
			cachedIsGap = false;
			cachedSourceFace = null;
			cachedOriginalFeatureShell = null;
			cachedBaseShellWithoutFeature = null;
			cachedSourcePoint = GeoPoint.Invalid;
			// The plane and axis come from the cached source face, so they are invalidated along
			// with it.
			hasRotationPlane = false;
			rotationAxis = GeoVector.Invalid;
		}

		/// <summary>
		/// Fills the cache once per invalidation. The source face is the connection face nearest
		/// the current center, and the source point is the center projected onto it, or an inner
		/// point of the face when the projection fails. Nothing is stored unless every step
		/// succeeds.
		/// </summary>
		private bool EnsureFeatureCache()
		{
			if (featureCacheValid)
				return true;
			ClearFeatureCache();

			if (!TryExtractFeature(out List<GeoObject.Face> extractedFeatureFaces, out List<GeoObject.Face> extractedConnection, out bool extractedIsGap))
				return false;
			GeoObject.Face sourceFace = GetClosestConnectionFace(extractedConnection, centerPoint);
			if (sourceFace == null)
				return false;
			GeoObject.Shell originalFeatureShell = BuildFeatureShell(extractedFeatureFaces, extractedConnection);
			if (originalFeatureShell == null)
				return false;

			GeoPoint sourcePoint = centerPoint;
			if (!TryProjectPointToFace(sourceFace, centerPoint, out sourcePoint))
			{
				if (sourceFace.Area == null || sourceFace.Surface == null)
					return false;
				sourcePoint = sourceFace.Surface.PointAt(sourceFace.Area.GetSomeInnerPoint());
			}

			cachedFeatureFaces = extractedFeatureFaces;
			cachedConnectionFaces = extractedConnection;
			cachedIsGap = extractedIsGap;
			cachedSourceFace = sourceFace;
			cachedOriginalFeatureShell = originalFeatureShell;
			cachedSourcePoint = sourcePoint;
			featureCacheValid = true;
			return true;
		}

		private GeoObject.Shell GetCachedBaseShellWithoutFeature()
		{
			if (!EnsureFeatureCache())
				return null;
			// The base shell is built lazily and only once per cache, since it needs topology
			// edits or a boolean operation; callers get a clone so they can turn it into a solid.
			if (cachedBaseShellWithoutFeature == null)
				cachedBaseShellWithoutFeature = BuildBaseShellWithoutFeature(cachedFeatureFaces, cachedConnectionFaces, cachedIsGap, cachedOriginalFeatureShell);
			return cachedBaseShellWithoutFeature?.Clone() as GeoObject.Shell;
		}

		/// <summary>
		/// Closes the feature into its own shell: clones of the feature faces plus reversed clones
		/// of the connection faces. These are joined with tolerance max(eps, extent × 1e-6), so
		/// extent 500 gives 5e-4. Orientation and topology repair failures are ignored, and the
		/// shell is returned as is.
		/// </summary>
		private static GeoObject.Shell BuildFeatureShell(IEnumerable<GeoObject.Face> featureFaces, IEnumerable<GeoObject.Face> connection)
		{
			List<GeoObject.Face> faces = new List<GeoObject.Face>();
			foreach (GeoObject.Face face in featureFaces)
			{
				if (face?.Clone() is GeoObject.Face clone)
					faces.Add(clone);
			}
			foreach (GeoObject.Face connectionFace in connection)
			{
				if (!(connectionFace?.Clone() is GeoObject.Face clone))
					continue;
				clone.ReverseOrientation();
				faces.Add(clone);
			}
			if (faces.Count == 0)
				return null;

			BoundingCube wholeExtent = BoundingCube.EmptyBoundingCube;
			wholeExtent.MinMax(faces);
			GeoObject.Shell.ConnectFaces(faces.ToArray(), Math.Max(Precision.eps, wholeExtent.Size * 1e-6), 0.0);
			GeoObject.Shell shell = GeoObject.Shell.FromFaces(faces.ToArray());
			if (shell == null)
				return null;
			try
			{
				shell.AssertOutwardOrientation();
				shell.RecalcVertices();
				shell.RecalcEdges();
			}
			catch
			{
			}
			return shell;
		}

		private static GeoObject.Shell GetSingleShell(GeoObject.Solid solid)
		{
			// Returns null unless the solid has exactly one shell, so a boolean result that splits
			// into several shells is rejected.
			if (solid?.Shells == null || solid.Shells.Length != 1)
				return null;
			return solid.Shells[0];
		}

		/// <summary>
		/// Measures each connection face's distance to its foot point on that face's surface and
		/// keeps the nearest. If none can be measured (for example, the point is invalid), it falls
		/// back to the first face that has a surface.
		/// </summary>
		private static GeoObject.Face GetClosestConnectionFace(IEnumerable<GeoObject.Face> connection, GeoPoint point)
		{
			GeoObject.Face closest = null;
			double closestDistance = double.MaxValue;
			foreach (GeoObject.Face face in connection)
			{
				if (face?.Surface == null)
					continue;
				try
				{
					GeoPoint2D uv = face.PositionOf(point);
					if (!uv.IsValid)
						continue;
					GeoPoint surfacePoint = face.Surface.PointAt(uv);
					if (!surfacePoint.IsValid)
						continue;
					double distance = surfacePoint | point;
					if (distance < closestDistance)
					{
						closestDistance = distance;
						closest = face;
					}
				}
				catch
				{
				}
			}
			return closest ?? connection.FirstOrDefault(face => face?.Surface != null);
		}

		/// <summary>
		/// Builds the shell without the feature. A gap has its feature faces removed. Otherwise a
		/// clone of the shell has its feature faces swapped for clones of the connection faces, and
		/// each closing face takes its attributes from the non-feature face it geometrically
		/// matches. If that swap fails, the feature solid is subtracted from the whole solid and
		/// only a single resulting solid is accepted; null means both attempts failed.
		/// </summary>
		private GeoObject.Shell BuildBaseShellWithoutFeature(List<GeoObject.Face> featureFaces, List<GeoObject.Face> connection, bool isGap, GeoObject.Shell featureShell)
		{
			if (isGap)
				return new RemoveFaces(targetShell, featureFaces).Result();

			try
			{
				Dictionary<Edge, Edge> edgeMap = new Dictionary<Edge, Edge>();
				Dictionary<Vertex, Vertex> vertexMap = new Dictionary<Vertex, Vertex>();
				Dictionary<GeoObject.Face, GeoObject.Face> clonedFaces = new Dictionary<GeoObject.Face, GeoObject.Face>();
				GeoObject.Shell result = targetShell.Clone(edgeMap, vertexMap, clonedFaces);
				List<GeoObject.Face> faces = featureFaces.Where(face => face != null && clonedFaces.ContainsKey(face)).Select(face => clonedFaces[face]).ToList();
				List<GeoObject.Face> closingFaces = connection
					.Select(face => face?.Clone() as GeoObject.Face)
					.Where(face => face != null)
					.ToList();
				foreach (GeoObject.Face closingFace in closingFaces)
				{
					GeoObject.Face sourceFace = targetShell.Faces.FirstOrDefault(face =>
					{
						return !featureFaces.Contains(face)
							&& face.Surface.SameGeometry(face.Domain, closingFace.Surface, closingFace.Domain, Precision.eps, out _);
					});
					if (sourceFace != null)
						closingFace.CopyAttributes(sourceFace);
				}
				if (faces.Count > 0 && closingFaces.Count > 0 && result.AddAndRemoveFaces(closingFaces, faces))
					return result;
			}
			catch (Exception)
			{
			}

			try
			{
				GeoObject.Solid targetSolid = GeoObject.Solid.MakeSolid(targetShell.Clone() as GeoObject.Shell);
				GeoObject.Solid featureSolid = GeoObject.Solid.MakeSolid(featureShell.Clone() as GeoObject.Shell);
				GeoObject.Solid[] subtraction = GeoObject.Solid.Subtract(targetSolid, featureSolid);
				if (subtraction != null && subtraction.Length == 1)
					return subtraction[0].Shells[0];
			}
			catch (Exception)
			{
			}

			return null;
		}

		/// <summary>
		/// On failure, projected is left as the input point, so callers must check the return value
		/// rather than the output.
		/// </summary>
		private static bool TryProjectPointToFace(GeoObject.Face face, GeoPoint point, out GeoPoint projected)
		{
			projected = point;
			if (face == null || face.Surface == null || !point.IsValid)
				return false;
			try
			{
				GeoPoint2D uv = face.Surface.PositionOf(point);
				if (!uv.IsValid)
					return false;
				GeoPoint candidate = face.Surface.PointAt(uv);
				if (!candidate.IsValid)
					return false;
				projected = candidate;
				return true;
			}
			catch
			{
			}
			return false;
		}

		/// <summary>
		/// Builds an orthonormal frame at the face point. Z is the surface normal, flipped for
		/// inward faces, and X is the U direction with its Z part removed (x − (x·z)z). For
		/// example, z=(0,0,1) and U=(1,0,1) give x=(1,0,0) and y=z×x=(0,1,0). If U is parallel to
		/// the normal, V is used instead and x=y×z. An unplaceable point falls back to an inner
		/// point of the face.
		/// </summary>
		private static bool TryGetSurfaceFrame(GeoObject.Face face, GeoPoint point, out GeoPoint origin, out GeoVector x, out GeoVector y, out GeoVector z)
		{
			origin = GeoPoint.Invalid;
			x = GeoVector.Invalid;
			y = GeoVector.Invalid;
			z = GeoVector.Invalid;
			if (face == null || face.Surface == null)
				return false;

			try
			{
				GeoPoint2D uv = face.PositionOf(point);
				if (!uv.IsValid)
				{
					if (face.Area == null)
						return false;
					uv = face.Area.GetSomeInnerPoint();
				}
				origin = face.Surface.PointAt(uv);
				x = face.Surface.UDirection(uv);
				y = face.Surface.VDirection(uv);
				z = face.Surface.GetNormal(uv);
				if (!face.OrientedOutward)
					z.Reverse();

				if (!origin.IsValid || !x.IsValid() || !y.IsValid() || !z.IsValid())
					return false;
				if (x.Length < Precision.eps || y.Length < Precision.eps || z.Length < Precision.eps)
					return false;

				z = z.Normalized;
				x = x - x * z * z;
				if (x.Length < Precision.eps)
				{
					y = y - y * z * z;
					if (y.Length < Precision.eps)
						return false;
					y = y.Normalized;
					x = (y ^ z).Normalized;
					return true;
				}
				x = x.Normalized;
				y = (z ^ x).Normalized;
				return true;
			}
			catch
			{
			}
			return false;
		}

		private ModOp GetRotation()
		{
			// Without a plane the rotation is the identity, so the feature stays in place.
			if (!PrepareRotationPlane())
				return ModOp.Identity;
			return ModOp.Rotate(centerPoint, rotationAxis, new SweepAngle(rotationAngle.Radian));
		}

		/// <summary>
		/// Rotates a clone so the cached feature shell stays in its unrotated position for later
		/// rotations.
		/// </summary>
		private GeoObject.Shell BuildRotatedFeaturePreview(ModOp rotation)
		{
			try
			{
				if (!EnsureFeatureCache())
					return null;
				if (cachedOriginalFeatureShell?.Clone() is not GeoObject.Shell featureShell)
					return null;
				featureShell.Modify(rotation);
				return featureShell;
			}
			catch (Exception)
			{
			}
			return null;
		}

		/// <summary>
		/// Accepts a rotation only if the rotated connection stays on the faces around it in the
		/// base shell. The check uses one inner point of each connection face and samples along
		/// each connection edge, with tolerance max(100·eps, extent × 1e-7). Any point off all
		/// support faces, or a connection face with no support faces, rejects the rotation; at
		/// least one point must have been checked.
		/// </summary>
		private bool RotatedFeatureStaysOnSourceFace(ModOp rotation)
		{
			if (!EnsureFeatureCache())
				return false;
			if (cachedSourceFace?.Surface == null || cachedSourceFace.Area == null)
				return false;
			if (cachedConnectionFaces == null || cachedConnectionFaces.Count == 0)
				return false;

			GeoObject.Shell baseShell = GetCachedBaseShellWithoutFeature();
			if (baseShell == null)
				return false;

			double tolerance = Precision.eps * 100.0;
			try
			{
				if (targetShell != null)
					tolerance = Math.Max(tolerance, targetShell.GetExtent(0.0).Size * 1e-7);
			}
			catch
			{
			}

			bool validConnection = false;
			HashSet<Edge> checkedEdges = new HashSet<Edge>();
			for (int faceIdx = 0; faceIdx < cachedConnectionFaces.Count; ++faceIdx)
			{
				GeoObject.Face connection = cachedConnectionFaces[faceIdx];
				if (connection == null)
					continue;

				List<GeoObject.Face> supportFaces = GetSupportFaces(baseShell, connection);
				if (supportFaces.Count == 0)
					return false;

				try
				{
					if (connection.Surface != null && connection.Area != null)
					{
						GeoPoint connectionPoint = connection.Surface.PointAt(connection.Area.GetSomeInnerPoint());
						GeoPoint transformedPoint = rotation * connectionPoint;
						if (!PointIsOnSupportFace(transformedPoint, supportFaces, tolerance))
							return false;
						validConnection = true;
					}
				}
				catch
				{
				}

				foreach (Edge edge in connection.Edges)
				{
					// Edges shared by two connection faces are sampled only once.
					if (edge?.Curve3D == null || !checkedEdges.Add(edge))
						continue;
					int samples = 24;
					try
					{
						double edgeLength = edge.Curve3D.Length;
						if (targetShell != null)
						{
							BoundingCube extent = targetShell.GetExtent(0.0);
							double scale = Math.Max(extent.Size, tolerance);
							// The sample count is the edge length divided by 2% of the shell
							// extent, clamped to 8–64. With extent 100, an edge of length 10 gives
							// 5, raised to 8, and an edge of length 100 gives 50. The loop then
							// checks samples + 1 points, both ends included.
							samples = Math.Max(8, Math.Min(64, (int)Math.Ceiling(edgeLength / Math.Max(scale * 0.02, tolerance))));
						}
					}
					catch
					{
					}

					for (int i = 0; i <= samples; ++i)
					{
						double position = (double)i / samples;
						GeoPoint originalPoint = edge.Curve3D.PointAt(position);
						GeoPoint transformedPoint = rotation * originalPoint;
						if (!PointIsOnSupportFace(transformedPoint, supportFaces, tolerance))
							return false;
						validConnection = true;
					}
				}
			}
			return validConnection;
		}

		/// <summary>
		/// Support faces are base-shell faces that coincide with the connection face; if none
		/// match, the non-feature faces of the original shell are tried instead.
		/// </summary>
		private List<GeoObject.Face> GetSupportFaces(GeoObject.Shell baseShell, GeoObject.Face referenceFace)
		{
			List<GeoObject.Face> faces = new List<GeoObject.Face>();
			if (referenceFace?.Surface == null || referenceFace.Area == null)
				return faces;

			if (baseShell?.Faces != null)
			{
				for (int i = 0; i < baseShell.Faces.Length; ++i)
					AddSupportFaceIfMatches(faces, baseShell.Faces[i], referenceFace);
			}

			if (faces.Count == 0)
			{
				if (targetShell?.Faces != null)
				{
					HashSet<GeoObject.Face> featureFaces = cachedFeatureFaces != null
						? new HashSet<GeoObject.Face>(cachedFeatureFaces.Where(face => face != null))
						: new HashSet<GeoObject.Face>();
					for (int i = 0; i < targetShell.Faces.Length; ++i)
					{
						GeoObject.Face candidate = targetShell.Faces[i];
						if (!featureFaces.Contains(candidate))
							AddSupportFaceIfMatches(faces, candidate, referenceFace);
					}
				}
			}
			return faces;
		}

		/// <summary>
		/// A candidate counts as support when it shares the reference surface, or when each face's
		/// inner point lies within tolerance of the other face's surface; duplicates are skipped.
		/// </summary>
		private void AddSupportFaceIfMatches(List<GeoObject.Face> supportFaces, GeoObject.Face candidate, GeoObject.Face referenceFace)
		{
			if (candidate?.Surface == null || candidate.Area == null || referenceFace?.Surface == null || referenceFace.Area == null)
				return;
			if (supportFaces.Contains(candidate))
				return;

			try
			{
				if (referenceFace.SameSurface(candidate))
				{
					supportFaces.Add(candidate);
					return;
				}
			}
			catch
			{
			}

			double tolerance = Precision.eps * 100.0;
			try
			{
				if (targetShell != null)
					tolerance = Math.Max(tolerance, targetShell.GetExtent(0.0).Size * 1e-7);
			}
			catch
			{
			}

			try
			{
				GeoPoint referenceCenter = referenceFace.Surface.PointAt(referenceFace.Area.GetSomeInnerPoint());
				GeoPoint candidateCenter = candidate.Surface.PointAt(candidate.Area.GetSomeInnerPoint());
				if (Math.Abs(candidate.Surface.GetDistance(referenceCenter)) <= tolerance
					&& Math.Abs(referenceFace.Surface.GetDistance(candidateCenter)) <= tolerance)
					supportFaces.Add(candidate);
			}
			catch
			{
			}
		}

		/// <summary>
		/// A point is accepted when it lies within tolerance of a support surface and inside the
		/// trimmed face. If the distance test throws, the containment tests still run.
		/// </summary>
		private static bool PointIsOnSupportFace(GeoPoint point, IEnumerable<GeoObject.Face> supportFaces, double tolerance)
		{
			if (!point.IsValid || supportFaces == null)
				return false;
			foreach (GeoObject.Face face in supportFaces)
			{
				if (face?.Surface == null)
					continue;
				try
				{
					if (Math.Abs(face.Surface.GetDistance(point)) > tolerance)
						continue;
				}
				catch
				{
				}
				try
				{
					GeoPoint2D uv = face.PositionOf(point);
					if (!uv.IsValid)
						continue;
					if (face.Contains(ref uv, true))
						return true;
					// A point just outside the trimmed area, within an inflated uv bounding box and
					// within tolerance of a face edge, still counts, so points on the boundary edge
					// are not rejected.
					if (face.Area != null)
					{
						BoundingRect extent = face.Area.GetExtent();
						double inflate = Math.Max(tolerance, extent.Size * 1e-7);
						extent.Inflate(inflate);
						if (extent.Contains(uv))
						{
							foreach (Edge edge in face.Edges)
							{
								if (edge?.Curve3D == null)
									continue;
								// Clamps the curve parameter to 0–1 so the nearest point is taken
								// on the edge itself and not on its extension.
								double pos = Math.Max(0.0, Math.Min(1.0, edge.Curve3D.PositionOf(point)));
								if ((edge.Curve3D.PointAt(pos) | point) <= tolerance)
									return true;
							}
						}
					}
				}
				catch
				{
				}
			}
			return false;
		}

		/// <summary>
		/// Builds the final shell after the support check. A gap is first handed to
		/// HoleEditing.TryPlaceFeature; its solid is kept in holeFeatureResult so OnDone can carry
		/// its metadata. Otherwise the rotated feature shell is subtracted from the base (gap) or
		/// united with it. Results with open edges are rejected, and attributes are copied from the
		/// original shell and its matching unchanged faces.
		/// </summary>
		private bool TryBuildRotatedResult(ModOp rotation, out GeoObject.Shell result)
		{
			result = null;
			if (!RotatedFeatureStaysOnSourceFace(rotation))
				return false;

			try
			{
				if (!EnsureFeatureCache())
					return false;

				if (cachedIsGap
					&& HoleEditing.TryPlaceFeature(targetShell.Owner as GeoObject.Solid, cachedFeatureFaces, rotation, false, out holeFeatureResult))
				{
					result = holeFeatureResult.Shells.Single();
					return true;
				}

				if (cachedOriginalFeatureShell?.Clone() is not GeoObject.Shell featureShell)
					return false;
				featureShell.Modify(rotation);
				try
				{
					featureShell.AssertOutwardOrientation();
					featureShell.RecalcVertices();
					featureShell.RecalcEdges();
				}
				catch
				{
				}

				GeoObject.Shell baseShell = GetCachedBaseShellWithoutFeature();
				if (baseShell == null)
					return false;

				GeoObject.Solid baseSolid = GeoObject.Solid.MakeSolid(baseShell);
				GeoObject.Solid featureSolid = GeoObject.Solid.MakeSolid(featureShell);
				GeoObject.Shell connectedResult = null;
				if (cachedIsGap)
				{
					GeoObject.Solid[] subtraction = GeoObject.Solid.Subtract(baseSolid, featureSolid);
					if (subtraction != null && subtraction.Length == 1)
						connectedResult = subtraction[0].Shells[0];
				}
				else
				{
					connectedResult = GetSingleShell(GeoObject.Solid.Unite(baseSolid, featureSolid));
				}
				if (connectedResult == null || connectedResult.OpenEdges.Length > 0)
					return false;
				connectedResult.CopyAttributes(targetShell);
				foreach (GeoObject.Face resultFace in connectedResult.Faces)
				{
					GeoObject.Face sourceFace = targetShell.Faces.FirstOrDefault(face =>
					{
						return !cachedFeatureFaces.Contains(face)
							&& face.Surface.SameGeometry(face.Domain, resultFace.Surface, resultFace.Domain, Precision.eps, out _);
					});
					if (sourceFace != null)
						resultFace.CopyAttributes(sourceFace);
				}
				result = connectedResult;
				return true;
			}
			catch (Exception)
			{
			}
			return false;
		}

		/// <summary>
		/// Drops any previous result and redraws the preview whenever a center and plane exist. A
		/// result is built only when buildResult is true and the angle is fixed. An angle below
		/// eps, or a failed build, shows an unchanged clone of the shell and returns false, so only
		/// a real rotation marks the result valid.
		/// </summary>
		private bool Refresh(bool buildResult = false)
		{
			validResult = false;
			holeFeatureResult = null;
			ClearPreviewFeature();

			if (feedbackLine != null && centerPointFixed)
				feedbackLine.SetTwoPoints(centerPoint, GetAngleFeedbackPoint());
			if (!centerPointFixed || selectedFaces.Count == 0 || targetShell == null)
				return false;
			if (!PrepareRotationPlane())
				return false;

			ModOp rotation = GetRotation();
			GeoObject.Shell preview = BuildRotatedFeaturePreview(rotation);
			if (preview != null)
				SetPreviewFeature(preview);

			if (!buildResult || !angleFixed)
			{
				ActiveObject = null;
				return false;
			}

			if (Math.Abs(rotationAngle.Radian) < Precision.eps)
			{
				ActiveObject = targetShell.Clone();
				return false;
			}

			if (TryBuildRotatedResult(rotation, out GeoObject.Shell result))
			{
				ActiveObject = result;
				validResult = true;
				return true;
			}

			ActiveObject = targetShell.Clone();
			return false;
		}

		public override void OnMouseUp(Substitutes.MouseEventArgs e, IView vw)
		{
			// When the mouse is ready to give an angle, a left release fixes the angle and
			// finishes at once, without base input handling.
			if (e.Button == Substitutes.MouseButtons.Left && IsReadyForMouseAngle() && UpdateAngleFromMouse(e, vw, true))
			{
				OnDone();
				return;
			}

			bool wasCenterFixed = centerPointFixed;
			base.OnMouseUp(e, vw);
			// A mouse-up reported by the angle input is completed here after base processing has
			// fixed that input.
			if (finishAfterAngleMouseUp && angleInput != null && angleInput.Fixed)
			{
				finishAfterAngleMouseUp = false;
				angleFixed = true;
				Refresh(false);
				OnDone();
				return;
			}
			// If this release just fixed the center, it must not also set the angle.
			if (!wasCenterFixed && centerPointFixed)
				return;
			if (e.Button == Substitutes.MouseButtons.Left && UpdateAngleFromMouse(e, vw, true))
				OnDone();
		}

		public override void OnMouseMove(Substitutes.MouseEventArgs e, IView vw)
		{
			// While an angle is awaited, moves with no button or a left drag update the preview
			// angle and bypass the base handling.
			if (IsReadyForMouseAngle() && (e.Button == 0 || e.Button == Substitutes.MouseButtons.Left))
			{
				UpdateAngleFromMouse(e, vw, false);
				return;
			}
			base.OnMouseMove(e, vw);
		}

		/// <summary>
		/// Frees each face's cached memory so that data is not reused after the shell changes.
		/// </summary>
		private static void ClearDisplayCache(GeoObject.Shell shell)
		{
			if (shell == null)
				return;
			try
			{
				foreach (GeoObject.Face face in shell.Faces)
					face?.FreeCachedMemory();
			}
			catch
			{
			}
		}

		/// <summary>
		/// A solid owner gets the shell swapped in place, with hole metadata when a hole result
		/// exists; any other owner has the old shell removed and the new one added. Returns false
		/// for a shell with no owner.
		/// </summary>
		private static bool ReplaceShell(GeoObject.Shell original, GeoObject.Shell replacement, GeoObject.Solid holeResult)
		{
			if (original == null || replacement == null)
				return false;

			replacement.CopyAttributes(original);
			GeoObject.IGeoObjectOwner owner = original.Owner;
			if (owner is GeoObject.Solid solid)
			{
				if (holeResult != null)
					solid.SetShellWithHoleMetadata(replacement, HoleEditing.SnapshotMetadata(holeResult));
				else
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

		/// <summary>
		/// Checks faces, center and angle in that order and focuses the first input still missing.
		/// A result is built if none is valid yet. Any failure keeps the action open on the angle
		/// input; success replaces the shell inside an undo frame.
		/// </summary>
		public override void OnDone()
		{
			if (selectedFaces.Count == 0)
			{
				SetFocus(faceInput, true);
				return;
			}
			EnsureCenterPointFixedFromInput();
			if (!centerPointFixed)
			{
				SetFocus(centerPointInput, true);
				return;
			}
			if (!angleFixed && angleInput != null)
				angleFixed = angleInput.Fixed;
			if (!angleFixed && angleWasSet)
				angleFixed = true;
			if (!angleFixed)
			{
				SetFocus(angleInput, true);
				return;
			}

			if (!validResult)
				Refresh(true);

			// A zero angle lands here too, because Refresh then leaves a clone as ActiveObject but
			// no valid result.
			if (!(ActiveObject is GeoObject.Shell result) || !validResult)
			{
				SetFocus(angleInput, true);
				return;
			}

			bool applied = false;
			if (validResult && result != null)
			{
				using (Frame.Project.Undo.UndoFrame)
				{
					ClearDisplayCache(targetShell);
					if (ReplaceShell(targetShell, result, holeFeatureResult))
					{
						ClearDisplayCache(result);
						Frame?.ActiveView?.InvalidateAll();
						applied = true;
					}
				}
			}
			if (!applied)
			{
				SetFocus(angleInput, true);
				return;
			}

			// The preview and highlights are removed before base.OnDone so they do not stay on
			// screen.
			ActiveObject = null;
			ShowActiveObject = false;
			ClearPreviewFeature();
			ClearExtraHighlights();

			base.OnDone();
		}

		public override bool AutoRepeat()
		{
			// The action is not restarted after it finishes.
			return false;
		}

		public override void OnRemoveAction()
		{
			// Removes the preview and highlights this action added, also when it is cancelled.
			ClearPreviewFeature();
			ClearExtraHighlights();
			base.OnRemoveAction();
		}
	}
}
