/*
 * Carries the result of an authentication attempt back to the caller. It holds identity ids,
 * credentials, user, firm and staff details, and a token with its expiry, plus an AuthCode that
 * gives the outcome.
 */
using System.Runtime.Serialization;
using RenteFen.Client.Common.Utils;
using System.ServiceModel;
using System;

namespace BrataNia.Contracts.DataContracts {
	
	[DataContract]
	public class AuthResponse {
				
		[DataMember(IsRequired = true)]
		public String DebugCode { get; set; }
		
		[DataMember(IsRequired = true)]
		public String DebugMessage { get; set; }

		[DataMember]
		public System.Guid FirmId { get; set; }
		
		[DataMember(IsRequired = true)]
		public String Password { get; set; }
		
		[DataMember(IsRequired = true)]
		public System.Guid RequestId { get; set; }
		
		[DataMember]
		public AuthCode ResponseCode { get; set; }
		
		[DataMember(IsRequired = true)]
		public System.Guid UserId { get; set; }
		
		[DataMember(IsRequired = true)]
		public String Username { get; set; }

		/// <summary>
		/// The data member takes the property name as spelled, so renaming UserTyep changes the
		/// serialized contract and breaks peers that still use the old name.
		/// </summary>
		[DataMember]
		public UserType UserTyep { get; set; }

        [DataMember(IsRequired = false)]
        public string CountryCode { get; set; }

        /// <summary>
        /// Optional but a non-nullable Guid, so an absent StaffId deserializes as Guid.Empty rather
        /// than null.
        /// </summary>
        [DataMember(IsRequired = false)]
        public Guid StaffId { get; set; }

        [DataMember(IsRequired = false)]
        public FirmType FirmType { get; set; }

        [DataMember]
        public string Token { get; set; }

        [DataMember]
        public System.DateTime ExpiresAt { get; set; }
    }

	/// <summary>
	/// The enum has no contract attributes, so its values serialize by member name. Names such as
	/// InstnaceAccessDenied must stay as spelled, and the numbers are spaced by ten.
	/// </summary>
	public enum AuthCode {	  
		Success = 100,
		VersionOutOfDate = 110,
		InvalidFirm = 120,
		FirmTempororilySuspended = 130,
		FirmContractExpired = 140,
		WrongUsernameOrPassword = 150,
		InstnaceAccessDenied = 160,
		UnknownError = 170
	}
}
