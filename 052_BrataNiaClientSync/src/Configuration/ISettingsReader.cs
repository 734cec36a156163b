/*
 * Reads the current User and the user-data, app-root and saved-document paths; it also exposes
 * IsUserInformationAvailable and Reset.
 */
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Configuration
{
    public interface ISettingsReader
    {
        User GetUser();

        string GetUserDataPath();

        string GetAppRoot();

        string GetSavedDocPath();

        bool IsUserInformationAvailable();

        void Reset();
    }
}
