using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// Worker side of the revolution-boolean-v1 mode of IxviToKernelWorker: the first solid of the
    /// input project is the target, each further solid (a revolved body) is united with it or
    /// subtracted from it in turn.
    /// </summary>
    public static class RevolutionBooleanWorkerProcess
    {
        /// <summary>
        /// Exit codes: 3 no target or no tool, 5 the boolean failed, 7 nothing written, 0 success.
        /// </summary>
        public static int Execute(string input, string output, bool subtract)
        {
            // Keeps the worker from overwriting the user's global settings file.
            SettingsGlobalFileName.neverSaveGlobalSettings = true;
            Solid[] solids = Project.ReadFromFile(input).GetActiveModel().OfType<Solid>().ToArray();
            if (solids.Length < 2) return 3;
            List<Solid> current = new List<Solid> { solids[0] };
            foreach (Solid tool in solids.Skip(1))
            {
                List<Solid> next = new List<Solid>();
                foreach (Solid part in current)
                {
                    if (subtract) next.AddRange(Solid.Subtract(part, tool) ?? new Solid[0]);
                    else
                    {
                        Solid united = Solid.Unite(part, tool);
                        if (united == null) return 5;
                        next.Add(united);
                    }
                }
                if (next.Count == 0) return 5;
                current = next;
            }
            Project result = Project.CreateSimpleProject();
            foreach (Solid part in current) result.GetActiveModel().Add(part);
            return result.WriteToFile(output) ? 0 : 7;
        }
    }
}
