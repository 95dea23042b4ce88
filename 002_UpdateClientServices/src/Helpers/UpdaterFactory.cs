/*
 * Maps a product id to its updater, for ids 1, 2, 3, 5 and 6. Any other id, including 4, returns
 * null, which callers must check.
 */
namespace UpdateClient.Services.Helpers
{
    public static class UpdaterFactory
    {
        public static IAppUpdater GetUpdater(int productId)
        {
            switch (productId)
            {
                case 1: return new ActivityUpdater();
                case 2: return new TreasuryUpdater();
                case 3: return new TrendsUpdater();
                case 5: return new BackupServiceUpdater();
                case 6: return new UpdaterUpdater();
                default: return null;
                    
            }
        }
    }
}
