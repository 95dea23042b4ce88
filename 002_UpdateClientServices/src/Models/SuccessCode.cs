/*
 * Outcome codes for an update; RestartUpdater is a third outcome besides success and error.
 */
namespace UpdateClient.Services.Models
{
    public enum SuccessCode
    {
        Success = 0,
        Error = 1,
        RestartUpdater = 2
    }
}
