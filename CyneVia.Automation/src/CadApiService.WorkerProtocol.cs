using System.Data.Common;
using System.Diagnostics;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using CyneVia.Api;
using CyneVia;
using RalveLin;

namespace CyneVia.Automation;

public sealed partial class CadApiService
{
    /// <summary>
    /// Reads until ReadAsync returns 0 and discards the text, so the redirected stdout and stderr
    /// pipes cannot fill and stall the worker.
    /// </summary>
    static async Task Drain(StreamReader reader){char[] buffer=new char[2048];while(await reader.ReadAsync(buffer,default).ConfigureAwait(false)>0){}}

    async Task WriteFileOutput(FileWork job,int seconds,byte[] snapshot,int background,IfcFileOptions ifc,Point3 basePoint)
    {
        string operation = Path.Combine(Path.GetTempPath(), "CyneVia-FileOutput", Guid.NewGuid().ToString("N"));
        // The staged file sits in the target's directory under a random name. For "jdc.json" the
        // double extension is written out because Path.GetExtension("model.jdc.json") gives only
        // ".json".
        string staged = Path.Combine(Path.GetDirectoryName(job.Info.FilePath)!, ".ixvito-" + Guid.NewGuid().ToString("N") + (job.Info.Format == "jdc.json" ? ".jdc.json" : Path.GetExtension(job.Info.FilePath)));
        bool slotHeld=false;
        string stagedMaterial = Path.ChangeExtension(staged, ".mtl"),material = Path.Combine(Path.GetDirectoryName(staged)!, "CyneVia-material-" + job.Info.OperationId + ".mtl");
        bool materialCommitted=false;
        // Cancels on job cancellation or after the given number of seconds, whichever comes first;
        // it covers the slot wait, the file I/O and the worker run.
        using var deadline=CancellationTokenSource.CreateLinkedTokenSource(job.Cancellation.Token);deadline.CancelAfter(TimeSpan.FromSeconds(seconds));
        try
        {
            await WorkerSlot.WaitAsync(deadline.Token).ConfigureAwait(false);
            // Set only after the wait succeeds, so cleanup releases only a slot that was actually
            // taken.
            slotHeld=true;
            Directory.CreateDirectory(operation);
            string request = Path.Combine(operation,"request.json"),result=Path.Combine(operation,"result.json"),snap=Path.Combine(operation,"snapshot.jdc");
            await File.WriteAllBytesAsync(snap,snapshot,deadline.Token).ConfigureAwait(false);snapshot=Array.Empty<byte>();
            // CreateNew throws if the name already exists; the empty file is the placeholder the
            // worker writes into.
            using(var target=new FileStream(staged,FileMode.CreateNew,FileAccess.Write,FileShare.None)){}
            await File.WriteAllTextAsync(request,JsonSerializer.Serialize(new FileWorkerInput(snap,staged,job.Info.FilePath,job.Info.Format,background,ifc,basePoint,Path.GetFileName(material)),LocalProtocol.Json),deadline.Token).ConfigureAwait(false);
            string worker=Path.Combine(Path.GetDirectoryName(typeof(CadApiService).Assembly.Location)!,"CyneVia.Automation.Worker.exe");
            if(!File.Exists(worker))throw new CadApiException("worker_unavailable","The updated automation worker is missing beside the CAD host.");
            var start=new ProcessStartInfo(worker){UseShellExecute=false,CreateNoWindow=true,WorkingDirectory=Path.GetDirectoryName(worker),RedirectStandardOutput=true,RedirectStandardError=true};
            start.ArgumentList.Add("--file-output");start.ArgumentList.Add(request);start.ArgumentList.Add(result);
            using var process=Process.Start(start) ?? throw new IOException("Cannot start file output worker.");
            // Both drains start before the exit wait so that neither pipe can block the worker
            // while it runs.
            Task outputDrain=Drain(process.StandardOutput),errorDrain=Drain(process.StandardError);
            Exception? cancel=null;
            try{await process.WaitForExitAsync(deadline.Token).ConfigureAwait(false);}catch(OperationCanceledException ex){cancel=ex;}
            // On timeout or cancellation, the whole process tree is killed. The method then waits
            // for exit and the drains without a token, and rethrows the cancellation with its
            // original stack.
            if(cancel is not null){try{if(!process.HasExited)process.Kill(true);}catch(InvalidOperationException){}await process.WaitForExitAsync(CancellationToken.None).ConfigureAwait(false);await Task.WhenAll(outputDrain,errorDrain).ConfigureAwait(false);ExceptionDispatchInfo.Capture(cancel).Throw();}
            await Task.WhenAll(outputDrain,errorDrain).ConfigureAwait(false);
            // Catches a cancellation that arrived after a normal exit, while the drains were
            // finishing.
            deadline.Token.ThrowIfCancellationRequested();
            // A result larger than 1,000,000 bytes is rejected before it is read.
            if(!File.Exists(result)||new FileInfo(result).Length>1_000_000)throw new CadApiException("worker_failed","Worker did not return a usable result.");
            FileWorkerOutput value=JsonSerializer.Deserialize<FileWorkerOutput>(await File.ReadAllTextAsync(result,deadline.Token).ConfigureAwait(false),LocalProtocol.Json)
                ?? throw new IOException("Invalid file worker response.");
            // An error code reported by the worker takes precedence over the exit-code and
            // empty-file checks.
            if(value.ErrorCode is not null)throw new CadApiException(value.ErrorCode,value.Message ?? "Export failed.");
            if(process.ExitCode!=0||!File.Exists(staged)||new FileInfo(staged).Length==0)throw new CadApiException("export_failed","Writer did not produce a nonempty output file.");
            // Gives the SHA-256 of the staged file as 64 uppercase hex characters.
            long bytes=new FileInfo(staged).Length;string hash;using(var byteStream=File.OpenRead(staged)){hash=Convert.ToHexString(await SHA256.HashDataAsync(byteStream,deadline.Token).ConfigureAwait(false));}
            FileOutputArtifact[] additional=Array.Empty<FileOutputArtifact>();
            if(job.Info.Format=="obj")
            {
                if(!File.Exists(stagedMaterial))throw new CadApiException("export_failed","OBJ material file is missing.");
                using var materialFile=File.OpenRead(stagedMaterial);
                // The artifact is reported under the final material path, but its size and hash
                // come from the staged .mtl.
                additional=new FileOutputArtifact[]{new FileOutputArtifact(material,materialFile.Length,Convert.ToHexString(await SHA256.HashDataAsync(materialFile,deadline.Token).ConfigureAwait(false)))};
            }
            await Dispatch<bool>(()=>
            {
                var scope=new FileOutputScope{service=this,job=job,deadline=deadline,staged=staged,stagedMaterial=stagedMaterial,material=material};
                // Copies materialCommitted even when Commit throws, so cleanup knows whether the
                // final material file exists.
                try{return new FileCommitScope{additional=additional,result=value,bytes=bytes,hash=hash,output=scope}.Commit();}finally{materialCommitted=scope.materialCommitted;}
            },deadline.Token).ConfigureAwait(false);
        }
        catch(Exception ex){try{await Dispatch<bool>(()=>new FileFailureScope{ex=ex,output=new FileOutputScope{service=this,job=job,deadline=deadline}}.Fail(),CancellationToken.None).ConfigureAwait(false);}catch(Exception reset){Trace.WriteLine(reset.Message);}}
        finally{if(slotHeld)WorkerSlot.Release();if(materialCommitted && job.Info.State!="completed")try{File.Delete(material);}catch(IOException){}foreach(var path in new[]{staged,stagedMaterial,staged+".rewrite",Path.Combine(operation,"snapshot.jdc"),Path.Combine(operation,"request.json"),Path.Combine(operation,"result.json")}){try{File.Delete(path);}catch(Exception ex) when(ex is IOException||ex is UnauthorizedAccessException){Trace.WriteLine(ex.Message);}}try{if(Directory.Exists(operation))Directory.Delete(operation,false);}catch(IOException){}}
    }

}
