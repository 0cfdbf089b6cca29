using System;

namespace Galdatro
{
	/// <summary>
	/// <see cref="EventHandler" /> デリゲートで発生したイベントに渡す値を表します。
	/// </summary>
	/// <typeparam name="T">パラメーターの型。</typeparam>
	public class SingleParamEventArgs<T> : EventArgs
	{
		/// <summary>
		/// イベントのパラメータを表します。
		/// </summary>
		private T myParam;

		/// <summary>
		/// イベントのパラメータを取得します。
		/// </summary>
		public T Param { get { return myParam; } }
		
		/// <summary>
		/// コンストラクタ。
		/// </summary>
		/// <param name="param">イベントのパラメータ。</param>
		public SingleParamEventArgs(T param) { myParam = param; }
	}	// public class SingleParamEventArgs<T> : EventArgs
}	// namespace Galdatro
