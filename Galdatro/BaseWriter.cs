/*
 * Takes PCM data pushed in through Receive, stores it in a SampleBuffer, and drains it on a
 * background thread that runs the derived WriteImpl. Start stores the error sink and the caller's
 * completion event, then starts that thread. Stop sets the breaker event and blocks until the
 * thread's finally block sets the completion event. Caller threads and the writing thread share
 * endOfWriting and endOfStreamCalled, and these are read and written under AutoLock(this).
 * SetFormat is refused while a writing thread is running.
 */
namespace Galdatro
{
  using System;
  using System.Runtime.CompilerServices;
  using System.Runtime.InteropServices;
  using System.Threading;

  /// <summary>
  /// ライターのプロトタイプを定義します。
  /// </summary>
  public abstract class BaseWriter : DisposableObject, IWriter, IMultiFormat
  {
    /// <summary>
    /// エラー情報を取得します。
    /// </summary>
    /// <value>エラー情報。</value>
    IErrorInfo errorInfo;
    /// <summary>
    /// 書き込みスレッドの終了を通知します。
    /// </summary>
    ManualResetEvent endOfWriting;
    /// <summary>
    /// 書き込みスレッドの中断要求を通知します。
    /// </summary>
    ManualResetEvent breaker;
    /// <summary>
    /// 書き込みバッファを取得します。
    /// </summary>
    SampleBuffer writingBuffer;
    /// <summary>
    /// ストリームの終端を通知されていれば true。それ以外は false。
    /// </summary>
    bool endOfStreamCalled;
    /// <summary>
    /// PCM形式に関する情報を取得または設定します。
    /// </summary>
    PCMFormat format;
    /// <summary>
    /// 書き込み開始イベントのハンドラを取得または設定します。
    /// </summary>
    EventHandler writingStart;
    /// <summary>
    /// 書き込み停止イベントのハンドラを取得または設定します。
    /// </summary>
    EventHandler writingStop;

    /// <summary>
    /// 入力バッファのバイト数の最大値を取得します。
    /// </summary>
    /// <value>入力バッファのバイト数の最大値。</value>
    public abstract int MaxInputBytes { get; }

    [return: MarshalAs(UnmanagedType.U1)]
    public abstract bool IsSupported(PCMFormat format);

    /// <summary>
    /// <see cref="BaseWriter" /> クラスのインスタンスを初期化します。
    /// </summary>
    protected BaseWriter()
    {
      // If any step below throws, the finally block disposes the partly built object before the
      // exception leaves the constructor.
      var ctorSuccess = false;
      try {
        breaker = new ManualResetEvent(false);
        {
          // MaxInputBytes is abstract, so this call reaches the derived override before the
          // derived constructor body has run. That override must not rely on state set there.
          var maxInputBytes = MaxInputBytes;
          writingBuffer = SampleBuffer.Create(0, maxInputBytes, -1);
        }
        ctorSuccess = true;
      } finally {
        if (!ctorSuccess) {
          Dispose(true);
        }
      }
    }

    /// <summary>
    /// ライターがサポートしている入力形式を取得します。
    /// </summary>
    /// <returns>入力形式。</returns>
    public virtual PCMFormat GetFormat()
    {
      ThrowIfDisposed();
      return this.format;
    }

    /// <summary>
    /// ライターにサポートされている入力形式を設定します。
    /// </summary>
    /// <param name="format">サポートされている入力形式。</param>
    public virtual void SetFormat(PCMFormat format)
    {
      ThrowIfDisposed();
      using (new AutoLock(this)) {
        if (this.endOfWriting != null) {
          ExceptionManager.ThrowInvalidOperation("再生中はフォーマットを変更できません。");
        }
      }

      if (!IsSupported(format)) {
        ExceptionManager.ThrowArgument("指定されたフォーマットはサポートされていません。", "format");
      }

      this.format = format;
    }

    public virtual void Start(IErrorInfo errorInfo, ManualResetEvent endOfWriting)
    {
      ThrowIfDisposed();
      ExceptionManager.ValidateNull(errorInfo, "errorInfo");
      ExceptionManager.ValidateNull(endOfWriting, "endOfWriting");

      using (new AutoLock(this)) {
        // A Start while a thread is still running returns without error and keeps the earlier
        // errorInfo and event.
        if (this.endOfWriting != null) {
          return;
        }

        this.errorInfo = errorInfo;
        this.endOfWriting = endOfWriting;
        this.endOfStreamCalled = false;

        try {
          breaker.Reset();
          var thread =
           new Thread(WritingThreadProc);
          // A background thread does not keep the process alive at exit.
          thread.IsBackground = true;
          thread.Name = "writerWorkingThread";
          thread.Start();
        } catch (Exception) {
          // If the thread fails to start, the field is cleared so that a later Start can try again
          // and SetFormat does not refuse as though writing were under way.
          this.endOfWriting = null;
          throw;
        }
      }
    }

