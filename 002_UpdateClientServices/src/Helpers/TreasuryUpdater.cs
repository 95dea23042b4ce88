using System;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Reflection;
using System.IO;
using UpdaterApi.Dto;
using UpdateClient.Services.Models;
using ICSharpCode.SharpZipLib.Zip;

namespace UpdateClient.Services.Helpers
{
    /// <summary>
    /// Handles updating the Treasury application.
    /// 
    /// All processing methods in this class are fail-fast.  Any errors encountered will terminate execution of the method and update _result
    /// with the appropriate success code and message.
    /// </summary>
    public class TreasuryUpdater : UpdaterBase, IAppUpdater
    {
        /// <summary>
        /// One result object is shared by every step, so a failure sets its code and message and
        /// later steps return the same instance.
        /// </summary>
        private UpdateResult _result = new UpdateResult() { SuccessCode = SuccessCode.Success};
        private DirectoryInfo _destPath;
        private string _updateArchivePath;
        /// <summary>
        /// Initialised to an empty delegate so raising the event never needs a null check when no
        /// handler is attached.
        /// </summary>
        public event EventHandler<UpdateProgressEventArgs> FileProgressChanged = delegate { };

        /// <summary>
        /// Extracts the update archive, terminates the necessary processes, copies files from the update archive to the application folder.
        /// </summary>
        /// <param name="clientSettings"></param>
        /// <returns></returns>
        public async Task<UpdateResult> UpdateAsync(ClientSettings clientSettings, BuildDto build)
        {
            // The extracted folder is always this path with ".zip" removed, e.g.
            // "C:\Temp\build.zip" gives "C:\Temp\build".
            _updateArchivePath = clientSettings.ArchivePath;
            try
            {
                //set progress text
                await Task.Run(() => { UpdateFileProgressChanged("Extracting files.", 0); });
                //extract update files
                if (!await ExtractUpdateArchive())
                {
                    _result.SuccessCode = SuccessCode.Error;
                    _result.Message = "Failed to extract files.";
                    return _result;
                }

                //Add Build File
                if(!await AddBuildJsonToUpdateFolder(clientSettings, build))
                {
                    _result.SuccessCode = SuccessCode.Error;
                    _result.Message = "Failed to extract files.";
                    return _result;
                }


                //set progress text
                await Task.Run(() => { UpdateFileProgressChanged("Checking for updates to CYBELIO Updater.", 0); });

                //check for updates to autoupdater
                if (UpdaterRequiresUpdate(clientSettings, UpdateFileProgressChanged))
                {
                    // The updater is replaced before any program is stopped or file copied, so the
                    // rest of the update waits for ResumeUpdate after the restart.
                    await Task.Run(() => { UpdateFileProgressChanged("Update for CYBELIO Updater found.  Restarting.", 100); });
                    _result.SuccessCode = SuccessCode.RestartUpdater;
                    _result.Message = "Update for CYBELIO Updater found.  Restarting.";
                    //start updater update process and end application.
                    InitiateUpdaterUpdate(clientSettings);
                    return _result;
                }
                // ResumeUpdate returns the same shared result instance, so this assignment keeps a
                // single result object.
                _result = await ResumeUpdate(clientSettings);
            }
            catch (Exception ex)
            {
                _result.SuccessCode = SuccessCode.Error;
                _result.Message = ex.Message;
            }
            return _result;
        }

        /// <summary>
        /// Terminates the processes and updates files during an update, after CYBELIO Updater has been restarted, if an update of CYBELIO Updater was required.
        /// </summary>
        /// <param name="clientSettings"></param>
        /// <returns></returns>
        public async Task<UpdateResult> ResumeUpdate(ClientSettings clientSettings)
        {
            // Sets the archive path again because after an updater restart this is called directly
            // without UpdateAsync.
            _updateArchivePath = clientSettings.ArchivePath;
            try
            {
                //set progress text
                await Task.Run(() => { UpdateFileProgressChanged("Terminating processes.", 0); });
                //terminate Treasury, TreasMX, CYBELIO programs
                if (!await TerminateProcesses())
                {
                    _result.SuccessCode = SuccessCode.Error;
                    _result.Message = "Failed to terminate processes.";
                    return _result;
                }
                //set progress text
                await Task.Run(() => { UpdateFileProgressChanged("Updating files.", 0); });
                //update files
                if (!await UpdateFiles())
                {
                    _result.SuccessCode = SuccessCode.Error;
                    _result.Message = "Failed to update files.";
                    return _result;
                }
                //cleanup files
                await Cleanup();
            }
            catch (Exception ex)
            {
                _result.SuccessCode = SuccessCode.Error;
                _result.Message = ex.Message;
            }
            return _result;
        }

