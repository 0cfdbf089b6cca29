/*
 * Implements a timestamped byte ring in unmanaged memory for one writer and one reader. The data
 * block is bufferBytes plus readableLimit long, and Copy writes every byte landing in the first
 * readableLimit bytes of the ring a second time past its end. Because of this, read can return one
 * pointer to up to readableLimit bytes even across the wrap. write raises readableBytes and free
 * lowers it. totalWritten and totalRead count bytes over the buffer's life and tie reads to the
 * timestamp records, which are kept in a 256-slot circular array. The guard spin lock covers short
 * field updates; the reader and writer flags are taken separately by callers.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace Galdatro
{
	/// <summary>
	/// タイムスタンプ付きのリングバッファのネイティブ オブジェクトです (0x4C バイトに収まります)。
	/// 読み込み位置から readableLimit バイトまでが常に連続して読めるよう、先頭の readableLimit バイトを
	/// 末尾に写しておきます。
	/// </summary>
	[StructLayout(LayoutKind.Sequential)]
	internal unsafe struct CSampleBuffer
	{
		/// <summary>
		/// Ring storage followed by the mirror of its first readableLimit bytes.
		/// </summary>
		internal byte* data;
		/// <summary>
		/// Circular array of maxRecords entries; firstRecord and recordCount mark the live ones.
		/// </summary>
		internal TimestampRecord* records;
		internal uint bufferBytes;
		/// <summary>
		/// The most bytes one read returns, and the unread amount at which the writer is refused;
		/// never above bufferBytes.
		/// </summary>
		internal uint readableLimit;
		internal uint bytesPerSecond;
		/// <summary>
		/// Offset of the next unread byte, kept below bufferBytes by the modulo in free and clear.
		/// </summary>
		internal uint readPosition;
		internal uint readableBytes;
		/// <summary>
		/// Spin-lock flag taken by Enter and cleared by Leave.
		/// </summary>
		internal int guard;
		internal int readerLocked;
		internal int writerLocked;
		/// <summary>
		/// Lifetime byte counts; a record's start minus totalRead shows how far reading is into
		/// that record's block.
		/// </summary>
		internal ulong totalWritten;
		internal ulong totalRead;
		internal int firstRecord;
		internal int recordCount;
	}

	/// <summary>書き込まれたブロックの先頭位置 (通算バイト数) とそのタイムスタンプです。</summary>
	internal struct TimestampRecord
	{
		/// <summary>
		/// totalWritten at the moment the block was written.
		/// </summary>
		internal ulong start;
		/// <summary>
		/// Time of the block's first byte, as passed to write.
		/// </summary>
		internal long ticks;
	}

	internal unsafe static partial class APIWrapper
	{
		/// <summary>記録できるタイムスタンプの数。</summary>
		const int maxRecords = 256;

		public static void* operator_new(uint size)
		{
			// AllocHGlobal does not zero the memory, so its contents are undefined until written.
			return Marshal.AllocHGlobal((int)size).ToPointer();
		}

		public static void operator_delete(void* p)
		{
			// A null pointer is ignored.
			if (p != null) Marshal.FreeHGlobal(new IntPtr(p));
		}

		public static CSampleBuffer* CSampleBuffer_ctor(CSampleBuffer* p, uint bufferBytes, uint readableLimit, uint bytesPerSecond)
		{
			*p = new CSampleBuffer();
			p->bufferBytes = bufferBytes;
			// The mirror can never be longer than the ring: bufferBytes 4096 with readableLimit
			// 8192 gives a limit of 4096.
			p->readableLimit = Math.Min(readableLimit, bufferBytes);
			p->bytesPerSecond = bytesPerSecond;
			// Ring and mirror come from one block, for example 65536 + 16384 = 81920 bytes.
			p->data = (byte*)MemoryManager.Commit((int)(bufferBytes + p->readableLimit));
			// The record slots are not initialized; only slots counted by recordCount are ever
			// read.
			p->records = (TimestampRecord*)Marshal.AllocHGlobal(sizeof(TimestampRecord) * maxRecords);
			return p;
		}

		public static void CSampleBuffer_dtor(CSampleBuffer* p)
		{
			// Both pointers are nulled after freeing, so a second call frees nothing.
			if (p->data != null) MemoryManager.Release(new IntPtr(p->data));
			if (p->records != null) Marshal.FreeHGlobal(new IntPtr(p->records));
			p->data = null;
			p->records = null;
		}

		/// <summary>requiredBytes バイト以上読めるときだけ、読み込みロックを取得します。</summary>
		public static bool CSampleBuffer_tryAcquireReaderLock(CSampleBuffer* p, uint requiredBytes)
		{
			// Fails without touching the flag while fewer than requiredBytes are unread; otherwise
			// the compare-and-swap grants the flag to one caller only.
			if (Volatile.Read(ref p->readableBytes) < requiredBytes) return false;
			return Interlocked.CompareExchange(ref p->readerLocked, 1, 0) == 0;
		}

		public static void CSampleBuffer_releaseReaderLock(CSampleBuffer* p)
		{
			Volatile.Write(ref p->readerLocked, 0);
		}

		/// <summary>
		/// 書き込みロックを取得します。未読のバイトが readableLimit 以上ある間は拒否し、先読みを数バッファに
		/// とどめます (バッファは最大入力の 2 倍以上、readableLimit の 4 倍以上なので、上書きは起きません)。
		/// </summary>
		public static bool CSampleBuffer_tryAcquireWriterLock(CSampleBuffer* p)
		{
			// The writer is refused while readableLimit or more bytes wait unread, which limits
			// how far the producer can run ahead of the consumer.
			if (Volatile.Read(ref p->readableBytes) >= p->readableLimit) return false;
			return Interlocked.CompareExchange(ref p->writerLocked, 1, 0) == 0;
		}

		public static void CSampleBuffer_releaseWriterLock(CSampleBuffer* p)
		{
			Volatile.Write(ref p->writerLocked, 0);
		}

		/// <summary>bytes バイトを追記し、先頭のバイトのタイムスタンプ (ticks) を記録します。未読の部分は上書きしません。</summary>
		public static void CSampleBuffer_write(CSampleBuffer* p, byte* src, uint bytes, long ticks)
		{
			uint writePosition;
			Enter(p);
			// The write is clamped to free space and any excess is dropped: with a ring of 1000,
			// 900 unread and 300 requested, only 100 bytes are written.
			bytes = Math.Min(bytes, p->bufferBytes - p->readableBytes);
			// The write starts just past the unread data: readPosition 800 with 300 unread gives
			// (800 + 300) % 1000 = 100.
			writePosition = (p->readPosition + p->readableBytes) % p->bufferBytes;
			Leave(p);
			// The copy runs without the guard; readableBytes is raised only afterwards, so read
			// never reports bytes still being copied.
			if (bytes == 0) return;

			// The copy is split at the end of the ring: in a ring of 1000, 300 bytes at 900 put
			// 100 at the end and 200 at the start.
			uint first = Math.Min(bytes, p->bufferBytes - writePosition);
			Copy(p, writePosition, src, first);
			Copy(p, 0, src + first, bytes - first);

			Enter(p);
			// When all 256 records are in use, this block gets no record and its bytes are timed
			// from an earlier one.
			if (p->recordCount < maxRecords)
			{
				// Appends after the last live record, wrapping at maxRecords.
				TimestampRecord* r = p->records + (p->firstRecord + p->recordCount) % maxRecords;
				r->start = p->totalWritten;
				r->ticks = ticks;
				p->recordCount++;
			}
			// The counters change only after the data is in place.
			p->totalWritten += bytes;
			p->readableBytes += bytes;
			Leave(p);
		}

		/// <summary>
		/// 読み込み位置から連続して読めるバイト数 (readableLimit まで) と、その位置のタイムスタンプを返します。
		/// タイムスタンプは書き込まれたブロックの先頭から bytesPerSecond で進めます。bytesPerSecond が既定値 (-1)
		/// のときはブロックの途中に値はなく、-1 を返します。
		/// </summary>
		public static uint CSampleBuffer_read(CSampleBuffer* p, byte** data, long* ticks)
		{
			Enter(p);
			// Capped at readableLimit, which the mirror keeps contiguous from any readPosition.
			uint bytes = Math.Min(p->readableBytes, p->readableLimit);
			*data = p->data + p->readPosition;
			*ticks = -1;
			// The oldest live record never starts after totalRead: records start at totalWritten,
			// and free drops a record only once the next one has been reached.
			if (p->recordCount > 0)
			{
				TimestampRecord* r = p->records + p->firstRecord;
				ulong offset = p->totalRead - r->start;
				// At a block's first byte the stored time is exact; further in, it is extrapolated
				// unless the stored time is negative or bytesPerSecond is 0 or uint.MaxValue.
				// Example: a block starting at 1000 with ticks 20000000, 176400 bytes per second
				// and totalRead 45100 gives offset 44100 and 20000000 + 44100 × 10000000 / 176400
				// = 22500000.
				if (offset == 0)
					*ticks = r->ticks;
				else if (p->bytesPerSecond != uint.MaxValue && r->ticks >= 0 && p->bytesPerSecond > 0)
					*ticks = r->ticks + (long)(offset * (ulong)TimeSpan.TicksPerSecond / p->bytesPerSecond);
			}
			Leave(p);
			return bytes;
		}

		public static void CSampleBuffer_free(CSampleBuffer* p, uint bytes)
		{
			Enter(p);
			// Never frees more than is unread, so readableBytes cannot underflow.
			bytes = Math.Min(bytes, p->readableBytes);
			p->readPosition = (p->readPosition + bytes) % p->bufferBytes;
			p->readableBytes -= bytes;
			p->totalRead += bytes;
			// 読み込み位置を過ぎたブロックの記録を捨てます。
			while (p->recordCount > 1 && p->records[(p->firstRecord + 1) % maxRecords].start <= p->totalRead)
			{
				// At least one record always remains, so bytes after the last block start can
				// still be timed.
				p->firstRecord = (p->firstRecord + 1) % maxRecords;
				p->recordCount--;
			}
			Leave(p);
		}

		public static void CSampleBuffer_clear(CSampleBuffer* p)
		{
			Enter(p);
			// Jumps the read position to the write position; totalRead then equals totalWritten,
			// so the next write's record starts exactly where reading resumes.
			p->readPosition = (p->readPosition + p->readableBytes) % p->bufferBytes;
			p->totalRead += p->readableBytes;
			p->readableBytes = 0;
			// All timestamps are dropped; firstRecord can stay because only the count decides
			// which slots are live.
			p->recordCount = 0;
			Leave(p);
		}

		public static uint CSampleBuffer_getReadableBytes(CSampleBuffer* p)
		{
			return Volatile.Read(ref p->readableBytes);
		}

		/// <summary>リングの position に書き、先頭 readableLimit バイトの範囲なら末尾の写しにも書きます。</summary>
		static void Copy(CSampleBuffer* p, uint position, byte* src, uint bytes)
		{
			if (bytes == 0) return;
			Buffer.MemoryCopy(src, p->data + position, bytes, bytes);
			// Only positions below readableLimit are mirrored: with a limit of 100, 50 bytes
			// written at 80 mirror their first 20 to bufferBytes + 80.
			if (position < p->readableLimit)
			{
				uint mirrored = Math.Min(bytes, p->readableLimit - position);
				Buffer.MemoryCopy(src, p->data + p->bufferBytes + position, mirrored, mirrored);
			}
		}

		/// <summary>
		/// Spins with Thread.Yield until it changes the guard from 0 to 1; every guarded section is
		/// a short field update.
		/// </summary>
		static void Enter(CSampleBuffer* p)
		{
			while (Interlocked.CompareExchange(ref p->guard, 1, 0) != 0) Thread.Yield();
		}

		static void Leave(CSampleBuffer* p)
		{
			// The volatile write releases the flag and makes the field changes visible to the next
			// holder.
			Volatile.Write(ref p->guard, 0);
		}
	}
}
