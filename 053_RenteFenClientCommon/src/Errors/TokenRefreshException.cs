/*
 * Exception type for token refresh failures; its four constructors forward the message, inner
 * exception or serialization data unchanged to the Exception base.
 */
using System;
using System.Runtime.Serialization;

namespace RenteFen.Client.Common.Errors;

[Serializable]
public class TokenRefreshException : Exception
{
	public TokenRefreshException()
	{
	}

	public TokenRefreshException(string message) : base(message)
	{
	}

	public TokenRefreshException(string message, Exception innerException) : base(message, innerException)
	{
	}

	public TokenRefreshException(SerializationInfo serializationInfo, StreamingContext context) : base(serializationInfo, context)
	{
	}
}
