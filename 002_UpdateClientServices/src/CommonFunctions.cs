/*
 * Maps numeric product ids to fixed product names and finds the 32-bit program files folder from
 * environment variables; both helpers are static and keep no state.
 */
using System;

namespace UpdateClient.Services
{
    public static class CommonFunctions
    {

        /// <summary>
        /// Ids 1 to 6 each return one name. Any other id, including 0 or a negative one, returns
        /// "Unknown", which UpdateService then puts into its status text.
        /// </summary>
        public static string ProductIdToProductName(int productId)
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
        /// <summary>
        /// On a 64-bit OS, 32-bit programs live under the "(x86)" folder, so that variable is read
        /// there. A 32-bit OS has only "ProgramFiles". Either lookup returns null if the variable
        /// is unset.
        /// </summary>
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
