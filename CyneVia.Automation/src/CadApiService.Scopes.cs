/*
 * Nested helper classes for CadApiService that hold captured state and the predicate or conversion
 * methods used by LINQ queries and by the file-output and worker-job paths. Lambdas is a stateless
 * singleton of reusable predicates and converters. Each Scope class carries public fields that the
 * caller sets before its methods run. StartOperationScope.Start checks a worker operation request,
 * returns an existing job for a repeated operation id, prunes finished jobs and launches the
 * worker. FileCommitScope and FileFailureScope share one FileOutputScope and move a file job
 * either to completed or to failed or cancelled.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.Json;
using System.Threading;
using CyneVia.Api;
using RalveLin;
using RalveLin.Actions;
using RalveLin.Attribute;
using RalveLin.GeoObject;
using RalveLin.SheetMetal;

namespace CyneVia.Automation;

public sealed partial class CadApiService : ICadAutomationApi, IDisposable
{
	/// <summary>
	/// Stateless holder whose single shared Instance supplies method-group delegates such as
	/// Lambdas.Instance.IsPending.
	/// </summary>
	private sealed class Lambdas
	{
		public static readonly Lambdas Instance = new Lambdas();

		internal int ParameterCount(ConstructorInfo c)
		{
			return c.GetParameters().Length;
		}

		/// <summary>
		/// Discards the plane, distances and clip flags and returns only whether ReadSectionPlane
		/// succeeded.
		/// </summary>
		internal bool HasSectionPlane(Block b)
		{
			Plane plane = default(Plane);
			double frontDistance = default(double);
			double rearDistance = default(double);
			bool frontClip = default(bool);
			bool rearClip = default(bool);
			bool baseClip = default(bool);
			return AutomationDirectEditing.ReadSectionPlane(b, out plane, out frontDistance, out rearDistance, out frontClip, out rearClip, out baseClip);
		}

		internal bool IsNotCurve(IGeoObject o)
		{
			return !(o is ICurve);
		}

		/// <summary>
		/// Same test as HasSectionPlane: all out values are discarded and only the success flag is
		/// returned.
		/// </summary>
		internal bool IsSectionPlaneBlock(Block b)
		{
			Plane plane = default(Plane);
			double frontDistance = default(double);
			double rearDistance = default(double);
			bool frontClip = default(bool);
			bool rearClip = default(bool);
			bool baseClip = default(bool);
			return AutomationDirectEditing.ReadSectionPlane(b, out plane, out frontDistance, out rearDistance, out frontClip, out rearClip, out baseClip);
		}

		/// <summary>
		/// Only "running" and "ready" count as pending, and Start refuses a new job once four jobs
		/// are pending.
		/// </summary>
		internal bool IsPending(WorkJob j)
		{
			string state = j.Info.State;
			return state == "running" || state == "ready";
		}

		internal long TextLength(string g)
		{
			return g.Length;
		}

		/// <summary>
		/// These four terminal states mark jobs that Start may remove when pruning the job table.
		/// </summary>
		internal bool IsFinished(KeyValuePair<string, WorkJob> p)
		{
			string state = p.Value.Info.State;
			return state == "committed" || state == "failed" || state == "cancelled" || state == "completed";
		}

		internal int PaperObjectCount(Layout l)
		{
			return l.PaperModel.Count;
		}

		/// <summary>
		/// One entry per paper-space object, with its position in the paper model as Index. The
		/// Text, Line and Dimension parts are filled only when the object is of that type and stay
		/// null otherwise. Dimension text is read only for angle dimensions.
		/// </summary>
		internal object DescribeLayout(Layout l)
		{
			return new
			{
				Name = l.Name,
				Objects = l.PaperModel.Cast<IGeoObject>().Select((IGeoObject o, int index) => new
				{
					Index = index,
					Type = o.GetType().Name,
					Layer = ((ILayer)o).Layer?.Name,
					Bounds = Bounds(o),
					Text = (o is Text text) ? new
					{
						Text = text.TextString,
						Location = ToPoint(text.Location),
						Size = text.TextSize,
						Font = text.Font
					} : null,
					Line = (o is Line line) ? new LineDefinition(ToPoint(line.StartPoint), ToPoint(line.EndPoint)) : null,
					Dimension = (o is Dimension d) ? new
					{
						Type = d.DimType.ToString(),
						Points = Enumerable.Range(0, d.PointCount).Select((int i) => ToPoint(d.GetPoint(i))).ToArray(),
						Text = (d.DimType == Dimension.EDimType.Angle) ? d.GetDimText(0) : null,
						LineReference = ToPoint(d.DimLineRef),
						Scale = d.ValueScaleFactor
					} : null
				}).ToArray()
			};
		}

		internal string SourceId((string Id, string Data) p)
		{
			return p.Id;
		}

		/// <summary>
		/// A payload that deserializes to null or to something that is not an IGeoObject raises an
		/// invalid-request error.
		/// </summary>
		internal IGeoObject ParseSource((string Id, string Data) p)
		{
			return JsonSerialize.FromString(p.Data) as IGeoObject ?? throw Invalid("Invalid source geometry.");
		}

		/// <summary>
		/// A Solid passes through unchanged and a Shell is wrapped with MakeSolid. A null result
		/// means the shell did not close, and any other type is rejected.
		/// </summary>
		internal IGeoObject ToChamferSolid(IGeoObject o)
		{
			if (!(o is Solid))
			{
				Shell shell = o as Shell;
				if (shell == null)
				{
					throw Invalid("Chamfer returned unsupported geometry.");
				}
				IGeoObject solid = Solid.MakeSolid(shell);
				if (solid == null)
				{
					throw Invalid("Chamfer is not a closed solid.");
				}
				o = solid;
			}
			return o;
		}

		/// <summary>
		/// Each value goes to Number with its bounds: 1E-06..1E+09 for Length and Radius, and
		/// ±1E+09 for the angle in degrees.
		/// </summary>
		internal SheetMetalProfileStep ToProfileStep(SheetStep s)
		{
			return new SheetMetalProfileStep
			{
				Length = Number(s.Length, 1E-06, 1E+09),
				Angle = Number(s.AngleDegrees, -1E+09, 1E+09),
				Radius = Number(s.Radius, 1E-06, 1E+09)
			};
		}
	}

	/// <summary>
	/// Fields are assigned by the caller before any predicate is passed to a query.
	/// </summary>
	private sealed class FormatScope
	{
		public string format;

		public string path;

		public CadApiService service;

		internal bool IsFormat((string Format, string[] Export, bool File, string Reason) f)
		{
			return f.Format == format;
		}

		/// <summary>
		/// Matches a running file job whose target path equals path, ignoring case.
		/// </summary>
		internal bool IsRunningOnPath(FileWork j)
		{
			return j.Info.State == "running" && string.Equals(j.Info.FilePath, path, StringComparison.OrdinalIgnoreCase);
		}

		internal bool ShowsModel(ModelView v)
		{
			return v.Model == service.model;
		}
	}

	/// <summary>
	/// State for one file output job, shared by the commit and failure paths. materialCommitted
	/// records that the staged material file has already reached its destination.
	/// </summary>
	private sealed class FileOutputScope
	{
		public CadApiService service;

		public FileWork job;

		public CancellationTokenSource deadline;

		public string stagedMaterial;

		public string material;

		public bool materialCommitted;

		public string staged;
	}

	private sealed class FileCommitScope
	{
		public FileOutputArtifact[] additional;

		public FileWorkerOutput result;

		public long bytes;

		public string hash;

		public FileOutputScope output;

		/// <summary>
		/// Runs its checks in this order before anything moves: deadline not expired, document
		/// current, target revision valid, document version and filename unchanged, format still
		/// allowed, destination stamp unchanged. Any failure throws and leaves the destination
		/// untouched.
		/// </summary>
		internal bool Commit()
		{
			output.deadline.Token.ThrowIfCancellationRequested();
			output.service.Current(true, output.job.Info.Kind == "save");
			output.service.ValidateTarget(output.job.Info.DocumentId, output.job.Info.SourceRevision);
			if (output.job.SourceVersion != output.service.fileDocumentVersion || output.job.OriginalName != output.service.project.FileName)
			{
				throw new CadApiException("revision_conflict", "Drawing or saved filename changed during output. Destination was not committed.");
			}
			output.service.RequireFileFormat(output.job.Info.Format);
			if (TargetStamp(output.job.Info.FilePath) != output.job.TargetStamp)
			{
				throw new CadApiException("destination_changed", "Destination changed during output. It was not overwritten.");
			}
			if (File.Exists(output.job.Info.FilePath))
			{
				// An exclusive open fails while another handle holds the destination, so the move
				// is not attempted on a file that is in use.
				using (new FileStream(output.job.Info.FilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
				{
				}
			}
			if (additional.Length != 0)
			{
				// overwrite is false, so an existing material file makes this throw before the
				// main file moves.
				File.Move(output.stagedMaterial, output.material, overwrite: false);
				output.materialCommitted = true;
			}
			// Whether an existing destination is replaced depends on the job's Overwrite flag.
			File.Move(output.staged, output.job.Info.FilePath, output.job.Overwrite);
			List<string> warnings = result.Warnings.ToList();
			// The job is marked completed before the save notification, so a failing notification
			// cannot undo a finished save. It only adds a warning.
			output.job.Info = output.job.Info with
			{
				State = "completed",
				Bytes = bytes,
				Sha256 = hash,
				DocumentSaved = (output.job.Info.Kind == "save"),
				Warnings = warnings.ToArray(),
				AdditionalFiles = additional
			};
			if (output.job.Info.Kind == "save")
			{
				try
				{
					output.service.project.AcceptCompletedFileSave(output.job.Info.FilePath);
				}
				catch (Exception ex)
				{
					warnings.Add("File saved; a presentation notification failed: " + ex.Message);
				}
			}
			// Warnings were copied with ToArray above, so the list is stored again to include any
			// notification warning.
			output.job.Info = output.job.Info with
			{
				Warnings = warnings.ToArray()
			};
			return true;
		}
	}

	private sealed class FileFailureScope
	{
		public Exception ex;

		public FileOutputScope output;

		/// <summary>
		/// Returns false and changes nothing when the job already completed. Otherwise it records
		/// the mapped error and returns true.
		/// </summary>
		internal bool Fail()
		{
			if (output.job.Info.State == "completed")
			{
				return false;
			}
			// FileError gets the exception, the caller's cancellation flag and the deadline flag.
			// Only the error code "cancelled" yields the cancelled state; every other code yields
			// failed.
			FileOutputError error = FileError(ex, output.job.Cancellation.IsCancellationRequested, output.deadline.IsCancellationRequested);
			output.job.Info = output.job.Info with
			{
				State = ((error.Code == "cancelled") ? "cancelled" : "failed"),
				Error = error
			};
			return true;
		}
	}

	private sealed class SolidSelectionScope
	{
		public Dictionary<string, IGeoObject> objects;

		/// <summary>
		/// Needs 2..100 distinct ids; for example ["a","a"] fails the distinct check. Each id must
		/// resolve to a Solid with exactly one shell and no open edges except poles, and an unknown
		/// id throws too.
		/// </summary>
		internal IGeoObject[] ClosedSolids(string[] ids)
		{
			if (ids == null || ids.Length < 2 || ids.Length > 100 || ids.Distinct().Count() != ids.Length)
			{
				throw Invalid("Select 2..100 distinct closed solids.");
			}
			return ids.Select((string id) =>
			{
				if (objects.TryGetValue(id, out IGeoObject value) && value is Solid solid && solid.Shells.Length == 1 && solid.Shells[0].OpenEdgesExceptPoles.Length == 0)
				{
					return value;
				}
				throw Invalid("Select closed single-shell solids.");
			}).ToArray();
		}
	}

	private sealed class StartOperationScope
	{
		public StartOperationRequest request;

		public CadApiService service;

		internal JobInfo Start()
		{
			OperationRequestScope scope = new OperationRequestScope();
			ArgumentNullException.ThrowIfNull(request, "request");
			ArgumentNullException.ThrowIfNull(request.Request, "request.Request");
			scope.r = request.Request;
			// Operations registered as "worker-data" skip the editability checks and call Current
			// with false.
			bool dataOnly = AllOperations.Any(scope.IsWorkerData);
			service.Current(!dataOnly, false);
			// The signature serializes the whole request, timeout included, so a retry changes it
			// if any field differs.
			string signature = "job:" + JsonSerializer.Serialize(request, LocalProtocol.Json);
			if (scope.r.DocumentId != service.documentId)
			{
				throw new CadApiException("document_changed", "Target drawing changed.");
			}
			if (!Guid.TryParseExact(scope.r.OperationId, "D", out var _))
			{
				throw Invalid("operationId must be a UUID.");
			}
			// An id already used by a completed, launched or document-open operation cannot start
			// a job.
			if (service.completed.ContainsKey(scope.r.OperationId) || service.launched.ContainsKey(scope.r.OperationId) || service.documentOpens.ContainsKey(scope.r.OperationId))
			{
				throw new CadApiException("operation_conflict", "operationId was used by another operation.");
			}
			// A repeat with the same id and signature returns the existing job's info. This
			// happens before revision and permission checks, so retries stay idempotent.
			WorkJob existing = service.jobs.Values.FirstOrDefault(scope.HasSameOperationId);
			if (existing != null)
			{
				if (existing.Signature != signature)
				{
					throw new CadApiException("operation_conflict", "operationId was reused with different parameters.");
				}
				return existing.Info;
			}
			service.ValidateTarget(scope.r.DocumentId, scope.r.ExpectedRevision);
			service.RequirePermission(scope.r.Operation);
			if (!dataOnly)
			{
				service.RequireEditable(Array.Empty<IGeoObject>());
			}
			int timeoutSeconds = request.TimeoutSeconds;
			if (timeoutSeconds < 1 || timeoutSeconds > 1800)
			{
				throw Invalid("TimeoutSeconds must be 1..1800.");
			}
			// Any Execution starting with "worker" qualifies, "worker-data" included.
			if (!AllOperations.Any(scope.IsWorker))
			{
				throw new CadApiException("unsupported_operation", "Operation is not a registered worker operation.");
			}
			if (Enumerable.Count(service.jobs.Values, Lambdas.Instance.IsPending) >= 4)
			{
				throw new CadApiException("job_limit", "Commit or cancel existing jobs (maximum 4 pending). ");
			}
			string[] sourceIds;
			try
			{
				sourceIds = CadApiService.WorkerSources(scope.r);
			}
			catch (JsonException ex)
			{
				throw Invalid(ex.Message);
			}
			// measure.contour and section.generate may take up to 1001 sources; every other
			// operation takes up to 100.
			IGeoObject[] sources = service.ResolveEntities(sourceIds, (!(scope.r.Operation == "measure.contour") && !(scope.r.Operation == "section.generate")) ? 100 : 1001, true);
			if (!dataOnly)
			{
				service.RequireEditable(sources);
			}
			// An operation with no sources still needs the current layer to be unlocked when it is
			// not data-only.
			if (!dataOnly && sources.Length == 0 && (service.project.LayerList.Current?.Locked ?? false))
			{
				throw new CadApiException("layer_locked", "Current layer is locked.");
			}
			string hatchStyleData = null;
			if (scope.r.Operation == "annotation.hatch")
			{
				string style = CadApiService.Parameters<HatchParameters>(scope.r).Style;
				// A named style must exist. Without a name the current style is used, and a null
				// current style is rejected just below.
				HatchStyle hatchStyle = ((style != null) ? (service.project.HatchStyleList.Find(style) ?? throw Invalid("Unknown hatch style.")) : service.project.HatchStyleList.Current);
				if (hatchStyle == null)
				{
					throw Invalid("Choose a hatch style first.");
				}
				hatchStyleData = JsonSerialize.ToString(hatchStyle);
			}
			CadApiService.WorkerInput input = new CadApiService.WorkerInput(scope.r, sourceIds, (from o in sources
				select JsonSerialize.ToString(o)).ToArray(), hatchStyleData);
			// Sums the character counts of all serialized sources against 100,000,000.
			if (Enumerable.Sum(input.Geometry, new Func<string, long>(Lambdas.Instance.TextLength)) > 100000000)
			{
				throw Invalid("Worker source geometry exceeds the 100 MB text limit.");
			}
			string jobId = Guid.NewGuid().ToString("D");
			// The job starts as "running" with stage "queued" and records the revision current at
			// submission.
			WorkJob job = new WorkJob
			{
				Info = new JobInfo(jobId, service.documentId, service.revision, scope.r.Operation, "running", "queued", 0, null, null),
				Request = scope.r,
				Signature = signature,
				SourceIds = sourceIds
			};
			// Removes up to jobs.Count − 28 finished jobs, in enumeration order. With 30 jobs of
			// which 5 are finished, 2 are removed and the new job makes 29. The list is copied
			// with ToArray first so that removal does not change the dictionary while it is being
			// enumerated.
			foreach (KeyValuePair<string, WorkJob> item in service.jobs.Where(Lambdas.Instance.IsFinished).Take(Math.Max(0, service.jobs.Count - 28)).ToArray())
			{
				service.jobs.Remove(item.Key);
			}
			service.jobs.Add(jobId, job);
			service.RunWorkerAsync(job, input, request.TimeoutSeconds);
			return job.Info;
		}
	}

	/// <summary>
	/// r must be set before any predicate is used.
	/// </summary>
	private sealed class OperationRequestScope
	{
		public OperationRequest r;

		internal bool IsWorkerData(OperationInfo o)
		{
			return o.Name == r.Operation && o.Execution == "worker-data";
		}

		internal bool HasSameOperationId(WorkJob j)
		{
			return j.Request.OperationId == r.OperationId;
		}

		internal bool IsWorker(OperationInfo o)
		{
			return o.Name == r.Operation && o.Execution.StartsWith("worker");
		}
	}

	private sealed partial class CommitJobScope
	{
		public CommitJobRequest request;

		public CadApiService service;
	}

	private sealed partial record WorkspaceResult
	{
		/// <summary>
		/// Allows positional deconstruction into objects, consumed ids and optional data.
		/// </summary>
		public void Deconstruct(out IGeoObject[] Objects, out string[] Consumed, out JsonElement? Data)
		{
			Objects = this.Objects;
			Consumed = this.Consumed;
			Data = this.Data;
		}
	}
}
