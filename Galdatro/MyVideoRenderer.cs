using System;
using windows.media.streaming;

namespace Galdatro
{
	/// <summary>
	/// ビデオ再生を提供します。
	/// </summary>
	internal unsafe sealed partial class MyVideoRenderer : DisposableObject
	{
		/// <summary>
		/// グラフオブジェクトへのポインタを保持します。
		/// </summary>
		private IGraphBuilder* graph;

		/// <summary>
		/// Null レンダラオブジェクトへのポインタを保持します。
		/// </summary>
		private CNullSoundRenderer* soundDisposer;

		/// <summary>
		/// ビデオクロックオブジェクトへのポインタを保持します。
		/// </summary>
		private CVideoClock* videoClock;

		/// <summary>
		/// プライマリライタのインスタンスを保持します。
		/// </summary>
		private IPrimaryWriter primaryWriter;

		/// <summary>
		/// グラフを一時停止状態に切り替えます。
		/// </summary>
		public void Start()
		{
			ThrowIfDisposed();
			// Start moves the graph only to Paused, not Running; the clock driven by the writer
			// ticks decides when frames advance.
			DShowReader.SwitchFilterState(new IntPtr(this.graph), _FilterState.State_Paused);
		}

		/// <summary>
		/// グラフの実行を停止します。
		/// </summary>
		public void Stop()
		{
			ThrowIfDisposed();
			DShowReader.SwitchFilterState(new IntPtr(this.graph), _FilterState.State_Stopped);
		}

		/// <summary>
		/// ライタの更新通知 (ティック) を処理するイベントハンドラ。
		/// </summary>
		/// <param name="sender">イベントの発生元</param>
		/// <param name="e">イベントのパラメータ</param>
		private void Writer_Tick(object sender, TickEventArgs e)
		{
			ThrowIfDisposed();
			// Only Delta is forwarded to the clock; Position from the event is not used.
			APIWrapper.CVideoClock_memorizeTimestamp(this.videoClock, e.Delta.Ticks);
		}

		/// <summary>
		/// ライタの終了通知 (再生完了など) を処理するイベントハンドラ。
		/// </summary>
		/// <param name="sender">イベントの発生元</param>
		/// <param name="e">イベントのパラメータ</param>
		private void Writer_WritingStop(object sender, EventArgs e)
		{
			ThrowIfDisposed();
			// When writing ends, the graph is paused rather than stopped, so it can resume without
			// rebuilding.
			DShowReader.SwitchFilterState(new IntPtr(this.graph), _FilterState.State_Paused);
		}
	}	// internal sealed class MyVideoRenderer : DisposableObject
}	// namespace Galdatro
