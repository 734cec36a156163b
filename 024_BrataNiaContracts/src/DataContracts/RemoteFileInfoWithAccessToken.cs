/*
 * Defines streamed file transfer message contracts in which metadata travels in headers and the
 * file content is the single Stream body. One variant adds an AccessToken header.
 */
using System;
using System.ServiceModel;
using System.IO;

namespace BrataNia.Contracts.DataContracts
{ 
    [MessageContract]
    public class RemoteFileInfoWithAccessToken : IAuthenticatedRequest
    {
        [MessageHeader(MustUnderstand = true)]
        public AccessToken Token { get; set; }

        [MessageHeader(MustUnderstand = true)]
        public Guid FirmId;

        [MessageHeader(MustUnderstand = true)]
        public long Length;

        [MessageHeader(MustUnderstand = true)]
        public string FileName;

        /// <summary>
        /// MustUnderstand false makes Url an optional header that receivers may ignore.
        /// </summary>
        [MessageHeader(MustUnderstand = false)]
        public string Url;

        /// <summary>
        /// When the body is a Stream, it must be the only body member, so every other value has to
        /// be a header.
        /// </summary>
        [MessageBodyMember]
        public Stream FileStream;
    }

    [MessageContract]
    public class RemoteFileInfo
    {

        [MessageHeader(MustUnderstand = true)]
        public Guid FirmId;

        [MessageHeader(MustUnderstand = true)]
        public long Length;

        [MessageHeader(MustUnderstand = true)]
        public string FileName;

        [MessageBodyMember]
        public Stream FileStream;

        [MessageHeader(MustUnderstand = false)]
        public string Url;
    }
}
