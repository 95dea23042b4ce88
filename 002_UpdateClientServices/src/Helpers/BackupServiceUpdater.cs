using System;
using System.Threading.Tasks;
using System.IO;
using UpdaterApi.Dto;
using UpdateClient.Services.Models;
using ICSharpCode.SharpZipLib.Zip;

namespace UpdateClient.Services.Helpers
{
    /// <summary>
    /// Handles updating the BackupService Windows service, installed under CYBELIO\BackupService.
    /// 
    /// Shaped like TreasuryUpdater, except that the service is stopped instead of processes being
    /// terminated, and started again instead of a program being launched.
    /// </summary>
    public class BackupServiceUpdater : UpdaterBase, IAppUpdater
    {
        private const string ServiceName = "BackupService";
        private UpdateResult _result = new UpdateResult() { SuccessCode = SuccessCode.Success };
        private string _updateArchivePath;
        public event EventHandler<UpdateProgressEventArgs> FileProgressChanged = delegate { };

        /// <summary>
        /// Extracts the update archive, stops the service, copies files from the update archive to the application folder.
        /// </summary>
        public async Task<UpdateResult> UpdateAsync(ClientSettings clientSettings, BuildDto build)
        {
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
                    await Task.Run(() => { UpdateFileProgressChanged("Update for CYBELIO Updater found.  Restarting.", 100); });
                    _result.SuccessCode = SuccessCode.RestartUpdater;
                    _result.Message = "Update for CYBELIO Updater found.  Restarting.";
                    //start updater update process and end application.
                    InitiateUpdaterUpdate(clientSettings);
                    return _result;
                }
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
        /// Stops the service and updates files during an update, after CYBELIO Updater has been restarted, if an update of CYBELIO Updater was required.
        /// </summary>
        public async Task<UpdateResult> ResumeUpdate(ClientSettings clientSettings)
        {
            _updateArchivePath = clientSettings.ArchivePath;
            try
            {
                //set progress text
                await Task.Run(() => { UpdateFileProgressChanged("Stopping service.", 0); });
                //stop the backup service
                if (!await TerminateProcesses())
                {
                    _result.SuccessCode = SuccessCode.Error;
                    _result.Message = "Failed to stop service.";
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
        /// Gets the build date from the service's .exe file.
        /// </summary>
        public async Task<DateTime> GetCurrentBuildDate()
        {
            try
            {
                return new FileInfo(await GetServiceExePath()).LastWriteTime;
            }
            catch
            {
                return new DateTime();
            }
        }

        /// <summary>
        /// Gets the current build from the build file beside this assembly.
        /// </summary>
        public async Task<BuildDto> GetCurrentBuildFromFile()
        {
            var build = new BuildDto();
            try
            {
                string path = Path.GetDirectoryName(new Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath);
                var json = await Task.Run(() => File.ReadAllText(Path.Combine(path, "UpdateClient.Build")));
                build = Newtonsoft.Json.JsonConvert.DeserializeObject<BuildDto>(json);
            }
            catch
            {

            }
            return build;
        }

        /// <summary>
        /// Checks whether the service executable is missing.
        /// </summary>
        public async Task<bool> CheckMissingFiles()
        {
            return !File.Exists(await GetServiceExePath());
        }

        /// <summary>
        /// Extracts the contents of the update .zip file.
        /// </summary>
        private async Task<bool> ExtractUpdateArchive()
        {
            try
            {
                var fastZip = new FastZip();
                var sourcePath = new DirectoryInfo(_updateArchivePath.Replace(".zip", ""));

                if (sourcePath.Exists)
                    sourcePath.Delete(true);

                await Task.Run(() =>
                {
                    fastZip.ExtractZip(_updateArchivePath, sourcePath.FullName, FastZip.Overwrite.Always,
                        null, null, null, true);
                    File.Delete(_updateArchivePath);
                });
                return true;
            }
            catch (Exception ex)
            {
                throw new Exception("Error extracting update files.", ex);
            }
        }

        /// <summary>
        /// Stops the backup service.
        /// </summary>
        private async Task<bool> TerminateProcesses()
        {
            try
            {
                await Task.Run(() => { WindowsServiceHelper.StopService(ServiceName); });
                return true;
            }
            catch (Exception ex)
            {
                throw new Exception("Error stopping service.", ex);
            }
        }

        /// <summary>
        /// Updates the files in the files folder.
        /// </summary>
        private async Task<bool> UpdateFiles()
        {
            try
            {
                UpdateFileProgressChanged("Updating files.", 0);

                var sourcePath = new DirectoryInfo(_updateArchivePath.Replace(".zip", ""));
                var destPath = new DirectoryInfo(await GetProgramParentPath());

                //copy the files to the destination.
                FileCopier fileCopier = new FileCopier();
                fileCopier.FileProgressChanged += FileCopier_FileProgressChanged;

                //ignore copying UpdateClient.exe and Updater_ files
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
            return Path.Combine(CommonFunctions.ProgramFilesx86(), @"CYBELIO\");
        }

        private async Task<string> GetServiceExePath()
        {
            return Path.Combine(await GetProgramParentPath(), ServiceName, ServiceName + ".exe");
        }

        private void UpdateFileProgressChanged(string text, int? percent)
        {
            FileProgressChanged(this, new UpdateProgressEventArgs(text, percent));
        }

        /// <summary>
        /// Starts the backup service again; false when it can't be started.
        /// </summary>
        public async Task<bool> RestartApplication()
        {
            try
            {
                await Task.Run(() => { WindowsServiceHelper.StartService(ServiceName); });
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
