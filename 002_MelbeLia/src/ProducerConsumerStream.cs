/*
 * Lets one thread push bytes in and another take them out through the Stream API, using a circular
 * buffer guarded by one lock. Write appends and wakes waiting readers. Read blocks until at least
 * one byte is queued or ReadTimeout runs out, then returns up to the requested count. A write that
 * would overflow the buffer grows it. Seeking and positioning are not supported.
 */
using System;
using System.IO;
using System.Threading;

namespace MelbeLia
{
    /// <summary>
    /// An in-memory byte queue as a stream: one thread writes what arrives, another reads it.
    /// Read waits up to ReadTimeout for the first byte; Flush discards what is queued.
    /// </summary>
    public class ProducerConsumerStream : Stream
    {
        private readonly object _lock = new object();
        /// <summary>
        /// _start indexes the oldest unread byte and _count says how many are queued. They run from
        /// _start and may wrap past the array's end.
        /// </summary>
        private byte[] _buffer;
        private int _start;
        private int _count;

        public ProducerConsumerStream(int capacity)
        {
            // A capacity of zero or less still yields a one-byte buffer, so the modulo arithmetic
            // below never divides by zero.
            _buffer = new byte[Math.Max(capacity, 1)];
            ReadTimeout = Timeout.Infinite;
        }

        public override int ReadTimeout { get; set; }

        public override bool CanTimeout { get { return true; } }

        public long BytesAvailable
        {
            get { lock (_lock) return _count; }
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            lock (_lock)
            {
                if (_count + count > _buffer.Length)
                {
                    // Growth copies the unread bytes to the front of the new array in order, which
                    // is why _start becomes 0. Example: a 4-byte buffer with 3 queued bytes
                    // receiving 5 more gets max(8, 8) = 8 bytes.
                    byte[] bigger = new byte[Math.Max(_buffer.Length * 2, _count + count)];
                    CopyOut(bigger, 0, _count);
                    _buffer = bigger;
                    _start = 0;
                }
                for (int i = 0; i < count; i++)
                    _buffer[(_start + _count + i) % _buffer.Length] = buffer[offset + i];
                _count += count;
                // Wakes every reader blocked in Monitor.Wait so they can recheck _count.
                Monitor.PulseAll(_lock);
            }
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            lock (_lock)
            {
                while (_count == 0)
                {
                    // Wait returns false once ReadTimeout milliseconds pass without a pulse. The
                    // loop rechecks _count because another reader may have emptied the buffer
                    // first.
                    if (!Monitor.Wait(_lock, ReadTimeout))
                        throw new TimeoutException("No data arrived in time.");
                }
                int n = Math.Min(count, _count);
                CopyOut(buffer, offset, n);
                _start = (_start + n) % _buffer.Length;
                _count -= n;
                return n;
            }
        }

        private void CopyOut(byte[] target, int offset, int n)
        {
            for (int i = 0; i < n; i++)
                target[offset + i] = _buffer[(_start + i) % _buffer.Length];
        }

        /// <summary>
        /// Discards the bytes not yet read.
        /// </summary>
        public override void Flush()
        {
            lock (_lock)
            {
                _start = 0;
                _count = 0;
            }
        }

        public override bool CanRead { get { return true; } }
        public override bool CanSeek { get { return false; } }
        public override bool CanWrite { get { return true; } }
        public override long Length { get { return BytesAvailable; } }

        public override long Position
        {
            get { throw new NotSupportedException(); }
            set { throw new NotSupportedException(); }
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            throw new NotSupportedException();
        }

        public override void SetLength(long value)
        {
            throw new NotSupportedException();
        }
    }
}
