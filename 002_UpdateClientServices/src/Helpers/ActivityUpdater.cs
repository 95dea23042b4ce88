/*
 * Applies a downloaded update for one product installed under the 32-bit program files folder.
 * UpdateAsync unpacks the zip beside itself, records the build and asks whether the updater itself
 * needs updating first. If not, it continues into ResumeUpdate, which stops the product's
 * processes, copies the unpacked tree over the install folder and deletes the unpacked copy. The
 * steps share state through _updateArchivePath and _result, and every step, including each file
 * copy, reports through FileProgressChanged. The other public members read the installed
 * executables to report the current build date, the recorded build and any missing files, and they
 * relaunch the main program.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using System.Xml;
using ICSharpCode.SharpZipLib.Zip;
using UpdateClient.Services.Models;
using UpdaterApi.Dto;

namespace UpdateClient.Services.Helpers
{
    public class ActivityUpdater : UpdaterBase, IAppUpdater
    {
        public event EventHandler<UpdateProgressEventArgs> FileProgressChanged;

        /// <summary>
        /// GetCurrentBuildDate, CheckMissingFiles and RestartApplication set this field.
        /// WriteXMLInterop reads it, so it depends on one of them having run first;
        /// RestartApplication sets it just before calling it.
        /// </summary>
        private DirectoryInfo _destPath;
        private string _updateArchivePath;
        /// <summary>
        /// Starts as Success and changes only on failure or restart, so a run that completes every
        /// step returns Success with no message. The field is shared by UpdateAsync and
        /// ResumeUpdate, so codes written in one call remain on the instance for later calls.
        /// </summary>
        private UpdateResult _result = new UpdateResult { SuccessCode = SuccessCode.Success };

        /// <summary>
        /// Runs these steps in order: extract, record the build, check the updater, then either
        /// start the updater's restart or continue through ResumeUpdate. An exception from any step
        /// lands in the catch below.
        /// </summary>
        public async Task<UpdateResult> UpdateAsync(ClientSettings clientSettings, BuildDto build)
        {
            // Must be set before extraction, because ExtractUpdateArchive, UpdateFiles and Cleanup
            // all work out the unpacked folder from this path.
            _updateArchivePath = clientSettings.ArchivePath;

            try
            {
                // Raises the event on a thread-pool thread, so subscribers receive it away from
                // the caller's thread.
                await Task.Run(() =>
                {
                    UpdateFileProgressChanged("Extracting files.", 0);
                });
                if (!await ExtractUpdateArchive())
                {
                    _result.SuccessCode = SuccessCode.Error;
                    _result.Message = "Failed to extract files.";
                    return _result;
                }

                if (!await AddBuildJsonToUpdateFolder(clientSettings, build))
                {
                    _result.SuccessCode = SuccessCode.Error;
                    _result.Message = "Failed to extract files.";
                    return _result;
                }

                await Task.Run(() =>
                {
                    UpdateFileProgressChanged("Checking for updates to CYBELIO Updater.", 0);
                });
                // UpdaterRequiresUpdate is given the progress method so it can report its own
                // status. When it returns true, the product files stay unpacked but are not
                // copied, and RestartUpdater is returned instead of continuing.
                if (UpdaterRequiresUpdate(clientSettings, UpdateFileProgressChanged))
                {
                    await Task.Run(() =>
                    {
                        UpdateFileProgressChanged("Update for CYBELIO Updater found.  Restarting.", 100);
                    });
                    _result.SuccessCode = SuccessCode.RestartUpdater;
                    _result.Message = "Update for CYBELIO Updater found.  Restarting.";
                    InitiateUpdaterUpdate(clientSettings);
                    return _result;
                }

                _result = await ResumeUpdate(clientSettings);
            }
            catch (Exception e)
            {
                _result.SuccessCode = SuccessCode.Error;
                _result.Message = e.Message;
            }

            return _result;
        }

        /// <summary>
        /// Second half of an update: terminate processes, copy files, delete the unpacked folder.
        /// It re-reads ArchivePath from the settings, so it works on a new instance as long as the
        /// unpacked folder for that archive still exists.
        /// </summary>
        public async Task<UpdateResult> ResumeUpdate(ClientSettings clientSettings)
        {
            _updateArchivePath = clientSettings.ArchivePath;

            try
            {
                await Task.Run(() =>
                {
                    UpdateFileProgressChanged("Terminating processes.", 0);
                });
                if (!await TerminateProcesses())
                {
                    _result.SuccessCode = SuccessCode.Error;
                    _result.Message = "Failed to terminate processes.";
                    return _result;
                }
                await Task.Run(() =>
                {
                    UpdateFileProgressChanged("Updating files.", 0);
                });
                if (!await UpdateFiles())
                {
                    _result.SuccessCode = SuccessCode.Error;
                    _result.Message = "Failed to update files.";
                    return _result;
                }
                // Runs only after the copy succeeded; on failure the unpacked folder stays on
                // disk.
                await Cleanup();
            }
            catch (Exception e)
            {
                _result.SuccessCode = SuccessCode.Error;
                _result.Message = e.Message;
            }

            return _result;
        }

        /// <summary>
        /// Returns the newest last-write time of the four main executables, using two pairwise
        /// maxima and then a final one. Example: times 10:00, 12:00, 11:00 and 09:00 give 12:00 and
        /// 11:00, then 12:00. Any exception returns default(DateTime).
        /// </summary>
        public async Task<DateTime> GetCurrentBuildDate()
        {
            try
            {
                var path = await GetProgramParentPath();
                _destPath = new DirectoryInfo(path);
                var file1 = new FileInfo(Path.Combine(_destPath.FullName, @"Activity Fund.Net\AF_Main.exe"));
                var file2 = new FileInfo(Path.Combine(_destPath.FullName, @"Activity Fund.Net\AF_ClientUpdate.exe"));
                var file3 = new FileInfo(Path.Combine(_destPath.FullName, @"Activity Fund.Net\CYBELIO Server Client.exe"));
                var file4 = new FileInfo(Path.Combine(_destPath.FullName, @"Activity Fund.Net\CYBELIO OCAS Wizard.exe"));

                DateTime lastWrite1 = file1.LastWriteTime;
                DateTime lastWrite2 = file2.LastWriteTime;
                DateTime lastWrite3 = file3.LastWriteTime;
                DateTime lastWrite4 = file4.LastWriteTime;

                DateTime dateCompare1 = lastWrite1 > lastWrite2 ? lastWrite1 : lastWrite2;
                DateTime dateCompare2 = lastWrite3 > lastWrite4 ? lastWrite3 : lastWrite4;

                // Only this last comparison runs on the thread pool; the file reads above run on
                // the caller's thread.
                return await Task.Run(() =>
                {
                    return dateCompare1 > dateCompare2 ? dateCompare1 : dateCompare2;
                });

            }
            catch
            {
                return new DateTime();
            }
        }

        /// <summary>
        /// Reads the build record as JSON from "UpdateClient.Build" beside the executing assembly.
        /// If the file is missing or the JSON is bad, it returns the empty BuildDto created above,
        /// whose BuildId is the type's default.
        /// </summary>
        public async Task<BuildDto> GetCurrentBuildFromFile()
        {
            var build = new BuildDto();
            try
            {
                // CodeBase is a URI, so it goes through Uri.LocalPath to become a file path before
                // its directory is taken.
                var path = Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath);
                string buildFilePath = Path.Combine(path, "UpdateClient.Build");
                string json = await Task.Run(() =>
                {
                    return File.ReadAllText(buildFilePath);
                });
                build = Newtonsoft.Json.JsonConvert.DeserializeObject<BuildDto>(json);
            }
            catch
            { }
            return build;
        }

        /// <summary>
        /// Returns true if any of the four executables is absent and false only when all four
        /// exist. UpdateService treats true as a reason to download even when the build is current.
        /// </summary>
        public async Task<bool> CheckMissingFiles()
        {
            var path = await GetProgramParentPath();
            _destPath = new DirectoryInfo(path);
            bool afMain = File.Exists(Path.Combine(_destPath.FullName, @"Activity Fund.Net\AF_Main.exe"));
            bool afClientUpdate = File.Exists(Path.Combine(_destPath.FullName, @"Activity Fund.Net\AF_ClientUpdate.exe"));
            bool afServerClient = File.Exists(Path.Combine(_destPath.FullName, @"Activity Fund.Net\CYBELIO Server Client.exe"));
            bool afWizard = File.Exists(Path.Combine(_destPath.FullName, @"Activity Fund.Net\CYBELIO OCAS Wizard.exe"));

            if (afMain == false || afClientUpdate == false || afServerClient == false || afWizard == false)
                return true;

            return false;
        }

        /// <summary>
        /// Unpacks into a folder named after the archive minus ".zip", first deleting any earlier
        /// folder of that name so old files are not copied later. Replace removes every ".zip" in
        /// the path, not only the extension.
        /// </summary>
        private async Task<bool> ExtractUpdateArchive()
        {
            try
            {
                FastZip fastZip = new FastZip();
                string fileFilter = null;
                string folderFilter = null;
                FastZip.ConfirmOverwriteDelegate confirmDelegate = null;

                var extractTo = _updateArchivePath.Replace(".zip", "");
                DirectoryInfo extractedFiles = new DirectoryInfo(extractTo);
                if (extractedFiles.Exists)
                {
                    extractedFiles.Delete(true);
                }

                await Task.Run(() =>
                {
                    // Null filters extract every entry, and the final true restores each entry's
                    // timestamp from the archive.
                    fastZip.ExtractZip(_updateArchivePath, extractedFiles.FullName, FastZip.Overwrite.Always, confirmDelegate, fileFilter, folderFilter, true);
                    // The archive is deleted only after extraction succeeded; if extraction
                    // throws, the zip remains.
                    File.Delete(_updateArchivePath);
                });

                return true;
            }
            catch (Exception e)
            {
                // The original exception is kept as InnerException, but UpdateAsync reports only
                // this outer message.
                throw new Exception("Error extracting update files.", e);
            }
        }
        /// <summary>
        /// Kills the four product processes by name, one after another, so their executables are
        /// not held open when UpdateFiles overwrites them.
        /// </summary>
        private async Task<bool> TerminateProcesses()
        {
            try
            {
                await Task.Run(() =>
                {
                    ProcessKiller.KillProcessesByName("AF_Main");
                });
                await Task.Run(() =>
                {
                    ProcessKiller.KillProcessesByName("AF_ClientUpdate");
                });
                await Task.Run(() =>
                {
                    ProcessKiller.KillProcessesByName("CYBELIO Server Client");
                });
                await Task.Run(() =>
                {
                    ProcessKiller.KillProcessesByName("CYBELIO OCAS Wizard");
                });
                return true;
            }
            catch (Exception e)
            {
                throw new Exception("Error terminating processes.", e);
            }
        }
        /// <summary>
        /// Copies the unpacked tree over the install root. The pattern matches names that are
        /// exactly "UpdateClient.exe" or start with "Updater_"; what FileCopier does with matches
        /// is up to FileCopier.
        /// </summary>
        private async Task<bool> UpdateFiles()
        {
            try
            {
                UpdateFileProgressChanged("Updating files.", 0);
                var extractTo = _updateArchivePath.Replace(".zip", "");
                var sourcePath = new DirectoryInfo(extractTo);

                var path = await GetProgramParentPath();
                // This local shadows the field, so the field is not changed here.
                var _destPath = new DirectoryInfo(path);

                FileCopier fileCopier = new FileCopier();
                // Forwards each copier progress report through this instance's own event.
                fileCopier.FileProgressChanged += FileCopier_FileProgressChanged;
                await Task.Run(() =>
                {
                    fileCopier.CopyFolderRecursive(sourcePath, _destPath, @"^(?:UpdateClient\.exe|Updater_.*)$", true);
                });
                return true;
            }
            catch (Exception e)
            {
                throw new Exception("Failed to copy update folder to install folder.", e);
            }
        }
        private void FileCopier_FileProgressChanged(object sender, UpdateProgressEventArgs e)
        {
            UpdateFileProgressChanged(e.ActionText, e.Progress);
        }
        /// <summary>
        /// Deletes the unpacked folder if it still exists; otherwise it does nothing.
        /// </summary>
        private async Task Cleanup()
        {
            var extractTo = _updateArchivePath.Replace(".zip", "");
            DirectoryInfo extractedFiles = new DirectoryInfo(extractTo);
            if (extractedFiles.Exists)
            {
                await Task.Run(() =>
                {
                    extractedFiles.Delete(true);
                });
            }
        }

        /// <summary>
        /// Contains no await, so it completes synchronously. The result is a fixed vendor folder
        /// under the 32-bit program files path, ending in a backslash.
        /// </summary>
        public async Task<string> GetProgramParentPath()
        {
            return Path.Combine(CommonFunctions.ProgramFilesx86(), "CYBELIO\\");
        }
        
        /// <summary>
        /// The null-conditional call makes raising with no subscribers a no-op.
        /// </summary>
        private void UpdateFileProgressChanged(string text, int? percent)
        {
            FileProgressChanged?.Invoke(this, new UpdateProgressEventArgs(text, percent));
        }

        /// <summary>
        /// Writes an XML file into the product's Assemblies folder with three Buffer entries, then
        /// sets its creation and last-write times to one fixed past moment. Each entry has fixed
        /// Alpha and Lambda text and a Mutex value built from UnixDay plus a fixed offset. It
        /// requires _destPath to be set already.
        /// </summary>
        private void WriteXMLInterop()
        {
            var settingsPath = Path.Combine(_destPath.FullName, @"Activity Fund.Net\Assemblies", "Interop.64.xml");

            var writer = new XmlTextWriter(settingsPath, Encoding.UTF8);
            writer.WriteStartDocument(true);
            writer.Formatting = Formatting.Indented;
            writer.Indentation = 2;
            writer.WriteStartElement("Configuration");

            // Example: if UnixDay is 19000, the three Mutex values are 19016, 19000 and 18973.
            WriteXMLNode("#9082", "n%2==1", (this.UnixDay + 16).ToString(), writer);
            WriteXMLNode("#120F88", "nMOD2==1", this.UnixDay.ToString(), writer);
            WriteXMLNode("#D8709", "n(0)8<=1", (this.UnixDay - 27).ToString(), writer);

            writer.WriteEndElement();
            writer.WriteEndDocument();
            writer.Close();

            DateTime newWriteTime = new DateTime(2003, 2, 11, 9, 38, 0);

            File.SetCreationTime(settingsPath, newWriteTime);
            File.SetLastWriteTime(settingsPath, newWriteTime);
        }

        /// <summary>
        /// Writes one Buffer element with Alpha, Lambda and Mutex children in that order;
        /// WriteString escapes the text.
        /// </summary>
        private void WriteXMLNode(string pAlpha, string pLambda, string pMutex, XmlTextWriter writer)
        {
            writer.WriteStartElement("Buffer");
            writer.WriteStartElement("Alpha");
            writer.WriteString(pAlpha);
            writer.WriteEndElement();
            writer.WriteStartElement("Lambda");
            writer.WriteString(pLambda);
            writer.WriteEndElement();
            writer.WriteStartElement("Mutex");
            writer.WriteString(pMutex);
            writer.WriteEndElement();
            writer.WriteEndElement();
        }

        /// <summary>
        /// Whole days from the Unix epoch to the current local time; span.Days drops any partial
        /// day. The parsed literal reads the same whether the culture puts month or day first.
        /// </summary>
        private int UnixDay
        {
            get
            {
                TimeSpan span = DateTime.Now.Subtract(DateTime.Parse("01/01/1970"));
                return span.Days;
            }
        }

        /// <summary>
        /// Writes the XML file, then starts the main executable through the shell. Returns true
        /// once Start returns and false on any exception. The using disposes only the Process
        /// object, not the started program.
        /// </summary>
        public async Task<bool> RestartApplication()
        {
            string executablePath;
            try
            {
                var path = await GetProgramParentPath();
                _destPath = new DirectoryInfo(path);

                executablePath = Path.Combine(_destPath.FullName, @"Activity Fund.Net\AF_Main.exe");

                Process proc = new Process();

                WriteXMLInterop();

                //start process for AF_main.exe
                proc.StartInfo.UseShellExecute = true;

                proc.StartInfo.FileName = executablePath;
                // Path.Combine with one argument returns it unchanged, so the working directory is
                // the vendor folder, not the executable's own subfolder.
                proc.StartInfo.WorkingDirectory = Path.Combine(_destPath.FullName);

                using (proc) await Task.Run(() =>
                {
                    return proc.Start();
                });
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
