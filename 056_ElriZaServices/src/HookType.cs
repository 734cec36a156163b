namespace ElriZa.Services
{
	/// <summary>
	/// Defines the types of windows hook
	/// </summary>
	public enum HookType
	{
		/// <summary>
		/// Windows hook type 12, called after a window procedure has handled a message.
		/// </summary>
		WH_CALLWNDPROCRET = 12,
	}
}
