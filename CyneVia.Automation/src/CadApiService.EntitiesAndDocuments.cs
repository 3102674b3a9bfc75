/*
 * Implements entity edits (selection, curve creation, translation, deletion), view listing and
 * activation, and the start of opening a native drawing. Each public edit runs its body through
 * Dispatch, builds a fingerprint from a kind prefix plus the serialized request, and returns a
 * remembered result when Replay matches the operation ID. Otherwise it checks the document and
 * revision, resolves IDs to top-level model objects, checks editability, and builds or validates
 * all geometry before committing through Atomic. It then stores the result with Remember and
 * refreshes the view with Present. The shared state is the entityHandles lookup, model, project
 * and the documentOpens registry.
 */
using System.Diagnostics;
using RalveLin;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using CyneVia.Api;
using CyneVia.Ifc;
using TS = System.Threading.Tasks;
using Path = System.IO.Path;

namespace CyneVia.Automation;

/// <summary>Exposes a bounded automation gateway.</summary>
public sealed partial class CadApiService : ICadAutomationApi, ICadModelApi, ICadApi, IDisposable, ICadFileApi, ICadInteractionApi, ICadWorkspaceApi, ICadJobApi, ICadInputApi
{
	/// <summary>
	/// Subtracts the polyline's vertex count from the caller's budget, so a budget of 100 drops to
	/// 95 for a five-point polyline. The detail always reports "available" and fills only the
	/// polyline definition.
	/// </summary>
	private static EntityDetail PolylineDetail(Polyline polyline, EntityInfo info, bool locked, ref int remaining)
	{
		remaining -= polyline.PointCount;
		return new EntityDetail(info, locked, "available", null, null, null, new PolylineDefinition([.. polyline.Vertices.Select(ToPoint)], polyline.IsClosed));
	}

	private static Point3 ToPoint(GeoPoint point) => new(point.x, point.y, point.z);
	private static Point3 ToPoint(GeoVector vector) => new(vector.x, vector.y, vector.z);

	/// <summary>
	/// IDs must be non-null, non-blank, unique under ordinal comparison, and between 1 (or 0 with
	/// allowEmpty) and maximum in count. For example, ["a","a"] fails because Distinct leaves one
	/// ID for two entries.
	/// </summary>
	private IGeoObject[] ResolveEntities(string[] ids, int maximum = 100, bool allowEmpty = false)
	{
		if (ids == null || ids.Length > maximum || (!allowEmpty && ids.Length == 0)
			|| ids.Any(string.IsNullOrWhiteSpace) || ids.Distinct(StringComparer.Ordinal).Count() != ids.Length)
		{
			throw Invalid($"Provide {(allowEmpty ? 0 : 1)}..{maximum} unique entity IDs.");
		}

		return [.. ids.Select(id =>
		{
			// An ID that is missing from entityHandles, or whose handle no longer yields its
			// target, is reported as unknown.
			if (!entityHandles.TryGetValue(id, out var handle) || !handle.TryGetTarget(out var obj))
			{
				throw new CadApiException("entity_not_found", "An entity ID is unknown. Query the drawing again.");
			}

			// Only objects owned directly by the model pass. Removed objects and parts nested
			// inside another object have a different owner.
			if (!ReferenceEquals(obj.Owner, model))
			{
				throw new CadApiException("entity_not_in_model", "An entity is removed or is a face/edge inside another object. Choose a top-level model object.");
			}

			return obj;
		 })];
	}

	/// <summary>Rejects edits on locked layers and when undo history is disabled.</summary>
	private void RequireEditable(IEnumerable<IGeoObject> objects)
	{
		// The undo check runs before the layer check, so disabled undo is reported even when a
		// layer is also locked.
		if (project!.Undo.MaxUndoSteps == 0)
		{
			throw new CadApiException("undo_disabled", "Enable Undo before editing through the API.");
		}

		// An object with no layer is treated as unlocked.
		if (objects.Any(o => o.Layer?.Locked == true))
		{
			throw new CadApiException("layer_locked", "An object belongs to a locked layer.");
		}
	}

