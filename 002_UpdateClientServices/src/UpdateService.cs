/*
 * Runs an update check for the configured product and turns each step into progress events for
 * listeners. CheckForUpdate fetches the latest build and compares it with the installed build
 * record and file presence. When needed, it downloads and applies the update, then relaunches the
 * product; ResumeUpdate runs only the updater's second half. The status text lives in
 * _currentAction, shared under a lock with a 200 ms timer that animates trailing dots. The
 * constructor must run first, because it initialises the static ClientApiHelper from the settings.
 */
using Newtonsoft.Json;
using Serilog;
using System;
using System.IO;
using System.Net.Http.Handlers;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using UpdateClient.Services.Helpers;
using UpdateClient.Services.Models;
using UpdaterApi.Dto;

namespace UpdateClient.Services
{
    public class UpdateService
    {
        /// <summary>
        /// A public field rather than an event, so outside code can also replace or invoke it.
        /// </summary>
        public EventHandler<UpdateProgressEventArgs> ProgressChanged;
        private readonly string _productName;
        private readonly ILogger _logger;
        private readonly ClientSettings _clientSettings;
        private System.Timers.Timer _currentActionTimer;
        /// <summary>
        /// Starts empty so the timer and download handlers can append to it and read it without
        /// null checks.
        /// </summary>
        private string _currentAction = "";
        private readonly object _currentActionLock = new object();

        /// <summary>
        /// Subscribes to a static ClientApiHelper event, so each new service adds one more handler
        /// there. The timer starts stopped; CheckForUpdate starts it.
        /// </summary>
        public UpdateService(ILogger logger, ClientSettings clientSettings)
        {
            ClientApiHelper.InitializeClient(logger, clientSettings);
            ClientApiHelper.DownloadProgressChanged += ClientApiHelper_DownloadProgressChanged;

            _currentActionTimer = new System.Timers.Timer()
            {
                Interval = 200,
                Enabled = false,
                AutoReset = true
            };
            _currentActionTimer.Elapsed += currentActionTimer_Elapsed;
            _productName = CommonFunctions.ProductIdToProductName(clientSettings.ProductId);
            _logger = logger;
            _clientSettings = clientSettings;
        }

        public async Task UpdateSelf()
        {
            // Id 6 is "Updater" in ProductIdToProductName. No progress handler is attached and the
            // result is not inspected.
            IAppUpdater updater = UpdaterFactory.GetUpdater(6);
            UpdateResult result = await updater.UpdateAsync(_clientSettings, new BuildDto());
        }

        /// <summary>
        /// Runs only the updater's ResumeUpdate and relaunches the product on success. On failure
        /// it reports -1 and logs the reason.
        /// </summary>
        public async Task ResumeUpdate()
        {
            IAppUpdater appUpdater = UpdaterFactory.GetUpdater(_clientSettings.ProductId);
            appUpdater.FileProgressChanged += AppUpdater_ProgressChanged;

            UpdateResult result = await appUpdater.ResumeUpdate(_clientSettings);

            if (result.SuccessCode == SuccessCode.Success)
            {
                _currentActionTimer.Stop();
                UpdateProgress(_productName + " has been updated.", 100);
                await appUpdater.RestartApplication();
                _logger.Information(_productName + " updated successfully.");
            }
            else
            {
                UpdateProgress("Failed to update " + _productName + ".", -1);
                _logger.Information("Failed to update " + _productName + ". Reason: " + result.Message);
            }
        }

        /// <summary>
        /// Each tick cycles the status through one to three trailing dots: "Updating." becomes
        /// "Updating..", then "Updating...", then Replace turns it back into "Updating.". The event
        /// carries a null percentage so the progress value is not changed.
        /// </summary>
        private async void currentActionTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            await Task.Run(() =>
            {
                // The lock keeps a status set meanwhile from being overwritten with the old one.
                lock (_currentActionLock)
                {
                    if (_currentAction.EndsWith("..."))
                    {
                        _currentAction = _currentAction.Replace("...", ".");
                    }
                    else
                    {
                        _currentAction += ".";
                    }
                }

                ProgressChanged?.Invoke(this, new UpdateProgressEventArgs(_currentAction, null));
            });
        }

        /// <summary>
        /// Pairs the current status text with the HTTP download percentage.
        /// </summary>
        private async void ClientApiHelper_DownloadProgressChanged(object sender, HttpProgressEventArgs e)
        {
            await Task.Run(() =>
            {
                ProgressChanged?.Invoke(this, new UpdateProgressEventArgs(_currentAction, e.ProgressPercentage));
            });
        }

