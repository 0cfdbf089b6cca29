using System;

namespace Galdatro
{
	/// <summary>
	/// 仮想メモリのマネージャを提供します。
	/// </summary>
	internal unsafe static class MemoryManager
	{
		/// <summary>
		/// メモリをコミットする割り当ての種類を表します。
		/// </summary>
		internal const uint MEM_COMMIT = 0x1000;

		/// <summary>
		/// メモリを予約する割り当ての種類を表します。
		/// </summary>
		internal const uint MEM_RESERVE = 0x2000;

		/// <summary>
		/// メモリをデコミットする解放の種類を表します。
		/// </summary>
		internal const uint MEM_DECOMMIT = 0x4000;

		/// <summary>
		/// メモリ領域を解放する解放の種類を表します。
		/// </summary>
		internal const uint MEM_RELEASE = 0x8000;

		/// <summary>
		/// 読み書き可能なページ保護を表します。
		/// </summary>
		internal const uint PAGE_READWRITE = 0x04;

		/// <summary>
		/// 物理メモリを割り当て、仮想メモリにコミットします。
		/// </summary>
		/// <param name="size">割り当てるサイズ。</param>
		/// <param name="address">割り当てるアドレス。</param>
		/// <returns>割り当てたメモリへのポインター。</returns>
		public static IntPtr Commit(int size, IntPtr address)
		{
			// Passing an address commits pages inside a range already reserved, for example one
			// returned by Reserve.
			IntPtr ptr = new IntPtr(
				APIWrapper.VirtualAlloc(
					address, (uint)size,
					MEM_COMMIT, PAGE_READWRITE));

			if (ptr != IntPtr.Zero) return ptr;

			// When the failure is not reported by ThrowExceptionForWin32, IntPtr.Zero is returned,
			// so callers may still receive a null address.
			ExceptionManager.ThrowExceptionForWin32("::VirtualAlloc");
			return IntPtr.Zero;
		}

		/// <summary>
		/// 物理メモリを割り当て、仮想メモリにコミットします。
		/// </summary>
		/// <param name="size">割り当てるサイズ。</param>
		/// <returns>割り当てたメモリへのポインター。</returns>
		public static IntPtr Commit(int size)
		{
			IntPtr ptr = new IntPtr(
				APIWrapper.VirtualAlloc(
					IntPtr.Zero, (uint)size,
					MEM_COMMIT, PAGE_READWRITE));

			if (ptr != IntPtr.Zero) return ptr;

			ExceptionManager.ThrowExceptionForWin32("::VirtualAlloc");
			return IntPtr.Zero;
		}

		/// <summary>
		/// 仮想メモリ空間を予約します。
		/// </summary>
		/// <param name="size">割り当てるサイズ。</param>
		/// <returns>請求したメモリに割り当てられた仮想メモリのアドレス。</returns>
		public static IntPtr Reserve(int size)
		{
			// Reserving sets aside address space only; the pages must be committed with Commit
			// before they are touched.
			IntPtr ptr = new IntPtr(
				APIWrapper.VirtualAlloc(
					IntPtr.Zero, (uint)size,
					MEM_RESERVE, PAGE_READWRITE));

			if (ptr != IntPtr.Zero) return ptr;

			ExceptionManager.ThrowExceptionForWin32("::VirtualAlloc");
			return IntPtr.Zero;
		}

		/// <summary>
		/// コミットされた仮想メモリ領域をデコミットします。
		/// </summary>
		/// <param name="address">解放するメモリ領域のアドレス。</param>
		/// <param name="size">解放するサイズ。</param>
		public static void Decommit(IntPtr address, int size)
		{
			int result = APIWrapper.VirtualFree(address, (uint)size, MEM_DECOMMIT);

			if (result == 0) ExceptionManager.ThrowExceptionForWin32("::VirtualFree");
		}

		/// <summary>
		/// 指定したメモリ領域を解放します。
		/// </summary>
		/// <param name="address">解放するメモリ領域のアドレス。</param>
		public static void Release(IntPtr address)
		{
			// MEM_RELEASE requires size 0 and the exact base address returned by the allocation,
			// and it frees the whole region at once.
			int result = APIWrapper.VirtualFree(address, 0, MEM_RELEASE);

			if (result == 0) ExceptionManager.ThrowExceptionForWin32("::VirtualFree");
		}
	}	// internal static class MemoryManager
}	// namespace Galdatro
