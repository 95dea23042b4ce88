using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Handlers;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Serilog;
using UpdateClient.Services.Models;
using UpdaterApi.Dto;

namespace UpdateClient.Services.Helpers
{
    /// <summary>
    /// Talks to the update server at the first WebApi update location: logs in with its credentials
    /// and sends the token as a Bearer header afterwards. With no location or no server each call
    /// logs the failure and gives an empty answer instead of throwing.
    /// </summary>
    public static class ClientApiHelper
    {
        public static event EventHandler<HttpProgressEventArgs> DownloadProgressChanged;

        private static ILogger _logger;
        private static ClientSettings _clientSettings;
        private static UpdateLocation _location;
        private static HttpClient _client;

        /// <summary>
        /// Points the helper at the settings' first WebApi location; calling it again replaces the
        /// client, so the next request logs in anew.
        /// </summary>
        public static void InitializeClient(ILogger logger, ClientSettings clientSettings)
        {
            _logger = logger;
            _clientSettings = clientSettings;
            _location = clientSettings.UpdateLocations.FirstOrDefault(l => l.LocationType == LocationType.WebApi);
            _client?.Dispose();
            _client = null;
            if (_location == null) return;

            var progressHandler = new ProgressMessageHandler(new HttpClientHandler());
            progressHandler.HttpReceiveProgress += (sender, e) => DownloadProgressChanged?.Invoke(sender, e);
            _client = new HttpClient(progressHandler) { BaseAddress = new Uri(_location.BaseUri.TrimEnd('/') + "/") };
        }

        /// <summary>
        /// Gets the newest build of the product; an empty BuildDto when it can't get one.
        /// </summary>
        public static async Task<BuildDto> GetLatestBuildInfo()
        {
            var json = await GetString("api/builds/latest?" + ProductQuery(_clientSettings));
            return (json == null ? null : JsonConvert.DeserializeObject<BuildDto>(json)) ?? new BuildDto();
        }

        /// <summary>
        /// Saves each query that the server holds for this product and institution as
        /// programParentPath\Queries\Name, skipping those already there.
        /// </summary>
        public static async Task DownloadUnappliedQueries(ClientSettings clientSettings, string programParentPath)
        {
            var json = await GetString("api/queries?" + ProductQuery(clientSettings));
            if (json == null) return;
            try
            {
                var queriesPath = Path.Combine(programParentPath, "Queries");
                Directory.CreateDirectory(queriesPath);
                foreach (var query in JsonConvert.DeserializeObject<List<QueryDto>>(json))
                {
                    var queryPath = Path.Combine(queriesPath, query.Name);
                    if (!File.Exists(queryPath))
                    {
                        File.WriteAllText(queryPath, query.Text);
                        _logger.Information("Query downloaded: " + queryPath + ".");
                    }
                }
            }
            catch (Exception e)
            {
                _logger.Information("Failed to save queries: " + e.Message);
            }
        }

        /// <summary>
        /// Downloads the build's archive to savePath, creating its folder.
        /// </summary>
        public static async Task<DownloadResult> DownloadFile(BuildDto build, string savePath)
        {
            if (build.BuildId == 0)
            {
                return new DownloadResult { Status = DownloadStatus.NoUpdateAvailable };
            }
            try
            {
                var loginResult = await Login();
                if (loginResult != LoginResult.OK)
                {
                    throw new Exception("Login to the update server failed: " + loginResult + ".");
                }
                Directory.CreateDirectory(Path.GetDirectoryName(savePath));
                var uri = $"api/builds/{build.BuildId}/file?productId={_clientSettings.ProductId}";
                using (var response = await _client.GetAsync(uri, HttpCompletionOption.ResponseHeadersRead))
                {
                    response.EnsureSuccessStatusCode();
                    using (var file = File.Create(savePath))
                    {
                        await response.Content.CopyToAsync(file);
                    }
                }
                return new DownloadResult { Status = DownloadStatus.DownloadSuccess };
            }
            catch (Exception e)
            {
                return new DownloadResult { Status = DownloadStatus.DownloadFailed, ErrorMessage = e.Message };
            }
        }

        private static string ProductQuery(ClientSettings clientSettings)
        {
            return $"productId={clientSettings.ProductId}&institutionCode={clientSettings.InstitutionCode}&siteCode={clientSettings.SiteCode}";
        }

        /// <summary>
        /// Gets a JSON answer after logging in; null, with the reason logged, when that fails.
        /// </summary>
        private static async Task<string> GetString(string uri)
        {
            try
            {
                var loginResult = await Login();
                if (loginResult != LoginResult.OK)
                {
                    _logger.Information("Not logged in to the update server: " + loginResult + ".");
                    return null;
                }
                using (var response = await _client.GetAsync(uri))
                {
                    response.EnsureSuccessStatusCode();
                    return await response.Content.ReadAsStringAsync();
                }
            }
            catch (Exception e)
            {
                _logger.Information("Update server request " + uri + " failed: " + e.Message);
                return null;
            }
        }

        /// <summary>
        /// Logs in once per client with the location's credentials and keeps the token.
        /// </summary>
        private static async Task<LoginResult> Login()
        {
            if (_client == null) return LoginResult.HostUnreachable;
            if (_client.DefaultRequestHeaders.Authorization != null) return LoginResult.OK;
            try
            {
                var credentials = new StringContent(JsonConvert.SerializeObject(_location.Credentials), Encoding.UTF8, "application/json");
                using (var response = await _client.PostAsync("api/login", credentials))
                {
                    if (response.StatusCode == HttpStatusCode.Unauthorized) return LoginResult.BadCredentials;
                    if (!response.IsSuccessStatusCode) return LoginResult.UnknownFailure;
                    var token = JsonConvert.DeserializeObject<TokenDto>(await response.Content.ReadAsStringAsync())?.Token;
                    if (String.IsNullOrEmpty(token)) return LoginResult.TokenTooSmall;
                    _client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", token);
                    return LoginResult.OK;
                }
            }
            catch (HttpRequestException)
            {
                return LoginResult.HostUnreachable;
            }
            catch (Exception)
            {
                return LoginResult.UnknownFailure;
            }
        }

        private class TokenDto
        {
            public string Token { get; set; }
        }

        private class QueryDto
        {
            public string Name { get; set; }
            public string Text { get; set; }
        }
    }
}
