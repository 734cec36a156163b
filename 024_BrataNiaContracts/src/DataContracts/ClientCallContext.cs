/*
 * Identifies an incoming call by request id, source instance, user and firm; all four are
 * required, so deserialization fails if any is absent.
 */
using System;
using System.Runtime.Serialization;
using System.ServiceModel;

namespace BrataNia.Contracts.DataContracts {

	[DataContract]
	public class ClientCallContext {
				
		[DataMember(IsRequired = true)]
		public Guid RequestId { get; set; }
		
		[DataMember(IsRequired = true)]
		public Guid RequestedFromInstance { get; set; }
		
		[DataMember(IsRequired = true)]
		public Guid UserGuid { get; set; }
		
		[DataMember(IsRequired = true)]
		public Guid FirmGuid { get; set; }
	}
}
