/*
 * Converts between strings and bytes for pipe messages, decoding a byte collection into a
 * collection of strings and exposing a Delimiter character.
 */
using System.Collections.Generic;

namespace ElriZa.Services.RenraRia.PipeCommunications.MessagePayloads.Coder
{
    public interface ILeapPipeMessageCoder
    {
        char Delimiter { get; }

        ICollection<string> Decode(ICollection<byte> data);
        byte[] Encode(string data);
    }
}
