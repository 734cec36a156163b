/*
 * A data contract holding one required Message string; deserialization fails if Message is absent.
 */
using System.Runtime.Serialization;
using System.ServiceModel;
using System;

namespace BrataNia.Contracts.DataContracts {

	[DataContract]
	public class ForbiddenFault {
				
		[DataMember(IsRequired = true)]
		public String Message { get; set; }
	}
}
