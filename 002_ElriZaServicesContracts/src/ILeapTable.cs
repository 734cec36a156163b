using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using ElriZa.Services.Contracts.Enums;
using ValbeLio.Api.Model;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts
{
	/// <summary>
	/// Table description read from JSON; several properties map their own JSON names.
	/// </summary>
	public interface ILeapTable
	{
		/// <summary>The name of the table.</summary>
		[JsonProperty("tableName")]
		string TableName { get; set; }

		/// <summary>the id of the table</summary>
		[JsonProperty("id")]
		string Id { get; set; }

		/// <summary>The display name of the table.</summary>
		[JsonProperty("docName")]
		string DocName { get; set; }

		/// <summary>The display order of the table.</summary>
		string FileOrder { get; set; }

		/// <summary>The list of fields within the table.</summary>
		JArray Fields { get; set; }

		/// <summary>The name of the class associated with this table.</summary>
		[JsonProperty("className")]
		string ClassName { get; set; }

		/// <summary>
		/// Has no JsonProperty name, so it falls back to the default property name.
		/// </summary>
		JSchema ApiSchema { get; set; }

		/// <summary>The table type.</summary>
		[JsonProperty("tableType")]
		int TableCount { get; set; }

		/// <summary>Is this an API table?</summary>
		[JsonProperty("apiTable")]
		bool ApiTable { get; set; }

		/// <summary>Table Type as a string.</summary>
		[JsonProperty("tableType")]
		string TableType { get; set; }

		/// <summary>Is this a singleton table?</summary>
		[JsonProperty("singleton")]
		bool IsSingleton { get; set; }

		/// <summary>
		/// Read-only, so it is worked out by the implementation rather than set from JSON.
		/// </summary>
		bool IsBasedOnCard { get; }

		/// <summary>
		/// Returns a separate instance so callers can change a table without touching the shared
		/// one.
		/// </summary>
		ILeapTable Copy();

		/// <summary>
		/// Card identifiers used together with IsBasedOnCard when the table belongs to a card.
		/// </summary>
		string MatterCardId { get; set; }
		/// <summary>
		/// Both TableCount and TableType map "tableType", so one JSON key feeds an int and a
		/// string; changing either name changes how that key is read.
		/// </summary>
		string CardId { get; set; }

		/// <summary>
		/// Gets the fields for the table.
		/// </summary>
		/// <param name="showHidden">true to include all fields in the output, otherwise only include fields with a FileOrder value.</param>
		/// <param name="sessionContext">The current instance of ValbeLio IContext.</param>
		/// <param name="authToken">The value of the leap core "Authorization" header.</param>
		/// <param name="contentDevelopmentEnabled">true to use the the WCM db, false to use the end user db.</param>
		/// <param name="matterId">The id of the matter being queried.</param>
		/// <param name="fieldsMode">Determines how the fields are sorted.</param>
		/// <param name="useRenraRiaServices">If true, the data will be fetched using RenraRia service. In some cases we need to call the NordeDor service.</param>
		List<IAlbeRel> GetAlbeRels(bool showHidden, IContext sessionContext, string authToken, bool contentDevelopmentEnabled, string matterId, InsertFieldsMode fieldsMode, bool useRenraRiaServices = false);
	}
}
