using System;
using System.Runtime.InteropServices;

namespace Galdatro
{
	/// <summary>
	/// COM インターフェイスの操作をサポートするユーティリティ メソッドを提供します。
	/// </summary>
	internal unsafe static class ComUtil
	{
		/// <summary>
		/// 指定したインターフェイスのポインターを取得します。
		/// </summary>
		/// <param name="pUnk">取得元インターフェイスへのポインター</param>
		/// <param name="riid">取得するインターフェイスの GUID。</param>
		/// <param name="ppv">取得するインターフェイスへのポインターへのポインター</param>
		/// <param name="castFrom">取得元のクラス名</param>
		/// <param name="castTo">取得するインターフェイスの名前</param>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="pUnk" /> または <paramref name="ppv" /> が Null です。<br />
		/// <paramref name="castFrom" /> または <paramref name="castTo" /> が Null です。
		/// </exception>
		/// <exception cref="COMException">取得処理に失敗しました。</exception>
		public static void QueryInterface(IUnknown* pUnk, _GUID* riid, void** ppv, string castFrom, string castTo)
		{
			// Both pointers and both names are checked before anything is read, so a null argument
			// fails with ArgumentNullException instead of a bad dereference or a null in the error
			// text.
			ExceptionManager.ValidateNull((IntPtr)pUnk, "pUnk");
			ExceptionManager.ValidateNull((IntPtr)ppv, "ppv");
			ExceptionManager.ValidateNull(castFrom, "castFrom");
			ExceptionManager.ValidateNull(castTo, "castTo");

			Guid guidCast;
			IntPtr ptr = IntPtr.Zero;
			// Rebuilds the GUID from its raw 16 bytes in memory order: a 32-bit field at offset 0,
			// two 16-bit fields at 4 and 6, then eight single bytes from offset 8.
			guidCast = new Guid(
				*(uint*)((byte*)riid),
				*(ushort*)((byte*)riid + 4), *(ushort*)((byte*)riid + 6),
				*((byte*)riid + 8), *((byte*)riid + 9), *((byte*)riid + 10),
				*((byte*)riid + 11), *((byte*)riid + 12), *((byte*)riid + 13),
				*((byte*)riid + 14), *((byte*)riid + 15));
			// A failing HRESULT surfaces as a COMException whose message names the cast, for
			// example "Foo::QueryInterface(IBar)", and *ppv is then left untouched.
			ExceptionManager.ThrowExceptionForMethod(
				String.Format("{0}::QueryInterface({1})", castFrom, castTo),
				Marshal.QueryInterface((IntPtr)pUnk, ref guidCast, out ptr));

			*ppv = ptr.ToPointer();
		}

		/// <summary>
		/// 開いているインターフェイスの参照カウントをインクリメントします。
		/// </summary>
		/// <param name="pUnk">参照カウンターを持つインターフェイスのポインター。</param>
		/// <returns>新しい参照カウント。</returns>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="pUnk" /> が Null です。
		/// </exception>
		public static int AddRef(IUnknown* pUnk)
		{
			ExceptionManager.ValidateNull((IntPtr)pUnk, "pUnk");

			// The caller owns the added reference and must balance it with Release or TryRelease.
			return Marshal.AddRef((IntPtr)pUnk);
		}

		/// <summary>
		/// 開いているインターフェイスの参照カウントをデクリメントします。
		/// </summary>
		/// <param name="pUnk">参照カウンターを持つインターフェイスのポインター。</param>
		/// <returns>新しい参照カウント。</returns>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="pUnk" /> が Null です。
		/// </exception>
		public static int Release(IUnknown* pUnk)
		{
			ExceptionManager.ValidateNull((IntPtr)pUnk, "pUnk");

			return Marshal.Release((IntPtr)pUnk);
		}

		/// <summary>
		/// 指定されたインターフェイスの参照カウントをデクリメントします。
		/// </summary>
		/// <param name="pUnk">参照カウンターを持つインターフェイスのポインター。</param>
		/// <returns>参照カウンタをデクリメントした場合は真。それ以外の場合は偽。</returns>
		[return: MarshalAs(UnmanagedType.U1)]
		public static bool TryRelease(IUnknown* pUnk)
		{
			// Unlike Release, a null pointer is not an error here, so this suits cleanup paths
			// where the interface may never have been obtained.
			if (pUnk != null)
			{
				Marshal.Release((IntPtr)pUnk);
				return true;
			}
			return false;
		}
	}	// internal static class ComUtil
}	// namespace Galdatro
