/*
 * Exposes a single static object, MessageLock, for callers to lock on.
 */
namespace BrataNia.Client.Sync.Helper
{
	static class GlobalLocker
	{
		public static readonly object MessageLock = new object();
	}
}