	/// <summary>Rejects invalid geometry and checks its bounding box coordinates.</summary>
	private static void ValidateGeometry(IGeoObject obj)
	{
		if (!obj.HasValidData())
		{
			throw Invalid("Invalid geometry.");
		}

		// Passing both bounding-box corners through Point applies the same conversion checks used
		// for request coordinates to computed geometry.
		var box = obj.GetBoundingCube();
		Point(new Point3(box.Xmin, box.Ymin, box.Zmin));
		Point(new Point3(box.Xmax, box.Ymax, box.Zmax));
	}

	/// <summary>Commits a complete edit atomically; failed construction leaves no partial scene change.</summary>
	private void Atomic(Action action)
	{
		// The modified flag is captured before the edit and restored on failure, so a rejected
		// edit does not leave the document marked as changed.
		bool modified = project!.IsModified;
		try
		{
			project.Undo.ExecuteAtomic(action);
		}
		catch
		{
			project.IsModified = modified;
			throw;
		}
	}

	/// <summary>Post-edit UI refresh runs separately, keeping all CAD state atomic.</summary>
	private void Present(IFrame frame, IGeoObject[]? selection)
	{
		// Runs after the edit is committed and remembered. Exceptions are only traced, so a UI
		// failure cannot turn a completed edit into an error.
		try
		{
			if (selection != null)
			{
				frame.SelectedObjects = new GeoObjectList(selection);
			}

			frame.ActiveView.InvalidateAll();
		}
		catch (Exception ex)
		{
			Trace.WriteLine("[Automation presentation] " + ex);
		}
	}

	private void AddObjects(IEnumerable<IGeoObject> objects)
	{
		foreach (var obj in objects)
		{
			// The owner is checked after Add because the drawing may refuse an object. Throwing
			// here aborts the enclosing Atomic call.
			model!.Add(obj);
			if (!ReferenceEquals(obj.Owner, model))
			{
				throw new CadApiException("insertion_rejected", "The drawing rejected an object.");
			}
		}
	}

	/// <summary>Replaces selection without changing target, memory or geometry.</summary>
	public TS.Task<EditResult> SetSelectionAsync(EntityEditRequest request, CancellationToken cancellationToken = default) =>
		Dispatch(() =>
		{
			ArgumentNullException.ThrowIfNull(request);
			var frame = Current(true, false)!;
			// The "select:" prefix keeps a selection request from matching a stored result of
			// another kind that reuses the same operation ID.
			string fingerprint = "select:" + System.Text.Json.JsonSerializer.Serialize(request, LocalProtocol.Json);
			// Replay runs before ValidateTarget, so a retried operation still returns its stored
			// result after the revision has moved on.
			if (Replay(request.DocumentId, request.OperationId, fingerprint) is { } prior)
			{
				return prior;
			}

			ValidateTarget(request.DocumentId, request.ExpectedRevision);
			// allowEmpty lets an empty ID list clear the selection.
			var selected = ResolveEntities(request.EntityIds, 1000, true);
			var details = selected.Select(Describe).ToArray();
			// Order matters here: the same two objects in reverse order count as changed.
			bool changed = !(frame.SelectedObjects ?? new GeoObjectList()).Cast<IGeoObject>().SequenceEqual(selected);
			var old = (frame.SelectedObjects ?? new GeoObjectList()).Cast<IGeoObject>().ToArray();
			try
			{
				frame.SelectedObjects = new GeoObjectList(selected);
				// The frame may drop objects it cannot select, so the result is compared as a set.
				// On mismatch the old selection is restored.
				if (!(frame.SelectedObjects ?? new GeoObjectList()).Cast<IGeoObject>().ToHashSet().SetEquals(selected))
				{
					throw new CadApiException("selection_rejected", "CAD cannot select these objects in the active view.");
				}
			}
			catch
			{
				frame.SelectedObjects = new GeoObjectList(old);
				throw;
			}
			var result = new EditResult(Snapshot(), details, changed);
			Remember(request.OperationId, fingerprint, result);
			// The selection is already set, so Present only redraws.
			Present(frame, null);
			return result;
		}, cancellationToken);

