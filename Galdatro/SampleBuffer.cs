using System;
using System.Runtime.InteropServices;

namespace Galdatro
{
	/// <summary>
	/// サンプルの入出力のために利用できるリングバッファを提供します。
	/// バッファのサイズは自動的に計算されます。
	/// </summary>
	public sealed class SampleBuffer : DisposableObject
	{
		/// <summary>
		/// ネイティブオブジェクトへのポインタを保持します。
		/// </summary>
		private unsafe CSampleBuffer* sampleBuffer;

		/// <summary>
		/// 新しいインスタンスを作成します。
		/// </summary>
		/// <param name="bufferBytes">初期のバッファサイズ</param>
		/// <param name="readableLimit">バッファに一度に読めるバイト数の上限</param>
		/// <param name="bytesPerSecond">一秒間に読み込むバイト数</param>
		public unsafe SampleBuffer(int bufferBytes, int readableLimit, int bytesPerSecond)
		{
			// succeeded tracks whether the whole constructor succeeded; if it is still false in
			// finally, the base cleanup runs and the exception keeps propagating.
			bool succeeded = false;
			try
			{
				// Raw native storage of 0x4C bytes for the native object, which must match the
				// size of the native type built on it by CSampleBuffer_ctor.
				CSampleBuffer* storage = (CSampleBuffer*)APIWrapper.operator_new(0x4C);
				bool constructed = false;
				try
				{
					// When the allocation returns null, sampleBuffer stays null, so later calls
					// pass a null native pointer and DisposeImpl skips freeing.
					if (storage != null)
					{
						this.sampleBuffer = APIWrapper.CSampleBuffer_ctor(
							storage,
							(uint)bufferBytes, (uint)readableLimit, (uint)bytesPerSecond);
						constructed = true;
					}
					else
					{
						this.sampleBuffer = null;
						constructed = true;
					}
				}
				finally
				{
					// If the native constructor throws, the raw storage is freed here, so it never
					// leaks and is never handed to DisposeImpl.
					if (!constructed) APIWrapper.operator_delete(storage);
				}
				succeeded = true;
			}
			finally
			{
				if (!succeeded) base.Dispose(true);
			}
		}

		/// <summary>
		/// バッファサイズを自動的に計算して、新しいインスタンスを作成して返します。
		/// </summary>
		/// <param name="maxInputBytes">入力の最大バイト数</param>
		/// <param name="maxOutputBytes">出力の最大バイト数</param>
		/// <param name="bytesPerSecond">一秒間に読み込むバイト数</param>
		/// <returns>作成したインスタンス</returns>
		public static SampleBuffer Create(int maxInputBytes, int maxOutputBytes, int bytesPerSecond)
		{
			// 最大入力サイズの二倍と最大出力サイズの四倍とで大きい方を 64KB 単位に切り上げ
			int bufferBytes = ((Math.Max(maxOutputBytes << 2, maxInputBytes << 1) + 65535) & -65536);
			return new SampleBuffer(bufferBytes, maxOutputBytes, bytesPerSecond);
		}

		/// <summary>
		/// デフォルト値が提供される 1 秒にバイトを読み込む数で、他に値が指定された バッファサイズを自動的に計算して、新しいインスタンスを作成して返します。
		/// </summary>
		/// <param name="maxInputBytes">入力の最大バイト数</param>
		/// <param name="maxOutputBytes">出力サイズの最大値</param>
		/// <returns>作成したインスタンス</returns>
		public static SampleBuffer Create(int maxInputBytes, int maxOutputBytes)
		{
			// 最大入力サイズの二倍と最大出力サイズの四倍とで大きい方を 64KB 単位に切り上げ
			int bufferBytes = ((Math.Max(maxOutputBytes << 2, maxInputBytes << 1) + 65535) & -65536);
			// -1 becomes 0xFFFFFFFF after the uint cast in the constructor, which the native side
			// takes as the default rate.
			return new SampleBuffer(bufferBytes, maxOutputBytes, -1);	// -1はデフォルト値を与える
		}

