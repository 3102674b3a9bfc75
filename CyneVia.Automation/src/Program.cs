/*
 * Part of the CAD automation service that covers coordinate checks, teardown, fill styling and,
 * mostly, file save and export. A save or export request is checked on the dispatch path and
 * snapshotted into bytes. It is then registered in fileWork under its operationId and handed to
 * RunFileAsync, so the caller gets a "running" FileOperationInfo at once and polls or cancels it
 * by that ID. ExecuteFileWorker is the other end of that path: it rebuilds a project from the
 * snapshot file and writes the staged output. It returns notes or an error code instead of
 * throwing.
 */
using System.Drawing;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Threading;
using CyneVia.Api;
using RalveLin;
using RalveLin.GeoObject;
using RalveLin.Attribute;
using Path = System.IO.Path;

namespace CyneVia.Automation;

public sealed partial class CadApiService : ICadAutomationApi, IDisposable
{
 /// <summary>
 /// Converts an API point into a GeoPoint, rejecting null, NaN or infinite components and any axis
 /// beyond ±1e9. For example, X = 2e9 fails while X = -1e9 passes.
 /// </summary>
 static RalveLin.GeoPoint Point(Point3 p)
 {
 if(p is null||!double.IsFinite(p.X)||!double.IsFinite(p.Y)||!double.IsFinite(p.Z)||Math.Abs(p.X)>1e9||Math.Abs(p.Y)>1e9||Math.Abs(p.Z)>1e9)throw Invalid("Coordinates must be finite WCS millimetres within +/-1000000000.");
 return new(p.X,p.Y,p.Z);}
 /// <summary>
 /// Every argument failure in this class carries the "invalid_argument" code, so clients can branch
 /// on the code rather than the message.
 /// </summary>
 static CadApiException Invalid(string message)=>new("invalid_argument",message);

