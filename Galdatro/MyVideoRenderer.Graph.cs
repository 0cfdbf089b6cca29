/*
 * Plays a file's video in a separate DirectShow graph whose clock follows the primary writer's
 * progress. The constructor builds the graph with an audio sink and a VideoClock as its sync
 * source, renders the file, and only then subscribes to the writer's Tick and WritingStop events.
 * CVideoClock_memorizeTimestamp gives the clock a new delta, which sets its speed. Seek resets
 * both the clock and the graph position. DisposeImpl unsubscribes, stops and releases the graph,
 * then releases the sink and the clock.
 */
using System;
using System.Diagnostics;
using windows.media.streaming;

namespace Galdatro
{
	/// <summary>音声を捨てるレンダラのネイティブ オブジェクトです。</summary>
	internal unsafe struct CNullSoundRenderer { void** lpVtbl; IntPtr handle; }

	/// <summary>ライタのティックで進むリファレンス クロックのネイティブ オブジェクトです。</summary>
	internal unsafe struct CVideoClock { void** lpVtbl; IntPtr handle; }

	internal unsafe static partial class APIWrapper
	{
		/// <summary>ライタのティックの Delta (出力 1 バイトが表すソースの時間) をクロックに記憶させます。</summary>
		public static void CVideoClock_memorizeTimestamp(CVideoClock* clock, long delta)
		{
			ComObject.Of<MyVideoRenderer.VideoClock>(clock).Memorize(delta);
		}
	}

	internal unsafe sealed partial class MyVideoRenderer
	{
		/// <summary>
		/// 同じファイルの映像を、音声を捨てる 2 つ目のグラフで描画します。
		/// グラフのクロックはプライマリ ライタのティックで進みます。
		/// </summary>
		public MyVideoRenderer(string filePath, IPrimaryWriter primaryWriter)
		{
			// Any failure before succeeded is set disposes the half-built object and releases what
			// was created.
			bool succeeded = false;
			try
			{
				ExceptionManager.ValidateNull(primaryWriter, "primaryWriter");
				IGraphBuilder* g;
				ExceptionManager.ThrowExceptionForMethod("::CreateFilterGraph", quartz.CreateFilterGraph(&g));
				this.graph = g;
				this.soundDisposer = (CNullSoundRenderer*)ComObject.Create(new NullSoundRenderer());
				// The audio sink is added before RenderFile, so the file's audio stream connects
				// here and is dropped.
				ExceptionManager.ThrowExceptionForMethod("IGraphBuilder::AddFilter", g->AddFilter((IBaseFilter*)this.soundDisposer, "Null Sound Renderer"));

				// A writer without ISingleFormat makes this cast throw, and the finally block then
				// disposes the object.
				int bytesPerSecond = ((ISingleFormat)primaryWriter).GetFormat().AvgBytesPerSec;
				this.videoClock = (CVideoClock*)ComObject.Create(new VideoClock(bytesPerSecond));
				Guid iid = quartz.IID_IMediaFilter;
				IMediaFilter* filter;
				ComUtil.QueryInterface((IUnknown*)g, (_GUID*)&iid, (void**)&filter, "IGraphBuilder", "IMediaFilter");
				try
				{
					// The graph presents frames by the VideoClock's time instead of a system
					// clock.
					ExceptionManager.ThrowExceptionForMethod("IMediaFilter::SetSyncSource", filter->SetSyncSource((IReferenceClock*)this.videoClock));
				}
				finally
				{
					ComUtil.Release((IUnknown*)filter);
				}
				ExceptionManager.ThrowExceptionForMethod("IGraphBuilder::RenderFile", g->RenderFile(filePath, null));

				// Events are subscribed only after every step has succeeded, so a failed
				// constructor leaves no handler on the writer.
				this.primaryWriter = primaryWriter;
				primaryWriter.Tick += Writer_Tick;
				primaryWriter.WritingStop += Writer_WritingStop;
				succeeded = true;
			}
			finally
			{
				if (!succeeded) Dispose();
			}
		}

