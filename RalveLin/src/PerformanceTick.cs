/*
 * Times a named block used in a using statement: the stopwatch starts at construction, and Dispose
 * adds the elapsed time to PerformanceTimer.AllTimers under that name, summing repeated runs.
 */
namespace RalveLin {
public class PerformanceTick : System.IDisposable {
private string  Name;
private System.Diagnostics.Stopwatch stopWatch;
private bool IsRunning;
public PerformanceTick(string Name) {
   this.Name = Name;
   this.IsRunning = true;
   this.stopWatch = new System.Diagnostics.Stopwatch();
   this.stopWatch.Start();
}
/// <summary>
/// Stops the timer
/// </summary>
public void Dispose() {
   // A second Dispose adds nothing.
   if(!IsRunning)return;
   IsRunning = false;
   this.stopWatch.Stop();
   var ts = stopWatch.Elapsed;

   if (PerformanceTimer.AllTimers.ContainsKey(this.Name))
   {
      PerformanceTimer.AllTimers[this.Name] = PerformanceTimer.AllTimers[this.Name].Add(ts);
   }
   else
   {
      PerformanceTimer.AllTimers[this.Name] = ts;
   }
}
}
}
