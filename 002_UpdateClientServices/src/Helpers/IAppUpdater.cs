/*
 * The contract that each product updater from UpdaterFactory meets: apply a build, report file
 * progress through an event, and answer questions about the installed program.
 */
using System;
using System.Threading.Tasks;
using UpdateClient.Services.Models;
using UpdaterApi.Dto;

namespace UpdateClient.Services.Helpers
{
    public interface IAppUpdater
    {
        /// <summary>
        /// Raised with a text and an optional percentage while files are being updated.
        /// </summary>
        event EventHandler<UpdateProgressEventArgs> FileProgressChanged;
        Task<UpdateResult> UpdateAsync(ClientSettings clientSettings, BuildDto build);
        Task<DateTime> GetCurrentBuildDate();

        Task<UpdateResult> ResumeUpdate(ClientSettings clientSettings);
        Task<BuildDto> GetCurrentBuildFromFile();
        Task<bool> RestartApplication();
        Task<bool> CheckMissingFiles();
        Task<string> GetProgramParentPath();
    }
}
