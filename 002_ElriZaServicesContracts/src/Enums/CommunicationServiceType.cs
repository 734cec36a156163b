/*
 * Distinguishes two communication services, RenraRia (0) and NordeDor (1). Every other member is
 * an alias with one of those two values, so parsing any alias name yields one of the two. ToString
 * on a value may return any name that shares it.
 */
namespace ElriZa.Services.Contracts.Enums
{
	public enum CommunicationServiceType
	{
		RenraRia,
		NordeDor,
		// Callers' names: the design side (what a document that uses the RenraRia services asks for) and the desktop side.
		Remote = RenraRia, REST = RenraRia, RenraRiaServices = RenraRia, Standard = RenraRia, DesignServerService = RenraRia, DirectLocalCalc = RenraRia, ExternalApi = RenraRia, Design = RenraRia,
		Designer = RenraRia, Https = RenraRia, WebServices = RenraRia, DesignService = RenraRia, RenraRiaCalcService = RenraRia, Api = RenraRia, Auto2Design = RenraRia,
		/// <summary>
		/// The alias named Default equals NordeDor (1), but default(CommunicationServiceType) is 0,
		/// which is RenraRia.
		/// </summary>
		LEAP = NordeDor, Default = NordeDor, Pipe = NordeDor, Pipes = NordeDor, NamedPipe = NordeDor, PipeCommunicationServer = NordeDor, TeamsIntegration = NordeDor, Local = NordeDor, LocalCalc = NordeDor,
		LocalCalcService = NordeDor, LocalService = NordeDor, WebSocket = NordeDor, LeapServices = NordeDor, ServicesCloud = NordeDor, RemoteHttp = NordeDor, Addin = NordeDor, Playback = NordeDor,
		Desktop = NordeDor, OnlineWebServices = NordeDor, Leap2Calc = NordeDor, LeapOnlineCalcService = NordeDor
	}
}
