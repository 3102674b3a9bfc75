/*
 * Routes a command-line request to a worker routine chosen by the first of exactly four arguments,
 * passing the next two through and parsing the fourth as a mode or invariant-culture number. It
 * returns 64 for a wrong argument count or unknown command, 1 after printing any exception to
 * stderr, and otherwise the worker's code.
 */
using System;
using System.Globalization;
using RalveLin;
using RalveLin.Analysis;

internal class Program
{
    private static int Main(string[] args)
    {
        try
        {
            // Passing false omits the byte-order mark, so stdout begins with no BOM bytes.
            Console.OutputEncoding = new System.Text.UTF8Encoding(false);
            if (args.Length != 4) return 64;
            if (args[0] == "analysis-members-v1") return AnalysisWorkerProcess.ExecuteMembers(args[1], args[2]);
            if (args[0] == "analysis-mesh-v1") return AnalysisWorkerProcess.ExecuteMesh(args[1], args[2], int.Parse(args[3], CultureInfo.InvariantCulture));
            if (args[0] == "analysis-contacts-v1") return AnalysisWorkerProcess.ExecuteContacts(args[1], args[2]);
            if (args[0] == "analysis-solve-v1") return AnalysisWorkerProcess.ExecuteSolve(args[1], args[2]);
            // holes-v1 with any other fourth argument falls through to the final check and returns
            // 64.
            if (args[0] == "holes-v1" && args[3] == "subtract") return HoleWorkerProcess.Execute(args[1], args[2]);
            if (args[0] == "fillet-resize-v1") return FilletWorkerProcess.ExecuteResize(args[1], args[2], double.Parse(args[3], CultureInfo.InvariantCulture));
            if (args[0] == "revolution-boolean-v1")
            {
                if (args[3] != "unite" && args[3] != "subtract") return 64;
                // The flag is true for subtract and false for unite.
                return RevolutionBooleanWorkerProcess.Execute(args[1], args[2], args[3] == "subtract");
            }
            if (args[0] != "fillet-v1") return 64;
            return FilletWorkerProcess.Execute(args[1], args[2], double.Parse(args[3], CultureInfo.InvariantCulture));
        }
        catch (Exception exception)
        {
            Console.Error.WriteLine(exception);
            return 1;
        }
    }
}