        /// <summary>
        /// Gets the build date from the .exe files in the destination folder.
        /// </summary>
        /// <returns></returns>
        public async Task<DateTime> GetCurrentBuildDate()
        {
            try
            {
                // The install root also fixes _destPath, which GetCurrentBuildDate,
                // CheckMissingFiles and RestartApplication all reset before use.
                var parentPath = await GetProgramParentPath();
                _destPath = new DirectoryInfo(parentPath);

                // The build date is the newest write time among the four executables. A missing
                // file reports the year-1601 file time and does not throw, so it never wins.
                var date1 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Treasury\Treasury.exe")).LastWriteTime;
                var date2 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Treasury\TreasMX.exe")).LastWriteTime;
                var date3 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Treasury\CYBELIO Server Client.exe")).LastWriteTime;
                var date4 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Treasury\CYBELIO OCAS Wizard.exe")).LastWriteTime;

                var dateCompare1 = date1 > date2 ? date1 : date2;
                var dateCompare2 = date3 > date4 ? date3 : date4;

                return await Task.Run(() =>
                {
                    return dateCompare1 > dateCompare2 ? dateCompare1 : dateCompare2;
                });
            }
            catch
            {
                // Any failure reports DateTime.MinValue, which is older than every real build.
                return new DateTime();
            }
        }
        /// <summary>
        /// Gets the current build from the Treasury build file.
        /// </summary>
        /// <returns></returns>
        public async Task<BuildDto> GetCurrentBuildFromFile()
        {
            var build = new BuildDto();
            try
            {
                // The build file is read from the folder holding this assembly, not from the
                // Treasury install folder.
                string path = Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath);
                var buildFilePath = Path.Combine(path, "UpdateClient.Build");
                var json = await Task.Run(() => File.ReadAllText(buildFilePath));
                build = Newtonsoft.Json.JsonConvert.DeserializeObject<BuildDto>(json);
            }
            catch
            {

            }
            // An unreadable file or bad JSON gives an empty BuildDto, never null or an exception.
            return build;
        }
        /// <summary>
        /// Checks whether any of the application executables are missing.
        /// </summary>
        /// <returns></returns>
        public async Task<bool> CheckMissingFiles()
        {
            var parentPath = await GetProgramParentPath();
            _destPath = new DirectoryInfo(parentPath);

            var treasuryExists = File.Exists(
                Path.Combine(_destPath.FullName, @"Treasury\Treasury.exe"));
            var treasMxExists = File.Exists(
                Path.Combine(_destPath.FullName, @"Treasury\TreasMX.exe"));
            var serverClientExists = File.Exists(
                Path.Combine(_destPath.FullName, @"Treasury\CYBELIO Server Client.exe"));
            var wizardExists = File.Exists(
                Path.Combine(_destPath.FullName, @"Treasury\CYBELIO OCAS Wizard.exe"));

            // Returns true as soon as any one of the four executables is absent.
            if(!treasuryExists || !treasMxExists || !serverClientExists || !wizardExists)
            { return true; }

            return false;
        }
        /// <summary>
        /// Extracts the contents of the update .zip file.
        /// </summary>
        /// <returns></returns>
        private async Task<bool> ExtractUpdateArchive()
        {
            try
            {
                var fastZip = new FastZip();
                string fileFilter = null;
                string folderFilter = null;
                // The target folder is the archive path without ".zip". Any earlier extraction is
                // deleted first so old files cannot mix in.
                var sourcePath = new DirectoryInfo(_updateArchivePath.Replace(".zip", ""));
                FastZip.ConfirmOverwriteDelegate confirmDelegate = null;

                if (sourcePath.Exists)
                    sourcePath.Delete(true);

                await Task.Run(() =>
                {
                    // The final true keeps empty directories from the archive. The archive is
                    // deleted only after extraction succeeds, so a rerun after this point has no
                    // zip to extract.
                    fastZip.ExtractZip(_updateArchivePath, sourcePath.FullName, FastZip.Overwrite.Always,
                        confirmDelegate, fileFilter, folderFilter, true);
                    File.Delete(_updateArchivePath);
                });
                return true;
            }
            catch (Exception ex)
            {
                // The method never returns false; failures surface as exceptions that UpdateAsync
                // turns into an Error result.
                throw new Exception("Error extracting update files.", ex);
            }
        }

