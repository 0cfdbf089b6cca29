/*
 * Wraps one effector stage: each stage reads fixed-size blocks from an input SampleBuffer, runs
 * the effector into a private committed block, and writes the result with its timestamp into its
 * own output SampleBuffer. A stage built with the two-argument constructor also owns a 64KB work
 * area through which Process(WriterInfo[]) hands chunks of output to writers, holding each chunk
 * until every writer has taken it. HasMoreSamples, Process() and Clear hold the effector's
 * monitor, and DisposeImpl releases the output buffer and both committed blocks but never the
 * input buffer.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Galdatro
{
	/// <summary>
	/// エフェクタとそのエフェクタに関連付けられたデータを保持します。
	/// </summary>
	internal sealed class EffectorInfo : DisposableObject
	{
		/// <summary>
		/// エフェクタのインスタンスを保持します。
		/// </summary>
		private IEffector effector;

		/// <summary>
		/// 出力先のバッファのアドレスを保持します。
		/// 既存のバッファのアドレスではなく、直接アタッチしたバッファのアドレスが入ります。
		/// </summary>
		private IntPtr effectOut;

		/// <summary>
		/// 入力バッファのインスタンスを保持します。
		/// </summary>
		private SampleBuffer inputBuffer;

		/// <summary>
		/// 出力バッファのインスタンスを保持します。
		/// </summary>
		private SampleBuffer outputBuffer;

		/// <summary>
		/// 読み込み可能な残りのバイト数を保持します。
		/// </summary>
		private int myReadableBytes;

		/// <summary>
		/// タイムスタンプを保持します。
		/// </summary>
		private TimeSpan myTicks;

		/// <summary>
		/// 作業用の入力領域のアドレスを保持します。
		/// </summary>
		private IntPtr mySrc;

		/// <summary>
		/// 作業領域にあって、まだすべてのライタに渡していないチャンクのバイト数を保持します。
		/// </summary>
		private int chunkBytes;

		/// <summary>
		/// 入出力を行うメインのエフェクタであることを表します。
		/// </summary>
		/// <param name="effectorThis">エフェクタのインスタンス。</param>
		/// <param name="inputBuffer">入力バッファのインスタンス。</param>
		public EffectorInfo(IEffector effectorThis, SampleBuffer inputBuffer)
		{
			// Stays false until every field is set, so a throw in any step below makes the finally
			// dispose the partial object and free whatever was already committed.
			bool succeeded = false;
			try
			{
				ExceptionManager.ValidateNull(effectorThis, "effectorThis");
				ExceptionManager.ValidateNull(inputBuffer, "inputBuffer");

				this.myReadableBytes = 0;
				this.myTicks = TimeSpan.Zero;

				// The 64KB work area that Process(WriterInfo[]) copies chunks into; a non-zero
				// mySrc also marks this stage as the one that feeds writers.
				this.mySrc = MemoryManager.Commit(0x10000);
				this.effector = effectorThis;
				this.effectOut = MemoryManager.Commit(effectorThis.MaxOutputBytes);
				// The second argument, 0x10000, matches the size of the work area.
				this.outputBuffer = SampleBuffer.Create(effectorThis.MaxOutputBytes, 0x10000);
				// The input buffer is only referenced here; DisposeImpl never disposes it.
				this.inputBuffer = inputBuffer;
				succeeded = true;
			}
			finally
			{
				if (!succeeded) base.Dispose(true);
			}
		}

		/// <summary>
		/// エフェクタ間の連携を行うセカンダリエフェクタであることを表します。
		/// </summary>
		/// <param name="effectorThis">エフェクタのインスタンス</param>
		/// <param name="effectorNext">次段エフェクタのインスタンス。</param>
		/// <param name="inputBuffer">入力バッファのインスタンス。</param>
		public EffectorInfo(IEffector effectorThis, IEffector effectorNext, SampleBuffer inputBuffer)
		{
			bool succeeded = false;
			try
			{
				ExceptionManager.ValidateNull(effectorThis, "effectorThis");
				ExceptionManager.ValidateNull(effectorNext, "effectorNext");
				ExceptionManager.ValidateNull(inputBuffer, "inputBuffer");

				this.myReadableBytes = 0;
				this.myTicks = TimeSpan.Zero;
				// A zero mySrc makes Process() skip the readable-bytes update and makes
				// DisposeImpl skip freeing a work area.
				this.mySrc = IntPtr.Zero;
				this.effector = effectorThis;
				this.effectOut = MemoryManager.Commit(effectorThis.MaxOutputBytes);
				// Sized for this effector's largest output and the next effector's largest input.
				this.outputBuffer = SampleBuffer.Create(effectorThis.MaxOutputBytes, effectorNext.MaxInputBytes);
				this.inputBuffer = inputBuffer;
				succeeded = true;
			}
			finally
			{
				if (!succeeded) base.Dispose(true);
			}
		}

		/// <summary>
		/// エフェクタを取得します。
		/// </summary>
		public IEffector Effector { get { ThrowIfDisposed(); return effector; } }

		/// <summary>
		/// 出力先のアドレスが返ります。
		/// </summary>
		public IntPtr EffectOut { get { ThrowIfDisposed(); return effectOut; } }

		/// <summary>
		/// 入力バッファを取得します。
		/// </summary>
		public SampleBuffer InputBuffer { get { ThrowIfDisposed(); return inputBuffer; } }

		/// <summary>
		/// 出力バッファを取得します。
		/// </summary>
		public SampleBuffer OutputBuffer { get { ThrowIfDisposed(); return outputBuffer; } }

		/// <summary>
		/// 入力バッファにエフェクタが機能するだけの残りサンプルがあるかどうかを返します。
		/// </summary>
		/// <returns>入力バッファにエフェクタが機能するだけの残りサンプルがあれば真、それ以外の場合は偽。</returns>
		[return: MarshalAs(UnmanagedType.U1)]
		public bool HasMoreSamples()
		{
			using (new AutoLock(this.effector))
			{
				// Reports no more samples only when the input cannot fill one effector block and
				// nothing is pending in this stage; for example, InputBytes 4096 with 1000 bytes
				// readable and myReadableBytes 0 gives false.
				if (this.inputBuffer.GetReadableBytes() < this.effector.InputBytes
				 && this.myReadableBytes <= 0) return false;
				
				return true;
			}
		}

		/// <summary>
		/// 入力バッファに InputBytes 以上あれば、エフェクタで処理して出力バッファにタイムスタンプ付きで書き込みます。
		/// </summary>
		/// <returns>処理を行った場合は真、それ以外の場合は偽。</returns>
		[return: MarshalAs(UnmanagedType.U1)]
		public unsafe bool Process()
		{
			ThrowIfDisposed();
			using (new AutoLock(this.effector))
			{
				int inputBytes = this.effector.InputBytes;
				// Neither lock waits; a false return leaves the caller to try again later.
				if (!this.outputBuffer.TryAcquireWriterLock()) return false;
				try
				{
					// Needs at least one full effector block; returning here still runs the outer
					// finally and releases the writer lock.
					if (!this.inputBuffer.TryAcquireReaderLock(inputBytes)) return false;
					try
					{
						byte* src;
						long ticks;
						APIWrapper.CSampleBuffer_read(this.inputBuffer.GetNativeObject(), &src, &ticks);
						this.effector.Process(new IntPtr(src), this.effectOut);
						// The output block carries the timestamp read with the input block.
						this.outputBuffer.Write(this.effectOut, this.effector.OutputBytes, new TimeSpan(ticks));
						// The block is freed only after the output is written, so if the effector
						// throws, the input is not consumed.
						this.inputBuffer.Free(inputBytes);
					}
					finally
					{
						this.inputBuffer.ReleaseReaderLock();
					}
				}
				finally
				{
					this.outputBuffer.ReleaseWriterLock();
				}
				// 最終段では、ライタに渡していない出力も残りとして数えます。
				if (this.mySrc != IntPtr.Zero)
					this.myReadableBytes = this.chunkBytes + this.outputBuffer.GetReadableBytes();
				return true;
			}
		}

		/// <summary>
		/// 最終段のエフェクタの出力を、64KB の作業領域を通してチャンク単位でライタに渡します。
		/// </summary>
		/// <param name="writers">現在のチャンクを渡すライタ。</param>
		/// <returns>現在のチャンクをまだ受け取っていないライタ。</returns>
		public unsafe WriterInfo[] Process(WriterInfo[] writers)
		{
			ThrowIfDisposed();
			ExceptionManager.ValidateNull(writers, "writers");

			// A non-zero chunkBytes means some writer has not yet taken the previous chunk, so no
			// new data is read until all have.
			if (this.chunkBytes == 0)
			{
				// 新しいチャンクを出力バッファから作業領域に写します。
				if (!this.outputBuffer.TryAcquireReaderLock(1)) return writers;
				try
				{
					byte* src;
					long ticks;
					// Clamps to the work area: if the read reports 100000 bytes, 65536 are copied
					// and freed, and the remainder is left for later calls.
					int bytes = (int)Math.Min(APIWrapper.CSampleBuffer_read(this.outputBuffer.GetNativeObject(), &src, &ticks), 0x10000);
					Buffer.MemoryCopy(src, this.mySrc.ToPointer(), 0x10000, bytes);
					this.outputBuffer.Free(bytes);
					this.chunkBytes = bytes;
					this.myTicks = new TimeSpan(ticks);
				}
				finally
				{
					this.outputBuffer.ReleaseReaderLock();
				}
			}

			List<WriterInfo> rest = new List<WriterInfo>();
			foreach (WriterInfo info in writers)
			{
				// A writer that returns false is collected and returned, so it can be offered the
				// same chunk again.
				if (!info.Writer.Receive(this.mySrc, this.chunkBytes, this.myTicks))
					rest.Add(info);
			}
			// The chunk is dropped only once every writer has accepted it; with an empty writers
			// array this happens at once.
			if (rest.Count == 0)
				this.chunkBytes = 0;
			// Counts the held chunk plus the unread output, which HasMoreSamples uses to decide
			// whether this stage still has work.
			this.myReadableBytes = this.chunkBytes + this.outputBuffer.GetReadableBytes();
			return rest.ToArray();
		}

		/// <summary>
		/// 段が保持しているサンプル (出力バッファ、作業中のチャンク、エフェクタの持ち越し) を破棄します。
		/// </summary>
		public void Clear()
		{
			ThrowIfDisposed();
			using (new AutoLock(this.effector))
			{
				// Only this stage's output, pending chunk and the effector's carried state are
				// discarded; the input buffer is left untouched.
				this.outputBuffer.Clear();
				this.chunkBytes = 0;
				this.myReadableBytes = 0;
				this.effector.ClearBuffer();
			}
		}

		protected sealed override unsafe void DisposeImpl([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			// The managed output buffer is disposed only on explicit disposal; from the finalizer
			// it is left to its own finalizer.
			if (disposing)
			{
				SampleBuffer buffer = this.outputBuffer;
				if (buffer != null)
				{
					buffer.Dispose();
					this.outputBuffer = null;
				}
			}

			// Both committed blocks are freed on either path, and zeroing each pointer keeps a
			// second call from freeing it again; a failed VirtualFree throws only when a last
			// error is recorded.
			if (this.mySrc != IntPtr.Zero)
			{
				int result = APIWrapper.VirtualFree(this.mySrc, 0, MemoryManager.MEM_RELEASE);
				if (result == 0) ExceptionManager.ThrowExceptionForWin32("::VirtualFree");
				this.mySrc = IntPtr.Zero;
			}

			if (this.effectOut != IntPtr.Zero)
			{
				int result = APIWrapper.VirtualFree(this.effectOut, 0, MemoryManager.MEM_RELEASE);
				if (result == 0) ExceptionManager.ThrowExceptionForWin32("::VirtualFree");
				this.effectOut = IntPtr.Zero;
			}
		}
	}	// internal sealed class EffectorInfo : DisposableObject
}	// namespace Galdatro
