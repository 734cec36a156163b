using System;
using System.IO;
using System.IO.MemoryMappedFiles;
using RenteFen.Client.IPC.Client;

namespace RenteFen.Client.IPC
{
    /// <summary>
    /// Creates (writer side) or opens (reader side) the shared memory named mapName. On Windows it
    /// is the named mapping itself; elsewhere (Mono cannot share a named mapping between processes)
    /// it is a mapping of the file mapName names in the temp folder ("Global\ElvoBexIPC" gives
    /// /tmp/Global_ElvoBexIPC).
    /// </summary>
    public static class IpcCommunicatorFactory
    {
        public static IIpcCommunicator Create(string mapName, long capacity, int viewSize, long viewOffset)
        {
            var file = IsWindows ? MemoryMappedFile.CreateOrOpen(mapName, capacity)
                : MemoryMappedFile.CreateFromFile(BackingFile(mapName), FileMode.OpenOrCreate, null, capacity);
            return new SharedMemoryCommunicator(file, file.CreateViewAccessor(viewOffset, viewSize), true);
        }

        /// <summary>
        /// Throws FileNotFoundException while no writer has created the shared memory.
        /// </summary>
        public static IIpcCommunicator Open(string mapName, long viewOffset, int viewSize)
        {
            MemoryMappedFile file;
            if (IsWindows)
                file = MemoryMappedFile.OpenExisting(mapName);
            else if (File.Exists(BackingFile(mapName)))
                file = MemoryMappedFile.CreateFromFile(BackingFile(mapName), FileMode.Open, null, 0);
            else
                throw new FileNotFoundException("Shared memory " + mapName + " does not exist.", BackingFile(mapName));
            return new SharedMemoryCommunicator(file, file.CreateViewAccessor(viewOffset, viewSize), false);
        }

        private static bool IsWindows => Environment.OSVersion.Platform == PlatformID.Win32NT;

        private static string BackingFile(string mapName)
        {
            return Path.Combine(Path.GetTempPath(), mapName.Replace('\\', '_').Replace('/', '_'));
        }
    }
}
