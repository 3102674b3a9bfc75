/*
 * Reads an SXF P21 or SFC file by copying it into a fresh temp folder, running an external
 * SxfReader executable there, and parsing the JSON-lines file it leaves behind into an
 * SxfDocument. ReadAsync runs the whole job under a two-minute timeout linked to the caller's
 * token, and tries to delete the temp folder at the end. ReadProtocol treats the lines as a small
 * protocol: a HEADER first, then TABLE, ASSEMBLY and child records, closed by a DONE record whose
 * Id must equal the number of records counted.
 */
using System.Diagnostics;
using System.Text;
using System.Text.Json;
using System.IO;
using Path = System.IO.Path;
namespace RalveLin.Sxf;
public static class SxfNativeReader
{
    /// <summary>
    /// Input is capped at 256 MiB and worker output at 512 MiB; both limits are checked again after
    /// copying and while polling.
    /// </summary>
    const long MaximumInput = 256L*1024*1024, MaximumOutput = 512L*1024*1024;
    static readonly JsonSerializerOptions JsonOptions = new() { PropertyNameCaseInsensitive = true };
    public static async Task<SxfDocument> ReadAsync(string fileName, CancellationToken cancellation = default, string? workerDirectory=null)
    {
        var extension=Path.GetExtension(fileName).ToLowerInvariant();
        if(extension is not (".sfc" or ".p21")) throw new ArgumentException("SXFのP21またはSFCファイルを指定してください。");
        var input=new FileInfo(fileName); if(!input.Exists) throw new FileNotFoundException("SXFファイルがありません。",fileName);
        if(input.Length==0||input.Length>MaximumInput) throw new InvalidDataException("SXFファイルは空でない256 MB以下のファイルを指定してください。");
        // The worker name comes from the extension without its dot, so '.p21' runs
        // SxfReader_p21.exe from the SxfNative folder beside the app unless workerDirectory is
        // given.
        var executable=Path.Combine(workerDirectory??Path.Combine(AppContext.BaseDirectory,"SxfNative"),"SxfReader_"+extension[1..]+".exe"); if(!File.Exists(executable)) throw new InvalidOperationException("SXF読み込みプログラムがありません。SxfNativeフォルダを確認してください。");
        var folder=Path.Combine(Path.GetTempPath(),"CyneVia-SXF-"+Guid.NewGuid().ToString("N")); Directory.CreateDirectory(folder);
        using var timeout=new CancellationTokenSource(TimeSpan.FromMinutes(2));
        using var linked=CancellationTokenSource.CreateLinkedTokenSource(cancellation,timeout.Token);
        var token=linked.Token;
        try
        {
            using(var source=File.OpenRead(input.FullName)) using(var target=File.Create(Path.Combine(folder,"input"+extension))) await source.CopyToAsync(target,token).ConfigureAwait(false);
            // Rechecks the copied size, since the source may have grown after the first length
            // check.
            if(new FileInfo(Path.Combine(folder,"input"+extension)).Length>MaximumInput) throw new InvalidDataException("SXFファイルのサイズが上限を超えました。");
            // GetEncoding(932) fails on .NET until this provider is registered, because Shift_JIS
            // is not built in.
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
            var startInfo=new ProcessStartInfo(executable){WorkingDirectory=folder,UseShellExecute=false,CreateNoWindow=true,RedirectStandardError=true,RedirectStandardOutput=true,StandardErrorEncoding=Encoding.GetEncoding(932)};
            startInfo.ArgumentList.Add("input"+extension);
            using var process=new Process{StartInfo=startInfo}; var errors=new StringBuilder();
            // Stderr lines are appended under a lock until the buffer passes 16000 characters, and
            // the text goes into the failure message.
            process.ErrorDataReceived+=(_,e)=>{if(e.Data!=null){lock(errors){if(errors.Length<16000)errors.AppendLine(e.Data);}}};
            // Stdout is read and discarded so the worker cannot block on a full pipe.
            process.OutputDataReceived+=(_,_)=>{};
            process.Start(); process.BeginErrorReadLine(); process.BeginOutputReadLine();
            var result=Path.Combine(folder,"result.jsonl");
            try
            {
            while(!process.HasExited)
            {
                await Task.Delay(100,token).ConfigureAwait(false);
                if(SxfWorkerProcess.ExceedsMemoryLimit(process, 1536L*1024*1024))
                    throw new InvalidDataException("SXF読み込みのメモリ上限を超えました。");
                if(File.Exists(result)&&new FileInfo(result).Length>MaximumOutput) throw new InvalidDataException("SXF変換データの上限を超えました。");
            }
            process.WaitForExit(); token.ThrowIfCancellationRequested();
            if(process.ExitCode!=0) throw new InvalidDataException("SXFの読み込みに失敗しました。\n"+errors);
            return await Task.Run(()=>ReadProtocol(result,token),token).ConfigureAwait(false);
            }
            finally{await SxfWorkerProcess.StopAsync(process).ConfigureAwait(false);}
        }
        catch (OperationCanceledException) when (!cancellation.IsCancellationRequested&&timeout.IsCancellationRequested){throw new TimeoutException("SXFの読み込みが2分を超えたため中止しました。");}
        finally{try{Directory.Delete(folder,true);}catch(IOException){}catch(UnauthorizedAccessException){}}
    }
    static SxfDocument ReadProtocol(string file,CancellationToken token)
    {
        if(!File.Exists(file)||new FileInfo(file).Length>MaximumOutput) throw new InvalidDataException("SXF変換結果がありません、または上限を超えています。");
        var document=new SxfDocument(); using var reader=new StreamReader(file,new UTF8Encoding(false,true));
        SxfRecord? assembly=null; int count=0; bool done=false;
        while(reader.ReadLine() is {} line)
        {
            token.ThrowIfCancellationRequested();
            // A line after DONE, a line over 32 Mi characters, or more than two million counted
            // records fails the read.
            if(line.Length>32L*1024*1024||count>2_000_000||done) throw new InvalidDataException("SXF変換結果が不正です。");
            var item=JsonSerializer.Deserialize<SxfRecord>(line,JsonOptions)??throw new InvalidDataException("SXF変換結果が空です。");
            // HEADER must be the first line, carry Id 1 and appear once; it is not counted.
            if(item.Kind=="HEADER"){if(document.Version!=null||count!=0||item.Id!=1)throw new InvalidDataException("SXFプロトコルが不正です。");document.Version=item.S("version");continue;}
            if(document.Version==null)throw new InvalidDataException("SXFプロトコルの先頭がありません。");
            if(item.Kind=="DONE"){if(item.Id!=count)throw new InvalidDataException("SXF変換件数が一致しません。");done=true;continue;}
            count++;
            // Records that are neither TABLE nor ASSEMBLY become children of the latest ASSEMBLY,
            // and one arriving before any assembly is rejected.
            if(item.Kind=="TABLE") document.Tables.Add(item);
            else if(item.Kind=="ASSEMBLY"){document.Assemblies.Add(item);assembly=item;}
            else if(assembly!=null) assembly.Children.Add(item); else throw new InvalidDataException("SXFの所属図面がありません。");
        }
        // Also requires at least one assembly with AssemblyType 1.
        if(!done||!document.Assemblies.Exists(a=>a.AssemblyType==1))throw new InvalidDataException("SXF変換が完了していません。");
        return document;
    }
}
