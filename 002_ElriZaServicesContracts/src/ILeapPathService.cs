using System;
using System.Data.SQLite;

namespace ElriZa.Services.Contracts
{
	/// <summary>
	/// File and folder locations for local data; call RefreshPaths to update them.
	/// </summary>
	public interface ILeapPathService
	{
		/// <summary>
		/// Refreshes all paths.
		/// </summary>
		void RefreshPaths();

		/// <summary>
		/// Gets the path to the Table.Json file.
		/// </summary>
		string TableListXMLPath { get; }

		/// <summary>
		/// Folder holding matter XML files; MatterXmlPath gives one matter's file.
		/// </summary>
		string MatterXMLFolderPath { get; }

		/// <summary>
		/// Preference record and folder paths.
		/// </summary>
		string PrefRecordXMLPath { get; }

		string PrefsXMLFolderPath { get; }

		///<summary>Gets the path to the AutomationSettings.xml file.</summary>
		string AutomationSettingsXMLPath { get; }

		/// <summary>
		/// Shadow XML folder.
		/// </summary>
		string ShadowXMLFolderPath { get; }

		/// <summary>
		/// DNS configuration file.
		/// </summary>
		string DnsConfigXMLPath { get; }

		/// <summary>
		/// Firm XML file.
		/// </summary>
		string FirmXMLPath { get; }

		/// <summary>Gets the path to the ContainerList.xml</summary>
		string ContainerListXMLPath { get; }

		/// <summary>Gets the path to the Last.xml file.</summary>
		string LastXMLPath { get; }

		/// <summary>Gets the path to the directory containing the 'Settings.xml' file.</summary>
		string CDEUserFolderPath { get; }

		/// <summary>
		/// Office2LEAP folder.
		/// </summary>
		string Office2LEAPFolderPath { get; }

		/// <summary>
		/// Folder for class files; ClassTypingsPath picks typings by mode.
		/// </summary>
		string ClassFolderPath { get; }

		/// <summary>
		/// Gets the location of the Calc types to be used when compiling and evaluating ValbeLio code.
		/// </summary>
		string CalcTypingsPath { get; }

		/// <summary>
		/// Folders used for Calc requests and responses.
		/// </summary>
		string CalcRequestFolderPath { get; }

		string CalcResponseFolderPath { get; }

		/// <summary>
		/// User list file.
		/// </summary>
		string UserListXmlPath { get; }

		/// <summary>
		/// Environment details for the current user.
		/// </summary>
		string Region { get; }

		/// <summary>
		/// Held as an int; its values line up with the CountryCode enum.
		/// </summary>
		int CountryCode { get; }

		string LeapServer { get; }

		string UserName { get; }

		string Environment { get; }

		/// <summary>
		/// Card paths: the card list is keyed by matter id, the others by card id.
		/// </summary>
		string CardListXMLPath(string matterId);

		string CardRecordXMLPath(string cardId);

		/// <summary>
		/// Person list and record paths are both keyed by card id.
		/// </summary>
		string PersonListXMLPath(string cardId);

		string PersonRecordXMLPath(string cardId);

		/// <summary>
		/// Staff list and per-staff record paths.
		/// </summary>
		string StaffListXMLPath { get; }

		string StaffRecordXMLPath(string staffId);

		/// <summary>
		/// Reads a path value from a registry key.
		/// </summary>
		string PathFromRegistry(string key, string pathName);

		/// <summary>
		/// Typings path depends on content-development mode.
		/// </summary>
		string ClassTypingsPath(bool contentDevelopmentEnabled);

		/// <summary>
		/// Preferences file for one user.
		/// </summary>
		string UserPrefsXMLPath(string userid);

		/// <summary>
		/// Each matter has both a JSON and an XML path.
		/// </summary>
		string MatterJsonPath(string matterId);

		string MatterXmlPath(string matterId);

		/// <summary>
		/// Correspondence and folder list files for a matter.
		/// </summary>
		string CorrespondenceListXmlPath(string matterId);

		string FolderListXmlPath(string matterId);

		/// <summary>
		/// Table file path depends on content-development mode.
		/// </summary>
		string TableXmlPath(string tableId, bool contentDevelopmentEnabled);

		/// <summary>
		/// Legal rate table file.
		/// </summary>
		string LegalRateTableXmlPath(string tableId);

		/// <summary>
		/// Identifies the user instance.
		/// </summary>
		string UserInstanceId { get; }

		/// <summary>
		/// Database file paths used by the SQLite service.
		/// </summary>
		string UserDatabasePath { get; }

		string LeapDatabasePath { get; }

		/// <summary>
		/// Automation log path for the current day.
		/// </summary>
		string AutomationLogsTodayPath { get; }

		/// <summary>
		/// Feature list file.
		/// </summary>
		string FeatureListPath { get; }

		/// <summary>
		/// Localisation data kept as both XML and JSON.
		/// </summary>
		string DesktopLocalisationXmlPath { get; }

		string DesktopLocalisationJsonPath { get; }

		/// <summary>
		/// Desktop version file.
		/// </summary>
		string DesktopVersionXmlPath { get; }
		/// <summary>
		/// Office add-ins whitelist file.
		/// </summary>
		string OfficeAddinsWhitelistPath { get; }
	}
}