		/// <summary>
		/// バッファの読み込みロックを取得します。
		/// ウェイト処理を行いません。取得できなかった場合はすぐに処理を戻します。
		/// </summary>
		/// <param name="requiredBytes">必要バイト数</param>
		/// <returns>読み込みロックが取得できれば真。そうでなければ偽。</returns>
		[return: MarshalAs(UnmanagedType.U1)]
		public unsafe bool TryAcquireReaderLock(int requiredBytes)
		{
			ThrowIfDisposed();
			return APIWrapper.CSampleBuffer_tryAcquireReaderLock(this.sampleBuffer, (uint)requiredBytes);
		}

		/// <summary>
		/// 読み込みロックを開放します。
		/// </summary>
		public unsafe void ReleaseReaderLock()
		{
			ThrowIfDisposed();
			APIWrapper.CSampleBuffer_releaseReaderLock(this.sampleBuffer);
		}

		/// <summary>
		/// バッファの書き込みロックを取得します。
		/// ウェイト処理を行いません。取得できなかった場合はすぐに処理を戻します。
		/// </summary>
		/// <returns>書き込みロックが取得できれば真。それ以外は偽。</returns>
		[return: MarshalAs(UnmanagedType.U1)]
		public unsafe bool TryAcquireWriterLock()
		{
			ThrowIfDisposed();
			return APIWrapper.CSampleBuffer_tryAcquireWriterLock(this.sampleBuffer);
		}

		/// <summary>
		/// 書き込みロックを開放します。
		/// </summary>
		public unsafe void ReleaseWriterLock()
		{
			ThrowIfDisposed();
			APIWrapper.CSampleBuffer_releaseWriterLock(this.sampleBuffer);
		}

		/// <summary>
		/// バッファの内容を解放します。
		/// </summary>
		/// <param name="bytes">解放するバイト数</param>
		public unsafe void Free(int bytes)
		{
			ThrowIfDisposed();
			APIWrapper.CSampleBuffer_free(this.sampleBuffer, (uint)bytes);
		}

		/// <summary>
		/// バッファに content を書き込みを行います。
		/// </summary>
		/// <param name="src">コンテンツへのポインタ</param>
		/// <param name="bytes">読み込む<c>contents</c>のバイト数</param>
		/// <param name="ticks">コンテンツのタイムスタンプ</param>
		public unsafe void Write(IntPtr src, int bytes, TimeSpan ticks)
		{
			ThrowIfDisposed();
			// ticks is passed as 100-nanosecond TimeSpan ticks; bytes must not exceed what src
			// points to.
			APIWrapper.CSampleBuffer_write(this.sampleBuffer, (byte*)src.ToPointer(), (uint)bytes, ticks.Ticks);
		}

		/// <summary>
		/// バッファの内容をクリアします。
		/// </summary>
		public unsafe void Clear()
		{
			ThrowIfDisposed();
			APIWrapper.CSampleBuffer_clear(this.sampleBuffer);
		}

		/// <summary>
		/// バッファから読み込むことができる残りのバイト数を返します。
		/// </summary>
		/// <returns>読み込むことができる残りのバイト数</returns>
		public unsafe int GetReadableBytes()
		{
			ThrowIfDisposed();
			// The native unsigned count is cast to int, so values above int.MaxValue turn
			// negative.
			return (int)APIWrapper.CSampleBuffer_getReadableBytes(this.sampleBuffer);
		}

		internal unsafe CSampleBuffer* GetNativeObject()
		{
			ThrowIfDisposed();
			return this.sampleBuffer;
		}

		protected sealed override unsafe void DisposeImpl([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			CSampleBuffer* pNative = this.sampleBuffer;
			if (pNative != null)
			{
				// Runs the native destructor and then frees the storage separately, matching the
				// separate operator_new plus constructor used at creation.
				APIWrapper.CSampleBuffer_dtor(pNative);
				APIWrapper.operator_delete(pNative);
				// Cleared so a repeated DisposeImpl cannot free the same storage twice.
				this.sampleBuffer = null;
			}
		}
	}	// public sealed class SampleBuffer : DisposableObject
}	// namespace Galdatro
