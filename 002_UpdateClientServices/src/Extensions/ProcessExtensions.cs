/*
 * Adds a Process extension that gets the full path of a process's executable image through a
 * native Win32 call, returning null when the call fails.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Text;


namespace UpdateClient.Services.Extensions
{
    static class ProcessExtensions
    {
        //kernel DLL, enables us to query a process name
        [DllImport("Kernel32.dll", EntryPoint = "QueryFullProcessImageName")]
        private static extern bool QueryFullProcessImageName(
            [In] IntPtr hProcess,
            [In] uint dwFlags,
            [Out] System.Text.StringBuilder lpExeName,
            [In, Out] ref uint lpdwSize);


        //query full process name
        public static string GetMainModuleFileName(this Process process, int buffer = 1024)
        {
            // The builder's capacity sets how many characters the native call may write into it.
            var fileNameBuilder = new StringBuilder(buffer);
            uint bufferLength = (uint)fileNameBuilder.Capacity + 1;
            // Flag 0 asks for a normal Win32 path; on success the call updates bufferLength to the
            // number of characters it wrote.
            return QueryFullProcessImageName(process.Handle, 0, fileNameBuilder, ref bufferLength) ?
                fileNameBuilder.ToString() : null;
        }
    }
}
