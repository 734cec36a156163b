namespace ElriZa.Services.Contracts.Enums
{
	/// <summary>
	/// Picks the desktop service a communication channel talks to.
	/// </summary>
	public enum CommunicationServiceType
	{
		RenraRia,
		NordeDor
	}
}
