using System;
using System.IO.MemoryMappedFiles;
using System.Threading;
using RenteFen.Client.IPC.Events;

namespace RenteFen.Client.IPC.Client
{
    /// <summary>
    /// A ring of messages in shared memory with one writer. Layout: bytes 0-7 the count of bytes
    /// ever written, 8-11 the ring size, the ring from byte 16; each message is its length (4
    /// bytes) and its bytes. A reader that falls a whole ring behind skips to the newest write.
    /// </summary>
    public class SharedMemoryCommunicator : IIpcCommunicator
    {
        private const int HeaderSize = 16;
        private readonly MemoryMappedFile _file;
        private readonly MemoryMappedViewAccessor _view;
        private readonly object _writeLock = new object();
        private volatile bool _stopped;
        private Thread _reader;

        public event MessageReceivedEventHandler OnMessageReceived;

        public SharedMemoryCommunicator(MemoryMappedFile file, MemoryMappedViewAccessor view, bool isWriter)
        {
            _file = file;
            _view = view;
            if (isWriter)
            {
                _view.Write(0, 0L);
                _view.Write(8, (int)(_view.Capacity - HeaderSize));
            }
        }

        public void Write(byte[] data)
        {
            lock (_writeLock)
            {
                var ringSize = _view.ReadInt32(8);
                if (data.Length + 4 > ringSize)
                    throw new ArgumentException($"Message of {data.Length} bytes does not fit the {ringSize} byte channel.");
                var written = _view.ReadInt64(0);
                CopyToRing(written, BitConverter.GetBytes(data.Length), ringSize);
                CopyToRing(written + 4, data, ringSize);
                Thread.MemoryBarrier();
                _view.Write(0, written + 4 + data.Length);
            }
        }

        public void StartReader()
        {
            var readPos = _view.ReadInt64(0);
            _reader = new Thread(() => ReadLoop(readPos)) { IsBackground = true, Name = "IpcReader" };
            _reader.Start();
        }

        private void ReadLoop(long readPos)
        {
            while (!_stopped)
            {
                var written = _view.ReadInt64(0);
                var ringSize = _view.ReadInt32(8);
                if (written < readPos)
                    readPos = 0; // the writer started the channel anew
                if (written - readPos > ringSize)
                    readPos = written;
                while (readPos < written && !_stopped)
                {
                    var length = BitConverter.ToInt32(CopyFromRing(readPos, 4, ringSize), 0);
                    if (length < 0 || length + 4 > ringSize)
                    {
                        readPos = written; // overwritten while being read
                        break;
                    }
                    var data = CopyFromRing(readPos + 4, length, ringSize);
                    readPos += 4 + length;
                    if (_view.ReadInt64(0) - readPos <= ringSize)
                        OnMessageReceived?.Invoke(this, new MessageReceivedEventArgs(data));
                }
                Thread.Sleep(50);
            }
        }

        private void CopyToRing(long position, byte[] bytes, int ringSize)
        {
            var start = (int)(position % ringSize);
            var first = Math.Min(bytes.Length, ringSize - start);
            _view.WriteArray(HeaderSize + start, bytes, 0, first);
            if (first < bytes.Length)
                _view.WriteArray(HeaderSize, bytes, first, bytes.Length - first);
        }

        private byte[] CopyFromRing(long position, int count, int ringSize)
        {
            var bytes = new byte[count];
            var start = (int)(position % ringSize);
            var first = Math.Min(count, ringSize - start);
            _view.ReadArray(HeaderSize + start, bytes, 0, first);
            if (first < count)
                _view.ReadArray(HeaderSize, bytes, first, count - first);
            return bytes;
        }

        public void Dispose()
        {
            _stopped = true;
            _reader?.Join(1000);
            _view.Dispose();
            _file.Dispose();
        }
    }
}
