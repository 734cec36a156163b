/*
 * Exchanges calculation requests with a local named-pipe server, framing both directions with an
 * ETX byte. SendCalcRequest serializes the request, writes it plus ETX in 1024-byte chunks, and
 * reads bytes until ETX or end of stream. The reply is read as a CalcResponse envelope whose
 * status picks the path. On 200, Result is decoded with Base64Decode and returned as T. Any other
 * status turns the JSON in Result into a CalcEngineException carrying the server's code and
 * status, and other failures get code error and status 500.
 */
using ElriZa.LocalCalc.Contracts;
using ElriZa.LocalCalc.Model;
using ElriZa.Utilities.Extensions;
using ValbeLio.Api;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Pipes;
using System.Security.Principal;
using System.Text;
using System.Threading.Tasks;

namespace ElriZa.LocalCalc
{
	public class NamedPipeCalcServiceCommunicator : ICalcServiceCommunicator
	{
		private string _pipe;

		private const byte END_OF_TEXT_CHAR = 0x03;

		#region Properties
		public ServiceType ServiceType
		{
			get
			{
				return ServiceType.NamedPipe;
			}
		}

		public string CalcServiceName
		{
			get
			{
				return _pipe;
			}
		}
		#endregion Properties

		#region Construction
		public NamedPipeCalcServiceCommunicator(string pipe)
		{
			_pipe = pipe;
		}
		#endregion Construction

		#region Public Methods
		public async Task<T> SendCalcRequest<T>(CalcRequest request)
		{
			try
			{
				string requestJson = JsonConvert.SerializeObject(request);
				string responseJson = "";

				using (var pipeClient = new NamedPipeClientStream(".", _pipe, PipeDirection.InOut, PipeOptions.None, TokenImpersonationLevel.Impersonation))
				{

					// Connection failures leave Connect as connection_timeout errors and pass
					// through the catch below unchanged.
					Connect(pipeClient);

					byte[] messageBytes = Encoding.UTF8.GetBytes(requestJson);

					AddEtxCharacter(ref messageBytes);

					int chunkSize = 1024;
					byte[][] messageChunks = ConvertToChunks(messageBytes, chunkSize);

					for (int i = 0; i < messageChunks.Length; i++)
					{
						pipeClient.Write(messageChunks[i], 0, messageChunks[i].Length);
					}

					responseJson = ReadResponse(pipeClient);
				}

				T result = ParseResponse<T>(responseJson);

				return result;
			}
			catch (Exception ex)
			{
				// This is an exact type match, so a subclass of CalcEngineException is wrapped
				// again with code error, unlike the catch clause in
				// HttpViaNamedPipeCalcServiceCommunicator.
				if (ex.GetType() == typeof(CalcEngineException))
					throw;

				throw new CalcEngineException(ex.Message, ex)
				{
					Code = "error",
					StatusCode = 500
				};
			}
		}
		#endregion Public Methods

		#region Private Methods
		private void Connect(NamedPipeClientStream pipeClient)
		{
			int connectionTimeout = 2000;

			try
			{
				pipeClient.Connect(connectionTimeout);
			}
			catch (InvalidOperationException)
			{
				// An already-connected stream makes Connect throw InvalidOperationException, which
				// is ignored.
				return;
			}
			catch (TimeoutException ex)
			{
				throw new CalcEngineException(ex.Message, ex)
				{
					Code = "connection_timeout",
					StatusCode = 500
				};
			}
			catch (IOException ex)
			{
				throw new CalcEngineException(ex.Message, ex)
				{
					Code = "connection_timeout",
					StatusCode = 500
				};
			}
		}