	/// <summary>Appends polylines and/or circular arcs to the current layer.</summary>
	public TS.Task<EditResult> CreateCurvesAsync(CreateCurvesRequest request, CancellationToken cancellationToken = default) =>
		Dispatch(() =>
		{
			ArgumentNullException.ThrowIfNull(request);
			var frame = Current(true, false)!;
			string fingerprint = "curves:" + System.Text.Json.JsonSerializer.Serialize(request, LocalProtocol.Json);
			if (Replay(request.DocumentId, request.OperationId, fingerprint) is { } prior)
			{
				return prior;
			}

			ValidateTarget(request.DocumentId, request.ExpectedRevision);
			// Rejects early when the current layer is locked, since new curves go there by
			// default.
			if (project!.LayerList.Current?.Locked == true)
			{
				throw new CadApiException("layer_locked", "The current layer is locked.");
			}

			const int maximumPolylineVertices = 4096;
			// Both arrays must be present, even if one is empty, and together hold 1 to 1000
			// curves.
			if (request.Polylines == null || request.Arcs == null || request.Polylines.Length + request.Arcs.Length is < 1 or > 1000)
			{
				throw Invalid("Provide 1..1000 curves; unused arrays must be empty.");
			}

			var objects = new List<IGeoObject>();
			int polylineVertices = 0;
			foreach (var definition in request.Polylines)
			{
				// The vertex limit is a running total across all polylines. Three 2000-vertex
				// polylines pass at 2000 and 4000 but fail at 6000.
				if (definition?.Vertices == null || definition.Vertices.Length < (definition.Closed ? 3 : 2)
				|| definition.Vertices.Length > maximumPolylineVertices
				|| (polylineVertices += definition.Vertices.Length) > maximumPolylineVertices)
				{
					throw Invalid("Polylines require 2 (open) or 3 (closed) vertices; total limit is 4096.");
				}

				var points = definition.Vertices.Select(Point).ToArray();
				// Consecutive points closer than 1e-6 are rejected as degenerate segments.
				for (int i = 1; i < points.Length; i++)
				{
					if (points[i].Distance(points[i - 1]) <= 1e-6)
					{
						throw Invalid("Consecutive polyline vertices must differ.");
					}
				}
				// Closing is expressed by the Closed flag, so a closed polyline must not repeat
				// its first vertex.
				if (definition.Closed && points[0].Distance(points[^1]) <= 1e-6)
				{
					throw Invalid("Do not repeat the first vertex of a closed polyline.");
				}

				var polyline = Polyline.Construct();
				polyline.SetPoints(points, definition.Closed);
				objects.Add(polyline);
			}

			foreach (var definition in request.Arcs)
			{
				// Negative sweeps are allowed. The magnitude must lie strictly between 1e-6 and
				// 360 degrees.
				if (definition == null || !double.IsFinite(definition.SweepDegrees) || Math.Abs(definition.SweepDegrees) is <= 1e-6 or >= 360)
				{
					throw Invalid("Arc sweep must be nonzero and less than 360 degrees in magnitude.");
				}

				var center = Point(definition.Center);
				// The radius is the distance from center to start. Center (0,0,0) and start
				// (2,0,0) give radius 2.
				var radiusVector = Point(definition.Start) - center;
				var normal = Point(definition.Normal);
				var axis = new GeoVector(normal.x, normal.y, normal.z);
				if (radiusVector.Length <= 1e-6 || radiusVector.Length > 1e9 || axis.Length <= 1e-12)
				{
					throw Invalid("Arc radius and normal must be nonzero.");
				}
				axis.Norm();
				// After Norm, this dot product is the start vector's component along the normal.
				// The tolerance scales with the radius, so radius 2 allows 2e-8.
				if (Math.Abs(radiusVector * axis) > 1e-8 * radiusVector.Length)
				{
					throw Invalid("Arc start direction must be perpendicular to its normal.");
				}

				var ellipse = Ellipse.Construct();
				// The plane's first axis points at the start point, so angle 0 is the start. The
				// sweep is converted to radians, so 90 degrees becomes π/2.
				ellipse.SetArcPlaneCenterRadiusAngles(new Plane(center, radiusVector, axis ^ radiusVector), center, radiusVector.Length, 0, definition.SweepDegrees * Math.PI / 180);
				objects.Add(ellipse);
			}

			foreach (var obj in objects)
			{
				if (obj is IColorDef color)
				{
					color.ColorDef = project!.ColorList.Current;
				}
				// RequireEditable runs after SetDefaults, so it checks whatever layer the defaults
				// assign. Geometry is validated before anything is inserted.
				project!.SetDefaults(obj);
				ValidateGeometry(obj);
			}
			RequireEditable(objects);
			// Details are built before insertion. A rejected commit therefore produces no result.
			var details = objects.Select(Describe).ToArray();
			Atomic(() => AddObjects(objects));
			var result = new EditResult(Snapshot(), details, true);
			Remember(request.OperationId, fingerprint, result);
			Present(frame, request.SelectCreated ? objects.ToArray() : null);
			return result;
		}, cancellationToken);

