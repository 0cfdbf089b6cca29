using System;
using System.IO;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace Galdatro
{
	/// <summary>
	/// 外部公開する例外を提供します。
	/// </summary>
	internal static class ExceptionManager
	{
		/// <summary>
		/// 指定したポインターが Null かどうかを検査します。
		/// </summary>
		/// <param name="ptr">検査するポインター</param>
		/// <param name="name">検査するポインターの名前</param>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="ptr" /> が Null です。
		/// </exception>
		public static void ValidateNull(IntPtr ptr, string name)
		{
			// Only IntPtr.Zero is rejected; any other address passes unchecked.
			if (ptr == IntPtr.Zero) throw new ArgumentNullException(name);
		}

		/// <summary>
		/// 指定したオブジェクトが Null かどうかを検査します。
		/// </summary>
		/// <param name="obj">検査するオブジェクト</param>
		/// <param name="name">検査するオブジェクトの名前</param>
		/// <exception cref="ArgumentNullException">
		/// <paramref name="obj" /> が Null です。
		/// </exception>
		public static void ValidateNull(Object obj, string name)
		{
			if (obj == null) throw new ArgumentNullException(name);
		}

		/// <summary>
		/// 指定したファイルが存在するかどうかを検査します。
		/// </summary>
		/// <param name="filePath">検査するファイルのパス</param>
		/// <exception cref="FileNotFoundException">
		/// <paramref name="filePath" /> で指定したファイルは存在しません。
		/// </exception>
		public static void ValidateExistence(string filePath)
		{
			if (!File.Exists(filePath)) throw new FileNotFoundException(filePath);
		}

		/// <summary>
		/// 呼び出し中の問題が原因で、メソッドの呼び出しが無効であることを表す例外を生成します。
		/// </summary>
		/// <param name="message">エラー メッセージ。</param>
		/// <exception cref="InvalidOperationException">
		/// 呼び出し中の問題が原因で、メソッドの呼び出しが無効であることを表す例外。
		/// </exception>
		public static void ThrowInvalidOperation(string message)
		{
			throw new InvalidOperationException(message);
		}

		/// <summary>
		/// 一定の時間内の操作が時間切れで完了しなかったことを表す例外を生成します。
		/// </summary>
		/// <param name="message">エラー メッセージ。</param>
		/// <exception cref="TimeoutException">
		/// タイムアウト間隔内の操作が時間切れで完了しなかったことを表す例外。
		/// </exception>
		public static void ThrowTimeout(string message)
		{
			throw new TimeoutException(message);
		}

		/// <summary>
		/// 指定した引数が無効であることを表す例外を生成します。
		/// </summary>
		/// <param name="message">エラー メッセージ。</param>
		/// <param name="name">引数名。</param>
		/// <exception cref="ArgumentException">
		/// 指定した引数が無効であることを表す例外。
		/// </exception>
		public static void ThrowArgument(string message, string name)
		{
			// The message is a format string whose {0} is replaced by the argument name, so it
			// must not contain other unescaped braces.
			throw new ArgumentException(String.Format(message, name), name);
		}

		/// <summary>
		/// 最後のエラー コードを使用して <see cref="Win32Exception" /> を生成します。
		/// </summary>
		/// <param name="functionName">Win32 関数の名前。</param>
		/// <exception cref="Win32Exception"> Win32 関数は失敗を示す値を返しました。</exception>
		public static void ThrowExceptionForWin32(string functionName)
		{
			// Reads the error saved by the last P/Invoke call, so this must run right after the
			// failing Win32 call, before any other interop call can overwrite it.
			int error = Marshal.GetLastWin32Error();

			// Any error code throws; zero (no error recorded) returns without an exception.
			if (error != 0)
			{
				throw new Win32Exception(error, String.Format("{0} で問題が発生しました。", functionName));
			}
		}

		/// <summary>
		/// HRESULT のエラー コードを使用して <see cref="COMException" /> を生成します。
		/// </summary>
		/// <param name="methodName">メソッドの名前。</param>
		/// <param name="resultCode">HRESULT のエラー コード。</param>
		/// <exception cref="COMException">
		/// メソッドは失敗を示す HRESULT を返しました。
		/// </exception>
		public static void ThrowExceptionForMethod(string methodName, int resultCode)
		{
			// Marshal.ThrowExceptionForHR returns normally for success codes, so nothing is thrown
			// when resultCode is not a failure.
			try
			{
				Marshal.ThrowExceptionForHR(resultCode);
			}
			catch (Exception e)
			{
				// The exception built from the HRESULT becomes the inner exception, keeping the
				// original code and type while the message names the method.
				throw new COMException(String.Format("{0} で問題が発生しました。", methodName), e);
			}
		}
	}	// internal static class ExceptionManager
}	// namespace Galdatro
