using System;

namespace Galdatro
{
	/// <summary>
	/// <see cref="TickEventHandler" /> デリゲートで発生したイベントに渡す値を表します。
	/// </summary>
	public class TickEventArgs : EventArgs
	{
		/// <summary>
		/// 出力位置を保持します。
		/// </summary>
		private TimeSpan position;
		
		/// <summary>
		/// 1 バイト送り出すのに必要な時間を保持します。
		/// </summary>
		private TimeSpan delta;
		
		/// <summary>
		/// 新しいインスタンスを作成します。
		/// </summary>
		/// <param name="position">出力位置</param>
		/// <param name="delta">1 バイト送り出すのに必要な時間</param>
		public TickEventArgs(TimeSpan position, TimeSpan delta)
		{
			this.position = position;
			this.delta = delta;
		}

		/// <summary>
		/// 新しく書き込まれた出力位置を取得します。
		/// </summary>
		public TimeSpan Position { get { return this.position; } }
		
		/// <summary>
		/// 1 バイト送り出すのに必要な時間を取得します。
		/// </summary>
		public TimeSpan Delta { get { return this.delta; } }
	}	// public class TickEventArgs : EventArgs
}	// namespace Galdatro
