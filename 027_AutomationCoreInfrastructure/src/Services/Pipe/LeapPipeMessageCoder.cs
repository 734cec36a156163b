using System.Text;

namespace AutomationCore.Infrastructure.Services.Pipe;
/// <summary>
/// Frames each string as UTF-8 followed by a delimiter character, by default 0x03. Decode splits on
/// that character, so "a","b" encoded back to back decodes to "a", "b" and a trailing empty string.
/// </summary>
public class LeapPipeMessageCoder
{
    public char Delimiter { get; private set; }

    public LeapPipeMessageCoder() : this((char)0x03) { }

    public LeapPipeMessageCoder(char delimiter) => Delimiter = delimiter;

    public byte[] Encode(string data) =>
        Encoding.UTF8.GetBytes($"{data}{Delimiter}");

    public ICollection<string> Decode(ICollection<byte> data) =>
        Encoding.UTF8
            .GetString(data.ToArray()).Split(Delimiter);
}
