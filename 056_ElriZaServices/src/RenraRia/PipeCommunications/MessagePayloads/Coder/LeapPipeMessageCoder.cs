/*
 * Frames strings for the pipe as UTF-8 with a one-char delimiter. Encode("hi") gives the bytes of
 * "hi" followed by the delimiter. Decode splits on every delimiter, so text that contains the
 * delimiter comes back as several messages.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace ElriZa.Services.RenraRia.PipeCommunications.MessagePayloads.Coder
{
    public class LeapPipeMessageCoder : ILeapPipeMessageCoder
    {
        public char Delimiter { get; private set; }

        public LeapPipeMessageCoder() : this('\u0003')
        {
        }

        public LeapPipeMessageCoder(char delimiter)
        {
            this.Delimiter = delimiter;
        }

        public byte[] Encode(string data)
        {
            return Encoding.UTF8.GetBytes(data + this.Delimiter);
        }

        public ICollection<string> Decode(ICollection<byte> data)
        {
            return Encoding.UTF8.GetString(data.ToArray()).Split(this.Delimiter);
        }
    }
}
