/*
 * Holds a download's outcome status together with an error message.
 */
using UpdateClient.Services.Helpers;

namespace UpdateClient.Services.Models
{
    public class DownloadResult
    {
        public DownloadStatus Status { get; set; }
        public string ErrorMessage { get; set; }
    }
}
