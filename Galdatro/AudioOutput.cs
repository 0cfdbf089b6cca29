/*
 * Plays PCM audio through DirectSound and reports, while it plays, which source position is being
 * heard. The constructor opens the default device, sets the priority level and gets the primary
 * buffer. SetFormat must run before writing starts: it sets the primary format and builds one
 * looping secondary buffer of four segments, with a notification event at the start of each
 * segment. WriteImpl then runs on the writing thread: it silences the buffer, preloads two
 * segments and starts looping playback. On each event, or on a 20 ms timeout, it refills the
 * segments ahead of the play cursor and raises PositionChanged and Tick with the time under the
 * cursor. The file also declares processor feature flags, kernel32/user32 imports and the reader,
 * writer and effector interfaces.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Threading;

namespace Galdatro {

    /// <summary>
    /// 音声をなんちゃって時間通りに出力するクラスです
    /// </summary>
    public sealed unsafe class AudioOutput : BaseWriter, IPrimaryWriter {
        /// <summary>
        /// 音声バッファの個数
        /// </summary>
        const int bufferCount = 4;

        /// <summary>
        /// 準備しておく音声バッファの個数
        /// </summary>
        const int bufferPreload = 2;

        /// <summary>
        /// 単一の音声バッファのバイト数
        /// </summary>
        const int bufferBytes = 17640;

        /// <summary>
        /// This is four buffers' worth of input: 4 × 17640 = 70560 bytes.
        /// </summary>
        public override int MaxInputBytes {
            get { ThrowIfDisposed(); return bufferBytes * bufferCount; }
        }

        /// <summary>
        /// Backing value of CountDown, always read and written under the instance lock. WriteImpl
        /// reads it once at start, so a change made during playback takes effect only on the next
        /// run.
        /// </summary>
        TimeSpan delay;

        /// <summary>
        /// 出力遅延の調整
        /// </summary>
        /// <remarks>
        /// 各スレッドが待機する時間を増減することで出力時間を調整します。
        /// 言わいる「ずらし」
        /// ギターのチューニングではなく、サワリの調整時に便利です。
        /// でかい値を入れると、TickやPositionChangedの感覚が開きます。
        /// </remarks>
        public TimeSpan CountDown {
            get {
                ThrowIfDisposed();
                // The lock keeps reads and writes of the TimeSpan value whole when they come from
                // different threads.
                using (new AutoLock(this)) return delay;
            }
            set {
                ThrowIfDisposed();
                using (new AutoLock(this)) delay = value;
            }
        }

        /// <summary>
        /// Playback speed factor, set to 1 by the constructor. Each data chunk in WriteImpl
        /// multiplies it into the source time that one output byte stands for, so 2 makes the
        /// reported position advance twice as fast per byte.
        /// </summary>
        float tempo;

        [return: MarshalAs(UnmanagedType.U1)]
        public sealed override bool IsSupported(PCMFormat format) {
            ThrowIfDisposed();
            // Accepts only mono or stereo, 8 or 16 bits, and one of the nine listed rates: 16-bit
            // mono at 44100 gives true, while 24-bit at any rate or 16-bit at 96000 gives false.
            if (format.Channels == 1 || format.Channels == 2) {
                switch (format.BitsPerSample) {
                case 8:
                case 16:
                    switch (format.SamplesPerSec) {
                    case 22050:
                    case 12000:
                    case 8000:
                    case 11025:
                    case 16000:
                    case 44100:
                    case 24000:
                    case 32000:
                    case 48000:return true;
                    }
                    // A rate not in the list falls out of the inner switch and reaches the final
                    // false.
                    break;
                }
            }
            return false;
        }

        /// <summary>
        /// 再生速度の設定
        /// </summary>
         public void SetTempo(float value) {
            ThrowIfDisposed();
            // A volatile write lets other threads read the new tempo without taking the lock. No
            // range check is made here.
            Thread.VolatileWrite(ref tempo, value);
        }

        /// <summary>
        /// 指定したウィンドウに関連付けた DirectSound デバイスで、新しいインスタンスを作成します。
        /// </summary>
        /// <param name="window">協調レベルを設定するウィンドウのハンドル。</param>
        public AudioOutput(IntPtr window) {
            // If any step throws, the finally block calls Dispose, so a constructor that fails
            // does not keep the COM pointers it already obtained.
            bool succeeded = false;
            try {
                tempo = 1;
                IDirectSound8* ds;
                // A null device GUID selects the default playback device.
                ExceptionManager.ThrowExceptionForMethod("::DirectSoundCreate8", dsound.DirectSoundCreate8(null, &ds, null));
                directSound = ds;
                // The priority level is what allows SetFormat to be called on the primary buffer
                // later.
                ExceptionManager.ThrowExceptionForMethod("IDirectSound8::SetCooperativeLevel",
                    directSound->SetCooperativeLevel((HWND__*)window, dsound.DSSCL_PRIORITY));

                DSBUFFERDESC desc = new DSBUFFERDESC();
                desc.dwSize = (uint)sizeof(DSBUFFERDESC);
                // A primary buffer is requested with no size or format; SetFormat gives it a
                // format.
                desc.dwFlags = dsound.DSBCAPS_PRIMARYBUFFER;
                IDirectSoundBuffer* primary;
                ExceptionManager.ThrowExceptionForMethod("IDirectSound8::CreateSoundBuffer", directSound->CreateSoundBuffer(&desc, &primary, null));
                primaryBuffer = primary;

                // One auto-reset event per segment; DirectSound signals event i when the play
                // cursor reaches the start of segment i.
                onWriteNext = new AutoResetEvent[bufferCount];
                for (int i = 0; i < bufferCount; i++)
                    onWriteNext[i] = new AutoResetEvent(false);
                succeeded = true;
            } finally {
                if (!succeeded) Dispose();
            }
        }

        /// <summary>
        /// フォーマットを設定し、そのフォーマットの音声バッファ (bufferCount 個の bufferBytes) を作り直します。
        /// </summary>
        public override void SetFormat(PCMFormat format) {
            base.SetFormat(format);
            // Releases any previous secondary buffer and notifier but passes false, so the events
            // survive and their handles can be registered again below. This lets SetFormat be
            // called more than once.
            DisposeInner(false);

            tWAVEFORMATEX wfx;
            format.ToWAVEFORMATEX(&wfx);
            ExceptionManager.ThrowExceptionForMethod("IDirectSoundBuffer::SetFormat", primaryBuffer->SetFormat(&wfx));

            DSBUFFERDESC desc = new DSBUFFERDESC();
            desc.dwSize = (uint)sizeof(DSBUFFERDESC);
            // Position notifications are needed for SetNotificationPositions, GETCURRENTPOSITION2
            // gives the precise play cursor, and GLOBALFOCUS keeps the buffer audible when the
            // window loses focus.
            desc.dwFlags = dsound.DSBCAPS_CTRLPOSITIONNOTIFY | dsound.DSBCAPS_GETCURRENTPOSITION2 | dsound.DSBCAPS_GLOBALFOCUS;
            // The buffer holds all four segments back to back, 70560 bytes.
            desc.dwBufferBytes = bufferBytes * bufferCount;
            desc.lpwfxFormat = &wfx;
            IDirectSoundBuffer* buffer;
            ExceptionManager.ThrowExceptionForMethod("IDirectSound8::CreateSoundBuffer", directSound->CreateSoundBuffer(&desc, &buffer, null));
            // The two queried interfaces hold their own references, so the base buffer pointer is
            // released in finally whether or not the queries succeed. A soundBuffer set before a
            // failing query is released later by DisposeInner.
            try {
                Guid iid = dsound.IID_IDirectSoundBuffer8;
                IDirectSoundBuffer8* buffer8;
                ComUtil.QueryInterface((IUnknown*)buffer, (_GUID*)&iid, (void**)&buffer8, "IDirectSoundBuffer", "IDirectSoundBuffer8");
                soundBuffer = buffer8;
                iid = dsound.IID_IDirectSoundNotify;
                IDirectSoundNotify* notify;
                ComUtil.QueryInterface((IUnknown*)buffer, (_GUID*)&iid, (void**)&notify, "IDirectSoundBuffer", "IDirectSoundNotify");
                notifier = notify;
            } finally {
                ComUtil.Release((IUnknown*)buffer);
            }

            // バッファの先頭ごとに通知を受けます。
            DSBPOSITIONNOTIFY* positions = stackalloc DSBPOSITIONNOTIFY[bufferCount];
            for (int i = 0; i < bufferCount; i++) {
                // Offsets come out as 0, 17640, 35280 and 52920, the first byte of each segment.
                positions[i].dwOffset = (uint)(i * bufferBytes);
                // The raw handles stay valid as long as the events are open; only
                // DisposeInner(true) closes them.
                positions[i].hEventNotify = onWriteNext[i].SafeWaitHandle.DangerousGetHandle();
            }
            ExceptionManager.ThrowExceptionForMethod("IDirectSoundNotify::SetNotificationPositions",
                notifier->SetNotificationPositions(bufferCount, positions));
        }

        /// <summary>
        /// 書き込みスレッドの本体です。CountDown の無音のあと、書き込みバッファの内容を通知ごとに
        /// 音声バッファへ送り、聞こえている位置を PositionChanged と Tick で知らせます。
        /// Stop されるか、EndOfStream のあと受け取ったものをすべて再生し終えると終わります。
        /// </summary>
        protected override void WriteImpl() {
            raise_WritingStart(this, EventArgs.Empty);

            PCMFormat format = GetFormat();
            SampleBuffer buffer = GetBuffer();
            // Slots 0 to 3 are the segment events and slot 4 is the breaker, so a WaitAny result
            // of 4 ends playback.
            WaitHandle[] handles = new WaitHandle[bufferCount + 1];
            onWriteNext.CopyTo(handles, 0);
            handles[bufferCount] = GetBreaker();

            // Ticks of real time per output byte: with 176400 bytes per second, 10,000,000 /
            // 176400 ≈ 56.69 ticks.
            double realRate = (double)TimeSpan.TicksPerSecond / format.AvgBytesPerSec;   // 1 バイトの実時間
            int block = format.BlockAlign;
            // 8-bit PCM is unsigned with its midpoint at 0x80; 16-bit PCM is signed, so silence is
            // 0.
            byte silence = (byte)(format.BitsPerSample == 8 ? 0x80 : 0);
            // Converts CountDown to bytes and rounds down to whole blocks: 1,000,000 ticks at
            // 176400 bytes per second is 17640 bytes, and with a block of 4 it stays 17640.
            long countDown = CountDown.Ticks * format.AvgBytesPerSec / TimeSpan.TicksPerSecond / block * block;
            // Starting at minus the countdown time makes position reach 0 exactly when the
            // countdown silence ends, e.g. -17640 × 56.69 ≈ -1,000,000 ticks.
            double position = -countDown * realRate;    // 次に書くバイトのソース上の位置
            double[] startOf = new double[bufferCount]; // 各バッファの先頭の位置
            double[] rateOf = new double[bufferCount];  // 各バッファの 1 バイトが表すソースの時間
            // long.MaxValue means the last segment is not yet known.
            long endSegment = long.MaxValue;
            // Segment numbers count up without wrapping; current is the segment under the play
            // cursor and next the first one not yet filled, and segment % 4 gives the buffer
            // index.
            long current = 0;
            long next = 0;
            bool heard = false;                         // CountDown か最初のデータを書いたか

            // 一つのバッファを埋めます。データがなければ無音です。
            Action<long> fill = segment => {
                // The end-of-stream flag is read before draining, so the stop point is set only
                // when EndOfStream had already been called and nothing readable is left.
                bool endOfStream = HasEndOfStreamCalled();
                // Segment 5, for example, lands in buffer index 1.
                int index = (int)(segment % bufferCount);
                byte* p1, p2;
                uint n1, n2;
                // A segment never crosses the end of the buffer, so the whole locked range comes
                // back in p1.
                ExceptionManager.ThrowExceptionForMethod("IDirectSoundBuffer8::Lock",
                    soundBuffer->Lock((uint)(index * bufferBytes), bufferBytes, (void**)&p1, &n1, (void**)&p2, &n2, 0));
                int filled = 0;
                bool hasData = false;
                startOf[index] = position;
                // A rate of 0 marks a segment with nothing behind it; the Tick it produces carries
                // a zero interval.
                rateOf[index] = 0;
                // Countdown bytes are skipped rather than written; they lie only in segments the
                // full-buffer clear already silenced.
                if (countDown > 0) {
                    filled = (int)Math.Min(countDown, bufferBytes);
                    countDown -= filled;
                    position += filled * realRate;
                    rateOf[index] = realRate;
                    heard = true;
                }
                // Data is read only after the countdown is used up, and chunks keep coming until
                // the segment is full or TryAcquireReaderLock fails.
                while (countDown == 0 && filled < bufferBytes && buffer.TryAcquireReaderLock(block)) {
                    try {
                        byte* src;
                        long ticks;
                        int n = (int)APIWrapper.CSampleBuffer_read(buffer.GetNativeObject(), &src, &ticks);
                        // Clamps to the room left and rounds down to whole blocks: 5000 available
                        // with 3000 room and a block of 4 gives 3000. A result of 0 ends the
                        // segment.
                        n = Math.Min(n, bufferBytes - filled) / block * block;
                        if (n == 0) break;
                        double delta = Thread.VolatileRead(ref tempo) * realRate;
                        // A non-negative timestamp resyncs position to the source; a negative one
                        // lets it keep advancing from the previous chunk.
                        if (ticks >= 0) position = ticks;
                        // Only the first chunk in a segment sets its rate; if countdown filled the
                        // front, startOf keeps the countdown start.
                        if (!hasData) {
                            if (filled == 0) startOf[index] = position;
                            rateOf[index] = delta;
                            hasData = heard = true;
                        }
                        Buffer.MemoryCopy(src, p1 + filled, n, n);
                        buffer.Free(n);
                        filled += n;
                        position += n * delta;
                    } finally {
                        buffer.ReleaseReaderLock();
                    }
                }
                // Whatever the countdown and data left unfilled is overwritten with silence, so
                // stale audio from the previous lap is never replayed.
                for (int i = filled; i < bufferBytes; i++)
                    p1[i] = silence;
                // 最初のデータが届く前の無音には、知らせる位置がありません。
                if (!heard)
                    startOf[index] = double.NaN;
                soundBuffer->Unlock(p1, n1, p2, n2);

                // 終端まで受け取っていれば、最後のデータを再生し終えた次のバッファで止めます。
                if (endOfStream && countDown == 0 && endSegment == long.MaxValue && buffer.GetReadableBytes() < block)
                    endSegment = hasData ? segment + 1 : segment;
            };

            // 全体を無音にしてから、先頭の bufferPreload 個を埋めます。
            byte* all, none;
            // The whole buffer is silenced first so that regions fill never writes start out
            // silent.
            uint allBytes, noBytes;
            ExceptionManager.ThrowExceptionForMethod("IDirectSoundBuffer8::Lock",
                soundBuffer->Lock(0, bufferBytes * bufferCount, (void**)&all, &allBytes, (void**)&none, &noBytes, 0));
            for (int i = 0; i < allBytes; i++)
                all[i] = silence;
            soundBuffer->Unlock(all, allBytes, none, noBytes);
            // Preloads segments 0 and 1, leaving next at 2.
            for (next = 0; next < bufferPreload; next++)
                fill(next);

            ExceptionManager.ThrowExceptionForMethod("IDirectSoundBuffer8::SetCurrentPosition", soundBuffer->SetCurrentPosition(0));
            ExceptionManager.ThrowExceptionForMethod("IDirectSoundBuffer8::Play", soundBuffer->Play(0, 0, dsound.DSBPLAY_LOOPING));
            try {
                // The 20 ms timeout makes the loop also poll the cursor when no notification
                // arrives; it exits only when the breaker is signaled.
                while (WaitHandle.WaitAny(handles, 20, false) != bufferCount) {
                    uint play, write;
                    soundBuffer->GetCurrentPosition(&play, &write);
                    int index = (int)(play / bufferBytes);
                    // Adds the forward distance from the last known index, modulo 4: with current
                    // 6 (index 2) and the cursor in index 0, (0 - 2 + 4) % 4 = 2, so current
                    // becomes 8.
                    current += (index - (int)(current % bufferCount) + bufferCount) % bufferCount;
                    if (current >= endSegment)
                        break;

                    // If filling fell behind, segments the cursor already passed are skipped
                    // instead of written late.
                    if (next <= current)
                        next = current + 1;
                    // Keeps the segments from current+1 to current+2 filled; just after starting,
                    // current 0 and next 2 fill segment 2 and leave next at 3.
                    while (next <= current + bufferPreload)
                        fill(next++);

                    double rate = rateOf[index];
                    // Segments marked NaN come before anything was heard and raise no events.
                    if (double.IsNaN(startOf[index]))
                        continue;
                    // Time is the segment start plus bytes into the segment times the rate:
                    // startOf 1,000,000 with the cursor 2360 bytes into the segment at 56.69 gives
                    // about 1,133,790 ticks. The second value is the rate rounded to whole ticks
                    // per byte.
                    TickEventArgs args = new TickEventArgs(
                        new TimeSpan((long)(startOf[index] + (play - index * bufferBytes) * rate)),
                        new TimeSpan((long)Math.Round(rate)));
                    // Copying the delegate to a local means a concurrent unsubscribe cannot make
                    // it null between the check and the call.
                    EventHandler<TickEventArgs> handler = positionChanged;
                    if (handler != null) handler(this, args);
                    handler = tick;
                    if (handler != null) handler(this, args);
                }
            } finally {
                // Runs on break, on the breaker and on exceptions alike, so the buffer always
                // stops and WritingStop is always raised.
                soundBuffer->Stop();
                raise_WritingStop(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// COM pointers owned by this instance, released in DisposeImpl and DisposeInner and then
        /// set to null.
        /// </summary>
        IDirectSound8* directSound;
        IDirectSoundBuffer* primaryBuffer;
        IDirectSoundBuffer8* soundBuffer;
        IDirectSoundNotify* notifier;

        /// <summary>
        /// Stops a running writing thread, then releases the per-buffer objects, then the primary
        /// buffer, and finally the DirectSound device that created them. The base cleanup runs in
        /// the finally block, so it still happens if a release throws.
        /// </summary>
        protected sealed override void DisposeImpl([MarshalAs(UnmanagedType.U1)] bool disposing) {
            try {
                if (disposing) Stop();
                DisposeInner(disposing);
                ComUtil.TryRelease((IUnknown*)primaryBuffer);
                primaryBuffer = null;
                ComUtil.TryRelease((IUnknown*)directSound);
                directSound = null;
            } finally {
                base.DisposeImpl(disposing);
            }
        }

        /// <summary>
        /// Managed wait handles are closed only when disposing is true, because they must not be
        /// touched from the finalizer path. The COM pointers are released on both paths, and each
        /// is set to null so a second call has nothing left to release.
        /// </summary>
        void DisposeInner([MarshalAs(UnmanagedType.U1)] bool disposing) {
            if (disposing) {
                if (onWriteNext != null) {
                    for (int i = 0; i < onWriteNext.Length; i++) {
                        if (onWriteNext[i] != null) {
                            onWriteNext[i].Close();
                            onWriteNext[i] = null;
                        }
                    }
                    onWriteNext = null;
                }
            }
            // The notifier is released before the secondary buffer it was obtained from.
            ComUtil.TryRelease((IUnknown*)notifier);
            notifier = null;
            ComUtil.TryRelease((IUnknown*)soundBuffer);
            soundBuffer = null;
        }

#pragma warning disable 67
        public event EventHandler<TickEventArgs> Tick {
            // A synchronized accessor locks on this instance, so subscribers are added and removed
            // one at a time.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { tick += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { tick -= value; }
        }

        /// <summary>
        /// Locked on the instance like Tick.
        /// </summary>
        public event EventHandler<TickEventArgs> PositionChanged {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { positionChanged += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { positionChanged -= value; }
        }
#pragma warning restore 67
        /// <summary>
        /// Created in the constructor and registered with DirectSound in each SetFormat; WriteImpl
        /// waits on them.
        /// </summary>
        AutoResetEvent[] onWriteNext;

        /// <summary>
        /// Backing delegates, raised from the writing thread in WriteImpl.
        /// </summary>
        event EventHandler<TickEventArgs> tick;
        event EventHandler<TickEventArgs> positionChanged;
    }

    /// <summary>
    /// The bit positions follow the processor feature word, so a bit with no meaning has no member.
    /// </summary>
    [Flags]
    public enum CPUFeature {
        None = 0,
        /// <summary>
        /// Bit 31 does not fit in a positive int, so it has to be written with an unchecked cast,
        /// and its value is negative.
        /// </summary>
        PBE = unchecked((int)0x80000000),
        TM = 0x20000000,
        HTT = 0x10000000,
        SS = 0x08000000,
        SSE2 = 0x04000000,
        SSE = 0x02000000,
        FXSR = 0x01000000,
        MMX = 0x00800000,
        ACPI = 0x00400000,
        DS = 0x00200000,
        CLFSH = 0x00080000,
        PSN = 0x00040000,
        PSE_36 = 0x00020000,
        PAT = 0x00010000,
        CMOV = 0x00008000,
        MCA = 0x00004000,
        PGE = 0x00002000,
        MTRR = 0x00001000,
        SEP = 0x00000800,
        APIC = 0x00000200,
        CX8 = 0x00000100,
        MCE = 0x00000080,
        PAE = 0x00000040,
        MSR = 0x00000020,
        TSC = 0x00000010,
        PSE = 0x00000008,
        DE = 0x00000004,
        VME = 0x00000002,
        FPU = 0x00000001
    }

    /// <summary>
    /// Only the listed bits have members; any other bit of this word has no name.
    /// </summary>
    [Flags]
    public enum ExtendedCPUFeature {
        None = 0,
        CMPXCHG16B = 0x2000,
        CNXT_ID = 0x0400,
        TM2 = 0x0100,
        EST = 0x0080,
        DS_CPL = 0x0010,
        MONITOR = 0x0008,
        SSE3 = 0x0001
    }

    internal unsafe static partial class APIWrapper {
        /// <summary>
        /// SetLastError is set so that Marshal.GetLastWin32Error can report why the call failed.
        /// </summary>
        [DllImport("kernel32", SetLastError = true)]
        public static extern void* VirtualAlloc(IntPtr lpAddress, uint dwSize, uint flAllocationType, uint flProtect);

        /// <summary>
        /// Returns nonzero on success and zero on failure, with the reason available from the last
        /// Win32 error.
        /// </summary>
        [DllImport("kernel32", SetLastError = true)]
        public static extern int VirtualFree(IntPtr lpAddress, uint dwSize, uint dwFreeType);

        /// <summary>
        /// Returns nonzero on success and zero on failure.
        /// </summary>
        [DllImport("kernel32", SetLastError = true)]
        public static extern int SetThreadPriority(IntPtr hThread, int nPriority);

        /// <summary>
        /// GetCurrentThread returns a pseudo-handle that refers only to the calling thread. It does
        /// not need to be closed.
        /// </summary>
        [DllImport("kernel32")]
        public static extern void* GetCurrentThread();

        [DllImport("user32")]
        public static extern HWND__* GetDesktopWindow();
    }

    public enum MonauralizingMethod {
        None = 0,
        Add = 1,
        Subtract = 2,
    }

    public interface IEffector : ISingleFormat {
        int MaxInputBytes { get; }
        int MaxOutputBytes { get; }
        int InputBytes { get; }
        int OutputBytes { get; }
        void ResetParam();
        void ClearBuffer();
        void Process(IntPtr source, IntPtr destination);
    }
    public interface IErrorInfo {
        void NotifyError(Exception ex);
        Exception[] GetErrors();
        [return: MarshalAs(UnmanagedType.U1)]
        bool HasErrors();
    }

    public interface IReader : IErrorInfo {
        void Start(ManualResetEvent endOfReading);
        void Stop();
        void Close();
    }

    public interface ISingleFormat {
        PCMFormat GetFormat();
        [return: MarshalAs(UnmanagedType.U1)]
        bool IsSupported(PCMFormat format);
    }

    public interface IMultiFormat : ISingleFormat {
        void SetFormat(PCMFormat format);
    }

    public interface IWriter {
        void Start(IErrorInfo errorInfo, ManualResetEvent endOfWriting);
        void Stop();
        void Close();
        /// <summary>
        /// U1 marshals the bool as a single byte for native callers.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        bool Receive(IntPtr buffer, int bytes, TimeSpan ticks);
        void EndOfStream();
        void Flush();
        event EventHandler WritingStart;
        event EventHandler WritingStop;
    }
    public interface IPrimaryWriter : IWriter {
        event EventHandler<TickEventArgs> Tick;
        event EventHandler<TickEventArgs> PositionChanged;
    }
}
