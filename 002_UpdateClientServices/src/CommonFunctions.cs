using System;
using System.Diagnostics;
using System.ServiceProcess;
using UpdateClient.Services.Models;

namespace UpdateClient.Services
{
    public static class CommonFunctions
    {

        public static string BuildIdToProductName(int productId)
        {
            switch (productId)
            {
                case 1:
                    return "Activity";
                case 2:
                    return "Treasury";
                case 3:
                    return "Trends";
                case 4:
                    return "DatabaseChanger";
                case 5:
                    return "BackupService";
                case 6:
                    return "Updater";
                default:
                    return "Unknown";
            }
        }
        public static string ProgramFilesx86()
        {
            if (!Environment.Is64BitOperatingSystem)
            {
                return Environment.GetEnvironmentVariable("ProgramFiles");
            }
            return Environment.GetEnvironmentVariable("ProgramFiles(x86)");
        }
    }
}
