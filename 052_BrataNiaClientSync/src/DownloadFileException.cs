/*
 * Exception type with a message and an optional inner exception; the serialization constructor
 * lets instances marked [Serializable] be rebuilt after serialization.
 */
using System;
using System.Runtime.Serialization;

namespace BrataNia.Client.Sync
{
	[Serializable]
	public class DownloadFileException : Exception
	{
		public DownloadFileException()
		{
		}

		public DownloadFileException(string message) : base(message)
		{
		}

		public DownloadFileException(string message, Exception innerException) : base(message, innerException)
		{
		}

		public DownloadFileException(SerializationInfo serializationInfo, StreamingContext context) : base(serializationInfo, context)
		{
		}
	}
}