	/// <summary>Translates selected top-level objects, or inserts translated copies.</summary>
	public TS.Task<EditResult> TranslateEntitiesAsync(TranslateEntitiesRequest request, CancellationToken cancellationToken = default) =>
		Dispatch(() =>
		{
			ArgumentNullException.ThrowIfNull(request);
			var frame = Current(true, false)!;
			string fingerprint = "translate:" + System.Text.Json.JsonSerializer.Serialize(request, LocalProtocol.Json);
			if (Replay(request.DocumentId, request.OperationId, fingerprint) is { } prior)
			{
				return prior;
			}

			ValidateTarget(request.DocumentId, request.ExpectedRevision);
			var objects = ResolveEntities(request.EntityIds, 1000, false);
			RequireEditable(objects);
			var delta = Point(request.Displacement);
			var vector = new GeoVector(delta.x, delta.y, delta.z);
			// A zero displacement is allowed only for copies, where it inserts duplicates in
			// place.
			if (!request.Copy && vector.Length <= 1e-6)
			{
				throw Invalid("Move displacement must be nonzero.");
			}

			var transform = ModOp.Translate(vector);
			// Every object is cloned, moved and validated before any scene change, so invalid
			// results abort the request with nothing modified.
			var prepared = objects.Select(o => { var copy = o.Clone(); copy.Modify(transform); ValidateGeometry(copy); return copy; }).ToArray();
			// Each detail comes from the moved clone. It is paired with the original object for a
			// move and with the clone itself for a copy.
			var details = prepared.Select((copy, i) => Describe(copy, request.Copy ? copy : objects[i])).ToArray();
			Atomic(() =>
			{
				if (request.Copy)
				{
					AddObjects(prepared);
				}
				else
				{
					foreach (var obj in objects)
					{
						// A move transforms the originals inside the atomic step. The prepared
						// clones served only for validation and details.
						obj.Modify(transform);
					}
				}
			});
			var result = new EditResult(Snapshot(), details, true);
			Remember(request.OperationId, fingerprint, result);
			Present(frame, request.SelectResult ? (request.Copy ? prepared : objects) : null);
			return result;
		}, cancellationToken);

