/*
 * Updates the Trends application from a downloaded zip. UpdateAsync reads the archive path, shared
 * path and institution code from ClientSettings into fields. It then extracts the archive beside
 * itself, copies the license file and calls AddBuildJsonToUpdateFolder. When UpdaterRequiresUpdate
 * reports true it calls InitiateUpdaterUpdate and returns RestartUpdater; otherwise it continues
 * into ResumeUpdate. ResumeUpdate kills the Trends-family processes, copies the extracted folder
 * recursively into the shared path, copies the shared build file into the program folder, then
 * deletes the extracted folder and any Executables and System folders in the program folder. The
 * private steps read their paths from the fields rather than from parameters, so the fields must
 * be set before any step runs.
 */
using System;
using System.Diagnostics;
using System.Threading.Tasks;
using System.IO;
using UpdaterApi.Dto;
using UpdateClient.Services.Models;
using ICSharpCode.SharpZipLib.Zip;

namespace UpdateClient.Services.Helpers
{
    /// <summary>
    /// Handles updating the Trends application.
    /// 
    /// All processing methods in this class are fail-fast.  Any errors encountered will terminate execution of the method and update _result
    /// with the appropriate success code and message.
    /// </summary>
    public class TrendsUpdater : UpdaterBase, IAppUpdater
    {
        /// <summary>
        /// UpdateAsync and ResumeUpdate share this one object: each failure branch overwrites its
        /// code and message, and ResumeUpdate returns the same instance that UpdateAsync then
        /// assigns back to itself.
        /// </summary>
        private UpdateResult _result = new UpdateResult() { SuccessCode = SuccessCode.Success };
        private DirectoryInfo _destPath;
        /// <summary>
        /// The extracted folder is derived from this path by removing ".zip", e.g.
        /// "C:\Temp\build.zip" becomes "C:\Temp\build"; ExtractUpdateArchive, UpdateFiles and
        /// Cleanup all derive it the same way.
        /// </summary>
        private string _updateArchivePath;
        /// <summary>
        /// Root the update is copied into, and the folder whose Autoupdate subfolder receives the
        /// license file and supplies UpdateClient.Build.
        /// </summary>
        private string _trendsSharedPath;
        /// <summary>
        /// Read only by copyLicenseFile to build the license file name, and set only in
        /// UpdateAsync.
        /// </summary>
        private string _instNumPadded;
        /// <summary>
        /// The empty default handler lets UpdateFileProgressChanged raise the event without a null
        /// check when nobody has subscribed.
        /// </summary>
        public event EventHandler<UpdateProgressEventArgs> FileProgressChanged = delegate { };

