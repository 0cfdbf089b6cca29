/*
 * Opens a Windows Media stream through an asynchronous IWMReader and feeds its decoded PCM into
 * the reading pipeline of the base class. The reader reports progress on its own threads through
 * ReaderCallback, which forwards status changes to OnStatus and decoded buffers to OnSample. On
 * WMT_OPENED, OnStatus sets the output format and starts playback at zero. WMT_STARTED then sets
 * playingNow, which fires the one-shot wait registered in the constructor and so calls
 * NotifyOpened once. OnStartReading checks playingNow so it does not restart a stream that already
 * plays, and DisposeImpl relies on onClosed to wait for the reader to finish closing.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using windows.media;

namespace Galdatro
{
    /// <summary>非同期リーダのコールバック (IWMReaderCallback) のネイティブ オブジェクトです。</summary>
    internal unsafe struct CWMReaderCallback { void** lpVtbl; IntPtr handle; }

    public sealed partial class RadioListener
    {
        /// <summary>
        /// 指定した URL のストリームを開き、指定したエフェクタを経由して読み込むリーダを作成します。
        /// ストリームは 44.1kHz 16 ビット ステレオの PCM で受け取り、再生が始まると開いたことになります。
        /// </summary>
        public unsafe RadioListener(string filePath, IEffector[] effectors, IPrimaryWriter writer)
            : base(effectors, writer, new PCMFormat(44100, 16, 2))
        {
            // If any step below throws, the finally block disposes the partly built object,
            // releasing whichever reader, callback or wait handles already exist, and the
            // exception still leaves the constructor.
            bool succeeded = false;
            try
            {
                ExceptionManager.ValidateNull(filePath, "filePath");
                this.filePath = filePath;
                this.playingNow = new ManualResetEvent(false);
                this.onClosed = new ManualResetEvent(false);
                this.statusChanged = new AutoResetEvent(false);
                // 再生が始まったら、開いたことにする。
                this.rwh = ThreadPool.RegisterWaitForSingleObject(this.playingNow,
                    delegate { NotifyOpened(); }, null, Timeout.Infinite, true);

                IWMReader* r;
                ExceptionManager.ThrowExceptionForMethod("::WMCreateReader", wmvcore.WMCreateReader(null, 0, &r));
                this.reader = r;
                this.readerCallback = (CWMReaderCallback*)ComObject.Create(new ReaderCallback(this));
                // IWMReader::Open returns before the stream is open; completion arrives later as
                // WMT_OPENED in OnStatus, so the constructor ends before any format or sample is
                // known.
                ExceptionManager.ThrowExceptionForMethod("IWMReader::Open",
                    this.reader->Open(filePath, (IWMReaderCallback*)this.readerCallback, null));
                succeeded = true;
            }
            finally
            {
                if (!succeeded) Dispose();
            }
        }

        /// <summary>再生していなければ、ストリームの受信を始めます。</summary>
        protected sealed override unsafe void OnStartReading()
        {
            // WaitOne with a zero timeout only polls. When playback already runs, for example
            // after the Start issued on WMT_OPENED, no second Start is sent, so a position stored
            // by OnSeek takes effect only once the stream has stopped.
            if (!this.playingNow.WaitOne(0, false))
                ExceptionManager.ThrowExceptionForMethod("IWMReader::Start", this.reader->Start((ulong)this.seekTo.Ticks, 0, 1.0f, null));
        }

        /// <summary>ストリームの受信を止めます。</summary>
        protected sealed override unsafe void OnStopReading()
        {
            ExceptionManager.ThrowExceptionForMethod("IWMReader::Stop", this.reader->Stop());
            // Resetting here, before WMT_STOPPED arrives, lets an immediate OnStartReading issue
            // Start again.
            this.playingNow.Reset();
        }

        /// <summary>次に受信を始める位置を記憶します。</summary>
        protected sealed override void OnSeek(TimeSpan seekTo)
        {
            this.seekTo = seekTo;
        }

        /// <summary>読み取り中なら止めてから、リーダを閉じ、閉じたことを確かめてから解放します。</summary>
        protected override unsafe void DisposeImpl(bool disposing)
        {
            try
            {
                // Stop is called only on explicit disposal; on the finalizer path the reader is
                // closed without it.
                if (disposing) Stop();
                if (this.reader != null)
                {
                    this.reader->Close();
                    // Waiting up to five seconds for WMT_CLOSED keeps the callback alive while the
                    // reader may still call it; on timeout, disposal goes on anyway.
                    if (this.onClosed != null)
                        this.onClosed.WaitOne(5000, false);
                    ComUtil.Release((IUnknown*)this.reader);
                    this.reader = null;
                }
                // The callback is released only after the reader has been closed and released.
                ComUtil.TryRelease((IUnknown*)this.readerCallback);
                this.readerCallback = null;
                if (disposing)
                {
                    // Unregistering keeps NotifyOpened from running after disposal if playback
                    // never started; the null checks cover a constructor that failed before
                    // creating these objects.
                    if (this.rwh != null)
                        this.rwh.Unregister(null);
                    this.rwh = null;
                    foreach (WaitHandle h in new WaitHandle[] { this.playingNow, this.onClosed, this.statusChanged })
                        if (h != null) h.Close();
                }
            }
            finally
            {
                // Runs even when closing or releasing throws, so the base class always completes
                // its own disposal.
                base.DisposeImpl(disposing);
            }
        }

        /// <summary>リーダの状態の変化を受け取ります。</summary>
        private unsafe void OnStatus(WMT_STATUS status, int hr)
        {
            // A failing HRESULT is reported with the path and the status that failed, and none of
            // the state changes below are applied for it.
            if (hr < 0)
                NotifyError(new COMException(String.Format("{0} ({1}) で問題が発生しました。", this.filePath, status), hr));
            else
            {
                switch (status)
                {
                    case WMT_STATUS.WMT_OPENED:
                        PCMFormat format = GetFormat();
                        tWAVEFORMATEX wfx;
                        // Output 0 is set to the format GetFormat returns, so the reader converts
                        // to it before any sample arrives; playback then starts from zero at
                        // normal rate.
                        ExceptionManager.ThrowExceptionForMethod("IWMReader::SetOutputProps", this.reader->SetOutputProps(0, format.ToWAVEFORMATEX(&wfx)));
                        ResetStreamAttribute();
                        ExceptionManager.ThrowExceptionForMethod("IWMReader::Start", this.reader->Start(0, 0, 1.0f, null));
                        break;
                    case WMT_STATUS.WMT_NEW_METADATA:
                        ResetStreamAttribute();
                        break;
                    case WMT_STATUS.WMT_STARTED:
                        this.playingNow.Set();
                        break;
                    case WMT_STATUS.WMT_EOF:
                        this.playingNow.Reset();
                        // End of stream clears playingNow so that a later OnStartReading restarts
                        // the stream, and signals the event GetBreaker returns.
                        GetBreaker().Set();
                        break;
                    case WMT_STATUS.WMT_STOPPED:
                        this.playingNow.Reset();
                        break;
                    case WMT_STATUS.WMT_CLOSED:
                        this.onClosed.Set();
                        break;
                }
            }
            // Set after every status callback, whether it succeeded or failed.
            this.statusChanged.Set();
        }

        /// <summary>デコードされたサンプルを、時刻とともに読み込みバッファに書き込みます。</summary>
        private unsafe void OnSample(ulong time, INSSBuffer* sample)
        {
            byte* data;
            uint length;
            ExceptionManager.ThrowExceptionForMethod("INSSBuffer::GetBufferAndLength", sample->GetBufferAndLength(&data, &length));
            // The sample time is in 100-nanosecond units, the same unit as TimeSpan ticks, so it
            // passes through unchanged; the byte length is cast to int.
            WriteSample(new IntPtr(data), (int)length, new TimeSpan((long)time), null);
        }

        /// <summary>IWMReaderCallback の実装です。例外はリーダのエラーとして保持します。</summary>
        private sealed unsafe class ReaderCallback : WMReaderCallback
        {
            private readonly RadioListener listener;

            public ReaderCallback(RadioListener listener)
            {
                this.listener = listener;
            }

            public override int OnStatus(WMT_STATUS status, int hr, WMT_ATTR_DATATYPE dwType, byte* pValue, void* pvContext)
            {
                return Guard(() => this.listener.OnStatus(status, hr));
            }

            public override int OnSample(uint dwOutputNum, ulong cnsSampleTime, ulong cnsSampleDuration, uint dwFlags, INSSBuffer* pSample, void* pvContext)
            {
                IntPtr sample = new IntPtr(pSample);
                // The pointer goes into the lambda as an IntPtr and is cast back inside it.
                return Guard(() => this.listener.OnSample(cnsSampleTime, (INSSBuffer*)sample));
            }

            /// <summary>
            /// Every callback ends here. Nothing runs once the listener is disposed, any exception
            /// becomes a NotifyError call instead of crossing into native code, and 0 (S_OK) is
            /// always returned to the reader.
            /// </summary>
            private int Guard(Action action)
            {
                try
                {
                    if (!this.listener.IsDisposed)
                        action();
                }
                catch (Exception ex)
                {
                    if (!this.listener.IsDisposed)
                        this.listener.NotifyError(ex);
                }
                return 0;
            }
        }
    }
}
