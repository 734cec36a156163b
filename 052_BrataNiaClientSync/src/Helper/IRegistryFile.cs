/*
 * Contract for reading a named value under a local-machine registry subkey, and for configuring a
 * Windows service identified by its name.
 */
namespace BrataNia.Client.Sync.Helper
{
    public interface IRegistryFile
    {
        string ReadLocalMachineRegistry(string subKey, string name);

        void ConfigureOnFailureResume(string serviceName);
    }
}