        /// <summary>
        /// Extracts the update archive, terminates the necessary processes, copies files from the update archive to the application folder.
        /// </summary>
        /// <param name="clientSettings"></param>
        /// <returns></returns>
        public async Task<UpdateResult> UpdateAsync(ClientSettings clientSettings, BuildDto build)
        {

            _updateArchivePath = clientSettings.ArchivePath;
            _trendsSharedPath = clientSettings.TrendsSharedPath;
            // The "000" format pads to at least three digits: 7 becomes "007", while 1234 stays
            // "1234".
            _instNumPadded = clientSettings.InstitutionCode.ToString("000");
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
                if (!await AddBuildJsonToUpdateFolder(clientSettings, build))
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
                    // Nothing is killed or copied on this path, and Cleanup doesn't run, so the
                    // extracted folder stays on disk for ResumeUpdate to use after the restart.
                    await Task.Run(() => { UpdateFileProgressChanged("Update for CYBELIO Updater found.  Restarting.", 100); });
                    _result.SuccessCode = SuccessCode.RestartUpdater;
                    _result.Message = "Update for CYBELIO Updater found.  Restarting.";
                    //start updater update process and end application.
                    InitiateUpdaterUpdate(clientSettings);
                    return _result;
                }
                // ResumeUpdate works from the folder extracted above, because it derives the same
                // path from the archive path.
                _result = await ResumeUpdate(clientSettings);
            }
            catch (Exception ex)
            {
                // The private steps wrap their causes, so Message is the wrapper text, such as
                // "Error extracting update files.", not the inner exception's message.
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
            // This can be the entry point after a restart, when UpdateAsync hasn't run on this
            // instance, so the paths are read again here; _instNumPadded isn't needed because only
            // extraction uses it.
            _updateArchivePath = clientSettings.ArchivePath;
            _trendsSharedPath = clientSettings.TrendsSharedPath;
            try
            {
                //set progress text
                await Task.Run(() => { UpdateFileProgressChanged("Terminating processes.", 0); });
                //terminate trends, trendsbar, CYBELIO programs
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
                // The value comes from the _trendsSharedPath field, so ClientSettings must already
                // have been applied or the path is null and the catch returns MinValue.
                var trendsSharedPath = await GetTrendsSharedAutoUpdatePath();
                _destPath = new DirectoryInfo(trendsSharedPath);


                // FileInfo doesn't throw for a missing file; LastWriteTime then reports 1601-01-01
                // (converted to local time), so an absent exe loses every comparison below.
                var date1 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Executables\TrendsBar.exe")).LastWriteTime;
                var date2 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Executables\Trends.exe")).LastWriteTime;
                var date3 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Executables\TrendsDskUtilty.exe")).LastWriteTime;
                var date4 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Executables\TH.exe")).LastWriteTime;
                var date5 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Executables\Trends Local DB Changer.exe")).LastWriteTime;
                var date6 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Executables\CYBELIO DB Changer.exe")).LastWriteTime;
                var date7 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Executables\TrendsFTPWait.exe")).LastWriteTime;
                var date8 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Executables\TrendsReboot.exe")).LastWriteTime;
                var date9 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Executables\TrendsBoot.exe")).LastWriteTime;
                var date10 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Executables\MainMenuProxy.exe")).LastWriteTime;
                var date11 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Executables\CYBELIO Server Client.exe")).LastWriteTime;
                var date12 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Executables\CYBELIO OCAS Wizard.exe")).LastWriteTime;
                var date13 = new FileInfo(
                    Path.Combine(_destPath.FullName, @"Executables\0525CYBELIO.exe")).LastWriteTime;
                // A pairwise knockout over the 13 dates: if TH.exe (date4) is newest, it wins
                // dateCompare3, then dateCompare8, then dateCompare10, and finally the comparison
                // returned below.
                var dateCompare1 = date1 > date2 ? date1 : date2;
                var dateCompare2 = date11 > date12 ? date11 : date12;
                var dateCompare3 = date3 > date4 ? date3 : date4;
                var dateCompare4 = date5 > date6 ? date5 : date6;
                var dateCompare5 = date7 > date8 ? date7 : date8;
                var dateCompare6 = date9 > date10 ? date9 : date10;
                var dateCompare7 = dateCompare1 > dateCompare2 ? dateCompare1 : dateCompare2;
                var dateCompare8 = dateCompare3 > dateCompare4 ? dateCompare3 : dateCompare4;
                var dateCompare9 = dateCompare5 > dateCompare6 ? dateCompare5 : dateCompare6;
                var dateCompare10 = dateCompare7 > dateCompare8 ? dateCompare7 : dateCompare8;
                var dateCompare11 = dateCompare9 > date13 ? dateCompare9 : date13;

                // Only this last comparison runs on the thread pool; the file reads above run on
                // the caller's thread.
                return await Task.Run(() =>
                {
                    return dateCompare10 > dateCompare11 ? dateCompare10 : dateCompare11;
                });
            }
            catch
            {
                // new DateTime() equals DateTime.MinValue, which callers get when the shared path
                // is null or any file lookup throws.
                return new DateTime();
            }
        }
        /// <summary>
        /// Gets the current build from the Trends build file.
        /// </summary>
        /// <returns></returns>
        public async Task<BuildDto> GetCurrentBuildFromFile()
        {
            // Because the catch below is empty, a missing or unreadable file yields this default
            // BuildDto; JSON text "null" makes DeserializeObject return null instead.
            var build = new BuildDto();
            DirectoryInfo destPath;
            try
            {
                var parentPath = await GetProgramParentPath();
                destPath = new DirectoryInfo(parentPath);
                // Reads from the program folder, which is where copyBuildInfoFile places the file
                // after a successful copy.
                var buildFilePath = Path.Combine(destPath.FullName, "UpdateClient.Build");
                var json = await Task.Run(() => File.ReadAllText(buildFilePath));
                build = Newtonsoft.Json.JsonConvert.DeserializeObject<BuildDto>(json);
            }
            catch
            {

            }
            return build;
        }
        /// <summary>
        /// Checks whether any of the application executables are missing.  Always reports none missing.
        /// </summary>
        /// <returns></returns>
        public async Task<bool> CheckMissingFiles()
        {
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
                var sourcePath = new DirectoryInfo(_updateArchivePath.Replace(".zip", ""));
                FastZip.ConfirmOverwriteDelegate confirmDelegate = null;

                // Removes the output of any earlier extraction first, so stale files aren't
                // carried into the recursive copy.
                if (sourcePath.Exists)
                    sourcePath.Delete(true);

                // The null filters extract every entry. The final true asks FastZip to restore
                // entry timestamps, so extracted files keep the dates stored in the archive.
                await Task.Run(() =>
                {
                    //destination path is the contents of the directory
                    fastZip.ExtractZip(_updateArchivePath, sourcePath.FullName, FastZip.Overwrite.Always,
                        confirmDelegate, fileFilter, folderFilter, true);
                    // The archive is deleted only after extraction returns; if ExtractZip throws,
                    // the zip stays on disk.
                    File.Delete(_updateArchivePath);
                });

                // A missing or failed license copy throws here, so the whole extraction step fails
                // and is reported as "Error extracting update files.".
                copyLicenseFile(sourcePath.FullName);
                
                return true;
            }
            catch (Exception ex)
            {
                throw new Exception("Error extracting update files.", ex);
            }
        }

        /// <summary>
        /// Receives the extracted folder despite the parameter name. For code "007" it copies
        /// "&lt;extracted&gt;\Autoupdate\currentBuildInfo57652\schol007.cmp" to
        /// "&lt;shared&gt;\Autoupdate\schol007.cmp", overwriting, and throws when the source file
        /// is absent.
        /// </summary>
        private void copyLicenseFile(string archivePath)
        {
            var autoUpdatePath = Path.Combine(_trendsSharedPath, "Autoupdate");
            var extractPath = Path.Combine(archivePath, @"Autoupdate\currentBuildInfo57652");
            // The leading backslash is needed because the name is joined to the folders by string
            // concatenation, not Path.Combine.
            var licenseFileName = "\\schol" + _instNumPadded + ".cmp";
            
            if(File.Exists(extractPath + licenseFileName))
            {
                try
                {
                    //copy license file
                    File.Copy(extractPath + licenseFileName, autoUpdatePath + licenseFileName, true);
                }
                catch(Exception ex)
                {
                    throw new Exception("Error Copying License File.",ex);
                }
                finally
                {
                    // Runs whether or not the copy succeeded, which removes the subfolder from the
                    // extracted tree before UpdateFiles copies it to the shared path.
                    Directory.Delete(extractPath, true);
                }
            }
            else
            {
                throw new Exception("No License File Available.");
            }
        }
        /// <summary>
        /// Copies "&lt;shared&gt;\Autoupdate\UpdateClient.Build" into the program folder, where
        /// GetCurrentBuildFromFile reads it; when the source is absent it silently does nothing.
        /// </summary>
        private async Task copyBuildInfoFile()
        {
            var buildFilePath = Path.Combine(_trendsSharedPath, "Autoupdate");
            var buildFileName = "\\UpdateClient.Build";
            var programPath = await GetProgramParentPath();
            var programFolder = new DirectoryInfo(programPath);
            var destPath = programFolder.FullName + buildFileName;
            
            if (File.Exists(buildFilePath + buildFileName))
            {
                try
                {
                    //copy build file
                    File.Copy(buildFilePath + buildFileName, destPath, true);
                }
                catch (Exception ex)
                {
                    throw new Exception("Error Copying Build File.", ex);
                }
            }
        }
        /// <summary>
        /// Terminates the background and foreground processes for Trends.
        /// </summary>
        /// <returns></returns>
        private async Task<bool> TerminateProcesses()
        {
            try
            {
                // The kills run one after another in this order, each awaited before the next;
                // names are given without the .exe extension.
                await Task.Run(() => { ProcessKiller.KillProcessesByName("Trends"); });
                await Task.Run(() => { ProcessKiller.KillProcessesByName("TrendsBar"); });
                await Task.Run(() => { ProcessKiller.KillProcessesByName("MainMenuProxy"); });
                await Task.Run(() => { ProcessKiller.KillProcessesByName("0525CYBELIO"); });
                await Task.Run(() => { ProcessKiller.KillProcessesByName("CYBELIO DB Changer"); });
                await Task.Run(() => { ProcessKiller.KillProcessesByName("Trends Local DB Changer"); });
                await Task.Run(() => { ProcessKiller.KillProcessesByName("TrendsBoot"); });
                await Task.Run(() => { ProcessKiller.KillProcessesByName("TrendsDskUtilty"); });
                await Task.Run(() => { ProcessKiller.KillProcessesByName("TrendsFTPWait"); });
                await Task.Run(() => { ProcessKiller.KillProcessesByName("TrendsReboot"); });
                await Task.Run(() => { ProcessKiller.KillProcessesByName("TH"); });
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
                var trendsSharedPath = await GetTrendsSharedAutoUpdatePath();
                var destPath = new DirectoryInfo(trendsSharedPath);
                // The recursive copy below skips names matching UpdateClient.exe, so any copy
                // already in Executables is deleted here rather than overwritten.
                var updateEXE = Path.Combine(destPath.FullName, "Autoupdate", "Executables", "Updateclient.exe");
                if(File.Exists(updateEXE))
                {
                    File.Delete(updateEXE);
                }

                //copy the files to the destination.
                FileCopier fileCopier = new FileCopier();
                // Copier progress is forwarded to this class's event. The copy that follows skips
                // names matching ^(?:UpdateClient\.exe|Updater_.*)$; the anchors make it match
                // whole names only, so "Updater_Setup.msi" is skipped but "MyUpdater_x.dll" is
                // copied.
                fileCopier.FileProgressChanged += FileCopier_FileProgressChanged;

                //ignore copying UpdateClient.exe and Updater_ files
                //need to do it this way because .net framework doesn't support
                //ignore file templates for directory copy
                await Task.Run(() => { fileCopier.CopyFolderRecursive(sourcePath, destPath, @"^(?:UpdateClient\.exe|Updater_.*)$",true); });

                // Runs only after the copy has returned without throwing, so the program folder
                // receives the build file only after the shared files are in place.
                await copyBuildInfoFile();
                return true;
            }
            catch (Exception ex)
            {
                // Shows a modal message box and waits for the user to dismiss it before the
                // wrapped exception is thrown.
                System.Windows.Forms.MessageBox.Show(ex.Message);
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
            // The existence checks stop Delete from throwing DirectoryNotFoundException when a
            // folder is already gone; each delete is recursive.
            if (updateDir.Exists)
            {
                await Task.Run(() => { updateDir.Delete(true); });
            }
            // After the extracted folder is gone, any Executables and System folders under the
            // program folder are also removed.
            var programPath = await GetProgramParentPath();
            var updateDirExecutables = new DirectoryInfo(Path.Combine(programPath,"Executables"));
            var updateDirSystem = new DirectoryInfo(Path.Combine(programPath, "System"));

            if (updateDirExecutables.Exists)
            {
                await Task.Run(() => { updateDirExecutables.Delete(true); });
            }
            if(updateDirSystem.Exists)
            {
                await Task.Run(() => { updateDirSystem.Delete(true); });
            }
        }

        /// <summary>
        /// A fixed path under the 32-bit Program Files folder, ending in a separator; it doesn't
        /// depend on ClientSettings.
        /// </summary>
        public async Task<string> GetProgramParentPath()
        {
            return Path.Combine(CommonFunctions.ProgramFilesx86(), @"CYBELIO\Trends 2000\");
        }
        /// <summary>
        /// Returns the field as-is, so the result is null until UpdateAsync or ResumeUpdate has set
        /// it.
        /// </summary>
        public async Task<string> GetTrendsSharedAutoUpdatePath()
        {
            return _trendsSharedPath;
        }

        private void UpdateFileProgressChanged(string text, int? percent)
        {

            // Handlers run on whichever thread calls this, which is a thread-pool thread when
            // callers wrap it in Task.Run.
            FileProgressChanged(this, new UpdateProgressEventArgs(text, percent));

        }

        /// <summary>
        /// Starts Trends.exe from the program folder through the shell and returns false on any
        /// exception; disposing the Process object afterwards doesn't stop the started program.
        /// </summary>
        public async Task<bool> RestartApplication()
        {
            try
            {
                var parentPath = await GetProgramParentPath();
                var destPath = new DirectoryInfo(parentPath);

                var trendsApp = Path.Combine(destPath.FullName, "Trends.exe");


                var p = new Process();
                p.StartInfo.UseShellExecute = true;
                p.StartInfo.FileName = trendsApp;
                p.StartInfo.WorkingDirectory = destPath.FullName;
                using (p) await Task.Run(() => p.Start());
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