	public TS.Task<EditResult> DeleteEntitiesAsync(EntityEditRequest request, CancellationToken cancellationToken = default) =>
		Dispatch(() =>
		{
			ArgumentNullException.ThrowIfNull(request);
			var frame = Current(true, false)!;
			string fingerprint = "delete:" + System.Text.Json.JsonSerializer.Serialize(request, LocalProtocol.Json);
			if (Replay(request.DocumentId, request.OperationId, fingerprint) is { } prior)
			{
				return prior;
			}

			ValidateTarget(request.DocumentId, request.ExpectedRevision);
			var objects = ResolveEntities(request.EntityIds, 1000, false);
			RequireEditable(objects);
			var details = objects.Select(Describe).ToArray();
			Atomic(() =>
			{
				foreach (var obj in objects)
				{
					// Removal is confirmed by checking that the object no longer belongs to the
					// model. A refusal aborts the whole atomic delete.
					model!.Remove(obj);
					if (ReferenceEquals(obj.Owner, model))
					{
						throw new CadApiException("deletion_rejected", "The drawing rejected removal of an object.");
					}
				}
			});
			var result = new EditResult(Snapshot(), details, true);
			Remember(request.OperationId, fingerprint, result);
			var removed = objects.ToHashSet();
			// The selection is rebuilt without the removed objects, so it does not keep references
			// to deleted entities.
			Present(frame, [.. (frame.SelectedObjects ?? new GeoObjectList()).Cast<IGeoObject>().Where(o => !removed.Contains(o))]);
			return result;
		}, cancellationToken);

	/// <summary>
	/// Lets a host that is not a FrameImpl install opened projects. BeginOpenDocument rejects such
	/// hosts when this is null.
	/// </summary>
	public Action<Project>? DocumentOpener { get; set; }

	/// <summary>
	/// CanActivate mirrors ActivateView: layouts always qualify, while model and animation views
	/// qualify only for the active model.
	/// </summary>
	private object InspectViews()
	{
		var frame = frameAccessor()!;
		return frame.AllViews
			.Where(v => v is ModelView || v is LayoutView || v is AnimatedView)
			.Select(v => new
			{
				Name = v.Name,
				Kind = v is ModelView ? "model" : v is AnimatedView ? "animation" : "layout",
				Active = ReferenceEquals(frame.ActiveView, v),
				Model = v.Model?.Name,
				CanActivate = v is LayoutView || ReferenceEquals(v.Model, project!.GetActiveModel()),
				PaperWidth = (v as LayoutView)?.Layout.PaperWidth,
				PaperHeight = (v as LayoutView)?.Layout.PaperHeight,
			})
			.ToArray();
	}

	/// <summary>
	/// A null name picks the first candidate. A given name must match exactly one view, and
	/// SingleOrDefault throws on duplicates. Returning an empty array leaves the selection
	/// unchanged.
	/// </summary>
	private IGeoObject[] ActivateView(ActivateViewParameters p)
	{
		if (p.Kind is not ("model" or "layout" or "animation"))
		{
			throw Invalid("kind must be model, layout or animation.");
		}

		if (p.Kind == "layout" && string.IsNullOrWhiteSpace(p.Name))
		{
			throw Invalid("Specify a layout name from query kind=views.");
		}

		var frame = frameAccessor()!;
		var candidates = frame.AllViews.Where(v => p.Kind == "model"
			? v is ModelView && ReferenceEquals(v.Model, project!.GetActiveModel())
			: p.Kind == "layout"
				? v is LayoutView
				: v is AnimatedView && ReferenceEquals(v.Model, project!.GetActiveModel()));
		var view = (p.Name == null ? candidates.FirstOrDefault() : candidates.SingleOrDefault(v => v.Name == p.Name))
			?? throw Invalid("View not found. Query kind=views for current names.");
		frame.ActiveView = view;
		if (p.ZoomToFit)
		{
			view.ZoomTotal(1.05);
		}

		return [];
	}

	/// <summary>Opens an existing native drawing after validation.</summary>
	private async TS.Task<EditResult> OpenDocumentAsync(OperationRequest request, CancellationToken ct)
	{
		// Two stages: Dispatch runs the synchronous checks and returns the open task, and the
		// second await waits on it. Cancellation ends only the wait, not an open already in
		// progress.
		var opening = await Dispatch(() => BeginOpenDocument(request), ct).ConfigureAwait(false);
		return await opening.WaitAsync(ct).ConfigureAwait(false);
	}

