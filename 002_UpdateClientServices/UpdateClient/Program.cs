using System;
using System.IO;
using Newtonsoft.Json;
using Serilog;
using UpdateClient.Services;
using UpdateClient.Services.Models;

namespace UpdateClient
{
    /// <summary>
    /// UpdateClient.exe [-UpdateStep:1|2] -ProductId:.. -InstitutionCode:.. -SiteCode:.. -InstallPath:".." ...
    /// Each -Name:value sets the ClientSettings property of that name; UpdateLocations come from UpdateClient.json
    /// beside the exe. Step 0 checks for an update, step 1 updates the updater itself, step 2 resumes the update.
    /// </summary>
    public static class Program
    {
        public static void Main(string[] args)
        {
            var folder = AppDomain.CurrentDomain.BaseDirectory;
            var settings = JsonConvert.DeserializeObject<ClientSettings>(File.ReadAllText(Path.Combine(folder, "UpdateClient.json")));
            foreach (var arg in args)
            {
                var nameAndValue = arg.TrimStart('-').Split(new[] { ':' }, 2);
                var property = typeof(ClientSettings).GetProperty(nameAndValue[0]);
                property.SetValue(settings, Convert.ChangeType(nameAndValue[1].Trim('"'), property.PropertyType));
            }

            // The log lies outside every folder that an update copies; steps 0, 1 and 2 each write to it.
            var updatesFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), @"CYBELIO\Updates");
            var logger = new LoggerConfiguration()
                .WriteTo.File(Path.Combine(updatesFolder, "UpdateClient.log"), shared: true)
                .WriteTo.Console()
                .CreateLogger();
            var updateService = new UpdateService(logger, settings);
            updateService.ProgressChanged += (sender, e) => Console.WriteLine($"{e.ActionText} {e.Progress}");

            if (settings.UpdateStep == 1)
                updateService.UpdateSelf().Wait();
            else if (settings.UpdateStep == 2)
                updateService.ResumeUpdate().Wait();
            else
                updateService.CheckForUpdate().Wait();
            logger.Dispose();
        }
    }
}
