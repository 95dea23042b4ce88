/*
 * Runs UpdateService end to end against UpdaterApi.exe, which is started under mono as a separate
 * process on a free loopback port, with its data folder inside a per-test temp root. The
 * constructor first points the program-files and local-data environment variables into that root,
 * so every install lands there. Each test then publishes zipped builds and queries into the
 * server's data folder and calls CheckForUpdate or runs UpdateClient.exe, then inspects the
 * installed files. The class is its own Serilog sink, so log messages and progress events are
 * queued for later assertions; Dispose kills the server and deletes the root.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using ICSharpCode.SharpZipLib.Zip;
using Serilog;
using Serilog.Core;
using Serilog.Events;
using UpdateClient.Services.Models;
using Xunit;

namespace UpdateClient.Services.Tests
{
    /// <summary>
    /// UpdateService as UpdateClient.exe sets it going, against the update server stand-in (stubs/UpdaterApi)
    /// started on a free port with a data folder of its own; Treasury (product 2) is the product.
    /// </summary>
    public class UpdateServiceServerTests : IDisposable, ILogEventSink
    {
        /// <summary>
        /// CodeBase is a URI, so LocalPath turns it into a file path; this folder must also hold
        /// UpdaterApi.exe and UpdateClient.exe.
        /// </summary>
        private static readonly string Bin = Path.GetDirectoryName(new Uri(typeof(UpdateService).Assembly.CodeBase).LocalPath);
        /// <summary>
        /// Every published build and every Install writes these four files, each holding its build
        /// text.
        /// </summary>
        private static readonly string[] Programs = { "Treasury.exe", "TreasMX.exe", "CYBELIO Server Client.exe", "CYBELIO OCAS Wizard.exe" };
        /// <summary>
        /// The "N" format gives 32 hex digits without dashes, so each test instance gets a root of
        /// its own.
        /// </summary>
        private readonly string _root = Path.Combine(Path.GetTempPath(), "UpdateServiceServerTests" + Guid.NewGuid().ToString("N"));
        private readonly string _data, _treasury;
        /// <summary>
        /// Picked at field initialisation, before the constructor starts the server on it.
        /// </summary>
        private readonly int _port = FreePort();
        private readonly Process _server;
        /// <summary>
        /// Concurrent queues, because the sink and the progress handler may be called from other
        /// threads while a test awaits.
        /// </summary>
        private readonly ConcurrentQueue<string> _log = new ConcurrentQueue<string>();
        private readonly ConcurrentQueue<UpdateProgressEventArgs> _progress = new ConcurrentQueue<UpdateProgressEventArgs>();
        /// <summary>
        /// Empty by default; a test replaces it to act at a given progress text, after that event
        /// is queued.
        /// </summary>
        private Action<string> _onProgress = text => { };

        public UpdateServiceServerTests()
        {
            _data = Folder("data");
            // Environment variables are process-wide, so installs under ProgramFiles(x86) go to
            // root/pf, which _treasury below is built from.
            Environment.SetEnvironmentVariable("ProgramFiles(x86)", Folder("pf"));
            // On mono, local application data follows XDG_DATA_HOME, so anything saved there falls
            // under root/local.
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Folder("local"));
            // Lets mono resolve paths written with backslashes and differing case, as in the paths
            // the updaters build.
            Environment.SetEnvironmentVariable("MONO_IOMAP", "all");
            _treasury = Path.Combine(_root, "pf", "CYBELIO", "Treasury");
            // Arguments are the port, the data folder, then the user and password that
            // CheckForUpdate sends.
            _server = Process.Start(new ProcessStartInfo("mono", $"\"{Path.Combine(Bin, "UpdaterApi.exe")}\" {_port} \"{_data}\" updater secret")
            { UseShellExecute = false, RedirectStandardOutput = true });
            // Blocks until the server prints its first line, so the first request does not race
            // its startup.
            _server.StandardOutput.ReadLine();
        }

        public void Dispose()
        {
            // WaitForExit after Kill lets the server release its files before the root is deleted;
            // an IOException there is ignored.
            _server.Kill();
            _server.WaitForExit();
            try { Directory.Delete(_root, true); } catch (IOException) { }
        }

        /// <summary>
        /// Rendered text only, so tests search for words such as the login results.
        /// </summary>
        public void Emit(LogEvent logEvent) => _log.Enqueue(logEvent.RenderMessage());

        [Fact]
        public async Task NewerBuildIsDownloadedWithProgressAndInstalledWithItsQueries()
        {
            // Builds 1 and 3 are both on the server; only 3 should be installed.
            Publish(1);
            Publish(3);
            // Queries live under data/2/queries/7 for institution 7; the institution-8 file must
            // never be fetched.
            File.WriteAllText(Path.Combine(Folder(@"data/2/queries/7"), "Fix.sql"), "UPDATE a SET b = 1");
            File.WriteAllText(Path.Combine(_data, @"2/queries/7/Kept.sql"), "from the server");
            File.WriteAllText(Path.Combine(Folder(@"data/2/queries/8"), "Other.sql"), "another institution's");
            // A local Kept.sql already exists, so the server's copy of the same name is skipped.
            File.WriteAllText(Path.Combine(Folder(@"pf/CYBELIO/Queries"), "Kept.sql"), "saved before");

            await CheckForUpdate("secret", _port);

            Assert.Equal("build 3", File.ReadAllText(Path.Combine(_treasury, "Treasury.exe")));
            Assert.Contains("\"BuildId\":3", File.ReadAllText(Path.Combine(_treasury, "UpdateClient.Build")));
            Assert.Equal("UPDATE a SET b = 1", File.ReadAllText(Path.Combine(_root, @"pf/CYBELIO/Queries/Fix.sql")));
            Assert.Equal("saved before", File.ReadAllText(Path.Combine(_root, @"pf/CYBELIO/Queries/Kept.sql")));
            Assert.False(File.Exists(Path.Combine(_root, @"pf/CYBELIO/Queries/Other.sql")));
            // Progress strictly between 0 and 100 that is not a copy message can only come from
            // the download.
            Assert.Contains(_progress, e => e.Progress > 0 && e.Progress < 100 && !e.ActionText.StartsWith("Copying"));
            Assert.Contains(_progress, e => e.ActionText == "Treasury has been updated." && e.Progress == 100);
        }

        [Fact]
        public async Task InstalledBuildCurrentDownloadsNothing()
        {
            Install("build 3");
            Publish(3);
            // Written beside the test assembly so that the service finds build 3 as current; the
            // finally removes it so other tests don't see it.
            var buildFile = Path.Combine(Bin, "UpdateClient.Build");
            File.WriteAllText(buildFile, "{\"BuildId\":3,\"BuildPath\":\"Treasury_3.zip\"}");
            try
            {
                await CheckForUpdate("secret", _port);
            }
            finally
            {
                File.Delete(buildFile);
            }

            Assert.Contains(_progress, e => e.ActionText == "Treasury is up to date." && e.Progress == 100);
            // No folder under the redirected local data means nothing was saved there.
            Assert.False(Directory.Exists(Path.Combine(_root, "local", "CYBELIO")));
        }

        [Fact]
        public async Task WrongCredentialsOrNoServerGiveTheirLoginResultAndNoInstall()
        {
            Install("build 1");
            Publish(3);

            await CheckForUpdate("wrong", _port);
            Assert.Contains(_log, m => m.Contains("BadCredentials"));

            // A freshly freed port has nothing listening, so the connection fails and login
            // reports HostUnreachable.
            await CheckForUpdate("secret", FreePort());
            Assert.Contains(_log, m => m.Contains("HostUnreachable"));

            Assert.Equal("build 1", File.ReadAllText(Path.Combine(_treasury, "Treasury.exe")));
            Assert.False(File.Exists(Path.Combine(_treasury, "UpdateClient.Build")));
        }

        [Fact]
        public async Task ArchiveMissingOnServerFailsToDownload()
        {
            var archive = Publish(3);
            // The archive is removed only once checking has begun, so the latest build is still
            // found but its download fails.
            _onProgress = text => { if (text == "Checking for updates.") File.Delete(archive); };

            await CheckForUpdate("secret", _port);

            Assert.Contains(_progress, e => e.ActionText == "Failed to download update for Treasury." && e.Progress == -1);
            Assert.False(Directory.Exists(_treasury));
        }

        [Fact]
        public void ArchiveBringingUpdateClientRelaunchesStepOneThenStepTwo()
        {
            // UpdateClient.exe is installed in Treasury's own folder, and build 5 brings it again.
            Directory.CreateDirectory(_treasury);
            // UpdateClient.exe runs from the product folder, and the program reads
            // UpdateClient.json beside itself.
            foreach (var file in Directory.GetFiles(Bin))
                File.Copy(file, Path.Combine(_treasury, Path.GetFileName(file)));
            File.WriteAllText(Path.Combine(_treasury, "UpdateClient.json"), "{\"UpdateLocations\":[{\"BaseUri\":\"http://127.0.0.1:" + _port +
                "/\",\"Credentials\":{\"User\":\"updater\",\"Pass\":\"secret\"}}]}");
            // The archive gets the folder's files too, so build 5 carries UpdateClient.exe and
            // forces the updater restart.
            Publish(5, _treasury);

            var step0 = Process.Start(new ProcessStartInfo("mono", $"\"{Path.Combine(_treasury, "UpdateClient.exe")}\" -ProductId:2 -InstitutionCode:7 -SiteCode:1")
            { UseShellExecute = false, RedirectStandardOutput = true });
            // Steps 1 and 2 write to the same output, so it ends when the last of them has ended.
            var output = step0.StandardOutput.ReadToEndAsync();
            // The two-minute limit ends the test instead of letting a stuck step hang it.
            Assert.True(output.Wait(TimeSpan.FromMinutes(2)), "UpdateClient.exe steps did not end");

            Assert.Contains("Updating CYBELIO Updater.", output.Result);
            Assert.Contains("Copying UpdateClient.exe.", output.Result);
            Assert.Contains("Treasury has been updated.", output.Result);
            Assert.Equal("build 5", File.ReadAllText(Path.Combine(_treasury, "Treasury.exe")));
            Assert.Contains("\"BuildId\":5", File.ReadAllText(Path.Combine(_treasury, "UpdateClient.Build")));
            // Byte equality with Bin's copy shows UpdateClient.exe was taken from the archive and
            // survived all steps.
            Assert.Equal(File.ReadAllBytes(Path.Combine(Bin, "UpdateClient.exe")), File.ReadAllBytes(Path.Combine(_treasury, "UpdateClient.exe")));
        }

        /// <summary>
        /// A new service per call, with settings matching the server's product 2, institution 7 and
        /// site 1; the password and port vary.
        /// </summary>
        private async Task CheckForUpdate(string pass, int port)
        {
            var settings = new ClientSettings { ProductId = 2, InstitutionCode = 7, SiteCode = 1 };
            settings.UpdateLocations.Add(new UpdateLocation { BaseUri = $"http://127.0.0.1:{port}/", Credentials = { User = "updater", Pass = pass } });
            var service = new UpdateService(new LoggerConfiguration().WriteTo.Sink(this).CreateLogger(), settings);
            service.ProgressChanged += (sender, e) => { _progress.Enqueue(e); _onProgress(e.ActionText); };
            await service.CheckForUpdate();
        }

        /// <summary>
        /// Puts Treasury build N on the server as 2/N/Treasury_N.zip: a Treasury folder with its programs, data
        /// large enough for the download to report progress, and the files of the folder given.
        /// </summary>
        private string Publish(int buildId, string withFilesOf = null)
        {
            // Staged under buildN/Treasury and zipped from buildN, so the archive holds a
            // top-level Treasury folder.
            var treasury = Folder($"build{buildId}/Treasury");
            foreach (var program in Programs)
                File.WriteAllText(Path.Combine(treasury, program), "build " + buildId);
            // 1 << 19 = 524288 random bytes, seeded by build id, so the file barely compresses and
            // the download is long enough to report progress.
            var data = new byte[1 << 19];
            new Random(buildId).NextBytes(data);
            File.WriteAllBytes(Path.Combine(treasury, "Treasury.dat"), data);
            foreach (var file in withFilesOf == null ? new string[0] : Directory.GetFiles(withFilesOf))
                File.Copy(file, Path.Combine(treasury, Path.GetFileName(file)));
            var archive = Path.Combine(Folder($"data/2/{buildId}"), $"Treasury_{buildId}.zip");
            // Recursive with a null filter, so every staged file goes in.
            new FastZip().CreateZip(archive, Path.GetDirectoryName(treasury), true, null);
            return archive;
        }

        private void Install(string contents)
        {
            Directory.CreateDirectory(_treasury);
            foreach (var program in Programs)
                File.WriteAllText(Path.Combine(_treasury, program), contents);
        }

        /// <summary>
        /// CreateDirectory also succeeds when the folder exists and returns its full path.
        /// </summary>
        private string Folder(string path) => Directory.CreateDirectory(Path.Combine(_root, path)).FullName;

        private static int FreePort()
        {
            // Port 0 makes the system choose a free port; stopping the listener frees it again.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }
    }
}
