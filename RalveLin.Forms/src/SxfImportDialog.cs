/*
 * Shows a modal progress dialog while an SXF drawing is read into a Project or a Project is
 * written out, starting the async work from OnShown. Read and Write build the dialog, block in
 * ShowDialog, then either rethrow a captured error or return the outcome. Until the work has
 * finished, trying to close the form only requests cancellation, and the form closes itself once
 * the task ends.
 */
using System;
using System.Drawing;
using System.IO;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Windows.Forms;
using RalveLin.Sxf;
using RalveLin.UserInterface;

namespace RalveLin.Forms;
internal sealed class SxfImportDialog:Form{
    /// <summary>
    /// Shared by the cancel button, the closing handler and the running task, and disposed together
    /// with the form.
    /// </summary>
    private readonly CancellationTokenSource cancellation=new();
    private readonly string fileName;
    private readonly Project? exportProject;
    private readonly Button cancel=new(){Text=DialogText.Get("中止"),Dock=DockStyle.Bottom,Height=34};
    private Project? result;
    private Exception? error;
    private bool finished;
    private SxfImportDialog(string fileName,Project? exportProject=null){
        this.fileName=fileName;
        this.exportProject=exportProject;
        Text=exportProject==null?DialogText.Get("SXF図面の読み込み"):DialogText.Get("SXF図面の書き出し");ClientSize=new(430,115);
        FormBorderStyle=FormBorderStyle.FixedDialog;MaximizeBox=MinimizeBox=false;ShowInTaskbar=false;
        StartPosition=FormStartPosition.CenterParent;
        Controls.Add(new Label{Text=(exportProject==null?DialogText.Get("P21・SFCの図形を読み込んでいます…\n"):DialogText.Get("P21・SFCの図形を書き出しています…\n"))+Path.GetFileName(fileName),Dock=DockStyle.Top,Height=54,TextAlign=ContentAlignment.MiddleCenter});
        Controls.Add(new ProgressBar{Style=ProgressBarStyle.Marquee,Dock=DockStyle.Top,Height=18});
        Controls.Add(cancel);
        CancelButton=cancel;
        cancel.Click+=(_,_)=>{cancel.Enabled=false;cancellation.Cancel();};
        // Refuses to close while work is pending and turns the attempt into a cancellation
        // request, so the form is not disposed under a running task.
        FormClosing+=(_,e)=>{
            if(!finished){
                e.Cancel=true;
                cancellation.Cancel();
                cancel.Enabled=false;
            }
        };
    }
    /// <summary>
    /// The finally block sets finished before calling Close, so FormClosing lets this close through
    /// whatever the outcome.
    /// </summary>
    protected override async void OnShown(EventArgs e){
        base.OnShown(e);
        try{
            if(exportProject==null){
                result=await SxfProjectConverter.ReadAsync(fileName,cancellation.Token);
            }else{
                await SxfProjectExporter.WriteAsync(fileName,exportProject,cancellation.Token);
                result=exportProject;
            }
        }catch(OperationCanceledException){
        }catch(Exception ex){
            error=ex;
        }finally{
            finished=true;
            Close();
        }
    }
    internal static Project? Read(IWin32Window owner,string fileName){
        using var dialog=new SxfImportDialog(fileName);
        dialog.ShowDialog(owner);
        // ExceptionDispatchInfo rethrows the error from the task with its original stack trace.
        if(dialog.error!=null)ExceptionDispatchInfo.Capture(dialog.error).Throw();
        return dialog.result;
    }
    internal static bool Write(IWin32Window owner,string fileName,Project project){
        using var dialog=new SxfImportDialog(fileName,project);
        dialog.ShowDialog(owner);
        if(dialog.error!=null)ExceptionDispatchInfo.Capture(dialog.error).Throw();
        // result is set only after WriteAsync completes, so true means the export ran to the end.
        return dialog.result!=null;
    }
    protected override void Dispose(bool disposing){
        if(disposing)cancellation.Dispose();
        base.Dispose(disposing);
    }
}
