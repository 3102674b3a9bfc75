/*
 * Places construction lines that run across the visible view, in one of ten modes picked when the
 * action is created. OnSetAction builds the inputs for that mode, and their callbacks store
 * points, angles, reference curves or tangent candidates in fields, keeping a preview line in
 * FeedBack up to date. OnDone, OnEnter and OnCommand turn the current state into Line objects on a
 * named draft layer with set color, width and pattern, add them in one undo step, then reset the
 * inputs so the user can place another line. Flags set by mouse-up or keyboard entry decide
 * whether OnDone adds a line or ends the action. Static helpers remove every object on the draft
 * layer across models, and switch or force the layer's visibility across views and layouts.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using RalveLin.Attribute;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using static RalveLin.Settings;

namespace RalveLin.Actions
{
	/// <summary>
	/// Most fields are per-mode state written by input callbacks and read by the feedback and
	/// commit methods. A mode only uses the inputs that OnSetAction created for it, so input fields
	/// of other modes stay null.
	/// </summary>
	internal class ConstrDraftLine : ConstructAction
	{
		/// <summary>
		/// Set once in the constructor. It decides which inputs OnSetAction creates and which
		/// branch of UpdateFeedback, OnDone and OnCommand runs. Horizontal, Vertical, Cross, Angle
		/// and RelativeAngle form the continuous point placement group.
		/// </summary>
		internal enum DraftLineMode
		{
			Horizontal,
			Vertical,
			Cross,
			TwoPointAngle,
			Angle,
			RelativeAngle,
			PointTangent,
			TwoTangents,
			FixedReferenceParallel,
			MovingReferenceParallel
		}

		/// <summary>
		/// One possible tangent line from the tangent solvers. Score is a distance in the
		/// projection plane from the pick point or points, so a lower score means a line touching
		/// the curves nearer to where the user pointed. Curve2 stays null in point-tangent mode.
		/// </summary>
		private struct TangentDraftCandidate
		{
			internal ICurve Curve1;
			internal ICurve Curve2;
			internal GeoPoint PointOnLine;
			internal GeoVector Direction;
			internal double Score;
		}

		/// <summary>
		/// These names are looked up or created in the project's layer, color, width and pattern
		/// lists. DraftLayerName also identifies draft lines for deletion and for the visibility
		/// toggle, so lines made under a different name are not found by those helpers.
		/// </summary>
		private const string DraftLayerName = "下書き線";
		private const string DraftColorName = "下書き線";
		private const string DraftLineWidthName = "下書き線";
		private const string DraftLinePatternName = "下書き線 二点鎖線";
		/// <summary>
		/// Written to the draft layer's DisplayOrder each time attributes are applied to a
		/// committed line.
		/// </summary>
		private const int DraftLayerDisplayOrder = -10000;
		private readonly DraftLineMode mode;
		private GeoPointInput pointInput;
		private GeoPointInput firstPointInput;
		private GeoPointInput secondPointInput;
		private AngleInput angleInput;
		private CurveInput relativeObjectInput;
		private CurveInput fixedParallelReferenceInput;
		private LengthInput fixedParallelDistanceInput;
		private CurveInput tangentObjectInput;
		private CurveInput tangentObject2Input;
		private Line horizontalFeedback;
		private Line verticalFeedback;
		private Line angleFeedback;
		/// <summary>
		/// Every stored point is first flattened onto the active drawing plane; the matching has
		/// flags record whether a value has been set.
		/// </summary>
		private GeoPoint draftPoint;
		private GeoPoint firstPoint;
		private GeoPoint secondPoint;
		private bool hasDraftPoint;
		private bool hasFirstPoint;
		private bool hasSecondPoint;
		/// <summary>
		/// Set only on mouse-up by the click handlers and cleared when OnDone uses it. Without it,
		/// OnDone ends the action instead of adding a line.
		/// </summary>
		private bool addPointFromMouseClick;
		/// <summary>
		/// True when the last point came from keyboard input. OnEnter and OnDone then add a line
		/// even though no mouse click happened.
		/// </summary>
		private bool draftPointEnteredFromCoordinateInput;
		private bool addTwoPointFromMouseClick;
		/// <summary>
		/// Absolute angle in Angle mode, and the offset from the reference direction in
		/// RelativeAngle mode.
		/// </summary>
		private Angle draftAngle = Angle.A0;
		private ICurve relativeCurve;
		private GeoVector relativeBaseDirection = GeoVector.XAxis;
		private bool hasRelativeBaseDirection;
		/// <summary>
		/// One-shot request: focus the angle editor when the current input next becomes the
		/// relative angle input. It is consumed in OnCurrentInputChanged.
		/// </summary>
		private bool focusAngleEditorAfterReferenceSelection;
		private bool focusFixedParallelDistanceEditor;
		/// <summary>
		/// Captured in OnSetAction and used for posting focus requests when no context is current
		/// at the time of the call.
		/// </summary>
		private System.Threading.SynchronizationContext uiSynchronizationContext;
		private ICurve fixedParallelCurve;
		private GeoPoint fixedParallelReferencePoint;
		private GeoVector fixedParallelDirection = GeoVector.XAxis;
		/// <summary>
		/// Signed offset from the reference line. The side that counts as positive comes from
		/// TryGetFixedParallelPositiveNormal.
		/// </summary>
		private double fixedParallelDistance;
		private bool hasFixedParallelReference;
		/// <summary>
		/// Marks a distance that should become a line on the next OnDone. It is set only while a
		/// reference exists.
		/// </summary>
		private bool addFixedParallelFromDistanceInput;
		/// <summary>
		/// Hover candidates for the tangent inputs. They are reset to an empty array, never null,
		/// so the solvers and handlers check Length without a null test.
		/// </summary>
		private ICurve[] tangentCurves = Array.Empty<ICurve>();
		private ICurve[] tangent2Curves = Array.Empty<ICurve>();
		private GeoPoint tangentPickPoint;
		private GeoPoint tangent2PickPoint;
		private GeoPoint tangentDraftPoint;
		private GeoVector tangentDraftDirection = GeoVector.XAxis;
		private bool hasTangentDraftSolution;
		private bool addTangentDraftFromMouseClick;
		private int selectedTangentCurveIndex;
		private int selectedTangentCurve2Index;
		/// <summary>
		/// User-chosen solution counter from OnSolution. It may go negative or beyond the count;
		/// ApplyTangentCandidates wraps it.
		/// </summary>
		private int tangentSolutionIndex;

		public ConstrDraftLine(DraftLineMode mode)
		{
			this.mode = mode;
		}

		/// <summary>
		/// SetInput must happen before base.OnSetAction. The array order is the order the user is
		/// asked: Angle asks for the angle before the point, and RelativeAngle asks for the
		/// reference curve, then the angle, then the point.
		/// </summary>
		public override void OnSetAction()
		{
			TitleId = GetTitleId();
			ActiveObject = null;
			ShowActiveObject = false;
			uiSynchronizationContext = System.Threading.SynchronizationContext.Current;
			CurrentInputChanged += OnCurrentInputChanged;

			if (mode == DraftLineMode.TwoPointAngle)
			{
				firstPointInput = new GeoPointInput("DraftLine.StartPoint");
				// The first point of TwoPointAngle acts as base point for the second; the same
				// flag is set on every point input below.
				firstPointInput.DefinesBasePoint = true;
				firstPointInput.SetGeoPointEvent += OnSetFirstPoint;
				secondPointInput = new GeoPointInput("DraftLine.SecondPoint");
				// The Ex handler only records whether the second point was typed, and accepts the
				// point by returning true.
				secondPointInput.SetGeoPointExEvent += OnSetDraftPointEx;
				secondPointInput.SetGeoPointEvent += OnSetSecondPoint;
				secondPointInput.MouseClickEvent += OnMouseClickSecondPoint;
				SetInput(new object[] { firstPointInput, secondPointInput });
			}
			else if (mode == DraftLineMode.PointTangent)
			{
				pointInput = new GeoPointInput("DraftLine.TangentStartPoint");
				pointInput.DefinesBasePoint = true;
				pointInput.SetGeoPointEvent += OnSetDraftPoint;
				pointInput.MouseClickEvent += OnMouseClickDraftPoint;
				tangentObjectInput = new CurveInput("DraftLine.TangentObject");
				tangentObjectInput.ReadOnlyReference = true;
				tangentObjectInput.Decomposed = true;
				tangentObjectInput.MouseOverCurvesEvent += OnMouseOverPointTangentObject;
				tangentObjectInput.CurveSelectionChangedEvent += OnPointTangentSelectionChanged;
				SetInput(new object[] { pointInput, tangentObjectInput });
			}
			else if (mode == DraftLineMode.TwoTangents)
			{
				tangentObjectInput = new CurveInput("DraftLine.TangentObject");
				tangentObjectInput.ReadOnlyReference = true;
				tangentObjectInput.Decomposed = true;
				tangentObjectInput.MouseOverCurvesEvent += OnMouseOverFirstTangentObject;
				tangentObjectInput.CurveSelectionChangedEvent += OnFirstTangentSelectionChanged;
				tangentObject2Input = new CurveInput("DraftLine.TangentObject2");
				tangentObject2Input.ReadOnlyReference = true;
				tangentObject2Input.Decomposed = true;
				tangentObject2Input.MouseOverCurvesEvent += OnMouseOverSecondTangentObject;
				tangentObject2Input.CurveSelectionChangedEvent += OnSecondTangentSelectionChanged;
				SetInput(new object[] { tangentObjectInput, tangentObject2Input });
			}
			else if (IsParallelReferenceMode)
			{
				fixedParallelReferenceInput = new CurveInput("DraftLine.FixedParallelReference");
				fixedParallelReferenceInput.ReadOnlyReference = true;
				fixedParallelReferenceInput.Decomposed = true;
				fixedParallelReferenceInput.MouseOverCurvesEvent += OnMouseOverFixedParallelReference;
				fixedParallelReferenceInput.CurveSelectionChangedEvent += OnFixedParallelReferenceSelectionChanged;
				// The distance input starts from the stored distance, which is zero until a
				// distance is set.
				fixedParallelDistanceInput = new LengthInput("DraftLine.FixedParallelDistance", fixedParallelDistance);
				fixedParallelDistanceInput.SetLengthEvent += OnSetFixedParallelDistance;
				fixedParallelDistanceInput.GetLengthEvent += OnGetFixedParallelDistance;
				SetInput(new object[] { fixedParallelReferenceInput, fixedParallelDistanceInput });
			}
			else
			{
				pointInput = new GeoPointInput("DraftLine.Point");
				pointInput.DefinesBasePoint = true;
				pointInput.SetGeoPointExEvent += OnSetDraftPointEx;
				pointInput.SetGeoPointEvent += OnSetDraftPoint;
				pointInput.MouseClickEvent += OnMouseClickDraftPoint;

				if (mode == DraftLineMode.Angle)
				{
					angleInput = new AngleInput("DraftLine.Angle", draftAngle);
					angleInput.SetAngleEvent += OnSetAngle;
					angleInput.GetAngleEvent += OnGetAngle;
					angleInput.CalculateAngleEvent += OnCalculateAngleFromMouse;
					SetInput(new object[] { angleInput, pointInput });
				}
				else if (mode == DraftLineMode.RelativeAngle)
				{
					relativeObjectInput = new CurveInput("DraftLine.RelativeObject");
					relativeObjectInput.ReadOnlyReference = true;
					relativeObjectInput.Decomposed = true;
					relativeObjectInput.MouseOverCurvesEvent += OnMouseOverRelativeObject;
					relativeObjectInput.CurveSelectionChangedEvent += OnRelativeObjectSelectionChanged;
					angleInput = new AngleInput("DraftLine.RelativeAngle", draftAngle);
					angleInput.SetAngleEvent += OnSetAngle;
					angleInput.GetAngleEvent += OnGetAngle;
					angleInput.CalculateAngleEvent += OnCalculateRelativeAngleFromMouse;
					SetInput(new object[] { relativeObjectInput, angleInput, pointInput });
				}
				else
				{
					SetInput(new object[] { pointInput });
				}
			}

			ShowAttributes = true;
			base.OnSetAction();
		}

		/// <summary>
		/// The same id also serves as GetID. RelativeAngle is the only mode reached through
		/// default.
		/// </summary>
		private string GetTitleId()
		{
			switch (mode)
			{
				case DraftLineMode.Horizontal:
					return "Constr.DraftLine.Horizontal";
				case DraftLineMode.Vertical:
					return "Constr.DraftLine.Vertical";
				case DraftLineMode.Cross:
					return "Constr.DraftLine.Cross";
				case DraftLineMode.TwoPointAngle:
					return "Constr.DraftLine.TwoPointAngle";
				case DraftLineMode.Angle:
					return "Constr.DraftLine.Angle";
				case DraftLineMode.PointTangent:
					return "Constr.DraftLine.PointTangent";
				case DraftLineMode.TwoTangents:
					return "Constr.DraftLine.TwoTangents";
				case DraftLineMode.FixedReferenceParallel:
					return "Constr.DraftLine.FixedReferenceParallel";
				case DraftLineMode.MovingReferenceParallel:
					return "Constr.DraftLine.MovingReferenceParallel";
				default:
					return "Constr.DraftLine.RelativeAngle";
			}
		}

		/// <summary>
		/// Storing a point only updates the preview. It does not set a commit flag, so hovering or
		/// typing alone does not add a line in OnDone.
		/// </summary>
		private void OnSetDraftPoint(GeoPoint point)
		{
			draftPoint = ProjectToDrawingPlane(point);
			hasDraftPoint = true;
			UpdateFeedback();
		}

		private bool OnSetDraftPointEx(GeoPoint point, SnapPointFinder.DidSnapModes didSnap)
		{
			draftPointEnteredFromCoordinateInput = didSnap == SnapPointFinder.DidSnapModes.KeyboardInput;
			return true;
		}

		/// <summary>
		/// Only the release of the button counts. The point is projected and flagged for OnDone to
		/// add a line; the preview is left to OnSetDraftPoint.
		/// </summary>
		private void OnMouseClickDraftPoint(bool up, GeoPoint point, IView view)
		{
			if (!up)
			{
				return;
			}

			draftPoint = ProjectToDrawingPlane(point);
			hasDraftPoint = true;
			addPointFromMouseClick = true;
		}

		private void OnSetFirstPoint(GeoPoint point)
		{
			firstPoint = ProjectToDrawingPlane(point);
			hasFirstPoint = true;
			UpdateFeedback();
		}

		private void OnSetSecondPoint(GeoPoint point)
		{
			secondPoint = ProjectToDrawingPlane(point);
			hasSecondPoint = true;
			UpdateFeedback();
		}

		/// <summary>
		/// Same pattern as the draft point click: projection, then a flag that OnDone uses to add
		/// the two-point line.
		/// </summary>
		private void OnMouseClickSecondPoint(bool up, GeoPoint point, IView view)
		{
			if (!up)
			{
				return;
			}

			secondPoint = ProjectToDrawingPlane(point);
			hasSecondPoint = true;
			addTwoPointFromMouseClick = true;
		}

		/// <summary>
		/// Returning true accepts the angle. The preview is redrawn at once with the new direction.
		/// </summary>
		private bool OnSetAngle(Angle angle)
		{
			draftAngle = angle;
			UpdateFeedback();
			return true;
		}

		private Angle OnGetAngle()
		{
			return draftAngle;
		}

		/// <summary>
		/// Gives the absolute angle in radians from the base point to the mouse, measured in the
		/// drawing plane's axes. The base is the draft point once set, otherwise the current mouse
		/// position. Example: base (0,0) and mouse at plane (1,1) give atan2(1,1) = π/4. When mouse
		/// and base coincide, the current angle is kept.
		/// </summary>
		private double OnCalculateAngleFromMouse(GeoPoint mousePosition)
		{
			GeoPoint mouse = ProjectToDrawingPlane(mousePosition);
			GeoPoint basePoint = hasDraftPoint ? draftPoint : ProjectToDrawingPlane(CurrentMousePosition);
			GeoVector direction = mouse - basePoint;

			if (direction.IsNullVector())
			{
				return draftAngle.Radian;
			}

			return AngleOfDirectionInUcs(direction);
		}

		/// <summary>
		/// Same as the absolute version, minus the reference direction's angle, with no folding of
		/// the result. Example: reference along plane Y (π/2) and mouse at π/4 from the base gives
		/// −π/4. Before any reference is picked, the base direction is plane X, so the result
		/// equals the absolute angle.
		/// </summary>
		private double OnCalculateRelativeAngleFromMouse(GeoPoint mousePosition)
		{
			GeoPoint mouse = ProjectToDrawingPlane(mousePosition);
			GeoPoint basePoint = hasDraftPoint ? draftPoint : ProjectToDrawingPlane(CurrentMousePosition);
			GeoVector direction = mouse - basePoint;

			if (direction.IsNullVector())
			{
				return draftAngle.Radian;
			}

			return AngleOfDirectionInUcs(direction) - AngleOfDirectionInUcs(GetRelativeBaseDirection());
		}

		/// <summary>
		/// Only the first non-null curve under the cursor is used, and it is reported as accepted
		/// whether or not the button went up. On mouse-up the curve becomes the reference, its
		/// direction is taken at the point under the mouse, and the angle editor is flagged to take
		/// focus once the input moves on.
		/// </summary>
		private bool OnMouseOverRelativeObject(CurveInput sender, ICurve[] curves, bool up)
		{
			for (int i = 0; i < curves.Length; ++i)
			{
				ICurve curve = curves[i];
				if (curve == null)
				{
					continue;
				}

				if (up)
				{
					relativeCurve = curve;
					hasRelativeBaseDirection = TryGetCurveDirectionAtMouse(sender, curve, out relativeBaseDirection);
					focusAngleEditorAfterReferenceSelection = true;
					sender.SetCurves(new ICurve[] { curve }, curve);
					UpdateFeedback();
				}

				return true;
			}

			return false;
		}

		/// <summary>
		/// A selection made from the candidate list has no mouse position on the curve to rely on,
		/// so when the mouse-based direction fails the curve's mid-parameter direction is used
		/// instead.
		/// </summary>
		private void OnRelativeObjectSelectionChanged(CurveInput sender, ICurve selectedCurve)
		{
			if (selectedCurve != null)
			{
				relativeCurve = selectedCurve;
				hasRelativeBaseDirection = TryGetCurveDirectionAtMouse(sender, selectedCurve, out relativeBaseDirection);
				if (!hasRelativeBaseDirection)
				{
					hasRelativeBaseDirection = TryProjectDirectionToDrawingPlane(selectedCurve.DirectionAt(0.5), out relativeBaseDirection);
				}
				UpdateFeedback();
			}
		}

		/// <summary>
		/// As with the relative reference, the first non-null curve decides. Focus moves to the
		/// distance editor only when a point and direction could be read from the curve at the
		/// mouse.
		/// </summary>
		private bool OnMouseOverFixedParallelReference(CurveInput sender, ICurve[] curves, bool up)
		{
			for (int i = 0; i < curves.Length; ++i)
			{
				ICurve curve = curves[i];
				if (curve == null)
				{
					continue;
				}

				if (up && SetFixedParallelReference(sender, curve))
				{
					focusFixedParallelDistanceEditor = true;
					sender.SetCurves(new ICurve[] { curve }, curve);
					UpdateFixedParallelFeedback();
					PostFocusFixedParallelDistanceEditor();
				}

				return true;
			}

			return false;
		}

		private void OnFixedParallelReferenceSelectionChanged(CurveInput sender, ICurve selectedCurve)
		{
			if (selectedCurve != null)
			{
				SetFixedParallelReference(sender, selectedCurve);
				UpdateFixedParallelFeedback();
			}
		}

		/// <summary>
		/// The flag is cleared first, so a failed pick leaves no reference behind from an earlier
		/// curve. On success the reference point and direction are the curve's point and tangent
		/// nearest the mouse, both flattened onto the drawing plane.
		/// </summary>
		private bool SetFixedParallelReference(CurveInput sender, ICurve curve)
		{
			fixedParallelCurve = curve;
			hasFixedParallelReference = false;
			if (fixedParallelCurve == null)
			{
				return false;
			}

			if (!TryGetCurvePointAndDirectionAtMouse(sender, fixedParallelCurve, out fixedParallelReferencePoint, out fixedParallelDirection))
			{
				return false;
			}

			hasFixedParallelReference = true;
			return true;
		}

		/// <summary>
		/// The distance is stored even without a reference. The return value is false until a
		/// reference exists, and the commit flag follows the same condition.
		/// </summary>
		private bool OnSetFixedParallelDistance(double distance)
		{
			fixedParallelDistance = distance;
			addFixedParallelFromDistanceInput = hasFixedParallelReference;
			UpdateFixedParallelFeedback();
			return hasFixedParallelReference;
		}

		private double OnGetFixedParallelDistance()
		{
			return fixedParallelDistance;
		}

		private bool IsParallelReferenceMode
		{
			get
			{
				return mode == DraftLineMode.FixedReferenceParallel || mode == DraftLineMode.MovingReferenceParallel;
			}
		}

		/// <summary>
		/// The preview is only moved when a full line can be derived; otherwise the previous
		/// preview stays as it was.
		/// </summary>
		private void UpdateFixedParallelFeedback()
		{
			if (!IsParallelReferenceMode)
			{
				return;
			}

			GeoPoint pointOnLine;
			GeoVector direction;
			if (!TryGetFixedParallelDraftLine(out pointOnLine, out direction))
			{
				return;
			}

			EnsureAngleFeedback();
			SetLinePoints(angleFeedback, pointOnLine, direction);
		}

		/// <summary>
		/// The line keeps the reference direction and is shifted by the distance along the positive
		/// normal. Example: reference point (10,0), direction along plane X, distance 5 gives
		/// normal plane Y and point (10,5). A negative distance shifts to the other side.
		/// </summary>
		private bool TryGetFixedParallelDraftLine(out GeoPoint pointOnLine, out GeoVector direction)
		{
			pointOnLine = GeoPoint.Origin;
			direction = GeoVector.XAxis;
			if (!hasFixedParallelReference)
			{
				return false;
			}

			direction = fixedParallelDirection;
			GeoVector normal;
			if (!TryGetFixedParallelPositiveNormal(direction, out normal))
			{
				return false;
			}

			pointOnLine = fixedParallelReferencePoint + fixedParallelDistance * normal;
			return true;
		}

		/// <summary>
		/// Picks which side of the reference a positive distance goes to, judged on screen. The
		/// screen angle is folded into [0,π). Within 1° of horizontal, plane Y is used; within 1°
		/// of vertical, plane X is used. For sloped lines, the left normal of the canonical
		/// direction is used below 90° and the right normal above. In both cases the normal has an
		/// upward screen component: at 30° it points up-left, at 150° up-right.
		/// </summary>
		private bool TryGetFixedParallelPositiveNormal(GeoVector direction, out GeoVector normal)
		{
			normal = GeoVector.YAxis;
			if (direction.IsNullVector())
			{
				return false;
			}

			GeoVector projectedDirection;
			if (!TryProjectDirectionToDrawingPlane(direction, out projectedDirection))
			{
				return false;
			}

			double screenAngle;
			GeoVector canonicalDirection;
			if (!TryGetScreenAngleAndCanonicalDirection(projectedDirection, out screenAngle, out canonicalDirection))
			{
				// Without a usable view, the angle in plane coordinates is used. It is folded the
				// same way, and the direction is flipped into the upper half of the plane so that
				// left normal and angle agree.
				screenAngle = AngleOfDirectionInUcs(projectedDirection);
				while (screenAngle < 0)
				{
					screenAngle += Math.PI;
				}

				while (screenAngle >= Math.PI)
				{
					screenAngle -= Math.PI;
				}

				canonicalDirection = projectedDirection;
				double directionAngle = AngleOfDirectionInUcs(canonicalDirection);
				if (directionAngle < 0)
				{
					canonicalDirection = -canonicalDirection;
				}
			}

			Plane plane = ActiveDrawingPlane;
			// 1° tolerance on either end of the folded range, so nearly horizontal references use
			// plane Y as the normal.
			if (screenAngle < 1.0 * Math.PI / 180.0 || Math.PI - screenAngle < 1.0 * Math.PI / 180.0)
			{
				normal = plane.DirectionY;
				normal.Norm();
				return true;
			}

			if (Math.Abs(screenAngle - Math.PI / 2.0) < 1.0 * Math.PI / 180.0)
			{
				normal = plane.DirectionX;
				normal.Norm();
				return true;
			}

			// Left in the drawing plane may not appear as left on screen. The screen check below
			// chooses the sign, and the plain sign by angle is only the fallback when that check
			// fails.
			GeoVector leftNormal;
			if (!TryGetLeftNormalInDrawingPlane(canonicalDirection, out leftNormal))
			{
				return false;
			}

			bool positiveIsLeftOnScreen = screenAngle < Math.PI / 2.0;
			if (!TryGetScreenSideNormal(canonicalDirection, leftNormal, positiveIsLeftOnScreen, out normal))
			{
				normal = positiveIsLeftOnScreen ? leftNormal : -leftNormal;
			}

			if (normal.IsNullVector())
			{
				return false;
			}

			normal.Norm();
			return true;
		}

		/// <summary>
		/// Projects the reference point and one step along the direction. Device Y is negated so
		/// that up on screen is positive. The atan2 angle is folded into [0,π), and the direction
		/// is negated when it points opposite to the folded angle. Example: screen vector (−1,−1)
		/// gives −135°, folded to 45°; the dot product with (cos 45°, sin 45°) is negative, so the
		/// direction is flipped.
		/// </summary>
		private bool TryGetScreenAngleAndCanonicalDirection(GeoVector direction, out double angle, out GeoVector canonicalDirection)
		{
			angle = 0.0;
			canonicalDirection = direction;
			IView view = CurrentMouseView ?? Frame?.ActiveView;
			if (view == null)
			{
				return false;
			}

			PointF p0 = view.Projection.ProjectF(fixedParallelReferencePoint);
			PointF p1 = view.Projection.ProjectF(fixedParallelReferencePoint + direction);
			double screenDx = p1.X - p0.X;
			double screenDy = -(p1.Y - p0.Y);
			double length = Math.Sqrt(screenDx * screenDx + screenDy * screenDy);
			if (length <= 1e-9)
			{
				return false;
			}

			double rawAngle = Math.Atan2(screenDy, screenDx);
			angle = rawAngle;
			while (angle < 0.0)
			{
				angle += Math.PI;
			}

			while (angle >= Math.PI)
			{
				angle -= Math.PI;
			}

			double onScreenX = Math.Cos(angle);
			double onScreenY = Math.Sin(angle);
			if (onScreenX * screenDx + onScreenY * screenDy < 0.0)
			{
				canonicalDirection = -direction;
			}

			return true;
		}

		/// <summary>
		/// Builds the unit screen vector of the line, turns it 90° counter-clockwise, and reverses
		/// it when the wanted side is right. Each sign of the plane normal is then scored by how
		/// well its screen image points that way. On a tie the left normal wins because the
		/// comparison uses &gt;=.
		/// </summary>
		private bool TryGetScreenSideNormal(GeoVector direction, GeoVector leftNormal, bool positiveIsLeftOnScreen, out GeoVector normal)
		{
			normal = leftNormal;
			IView view = CurrentMouseView ?? Frame?.ActiveView;
			if (view == null)
			{
				return false;
			}

			PointF p0 = view.Projection.ProjectF(fixedParallelReferencePoint);
			PointF p1 = view.Projection.ProjectF(fixedParallelReferencePoint + direction);
			double screenDx = p1.X - p0.X;
			double screenDy = -(p1.Y - p0.Y);
			double length = Math.Sqrt(screenDx * screenDx + screenDy * screenDy);
			if (length <= 1e-9)
			{
				return false;
			}

			screenDx /= length;
			screenDy /= length;
			double leftOnScreenX = -screenDy;
			double leftOnScreenY = screenDx;
			if (!positiveIsLeftOnScreen)
			{
				leftOnScreenX = -leftOnScreenX;
				leftOnScreenY = -leftOnScreenY;
			}

			double leftScore = ScreenNormalScore(view, p0, leftNormal, leftOnScreenX, leftOnScreenY);
			double rightScore = ScreenNormalScore(view, p0, -leftNormal, leftOnScreenX, leftOnScreenY);
			normal = leftScore >= rightScore ? leftNormal : -leftNormal;
			return true;
		}

		/// <summary>
		/// Gives the cosine between the candidate normal's screen image and the wanted side vector,
		/// from −1 to 1. A normal that projects to nearly zero length scores negative infinity, so
		/// the other sign is chosen.
		/// </summary>
		private double ScreenNormalScore(IView view, PointF p0, GeoVector candidateNormal, double sideX, double sideY)
		{
			PointF p1 = view.Projection.ProjectF(fixedParallelReferencePoint + candidateNormal);
			double candidateScreenDx = p1.X - p0.X;
			double candidateScreenDy = -(p1.Y - p0.Y);
			double candidateLength = Math.Sqrt(candidateScreenDx * candidateScreenDx + candidateScreenDy * candidateScreenDy);
			if (candidateLength <= 1e-9)
			{
				return double.NegativeInfinity;
			}

			return (candidateScreenDx / candidateLength) * sideX + (candidateScreenDy / candidateLength) * sideY;
		}

		/// <summary>
		/// Rotates the direction a quarter turn within plane coordinates: (x,y) becomes (−y,x).
		/// Example: plane X (1,0) gives plane Y (0,1). A direction along the plane normal has no
		/// in-plane part and fails.
		/// </summary>
		private bool TryGetLeftNormalInDrawingPlane(GeoVector direction, out GeoVector normal)
		{
			normal = GeoVector.YAxis;
			if (direction.IsNullVector())
			{
				return false;
			}

			Plane plane = ActiveDrawingPlane;
			double localX = direction * plane.DirectionX;
			double localY = direction * plane.DirectionY;
			normal = -localY * plane.DirectionX + localX * plane.DirectionY;
			if (normal.IsNullVector())
			{
				return false;
			}

			normal.Norm();
			return true;
		}

		/// <summary>
		/// Keeps every curve under the cursor and the pick point, so the solver can choose among
		/// them. A solution also needs the start point. On mouse-up the commit flag follows the
		/// solution, and the input shows the curve that produced it.
		/// </summary>
		private bool OnMouseOverPointTangentObject(CurveInput sender, ICurve[] curves, bool up)
		{
			tangentPickPoint = CurrentMousePosition;
			tangentCurves = curves ?? Array.Empty<ICurve>();
			selectedTangentCurveIndex = 0;
			bool hasSolution = tangentCurves.Length > 0 && hasDraftPoint && TryUpdatePointTangentSolution();
			if (up)
			{
				addTangentDraftFromMouseClick = hasSolution;
				// The clamp keeps the index inside the array. Indexing only happens when a
				// solution exists, which implies at least one curve.
				sender.SetCurves(tangentCurves, hasSolution ? tangentCurves[Math.Max(0, Math.Min(selectedTangentCurveIndex, tangentCurves.Length - 1))] : null);
			}
			return hasSolution;
		}

		private void OnPointTangentSelectionChanged(CurveInput sender, ICurve selectedCurve)
		{
			tangentCurves = selectedCurve != null ? new ICurve[] { selectedCurve } : Array.Empty<ICurve>();
			selectedTangentCurveIndex = 0;
			if (hasDraftPoint)
			{
				TryUpdatePointTangentSolution();
			}
		}

		/// <summary>
		/// While the second curve is not yet fixed, any curve is accepted. Once it is fixed, the
		/// hover counts only if a tangent line through both curves exists.
		/// </summary>
		private bool OnMouseOverFirstTangentObject(CurveInput sender, ICurve[] curves, bool up)
		{
			tangentPickPoint = CurrentMousePosition;
			tangentCurves = curves ?? Array.Empty<ICurve>();
			selectedTangentCurveIndex = 0;
			bool hasCurve = tangentCurves.Length > 0;
			bool hasSolution = hasCurve && tangent2Curves.Length > 0 && TryUpdateTwoTangentSolution();
			if (up)
			{
				sender.SetCurves(tangentCurves, hasCurve ? tangentCurves[Math.Max(0, Math.Min(selectedTangentCurveIndex, tangentCurves.Length - 1))] : null);
			}
			return tangentObject2Input == null || !tangentObject2Input.Fixed ? hasCurve : hasSolution;
		}

		/// <summary>
		/// A list selection has no new pick point, so the solve reuses the pick point stored by the
		/// last hover.
		/// </summary>
		private void OnFirstTangentSelectionChanged(CurveInput sender, ICurve selectedCurve)
		{
			tangentCurves = selectedCurve != null ? new ICurve[] { selectedCurve } : Array.Empty<ICurve>();
			selectedTangentCurveIndex = 0;
			if (tangentObject2Input != null && tangentObject2Input.Fixed)
			{
				TryUpdateTwoTangentSolution();
			}
		}

		/// <summary>
		/// The second pick completes the two-tangent line. On mouse-up the commit flag follows
		/// whether a solution exists.
		/// </summary>
		private bool OnMouseOverSecondTangentObject(CurveInput sender, ICurve[] curves, bool up)
		{
			tangent2PickPoint = CurrentMousePosition;
			tangent2Curves = curves ?? Array.Empty<ICurve>();
			selectedTangentCurve2Index = 0;
			bool hasSolution = tangentCurves.Length > 0 && tangent2Curves.Length > 0 && TryUpdateTwoTangentSolution();
			if (up)
			{
				addTangentDraftFromMouseClick = hasSolution;
				sender.SetCurves(tangent2Curves, hasSolution ? tangent2Curves[Math.Max(0, Math.Min(selectedTangentCurve2Index, tangent2Curves.Length - 1))] : null);
			}
			return hasSolution;
		}

		private void OnSecondTangentSelectionChanged(CurveInput sender, ICurve selectedCurve)
		{
			tangent2Curves = selectedCurve != null ? new ICurve[] { selectedCurve } : Array.Empty<ICurve>();
			selectedTangentCurve2Index = 0;
			if (tangentCurves.Length > 0)
			{
				TryUpdateTwoTangentSolution();
			}
		}

		/// <summary>
		/// For each candidate curve, finds a plane shared with the start point, projects the curve
		/// into it, and asks for tangent points as seen from the start point near the pick point.
		/// Each tangent point gives a direction from the start point and a score equal to its
		/// distance to the pick. A curve that throws during this is skipped, and the remaining
		/// candidates still count.
		/// </summary>
		private bool TryUpdatePointTangentSolution()
		{
			List<TangentDraftCandidate> candidates = new List<TangentDraftCandidate>();
			for (int i = 0; i < tangentCurves.Length; ++i)
			{
				ICurve curve = tangentCurves[i];
				if (curve == null)
				{
					continue;
				}

				try
				{
					Plane plane;
					if (!Curves.GetCommonPlane(draftPoint, curve, out plane))
					{
						continue;
					}

					ICurve2D projectedCurve = curve.GetProjectedCurve(plane);
					if (projectedCurve == null)
					{
						continue;
					}

					// Paths are flattened before tangent search; the same is done for both curves
					// in the two-tangent solver.
					if (projectedCurve is Path2D path2D)
					{
						path2D.Flatten();
					}

					GeoPoint2D startDraftPoint = plane.Project(draftPoint);
					GeoPoint2D mousePoint = plane.Project(tangentPickPoint);
					// Start point and pick point are projected into the same plane as the curve,
					// so the 2D distances used as scores are measured in that plane.
					GeoPoint2D[] points = projectedCurve.TangentPoints(startDraftPoint, mousePoint);
					for (int j = 0; j < points.Length; ++j)
					{
						GeoPoint tangentPoint = plane.ToGlobal(points[j]);
						GeoVector direction = tangentPoint - draftPoint;
						if (direction.IsNullVector())
						{
							continue;
						}

						candidates.Add(new TangentDraftCandidate
						{
							Curve1 = curve,
							PointOnLine = draftPoint,
							Direction = direction,
							Score = Geometry.Dist(points[j], mousePoint)
						});
					}
				}
				catch
				{
				}
			}

			return ApplyTangentCandidates(candidates);
		}

		/// <summary>
		/// Tries every pair of first and second curves. TangentLines returns a flat array of point
		/// pairs: element k touches the first curve and k+1 the second. The score adds each touch
		/// point's distance to its own pick point. Pairs with no shared plane, or that throw, are
		/// skipped.
		/// </summary>
		private bool TryUpdateTwoTangentSolution()
		{
			List<TangentDraftCandidate> candidates = new List<TangentDraftCandidate>();
			for (int i = 0; i < tangentCurves.Length; ++i)
			{
				ICurve curve1 = tangentCurves[i];
				if (curve1 == null)
				{
					continue;
				}

				for (int j = 0; j < tangent2Curves.Length; ++j)
				{
					ICurve curve2 = tangent2Curves[j];
					if (curve2 == null)
					{
						continue;
					}

					try
					{
						Plane plane;
						if (!Curves.GetCommonPlane(curve1, curve2, out plane))
						{
							continue;
						}

						ICurve2D projectedCurve1 = curve1.GetProjectedCurve(plane);
						ICurve2D projectedCurve2 = curve2.GetProjectedCurve(plane);
						if (projectedCurve1 == null || projectedCurve2 == null)
						{
							continue;
						}

						if (projectedCurve1 is Path2D path1)
						{
							path1.Flatten();
						}

						if (projectedCurve2 is Path2D path2)
						{
							path2.Flatten();
						}

						GeoPoint2D point1 = plane.Project(tangentPickPoint);
						GeoPoint2D point2 = plane.Project(tangent2PickPoint);
						GeoPoint2D[] tangentLines = Curves2D.TangentLines(projectedCurve1, projectedCurve2, point1, point2);
						// Stepping by two with k+1 < Length reads only complete pairs.
						for (int k = 0; k + 1 < tangentLines.Length; k += 2)
						{
							GeoPoint point = plane.ToGlobal(tangentLines[k]);
							GeoPoint tangent2Point = plane.ToGlobal(tangentLines[k + 1]);
							GeoVector direction = tangent2Point - point;
							if (direction.IsNullVector())
							{
								continue;
							}

							candidates.Add(new TangentDraftCandidate
							{
								Curve1 = curve1,
								Curve2 = curve2,
								PointOnLine = point,
								Direction = direction,
								Score = Geometry.Dist(tangentLines[k], point1) + Geometry.Dist(tangentLines[k + 1], point2)
							});
						}
					}
					catch
					{
					}
				}
			}

			return ApplyTangentCandidates(candidates);
		}

		/// <summary>
		/// Sorts the candidates by ascending score, takes the one selected by the wrapped counter,
		/// and normalizes its direction. It records which hover curves produced it and publishes
		/// the solution count so the user can cycle. The preview is then moved onto the line. An
		/// empty list clears the solution and reports failure.
		/// </summary>
		private bool ApplyTangentCandidates(List<TangentDraftCandidate> candidates)
		{
			if (candidates.Count == 0)
			{
				ClearTangentDraftSolution();
				return false;
			}

			candidates.Sort(delegate(TangentDraftCandidate left, TangentDraftCandidate right)
			{
				return left.Score.CompareTo(right.Score);
			});
			// A wrapping modulo keeps a counter that has been stepped below zero or past the
			// count inside the list. Example: with 3 candidates, index -1 selects 2, index -4
			// selects 2 and index 5 selects 2. Solution 0 is always the lowest score, which is the tangent
			// closest to the pick point(s).
			int solutionIndex = ((tangentSolutionIndex % candidates.Count) + candidates.Count) % candidates.Count;
			TangentDraftCandidate selected = candidates[solutionIndex];
			tangentDraftPoint = selected.PointOnLine;
			tangentDraftDirection = selected.Direction;
			if (tangentDraftDirection.IsNullVector())
			{
				ClearTangentDraftSolution();
				return false;
			}

			tangentDraftDirection.Norm();
			// FindCurveIndex gives 0 when nothing matches, including the null Curve2 of
			// point-tangent candidates.
			selectedTangentCurveIndex = FindCurveIndex(tangentCurves, selected.Curve1);
			selectedTangentCurve2Index = FindCurveIndex(tangent2Curves, selected.Curve2);
			hasTangentDraftSolution = true;
			MultiSolutionCount = candidates.Count;
			EnsureAngleFeedback();
			SetLinePoints(angleFeedback, tangentDraftPoint, tangentDraftDirection);
			return true;
		}

		/// <summary>
		/// The preview is collapsed to a zero-length line at the mouse rather than removed from
		/// FeedBack, so EnsureAngleFeedback can reuse it.
		/// </summary>
		private void ClearTangentDraftSolution()
		{
			hasTangentDraftSolution = false;
			MultiSolutionCount = 0;
			if (angleFeedback != null)
			{
				GeoPoint mouse = ProjectToDrawingPlane(CurrentMousePosition);
				angleFeedback.SetTwoPoints(mouse, mouse);
			}
		}

		/// <summary>
		/// Matches by reference, not by value. A miss or null input gives 0, which callers clamp
		/// before indexing.
		/// </summary>
		private static int FindCurveIndex(ICurve[] curves, ICurve curve)
		{
			if (curves == null || curve == null)
			{
				return 0;
			}

			for (int i = 0; i < curves.Length; ++i)
			{
				if (object.ReferenceEquals(curves[i], curve))
				{
					return i;
				}
			}

			return 0;
		}

		/// <summary>
		/// Runs the one-shot focus requests. Each fires only when its flag is set and the current
		/// input is the matching angle or distance input, and the flag is cleared before posting.
		/// </summary>
		private void OnCurrentInputChanged(object sender, EventArgs e)
		{
			if (mode == DraftLineMode.RelativeAngle)
			{
				if (!focusAngleEditorAfterReferenceSelection || !string.Equals(CurrentInputResourceId, "DraftLine.RelativeAngle", StringComparison.Ordinal))
				{
					return;
				}

				focusAngleEditorAfterReferenceSelection = false;
				PostFocusRelativeAngleEditor();
			}
			else if (IsParallelReferenceMode)
			{
				if (!focusFixedParallelDistanceEditor || !string.Equals(CurrentInputResourceId, "DraftLine.FixedParallelDistance", StringComparison.Ordinal))
				{
					return;
				}

				focusFixedParallelDistanceEditor = false;
				PostFocusFixedParallelDistanceEditor();
			}
		}

		/// <summary>
		/// Posting twice lets the focus run only after two passes through the context's queue. With
		/// no context available, focus is moved at once.
		/// </summary>
		private void PostFocusRelativeAngleEditor()
		{
			System.Threading.SynchronizationContext context = System.Threading.SynchronizationContext.Current ?? uiSynchronizationContext;
			if (context != null)
			{
				context.Post(delegate
				{
					context.Post(delegate
					{
						FocusRelativeAngleEditor();
					}, null);
				}, null);
			}
			else
			{
				FocusRelativeAngleEditor();
			}
		}

		/// <summary>
		/// Checked again when the posted call runs, because the current input may have changed in
		/// between.
		/// </summary>
		private void FocusRelativeAngleEditor()
		{
			if (mode != DraftLineMode.RelativeAngle || !string.Equals(CurrentInputResourceId, "DraftLine.RelativeAngle", StringComparison.Ordinal))
			{
				return;
			}

			FocusCurrentInputEditor();
		}

		/// <summary>
		/// The distance editor is focused after one post, with retries handled by
		/// FocusFixedParallelDistanceEditor.
		/// </summary>
		private void PostFocusFixedParallelDistanceEditor()
		{
			System.Threading.SynchronizationContext context = System.Threading.SynchronizationContext.Current ?? uiSynchronizationContext;
			if (context != null)
			{
				context.Post(delegate
				{
					FocusFixedParallelDistanceEditor(0);
				}, null);
			}
			else
			{
				FocusFixedParallelDistanceEditor(0);
			}
		}

		/// <summary>
		/// If the distance input is not current, it asks for it to become current, but only when a
		/// reference exists, and then tries again. If it is current but the editor does not take
		/// focus, it also tries again.
		/// </summary>
		private void FocusFixedParallelDistanceEditor(int retry)
		{
			if (!IsParallelReferenceMode)
			{
				return;
			}

			if (!string.Equals(CurrentInputResourceId, "DraftLine.FixedParallelDistance", StringComparison.Ordinal))
			{
				if (fixedParallelDistanceInput != null && hasFixedParallelReference)
				{
					SetFocus(fixedParallelDistanceInput, true);
				}
				RetryFocusFixedParallelDistanceEditor(retry);
				return;
			}

			if (!FocusCurrentInputEditor())
			{
				RetryFocusFixedParallelDistanceEditor(retry);
			}
		}

		/// <summary>
		/// Stops at retry 5. Starting from 0, at most six attempts are made in all. With no
		/// synchronization context, no retry is scheduled.
		/// </summary>
		private void RetryFocusFixedParallelDistanceEditor(int retry)
		{
			if (retry >= 5)
			{
				return;
			}

			System.Threading.SynchronizationContext context = System.Threading.SynchronizationContext.Current ?? uiSynchronizationContext;
			if (context != null)
			{
				context.Post(delegate
				{
					FocusFixedParallelDistanceEditor(retry + 1);
				}, null);
			}
		}

		/// <summary>
		/// Projects to plane coordinates and back, which removes the component along the plane
		/// normal. Example: point (3,4,7) on the XY plane at z=0 gives (3,4,0).
		/// </summary>
		private GeoPoint ProjectToDrawingPlane(GeoPoint point)
		{
			Plane plane = ActiveDrawingPlane;
			return plane.ToGlobal(plane.Project(point));
		}

		/// <summary>
		/// TwoPointAngle previews from the first point and needs both points. All other modes need
		/// the draft point. Cross updates both the horizontal and the vertical preview. Preview
		/// lines are created on first use and added to FeedBack only once.
		/// </summary>
		private void UpdateFeedback()
		{
			if (mode == DraftLineMode.TwoPointAngle)
			{
				GeoVector direction;
				if (hasFirstPoint && hasSecondPoint && TryGetTwoPointDirection(out direction))
				{
					EnsureAngleFeedback();
					SetLinePoints(angleFeedback, firstPoint, direction);
				}
				return;
			}

			if (!hasDraftPoint)
			{
				return;
			}

			if (mode == DraftLineMode.Horizontal || mode == DraftLineMode.Cross)
			{
				if (horizontalFeedback == null)
				{
					horizontalFeedback = CreateFeedbackLine();
					FeedBack.Add(horizontalFeedback);
				}

				SetLinePoints(horizontalFeedback, draftPoint, ActiveDrawingPlane.DirectionX);
			}

			if (mode == DraftLineMode.Vertical || mode == DraftLineMode.Cross)
			{
				if (verticalFeedback == null)
				{
					verticalFeedback = CreateFeedbackLine();
					FeedBack.Add(verticalFeedback);
				}

				SetLinePoints(verticalFeedback, draftPoint, ActiveDrawingPlane.DirectionY);
			}

			if (mode == DraftLineMode.Angle || mode == DraftLineMode.RelativeAngle)
			{
				GeoVector direction;
				if (TryGetCurrentAngleDirection(out direction))
				{
					EnsureAngleFeedback();
					SetLinePoints(angleFeedback, draftPoint, direction);
				}
			}
		}

		private void EnsureAngleFeedback()
		{
			if (angleFeedback != null)
			{
				return;
			}

			angleFeedback = CreateFeedbackLine();
			FeedBack.Add(angleFeedback);
		}

		/// <summary>
		/// Preview lines get only an unnamed color definition. Layer, width and pattern come from
		/// the project lists only when a line is committed.
		/// </summary>
		private Line CreateFeedbackLine()
		{
			Line line = Line.Construct();
			line.ColorDef = new ColorDef(null, GetDraftColor());
			return line;
		}

		/// <summary>
		/// A null direction falls back to plane X. The view-fitted length is tried first; the
		/// world-size estimate is only the fallback.
		/// </summary>
		private void SetLinePoints(Line line, GeoPoint center, GeoVector direction)
		{
			GeoVector unit = direction;
			if (unit.IsNullVector())
			{
				unit = GeoVector.XAxis;
			}

			unit.Norm();
			if (TrySetLinePointsFromView(line, center, unit))
			{
				return;
			}

			double halfLength = GetHalfLength(center, unit);
			line.SetTwoPoints(center - halfLength * unit, center + halfLength * unit);
		}

		/// <summary>
		/// The screen length of one world step along the direction gives pixels per world unit. The
		/// screen line through the point is clipped to the display rectangle, giving the visible
		/// span in pixels, which is scaled by the length factor around its middle and divided back
		/// into world units. Example: span −300 to 500 px, factor 1.2: center 100, half 480, so
		/// −380 to 580 px; at 2 px per unit that is −190 to 290 units along the direction.
		/// </summary>
		private bool TrySetLinePointsFromView(Line line, GeoPoint pointOnLine, GeoVector direction)
		{
			IView view = CurrentMouseView ?? Frame?.ActiveView;
			if (view == null)
			{
				return false;
			}

			Rectangle rect = view.DisplayRectangle;
			if (rect.Width <= 1 || rect.Height <= 1)
			{
				return false;
			}

			PointF p0 = view.Projection.ProjectF(pointOnLine);
			PointF p1 = view.Projection.ProjectF(pointOnLine + direction);
			double dx = p1.X - p0.X;
			double dy = p1.Y - p0.Y;
			double length = Math.Sqrt(dx * dx + dy * dy);
			if (length <= 1e-9)
			{
				return false;
			}

			double screenUnitX = dx / length;
			double screenUnitY = dy / length;
			double tmin;
			double tmax;
			if (!TryGetScreenLineRange(p0, screenUnitX, screenUnitY, rect, out tmin, out tmax))
			{
				return false;
			}

			double visibleLength = tmax - tmin;
			// A visible span of one pixel or less means the line barely touches the view, so the
			// world-size fallback is used.
			if (visibleLength <= 1.0)
			{
				return false;
			}

			double factor = GetLengthFactor();
			double center = (tmin + tmax) / 2.0;
			double halfDrawLength = visibleLength * factor / 2.0;
			double start = center - halfDrawLength;
			double end = center + halfDrawLength;
			line.SetTwoPoints(
				pointOnLine + (start / length) * direction,
				pointOnLine + (end / length) * direction);
			return true;
		}

		/// <summary>
		/// Intersects the X slab and then the Y slab of the rectangle. t is measured in pixels
		/// along the unit screen direction, and the result is the span that lies inside both slabs.
		/// </summary>
		private static bool TryGetScreenLineRange(PointF point, double dirX, double dirY, Rectangle rect, out double tmin, out double tmax)
		{
			tmin = Double.NegativeInfinity;
			tmax = Double.PositiveInfinity;
			if (!ClipScreenLine(point.X, dirX, rect.Left, rect.Right, ref tmin, ref tmax))
			{
				return false;
			}

			if (!ClipScreenLine(point.Y, dirY, rect.Top, rect.Bottom, ref tmin, ref tmax))
			{
				return false;
			}

			return tmax > tmin;
		}

		/// <summary>
		/// A direction parallel to the slab keeps the range only if the point lies between the
		/// bounds. Otherwise the entry and exit parameters narrow the range. Example: x=100, dir
		/// 0.5, bounds 0 and 800 give −200 and 1400.
		/// </summary>
		private static bool ClipScreenLine(double point, double direction, double min, double max, ref double tmin, ref double tmax)
		{
			if (Math.Abs(direction) < 1e-9)
			{
				return point >= min && point <= max;
			}

			double a = (min - point) / direction;
			double b = (max - point) / direction;
			if (a > b)
			{
				double tmp = a;
				a = b;
				b = tmp;
			}

			if (a > tmin)
			{
				tmin = a;
			}

			if (b < tmax)
			{
				tmax = b;
			}

			return tmax >= tmin;
		}

		/// <summary>
		/// Fails when the two points coincide once flattened onto the drawing plane; no preview or
		/// line is made then.
		/// </summary>
		private bool TryGetTwoPointDirection(out GeoVector direction)
		{
			direction = secondPoint - firstPoint;
			return TryProjectDirectionToDrawingPlane(direction, out direction);
		}

		/// <summary>
		/// In relative mode the angle is added to the reference direction's angle. Example:
		/// reference at 30° and angle 45° give a line at 75° in plane coordinates.
		/// </summary>
		private bool TryGetCurrentAngleDirection(out GeoVector direction)
		{
			if (mode == DraftLineMode.RelativeAngle)
			{
				double baseAngle = AngleOfDirectionInUcs(GetRelativeBaseDirection());
				direction = DirectionFromUcsAngle(baseAngle + draftAngle.Radian);
				return !direction.IsNullVector();
			}

			direction = DirectionFromUcsAngle(draftAngle.Radian);
			return !direction.IsNullVector();
		}

		/// <summary>
		/// The first direction found is cached. With no reference curve, plane X is returned
		/// without caching, so before a pick the relative angle behaves like an absolute one.
		/// </summary>
		private GeoVector GetRelativeBaseDirection()
		{
			if (hasRelativeBaseDirection)
			{
				return relativeBaseDirection;
			}

			GeoVector direction;
			if (relativeCurve != null && TryProjectDirectionToDrawingPlane(relativeCurve.DirectionAt(0.5), out direction))
			{
				relativeBaseDirection = direction;
				hasRelativeBaseDirection = true;
				return relativeBaseDirection;
			}

			return ActiveDrawingPlane.DirectionX;
		}

		/// <summary>
		/// Builds cos·X + sin·Y from the plane axes and normalizes it. A null result falls back to
		/// plane X.
		/// </summary>
		private GeoVector DirectionFromUcsAngle(double radians)
		{
			Plane plane = ActiveDrawingPlane;
			GeoVector direction = Math.Cos(radians) * plane.DirectionX + Math.Sin(radians) * plane.DirectionY;
			if (direction.IsNullVector())
			{
				return plane.DirectionX;
			}

			direction.Norm();
			return direction;
		}

		/// <summary>
		/// Result is in (−π, π], measured from plane X towards plane Y.
		/// </summary>
		private double AngleOfDirectionInUcs(GeoVector direction)
		{
			Plane plane = ActiveDrawingPlane;
			double localX = direction * plane.DirectionX;
			double localY = direction * plane.DirectionY;
			return Math.Atan2(localY, localX);
		}

		/// <summary>
		/// Removes the component along the plane normal, then normalizes. A source parallel to the
		/// normal gives a null vector and fails.
		/// </summary>
		private bool TryProjectDirectionToDrawingPlane(GeoVector source, out GeoVector projected)
		{
			Plane plane = ActiveDrawingPlane;
			projected = source * plane.DirectionX * plane.DirectionX + source * plane.DirectionY * plane.DirectionY;
			if (projected.IsNullVector())
			{
				return false;
			}

			projected.Norm();
			return true;
		}

		/// <summary>
		/// The screen mouse point is turned into a world point and then into a curve parameter
		/// within the drawing plane. NaN or infinite parameters become 0.5, and the parameter is
		/// clamped to [0,1], so a pick beyond an end uses the end's tangent. If anything throws,
		/// the midpoint is tried, then plane-X-free failure with false.
		/// </summary>
		private bool TryGetCurveDirectionAtMouse(CurveInput sender, ICurve curve, out GeoVector direction)
		{
			direction = GeoVector.XAxis;
			try
			{
				IView view = CurrentMouseView ?? Frame?.ActiveView;
				double pos = 0.5;
				if (view != null)
				{
					GeoPoint mousePoint;
					view.AdjustPoint(CurrentMousePoint, out mousePoint, IgnoreForSnap);
					pos = curve.PositionOf(mousePoint, ActiveDrawingPlane);
				}

				if (double.IsNaN(pos) || double.IsInfinity(pos))
				{
					pos = 0.5;
				}

				pos = Math.Max(0.0, Math.Min(1.0, pos));
				return TryProjectDirectionToDrawingPlane(curve.DirectionAt(pos), out direction);
			}
			catch
			{
				try
				{
					return TryProjectDirectionToDrawingPlane(curve.DirectionAt(0.5), out direction);
				}
				catch
				{
					direction = GeoVector.XAxis;
					return false;
				}
			}
		}

		/// <summary>
		/// Same parameter search as TryGetCurveDirectionAtMouse, but the point on the curve is
		/// returned as well. Every fallback still gives a point, ending with the flattened mouse
		/// position.
		/// </summary>
		private bool TryGetCurvePointAndDirectionAtMouse(CurveInput sender, ICurve curve, out GeoPoint point, out GeoVector direction)
		{
			point = ProjectToDrawingPlane(CurrentMousePosition);
			direction = GeoVector.XAxis;
			try
			{
				IView view = CurrentMouseView ?? Frame?.ActiveView;
				double pos = 0.5;
				if (view != null)
				{
					GeoPoint mousePoint;
					view.AdjustPoint(CurrentMousePoint, out mousePoint, IgnoreForSnap);
					pos = curve.PositionOf(mousePoint, ActiveDrawingPlane);
				}

				if (double.IsNaN(pos) || double.IsInfinity(pos))
				{
					pos = 0.5;
				}

				pos = Math.Max(0.0, Math.Min(1.0, pos));
				point = ProjectToDrawingPlane(curve.PointAt(pos));
				return TryProjectDirectionToDrawingPlane(curve.DirectionAt(pos), out direction);
			}
			catch
			{
				try
				{
					point = ProjectToDrawingPlane(curve.PointAt(0.5));
					return TryProjectDirectionToDrawingPlane(curve.DirectionAt(0.5), out direction);
				}
				catch
				{
					point = ProjectToDrawingPlane(CurrentMousePosition);
					direction = GeoVector.XAxis;
					return false;
				}
			}
		}

		/// <summary>
		/// Half length in world units = (view diagonal + 8 px) × factor ÷ pixels per world unit, so
		/// the line passes the view edges from any point inside it. Example: 1920×1080 gives
		/// diagonal ≈ 2203; +8 and ×1.2 gives ≈ 2653; at 2 px per unit that is ≈ 1327 units.
		/// Without a usable view it uses WorldViewSize, at least 100, times the factor.
		/// </summary>
		private double GetHalfLength(GeoPoint center, GeoVector direction)
		{
			IView view = CurrentMouseView ?? Frame?.ActiveView;
			double factor = GetLengthFactor();
			if (view != null)
			{
				Rectangle rect = view.DisplayRectangle;
				double viewDiagonal = Math.Sqrt((double)rect.Width * rect.Width + (double)rect.Height * rect.Height);
				if (viewDiagonal > 1.0)
				{
					PointF p0 = view.Projection.ProjectF(center);
					PointF p1 = view.Projection.ProjectF(center + direction);
					double dx = p1.X - p0.X;
					double dy = p1.Y - p0.Y;
					double deviceLength = Math.Sqrt(dx * dx + dy * dy);
					if (deviceLength > 1e-9)
					{
						return (viewDiagonal + 8.0) * factor / deviceLength;
					}
				}

				double factorToWorld = view.Projection.DeviceToWorldFactor;
				if (factorToWorld > 0.0 && viewDiagonal > 1.0)
				{
					return (viewDiagonal + 8.0) * factor * factorToWorld;
				}
			}

			return Math.Max(100.0, WorldViewSize) * factor;
		}

		/// <summary>
		/// NaN, infinite, zero or negative settings fall back to 1.2.
		/// </summary>
		private double GetLengthFactor()
		{
			double factor = GlobalSettings.GetDoubleValue("DraftLine.LengthFactor", 1.2);
			if (Double.IsNaN(factor) || Double.IsInfinity(factor) || factor <= 0.0)
			{
				return 1.2;
			}

			return factor;
		}

		/// <summary>
		/// Zero is a valid width; only NaN, infinite or negative values fall back to 0.25.
		/// </summary>
		private double GetLineWidth()
		{
			double width = GlobalSettings.GetDoubleValue("DraftLine.LineWidth", 0.25);
			if (Double.IsNaN(width) || Double.IsInfinity(width) || width < 0.0)
			{
				return 0.25;
			}

			return width;
		}

		/// <summary>
		/// Any setting value that is not a ColorSetting, including a missing one, gives
		/// DeepSkyBlue.
		/// </summary>
		private Color GetDraftColor()
		{
			object value = GlobalSettings.GetValue("DraftLine.Color");
			if (value is ColorSetting setting)
			{
				return setting.Color;
			}

			return Color.DeepSkyBlue;
		}

		/// <summary>
		/// Used for committed lines only. The line is returned without being added to a model; the
		/// callers add it.
		/// </summary>
		private Line CreateDraftLine(GeoPoint center, GeoVector direction)
		{
			Line line = Line.Construct();
			SetLinePoints(line, center, direction);
			// the draft layer and its attributes are made as the lines need them, with no undo step of their own
			Frame.Project.Undo.UpdateDerivedData(() => ApplyDraftAttributes(line));
			return line;
		}

		/// <summary>
		/// Layer and pattern are looked up by name. Color and width are passed the current settings
		/// values. The pattern is then forced back to the expected definition before all four are
		/// put on the line.
		/// </summary>
		private void ApplyDraftAttributes(Line line)
		{
			Project project = Frame.Project;
			Layer layer = project.LayerList.CreateOrFind(DraftLayerName);
			layer.DisplayOrder = DraftLayerDisplayOrder;
			ColorDef colorDef = project.ColorList.CreateOrModify(DraftColorName, GetDraftColor());
			LineWidth lineWidth = project.LineWidthList.CreateOrModify(DraftLineWidthName, GetLineWidth());
			LinePattern linePattern = project.LinePatternList.CreateOrFind(DraftLinePatternName, TwoDotChainPattern);
			EnsureDraftLinePatternDefinition(linePattern);
			line.Layer = layer;
			line.ColorDef = colorDef;
			line.LineWidth = lineWidth;
			line.LinePattern = linePattern;
		}

		/// <summary>
		/// Compared element by element in PatternsEqual; any difference replaces the stored
		/// pattern.
		/// </summary>
		private static readonly double[] TwoDotChainPattern = new double[] { 24.0, 6.0, 0.0, 6.0, 0.0, 6.0 };

		/// <summary>
		/// Restores the pattern values and layout scaling when either was changed, and reports
		/// whether it changed anything.
		/// </summary>
		private static bool EnsureDraftLinePatternDefinition(LinePattern linePattern)
		{
			bool changed = false;
			double[] pattern = linePattern.Pattern;
			if (!PatternsEqual(pattern, TwoDotChainPattern))
			{
				linePattern.Pattern = TwoDotChainPattern;
				changed = true;
			}

			if (linePattern.Scale != LinePattern.Scaling.Layout)
			{
				linePattern.Scale = LinePattern.Scaling.Layout;
				changed = true;
			}

			return changed;
		}

		/// <summary>
		/// The same array counts as equal. Null or different lengths count as unequal, and
		/// otherwise values are compared exactly.
		/// </summary>
		private static bool PatternsEqual(double[] first, double[] second)
		{
			if (object.ReferenceEquals(first, second))
			{
				return true;
			}

			if (first == null || second == null || first.Length != second.Length)
			{
				return false;
			}

			for (int i = 0; i < first.Length; ++i)
			{
				if (first[i] != second[i])
				{
					return false;
				}
			}

			return true;
		}

		/// <summary>
		/// Only the tangent modes have several solutions. −1 steps forward, −2 steps back, and
		/// other values select directly. The solver is rerun so the preview and the line to commit
		/// follow the new index, which ApplyTangentCandidates wraps.
		/// </summary>
		public override void OnSolution(int sol)
		{
			if (mode != DraftLineMode.PointTangent && mode != DraftLineMode.TwoTangents)
			{
				return;
			}

			if (sol == -1)
			{
				tangentSolutionIndex++;
			}
			else if (sol == -2)
			{
				tangentSolutionIndex--;
			}
			else
			{
				tangentSolutionIndex = sol;
			}

			if (mode == DraftLineMode.PointTangent)
			{
				TryUpdatePointTangentSolution();
				return;
			}

			TryUpdateTwoTangentSolution();
		}

		/// <summary>
		/// Enter on the angle input fixes the angle and moves focus to the point input. In
		/// MovingReferenceParallel, Enter on the distance adds a line at once. Finish in the
		/// parallel modes goes to this class's OnDone when a fixed distance is pending, otherwise
		/// it ends the action. Finish in the continuous point modes ends without adding a line.
		/// </summary>
		public override bool OnCommand(string MenuId)
		{
			if (MenuId == "MenuId.Construct.InputEnter")
			{
				if (mode == DraftLineMode.Angle || mode == DraftLineMode.RelativeAngle)
				{
					if (angleInput != null && pointInput != null)
					{
						string angleResourceId = mode == DraftLineMode.Angle ? "DraftLine.Angle" : "DraftLine.RelativeAngle";
						if (string.Equals(CurrentInputResourceId, angleResourceId, StringComparison.Ordinal))
						{
							angleInput.Fixed = true;
							pointInput.Fixed = false;
							SetFocus(pointInput, true);
							FocusCurrentInputEditor();
							return true;
						}
					}
				}

				if (mode == DraftLineMode.MovingReferenceParallel && hasFixedParallelReference && string.Equals(CurrentInputResourceId, "DraftLine.FixedParallelDistance", StringComparison.Ordinal))
				{
					addFixedParallelFromDistanceInput = true;
					OnDone();
					return true;
				}
			}

			if (IsParallelReferenceMode && MenuId == "MenuId.Construct.Finish")
			{
				if (addFixedParallelFromDistanceInput && fixedParallelDistanceInput != null && fixedParallelDistanceInput.Fixed)
				{
					// This is the overridden OnDone, which adds the line and keeps the action
					// running with focus back on the distance.
					OnDone();
					return true;
				}

				base.OnDone();
				return true;
			}

			if (IsContinuousPointPlacementMode && MenuId == "MenuId.Construct.Finish")
			{
				base.OnDone();
				return true;
			}

			return base.OnCommand(MenuId);
		}

		/// <summary>
		/// In the continuous point modes, Enter after typing a point adds its lines directly and
		/// keeps the action running.
		/// </summary>
		public override bool OnEnter()
		{
			if (IsContinuousPointPlacementMode && draftPointEnteredFromCoordinateInput && hasDraftPoint)
			{
				CommitPointDraftLine();
				return true;
			}

			return base.OnEnter();
		}

		public override void OnDone()
		{
			if (IsParallelReferenceMode)
			{
				if (!addFixedParallelFromDistanceInput)
				{
					base.OnDone();
					return;
				}

				addFixedParallelFromDistanceInput = false;
				GeoPoint pointOnLine;
				GeoVector direction;
				if (TryGetFixedParallelDraftLine(out pointOnLine, out direction))
				{
					Line createdLine = AddDraftLineToModel(pointOnLine, direction);
					if (mode == DraftLineMode.MovingReferenceParallel)
					{
						if (createdLine != null)
						{
							fixedParallelCurve = createdLine;
							fixedParallelReferenceInput?.SetCurves(new ICurve[] { createdLine }, createdLine);
						}
						// Point and direction come from the computed line, not from the new curve,
						// so the next offset starts exactly from it.
						fixedParallelReferencePoint = pointOnLine;
						fixedParallelDirection = direction;
						hasFixedParallelReference = true;
					}
				}
				// Only the distance is reset; the reference stays selected for the next distance.
				ResetInputObjectsForRepeat(fixedParallelDistanceInput);
				focusFixedParallelDistanceEditor = true;
				PostFocusFixedParallelDistanceEditor();
				return;
			}

			if (mode == DraftLineMode.PointTangent || mode == DraftLineMode.TwoTangents)
			{
				if (!addTangentDraftFromMouseClick)
				{
					base.OnDone();
					return;
				}

				addTangentDraftFromMouseClick = false;
				if (hasTangentDraftSolution)
				{
					AddDraftLineToModel(tangentDraftPoint, tangentDraftDirection);
				}
				ResetTangentInputsForRepeat();
				return;
			}

			if (mode == DraftLineMode.TwoPointAngle)
			{
				if (!addTwoPointFromMouseClick && !draftPointEnteredFromCoordinateInput)
				{
					base.OnDone();
					return;
				}

				addTwoPointFromMouseClick = false;
				GeoVector direction;
				if (hasFirstPoint && hasSecondPoint && TryGetTwoPointDirection(out direction))
				{
					AddDraftLineToModel(firstPoint, direction);
				}
				base.OnDone();
				return;
			}

			if (!addPointFromMouseClick && !draftPointEnteredFromCoordinateInput)
			{
				base.OnDone();
				return;
			}

			addPointFromMouseClick = false;
			CommitPointDraftLine();
		}

		/// <summary>
		/// Modes where each accepted point adds lines and the action keeps running for the next
		/// point.
		/// </summary>
		private bool IsContinuousPointPlacementMode
		{
			get
			{
				return mode == DraftLineMode.Horizontal ||
					mode == DraftLineMode.Vertical ||
					mode == DraftLineMode.Cross ||
					mode == DraftLineMode.Angle ||
					mode == DraftLineMode.RelativeAngle;
			}
		}

		/// <summary>
		/// All lines for one point go into one list, so Cross adds both lines in a single undo
		/// step. State and the point input are cleared afterwards, even when no point was set.
		/// </summary>
		private void CommitPointDraftLine()
		{
			if (hasDraftPoint)
			{
				GeoObjectList toAdd = new GeoObjectList();
				Plane plane = ActiveDrawingPlane;
				if (mode == DraftLineMode.Horizontal || mode == DraftLineMode.Cross)
				{
					toAdd.Add(CreateDraftLine(draftPoint, plane.DirectionX));
				}

				if (mode == DraftLineMode.Vertical || mode == DraftLineMode.Cross)
				{
					toAdd.Add(CreateDraftLine(draftPoint, plane.DirectionY));
				}

				if (mode == DraftLineMode.Angle || mode == DraftLineMode.RelativeAngle)
				{
					GeoVector direction;
					if (TryGetCurrentAngleDirection(out direction))
					{
						toAdd.Add(CreateDraftLine(draftPoint, direction));
					}
				}

				AddDraftLinesToModel(toAdd);
			}

			hasDraftPoint = false;
			draftPointEnteredFromCoordinateInput = false;
			addPointFromMouseClick = false;
			ResetInputObjectsForRepeat(pointInput);
		}

		/// <summary>
		/// Clears the solution, the hover curves and the solution counter. PointTangent also asks
		/// for a new start point; TwoTangents asks for both curves again.
		/// </summary>
		private void ResetTangentInputsForRepeat()
		{
			hasTangentDraftSolution = false;
			addTangentDraftFromMouseClick = false;
			addPointFromMouseClick = false;
			tangentSolutionIndex = 0;
			MultiSolutionCount = 0;
			tangentCurves = Array.Empty<ICurve>();
			tangent2Curves = Array.Empty<ICurve>();
			selectedTangentCurveIndex = 0;
			selectedTangentCurve2Index = 0;
			if (mode == DraftLineMode.PointTangent)
			{
				hasDraftPoint = false;
				if (tangentObjectInput != null)
				{
					tangentObjectInput.SetCurves(Array.Empty<ICurve>(), null);
				}
				ResetInputObjectsForRepeat(pointInput, tangentObjectInput);
			}
			else
			{
				if (tangentObjectInput != null)
				{
					tangentObjectInput.SetCurves(Array.Empty<ICurve>(), null);
				}
				if (tangentObject2Input != null)
				{
					tangentObject2Input.SetCurves(Array.Empty<ICurve>(), null);
				}
				ResetInputObjectsForRepeat(tangentObjectInput, tangentObject2Input);
			}
		}

		/// <summary>
		/// Returns the created line, so MovingReferenceParallel can make it the next reference.
		/// </summary>
		private Line AddDraftLineToModel(GeoPoint center, GeoVector direction)
		{
			Line line = CreateDraftLine(center, direction);
			GeoObjectList toAdd = new GeoObjectList();
			toAdd.Add(line);
			AddDraftLinesToModel(toAdd);
			return line;
		}

		/// <summary>
		/// The model is taken from the view under the mouse, then the active view, then the
		/// project's active model; without one, nothing is added. An empty list makes no undo step.
		/// </summary>
		private void AddDraftLinesToModel(GeoObjectList toAdd)
		{
			if (toAdd.Count == 0)
			{
				return;
			}

			Model model = CurrentMouseView?.Model ?? Frame?.ActiveView?.Model ?? Frame?.Project?.GetActiveModel();
			if (model != null)
			{
				// the draft layer is shown in the lines' undo step
				using (model.Undo.UndoFrame)
				{
					model.Add(toAdd);
					EnsureDraftLineVisible(Frame);
				}
			}
		}

		/// <summary>
		/// Collects every model reachable from the project, its layouts and the open views, with
		/// the set removing duplicates, and removes the draft-layer objects in each. The project is
		/// marked modified and views redrawn only if something was removed. The return value is
		/// false only when there is no project.
		/// </summary>
		internal static bool DeleteAllDraftLines(IFrame frame)
		{
			if (frame?.Project == null)
			{
				return false;
			}

			int count = 0;
			HashSet<Model> models = GetAllDraftLineModels(frame);
			foreach (Model model in models)
			{
				count += DeleteDraftLinesFromModel(model);
			}

			if (count > 0)
			{
				frame.Project.IsModified = true;
				InvalidateAllViews(frame);
			}

			return true;
		}

		/// <summary>
		/// Reads visibility from the active view, then applies the opposite state to every view and
		/// layout. With no draft layer yet there is nothing to switch, and it still reports true.
		/// </summary>
		internal static bool ToggleDraftLineVisibility(IFrame frame)
		{
			if (frame?.Project?.LayerList == null)
			{
				return false;
			}

			Layer layer = frame.Project.LayerList.Find(DraftLayerName);
			if (layer == null)
			{
				return true;
			}

			bool next = !IsDraftLayerVisible(frame, layer);
			// one undo step for all the views
			using (frame.Project.Undo.UndoFrame) SetDraftLayerVisibility(frame, layer, next);
			InvalidateAllViews(frame);
			return true;
		}

		/// <summary>
		/// Only ever switches the layer on. Called when lines are added, so new lines are not
		/// hidden.
		/// </summary>
		internal static void EnsureDraftLineVisible(IFrame frame)
		{
			if (frame?.Project?.LayerList == null)
			{
				return;
			}

			Layer layer = frame.Project.LayerList.Find(DraftLayerName);
			if (layer == null)
			{
				return;
			}

			if (!IsDraftLayerVisible(frame, layer))
			{
				SetDraftLayerVisibility(frame, layer, true);
				InvalidateAllViews(frame);
			}
		}

		/// <summary>
		/// Models, layout paper models and view models are gathered; a model reached through more
		/// than one path is kept once.
		/// </summary>
		private static HashSet<Model> GetAllDraftLineModels(IFrame frame)
		{
			HashSet<Model> models = new HashSet<Model>();
			Project project = frame.Project;
			if (project != null)
			{
				for (int i = 0; i < project.GetModelCount(); ++i)
				{
					AddModel(models, project.GetModel(i));
				}

				for (int i = 0; i < project.LayoutCount; ++i)
				{
					AddModel(models, project.GetLayout(i)?.PaperModel);
				}
			}

			foreach (IView view in frame.AllViews)
			{
				AddModel(models, view?.Model);
			}

			return models;
		}

		private static void AddModel(HashSet<Model> models, Model model)
		{
			if (model != null)
			{
				models.Add(model);
			}
		}

		/// <summary>
		/// Matching objects are collected during the scan and removed in one call after it. The
		/// count of removed objects is returned.
		/// </summary>
		private static int DeleteDraftLinesFromModel(Model model)
		{
			if (model == null)
			{
				return 0;
			}

			GeoObjectList targets = new GeoObjectList();
			GeoObjectList allObjects = model.AllObjects;
			for (int i = 0; i < allObjects.Count; ++i)
			{
				IGeoObject go = allObjects[i];
				if (IsDraftLineObject(go))
				{
					targets.Add(go);
				}
			}

			if (targets.Count > 0)
			{
				model.Remove(targets);
			}

			return targets.Count;
		}

		/// <summary>
		/// Identified by layer name alone, compared ordinally.
		/// </summary>
		private static bool IsDraftLineObject(IGeoObject go)
		{
			return go?.Layer != null && string.Equals(go.Layer.Name, DraftLayerName, StringComparison.Ordinal);
		}

		/// <summary>
		/// Visibility is judged from the active view only. A view without a visible-layer set
		/// counts as showing the layer, and so does a null view or any view type not handled here.
		/// </summary>
		private static bool IsDraftLayerVisible(IFrame frame, Layer layer)
		{
			IView view = frame.ActiveView;
			if (view is ModelView modelView)
			{
				return modelView.IsLayerVisible(layer);
			}

			if (view is LayoutView layoutView)
			{
				return layoutView.IsLayerVisible(layer);
			}

			if (view is GDI2DView gdiView)
			{
				return gdiView.VisibleLayers == null || gdiView.VisibleLayers.IsLayerChecked(layer);
			}

			return !(view is AnimatedView animatedView) || animatedView.VisibleLayers == null || animatedView.VisibleLayers.IsLayerChecked(layer);
		}

		/// <summary>
		/// Each view kind has its own visibility store. Layout views also update their layout's
		/// patches, and every project layout is updated afterwards, so layouts not open in a view
		/// follow too.
		/// </summary>
		private static void SetDraftLayerVisibility(IFrame frame, Layer layer, bool visible)
		{
			foreach (IView view in frame.AllViews)
			{
				if (view is ModelView modelView)
				{
					modelView.SetLayerVisibility(layer, visible);
				}
				else if (view is LayoutView layoutView)
				{
					layoutView.SetPaperLayerVisibility(layer, visible);
					SetLayoutDraftLayerVisibility(layoutView.Layout, layer, visible);
				}
				else if (view is GDI2DView gdiView)
				{
					gdiView.VisibleLayers?.Set(layer, visible);
				}
				else if (view is AnimatedView animatedView)
				{
					animatedView.VisibleLayers?.Set(layer, visible);
				}
			}

			Project project = frame.Project;
			for (int i = 0; i < project.LayoutCount; ++i)
			{
				SetLayoutDraftLayerVisibility(project.GetLayout(i), layer, visible);
			}
		}

		/// <summary>
		/// The change applies to every patch of the layout.
		/// </summary>
		private static void SetLayoutDraftLayerVisibility(Layout layout, Layer layer, bool visible)
		{
			if (layout == null)
			{
				return;
			}

			for (int i = 0; i < layout.PatchCount; ++i)
			{
				if (visible)
				{
					layout.AddVisibleLayer(i, layer);
				}
				else
				{
					layout.RemoveVisibleLayer(i, layer);
				}
			}
		}

		/// <summary>
		/// The active view is redrawn again after the loop over all views.
		/// </summary>
		private static void InvalidateAllViews(IFrame frame)
		{
			foreach (IView view in frame.AllViews)
			{
				view?.InvalidateAll();
			}

			frame.ActiveView?.InvalidateAll();
		}

		/// <summary>
		/// Each mode reports its own title id as its id.
		/// </summary>
		public override string GetID()
		{
			return GetTitleId();
		}
	}
}
