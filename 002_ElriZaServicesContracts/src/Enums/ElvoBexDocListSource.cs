using System.ComponentModel;

namespace ElriZa.Services.Contracts.Enums
{
	/// <summary>File System or Server</summary>
	public enum ElvoBexDocListSource
	{
		/// <summary>File System</summary>
		[Description("Local")]
		FileSystem,

		/// <summary>Server</summary>
		[Description("Online")]
		Server
	}
}
