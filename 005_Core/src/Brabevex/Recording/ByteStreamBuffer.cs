/*
 * Collects streamed recording audio bytes in a growable list and hands them out either in
 * fixed-size chunks or all at once. Each public method takes a private monitor, unless the
 * instance was built with noLock set; in that case it calls its private counterpart directly, and
 * callers must serialize access themselves. Clear raises a prefetch flag, which drops once at
 * least 1920 bytes have been added again, so readers can wait for a refilled buffer before pulling
 * data.
 */
using System.Collections.Generic;
using System.Linq;

namespace Core.Brabevex.Recording
{
    // This is our Byte buffer for streaming Recording Audio.
    public class ByteStreamBuffer
    {
        private readonly string _name;
        private readonly int _prefetchBytes;
        private List<byte> _bufferStore;
        /// <summary>
        /// Starts false, so a buffer that was never cleared never reports prefetching; only ClearP
        /// sets it.
        /// </summary>
        private bool _prefetching;
        private readonly bool _noLock;

        private readonly object _bufferLock = new object();

        public ByteStreamBuffer(string name, bool noLock = false)
        {
            _name = name;
            _noLock = noLock;
            _prefetchBytes = (1920);
            _bufferStore = new List<byte>();
            
        }

        public int BufferCount => _bufferStore.Count;

        public bool Prefetching => _prefetching;

        public void Add(byte[] data)
        {
            if (_noLock)
            {
                AddP(data);
            }
            else
            {

                lock (_bufferLock)
                {
                    AddP(data);
                }
            }
        }

        public void Clear()
        {
            if (_noLock)
            {
                ClearP();
            }
            else
            {

                lock (_bufferLock)
                {
                    ClearP();
                }
            }
        }

        public byte[] GetData(int length, bool clear = false)
        {
            if (_noLock)
            {
                return GetDataP(length, clear);
            }

            lock (_bufferLock)
            {
                return GetDataP(length, clear);
            }
        }

        public byte[] GetAllData()
        {
            if (_noLock)
            {
                return GetAllDataP();
            }

            lock (_bufferLock)
            {
                return GetAllDataP();
            }
        }

        public override string ToString()
        {
            return $"ByteStreamBuffer '{_name}'";
        }

        private void AddP(byte[] data)
        {
            _bufferStore.AddRange(data);

            // Example: after Clear, two adds of 960 bytes reach 1920 and end prefetch; a single
            // add of 1920 or more ends it at once.
            if (_prefetching && _bufferStore.Count >= _prefetchBytes)
            {
                _prefetching = false;
            }
        }

        private void ClearP()
        {
            _bufferStore.Clear();
            _prefetching = true;
        }

        private byte[] GetDataP(int length, bool clear = false)
        {
            // An exact match drains the whole store through the public GetAllData, which re-enters
            // the same monitor; C# lock is reentrant, so this does not block.
            if (_bufferStore.Count == length)
            {
                return GetAllData();
            }

            // Reached only when fewer bytes are held than requested: nothing is removed and null
            // is returned.
            if (_bufferStore.Count <= length)
            {
                return null;
            }

            var returnData = _bufferStore.Take(length).ToArray();

            // At this point the store always holds more than length bytes, so with clear set every
            // byte after the returned chunk is discarded.
            if (clear && _bufferStore.Count > length)
            {
                _bufferStore.Clear();
                return returnData;
            }

            // Otherwise the bytes after the first length are copied into a fresh list; for
            // example, 5000 held and 1920 taken leaves 3080.
            var origBuffer = _bufferStore.ToArray();

            var newBufferLength = _bufferStore.Count - length;
            var newBuffer = new byte[newBufferLength];

            System.Buffer.BlockCopy(origBuffer, length, newBuffer, 0, newBufferLength);

            _bufferStore = newBuffer.ToList();
            return returnData;
        }

        private byte[] GetAllDataP()
        {
            var returnBuffer = _bufferStore.ToArray();
            _bufferStore.Clear();

            return returnBuffer;
        }
    }
}
