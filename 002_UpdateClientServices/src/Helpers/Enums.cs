/*
 * Enums for login and download outcomes, whose explicit numeric values are part of each value.
 */
namespace UpdateClient.Services.Helpers
{
    public enum LoginResult
    {
        OK = 1,
        BadCredentials = 2,
        TokenTooSmall = 3,
        HostUnreachable = 4,
        UnknownFailure = 5
    }

    public enum DownloadStatus
    {
        NoUpdateAvailable = 0,
        DownloadSuccess = 1,
        DownloadFailed = 2
    }
}
