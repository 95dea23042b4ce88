namespace UpdaterApi.Dto
{
    /// <summary>
    /// A build as the update server describes it: BuildId 0 means no build, and BuildPath is the
    /// archive's file name (ending in .zip). Written to and read from UpdateClient.Build as JSON.
    /// An empty build has an empty BuildPath, which CheckForUpdate can still join into a save path.
    /// </summary>
    public class BuildDto
    {
        public int BuildId { get; set; }
        public string BuildPath { get; set; } = "";
    }
}
