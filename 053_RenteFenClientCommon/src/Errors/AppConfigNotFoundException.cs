/*
 * Exception type for a missing application configuration; it carries only the standard message,
 * inner-exception and serialization constructors, each passing straight to Exception.
 */
using System;
using System.Runtime.Serialization;

namespace RenteFen.Client.Common.Errors;

[Serializable]
public class AppConfigNotFoundException : Exception
{
	public AppConfigNotFoundException()
	{
	}

	public AppConfigNotFoundException(string message) : base(message)
	{
	}

	public AppConfigNotFoundException(string message, Exception innerException) : base(message, innerException)
	{
	}

	public AppConfigNotFoundException(SerializationInfo serializationInfo, StreamingContext context) : base(serializationInfo, context)
	{
	}
}