		/// <summary>映像を指定の位置に移動します。</summary>
		public void Seek(TimeSpan seekTo)
		{
			ThrowIfDisposed();
			// The clock and the graph are both set to the same tick value.
			ComObject.Of<VideoClock>(this.videoClock).Reset(seekTo.Ticks);
			DShowReader.SetPosition(this.graph, seekTo.Ticks);
		}

		protected sealed override void DisposeImpl(bool disposing)
		{
			// Event handlers are removed only when disposing; the COM objects are released on both
			// paths.
			if (disposing && this.primaryWriter != null)
			{
				this.primaryWriter.Tick -= Writer_Tick;
				this.primaryWriter.WritingStop -= Writer_WritingStop;
				this.primaryWriter = null;
			}
			if (this.graph != null)
			{
				// The graph is stopped before its reference and the filters are released.
				DShowReader.SwitchFilterState(new IntPtr(this.graph), _FilterState.State_Stopped);
				ComUtil.Release((IUnknown*)this.graph);
				this.graph = null;
			}
			ComUtil.TryRelease((IUnknown*)this.soundDisposer);
			this.soundDisposer = null;
			ComUtil.TryRelease((IUnknown*)this.videoClock);
			this.videoClock = null;
		}

		/// <summary>映像用のグラフで音声のストリームを受け取り、何もせずに捨てます。</summary>
		private sealed class NullSoundRenderer : CBaseRenderer
		{
			public override int CheckMediaType(MediaType type)
			{
				return type.Kind == MediaKind.Audio ? 0 : quartz.VFW_E_TYPE_NOT_ACCEPTED;
			}

			public override int DoRenderSample(IMediaSample* sample)
			{
				return 0;
			}
		}

		/// <summary>
		/// ソースの時刻を刻むクロックです。記憶した Delta と出力のバイト レートから進む速さを求め、
		/// 次のティックまではその速さで進みます (Delta が 0 の間は止まります)。
		/// </summary>
		internal sealed class VideoClock : CBaseReferenceClock
		{
			private readonly int bytesPerSecond;
			private readonly Stopwatch watch = Stopwatch.StartNew();
			/// <summary>
			/// Clock time at the last Memorize or Reset.
			/// </summary>
			private long baseTime;
			/// <summary>
			/// Stopwatch ticks at that moment.
			/// </summary>
			private long since;
			/// <summary>
			/// Clock ticks per stopwatch tick; it stays 0 until the first Memorize, so the clock
			/// stands still until then.
			/// </summary>
			private double rate;

			public VideoClock(int bytesPerSecond)
			{
				this.bytesPerSecond = bytesPerSecond;
			}

			public override long GetTime()
			{
				// The result is baseTime plus elapsed stopwatch ticks times rate: with rate 0.5, 2
				// seconds elapsed add 1 second.
				lock (this)
					return this.baseTime + (long)((this.watch.Elapsed.Ticks - this.since) * this.rate);
			}

			public void Memorize(long delta)
			{
				lock (this)
				{
					// The current time is captured before since and rate change, so the clock goes
					// on from where it was without a jump; lock is reentrant, so calling GetTime
					// here is allowed.
					this.baseTime = GetTime();
					this.since = this.watch.Elapsed.Ticks;
					// With 176400 bytes per second and delta 56, the rate is 56 × 176400 /
					// 10000000 ≈ 0.988, just under real time; a delta of 0 stops the clock.
					this.rate = delta * (double)this.bytesPerSecond / TimeSpan.TicksPerSecond;
				}
			}

			public void Reset(long time)
			{
				lock (this)
				{
					// Reset keeps the current rate; only the time and its reference point change.
					this.baseTime = time;
					this.since = this.watch.Elapsed.Ticks;
				}
			}
		}
	}
}
