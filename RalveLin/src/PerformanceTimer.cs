/*
 * Stores the total time per name that PerformanceTick adds; TimersString formats each entry as a
 * "name: time" line.
 */
using System.Collections.Generic;
namespace RalveLin {
public class PerformanceTimer{
	public static Dictionary<string,System.TimeSpan> AllTimers;
	static PerformanceTimer() {
		AllTimers = new Dictionary<string, System.TimeSpan>();
	}
	public static void Print() {
		foreach (var s in AllTimers){
			var key = s.Key.ToString();
		}
	}
	public static string TimersString() {
		string Str="";
		foreach (var s in AllTimers) {
			var key = s.Key.ToString();
			Str+=key+": "+s.Value.ToString()+"\n";
		}
		return Str;
	}
}
}