        /// <summary>
        /// A newer BuildId or any missing executable triggers a download; otherwise it reports up
        /// to date, waits a second and relaunches. If the build file could not be read,
        /// currentBuild keeps the default BuildId. The result of GetCurrentBuildDate is discarded.
        /// </summary>
        public async Task CheckForUpdate()
        {
            var latestBuild = await ClientApiHelper.GetLatestBuildInfo();
            System.Console.WriteLine(JsonConvert.SerializeObject(latestBuild));

            UpdateProgress("Checking for updates.", 0);
            _currentActionTimer.Start();

            IAppUpdater appUpdater = UpdaterFactory.GetUpdater(_clientSettings.ProductId);
            appUpdater.FileProgressChanged += AppUpdater_ProgressChanged;

            await appUpdater.GetCurrentBuildDate();

            var currentBuild = await appUpdater.GetCurrentBuildFromFile();

            var missingFiles = await appUpdater.CheckMissingFiles();

            _logger.Information($"Program ParentPath: {await appUpdater.GetProgramParentPath()}");

            // Awaited before the comparison, so an exception here leaves CheckForUpdate before any
            // update starts.
            await ClientApiHelper.DownloadUnappliedQueries(_clientSettings, await appUpdater.GetProgramParentPath());

            if (latestBuild.BuildId > currentBuild.BuildId || missingFiles == true)
            {
                UpdateProgress("Downloading latest version of " + _productName + ".", 0);

                var savePath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
                // Archive path: local application data, vendor "Updates" folder, product name,
                // then the build's path. The updater later removes ".zip" from it to name the
                // unpack folder.
                savePath = Path.Combine(savePath, @"CYBELIO\Updates", _productName, latestBuild.BuildPath);

                DownloadResult result = await ClientApiHelper.DownloadFile(latestBuild, savePath);

                if (result.Status == DownloadStatus.NoUpdateAvailable)
                {
                    _currentActionTimer.Stop();
                    UpdateProgress(_productName + " is currently up to date.", 100);
                    _logger.Information("No update available.");
                }
                else if (result.Status == DownloadStatus.DownloadSuccess)
                {
                    UpdateProgress(_productName + " update downloaded.", -1);
                    _logger.Information("File downloaded: " + savePath + ".");
                    await Task.Run(() =>
                    {
                        Thread.Sleep(50);
                    });

                    _logger.Information("Updating " + _productName + ".");
                    UpdateProgress("Updating " + _productName + ".", 0);
                    // Changes the shared settings object, so the updater and any later
                    // ResumeUpdate see the downloaded archive.
                    _clientSettings.ArchivePath = savePath;
                    UpdateResult updateResult = await appUpdater.UpdateAsync(_clientSettings, latestBuild);

                    if (updateResult.SuccessCode == SuccessCode.Success)
                    {
                        _currentActionTimer.Stop();
                        UpdateProgress(_productName + " has been updated.", 100);
                        await appUpdater.RestartApplication();
                        _logger.Information(_productName + " updated successfully.");
                    }
                    else if (updateResult.SuccessCode == SuccessCode.RestartUpdater)
                    {
                        _currentActionTimer.Stop();
                        UpdateProgress("Updating CYBELIO Updater.", 100);
                        _logger.Information("Updating CYBELIO Updater.");
                    }
                    else
                    {
                        _currentActionTimer.Stop();
                        UpdateProgress("Failed to update " + _productName + ".", -1);
                        _logger.Information("Failed to update " + _productName + ". Reason: " + updateResult.Message);
                    }
                }
                else
                {
                    _currentActionTimer.Stop();
                    UpdateProgress("Failed to download update for " + _productName + ".", -1);
                    _logger.Information("Failed to download update for " + _productName + ".  File on update server may not exist, or Updater may not have write permission on local machine.  Error returned was: " + result.ErrorMessage);
                }
            }
            else
            {
                _currentActionTimer.Stop();
                await Task.Run(() =>
                {
                    UpdateProgress(_productName + " is up to date.", 100);
                });
                await Task.Run(() =>
                {
                    Thread.Sleep(1000);
                });
                await appUpdater.RestartApplication();
            }
        }

        /// <summary>
        /// Saves the updater's text as the current status under the lock, raises it and logs it if
        /// it is not empty.
        /// </summary>
        private void AppUpdater_ProgressChanged(object sender, UpdateProgressEventArgs e)
        {
            lock (_currentActionLock) _currentAction = e.ActionText;
            UpdateProgress(e.ActionText, e.Progress);
            if (e.ActionText != null && e.ActionText != "")
            {
                _logger.Information(e.ActionText);
            }
            Thread.Sleep(1);
        }

        /// <summary>
        /// Null or empty text keeps the earlier status, so UpdateProgress(null, 40) raises the last
        /// action's text with 40.
        /// </summary>
        private void UpdateProgress(string text, int? percent)
        {
            if (!String.IsNullOrEmpty(text))
            {
                lock (_currentActionLock) _currentAction = text;
            }
            ProgressChanged?.Invoke(this, new UpdateProgressEventArgs(_currentAction, percent));
        }
    }
}