	private TS.Task<EditResult> BeginOpenDocument(OperationRequest request)
	{
		// Document opens require a D-format UUID, which is stricter than the other edits.
		if (!Guid.TryParseExact(request.OperationId, "D", out _))
		{
			throw Invalid("operationId must be a UUID in D format.");
		}

		string fingerprint = System.Text.Json.JsonSerializer.Serialize(request, LocalProtocol.Json);
		// A repeated operation ID with an identical request gets the same task. Different content
		// under that ID is a conflict.
		if (documentOpens.TryGetValue(request.OperationId, out var existing))
		{
			if (fingerprint != existing.Item1)
			{
				throw new CadApiException("operation_conflict", "operationId already belongs to another open request.");
			}

			return existing.Item2;
		}

		// The ID must not already belong to a completed edit, file work, launch or job.
		if (completed.ContainsKey(request.OperationId) || fileWork.ContainsKey(request.OperationId) || launched.ContainsKey(request.OperationId)
			|| jobs.Values.Any(j => j.Request.OperationId == request.OperationId))
		{
			throw new CadApiException("operation_conflict", "operationId already belongs to another operation.");
		}

		// Only one open may run at a time, and the registry is capped at 128 entries for the
		// lifetime of the service.
		if (documentOpens.Values.Any(o => !o.Item2.IsCompleted))
		{
			throw new CadApiException("cad_busy", "A drawing is already being opened.");
		}

		if (documentOpens.Count >= 128)
		{
			throw new CadApiException("operation_limit", "Restart this CAD window after 128 document-open operations.");
		}

		var parameters = Parameters<OpenDocumentParameters>(request);
		if (string.IsNullOrWhiteSpace(parameters.FilePath) || !Path.IsPathFullyQualified(parameters.FilePath))
		{
			throw Invalid("filePath must be an absolute path.");
		}

		// The extension check runs on the normalized full path.
		string path = Path.GetFullPath(parameters.FilePath);
		if (!path.EndsWith(".jdc", StringComparison.OrdinalIgnoreCase) && !path.EndsWith(".jdc.json", StringComparison.OrdinalIgnoreCase))
		{
			throw new CadApiException("unsupported_format", "document.open supports native .jdc and .jdc.json drawings.");
		}

		if (!File.Exists(path))
		{
			throw new CadApiException("file_not_found", "The requested drawing does not exist.");
		}

		var frame = frameAccessor() ?? throw new CadApiException("cad_closed", "The CAD frame is unavailable.");
		if (DocumentOpener == null && frame is not FrameImpl)
		{
			throw new CadApiException("unsupported_host", "This host cannot replace the current document.");
		}

		// Whether a document is open is captured before the idle check. That decides which target
		// rules apply below.
		bool hasDocument = uiAvailable();
		if (!uiIdle())
		{
			throw new CadApiException("cad_busy", "Finish the current dialog first.");
		}

		if (hasDocument)
		{
			Current(true, true);
			ValidateTarget(request.DocumentId, request.ExpectedRevision);
			if (project!.IsModified)
			{
				throw new CadApiException("unsaved_changes", "Save the current drawing before opening another one.");
			}
		}
		else if (request.DocumentId != "" || request.ExpectedRevision != 0L)
		{
			throw new CadApiException("document_changed", "No drawing is open. Use documentId empty and expectedRevision 0.");
		}

		var previous = frame.Project;
		// RunContinuationsAsynchronously keeps awaiting code from running inline when
		// ReadAndInstallDocument completes the task.
		var completion = new TS.TaskCompletionSource<EditResult>(TS.TaskCreationOptions.RunContinuationsAsynchronously);
		// The task is registered before reading starts, so a concurrent retry with the same ID
		// receives it instead of starting a second open.
		documentOpens.Add(request.OperationId, (fingerprint, completion.Task));
		ReadAndInstallDocument(path, request, previous, hasDocument, completion);
		return completion.Task;
	}
}
