/*
 * Four request kinds with implicit values 0 to 3 in order.
 */
namespace ElriZa.Services.Contracts.Models
{
	public enum RequestType
	{
		Open_Document,
		Preview_Document,
		Get_XML_Elements,
		Document_AutoSave
	}
}
