/*
 * Defines SOAP message contracts for file operations. A fetch request puts an AccessToken header
 * around a FileRequest body. A delete request carries the token, firm and relative path all as
 * headers and has no body.
 */
using System;
using System.ServiceModel;

namespace BrataNia.Contracts.DataContracts
{
    [MessageContract]
    public class FileRequestWithAccessToken : IAuthenticatedRequest
    {
        [MessageHeader(MustUnderstand = true)]
        public AccessToken Token { get; set; }

        [MessageBodyMember]
        public FileRequest Request { get; set; }
    }

    [MessageContract]
    public class DeleteFileRequestWithAccessToken : IAuthenticatedRequest
    {
        [MessageHeader(MustUnderstand = true)]
        public AccessToken Token { get; set; }

        [MessageHeader(MustUnderstand = true)]
        public Guid FirmGuid { get; set; }

        [MessageHeader(MustUnderstand = true)]
        public string RelativePath { get; set; }
    }

    [MessageContract]
    public class FileRequest
    {
        [MessageHeader(MustUnderstand = true)]
        public Guid FirmGuid;

        /// <summary>
        /// MustUnderstand false lets a receiver that does not know this header ignore it; StaffGuid
        /// stays null when it is not sent.
        /// </summary>
        [MessageHeader(MustUnderstand = false)]
        public Guid? StaffGuid;

        [MessageHeader(MustUnderstand = true)]
        public string RelativePath;

        /// <summary>
        /// Uses the default header settings, so MustUnderstand is false, and an unsent Offset stays
        /// 0.
        /// </summary>
        [MessageHeader()]
        public long Offset;

        [MessageHeader(MustUnderstand = false)]
        public bool CanHandleUrls;
    }
}
