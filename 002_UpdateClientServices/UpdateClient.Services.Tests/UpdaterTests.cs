/*
 * Exercises the product updaters from UpdaterFactory and UpdateService directly on the file
 * system; the only server address used is a closed local port. The constructor points
 * ProgramFiles(x86) into a per-test temp root, so program folders land under root/pf. Archives are
 * zipped from staged files into root/downloads, and an updater extracts each into a folder named
 * like the zip without its extension. Tests cover extraction and copying, the updater-restart
 * hand-off, a failing and a resumed update for product 3, build-file reading, missing-file checks
 * and process killing; Dispose removes the root.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using ICSharpCode.SharpZipLib.Zip;
using Newtonsoft.Json;
using Serilog.Core;
using UpdateClient.Services;
using UpdateClient.Services.Helpers;
using UpdateClient.Services.Models;
using UpdaterApi.Dto;
using Xunit;

namespace UpdateClient.Services.Tests
{
    /// <summary>
    /// The updaters as UpdaterFactory and UpdateService join them, on archives and folders made here,
    /// with ProgramFiles(x86) pointed at a temp folder. No archive holds a licence file.
    /// </summary>
    public class UpdaterTests : IDisposable
    {
        /// <summary>
        /// Unique per test instance, so parallel or leftover runs don't share folders.
        /// </summary>
        private readonly string _root = Path.Combine(Path.GetTempPath(), "ucs-" + Guid.NewGuid().ToString("N"));
        private string ProgramFolder => Path.Combine(_root, "pf", "CYBELIO");
        private string SharedPath => Path.Combine(_root, "share");

        public UpdaterTests()
        {
            // Process-wide, and set before any updater computes its folders, so ProgramFolder
            // matches where they install.
            Environment.SetEnvironmentVariable("ProgramFiles(x86)", Path.Combine(_root, "pf"));
        }

        public void Dispose()
        {
            // Every exception is ignored, since a process started by a test may still hold files.
            try { Directory.Delete(_root, true); } catch { }
        }

        private static void Write(string path, string text = "x")
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
        }

        /// <summary>Zips the given files (each holding its own name) into downloads\name.zip.</summary>
        private string MakeArchive(string name, params string[] files)
        {
            var staging = Path.Combine(_root, "staging", name);
            // Each file holds its own relative name, so a test can tell which archive entry landed
            // where.
            foreach (var file in files) Write(Path.Combine(staging, file), file);
            var zip = Path.Combine(_root, "downloads", name + ".zip");
            Directory.CreateDirectory(Path.GetDirectoryName(zip));
            // The staging folder is the zip root, so entries are relative paths such as
            // Treasury/Main.exe.
            new FastZip().CreateZip(zip, staging, true, null);
            return zip;
        }

        private ClientSettings Settings(int productId, string archivePath) => new ClientSettings
        {
            ProductId = productId, InstitutionCode = 7, SiteCode = 1, ArchivePath = archivePath, TrendsSharedPath = SharedPath
        };

        [Theory]
        [InlineData(1, "Activity Fund.Net")]
        [InlineData(2, "Treasury")]
        public async Task UpdateExtractsWritesBuildFileAndCopiesAllButUpdaterFiles(int productId, string folder)
        {
            // UpdateClient.exe at the top and Updater_Log.txt in the product folder are the two
            // kinds of file the copy leaves out.
            var zip = MakeArchive("build7", "UpdateClient.exe", folder + "/Main.exe", folder + "/Updater_Log.txt", folder + "/Reports/a.rpt");

            var result = await UpdaterFactory.GetUpdater(productId).UpdateAsync(Settings(productId, zip), new BuildDto { BuildId = 7, BuildPath = "build7.zip" });

            Assert.Equal(SuccessCode.Success, result.SuccessCode);
            // Extraction deletes the zip, and cleanup later removes the extracted folder.
            Assert.False(File.Exists(zip));
            var installed = Path.Combine(ProgramFolder, folder);
            Assert.Equal(folder + "/Main.exe", File.ReadAllText(Path.Combine(installed, "Main.exe")));
            Assert.True(File.Exists(Path.Combine(installed, "Reports", "a.rpt")));
            Assert.Equal(7, JsonConvert.DeserializeObject<BuildDto>(File.ReadAllText(Path.Combine(installed, "UpdateClient.Build"))).BuildId);
            Assert.False(File.Exists(Path.Combine(ProgramFolder, "UpdateClient.exe")));
            Assert.False(File.Exists(Path.Combine(installed, "Updater_Log.txt")));
            Assert.False(Directory.Exists(Path.Combine(_root, "downloads", "build7")));
        }

        [Fact]
        public async Task ArchiveWithNewUpdaterRestartsItWithClosedQuotes()
        {
            // UpdateClient.exe inside the product folder is what turns this update into an updater
            // restart.
            var zip = MakeArchive("build8", "BackupService/UpdateClient.exe", "BackupService/BackupService.exe");
            var settings = Settings(5, zip);
            var updater = UpdaterFactory.GetUpdater(5);

            var result = await updater.UpdateAsync(settings, new BuildDto { BuildId = 8, BuildPath = "build8.zip" });

            Assert.Equal(SuccessCode.RestartUpdater, result.SuccessCode);
            Assert.False(Directory.Exists(Path.Combine(ProgramFolder, "BackupService")));
            // The new updater (here a script that records its arguments) is started with every argument quoted.
            var newUpdater = Path.Combine(_root, "downloads", "build8", "BackupService");
            // Replaces the extracted updater with a shell script that writes its arguments beside
            // itself; chmod makes it executable.
            Write(Path.Combine(newUpdater, "UpdateClient.exe"), "#!/bin/sh\necho \"$@\" > \"$(dirname \"$0\")/args.txt\"\n");
            Process.Start("chmod", "+x \"" + Path.Combine(newUpdater, "UpdateClient.exe") + "\"").WaitForExit();
            Assert.True(((UpdaterBase)updater).InitiateUpdaterUpdate(settings));
            var argsFile = Path.Combine(newUpdater, "args.txt");
            // Polls up to 100 × 50 ms = 5 s for the file, then waits 100 ms more so the write
            // finishes.
            for (int i = 0; i < 100 && !File.Exists(argsFile); i++) Thread.Sleep(50);
            Thread.Sleep(100);
            // Trim drops echo's newline; the arguments end with both paths handed on from the
            // settings.
            Assert.EndsWith($"-ArchivePath:{zip} -TrendsSharedPath:{SharedPath}", File.ReadAllText(argsFile).Trim());
        }

        [Fact]
        public async Task TrendsUpdateWithoutLicenceFileFailsInExtraction()
        {
            var zip = MakeArchive("build9", "Trends/Executables/Trends.exe");

            // BuildPath is left at its default empty string.
            var result = await UpdaterFactory.GetUpdater(3).UpdateAsync(Settings(3, zip), new BuildDto { BuildId = 9 });

            Assert.Equal(SuccessCode.Error, result.SuccessCode);
            Assert.Equal("Error extracting update files.", result.Message);
            // The extracted folder is left in place and the shared path never created.
            Assert.True(Directory.Exists(Path.Combine(_root, "downloads", "build9", "Trends")));
            Assert.False(Directory.Exists(SharedPath));
        }

        [Fact]
        public async Task TrendsResumeCopiesExtractedUpdateIntoSharedPath()
        {
            // Reproduces the state after extraction: the folder is named as the zip without .zip,
            // which is why ArchivePath below adds .zip back.
            var extracted = Path.Combine(_root, "downloads", "build10");
            Write(Path.Combine(extracted, "Executables", "Trends.exe"));
            Write(Path.Combine(extracted, "UpdateClient.exe"));
            Write(Path.Combine(extracted, "Autoupdate", "UpdateClient.Build"), "{\"BuildId\":10,\"BuildPath\":\"build10.zip\"}");
            Directory.CreateDirectory(Path.Combine(ProgramFolder, "Trends 2000"));

            await new UpdateService(Logger.None, Settings(3, extracted + ".zip")).ResumeUpdate();

            Assert.True(File.Exists(Path.Combine(SharedPath, "Executables", "Trends.exe")));
            Assert.False(File.Exists(Path.Combine(SharedPath, "UpdateClient.exe")));
            Assert.Equal(10, (await UpdaterFactory.GetUpdater(3).GetCurrentBuildFromFile()).BuildId);
            Assert.False(Directory.Exists(extracted));
        }

        [Fact]
        public async Task CheckForUpdateWithoutServerReportsUpToDate()
        {
            var settings = Settings(2, null);
            // Port 9 on loopback, with no credentials, so no build can be fetched.
            settings.UpdateLocations.Add(new UpdateLocation { BaseUri = "http://127.0.0.1:9/" });
            var service = new UpdateService(Logger.None, settings);
            var progress = new ConcurrentQueue<string>();
            service.ProgressChanged += (sender, e) => progress.Enqueue(e.ActionText);

            await service.CheckForUpdate();

            Assert.Contains("Treasury is currently up to date.", progress);
            Assert.Null(settings.ArchivePath);
        }

        [Fact]
        public async Task CurrentBuildFromFileIsEmptyWhenMissingOrUnreadable()
        {
            var updater = UpdaterFactory.GetUpdater(3);
            // With no build file the answer is an empty build, whose BuildId is 0.
            Assert.Equal(0, (await updater.GetCurrentBuildFromFile()).BuildId);
            // Unparsable JSON is also caught and gives BuildId 0.
            Write(Path.Combine(ProgramFolder, "Trends 2000", "UpdateClient.Build"), "not json");
            Assert.Equal(0, (await updater.GetCurrentBuildFromFile()).BuildId);
        }

        [Fact]
        public async Task CheckMissingFilesWantsEveryExecutable()
        {
            var treasury = UpdaterFactory.GetUpdater(2);
            var exes = new[] { "Treasury.exe", "TreasMX.exe", "CYBELIO Server Client.exe", "CYBELIO OCAS Wizard.exe" };
            foreach (var exe in exes) Write(Path.Combine(ProgramFolder, "Treasury", exe));
            Assert.False(await treasury.CheckMissingFiles());
            File.Delete(Path.Combine(ProgramFolder, "Treasury", exes[2]));
            Assert.True(await treasury.CheckMissingFiles());

            var backupService = UpdaterFactory.GetUpdater(5);
            // Product 5 checks only BackupService.exe, so it is missing until written.
            Assert.True(await backupService.CheckMissingFiles());
            Write(Path.Combine(ProgramFolder, "BackupService", "BackupService.exe"));
            Assert.False(await backupService.CheckMissingFiles());
        }

        [Fact]
        public void KillProcessesByNameEndsRunningProcesses()
        {
            // A unique name for a copy of sleep, so killing by name reaches only this process.
            var name = "ucs" + Guid.NewGuid().ToString("N").Substring(0, 8);
            var exe = Path.Combine(_root, name);
            Directory.CreateDirectory(_root);
            File.Copy("/bin/sleep", exe);
            var process = Process.Start(exe, "60");
            // Gives the process time to start before it is looked up by name.
            Thread.Sleep(200);

            ProcessKiller.KillProcessesByName(name);

            Assert.True(process.HasExited);
            // A second call, with no such process left, must not throw.
            ProcessKiller.KillProcessesByName(name);
        }
    }
}
