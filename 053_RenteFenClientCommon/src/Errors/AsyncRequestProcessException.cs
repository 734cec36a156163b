/*
 * Exception type for a failed asynchronous request process, defined with the four standard
 * Exception constructors, including the serialization one that restores state from
 * SerializationInfo.
 */
using System;
using System.Runtime.Serialization;

namespace RenteFen.Client.Common.Errors;

[Serializable]
public class AsyncRequestProcessException : Exception
{
	public AsyncRequestProcessException()
	{
	}

	public AsyncRequestProcessException(string message) : base(message)
	{
	}

	public AsyncRequestProcessException(string message, Exception innerException) : base(message, innerException)
	{
	}

	public AsyncRequestProcessException(SerializationInfo serializationInfo, StreamingContext context) : base(serializationInfo, context)
	{
	}
}
