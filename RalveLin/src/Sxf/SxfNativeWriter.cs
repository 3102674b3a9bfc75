/*
 * Writes records to an SXF P21 or SFC file through the same worker executable used for reading.
 * WriteAsync serializes the records into a binary write.bin in a fresh temp folder, runs the
 * worker there with output plus the extension as its argument, copies the worker's output to a
 * staged file beside the target, and moves it over the target. The target is replaced only after
 * that copy has finished. The field order and types for each record come from SxfSchema.json,
 * keyed by the struct name that StructName picks.
 */
using System.Diagnostics;
using System.Text;
using System.Text.Json;
using System.IO;
using Path = System.IO.Path;
namespace RalveLin.Sxf;
/// <summary>
/// Data maps schema field names to values; fields absent from it are written as zero, an empty
/// string or an empty array.
/// </summary>
internal sealed class SxfWriteRecord{public string Kind;public int Id,Table,AssemblyType;public Dictionary<string,object?>Data=[];}
internal static class SxfNativeWriter {
    /// <summary>
    /// Picks the schema key: TABLE chooses by Table 1-7 and ASSEMBLY by AssemblyType 1-3, so TABLE
    /// with Table 6 gives Line_Width_Struct; unknown codes or kinds throw.
    /// </summary>
    static string StructName(SxfWriteRecord r)=>r.Kind switch{"TABLE"=>r.Table switch{1=>"Layer_Struct",2=>"Predefined_Colour_Struct",3=>"Userdefined_Colour_Struct",4=>"Predefined_Linetype_Struct",5=>"Userdefined_Linetype_Struct",6=>"Line_Width_Struct",7=>"Text_Font_Struct",_=>throw new InvalidDataException()},"ASSEMBLY"=>r.AssemblyType switch{1=>"Sheet_Struct",2=>"Sfigorg_Struct",3=>"Ccurve_Org_Struct",_=>throw new InvalidDataException()},"LINE"=>"Line_Struct","POLYLINE"=>"Polyline_Struct","CIRCLE"=>"Circle_Struct","ARC"=>"Arc_Struct","ELLIPSE"=>"Ellipse_Struct","ELLIPSE_ARC"=>"Ellipse_Arc_Struct","TEXT"=>"Text_Struct","SPLINE"=>"Spline_Struct","POINT_MARKER"=>"Point_Marker_Struct","SFIG_LOCATE"=>"Sfigloc_Struct","LINEAR_DIMENSION"=>"LinearDim_Struct","ANGULAR_DIMENSION"=>"AngularDim_Struct","CURVE_DIMENSION"=>"CurveDim_Struct","RADIUS_DIMENSION"=>"RadiusDim_Struct","DIAMETER_DIMENSION"=>"DiameterDim_Struct","FILL_AREA_STYLE_COLOUR"=>"Fill_area_style_colour_Struct","FILL_AREA_STYLE_HATCHING"=>"Fill_area_style_hatching_Struct","CLOTHOID"=>"Clothoid_Struct",_=>throw new InvalidDataException("SXF書き出し未対応要素: "+r.Kind)};
	internal static async Task WriteAsync(string file,IReadOnlyList<SxfWriteRecord>records,CancellationToken cancellation, string? workerDirectory){var extension=Path.GetExtension(file).ToLowerInvariant();if(extension is not (".sfc" or ".p21"))throw new ArgumentException("P21またはSFCの拡張子を指定してください。");workerDirectory??=Path.Combine(AppContext.BaseDirectory,"SxfNative");var exe=Path.Combine(workerDirectory,"SxfReader_"+extension[1..]+".exe");if(!File.Exists(exe))throw new InvalidOperationException("SXF変換プログラムがありません。");
		// The random suffix keeps the staged copy from colliding with an existing file, which
		// FileMode.CreateNew would reject.
		var folder=Path.Combine(Path.GetTempPath(),"CyneVia-SXF-"+Guid.NewGuid().ToString("N"));Directory.CreateDirectory(folder);var staged=Path.GetFullPath(file)+".sxfnew-"+Guid.NewGuid().ToString("N");using var timeout=new CancellationTokenSource(TimeSpan.FromMinutes(2));using var linked=CancellationTokenSource.CreateLinkedTokenSource(cancellation,timeout.Token);var token=linked.Token;
		// The worker is polled every 100 ms against the memory limit, and cancellation is checked
		// again after the copy so that a timed-out write does not replace the target.
		try{await Task.Run(()=>WriteProtocol(Path.Combine(folder,"write.bin"),records,Path.Combine(workerDirectory,"SxfSchema.json"),token),token).ConfigureAwait(false);var startInfo=new ProcessStartInfo(exe){WorkingDirectory=folder,UseShellExecute=false,CreateNoWindow=true,RedirectStandardError=true,RedirectStandardOutput=true,StandardErrorEncoding=Encoding.GetEncoding(932)};startInfo.ArgumentList.Add("output"+extension);using var process = new Process { StartInfo = startInfo }; var error=new StringBuilder();process.ErrorDataReceived+=(_,e)=>{if(e.Data!=null){lock(error){if(error.Length<16000)error.AppendLine(e.Data);}}};process.OutputDataReceived+=(_,_)=>{};process.Start();process.BeginErrorReadLine();process.BeginOutputReadLine();try{while(!process.HasExited){await Task.Delay(100,token).ConfigureAwait(false);if(SxfWorkerProcess.ExceedsMemoryLimit(process,1536L*1024*1024))throw new InvalidDataException("SXF書き出しのメモリ上限を超えました。");}process.WaitForExit();token.ThrowIfCancellationRequested();if(process.ExitCode!=0)throw new InvalidDataException("SXFの書き出しに失敗しました。\n"+error);}finally{await SxfWorkerProcess.StopAsync(process).ConfigureAwait(false);}using(var source=File.OpenRead(Path.Combine(folder,"output"+extension)))using(var destination=new FileStream(staged,FileMode.CreateNew,FileAccess.Write,FileShare.None))await source.CopyToAsync(destination,token).ConfigureAwait(false);token.ThrowIfCancellationRequested();File.Move(staged,Path.GetFullPath(file),true);}catch(OperationCanceledException)when(!cancellation.IsCancellationRequested&&timeout.IsCancellationRequested){throw new TimeoutException("SXFの書き出しが2分を超えたため中止しました。");}
		finally{try{if(File.Exists(staged))File.Delete(staged);}catch(IOException){}try{Directory.Delete(folder,true);}catch(IOException){}catch(UnauthorizedAccessException){}}}
	/// <summary>
	/// Layout, little-endian: the ASCII magic SXFW0001, the record count, then for each record its
	/// kind string, Id, Table and AssemblyType as Int32, followed by each schema field in schema
	/// order. Strings are Shift_JIS bytes prefixed by an Int32 length, and characters that cannot
	/// be encoded throw. Arrays are an Int32 length followed by the elements. Values pass through
	/// Convert, so a boxed long 5 in an int field writes 5, while an array of the wrong type is
	/// written as empty.
	/// </summary>
	static void WriteProtocol(string file,IReadOnlyList<SxfWriteRecord>records,string schemaFile,CancellationToken token){Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);var encoding=Encoding.GetEncoding(932,EncoderFallback.ExceptionFallback,DecoderFallback.ExceptionFallback);void String(BinaryWriter writer,string value){var b=encoding.GetBytes(value);writer.Write(b.Length);writer.Write(b);}using var schema=JsonDocument.Parse(File.ReadAllText(schemaFile));using var stream=File.Create(file);using var writer=new BinaryWriter(stream);writer.Write(Encoding.ASCII.GetBytes("SXFW0001"));writer.Write(records.Count);foreach(var r in records){token.ThrowIfCancellationRequested();String(writer,r.Kind);writer.Write(r.Id);writer.Write(r.Table);writer.Write(r.AssemblyType);foreach(var f in schema.RootElement.GetProperty(StructName(r)).EnumerateArray()){var name=f.GetProperty("name").GetString()!;r.Data.TryGetValue(name,out var v);var type=f.GetProperty("type").GetString();switch(type){case "int":writer.Write(Convert.ToInt32(v??0));break;case "double":writer.Write(Convert.ToDouble(v??0.0));break;case "string":String(writer,v as string??"");break;case "int[]":var a=v as int[]??[];writer.Write(a.Length);foreach(var x in a)writer.Write(x);break;case "double[]":var b=v as double[]??[];writer.Write(b.Length);foreach(var x in b)writer.Write(x);break;default:throw new InvalidDataException("SXF書き出し定義が不正です。");}}
			// The stream length is checked after each record, so writing stops once the file
			// passes 512 MiB.
			if(stream.Length>512L*1024*1024)throw new InvalidDataException("SXF書き出しデータが上限を超えました。");}}
}
