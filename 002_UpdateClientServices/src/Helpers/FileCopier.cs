/*
 * Mirrors a folder tree into dest: it creates every subfolder first, then copies each file that
 * the regex does not skip, raising FileProgressChanged before each copy and once more at 100 when
 * done.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace UpdateClient.Services.Helpers
{
    /// <summary>
    /// Copies a folder tree, skipping the files whose name matches a pattern, and reports each file.
    /// </summary>
    public class FileCopier
    {
        public event EventHandler<UpdateProgressEventArgs> FileProgressChanged;

        public void CopyFolderRecursive(DirectoryInfo source, DirectoryInfo dest, string pattern, bool overwrite)
        {
            var skip = new Regex(pattern);
            // The +1 also drops the separator after the root: for C:\src or C:\src\ the length is
            // 7, so C:\src\a\b.txt maps to a\b.txt under dest.
            var sourceLength = source.FullName.TrimEnd(Path.DirectorySeparatorChar).Length + 1;
            Func<FileSystemInfo, string> destPathOf = item => Path.Combine(dest.FullName, item.FullName.Substring(sourceLength));

            dest.Create();
            foreach (var directory in source.GetDirectories("*", SearchOption.AllDirectories))
            {
                Directory.CreateDirectory(destPathOf(directory));
            }

            // Only the file name is tested, and the unanchored regex skips a file if it matches
            // anywhere in that name.
            var files = source.GetFiles("*", SearchOption.AllDirectories).Where(f => !skip.IsMatch(f.Name)).ToList();
            for (int i = 0; i < files.Count; i++)
            {
                // The percentage is taken before the copy, so with 4 files it reports 0, 25, 50
                // and 75.
                FileProgressChanged?.Invoke(this, new UpdateProgressEventArgs("Copying " + files[i].Name + ".", i * 100 / files.Count));
                files[i].CopyTo(destPathOf(files[i]), overwrite);
            }
            FileProgressChanged?.Invoke(this, new UpdateProgressEventArgs("Files copied.", 100));
        }
    }
}
