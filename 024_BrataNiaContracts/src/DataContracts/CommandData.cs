/*
 * Carries one command for a firm and user: CommandType selects the action and Data holds its
 * payload as a string. All four members are required.
 */
using System;
using System.Runtime.Serialization;

namespace BrataNia.Contracts.DataContracts {

	[DataContract]
	public class CommandData
	{
	   [DataMember(IsRequired = true)]
	   public System.Guid FirmId { get; set; }

	   [DataMember(IsRequired = true)]
	   public System.Guid UserId { get; set; }

	   [DataMember(IsRequired = true)]
	   public ActionCommandType CommandType { get; set; }

	   [DataMember(IsRequired = true)]
	   public string Data { get; set; }
	}
}
