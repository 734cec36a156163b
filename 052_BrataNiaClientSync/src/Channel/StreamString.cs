using System;
using System.IO;
using System.Text;

namespace BrataNia.Client.Sync.Channel
{
    /// <summary>
    /// Writes and reads strings on a pipe stream as the desktop program's pipe expects them: a two-byte
    /// big-endian length followed by the UTF-16 bytes of the string.
    /// </summary>
    public class StreamString
    {
        private readonly Stream _ioStream;
        private readonly UnicodeEncoding _streamEncoding = new UnicodeEncoding();

        public StreamString(Stream ioStream)
        {
            _ioStream = ioStream;
        }

        public string ReadString()
        {
            var len = _ioStream.ReadByte() * 256;
            len += _ioStream.ReadByte();
            var inBuffer = new byte[len];
            var read = 0;
            while (read < len)
            {
                var n = _ioStream.Read(inBuffer, read, len - read);
                if (n <= 0) throw new EndOfStreamException();
                read += n;
            }
            return _streamEncoding.GetString(inBuffer);
        }

        public int WriteString(string outString)
        {
            var outBuffer = _streamEncoding.GetBytes(outString);
            var len = outBuffer.Length;
            if (len > ushort.MaxValue)
            {
                len = ushort.MaxValue;
            }
            _ioStream.WriteByte((byte)(len / 256));
            _ioStream.WriteByte((byte)(len & 255));
            _ioStream.Write(outBuffer, 0, len);
            _ioStream.Flush();
            return outBuffer.Length + 2;
        }
    }
}
