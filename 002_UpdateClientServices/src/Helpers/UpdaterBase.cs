/*
 * Holds the shared steps of a two-step self-update of UpdateClient.exe that are common to product
 * updaters. The archive path minus ".zip" names an unpack folder, and its first subfolder holds
 * the new client. InitiateUpdaterUpdate starts that copy with -UpdateStep:1. ContinueUpdate starts
 * the copy in the install folder with -UpdateStep:2. Each method catches its own exceptions and
 * reports failure as false, or as null for the folder lookup.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading.Tasks;
using Newtonsoft.Json;
using UpdateClient.Services.Models;
using UpdaterApi.Dto;

namespace UpdateClient.Services.Helpers
{
    public abstract class UpdaterBase
    {
        #region Public Methods

        public virtual bool InitiateUpdaterUpdate(ClientSettings clientSettings)
        {
            try
            {
                // A null folder makes Path.Combine throw, and the catch turns that into false.
                var extractedArchiveMainFolder = GetExtractedArchiveMainSubfolder(clientSettings.ArchivePath);
                var exeToUseForUpdate = Path.Combine(extractedArchiveMainFolder, "UpdateClient.exe");
                // The install path handed on is the folder of the running assembly, not
                // clientSettings.InstallPath.
                var installPath = Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath);

                var updateProcess = new Process();
                updateProcess.StartInfo.UseShellExecute = true;
                updateProcess.StartInfo.FileName = exeToUseForUpdate;
                updateProcess.StartInfo.WorkingDirectory = extractedArchiveMainFolder;
                // Each value is passed as "-Name:value" using the property name. Path values are
                // quoted so that spaces survive, for example -InstallPath:"C:\Program Files\App".
                updateProcess.StartInfo.Arguments = "-UpdateStep:1" +
                                                    $" -{nameof(clientSettings.ProductId)}:{clientSettings.ProductId}" +
                                                    $" -{nameof(clientSettings.InstitutionCode)}:{clientSettings.InstitutionCode}" +
                                                    $" -{nameof(clientSettings.SiteCode)}:{clientSettings.SiteCode}" +
                                                    $" -{nameof(clientSettings.InstallPath)}:\"{installPath}\"" +
                                                    $" -{nameof(clientSettings.ArchivePath)}:\"{clientSettings.ArchivePath}\"" +
                                                    $" -{nameof(clientSettings.TrendsSharedPath)}:\"{clientSettings.TrendsSharedPath}\"";
                // The process is not awaited, so true only means that the start did not throw.
                updateProcess.Start();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public virtual bool ContinueUpdate(ClientSettings clientSettings)
        {
            try
            {
                var installPath = clientSettings.InstallPath;
                // Step 2 runs the client already sitting in the install folder, not the one in the
                // archive.
                var exeToUseForUpdate = Path.Combine(installPath, "UpdateClient.exe");

                var updateProcess = new Process();
                updateProcess.StartInfo.UseShellExecute = true;
                updateProcess.StartInfo.FileName = exeToUseForUpdate;
                updateProcess.StartInfo.WorkingDirectory = installPath;
                updateProcess.StartInfo.Arguments = "-UpdateStep:2" +
                                                    $" -{nameof(clientSettings.ProductId)}:{clientSettings.ProductId}" +
                                                    $" -{nameof(clientSettings.InstitutionCode)}:{clientSettings.InstitutionCode}" +
                                                    $" -{nameof(clientSettings.SiteCode)}:{clientSettings.SiteCode}" +
                                                    $" -{nameof(clientSettings.InstallPath)}:\"{clientSettings.InstallPath}\"" +
                                                    $" -{nameof(clientSettings.ArchivePath)}:\"{clientSettings.ArchivePath}\"" +
                                                    $" -{nameof(clientSettings.TrendsSharedPath)}:\"{clientSettings.TrendsSharedPath}\"";
                updateProcess.Start();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        //This method checks for the presence of a new UpdateClient
        public virtual bool UpdaterRequiresUpdate(ClientSettings clientSettings, Action<string, int?> UpdateFileProgressChanged)
        {
            var unzipPath = new DirectoryInfo(clientSettings.ArchivePath.Replace(".zip", ""));
            try
            {
                var extractedArchiveMainSubfolder = GetExtractedArchiveMainSubfolder(clientSettings.ArchivePath);
                // A null folder, returned when nothing was unpacked, makes Directory.GetFiles
                // throw, and the catch returns false for that case too.
                if (extractedArchiveMainSubfolder == "" || Directory.GetFiles(extractedArchiveMainSubfolder, "UpdateClient.exe").Length == 0)
                    return false;
                return true;
            }
            catch
            {
                return false;
            }
        }

        public virtual async Task<bool> AddBuildJsonToUpdateFolder(ClientSettings clientSettings, BuildDto build)
        {
            string buildFilePath;
            try
            {
                var extractedArchiveMainFolder = GetExtractedArchiveMainSubfolder(clientSettings.ArchivePath);
                buildFilePath = Path.Combine(extractedArchiveMainFolder, "UpdateClient.Build");
                // Overwrites any existing UpdateClient.Build next to the new client with the build
                // as JSON. The write runs on the thread pool so the caller is not blocked.
                await Task.Run(() => File.WriteAllText(buildFilePath, JsonConvert.SerializeObject(build)));
                return true;
            }
            catch
            {
                return false;
            }
        }

        private string GetExtractedArchiveMainSubfolder(string archivePath)
        {
            var unzipPath = new DirectoryInfo(archivePath.Replace(".zip", ""));
            try
            {
                //Directory with updated UpdateClient always is the first found
                var directories = Directory.GetDirectories(unzipPath.FullName, "*", SearchOption.TopDirectoryOnly);
                // GetDirectories returns full paths here, and Path.Combine keeps an absolute
                // second argument as it is, so the result is just directories[0]. It is null when
                // there are no subfolders.
                return directories.Length > 0 ? Path.Combine(unzipPath.FullName, directories[0]) : null;
            }
            catch
            {
                // A missing unpack folder makes the enumeration throw, and that case also yields
                // null.
                return null;
            }
        }

        #endregion
    }
}