 /// <summary>
 /// Cancels pending input and clears highlighting before detaching, so no prompt stays tied to a
 /// model that is being replaced. Project handlers are removed only when a project exists.
 /// </summary>
 void Unhook()
 {
 CancelActiveInput("document_changed");ClearContourHighlight();
 if(model is null)return;
 model.GeoObjectAddedEvent-=Changed;model.GeoObjectRemovedEvent-=Changed;model.GeoObjectsAddedEvent-=ChangedMany;
 model.GeoObjectsRemovedEvent-=ChangedMany;model.GeoObjectDidChangeEvent-=ChangedObject;
 if(project is not null)project.LayerList.LayerStateChangedEvent-=LayerChanged;
 if(project!=null){project.ProjectModifiedEvent-=FileDocumentChanged;project.ProjectSavedEvent-=FileDocumentChanged;}
 }
 /// <summary>
 /// Cancels every file and job token before Unhook and before the collections and model references
 /// are dropped.
 /// </summary>
 public void Dispose(){foreach(var job in fileWork.Values)job.Cancellation.Cancel();foreach(var job in jobs.Values)job.Cancellation.Cancel();disposed=true;Unhook();inputSessions.Clear();activeInput=null;completed.Clear();entityHandles.Clear();handles = new();project=null;model=null;}
 public Func<string,bool>? FileExportPermissionEvaluator{get;set;}
 /// <summary>
 /// Counts project modifications and saves; each file job stores this value as SourceVersion when
 /// it starts.
 /// </summary>
 void FileDocumentChanged(Project currentProject)=>fileDocumentVersion++;
 public Task<FileFormatInfo[]> GetFileFormatsAsync(CancellationToken cancellationToken=default)=>Dispatch(DescribeFileFormats,cancellationToken);
 /// <summary>
 /// Every listed format is reported as readable; when output is not allowed, the entry carries
 /// "license_required" and a denial for "file.output.&lt;format&gt;".
 /// </summary>
 FileFormatInfo[] DescribeFileFormats()=>FileFormats.Select(f=>{bool a=FileFormatAllowed(f.Format);return new FileFormatInfo(f.Format,f.Extensions,f.CanSave,true,a,f.Summary,a?null:"license_required",a?null:Denial("exchange","file.output."+f.Format));}).ToArray();
 /// <summary>
 /// Both evaluators must allow the format, and a missing project-level evaluator counts as allowed.
 /// Any exception while evaluating, including invoking an unset FileExportPermissionEvaluator,
 /// yields false.
 /// </summary>
 bool FileFormatAllowed(string format){try{return FileExportPermissionEvaluator(format)&&(Project.ExportFormatPermissionEvaluator?.Invoke(format)??true);}catch{return false;}}
 void RequireFileFormat(string format){if(!FileFormatAllowed(format))throw LicenseError("exchange","file.output."+format);}
 /// <summary>
 /// After the project's normalization, "stp" becomes "step" and "json" becomes "jdc.json"; any
 /// other result passes through unchanged.
 /// </summary>
 static string FileFormat(string format)=>Project.NormalizeExportFormat(format)switch{"stp"=>"step","json"=>"jdc.json",var f=>f};
 /// <summary>
 /// The serialized request becomes the idempotency signature, so a retry with the same operationId
 /// must repeat every field exactly. Saving passes no entity IDs, base point or IFC options.
 /// </summary>
 public Task<FileOperationInfo> SaveDocumentAsync(SaveDocumentRequest request,CancellationToken cancellationToken=default)=>Dispatch(()=>{ArgumentNullException.ThrowIfNull(request);return StartFile(request.DocumentId,request.ExpectedRevision,request.OperationId,request.FilePath,request.Format,request.Overwrite,request.TimeoutSeconds,null,null,null,true,JsonSerializer.Serialize(request,LocalProtocol.Json));},cancellationToken);
 public Task<FileOperationInfo> ExportDocumentAsync(ExportDocumentRequest request,CancellationToken cancellationToken=default)=>Dispatch(()=>{ArgumentNullException.ThrowIfNull(request);return StartFile(request.DocumentId,request.ExpectedRevision,request.OperationId,request.FilePath,request.Format,request.Overwrite,request.TimeoutSeconds,request.EntityIds,request.BasePoint,request.Ifc,false,JsonSerializer.Serialize(request,LocalProtocol.Json));},cancellationToken);
 FileOperationInfo StartFile(string id,long expected,string operationId,string path,string format,bool overwrite,int seconds,string[]? ids,Point3? origin,IfcFileOptions? ifc,bool saving,string signature)
 {
 // The "save:" or "export:" prefix keeps a save and an export with identical JSON from matching
 // each other.
 var frame=Current(true,saving);signature=(saving?"save:":"export:")+signature;
 if(!Guid.TryParseExact(operationId,"D",out _))throw Invalid("operationId must be a UUID in D format.");
 // A retry with the same operationId and signature returns the stored job info without starting
 // new work; a different signature is a conflict.
 if(fileWork.TryGetValue(operationId,out var existing)){if(existing.Signature!=signature)throw new CadApiException("operation_conflict","This operationId belongs to a different file request.");return existing.Info;}
 if(Replay(id,operationId,"file:"+signature)!=null)throw new CadApiException("operation_conflict","Operation ID already used.");
 ValidateTarget(id,expected);format=FileFormat(format);
 // A default entry with a null Format means the format is unknown; a known format may still be
 // export-only.
 var f=FileFormats.SingleOrDefault(x=>x.Format==format);if(f.Format==null||(saving&&!f.CanSave))throw new CadApiException("unsupported_format","Use cad_get_file_formats; save and export support different formats.");
 RequireFileFormat(format);
 if(seconds<1||seconds>1800)throw Invalid("timeoutSeconds must be 1..1800.");
 // fileWork also serves as the retry history, so new operations stop once it holds 128 entries,
 // whatever their state.
 if(fileWork.Count>=128)throw new CadApiException("file_operation_limit","Restart this CAD window after completing pending file operations (128-operation retry history).");
 // IFC options are accepted only for IFC output, with one of three output names and a name of at
 // most 512 characters.
 if(ifc is not null&&format!="ifc")throw Invalid("ifc options apply only to IFC export.");if(ifc is not null&&(ifc.Output is not("ifc4Advanced" or "ifc4Faceted" or "ifc2x3Faceted") ||
 ifc.Name!=null&&ifc.Name.Length>512))throw Invalid("Invalid IFC output or name (maximum 512 characters).");
 // Without a base point, the world origin is used and coordinates stay in WCS.
 if(origin is not null&&ids is null)throw Invalid("basePoint requires explicit entityIds; whole drawings retain WCS coordinates.");if(origin is not null&&format is not ("jdc" or "jdc.json" or "dwg" or "dxf" or "svg" or "ifc"))throw Invalid("basePoint is supported only for JDC/JSON/DWG/DXF insertion base, SVG origin, or IFC component origin.");var basePoint=origin is null?RalveLin.GeoPoint.Origin:Point(origin);
 path=ValidateOutputPath(path,f.Extensions);
 // Both paths are full paths compared case-insensitively, so "C:\A.dwg" and "c:\a.DWG" count as
 // the same file.
 if(!saving&&!string.IsNullOrWhiteSpace(project.FileName)&&string.Equals(path,Path.GetFullPath(project.FileName),StringComparison.OrdinalIgnoreCase))throw new CadApiException("active_document_target","Use SaveDocument for the current drawing file; export must use another path.");
 if(fileWork.Values.Any(j=>j.Info.State=="running"&&string.Equals(j.Info.FilePath,path,StringComparison.OrdinalIgnoreCase)))throw new CadApiException("file_busy","Another file operation is writing this destination.");
 // The stamp taken here is stored on the job; without overwrite=true, any existing file is
 // refused.
 var target=TargetStamp(path);if(!overwrite&&target!="missing")throw new CadApiException("file_exists","Destination exists. Explicit overwrite=true is required.");
 if(File.Exists(path)&&(File.GetAttributes(path)&FileAttributes.ReadOnly)!=0)throw new CadApiException("access_denied","Destination is read-only.");
 byte[] snapshot;
 // A whole-project snapshot comes straight from the project; a selection allows up to 1000
 // top-level IDs and is re-based on basePoint before it is serialized.
 if(ids==null)snapshot=project.CaptureFileOutputSnapshot(saving);else{var selected=ResolveEntities(ids,1000,false);if(selected.Length==0)throw Invalid("entityIds must contain 1..1000 explicit top-level IDs, or be null for the whole project.");snapshot=Project.CreateFileExportSelection(model,new GeoObjectList(selected),basePoint).CreateBackupSnapshot();}
 var snapshotInfo=Snapshot();
 // The job records the document version, the current file name and the target stamp from the
 // moment of submission.
 var job=new FileWork{Info=new(operationId,id,snapshotInfo.Revision,saving?"save":"export",path,format,"running",false,null,null,null,null),Signature=signature,SourceVersion=fileDocumentVersion,OriginalName=project.FileName,Overwrite=overwrite,TargetStamp=target};
 fileWork.Add(operationId,job);
 // The background colour is taken from the active model view, or from any view of this model, and
 // defaults to white; it travels to the worker as ARGB.
 var view=frame.ActiveView as ModelView??frame.AllViews.OfType<ModelView>().FirstOrDefault(v=>v.Model==model);
 var background=(view?.BackgroundColor??Color.White).ToArgb();
 // RunFileAsync is not awaited, so the returned info still says "running"; progress is read
 // through GetFileOperationAsync.
 RunFileAsync(job,snapshot,ifc,origin,background,seconds);
 return job.Info;}
 static string ValidateOutputPath(string path,string[] extensions)
 {
 // Paths must be fully qualified and must not use the \\?\ or \\.\ device prefixes.
 if(string.IsNullOrWhiteSpace(path)||!Path.IsPathFullyQualified(path)||path.StartsWith(@"\\?\")||path.StartsWith(@"\\.\"))throw Invalid("filePath must be an absolute normal Windows file path, not a device path.");
 // Past the root, a colon or any segment that is empty, ends in a space or dot, or holds invalid
 // characters is rejected. A reserved device name is also rejected with or without an extension,
 // so "NUL.txt" and "COM1.dxf" fail while "CONSOLE.txt" passes. Exceptions from the path APIs
 // become invalid_argument.
 try{path=Path.GetFullPath(path);var relative=path[(Path.GetPathRoot(path)!).Length..];if(relative.Contains(':')||relative.Split(Path.DirectorySeparatorChar,Path.AltDirectorySeparatorChar).Any(p=>p.Length==0||p.EndsWith(' ')||p.EndsWith('.')||p.IndexOfAny(Path.GetInvalidFileNameChars())>=0||Regex.IsMatch(p,@"^(CON|PRN|AUX|NUL|COM[0-9]|LPT[0-9])(?:\.|$)",RegexOptions.IgnoreCase)))throw Invalid("Invalid file path or reserved Windows filename.");if(!extensions.Any(e=>path.EndsWith(e,StringComparison.OrdinalIgnoreCase)))throw new CadApiException("format_extension_mismatch","File extension must match the requested format: "+string.Join(", ",extensions));if(!Directory.Exists(Path.GetDirectoryName(path)))throw new CadApiException("directory_not_found","Create the destination directory before output.");if(Directory.Exists(path))throw Invalid("Destination must be a file, not a directory.");return path;}catch(Exception e) when(e is ArgumentException or NotSupportedException or PathTooLongException){throw Invalid(e.Message);}
 }
 /// <summary>
 /// An existing file yields "length:lastWriteTicks:creationTicks"; an absent one yields "missing".
 /// </summary>
 static string TargetStamp(string path){var info=new FileInfo(path);return info.Exists?$"{info.Length}:{info.LastWriteTimeUtc.Ticks}:{info.CreationTimeUtc.Ticks}":"missing";}
 FileWork FileJob(string operationId)=>fileWork.TryGetValue(operationId,out var job)?job:throw new CadApiException("file_operation_not_found","This CAD session has no file operation with that ID.");
 public Task<FileOperationInfo> GetFileOperationAsync(string operationId,CancellationToken cancellationToken=default)=>Dispatch(()=>FileJob(operationId).Info,cancellationToken);
 /// <summary>
 /// Only a running job changes state here: its token is cancelled and it is marked "cancelled" at
 /// once. Finished jobs are returned unchanged.
 /// </summary>
 public Task<FileOperationInfo> CancelFileOperationAsync(string operationId,CancellationToken cancellationToken=default)=>Dispatch(()=>{var job=FileJob(operationId);if(job.Info.State=="running"){job.Cancellation.Cancel();job.Info=job.Info with{State="cancelled",Error=new("cancelled","Cancelled; destination was not committed.")};}return job.Info;},cancellationToken);

 /// <summary>
 /// Checks run in order: cancellation, then timeout, then an API error whose code and license
 /// restriction are kept. Then come IO mappings, where the low 16 bits of HResult equal to 32
 /// (sharing violation) or 33 (lock violation) mean "file_locked".
 /// </summary>
 static FileOutputError FileError(Exception ex,bool cancelled,bool timedOut)=>cancelled?new("cancelled","Cancelled; destination was not committed."):timedOut?new("operation_timeout","File output exceeded its time limit. Destination was not committed."):ex is CadApiException a?new(a.Code,a.Message,LicenseRestriction:a.LicenseRestriction):new(ex is UnauthorizedAccessException?"access_denied":ex is DirectoryNotFoundException?"directory_not_found":ex is IOException io&&(io.HResult&0xffff) is 32 or 33?"file_locked":ex is IOException?"io_error":"export_failed",ex.Message);

 public static FileWorkerOutput ExecuteFileWorker(FileWorkerInput input)
 {
 try
 {
 // The serialization switch is set for the process before the snapshot stream is read back into a
 // Project.
 AppContext.SetSwitch("System.Runtime.Serialization.EnableUnsafeBinaryFormatterSerialization",true);using var stream=File.OpenRead(input.SnapshotPath);var snapshot=Project.ReadFromStream(stream);
 string[] notes;
 // For IFC, solids are cloned from the snapshot's active model. A stored component definition is
 // read only when exactly one object is present, and the request's name and base point override
 // it. A null output means IFC4 advanced.
 if(input.Format=="ifc"){var selected=snapshot.GetActiveModel().Cast<IGeoObject>().ToArray();var geometry=CyneVia.Ifc.ComponentGeometry.CloneSolids(selected);var component=selected.Length==1?CyneVia.Ifc.ComponentDefinition.Read(selected[0])??new():new();if(input.Ifc?.Name is {}name)component.Name=name;if(input.BasePoint is{}origin){component.OriginX=origin.X;component.OriginY=origin.Y;component.OriginZ=origin.Z;}var mode=input.Ifc?.Output switch{null or "ifc4Advanced"=>CyneVia.Ifc.IfcOutput.ExportableIfc4Advanced,"ifc4Faceted"=>CyneVia.Ifc.IfcOutput.ExportableIfc4Faceted,"ifc2x3Faceted"=>CyneVia.Ifc.IfcOutput.ExportableIfc2x3Faceted,_=>throw new CadApiException("invalid_argument","Invalid IFC output.")};notes=CyneVia.Ifc.ComponentExporter.Write(input.StagedPath,geometry,component,mode).Notes.ToArray();}else notes=snapshot.WriteDetachedFileOutput(input.StagedPath,input.Format,input.FinalPath,Color.FromArgb(input.Background));
 // A mesh file with no face lines means nothing tessellated was written, such as a selection of
 // only lines or text. This is reported as unsupported_geometry rather than returning an empty
 // file. A ".stlb" file is binary STL: past its 80-byte header and triangle count (84 bytes) come
 // the facets.
 if(input.Format is "stl"or"obj"){var prefix=input.Format=="obj"?"f ":"facet normal ";if(input.StagedPath.EndsWith(".stlb",StringComparison.OrdinalIgnoreCase)?new FileInfo(input.StagedPath).Length<=84:!File.ReadLines(input.StagedPath).Any(line=>line.StartsWith(prefix,StringComparison.Ordinal)))throw new CadApiException("unsupported_geometry","No tessellated surfaces were exported. Mesh formats do not contain lines or text.");notes=notes.Append("Mesh formats contain tessellated surfaces, not lines/text or exact analytic geometry.").ToArray();}
 // Every "mtllib" line is rewritten to the requested material file name through a sibling
 // ".rewrite" file, written as UTF-8 without a BOM, which then replaces the staged file.
 if(input.Format=="obj"){using(var reader=new StreamReader(input.StagedPath))using(var writer=new StreamWriter(input.StagedPath+".rewrite",false,new System.Text.UTF8Encoding(false))){string?line;while((line=reader.ReadLine())!=null)writer.WriteLine(line.StartsWith("mtllib ",StringComparison.Ordinal)?"mtllib "+input.MaterialFileName:line);}File.Move(input.StagedPath+".rewrite",input.StagedPath,true);notes=notes.Append("Copy the OBJ together with its additionalFiles MTL material file. Earlier material files are retained when overwriting an OBJ.").ToArray();}
 // Only the native JDC and JSON formats skip the note about lost editing information.
 if(input.Format is not ("jdc" or "jdc.json"))notes=notes.Append("Exchange output does not preserve all native editing information. Keep a JDC copy.").ToArray();
 return new(notes);
 }catch(Exception ex){var e=FileError(ex,false,false);return new([],e.Code,e.Message);}
 }
 /// <summary>
 /// Checks the angle (-360..360), transparency (0..255), pattern name and colours. Enum.TryParse
 /// would also accept numeric text such as "2", so names starting with a digit and undefined values
 /// are rejected. Any pattern other than None needs color2.
 /// </summary>
 static HatchGradientPattern FillPattern(FillAppearance p){if(p is null)throw Invalid("Fill appearance is required.");Number(p.AngleDegrees,-360,360);if(p.Transparency is<0 or>255)throw Invalid("Transparency must be 0..255.");if(!Enum.TryParse(p.Pattern,true,out HatchGradientPattern pattern)||!Enum.IsDefined(pattern)||string.IsNullOrEmpty(p.Pattern)||char.IsDigit(p.Pattern[0]))throw Invalid("Unknown fill gradient pattern.");if(pattern!=HatchGradientPattern.None&&p.Color2 is null)throw Invalid("A gradient requires color2.");if(p.Color is null)throw Invalid("Fill color is required.");ColorValue(p.Color);if(p.Color2 is not null)ColorValue(p.Color2);return pattern;}
 /// <summary>
 /// The angle is stored in radians, so 90 degrees becomes π/2 (about 1.5708).
 /// </summary>
 static void ApplyFill(Hatch h,FillAppearance p){h.ColorDef=ColorValue(p.Color);h.GradientPattern=FillPattern(p);h.GradientColor2=p.Color2 is null?null:ColorValue(p.Color2);h.GradientAngle=new(p.AngleDegrees*Math.PI/180);h.Transparency=p.Transparency;}
}
