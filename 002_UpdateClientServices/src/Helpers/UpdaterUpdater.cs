/*
 * Updates the updater itself. It copies every file in the running assembly's folder into the
 * configured install folder, reports copy progress as its own event, and then starts step 2 of the
 * update from the install folder. Of the other interface members, four throw NotSupportedException
 * and two return fixed values.
 */
using System;
using System.IO;
using System.Reflection;
using System.Threading.Tasks;
using UpdateClient.Services.Models;
using UpdaterApi.Dto;

namespace UpdateClient.Services.Helpers
{
    public class UpdaterUpdater : UpdaterBase, IAppUpdater
    {
        /// <summary>
        /// One result object is kept for the whole instance. It starts as Success, and only
        /// UpdateAsync's failure branch changes it.
        /// </summary>
        private UpdateResult _result = new UpdateResult { SuccessCode = SuccessCode.Success };
        public event EventHandler<UpdateProgressEventArgs> FileProgressChanged;

        /// <summary>
        /// Set by UpdateAsync, and needed before UpdateFiles reads InstallPath.
        /// </summary>
        private ClientSettings _clientSettings;

        public async Task<UpdateResult> UpdateAsync(ClientSettings clientSettings, BuildDto build)
        {
            _clientSettings = clientSettings;

            // A failed copy comes out of UpdateFiles as an exception, which leaves UpdateAsync
            // before ContinueUpdate is reached.
            if (!await UpdateFiles()) { _result.SuccessCode = SuccessCode.Error; _result.Message = "Failed to update files."; }

            ContinueUpdate(_clientSettings);

            return _result;
        }

        public Task<DateTime> GetCurrentBuildDate()
        {
            throw new NotSupportedException();
        }

        private async Task<bool> UpdateFiles()
        {
            try
            {
                UpdateFileProgressChanged("Updating files.", 0);
                // The source is the folder this process runs from, such as the unpacked archive
                // subfolder.
                var sourcePath = new DirectoryInfo(Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath));
                var destPath = new DirectoryInfo(_clientSettings.InstallPath);
                var fileCopier = new FileCopier();
                fileCopier.FileProgressChanged += FileCopier_FileProgressChanged;
                // The pattern matches any name that does not begin with "UpdateClient.exe", so
                // "App.dll" matches and "UpdateClient.exe" does not.
                await Task.Run(() => fileCopier.CopyFolderRecursive(sourcePath, destPath, "^(?!UpdateClient\\.exe)", true));

                return true;

            }
            catch (Exception e)
            {
                throw new Exception("Failed to copy update folder to install folder.", e);
            }
        }

        private void FileCopier_FileProgressChanged(object sender, UpdateProgressEventArgs e)
        {
            // Re-raises FileCopier progress with this updater as the sender.
            UpdateFileProgressChanged(e.ActionText, e.Progress);
        }

        private void UpdateFileProgressChanged(string text, int? percent)
        {
            FileProgressChanged?.Invoke(this, new UpdateProgressEventArgs(text, percent));
        }

        /// <summary>
        /// Four members are unsupported here and throw; GetProgramParentPath returns "" and
        /// CheckMissingFiles returns false.
        /// </summary>
        public Task<UpdateResult> ResumeUpdate(ClientSettings clientSettings)
        {
            throw new NotSupportedException();
        }

        public Task<BuildDto> GetCurrentBuildFromFile()
        {
            throw new NotSupportedException();
        }

        public Task<bool> RestartApplication()
        {
            throw new NotSupportedException();
        }

        public async Task<string> GetProgramParentPath()
        {
            return "";
        }

        public async Task<bool> CheckMissingFiles()
        {
            return false;
        }
    }
}