    public virtual void Stop()
    {
      ThrowIfDisposed();

      ManualResetEvent endOfWriting;
      // The handle is copied under the lock and waited on outside it, because the writing thread's
      // finally block must itself enter AutoLock(this) before it can set the event.
      using (new AutoLock(this)) {
        endOfWriting = this.endOfWriting;
      }

      if (endOfWriting != null) {
        breaker.Set();
        endOfWriting.WaitOne();
        breaker.Reset();
      }
    }

    public virtual void Close()
    {
      this.Dispose();
    }

    [return: MarshalAs(UnmanagedType.U1)]
    public virtual bool Receive(IntPtr buffer, int bytes, TimeSpan ticks)
    {
      ThrowIfDisposed();

      // Receive does not block: it returns false without writing when TryAcquireWriterLock fails,
      // and the caller decides whether to retry.
      if (writingBuffer.TryAcquireWriterLock()) {
        try {
          writingBuffer.Write(buffer, bytes, ticks);
          return true;
        } finally {
          writingBuffer.ReleaseWriterLock();
        }
      } else {
        return false;
      }
    }

    public virtual void EndOfStream()
    {
      ThrowIfDisposed();

      using (new AutoLock(this)) {
        // Receive does not block: it returns false without writing when TryAcquireWriterLock
        // fails, and the caller decides whether to retry.
        endOfStreamCalled = true;
      }
    }

    public virtual void Flush()
    {
      ThrowIfDisposed();
      writingBuffer.Clear();
    }

    protected override void DisposeImpl([MarshalAs(UnmanagedType.U1)] bool disposing)
    {
      if (disposing) {
        var writingBuffer = this.writingBuffer;
        if (writingBuffer != null) {
          writingBuffer.Dispose();
          this.writingBuffer = null;
        }

        var breaker = this.breaker;
        if (breaker != null) {
          breaker.Close();
          this.breaker = null;
        }
      }
    }

    /// <summary>
    /// Stop sets this event and then waits on endOfWriting, which is set only after WriteImpl
    /// returns. A WriteImpl loop that never checks the breaker keeps Stop waiting.
    /// </summary>
    protected ManualResetEvent GetBreaker()
    {
      return this.breaker;
    }

    protected SampleBuffer GetBuffer()
    {
      return this.writingBuffer;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    protected bool HasEndOfStreamCalled()
    {
      bool endOfStreamCalled;
      using (new AutoLock(this)) {
        endOfStreamCalled = this.endOfStreamCalled;
      }

      return endOfStreamCalled;
    }

    /// <summary>
    /// 再生中スレッドの振る舞いを定義します。
    /// </summary>
    void WritingThreadProc()
    {
      try {
        unsafe {
          // 優先度を上げます。 
          const int THREAD_PRIORITY_TIME_CRITICAL = 15;
          // SetThreadPriority returns zero on failure. The exception thrown then is caught below
          // and reported like any WriteImpl failure.
          var thisHandle = new IntPtr(APIWrapper.GetCurrentThread());
          if (APIWrapper.SetThreadPriority(thisHandle, THREAD_PRIORITY_TIME_CRITICAL) == 0) {
            ExceptionManager.ThrowExceptionForWin32("SetThreadPriority");
          }

          WriteImpl();
        }
      } catch (Exception error) {
        // Errors go to the errorInfo given to Start rather than being rethrown, because an
        // unhandled exception on this thread would end the process.
        errorInfo.NotifyError(error);
      } finally {
        using (new AutoLock(this)) {
          // Leftover samples are discarded so the next Start does not play stale data; this comes
          // first, because the writer may be disposed as soon as endOfWriting is signalled.
          writingBuffer.Clear();
          endOfWriting.Set();
          endOfWriting = null;
        }
      }
    }

    protected abstract void WriteImpl();

    public virtual event EventHandler WritingStart {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add {
        // Synchronized accessors lock on the instance, so concurrent subscribers cannot lose each
        // other's handlers.
        writingStart = (EventHandler)Delegate.Combine(writingStart, value);
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove {
        writingStart = (EventHandler)Delegate.Remove(writingStart, value);
      }
    }

    [SpecialName]
    protected virtual void raise_WritingStart(
    object sender,
    EventArgs e
    )
    {
      // Copying the delegate to a local keeps a concurrent remove from making it null between the
      // check and the call.
      var eventHandler = writingStart;
      if (eventHandler != null) {
        eventHandler(sender, e);
      }
    }

    public virtual event EventHandler WritingStop {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add {
        writingStop = (EventHandler)Delegate.Combine(writingStop, value);
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove {
        writingStop = (EventHandler)Delegate.Remove(writingStop, value);
      }
    }

    [SpecialName]
    protected virtual void raise_WritingStop(
    object sender,
    EventArgs e
    )
    {
      var eventHandler = writingStop;
      if (eventHandler != null) {
        eventHandler(sender, e);
      }
    }
  }
}
