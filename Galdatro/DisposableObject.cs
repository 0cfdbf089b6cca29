using System;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace Galdatro
{
	/// <summary>
	/// アンマネージ リソースを解放するメソッドを提供します。
	/// </summary>
	public abstract class DisposableObject : IDisposable
	{
		/// <summary>
		/// オブジェクトが解放されたかどうかを格納します。
		/// </summary>
		private bool disposed;
		
		/// <summary>
		/// アンマネージ リソースの破棄の操作を定義します。
		/// </summary>
		/// <param name="disposing">マネージ リソースも破棄する場合は真。それ以外の場合は偽。</param>
		protected abstract void DisposeImpl([MarshalAs(UnmanagedType.U1)] bool disposing);

		/// <summary>
		/// ファイナライザ。
		/// </summary>
		~DisposableObject()
		{
			// disposing:false → アンマネージリソースの解放のみ
			if (!this.disposed)
			{
				// The finalizer calls DisposeImpl(false), so an override must not touch other
				// managed objects on that path.
				this.DisposeImpl(false);
				this.disposed = true;
			}
		}

		/// <summary>
		/// 新しいインスタンスを初期化します。
		/// 継承クラスからのみ呼び出すことができます。
		/// </summary>
		protected DisposableObject() { this.disposed = false; }

		/// <summary>
		/// アンマネージ リソースのみを解放します。
		/// </summary>
		[DebuggerStepThrough()]
		private void DisposeUnmanaged()
		{
			if (!this.disposed)
			{
				this.DisposeImpl(false);
				this.disposed = true;
			}
		}

		/// <summary>
		/// 使用しているオブジェクトで解放されたかどうかを示す値を取得します。
		/// </summary>
		public bool IsDisposed { [DebuggerStepThrough()] [return: MarshalAs(UnmanagedType.U1)] get { return disposed; } }

		/// <summary>
		/// オブジェクトが解放されている場合に <see cref="ObjectDisposedException" /> をスローします。
		/// </summary>
		[DebuggerStepThrough()]
		protected void ThrowIfDisposed()
		{
			// The null object name gives an ObjectDisposedException without a type name in its
			// message.
			if (disposed) throw new ObjectDisposedException(null);
		}

		/// <summary>
		/// アンマネージ リソースの破棄の操作を定義します。
		/// </summary>
		/// <param name="disposing">マネージ リソースも破棄する場合は真。それ以外の場合は偽。</param>
		protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				// disposing:true
				if (!this.disposed)
				{
					this.DisposeImpl(true);
					GC.SuppressFinalize(this);
					this.disposed = true;
				}
			}
			else
			{
				// disposing:false
				this.DisposeUnmanaged();
			}
		}
		
		/// <summary>
		/// <see cref="DisposableObject" /> によって使用されているアンマネージ リソースを解放し、アンマネージ リソースの解放に関連付けられている、一般的でないアプリケーションで定義された操作を実行します。
		/// </summary>
		public void Dispose()
		{
			// disposing:true → アンマネージリソースの解放 ＋ マネージリソースの解放
			// 重複実行回避
			if (!this.disposed)
			{
				// The disposed flag is set only after DisposeImpl returns; if DisposeImpl throws,
				// a later Dispose or the finalizer will try again.
				this.DisposeImpl(true);
				GC.SuppressFinalize(this);
				this.disposed = true;
			}
		}
	}	// public abstract class DisposableObject : IDisposable
}	// namespace Galdatro