		private T ParseResponse<T>(string response)
		{
			CalcResponse calcResponse;
			try
			{
				calcResponse = JsonConvert.DeserializeObject<CalcResponse>(response);
			}
			catch (Exception ex)
			{
				throw new CalcEngineException("Error parsing response. error:" + ex.Message + ", response:" + response, ex)
				{
					Code = "parse_response_error",
					StatusCode = 500
				};
			}

			// Any status other than 200, including other 2xx codes, takes the error branch.
			if (calcResponse.StatusCode == 200)
			{
				// Only successful results are decoded; error results are parsed as JSON text
				// without decoding.
				calcResponse.Result = calcResponse.Result.Base64Decode();
				try
				{
					// Result is a string, so for a non-null Result this branch runs only when T is
					// string. For example, T string returns the decoded text untouched, while T
					// int parses "42" as JSON.
					if (calcResponse.Result.GetType() == typeof(T))
					{
						return (T)Convert.ChangeType(calcResponse.Result, typeof(T));
					}

					return JsonConvert.DeserializeObject<T>(calcResponse.Result);
				}
				catch (Exception ex)
				{
					throw new CalcEngineException("Error parsing response body. error:" + ex.Message + ", response:" + response, ex)
					{
						Code = "parse_response_body_error",
						StatusCode = 500
					};
				}
			}
			else
			{
				JObject errorResponse = JObject.Parse(calcResponse.Result);
				// A missing code field makes ToString throw a NullReferenceException, which
				// SendCalcRequest wraps with code error and status 500.
				string code = errorResponse["code"].ToString();

				// The message prefers message and falls back to name. The status is copied from
				// the envelope, so a 404 envelope yields a 404 exception.
				throw new CalcEngineException(errorResponse["message"] != null ? errorResponse["message"]?.ToString() : errorResponse["name"]?.ToString())
				{
					Code = code,
					StatusCode = calcResponse.StatusCode
				};
			}
		}

		private string ReadResponse(NamedPipeClientStream pipeClient)
		{
			try
			{
				//Read the input from the Named Pipe using the UTF-8 encoding.
				var responseBytes = new List<byte>();

				var done = false;
				// Reading one byte per call stops exactly at the ETX and consumes nothing after
				// it.
				while (!done)
				{
					// Raw bytes are collected and decoded as UTF-8 once the reply is complete.
					// Reading stops at the ETX byte or at end of stream.
					int b = pipeClient.ReadByte();

					// The ETX terminator is never part of the response.
					done = b == END_OF_TEXT_CHAR || b == -1;
					if (!done)
						responseBytes.Add((byte)b);
				}

				var response = responseBytes.ToArray();
				return Encoding.UTF8.GetString(response, 0, response.Length);
			}
			catch (Exception ex)
			{
				throw new CalcEngineException("Error reading response. error:" + ex.Message, ex)
				{
					Code = "read_response_error",
					StatusCode = 500
				};
			}
		}

		private void AddEtxCharacter(ref byte[] messageBytes)
		{
			Array.Resize(ref messageBytes, messageBytes.Length + 1);
			messageBytes[messageBytes.Length - 1] = END_OF_TEXT_CHAR;
		}

		/// <summary>
		/// Same split as in HttpViaNamedPipeCalcServiceCommunicator: a 1025-byte message, ETX
		/// included, gives chunks of 1024 and 1 bytes.
		/// </summary>
		private byte[][] ConvertToChunks(byte[] messageBytes, int chunkSize)
		{
			int numChunks = Convert.ToInt32(Math.Ceiling((double)messageBytes.Length / chunkSize));
			byte[][] chunks = new byte[numChunks][];

			var startByte = 0;
			var remainingBytes = messageBytes.Length;
			var currentChunkSize = 0;

			for (int i = 0; i < numChunks; i++)
			{
				currentChunkSize = remainingBytes > chunkSize ? chunkSize : remainingBytes;
				chunks[i] = new byte[currentChunkSize];
				Array.Copy(messageBytes, startByte, chunks[i], 0, currentChunkSize);
				remainingBytes -= currentChunkSize;
				startByte += currentChunkSize;
			}
			return chunks;
		}
		#endregion Private Methods
	}
}
