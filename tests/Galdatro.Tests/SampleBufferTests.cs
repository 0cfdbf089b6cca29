/*
 * Checks SampleBuffer, which queues bytes with timestamps. Write fills blocks with counting byte
 * values under the writer lock. Read goes through the native CSampleBuffer_read, which gives back
 * a pointer, a byte count and ticks. The tests check that bytes and interpolated times survive
 * wrapping, that without a byte rate only a block start has a time, and that a full buffer turns
 * the writer away until bytes are freed.
 */
using System;
using Xunit;

namespace Galdatro.Tests
{
    public unsafe class SampleBufferTests
    {
        /// <summary>
        /// Copies the n bytes at p into a managed array, because p points into the buffer's own
        /// memory. The returned ticks belong to the byte at the read position.
        /// </summary>
        static long Read(SampleBuffer buffer, out byte[] data)
        {
            byte* p;
            long ticks;
            uint n = APIWrapper.CSampleBuffer_read(buffer.GetNativeObject(), &p, &ticks);
            data = new byte[n];
            for (int i = 0; i < n; i++) data[i] = p[i];
            return ticks;
        }

        static void Write(SampleBuffer buffer, byte first, int bytes, long ticks)
        {
            var block = new byte[bytes];
            for (int i = 0; i < bytes; i++) block[i] = (byte)(first + i);
            // fixed pins the block so its address stays valid for the whole Write call. The raw
            // ticks go in as a TimeSpan.
            fixed (byte* p = block) buffer.Write((IntPtr)p, bytes, new TimeSpan(ticks));
        }

        [Fact]
        public void BytesAndTimestampsComeOutInOrderAcrossTheWrapContiguousUpToTheLimit()
        {
            // 1000 bytes a second: a byte stands for 10,000 ticks.
            using (var buffer = new SampleBuffer(4096, 1024, 1000))
            {
                long written = 0, read = 0;
                for (int round = 0; round < 16; round++)
                {
                    // The writer is let in until a readable limit is queued.
                    while (buffer.TryAcquireWriterLock())
                    {
                        // Each block's first byte is the running count truncated to a byte, and
                        // its time is written * 7 ticks. For example, the third block starts at
                        // byte 1200 and 8400 ticks.
                        Write(buffer, (byte)written, 600, written * 7);
                        written += 600;
                        buffer.ReleaseWriterLock();
                    }
                    byte[] data;
                    long ticks = Read(buffer, out data);
                    // Every read yields the full 1024-byte limit, even where the data crosses the
                    // end of the 4096-byte storage.
                    Assert.Equal(1024, data.Length);
                    for (int i = 0; i < data.Length; i++) Assert.Equal((byte)(read + i), data[i]);
                    // The block written at 600k starts at 600k * 7 ticks; inside it the time moves on.
                    long blockStart = read / 600 * 600;
                    // Worked example for round 2, where read = 1400: blockStart = 1200, so ticks =
                    // 1200 * 7 + 200 * 10000 = 2,008,400.
                    Assert.Equal(blockStart * 7 + (read - blockStart) * 10000, ticks);
                    // Freeing 700 of the 1024 bytes read moves each read's start to a different
                    // offset inside the 600-byte blocks.
                    buffer.Free(700);
                    read += 700;
                }
                // More than 8192 bytes written means the writes passed the end of the 4096-byte
                // storage at least twice.
                Assert.True(written > 4096 * 2);
            }
        }

        [Fact]
        public void WithoutAByteRateOnlyABlockStartHasATimestamp()
        {
            using (var buffer = SampleBuffer.Create(1024, 1024))
            {
                Assert.True(buffer.TryAcquireWriterLock());
                Write(buffer, 0, 100, 5000);
                byte[] data;
                Assert.Equal(5000, Read(buffer, out data));
                buffer.Free(10);
                // After 10 bytes are freed, the read starts inside the block, and with no rate to
                // interpolate from it gets -1.
                Assert.Equal(-1, Read(buffer, out data));
            }
        }

        [Fact]
        public void AFullBufferRefusesTheWriterUntilBytesAreFreedAndClearEmptiesIt()
        {
            using (var buffer = new SampleBuffer(4096, 1024, 1000))
            {
                int written = 0;
                while (buffer.TryAcquireWriterLock())
                {
                    Write(buffer, 0, 512, 0);
                    buffer.ReleaseWriterLock();
                    written += 512;
                }
                // Only two 512-byte blocks get in, so the writer is turned away at the 1024 limit
                // rather than at the 4096 capacity.
                Assert.Equal(1024, written);
                // The reader lock demands a minimum readable count, and one byte more than is
                // queued is refused.
                Assert.False(buffer.TryAcquireReaderLock(written + 1));
                Assert.True(buffer.TryAcquireReaderLock(written));
                buffer.Free(1024);
                buffer.ReleaseReaderLock();
                // Freeing under the reader lock and then releasing it opens the buffer to the
                // writer again.
                Assert.True(buffer.TryAcquireWriterLock());
                buffer.ReleaseWriterLock();

                buffer.Clear();
                Assert.Equal(0, buffer.GetReadableBytes());
                // After Clear not even a single byte can satisfy a reader.
                Assert.False(buffer.TryAcquireReaderLock(1));
            }
        }
    }
}
