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
            get { ThrowIfDisposed(); return 70560; }
        }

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

        float tempo;

        [return: MarshalAs(UnmanagedType.U1)]
        public sealed override bool IsSupported(PCMFormat format) {
            ThrowIfDisposed();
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

        IDirectSound8* directSound;
        IDirectSoundBuffer* primaryBuffer;
        IDirectSoundBuffer8* soundBuffer;
        IDirectSoundNotify* notifier;

        /// <summary>
        /// Releases the per-buffer objects first, then the primary buffer, and finally the
        /// DirectSound device that created them. The base cleanup runs in the finally block, so it
        /// still happens if a release throws.
        /// </summary>
        protected sealed override void DisposeImpl([MarshalAs(UnmanagedType.U1)] bool disposing) {
            try {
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

        public event EventHandler<TickEventArgs> PositionChanged {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { positionChanged += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { positionChanged -= value; }
        }
#pragma warning restore 67
        AutoResetEvent[] onWriteNext;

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

    [Flags]
    public enum ExtendedCPUFeature {
        None = 0,
        CMPXCHG16B = 0x1000,
        CNXT_ID = 0x0400,
        TM2 = 0x0100,
        EST = 0x0080,
        DS_CPL = 0x0010,
        MONITOR = 0x0008,
        SSE3 = 0x0001
    }

    internal unsafe static class APIWrapper {
        /// <summary>
        /// SetLastError is set so that Marshal.GetLastWin32Error can report why the call failed.
        /// </summary>
        [DllImport("kernel32", SetLastError = true)]
        public static extern void* VirtualAlloc(IntPtr lpAddress, uint dwSize, uint flAllocationType, uint flProtect);

        [DllImport("kernel32", SetLastError = true)]
        public static extern int VirtualFree(IntPtr lpAddress, uint dwSize, uint dwFreeType);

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

    public interface IEffector {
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
