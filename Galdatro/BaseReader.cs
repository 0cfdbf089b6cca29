/*
 * Runs an audio pipeline. A reader thread starts the attached writers, calls the derived class's
 * OnStartReading, and launches an effector thread that keeps pushing samples from a shared reading
 * buffer through a chain of effectors and out to the writers. The constructor links the chain so
 * that each effector reads the previous one's output buffer, and the first one reads the reading
 * buffer that derived classes reach through GetBuffer. Start, Stop and both threads coordinate
 * through two manual-reset events and the caller's endOfReading event, which the reader thread
 * signals once everything has stopped. Exceptions raised on either thread are collected in
 * errorList and are not thrown to the caller.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;

namespace Galdatro
{
    public abstract partial class BaseReader : DisposableObject, IReader, ISingleFormat
    {
        /// <summary>
        /// Set only by NotifyOpened; Start throws until a derived class has set it.
        /// </summary>
        private bool opened;
        /// <summary>
        /// Effector chain in processing order; the last entry delivers samples to the writers.
        /// </summary>
        private EffectorInfo[] effectors;
        /// <summary>
        /// Every attached writer, including the primary one; guarded by locking on the list itself.
        /// </summary>
        private List<WriterInfo> writerList;
        /// <summary>
        /// Kept so that DetachWriter can refuse to remove it and so that the video renderer can be
        /// bound to it.
        /// </summary>
        private IPrimaryWriter primaryWriter;
        private PCMFormat format;
        private SampleBuffer readingBuffer;
        /// <summary>
        /// Non-null only while a read run is in progress, so it doubles as Start's "already
        /// running" guard; ReadImpl signals it and clears it at the end.
        /// </summary>
        private ManualResetEvent endOfReading;
        private List<Exception> errorList;
        /// <summary>
        /// When set, DoEffect exits only after no effector has samples left (a draining stop). The
        /// constructor leaves it signaled, Start resets it, and ReadImpl's finally block and Stop
        /// set it again.
        /// </summary>
        private ManualResetEvent breaker;
        /// <summary>
        /// Set only by Stop. It makes both worker loops exit at once without draining, and Stop
        /// resets it after the run ends.
        /// </summary>
        private ManualResetEvent userBreaker;
        /// <summary>
        /// True from the moment ReadImpl starts the writers until its finally block; AttachWriter
        /// uses it to start late writers immediately.
        /// </summary>
        private bool writingNow;
        private ReaderMetadata metadata;
        private MyVideoRenderer videoRenderer;

        /// <summary>
        /// Called on the reader thread after every attached writer has been started.
        /// </summary>
        protected abstract void OnStartReading();
        /// <summary>
        /// Called only if OnStartReading returned without throwing, and only after the effector
        /// thread has finished.
        /// </summary>
        protected abstract void OnStopReading();
        /// <summary>
        /// Called by Seek, which then throws away buffered samples from the old position.
        /// </summary>
        protected abstract void OnSeek(TimeSpan seekTo);

        /// <summary>指定した条件に従って初期化を行います。</summary>
        protected BaseReader(IEffector[] effectors, IPrimaryWriter writer, PCMFormat format)
        {
            // If any validation or allocation below throws, the finally block disposes the partly
            // built object before the exception propagates.
            bool succeeded = false;

            try
            {
                ExceptionManager.ValidateNull(effectors, "effectors");
                ExceptionManager.ValidateNull(writer, "writer");

                // エフェクタが null なら例外
                foreach (IEffector eff in effectors)
                {
                    if (eff == null)
                        ExceptionManager.ThrowArgument("{0} の１つ以上の要素が null です。", "effectors");

                    // Every effector must accept the reader's format; effectors that support
                    // several formats are switched to it.
                    if (!eff.IsSupported(format))
                        ExceptionManager.ThrowArgument("{0} の１つ以上の要素が、リーダで使用するフォーマットをサポートしていません。", "effectors");

                    // PCMF の設定し直しが必要だったら行う。
                    if (eff is IMultiFormat)
                    {
                        ((IMultiFormat)eff).SetFormat(format);
                    }
                }

                // From here on, fields are assigned only after every effector has passed
                // validation.
                primaryWriter = writer;
                this.format = format;
                this.effectors = new EffectorInfo[effectors.Length];
                this.writerList = new List<WriterInfo>();
                this.errorList = new List<Exception>();
                this.writingNow = false;
                this.metadata = new ReaderMetadata();

                // どっちかは非シグナル状態ね
                this.breaker = new ManualResetEvent(true);
                this.userBreaker = new ManualResetEvent(false);

                // バッファを作る。
                this.readingBuffer = SampleBuffer.Create(0, effectors[0].MaxInputBytes, format.AvgBytesPerSec);

                SampleBuffer inBuf;
                int max = effectors.Length;
                // With three effectors A, B and C: A reads readingBuffer and is given B as its
                // successor, B reads A's OutputBuffer with successor C, and C reads B's output and
                // has no successor. A single effector takes the else branch and reads
                // readingBuffer.
                for (int i = 0; i < max; i++)
                {
                    if (i < max - 1)
                    {
                        // 入力はリーダから、出力はeffectors[i+1]から
                        if (i > 0)
                            inBuf = this.effectors[i - 1].OutputBuffer;
                        else
                            inBuf = this.readingBuffer;

                        this.effectors[i] = new EffectorInfo(effectors[i], effectors[i + 1], inBuf);
                    }
                    else
                    {
                        // 入力はeffectors[i-1]、出力はnull固定
                        if (i > 0)
                            inBuf = this.effectors[i - 1].OutputBuffer;
                        else
                            inBuf = this.readingBuffer;

                        this.effectors[i] = new EffectorInfo(effectors[i], inBuf);
                    }
                }

                // Goes through AttachWriter, so the primary writer sits in writerList and gets the
                // reader's format like any other writer.
                AttachWriter(writer);

                succeeded = true;
            }
            finally
            {
                if (!succeeded)
                    Dispose(true);
            }
        }

        /// <summary>
        /// Leaves every field null; the null checks in DisposeImpl let such an instance be
        /// disposed.
        /// </summary>
        protected BaseReader()
        {
            // なにもしません
        }

        /// <summary>リーダがファイルを開いているかどうかの状態を取得します。</summary>
        public bool IsOpened
        {
            get
            {
                // Locking on this guards opened and endOfReading.
                using (AutoLock al = new AutoLock(this))
                {
                    return this.opened;
                }
            }
        }
        /// <summary>リーダの情報を取得します。</summary>
        public ReaderMetadata Metadata
        {
            get
            {
                ThrowIfDisposed();
                // Returns the current object itself; SetMetadata can replace it at any time.
                using (AutoLock al = new AutoLock(this.metadata))
                {
                    return this.metadata;
                }
            }
        }

        /// <summary>リーダの利用中に発生したエラーを表す例外を保持します。</summary>
        public virtual void NotifyError(Exception ex)
        {
            ThrowIfDisposed();

            ExceptionManager.ValidateNull(ex, "ex");
            // Errors from both worker threads gather here until the next Start clears the list;
            // ReadImpl stops as soon as the list is non-empty.
            using (AutoLock al = new AutoLock(this.errorList))
            {
                this.errorList.Add(ex);
            }
        }
        /// <summary>リーダ側で利用中に発生したエラーを表す例外のリストを取得します。</summary>
        public virtual Exception[] GetErrors()
        {
            ThrowIfDisposed();

            using (AutoLock al = new AutoLock(this.errorList))
            {
                // Returns a snapshot, so later errors do not change an array already handed out.
                return this.errorList.ToArray();
            }
        }
        /// <summary>リーダ側で例外が発生したかどうかを表す値を取得します。</summary>
        public virtual bool HasErrors()
        {
            ThrowIfDisposed();

            using (AutoLock al = new AutoLock(this.errorList))
            {
                return this.errorList.Count > 0;
            }
        }

        /// <summary>リーダが扱う PCM フォーマットを取得します。</summary>
        public virtual PCMFormat GetFormat()
        {
            ThrowIfDisposed();
            return this.format;
        }

        /// <summary>指定の PCM フォーマットを使用するかどうかを確認します。</summary>
        public virtual bool IsSupported(PCMFormat format)
        {
            ThrowIfDisposed();
            // True only for a format equal to the one given to the constructor.
            return this.format.Equals(format);
        }

        /// <summary>読み取りを開始します。</summary>
        public virtual void Start(ManualResetEvent endOfReading)
        {
            ThrowIfDisposed();

            ExceptionManager.ValidateNull(endOfReading, "endOfReading");

            using (AutoLock al = new AutoLock(this))
            {
                using (AutoLock al2 = new AutoLock(this))
                {
                    if (this.opened == false)
                    {
                        ExceptionManager.ThrowInvalidOperation("ファイルが開かれていません。");
                    }
                }

                // If a run is already in progress, the call does nothing and the passed event is
                // not tied to any run.
                if (this.endOfReading == null)
                {
                    this.endOfReading = endOfReading;

                    try
                    {
                        // Errors from the previous run are discarded.
                        errorList.Clear();
                        // Must be non-signaled before the effector thread starts, otherwise
                        // DoEffect could treat an empty chain as finished and exit at once.
                        this.breaker.Reset();
                        // ReadImpl runs in the background, so Start returns immediately; the
                        // caller learns of completion through endOfReading.
                        Thread thr = new Thread(ReadImpl);
                        thr.IsBackground = true;
                        thr.Name = "readerWorkingThread";
                        thr.Start();

                        if (this.videoRenderer != null)
                            this.videoRenderer.Start();
                    }
                    catch (Exception)
                    {
                        // Clearing the field lets a later Start try again after a failure here.
                        this.endOfReading = null;
                        throw;
                    }
                }
            }
        }
        /// <summary>読み取りを停止します。</summary>
        public virtual void Stop()
        {
            ThrowIfDisposed();
            // Stop blocks until the run has fully ended. If nothing is running, it only stops the
            // video renderer.
            ManualResetEvent endOfReading;

            using (AutoLock al = new AutoLock(this))
            {
                // Copied under the lock because ReadImpl sets the field to null as it finishes.
                endOfReading = this.endOfReading;
            }

            if (endOfReading != null)
            {
                // Setting both events makes DoEffect and ReadImpl leave their loops without
                // draining. userBreaker is reset only after ReadImpl has signaled, so the next
                // Start is not cut short.
                this.breaker.Set();
                this.userBreaker.Set();
                endOfReading.WaitOne();
                this.userBreaker.Reset();
            }

            if (this.videoRenderer != null)
                this.videoRenderer.Stop();
        }

        /// <summary>リーダとアタッチとしたライタをデタッチし、ファイルを閉じます。</summary>
        public virtual void Close()
        {
            if (this != null)
            {
                // Closing is the same as disposing, which stops and disposes the attached writers.
                this.Dispose();
            }
        }

        /// <summary>リーダをシークさせます。</summary>
        public void Seek(TimeSpan seekTo)
        {
            ThrowIfDisposed();

            ThrowIfDisposed();
            ReaderMetadata metadata;
            using (AutoLock al = new AutoLock(this.metadata))
            {
                metadata = this.metadata;
            }
            // A source that cannot seek makes this throw through ExceptionManager.
            if (metadata.Seekable)
            {
                if (this.videoRenderer != null)
                    this.videoRenderer.Seek(seekTo);

                // The video renderer and the derived source are moved first. Then stale samples
                // are cleared from the reading buffer, every effector and every writer, so nothing
                // from the old position reaches the output.
                this.OnSeek(seekTo);

                // The buffer is cleared, the thread yields its time slice, and the buffer is
                // cleared again, so samples added by other threads in between are also dropped.
                this.readingBuffer.Clear();
                Thread.Sleep(0);
                this.readingBuffer.Clear();

                foreach (EffectorInfo ei in this.effectors)
                    ei.Clear();

                using (AutoLock al = new AutoLock(writerList))
                {
                    foreach (WriterInfo writer in writerList)
                    {
                        writer.Writer.Flush();
                    }
                }
            }
            else
            {
                ExceptionManager.ThrowInvalidOperation("現在のストリームは、シークをサポートしていません。");
            }
        }

        /// <summary>指定されたライタをアタッチします。読み取り中であれば、すぐに開始します。</summary>
        public void AttachWriter(IWriter writer)
        {
            ThrowIfDisposed();
            ExceptionManager.ValidateNull(writer, "writer");

            // マルチフォーマットのライタは、リーダのフォーマットに合わせる。
            if (writer is IMultiFormat)
                ((IMultiFormat)writer).SetFormat(this.format);

            // A writer added while writingNow is false is started by the next ReadImpl run. The
            // effector thread picks it up the next time it re-reads writerList.
            using (AutoLock al = new AutoLock(this.writerList))
            {
                // WriterInfo holds the EndOfWriting event that the writer is started with and that
                // the worker threads poll.
                WriterInfo info = new WriterInfo(writer);
                this.writerList.Add(info);
                if (this.writingNow)
                    writer.Start(this, info.EndOfWriting);
            }
        }

        /// <summary>指定されたライタとアタッチしている場合、デタッチします。</summary>
        public void DetachWriter(IWriter writer)
        {
            // For a non-null writer, the first matching entry is stopped, disposed and removed; an
            // unknown writer or the primary writer makes the call throw. For null, every entry,
            // the primary included, is stopped and disposed; DisposeImpl calls it this way.
            ThrowIfDisposed();

            using (AutoLock al = new AutoLock(this.writerList))
            {
                if (writer != null)
                {
                    if (writer != primaryWriter)
                    {
                        for (int i = 0; i < writerList.Count; i++)
                        {
                            WriterInfo info = writerList[i];

                            if (info.Writer == writer)
                            {
                                // え、いた。消すわ
                                info.Writer.Stop();

                                if (info != null)
                                    info.Dispose();

                                writerList.RemoveAt(i);
                                return;
                            }
                        }

                        ExceptionManager.ThrowArgument("指定された {0} は接続されていません。", "writer");
                    }
                    else
                    {
                        ExceptionManager.ThrowArgument("指定された {0} は、プライマリ ライタとして登録されています。", "writer");
                    }
                }
                else
                {
                    foreach (WriterInfo info in writerList)
                    {
                        info.Writer.Stop();

                        if (info != null)
                            info.Dispose();
                    }
                }
            }
        }

        /// <summary>アンマネージドおよびマネージド リソースを解放するか、アンマネージド リソースを解放します。</summary>
        protected override void DisposeImpl([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
        {
            // Resources are released in order: writers, then effectors, the reading buffer, both
            // events and the video renderer. Each field is set to null, so a repeated call skips
            // what is already released.
            if (disposing)
            {
                // writerList が有効なら DetachWriter(null) する。
                if (this.writerList != null)
                    DetachWriter(null);

                EffectorInfo[] eis = this.effectors;
                if (eis != null)
                {
                    foreach (EffectorInfo ei in eis)
                    {
                        if (ei != null)
                            ei.Dispose();
                    }
                    this.effectors = null;
                }

                // readingBuffer 
                SampleBuffer buf = this.readingBuffer;
                if (buf != null)
                {
                    buf.Dispose();
                    this.readingBuffer = null;
                }

                ManualResetEvent mre = this.userBreaker;
                if (mre != null)
                {
                    mre.Close();
                    this.userBreaker = null;
                }

                mre = this.breaker;
                if (mre != null)
                {
                    mre.Close();
                    this.breaker = null;
                }

                MyVideoRenderer mvr = this.videoRenderer;
                if (mvr != null)
                {
                    mvr.Dispose();
                    this.videoRenderer = null;
                }
            }
        }

        /// <summary>オープンしたことを設定します。</summary>
        protected void NotifyOpened()
        {
            // Derived classes call this once their source is open; Start refuses to run before
            // that.
            using (AutoLock al = new AutoLock(this))
            {
                opened = true;
            }
        }

        /// <summary>BreakEvent を取得します。</summary>
        protected ManualResetEvent GetBreaker()
        {
            // The same event that ReadImpl sets when a run ends and Stop sets to break a run.
            return this.breaker;
        }
        /// <summary>リーダの読み込みバッファを取得します。</summary>
        protected SampleBuffer GetBuffer()
        {
            // The buffer the first effector reads from.
            return this.readingBuffer;
        }

        /// <summary>リーダの情報を更新します。</summary>
        protected void SetMetadata(ReaderMetadata data)
        {
            ExceptionManager.ValidateNull(data, "data");

            // Raises MetadataChanged with the new object while the lock is held, on the calling
            // thread.
            using (AutoLock al = new AutoLock(this.metadata))
            {
                this.metadata = data;

                if (this.MetadataChanged != null)
                    this.MetadataChanged(this, new SingleParamEventArgs<ReaderMetadata>(data));
            }
        }

        public event EventHandler<SingleParamEventArgs<ReaderMetadata>> MetadataChanged;

        protected void SetupVideoRenderer(string filePath)
        {
            // Once created, the renderer is started, stopped and moved by Start, Stop and Seek
            // together with the audio.
            this.videoRenderer = new MyVideoRenderer(filePath, primaryWriter);
        }

        /// <summary>
        /// Runs on the effector thread. Each pass lets every effector process, then hands the final
        /// output to the writers that are still live. The flag b records whether any work happened,
        /// which decides between yielding (0 ms) and idling (10 ms).
        /// </summary>
        private void DoEffect()
        {
            WriterInfo[] pwInfos = null;
            bool b;
            DateTime procStart = DateTime.Now;
            TimeSpan processTime = TimeSpan.Zero;

            try
            {
                while (!userBreaker.WaitOne(0, false))
                {
                    if (breaker.WaitOne(0, false))
                    {
                        // On a draining stop the loop continues while any effector still reports
                        // pending samples, so buffered audio is flushed before exit.
                        bool brk = true;

                        // (1) エフェクタの処理（すべての入力が終了している場合を含む）が残ってないか
                        foreach (EffectorInfo ei in this.effectors)
                        {
                            if (ei.HasMoreSamples())
                            {
                                brk = false;
                                break;
                            }
                        }

                        if (brk == true)
                            break;
                    }

                    DateTime currentTime = DateTime.Now;

                    // すべてのエフェクタ処理
                    b = false;
                    foreach (EffectorInfo ei in this.effectors)
                        b = ei.Process() || b;

                    using (AutoLock al = new AutoLock(this.writerList))
                    {
                        // （pwInfos != null のとき）新規追加したライタが EOF 状態
                        // （pwInfos == null のとき）初回
                        if ((pwInfos == null) || (pwInfos.Length == 0))
                            pwInfos = writerList.ToArray();

                        // 最終エフェクタに渡すライタ・バッファのリストを設定する
                        List<WriterInfo> wi = new List<WriterInfo>();
                        foreach (WriterInfo info in pwInfos)
                        {
                            // A candidate is skipped if it has been detached or its EndOfWriting
                            // is already signaled.
                            if ((writerList.Contains(info)) &&
                                (info.EndOfWriting.WaitOne(0, false) == false))
                            {
                                wi.Add(info);
                            }
                        }
                        // 戻り値とリストの数が異なっていたら、処理継続中。
                        pwInfos = effectors[effectors.Length - 1].Process(wi.ToArray());
                        // For example, if two writers are passed and one comes back, b becomes
                        // true and the next pass offers only that one writer.
                        b = b || ((pwInfos != null) && (pwInfos.Length < wi.Count));
                    }

                    // Counts only processing time, not the sleep.
                    processTime += DateTime.Now - currentTime;

                    // なにも実行されてないときは、待機する。
                    Thread.Sleep(b ? 0 : 10);
                }

                // 登録されているライタに EOF 通知
                using (AutoLock al = new AutoLock(this.writerList))
                {
                    // Reached after either kind of loop exit, so every attached writer is told the
                    // stream has ended.
                    foreach (WriterInfo info in writerList)
                    {
                        info.Writer.EndOfStream();
                    }
                }
            }
            catch (Exception ex)
            {
                // Recorded rather than rethrown; the reader thread sees the error and ends the
                // run.
                NotifyError(ex);
            }
            finally
            {
                // Used only for the debug timing output below.
                TimeSpan threadAlive = DateTime.Now - procStart;

                Debug.WriteLine(string.Format("Thread Time = {0}sec", 
                    (int)threadAlive.TotalSeconds));
                Debug.WriteLine(string.Format("Processing Time = {0}sec", 
                    (int)processTime.TotalSeconds));
            }
        }

        /// <summary>
        /// Runs on the reader thread. It starts the writers, opens the source through
        /// OnStartReading, launches DoEffect, then polls until the run should end, and always
        /// cleans up in the finally block.
        /// </summary>
        private void ReadImpl()
        {
            bool opened = false;    // OnStartReading は呼ばれた？
            Thread effThr = null;

            try
            {
                // ライタをスレッドを起動して開始する
                using (AutoLock al = new AutoLock(this.writerList))
                {
                    foreach (WriterInfo info in writerList)
                    {
                        // 前回動かしてたかもしれないので、非シグナルに戻しておく
                        info.EndOfWriting.Reset();
                        info.Writer.Start(this, info.EndOfWriting);
                    }
                    this.writingNow = true;
                }

                OnStartReading();
                opened = true;

                // エフェクタはマルチスレッドで駆動するぞぉ
                effThr = new Thread(DoEffect);
                effThr.IsBackground = true;
                effThr.Name = "effectorsThread";
                effThr.Start();

                // Polls every 100 ms. It exits when Stop sets userBreaker, when every writer has
                // signaled EndOfWriting, or when any error has been recorded. With no writers
                // attached, b stays true and the loop exits on the first pass.
                while (!userBreaker.WaitOne(0, false))
                {
                    bool b = true;
                    using (AutoLock al = new AutoLock(this.writerList))
                    {
                        foreach (WriterInfo info in writerList)
                        {
                            if (info.EndOfWriting.WaitOne(0, false) == false)
                            {
                                b = false;
                                break;
                            }
                        }
                    }
                    using (AutoLock al = new AutoLock(errorList))
                    {
                        if (b || (errorList.Count > 0))
                        {
                            // すべてのライタが終了する、
                            // またはエラーが発生していたら
                            break;
                        }
                    }

                    Thread.Sleep(100);
                }
            }
            catch (Exception ex)
            {
                NotifyError(ex);
            }
            finally
            {
                // Lets DoEffect drain the remaining samples and exit, unless userBreaker already
                // forced it out.
                breaker.Set();

                using (AutoLock al = new AutoLock(this.writerList))
                {
                    this.writingNow = false;

                    // Writers are stopped while writingNow is cleared under the same lock, so
                    // AttachWriter cannot start a writer in between.
                    foreach (WriterInfo info in this.writerList)
                    {
                        info.Writer.Stop();
                    }
                }

                // Effector は Reader が停止する前に実行スレッドが停止する必要がある。
                if (effThr != null)
                    effThr.Join();

                // OnStartReading が呼び出される前に、なんらかのエラーで停止し
                // ている可能性がある
                if (opened)
                    OnStopReading();

                using (AutoLock al = new AutoLock(this))
                {
                    // Wakes Stop or the caller, and clearing the field allows the next Start.
                    this.endOfReading.Set();
                    this.endOfReading = null;
                }
            }
        }
    }
}
