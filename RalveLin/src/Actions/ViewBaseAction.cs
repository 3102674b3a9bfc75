/*
 * Lets the user place drawing views of a model on a layout. First comes a base view with a chosen
 * orientation, scale, display mode and projection method, and after it any number of projected
 * views, each derived from where the pointer lies relative to the base center. When built from an
 * existing base or projected patch, that patch acts as the base from the start and only projected
 * views are placed. Every input change runs UpdatePreview, which computes the projection, the
 * aligned center and the preview rectangle that OnRepaint draws; OnDone turns the current preview
 * into a patch through CreatePatch. All created patches are collected and registered as one undo
 * step when the action is removed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin.Actions
{
	/// <summary>
	/// Projection方式を使ってBase圖を配置するAction
	/// </summary>
	internal sealed class ViewBaseAction : ConstructAction
	{
		/// <summary>
		/// These values are indices into the orientation choice list and into the direction table
		/// in GetOrientationForDirection; the first six follow that table's order, and 6 is the
		/// fallback for any direction not close to an axis.
		/// </summary>
		private const int OrientationFront = 0;
		private const int OrientationTop = 1;
		private const int OrientationRight = 2;
		private const int OrientationLeft = 3;
		private const int OrientationBack = 4;
		private const int OrientationBottom = 5;
		private const int OrientationIsometric = 6;

		private readonly LayoutView layoutView;
		private readonly Layout layout;
		private readonly Project project;
		private readonly Model model;
		private readonly LayoutPatch sourcePatch;
		/// <summary>
		/// Decides layer visibility for every extent calculation of this action; it is fixed in the
		/// constructor.
		/// </summary>
		private readonly Func<Attribute.Layer, bool> isLayerVisible;
		/// <summary>
		/// 3D bounds of the visible top-level objects, computed once; when empty, no preview or
		/// patch can be built.
		/// </summary>
		private readonly BoundingCube modelExtent;
		private readonly List<LayoutPatch> createdPatches;
		/// <summary>
		/// Projected 2D extents keyed by normalized view direction and up vector, so repeated
		/// previews of the same direction skip the edge and silhouette walk.
		/// </summary>
		private readonly List<Tuple<GeoVector, GeoVector, BoundingRect>> projectedExtentCache;
		private MultipleChoiceInput orientationInput;
		private DoubleInput scaleInput;
		private MultipleChoiceInput displayInput;
		private MultipleChoiceInput projectionMethodInput;
		private GeoPointInput locationInput;
		private int orientation;
		private int displayMode;
		private LayoutProjectionMethod projectionMethod;
		private double scale;
		/// <summary>
		/// Once true, orientation changes no longer replace the scale with an automatic one.
		/// </summary>
		private bool scaleWasEdited;
		/// <summary>
		/// Set while the action itself pushes an automatic scale into the input, so SetScale does
		/// not count it as a user edit.
		/// </summary>
		private bool settingAutomaticScale;
		/// <summary>
		/// Set while the orientation choice is updated to show a projected direction, so
		/// SetOrientation only stores the value.
		/// </summary>
		private bool updatingDirectionIndicator;
		/// <summary>
		/// False while the base view is being chosen; once true, the location input picks projected
		/// views around baseCenter.
		/// </summary>
		private bool basePlaced;
		private bool undoRegistered;
		/// <summary>
		/// Whether previewArea and previewCenter describe a view that OnDone can create.
		/// </summary>
		private bool previewValid;
		private GeoPoint location;
		/// <summary>
		/// Layout-space center of the base view; projected views are derived from the offset of the
		/// location from this point.
		/// </summary>
		private GeoPoint2D baseCenter;
		private GeoPoint2D previewCenter;
		private BoundingRect previewArea;
		private Projection baseProjection;
		/// <summary>
		/// Id of the base view that projected views created here link to as their parent.
		/// </summary>
		private Guid baseViewId;

		/// <summary>
		/// Starts in base mode: no source patch, so the first click places a new base view.
		/// </summary>
		internal ViewBaseAction(LayoutView layoutView, Layout layout, Project project, Model model)
			: this(layoutView, layout, project, model, null)
		{
		}

		/// <summary>
		/// A null patch gives a null model, which the private constructor rejects with
		/// ArgumentNullException before the check below runs.
		/// </summary>
		internal ViewBaseAction(LayoutView layoutView, Layout layout, Project project, LayoutPatch sourcePatch)
			: this(layoutView, layout, project, sourcePatch?.Model, sourcePatch)
		{
			if (!CanProjectFrom(sourcePatch) || !layout.ContainsPatch(sourcePatch))
				throw new ArgumentException("A connected parallel drawing view is required.", nameof(sourcePatch));
		}

		/// <summary>
		/// A patch can act as a parent only when it is visible, has a non-empty model, uses a
		/// parallel projection, has a drawing view id, is a base or projected view, and has a
		/// finite scale above Precision.eps.
		/// </summary>
		internal static bool CanProjectFrom(LayoutPatch patch)
		{
			if (patch?.Model == null || !patch.ViewVisible || patch.Model.Count == 0 ||
				patch.Projection == null || patch.Projection.IsPerspective || patch.DrawingViewId == Guid.Empty ||
				patch.DrawingViewKind != LayoutDrawingViewKind.Base &&
				patch.DrawingViewKind != LayoutDrawingViewKind.Projected)
				return false;
			// Only the scale is needed here; the placement offsets are discarded.
			patch.Projection.GetPlacement(out double sourceScale, out _, out _);
			return double.IsFinite(sourceScale) && sourceScale > Precision.eps;
		}

		private ViewBaseAction(LayoutView layoutView, Layout layout, Project project, Model model, LayoutPatch sourcePatch)
		{
			this.layoutView = layoutView ?? throw new ArgumentNullException(nameof(layoutView));
			this.layout = layout ?? throw new ArgumentNullException(nameof(layout));
			this.project = project ?? throw new ArgumentNullException(nameof(project));
			this.model = model ?? throw new ArgumentNullException(nameof(model));
			this.sourcePatch = sourcePatch;
			// The projected model matters only in base mode, where its layer visibility filters
			// what the base view shows.
			ProjectedModel sourceProjectedModel = FindSourceProjectedModel(project, model);
			// In projection mode visibility follows the source patch's own layer settings so the
			// new view matches its parent.
			isLayerVisible = sourcePatch == null ?
				layer => IsLayerVisibleForBaseView(layer, sourceProjectedModel) :
				layer => sourcePatch.IsLayerVisible(layer);
			// Computed once with the chosen filter, so later layer changes are not seen while this
			// action runs.
			modelExtent = GetVisibleModelExtent(model, isLayerVisible);
			createdPatches = new List<LayoutPatch>();
			projectedExtentCache = new List<Tuple<GeoVector, GeoVector, BoundingRect>>();
			projectionMethod = LayoutProjectionMethod.ThirdAngle;
			OnlyThisView = layoutView;
			ChangeTabInControlCenter = true;
		}

		/// <summary>
		/// Returns the first projected model that holds this exact model instance, or null; with
		/// null, IsLayerVisibleForBaseView treats every layer but the excluded one as visible.
		/// </summary>
		private static ProjectedModel FindSourceProjectedModel(Project project, Model model)
		{
			if (project == null || model == null)
				return null;
			for (int i = 0; i < project.ModelViewCount; ++i)
			{
				ProjectedModel view = project.GetProjectedModel(i);
				if (view != null && ReferenceEquals(view.Model, model))
					return view;
			}
			return null;
		}

		private static bool IsVisibleForBaseView(IGeoObject item, Func<Attribute.Layer, bool> isLayerVisible)
		{
			if (item == null || !item.IsVisible)
				return false;
			return isLayerVisible(item.Layer);
		}

		/// <summary>
		/// The layer with exactly this name (ordinal comparison) is always hidden; any other layer
		/// is visible when it is null, when no projected model exists, when that model's layer
		/// visibility is not initialized, or when the model reports it visible.
		/// </summary>
		private static bool IsLayerVisibleForBaseView(Attribute.Layer layer, ProjectedModel sourceProjectedModel)
		{
			if (layer != null && string.Equals(layer.Name, "下書き線", StringComparison.Ordinal))
				return false;
			return layer == null || sourceProjectedModel == null ||
				!sourceProjectedModel.LayerVisibilityInitialized || sourceProjectedModel.IsLayerVisible(layer);
		}

		/// <summary>
		/// 表示層上の面の境界エッジから射影後の外形を加える。
		/// </summary>
		private static void AddVisibleBoundaryCurveExtents(
			IGeoObject geoObject, Attribute.Layer inheritedLayer, Projection projection,
			Func<Attribute.Layer, bool> isLayerVisible, HashSet<Face> visitedFaces, HashSet<Edge> visitedEdges,
			ref BoundingRect result)
		{
			// Objects without a layer of their own inherit the layer of their containing block,
			// block reference, solid or shell.
			if (geoObject == null || !geoObject.IsVisible)
				return;
			Attribute.Layer effectiveLayer = geoObject.Layer ?? inheritedLayer;
			if (!isLayerVisible(effectiveLayer))
				return;

			// Block references contribute through their flattened content.
			if (geoObject is BlockRef blockRef)
			{
				AddVisibleBoundaryCurveExtents(blockRef.Flattened, effectiveLayer, projection, isLayerVisible,
					visitedFaces, visitedEdges, ref result);
				return;
			}
			if (geoObject is Block block)
			{
				for (int i = 0; i < block.Count; ++i)
					AddVisibleBoundaryCurveExtents(
						block.Item(i), effectiveLayer, projection, isLayerVisible, visitedFaces, visitedEdges, ref result);
				return;
			}
			if (geoObject is Solid solid)
			{
				foreach (Shell shell in solid.Shells)
					AddVisibleBoundaryCurveExtents(
						shell, effectiveLayer, projection, isLayerVisible, visitedFaces, visitedEdges, ref result);
				return;
			}
			if (geoObject is Shell shellObject)
			{
				foreach (Face face in shellObject.Faces)
					AddVisibleBoundaryCurveExtents(
						face, effectiveLayer, projection, isLayerVisible, visitedFaces, visitedEdges, ref result);
				return;
			}
			// Only faces add extents; visitedFaces keeps a face reached twice from counting twice,
			// and visitedEdges counts each edge once across all faces.
			if (!(geoObject is Face faceObject) || !visitedFaces.Add(faceObject))
				return;

			Edge[] edges;
			// A face whose edges cannot be read is skipped without affecting the rest of the
			// extent.
			try { edges = faceObject.AllEdges; }
			catch { return; }
			foreach (Edge edge in edges)
			{
				if (edge == null || !visitedEdges.Add(edge))
					continue;
				if (edge.Curve3D is IGeoObject curve)
				{
					try { result.MinMax(curve.GetExtent(projection, ExtentPrecision.Raw)); }
					catch { }
				}
			}
		}

		/// <summary>
		/// Uses the bounding cubes of top-level objects only; for a block, only the block's own
		/// visibility and layer decide.
		/// </summary>
		internal static BoundingCube GetVisibleModelExtent(Model model, Func<Attribute.Layer, bool> isLayerVisible)
		{
			BoundingCube result = BoundingCube.EmptyBoundingCube;
			if (model == null)
				return result;
			for (int i = 0; i < model.Count; ++i)
			{
				IGeoObject item = model[i];
				if (IsVisibleForBaseView(item, isLayerVisible))
					result.MinMax(item.GetBoundingCube());
			}
			return result;
		}

		/// <summary>
		/// Entry point for callers that hold a projected model instead of a visibility function.
		/// </summary>
		internal static BoundingRect GetVisibleProjectedExtent(
			Model model, Projection projection, ProjectedModel sourceProjectedModel)
		{
			return GetVisibleProjectedExtentCore(model, projection,
				layer => IsLayerVisibleForBaseView(layer, sourceProjectedModel));
		}

		/// <summary>
		/// Unites three sources: the projected extent of each visible top-level object, the edge
		/// curves of faces inside visible objects, and the silhouette curves for this projection; a
		/// null model or projection yields an empty rectangle.
		/// </summary>
		internal static BoundingRect GetVisibleProjectedExtentCore(
			Model model, Projection projection, Func<Attribute.Layer, bool> isLayerVisible)
		{
			BoundingRect result = BoundingRect.EmptyBoundingRect;
			if (model == null || projection == null)
				return result;

			for (int i = 0; i < model.Count; ++i)
			{
				IGeoObject item = model[i];
				if (IsVisibleForBaseView(item, isLayerVisible))
					result.MinMax(item.GetExtent(projection, ExtentPrecision.Raw));
			}

			// 表示層上の面の境界エッジとシルエット曲線の外形を加える。
			var visitedFaces = new HashSet<Face>();
			var visitedEdges = new HashSet<Edge>();
			for (int i = 0; i < model.Count; ++i)
				AddVisibleBoundaryCurveExtents(
					model[i], null, projection, isLayerVisible, visitedFaces, visitedEdges, ref result);
			foreach (DrawingSilhouetteCurve silhouette in DrawingSilhouetteBuilder.Build(
				model, projection, isLayerVisible))
			{
				if (!(silhouette?.Curve is IGeoObject curve))
					continue;
				try { result.MinMax(curve.GetExtent(projection, ExtentPrecision.Raw)); }
				catch { }
			}
			return result;
		}

		public override string GetID()
		{
			// The id tells the two modes apart: a new base view or projections from an existing
			// view.
			return sourcePatch == null ? "ViewBase" : "ViewProject";
		}

		public override bool AutoRepeat()
		{
			return false;
		}

		public override bool WorksOnLayoutView
		{
			get
			{
				return true;
			}
		}

		public override void OnSetAction()
		{
			TitleId = sourcePatch == null ? "MenuId.ViewBase" : "MenuId.ViewProject";
			orientation = OrientationFront;
			displayMode = 0;
			// Default location is 35% across and 55% up the paper.
			location = new GeoPoint(layout.PaperWidth * 0.35, layout.PaperHeight * 0.55, 0.0);
			if (sourcePatch == null)
				scale = CalculateAutomaticScale(CreateBaseProjection());
			else
			{
				baseProjection = sourcePatch.Projection.Clone();
				// Placement maps projected coordinates to layout as scale times point plus offset.
				baseProjection.GetPlacement(out scale, out double offsetX, out double offsetY);
				// 親と同じ射影角度・表示オプションを既定値に設定する
				projectionMethod = sourcePatch.ProjectionMethod;
				// The inverse of GetProjectionDisplayMode, so the display choice starts at the
				// parent's mode; any other mode maps to 0.
				int parentDisplay = baseProjection.Display switch
				{
					Projection.DisplayMode.Wireframe => 1,
					Projection.DisplayMode.Shading => 2,
					Projection.DisplayMode.ShadingNoEdges => 3,
					Projection.DisplayMode.ShadingNoEdgesHiddenLines => 4,
					_ => 0
				};
				displayMode = parentDisplay;
				orientation = GetOrientationForDirection(baseProjection.Direction);
				GeoPoint2D extentCenter = GetFastExtent(baseProjection).GetCenter();
				// Layout position of the source view's extent center; with scale 0.5, extent
				// center (40, 20) and offset (100, 80) this gives (120, 90).
				baseCenter = new GeoPoint2D(scale * extentCenter.x + offsetX, scale * extentCenter.y + offsetY);
				baseViewId = sourcePatch.DrawingViewId;
				basePlaced = true;
				// Marked as edited so no automatic scale ever replaces the parent's scale.
				scaleWasEdited = true;
				location = new GeoPoint(baseCenter.x, baseCenter.y, 0.0);
				BasePoint = location;
			}
			orientationInput = new MultipleChoiceInput("ViewBase.Orientation", "ViewBase.Orientation.Values", orientation);
			orientationInput.GetChoiceEvent += () => orientation;
			orientationInput.SetChoiceEvent += SetOrientation;
			orientationInput.Optional = true;
			scaleInput = new DoubleInput("ViewBase.Scale", scale);
			scaleInput.GetDoubleEvent += () => scale;
			scaleInput.SetDoubleEvent += SetScale;
			scaleInput.Optional = true;
			scaleInput.ManualSelectionOnly = true;
			displayInput = new MultipleChoiceInput("ViewBase.Display", "ViewBase.Display.Values", displayMode);
			displayInput.GetChoiceEvent += () => displayMode;
			displayInput.SetChoiceEvent += (int value) => { displayMode = value; UpdatePreview(); };
			displayInput.Optional = true;
			projectionMethodInput = new MultipleChoiceInput("ViewBase.ProjectionMethod",
				"ViewBase.ProjectionMethod.Values", (int)projectionMethod);
			projectionMethodInput.GetChoiceEvent += () => (int)projectionMethod;
			projectionMethodInput.SetChoiceEvent += (int value) =>
			{
				// Any value other than 1 selects third angle.
				projectionMethod = value == 1 ? LayoutProjectionMethod.FirstAngle : LayoutProjectionMethod.ThirdAngle;
				UpdatePreview();
			};
			projectionMethodInput.Optional = true;
			locationInput = new GeoPointInput(sourcePatch == null ? "ViewBase.BaseLocation" : "ViewProject.Location", location);
			locationInput.GetGeoPointEvent += () => location;
			locationInput.SetGeoPointEvent += (GeoPoint value) =>
			{
				location = new GeoPoint(value.x, value.y, 0.0);
				UpdatePreview();
			};
			locationInput.KeepFocusUntilFixed = true;
			// Mouse input goes to the location input even while another field has focus, so moving
			// the pointer always moves the preview.
			orientationInput.ForwardMouseInputTo = locationInput;
			scaleInput.ForwardMouseInputTo = locationInput;
			displayInput.ForwardMouseInputTo = locationInput;
			projectionMethodInput.ForwardMouseInputTo = locationInput;
			SetInput(new object[] { orientationInput, scaleInput, displayInput, projectionMethodInput, locationInput });
			// In projection mode every setting follows the parent view, so only the location stays
			// editable.
			if (sourcePatch != null)
			{
				orientationInput.ReadOnly = true;
				scaleInput.ReadOnly = true;
				displayInput.ReadOnly = true;
				projectionMethodInput.ReadOnly = true;
			}
			// The first preview is computed before the base class activates the inputs.
			UpdatePreview();
			base.OnSetAction();
		}

		private void SetOrientation(int value)
		{
			// Clamps the choice to 0 through 6.
			orientation = Math.Max(OrientationFront, Math.Min(OrientationIsometric, value));
			// Returns here when the value comes from UpdateProjectedOrientationIndicator, so that
			// value is only stored.
			if (updatingDirectionIndicator)
				return;
			// The scale is fitted to the new orientation only until the user sets a scale.
			if (!scaleWasEdited)
			{
				scale = CalculateAutomaticScale(CreateBaseProjection());
				settingAutomaticScale = true;
				// The flag stays set only around this call, and the finally block clears it even
				// when the call throws.
				try { scaleInput?.ForceValue(scale); }
				finally { settingAutomaticScale = false; }
			}
			UpdatePreview();
		}

		private bool SetScale(double value)
		{
			// NaN, infinite, zero or negative scales are rejected and the previous scale is kept.
			if (double.IsNaN(value) || double.IsInfinity(value) || value <= Precision.eps)
			{
				scaleInput?.SetError(StringTable.GetString("ViewBase.Error.Scale"));
				return false;
			}
			scale = value;
			if (!settingAutomaticScale)
				scaleWasEdited = true;
			UpdatePreview();
			return true;
		}

		private Projection CreateBaseProjection()
		{
			// Any out-of-range orientation falls back to the front view.
			Projection.StandardProjection standardProjection = orientation switch
			{
				OrientationTop => Projection.StandardProjection.FromTop,
				OrientationRight => Projection.StandardProjection.FromRight,
				OrientationLeft => Projection.StandardProjection.FromLeft,
				OrientationBack => Projection.StandardProjection.FromBack,
				OrientationBottom => Projection.StandardProjection.FromBottom,
				OrientationIsometric => Projection.StandardProjection.Isometric,
				_ => Projection.StandardProjection.FromFront
			};
			Projection projection = new Projection(standardProjection);
			projection.Display = GetProjectionDisplayMode();
			return projection;
		}

		private Projection.DisplayMode GetProjectionDisplayMode()
		{
			// Choice 0 and any unknown value give hidden lines.
			return displayMode switch
			{
				1 => Projection.DisplayMode.Wireframe,
				2 => Projection.DisplayMode.Shading,
				3 => Projection.DisplayMode.ShadingNoEdges,
				4 => Projection.DisplayMode.ShadingNoEdgesHiddenLines,
				_ => Projection.DisplayMode.HiddenLines
			};
		}

		/// <summary>
		/// Picks the largest standard scale at which the extent fits in 42% of the paper in both
		/// directions; for paper 420 x 297 and extent 200 x 100, the limits are 0.882 and 1.247, so
		/// 0.882 applies and 0.5 is chosen. Below 0.001 the exact fit is returned, floored at 1e-6;
		/// an empty or flat extent gives 1.
		/// </summary>
		private double CalculateAutomaticScale(Projection projection)
		{
			BoundingRect extent = GetFastExtent(projection);
			if (extent.IsEmpty() || extent.Width <= Precision.eps || extent.Height <= Precision.eps)
				return 1.0;
			double available = Math.Min(layout.PaperWidth * 0.42 / extent.Width, layout.PaperHeight * 0.42 / extent.Height);
			double[] standards = { 100.0, 50.0, 20.0, 10.0, 5.0, 2.0, 1.0, 0.5, 0.2, 0.1, 0.05, 0.02, 0.01, 0.005, 0.002, 0.001 };
			for (int i = 0; i < standards.Length; ++i)
			{
				if (standards[i] <= available + Precision.eps)
					return standards[i];
			}
			return Math.Max(available, 1e-6);
		}

		/// <summary>
		/// A cached entry matches when both the normalized direction and the normalized up vector
		/// have a dot product above 1 - 1e-6 with the stored ones.
		/// </summary>
		private BoundingRect GetFastExtent(Projection projection)
		{
			if (projection == null || modelExtent.IsEmpty)
				return BoundingRect.EmptyBoundingRect;
			GeoVector direction = projection.Direction;
			GeoVector directionY = projection.DrawingPlane.DirectionY;
			if (!direction.IsNullVector())
				direction.Norm();
			if (!directionY.IsNullVector())
				directionY.Norm();
			for (int i = 0; i < projectedExtentCache.Count; ++i)
			{
				Tuple<GeoVector, GeoVector, BoundingRect> cached = projectedExtentCache[i];
				if (direction * cached.Item1 > 1.0 - 1e-6 && directionY * cached.Item2 > 1.0 - 1e-6)
					return cached.Item3;
			}
			BoundingRect extent = GetVisibleProjectedExtentCore(model, projection, isLayerVisible);
			// When the detailed walk finds nothing, the projected box of the 3D extent stands in.
			if (extent.IsEmpty())
				extent = modelExtent.GetExtent(projection);
			projectedExtentCache.Add(Tuple.Create(direction, directionY, extent));
			return extent;
		}

		private void UpdatePreview()
		{
			// Before the base exists, the chosen orientation decides the view; after it, the
			// pointer offset from the base does, and a null result, as at the base center, hides
			// the preview.
			Projection projection = basePlaced ? CreateProjectedProjection(location) : CreateBaseProjection();
			if (projection == null || modelExtent.IsEmpty)
			{
				previewValid = false;
				InvalidatePreview();
				return;
			}
			if (basePlaced)
				UpdateProjectedOrientationIndicator(projection.Direction);
			previewCenter = basePlaced ? GetAlignedCenter(location) : new GeoPoint2D(location.x, location.y);
			// Projection mode sizes the preview from the projected 3D box, base mode from the
			// detailed cached extent.
			BoundingRect projectedExtent = sourcePatch == null
				? GetFastExtent(projection)
				: modelExtent.GetExtent(projection);
			previewValid = TryBuildArea(projectedExtent, previewCenter, out previewArea);
			InvalidatePreview();
		}

		/// <summary>
		/// Makes the orientation choice show which standard view the projected direction matches,
		/// lifting ReadOnly only for this update and restoring it in the finally block.
		/// </summary>
		private void UpdateProjectedOrientationIndicator(GeoVector direction)
		{
			if (orientationInput == null)
				return;
			int indicated = GetOrientationForDirection(direction);
			if (indicated == orientation)
				return;
			bool wasReadOnly = orientationInput.ReadOnly;
			updatingDirectionIndicator = true;
			try
			{
				// 指示値の更新はユーザー操作ではないため、入力状態としての変更通知を伴わない。
				orientationInput.ReadOnly = false;
				orientationInput.ForceValue(indicated);
			}
			finally
			{
				orientationInput.ReadOnly = wasReadOnly;
				updatingDirectionIndicator = false;
			}
		}

		/// <summary>
		/// Picks the axis direction closest to the view direction by dot product and accepts it
		/// only at 0.98 or more; (0, 1, 0) gives front, while (1, 1, 1) normalized reaches only
		/// 0.577 and gives isometric.
		/// </summary>
		private static int GetOrientationForDirection(GeoVector direction)
		{
			if (Precision.IsNullVector(direction))
				return OrientationIsometric;
			direction.Norm();
			GeoVector[] directions =
			{
				GeoVector.YAxis,  // Front
				-GeoVector.ZAxis, // Top
				-GeoVector.XAxis, // Right
				GeoVector.XAxis,  // Left
				-GeoVector.YAxis, // Back
				GeoVector.ZAxis   // Bottom
			};
			int bestOrientation = OrientationIsometric;
			double bestDot = double.MinValue;
			for (int candidate = 0; candidate < directions.Length; ++candidate)
			{
				double dot = direction * directions[candidate];
				if (dot > bestDot)
				{
					bestDot = dot;
					bestOrientation = candidate;
				}
			}
			return bestDot >= 0.98 ? bestOrientation : OrientationIsometric;
		}

		/// <summary>
		/// 投影方向から図面名を決める。
		/// </summary>
		internal static string GetDrawingViewName(GeoVector direction)
		{
			int orientation = GetOrientationForDirection(direction);
			return StringTable.GetString(orientation switch
			{
				OrientationFront => "ViewBase.ViewName.Front",
				OrientationTop => "ViewBase.ViewName.Top",
				OrientationRight => "ViewBase.ViewName.Right",
				OrientationLeft => "ViewBase.ViewName.Left",
				OrientationBack => "ViewBase.ViewName.Back",
				OrientationBottom => "ViewBase.ViewName.Bottom",
				_ => "ViewBase.ViewName.Isometric"
			});
		}

		/// <summary>
		/// Snaps to the row or column through the base center when one offset exceeds 1.5 times the
		/// other; with base (100, 100) and point (180, 120), dx 80 exceeds 30, giving (180, 100).
		/// Diagonal offsets stay unchanged.
		/// </summary>
		private GeoPoint2D GetAlignedCenter(GeoPoint point)
		{
			GeoPoint2D point2D = new GeoPoint2D(point.x, point.y);
			if (!basePlaced)
				return point2D;
			double dx = point2D.x - baseCenter.x;
			double dy = point2D.y - baseCenter.y;
			if (Math.Abs(dx) > Math.Abs(dy) * 1.5)
				return new GeoPoint2D(point2D.x, baseCenter.y);
			if (Math.Abs(dy) > Math.Abs(dx) * 1.5)
				return new GeoPoint2D(baseCenter.x, point2D.y);
			return point2D;
		}

		private Projection CreateProjectedProjection(GeoPoint point)
		{
			if (!basePlaced || baseProjection == null)
				return null;
			double dx = point.x - baseCenter.x;
			double dy = point.y - baseCenter.y;
			// Offsets within 1e-5 of the larger paper side, for example 0.0042 on a 420 wide
			// sheet, count as being on the base and give no view.
			double tolerance = Math.Max(layout.PaperWidth, layout.PaperHeight) * 1e-5;
			if (Math.Abs(dx) <= tolerance && Math.Abs(dy) <= tolerance)
				return null;
			GeoVector baseDirection = baseProjection.Direction;
			GeoVector baseRight = baseProjection.DrawingPlane.DirectionX;
			GeoVector baseUp = baseProjection.DrawingPlane.DirectionY;
			baseDirection.Norm();
			baseRight.Norm();
			baseUp.Norm();
			// First angle flips the side rule, so the view seen from one side is placed on the
			// opposite side of the base.
			double sideSign = projectionMethod == LayoutProjectionMethod.FirstAngle ? -1.0 : 1.0;
			// For third angle, a point right of the base (dx >= 0) looks along minus the base
			// right axis, and a point above it along minus the base up axis.
			GeoVector projectedNormal = sideSign * (dx >= 0 ? -baseRight : baseRight);
			GeoVector projectedUp = sideSign * (dy >= 0 ? -baseUp : baseUp);
			bool horizontal = Math.Abs(dx) > Math.Abs(dy) * 1.5;
			bool vertical = Math.Abs(dy) > Math.Abs(dx) * 1.5;
			GeoVector projectedDirection;
			GeoVector projectedRight;
			// Horizontal and vertical placements give side and top or bottom views; a diagonal
			// placement adds the base direction and both side directions into one oblique
			// direction.
			if (horizontal)
			{
				projectedDirection = projectedNormal;
				projectedRight = baseUp;
			}
			else if (vertical)
			{
				projectedDirection = projectedUp;
				projectedRight = baseRight ^ projectedDirection;
			}
			else
			{
				projectedDirection = baseDirection + projectedNormal + projectedUp;
				projectedRight = baseUp;
			}
			if (Precision.IsNullVector(projectedDirection))
				return null;
			projectedDirection.Norm();
			// When the right vector is zero or parallel to the direction, the Z axis is used, or
			// the Y axis when the direction itself lies along Z.
			if (Precision.IsNullVector(projectedRight) || Precision.IsNullVector(projectedDirection ^ projectedRight))
				projectedRight = Precision.IsNullVector(projectedDirection ^ GeoVector.ZAxis) ? GeoVector.YAxis : GeoVector.ZAxis;
			projectedRight.Norm();
			Projection projection = new Projection(Projection.StandardProjection.FromTop);
			projection.SetDirection(projectedDirection, projectedRight, modelExtent, true);
			// The view draws in its own plane, as a view projected or cut from it later reads it.
			projection.DrawingPlane = projection.ProjectionPlane;
			projection.Display = GetProjectionDisplayMode();
			return projection;
		}

		/// <summary>
		/// The frame is the scaled extent plus 5 layout units in each direction, split evenly; an
		/// extent of 80 x 40 at scale 0.5 gives a 45 x 25 frame around the center.
		/// </summary>
		private bool TryBuildArea(BoundingRect modelExtent, GeoPoint2D center, out BoundingRect area)
		{
			area = BoundingRect.EmptyBoundingRect;
			if (modelExtent.IsEmpty() || double.IsNaN(scale) || double.IsInfinity(scale) || scale <= Precision.eps)
				return false;
			double width = Math.Max(modelExtent.Width * scale, Precision.eps) + 5.0;
			double height = Math.Max(modelExtent.Height * scale, Precision.eps) + 5.0;
			area = new BoundingRect(center.x - width * 0.5, center.y - height * 0.5,
				center.x + width * 0.5, center.y + height * 0.5);
			return true;
		}

		private LayoutPatch CreatePatch(
			Projection projection, GeoPoint2D center, LayoutDrawingViewKind kind)
		{
			// 最終配置matrixはプレビューと同じ角度・同じ中心から作る。
			BoundingRect projectedExtent = GetFastExtent(projection);
			// Uses the same extent source as the automatic scale, so the frame and placement agree
			// with each other.
			if (!TryBuildArea(projectedExtent, center, out BoundingRect area))
				return null;
			GeoPoint2D projectedCenter = projectedExtent.GetCenter();
			// Offsets put the projected extent center onto the chosen center; with center (150,
			// 100), scale 0.5 and extent center (40, 20), the offset is (130, 90).
			projection.SetPlacement(scale, center.x - scale * projectedCenter.x,
				center.y - scale * projectedCenter.y);
			projection.Display = GetProjectionDisplayMode();
			LayoutPatch patch = layout.AddPatchAndGet(model, projection, area.ToBorder(), layoutView);
			if (sourcePatch != null)
				patch.CopyDrawingViewDisplayFrom(sourcePatch);
			patch.ShowFrame = false;
			patch.LockInnerMovement = true;
			Guid viewId = Guid.NewGuid();
			// Each view gets a new id; base views have no parent, projected views point to
			// baseViewId, which a new base view then takes over.
			patch.ConfigureDrawingView(kind, viewId, kind == LayoutDrawingViewKind.Base ? Guid.Empty : baseViewId, projectionMethod);
			patch.SetDrawingViewName(GetDrawingViewName(projection.Direction));
			if (kind == LayoutDrawingViewKind.Base)
				baseViewId = viewId;
			// Kept so OnRemoveAction can register every created patch in one undo step.
			createdPatches.Add(patch);
			project.IsModified = true;
			return patch;
		}

		public override void OnDone()
		{
			// Undo/Redoやレイアウト変更でSourcePatchが非表示・削除された場合は、3面図の親を更新できない。
			if (sourcePatch != null && (!layout.ContainsPatch(sourcePatch) || !CanProjectFrom(sourcePatch)))
			{
				locationInput.SetError(StringTable.GetString("ViewProject.Error.Source"));
				return;
			}
			if (!previewValid)
			{
				locationInput.SetError(StringTable.GetString("ViewBase.Error.Location"));
				ResetInputObjectsForRepeat(new object[] { locationInput });
				return;
			}
			// The first confirmation places the base view, locks its settings and moves the
			// location back to the base center, which shows no preview until the pointer moves
			// away.
			if (!basePlaced)
			{
				Projection baseProjection = CreateBaseProjection();
				LayoutPatch patch = CreatePatch(baseProjection, previewCenter, LayoutDrawingViewKind.Base);
				if (patch == null)
				{
					locationInput.SetError(StringTable.GetString("ViewBase.Error.EmptyModel"));
					ResetInputObjectsForRepeat(new object[] { locationInput });
					return;
				}
				basePlaced = true;
				baseCenter = previewCenter;
				this.baseProjection = baseProjection;
				BasePoint = new GeoPoint(baseCenter.x, baseCenter.y, 0.0);
				orientationInput.ReadOnly = true;
				scaleInput.ReadOnly = true;
				displayInput.ReadOnly = true;
				projectionMethodInput.ReadOnly = true;
				location = new GeoPoint(baseCenter.x, baseCenter.y, 0.0);
				// Cleared so that Enter right after a placement ends the action instead of placing
				// again.
				previewValid = false;
				ResetInputObjectsForRepeat(new object[] { locationInput });
				RepaintLayoutView();
				return;
			}
			// Later confirmations place a projected view from the current location and keep the
			// action running for more views.
			Projection projectedProjection = CreateProjectedProjection(location);
			if (projectedProjection == null || CreatePatch(projectedProjection, previewCenter, LayoutDrawingViewKind.Projected) == null)
			{
				locationInput.SetError(StringTable.GetString("ViewBase.Error.Location"));
				ResetInputObjectsForRepeat(new object[] { locationInput });
				return;
			}
			location = new GeoPoint(baseCenter.x, baseCenter.y, 0.0);
			previewValid = false;
			ResetInputObjectsForRepeat(new object[] { locationInput });
			RepaintLayoutView();
		}

		/// <summary>
		/// After the base exists, Enter confirms a pending projected view, or ends the action when
		/// there is none.
		/// </summary>
		public override bool OnEnter(object sender)
		{
			if (basePlaced)
			{
				if (previewValid)
				{
					OnDone();
					return true;
				}
				RemoveThisAction();
				return true;
			}
			return base.OnEnter(sender);
		}

		/// <summary>
		/// After the base exists, Escape ends the action and keeps the views already created.
		/// </summary>
		public override bool OnEscape(object sender)
		{
			if (basePlaced)
			{
				RemoveThisAction();
				return true;
			}
			return base.OnEscape(sender);
		}

		public override void OnActivate(Action oldActiveAction, bool settingAction)
		{
			base.OnActivate(oldActiveAction, settingAction);
			// The preview is drawn only while the action is active and subscribed to the view's
			// repaint.
			this.layoutView.RepaintActionEvent += OnRepaint;
			InvalidatePreview();
		}

		public override void OnInactivate(Action newActiveAction, bool removingAction)
		{
			this.layoutView.RepaintActionEvent -= OnRepaint;
			base.OnInactivate(newActiveAction, removingAction);
			InvalidatePreview();
		}

		/// <summary>
		/// The undo step is registered before the base class removes the action.
		/// </summary>
		public override void OnRemoveAction()
		{
			RegisterUndoStep();
			RefreshLayoutView();
			base.OnRemoveAction();
		}

		/// <summary>
		/// One step covers all created patches, and undoRegistered prevents a second registration.
		/// Each run of the toggle removes them all, in reverse order, if any is still on the
		/// layout, or adds them all back otherwise, then pushes itself again so the next undo or
		/// redo reverses it.
		/// </summary>
		private void RegisterUndoStep()
		{
			if (undoRegistered || createdPatches.Count == 0)
				return;
			undoRegistered = true;
			LayoutPatch[] patches = createdPatches.ToArray();
			Func<bool> toggle = null;
			toggle = () =>
			{
				bool alreadyAdded = false;
				for (int i = 0; i < patches.Length; ++i)
				{
					if (layout.ContainsPatch(patches[i]))
					{
						alreadyAdded = true;
						break;
					}
				}
				if (alreadyAdded)
				{
					for (int i = patches.Length - 1; i >= 0; --i)
						layout.RemovePatch(patches[i]);
				}
				else
				{
					for (int i = 0; i < patches.Length; ++i)
						layout.AddExistingPatch(patches[i], layoutView);
				}
				project.IsModified = true;
				RefreshLayoutView();
				project.Undo.AddUndoStep(new ReversibleChange(toggle));
				return true;
			};
			project.Undo.AddUndoStep(new ReversibleChange(toggle));
		}

		private void RepaintLayoutView()
		{
			// The repaint is skipped while the view has no canvas.
			IView view = layoutView;
			if (view.Canvas != null)
				layoutView.Repaint();
		}

		private void RefreshLayoutView()
		{
			layoutView.Refresh();
			RepaintLayoutView();
		}

		private void InvalidatePreview()
		{
			IView view = layoutView;
			// Invalidates only the active drawing aspect over the whole client area, which makes
			// the view repaint the preview.
			if (view?.Canvas != null)
				view.Invalidate(PaintBuffer.DrawingAspect.Active, view.Canvas.ClientRectangle);
		}

		/// <summary>
		/// Draws the preview frame in screen coordinates and, after the base exists, a line from
		/// the base center to the preview center, all inside a pushed paint state that is popped
		/// even on failure.
		/// </summary>
		private void OnRepaint(IView view, IPaintTo3D paintTo3D)
		{
			if (!previewValid || paintTo3D == null || !ReferenceEquals(view, layoutView))
				return;
			GeoPoint2D lowerLeft = layoutView.layoutToScreen * previewArea.GetLowerLeft();
			GeoPoint2D lowerRight = layoutView.layoutToScreen * previewArea.GetLowerRight();
			GeoPoint2D upperRight = layoutView.layoutToScreen * previewArea.GetUpperRight();
			GeoPoint2D upperLeft = layoutView.layoutToScreen * previewArea.GetUpperLeft();
			paintTo3D.PushState();
			try
			{
				paintTo3D.UseZBuffer(false);
				paintTo3D.SetLineWidth(null);
				paintTo3D.SetLinePattern(null, 0);
				paintTo3D.SetColor(System.Drawing.Color.RoyalBlue, 0);
				paintTo3D.Line2D(lowerLeft.PointF, lowerRight.PointF);
				paintTo3D.Line2D(lowerRight.PointF, upperRight.PointF);
				paintTo3D.Line2D(upperRight.PointF, upperLeft.PointF);
				paintTo3D.Line2D(upperLeft.PointF, lowerLeft.PointF);
				if (basePlaced)
				{
					GeoPoint2D screenBase = layoutView.layoutToScreen * baseCenter;
					GeoPoint2D screenCenter = layoutView.layoutToScreen * previewCenter;
					paintTo3D.Line2D(screenBase.PointF, screenCenter.PointF);
				}
			}
			finally
			{
				paintTo3D.PopState();
			}
		}
	}
}
