using System;
using System.Threading;
using System.Runtime.InteropServices;

namespace Galdatro
{
	/// <summary>
	/// オブジェクトにより管理された排他制御を自動化する脱着可能なコンテナを提供します。
	/// </summary>
	internal sealed class AutoLock : IDisposable
	{
		/// <summary>
		/// ロック対象のオブジェクトを保持します。
		/// </summary>
		private object lockTarget;
		
		/// <summary>
		/// 新しいインスタンスを作成し、与えられたオブジェクトに対して排他制御を開始します。
		/// </summary>
		/// <param name="lockTarget">排他制御を行うオブジェクト。</param>
		public AutoLock(object lockTarget)
		{
			// The lock is entered before the field is stored, so if Enter throws, no object exists
			// that could later call Exit.
			Monitor.Enter(lockTarget);
			this.lockTarget = lockTarget;
		}

		/// <summary>
		/// このインスタンスによって使用されているすべてのアンマネージ リソースを、解放します。
		/// </summary>
		/// <param name="disposing">マネージリソースの解放も行うかどうか</param>
		private void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			// Only Dispose(true) is ever called, so the lock is released only through Dispose; the
			// instance must be disposed on the same thread that created it.
			if (disposing)
			{
				// 排他制御を解除
				Monitor.Exit(lockTarget);
			}
			else
			{
				GC.SuppressFinalize(this);
			}
		}

		/// <summary>
		/// <see cref="AutoLock" /> によって使用されているアンマネージ リソースを解放し、アンマネージ リソースの解放に関連付けられている、一般的でないアプリケーションで定義された操作を実行します。
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
	}	// internal sealed class AutoLock : IDisposable
}	// namespace Galdatro