        /// <summary>
        /// Terminates the background and foreground processes for Treasury.
        /// </summary>
        /// <returns></returns>
        private async Task<bool> TerminateProcesses()
        {
            try
            {
                // Processes are stopped one at a time so no program still holds an executable open
                // while files are overwritten.
                await Task.Run(() => { ProcessKiller.KillProcessesByName("Treasury"); });
                await Task.Run(() => { ProcessKiller.KillProcessesByName("TreasMX"); });
                await Task.Run(() => { ProcessKiller.KillProcessesByName("CYBELIO Server Client"); });
                await Task.Run(() => { ProcessKiller.KillProcessesByName("CYBELIO OCAS Wizard"); });

                return true;
            }
            catch (Exception ex)
            {
                throw new Exception("Error terminating processes.", ex);
            }
        }
        /// <summary>
        /// Updates the files in the files folder.
        /// </summary>
        /// <returns></returns>
        private async Task<bool> UpdateFiles()
        {
            try
            {
                UpdateFileProgressChanged("Updating files.", 0);

                var sourcePath = new DirectoryInfo(_updateArchivePath.Replace(".zip", ""));
                var parentPath = await GetProgramParentPath(); 
                var destPath = new DirectoryInfo(parentPath);

                //copy the files to the destination.
                FileCopier fileCopier = new FileCopier();
                fileCopier.FileProgressChanged += FileCopier_FileProgressChanged;

                //ignore copying UpdateClient.exe and Updater_ files
                //need to do it this way because .net framework doesn't support
                //ignore file templates for directory copy
                await Task.Run(() => { fileCopier.CopyFolderRecursive(sourcePath, destPath, @"^(?:UpdateClient\.exe|Updater_.*)$", true); });

                return true;
            }
            catch (Exception ex)
            {
                throw new Exception("Failed to copy update folder to install folder.", ex);
            }
        }
        private void FileCopier_FileProgressChanged(object sender, UpdateProgressEventArgs e)
        {
            UpdateFileProgressChanged(e.ActionText, e.Progress);
        }
        /// <summary>
        /// Clean up the update directory after the files are successfully updated.
        /// </summary>
        private async Task Cleanup()
        {
            //delete the extracted update
            var updateDir = new DirectoryInfo(_updateArchivePath.Replace(".zip", ""));
            if (updateDir.Exists)
            {
                await Task.Run(() => { updateDir.Delete(true); });
            }
        }

        public async Task<string> GetProgramParentPath()
        {
            // Only an exact match on the working directory selects the C:\EDS layout; any other
            // directory uses the Program Files (x86) layout.
            if(Environment.CurrentDirectory == @"C:\EDS\Treasury")
            {
                return @"C:\EDS\";
            }
            return Path.Combine(CommonFunctions.ProgramFilesx86(), @"CYBELIO\");
        }

        private void UpdateFileProgressChanged(string text, int? percent)
        {

            FileProgressChanged(this, new UpdateProgressEventArgs(text, percent));

        }

        public async Task<bool> RestartApplication()
        {
            try
            {
                var parentPath = await GetProgramParentPath();
                _destPath = new DirectoryInfo(parentPath);

                // Restarts only Treasury.exe; the other three stopped programs are not relaunched.
                var treasuryApp = Path.Combine(_destPath.FullName, "Treasury", "Treasury.exe");


                var p = new Process();
                p.StartInfo.UseShellExecute = true;
                p.StartInfo.FileName = treasuryApp;
                p.StartInfo.WorkingDirectory = Path.Combine(_destPath.FullName, "Treasury");
                using (p) await Task.Run(() => p.Start());
                return true;
            }
            catch (Exception)
            {
                // Launch failures are reported as false rather than thrown.
                return false;
            }
        }
    }
}
