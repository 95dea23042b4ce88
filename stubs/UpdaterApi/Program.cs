// Stand-in for the update server (UpdaterApi) that UpdateClient.Services' ClientApiHelper talks to.
// Usage: UpdaterApi.exe <port> <dataFolder> <user> <password>; listens on http://127.0.0.1:<port>/ and serves
// <data>/<productId>/<buildId>/<archive>.zip (the newest build is the highest buildId) and
// <data>/<productId>/queries/<institutionCode>/<name>, to the one user and the tokens it issued.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace UpdaterApi
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            string data = args[1], user = args[2], pass = args[3];
            var tokens = new HashSet<string>();
            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{args[0]}/");
            listener.Start();
            Console.WriteLine("Listening on " + listener.Prefixes.First());
            while (true)
            {
                var context = listener.GetContext();
                var request = context.Request;
                var response = context.Response;
                try
                {
                    var path = request.Url.AbsolutePath.Trim('/').Split('/');
                    var product = Path.Combine(data, request.QueryString["productId"] ?? "");
                    if (request.HttpMethod == "POST" && path[1] == "login")
                    {
                        var login = JObject.Parse(new StreamReader(request.InputStream).ReadToEnd());
                        if ((string)login["User"] != user || (string)login["Pass"] != pass)
                            response.StatusCode = 401;
                        else
                        {
                            var token = Guid.NewGuid().ToString("N");
                            tokens.Add(token);
                            Write(response, new { Token = token });
                        }
                    }
                    else if (!tokens.Contains((request.Headers["Authorization"] ?? "").Replace("Bearer ", "")))
                        response.StatusCode = 401;
                    else if (path[1] == "builds" && path[2] == "latest")
                    {
                        var latest = Directory.Exists(product)
                            ? Directory.GetDirectories(product).Select(Path.GetFileName).Where(n => n.All(char.IsDigit))
                                .OrderByDescending(int.Parse).FirstOrDefault() : null;
                        var archive = latest == null ? null : Directory.GetFiles(Path.Combine(product, latest), "*.zip").FirstOrDefault();
                        Write(response, new { BuildId = latest == null ? 0 : int.Parse(latest), BuildPath = Path.GetFileName(archive) ?? "" });
                    }
                    else if (path[1] == "builds" && path[3] == "file")
                    {
                        var folder = Path.Combine(product, path[2]);
                        var archive = Directory.Exists(folder) ? Directory.GetFiles(folder, "*.zip").FirstOrDefault() : null;
                        if (archive == null)
                            response.StatusCode = 404;
                        else
                        {
                            var bytes = File.ReadAllBytes(archive);
                            response.ContentLength64 = bytes.Length;
                            response.OutputStream.Write(bytes, 0, bytes.Length);
                        }
                    }
                    else if (path[1] == "queries")
                    {
                        var folder = Path.Combine(product, "queries", request.QueryString["institutionCode"] ?? "");
                        Write(response, (Directory.Exists(folder) ? Directory.GetFiles(folder) : new string[0])
                            .Select(f => new { Name = Path.GetFileName(f), Text = File.ReadAllText(f) }));
                    }
                    else
                        response.StatusCode = 404;
                }
                catch (Exception e)
                {
                    Console.WriteLine(e);
                    response.StatusCode = 400;
                }
                response.Close();
            }
        }

        private static void Write(HttpListenerResponse response, object value)
        {
            var bytes = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(value));
            response.ContentType = "application/json";
            response.ContentLength64 = bytes.Length;
            response.OutputStream.Write(bytes, 0, bytes.Length);
        }
    }
}
