/*
 * Sends a calculation request over a local named pipe and turns the reply into a typed result.
 * SendCalcRequest serializes the request to JSON and connects. It writes the UTF-8 bytes plus a
 * trailing ETX byte in 1024-byte chunks, then reads until the server closes the stream. The reply
 * is cut down to printable ASCII and deserialized into T. A reply that does not fit T is tried as
 * an error payload, then converted directly, and every failure leaves as a CalcEngineException.
 */
using ElriZa.LocalCalc.Contracts;
using ElriZa.LocalCalc.Model;
using ValbeLio.Api;
using Newtonsoft.Json;
using System;
using System.IO;
using System.IO.Pipes;
using System.Security.Principal;
using System.Text;
using System.Threading.Tasks;
using System.Text.RegularExpressions;

namespace ElriZa.LocalCalc
{
	public class HttpViaNamedPipeCalcServiceCommunicator : ICalcServiceCommunicator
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
		public HttpViaNamedPipeCalcServiceCommunicator(string pipe)
		{
			_pipe = pipe;
		}
		#endregion Construction

		#region Public Methods
		/// <summary>
		/// There is no await, so connecting, writing and reading all run on the calling thread and
		/// the returned task is already complete.
		/// </summary>
		public async Task<T> SendCalcRequest<T>(CalcRequest request)
		{
			try
			{
				string requestJson = JsonConvert.SerializeObject(request);
				string responseJson = "";

				using (var pipeClient = new NamedPipeClientStream(".", _pipe, PipeDirection.InOut, PipeOptions.None, TokenImpersonationLevel.Impersonation))
				{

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
			catch (CalcEngineException)
			{
				// Engine errors, including subclasses, pass through unchanged so their code and
				// status survive.
				throw;
			}
			catch (Exception ex)
			{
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
				// NamedPipeClientStream.Connect throws InvalidOperationException when the stream
				// is already connected, which is treated as success.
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
				// I/O failures while connecting get the same connection_timeout code as a real
				// timeout.
				throw new CalcEngineException(ex.Message, ex)
				{
					Code = "connection_timeout",
					StatusCode = 500
				};
			}
		}

		private T ParseResponse<T>(string response)
		{
			response = RemoveUnwantedCharacters(response);
			
			T result;
			// A blank reply or an empty JSON array yields default(T), for example null for a
			// reference type.
			if (!string.IsNullOrWhiteSpace(response) && !response.Equals("[]"))
			{
				try
				{
					result = JsonConvert.DeserializeObject<T>(response);
				}
				catch (JsonSerializationException)
				{
					// Text that is not valid JSON for T may be an error payload or a value
					// Convert.ChangeType can handle, such as bare text when T is string.
					result = AttemptReparseResponse<T>(response);
				}
				catch (JsonReaderException)
				{
					result = AttemptReparseResponse<T>(response);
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
				return default(T);
			}
			return result;
		}

		private T AttemptReparseResponse<T>(string response)
		{
			try
			{
				var result = JsonConvert.DeserializeObject<RenraRiaCalcError>(response).CalcError;
				// Throws the error the payload carries. Only a CalcEngineException escapes, and
				// anything else thrown here, including a failed deserialize, falls through to the
				// direct conversion.
				throw result;
			}
			// Leave In as Failsafe.
			catch (CalcEngineException)
			{
				throw;
			}
			catch
			{
			}

			// Throws InvalidCastException or FormatException when the text cannot become T, which
			// SendCalcRequest wraps with code error.
			return (T)Convert.ChangeType(response, typeof(T));
		}

		private string ReadResponse(NamedPipeClientStream pipeClient)
		{
			//Read the input from the Named Pipe using the UTF-8 encoding.
			try
			{
				string responseJson = "";
				using (StreamReader sr = new StreamReader(pipeClient, Encoding.UTF8))
				{
					// ReadToEnd returns only when the server closes its end, so the reply needs no
					// terminator.
					responseJson = sr.ReadToEnd();
				}

				return responseJson;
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

		/// <summary>
		/// Array.Resize replaces the array, hence the ref; a 10-byte message becomes 11 bytes
		/// ending in 0x03.
		/// </summary>
		private void AddEtxCharacter(ref byte[] messageBytes)
		{
			Array.Resize(ref messageBytes, messageBytes.Length + 1);
			messageBytes[messageBytes.Length - 1] = END_OF_TEXT_CHAR;
		}

		private byte[][] ConvertToChunks(byte[] messageBytes, int chunkSize)
		{
			// Rounds up: 2500 bytes with 1024-byte chunks give three chunks of 1024, 1024 and 452
			// bytes. The appended ETX guarantees at least one chunk.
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
		private string RemoveUnwantedCharacters(string value)
		{
			// Keeps only space through tilde. Line breaks, tabs, any ETX byte and every non-ASCII
			// character, even inside JSON strings, are removed before parsing.
			Regex unwantedCharacters = new Regex(@"[^\u0020-\u007e]+");
			return unwantedCharacters.Replace(value, "");
		}
		#endregion Private Methods
	}
}
