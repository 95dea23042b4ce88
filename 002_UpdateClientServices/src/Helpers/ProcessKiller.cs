using System;
using System.Diagnostics;

namespace UpdateClient.Services.Helpers
{
    public static class ProcessKiller
    {
        /// <summary>
        /// Ends every running process of this name and waits for it, so its files are free.
        /// A process that has already exited is skipped.
        /// </summary>
        public static void KillProcessesByName(string processName)
        {
            foreach (var process in Process.GetProcessesByName(processName))
            {
                try
                {
                    process.Kill();
                    process.WaitForExit();
                }
                catch (InvalidOperationException)
                {
                    //the process has already exited
                }
            }
        }
    }
}
