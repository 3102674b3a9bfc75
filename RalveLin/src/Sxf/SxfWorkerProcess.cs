/*
 * Helpers for supervising an external worker process: one checks whether its private memory
 * exceeds a limit, the other kills it together with its child processes and waits for it to exit.
 * Both treat errors raised because the process has already exited as harmless.
 */
using System;
using System.Diagnostics;
using System.Threading.Tasks;

namespace RalveLin.Sxf
{
    internal static class SxfWorkerProcess
    {
        internal static bool ExceedsMemoryLimit(Process process, long maximum)
        {
            try
            {
                // Refresh drops cached process data so PrivateMemorySize64 reports current usage.
                process.Refresh();
                return !process.HasExited && process.PrivateMemorySize64 > maximum;
            }
            catch (InvalidOperationException) when (process.HasExited)
            {
                return false;
            }
            catch (System.ComponentModel.Win32Exception) when (process.HasExited)
            {
                return false;
            }
        }

        internal static async Task StopAsync(Process process)
        {
            try
            {
                if (!process.HasExited)
                    process.Kill(true);
            }
            catch (InvalidOperationException) when (process.HasExited)
            {
            }
            catch (System.ComponentModel.Win32Exception) when (process.HasExited)
            {
            }

            await process.WaitForExitAsync().ConfigureAwait(false);
        }
    }
}
