using System.Threading;
using System.Runtime.InteropServices;

namespace Galdatro
{
	/// <summary>
	/// <see cref="Galdatro.IWriter" /> インスタンスとスレッド処理のためのイベントを保持します。
	/// </summary>
	internal sealed class WriterInfo : DisposableObject
	{
		/// <summary>
		/// ライタのインスタンスを保持します。
		/// </summary>
		private IWriter writer;

		/// <summary>
		/// 書き込み終了を通知するイベントオブジェクトを保持します。
		/// </summary>
		private ManualResetEvent endOfWriting;

		/// <summary>
		/// 新しいインスタンスを作成します。
		/// </summary>
		/// <param name="writer">ライター インスタンス。</param>
		public WriterInfo(IWriter writer)
		{
			bool succeeded = false;
			try
			{
				// Checked inside the try so that a null writer still runs the base cleanup before
				// the exception leaves.
				ExceptionManager.ValidateNull(writer, "writer");
				this.writer = writer;
				this.endOfWriting = new ManualResetEvent(false);
				succeeded = true;
			}
			finally
			{
				if (!succeeded) base.Dispose(true);
			}
		}

		/// <summary>
		/// ライターのインスタンスを取得します。
		/// </summary>
		public IWriter Writer { get { ThrowIfDisposed(); return writer; } }

		/// <summary>
		/// 処理の終了を通知するイベントオブジェクトを取得します。
		/// </summary>
		public ManualResetEvent EndOfWriting { get { ThrowIfDisposed(); return endOfWriting; } }

		protected sealed override void DisposeImpl([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			// The event is closed only on an explicit Dispose; on the finalizer path the
			// ManualResetEvent cleans up its own handle.
			if (disposing)
			{
				ManualResetEvent endOfWriting = this.endOfWriting;
				if (endOfWriting != null)
				{
					endOfWriting.Close();
					this.endOfWriting = null;
				}
			}
		}
	}	// internal sealed class WriterInfo : DisposableObject
}	// namespace Galdatro
