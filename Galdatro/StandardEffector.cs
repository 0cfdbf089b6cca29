/*
 * Effector for 16-bit stereo PCM with tempo, pitch, volume and mono-downmix settings; it works one
 * section at a time in float working buffers. The constructor reserves each working buffer at its
 * largest possible size. RecalcBufferLength derives the current frame and byte counts from section
 * length, tempo and pitch, and commits only that much memory. The setters only store values, so
 * RecalcBufferLength must run after they change and before Process, which hands those counts to
 * the native SSE routine or to the managed Fire. Faster mixes faded input into the mixing buffer,
 * Slower loops the section through the fade buffer into it, and VolumeFade scales or downmixes the
 * output buffer.
 */
namespace Galdatro
{
  using System;
  using System.Runtime.InteropServices;

  /// <summary>
  /// 標準エフェクタの実装を定義します。
  /// </summary>
  public sealed partial class StandardEffector : DisposableObject, IEffector
#pragma warning disable 0612
  , ISingleFormat
#pragma warning restore 0612
  {
    /// <summary>
    /// セクションの長さの最小値を取得します (200)。
    /// </summary>
    public const int MinSectionLength = 200;
    /// <summary>
    /// セクションの長さの最大値を取得します (20,000)。
    /// </summary>
    public const int MaxSectionLength = 20000;
    /// <summary>
    /// テンポの最小値を取得します (0.1)。
    /// </summary>
    public const float MinTempo = 0.1f;
    /// <summary>
    /// テンポの最大値を取得します (10)。
    /// </summary>
    public const float MaxTempo = 10.0f;
    /// <summary>
    /// ピッチの最小値を取得します (0.5)。
    /// </summary>
    public const float MinPitch = 0.5f;
    /// <summary>
    /// ピッチの最大値を取得します (2)。
    /// </summary>
    public const float MaxPitch = 2.0f;
    /// <summary>
    /// ボリュームの最小値を取得します (0)。
    /// </summary>
    public const float MinVolume = 0;
    /// <summary>
    /// ボリュームの最大値を取得します (2)。
    /// </summary>
    public const float MaxVolume = 2.0f;
    /// <summary>
    /// Bytes in the largest section held as stereo 32-bit floats: 20,000 × 2 × 4 = 160,000. Working
    /// buffers use 8-byte float frames, twice the 4 bytes of a 16-bit stereo frame in source and
    /// destination.
    /// </summary>
    const int maxSectionBytes = MaxSectionLength * 2 * sizeof(float);

    /// <summary>
    /// SSEを使用するかどうかを判定します。
    /// </summary>
    bool usingSSE;

    /// <summary>
    /// ミキシング バッファ中のサンプル数の最大値を取得または設定します。
    /// </summary>
    int maxMixingBufferLength;
    /// <summary>
    /// ミキシング バッファのバイト数の最大値を取得または設定します。
    /// </summary>
    int maxMixingBufferBytes;
    /// <summary>
    /// ミキシング バッファのサンプル数を取得または設定します。
    /// </summary>
    int mixingBufferLength;
    /// <summary>
    /// ミキシング バッファのバイト数を取得または設定します。
    /// </summary>
    int mixingBufferBytes;
    /// <summary>
    /// ミキシング バッファを取得します。
    /// </summary>
    IntPtr mixingBuffer;
    /// <summary>
    /// フェード セクションのサンプル数を取得または設定します。
    /// </summary>
    int fadingLength;
    /// <summary>
    /// フェード セクションのバイト数を取得または設定します。
    /// </summary>
    int fadingBytes;
    /// <summary>
    /// ソロ セクションのサンプル数を取得または設定します。
    /// </summary>
    int soloLength;
    /// <summary>
    /// ソロ セクションのバイト数を取得または設定します。
    /// </summary>
    int soloBytes;
    /// <summary>
    /// フェード バッファ中のフェード セクションに相当するサンプル数の最大値を取得または設定します。
    /// </summary>
    int maxFadingBufferLength;
    /// <summary>
    /// フェード バッファ中のフェード セクションに相当するバイト数の最大値を取得または設定します。
    /// </summary>
    int maxFadingBufferBytes;
    /// <summary>
    /// フェード バッファ中のフェード セクションに相当するサンプル数を取得または設定します。
    /// </summary>
    int fadingBufferLength;
    /// <summary>
    /// フェード バッファ中のフェード セクションに相当するバイト数を取得または設定します。
    /// </summary>
    int fadingBufferBytes;
    /// <summary>
    /// フェード バッファを取得します。
    /// </summary>
    IntPtr fadingBuffer;
    /// <summary>
    /// ソロ セクション間のサンプル数を取得または設定します。
    /// </summary>
    int spacingLength;
    /// <summary>
    /// ソロ セクション間のバイト数を取得または設定します。
    /// </summary>
    int spacingBytes;
    /// <summary>
    /// 入力バッファ中のサンプル数の最大値を取得または設定します。
    /// </summary>
    int maxInputLength;
    /// <summary>
    /// 入力バッファ中のバイト数の最大値を取得または設定します。
    /// </summary>
    int maxInputBytes;
    /// <summary>
    /// 入力バッファ中のサンプル数を取得または設定します。
    /// </summary>
    int inputLength;
    /// <summary>
    /// 入力バッファ中のバイト数を取得または設定します。
    /// </summary>
    int inputBytes;
    /// <summary>
    /// 入力バッファを取得します。
    /// </summary>
    IntPtr inputBuffer;
    /// <summary>
    /// 出力バッファ中のサンプル数の最大値を取得または設定します。
    /// </summary>
    int maxOutputLength;
    /// <summary>
    /// 出力バッファ中のバイト数の最大値を取得または設定します。
    /// </summary>
    int maxOutputBytes;
    /// <summary>
    /// 出力バッファ中のサンプル数を取得または設定します。
    /// </summary>
    int outputLength;
    /// <summary>
    /// 出力バッファ中のバイト数を取得または設定します。
    /// </summary>
    int outputBytes;
    /// <summary>
    /// 出力バッファを取得します。
    /// </summary>
    IntPtr outputBuffer;
    /// <summary>
    /// 変速バッファ中のサンプル数の最大値を取得または設定します。
    /// </summary>
    int maxTransposedLength;
    /// <summary>
    /// 変速バッファ中のバイト数の最大値を取得または設定します。
    /// </summary>
    int maxTransposedBytes;
    /// <summary>
    /// 変速バッファ中のサンプル数を取得または設定します。
    /// </summary>
    int transposedLength;
    /// <summary>
    /// 変速バッファ中のバイト数を取得または設定します。
    /// </summary>
    int transposedBytes;
    /// <summary>
    /// 変速バッファを取得します。
    /// </summary>
    IntPtr transposingBuffer;
    /// <summary>
    /// 変速バッファ中のフェード セクションに相当するサンプル数を取得または設定します。
    /// </summary>
    int transposedFadingLength;
    /// <summary>
    /// 変速バッファ中のフェード セクションに相当するバイト数を取得または設定します。
    /// </summary>
    int transposedFadingBytes;
    /// <summary>
    /// セクションの長さを取得または設定します。
    /// </summary>
    int sectionLength;
    /// <summary>
    /// セクションのサイズを取得または設定します。
    /// </summary>
    int sectionBytes;
    /// <summary>
    /// テンポを取得または設定します。
    /// </summary>
    float tempo;
    /// <summary>
    /// ピッチを取得または設定します。
    /// </summary>
    float pitch;
    /// <summary>
    /// ボリュームを取得または設定します。
    /// </summary>
    float volume;
    /// <summary>
    /// モノラル化の方式を取得または設定します。
    /// </summary>
    MonauralizingMethod monauralizing;

    /// <summary>
    /// <see cref="StandardEffector" /> クラスのインスタンスを初期化します。
    /// </summary>
    public StandardEffector()
    {
      var opened = false;
      try {

        // SSE命令が使用できるかどうかを判定します。 
        // When GetCPUFeature reports SSE, Process runs the native NativeEffector.Fire path, otherwise
        // the managed Fire.
        this.usingSSE = (NativeEffector.GetCPUFeature() & CPUFeature.SSE) != 0;

        // Math.Floor gives 9 here. That differs from MaxTempo (10), so the decrement is skipped
        // and maxTempoFloor stays 9.
        var maxTempoFloor = (int)Math.Floor(9.99999985098839);
        if (maxTempoFloor == MaxTempo) {
          maxTempoFloor -= 1;
        }

        // Fade buffer capacity in stereo frames at 8 bytes each (two floats): twice the output less
        // one section, 2 × 200,000 − 20,000 at the slowest tempo = 20,000 × 19 = 380,000 frames,
        // 3,040,000 bytes.
        var maxFadingBufferLength = MaxSectionLength * 19;
        var maxFadingBufferBytes = maxFadingBufferLength * 8;
        fadingBuffer = MemoryManager.Reserve(maxFadingBufferBytes);
        this.maxFadingBufferLength = maxFadingBufferLength;
        this.maxFadingBufferBytes = maxFadingBufferBytes;

        {
          // With maxTempoFloor at 9, this is (18 × 9 + 1) × 20,000 = 3,260,000 frames, or
          // 26,080,000 bytes. The space is reserved once here; RecalcBufferLength commits only
          // part of it.
          var maxMixingBufferLength = (int)(((maxTempoFloor << 1) * 9f + 1f) * MaxSectionLength);
          var maxMixingBufferBytes = maxMixingBufferLength * 8;
          mixingBuffer = MemoryManager.Reserve(maxMixingBufferBytes);
          this.maxMixingBufferLength = maxMixingBufferLength;
          this.maxMixingBufferBytes = maxMixingBufferBytes;
        }

        // The input buffer holds one largest section: 20,000 frames, 160,000 bytes.
        maxInputLength = MaxSectionLength;
        var maxInputBytes = maxSectionBytes;
        inputBuffer = MemoryManager.Reserve(maxInputBytes);
        this.maxInputBytes = maxInputBytes;

        // 199,999 frames, or 1,599,992 bytes. The transposing buffer below is twice that, 399,998
        // frames, because transposedLength is outputLength / pitch and the lowest pitch is 0.5.
        var maxOutputLength = MaxSectionLength * 10 - 1;
        var maxOutputBytes = maxOutputLength * 8;
        outputBuffer = MemoryManager.Reserve(maxOutputBytes);
        this.maxOutputLength = maxOutputLength;
        this.maxOutputBytes = maxOutputBytes;

        var maxTransposedLength = (int)(maxOutputLength * 2.0);
        var maxTransposedBytes = maxTransposedLength * 8;
        transposingBuffer = MemoryManager.Reserve(maxTransposedBytes);
        this.maxTransposedLength = maxTransposedLength;
        this.maxTransposedBytes = maxTransposedBytes;

        // パラメータをリセットする
        ResetParam();

        // 例外が発生しなかったことを示します。 
        opened = true;
      } finally {
        // オブジェクトの初期化に失敗した場合は、
        // バッファを破棄します。 
        if (!opened) {
          // The object is disposed on failure, and DisposeImpl skips every buffer whose pointer is
          // still zero, so a failure part-way through the reservations is covered.
          Dispose(true);
        }
      }
    }

    /// <summary>
    /// 最大入力バイト数を取得します。
    /// </summary>
    /// <value>最大入力バイト数。</value>
    public int MaxInputBytes {
      get {
        ThrowIfDisposed();
        // Internal counts are float frames of 8 bytes. Shifting left by 2 and dividing by 8 halves
        // them into 16-bit stereo bytes: 160,000 becomes 80,000, which is 20,000 frames of 4
        // bytes. The next three getters use the same conversion.
        return (maxInputBytes << 2) / 8;
      }
    }

    /// <summary>
    /// 最大出力バイト数を取得します。
    /// </summary>
    /// <value>最大出力バイト数。</value>
    public int MaxOutputBytes {
      get {
        ThrowIfDisposed();
        return (maxOutputBytes << 2) / 8;
      }
    }

    /// <summary>
    /// 入力バイト数を取得します。
    /// </summary>
    /// <value>入力バイト数。</value>
    public int InputBytes {
      get {
        ThrowIfDisposed();
        return (inputBytes << 2) / 8;
      }
    }

    /// <summary>
    /// 出力バイト数を取得します。
    /// </summary>
    /// <value>出力バイト数。</value>
    public int OutputBytes {
      get {
        ThrowIfDisposed();
        return (outputBytes << 2) / 8;
      }
    }

    /// <summary>
    /// セクションの長さを取得または設定します。
    /// </summary>
    /// <value>セクションの長さ。</value>
    public int SectionLength {
      get {
        ThrowIfDisposed();
        return sectionLength;
      }
      set {
        ThrowIfDisposed();
        // The range is checked first, then the length is rounded down to a multiple of 4 frames:
        // 4,003 becomes 4,000, with sectionBytes 32,000. Both bounds are multiples of 4, so the
        // rounded value stays in range.
        if (MinSectionLength <= value && value <= MaxSectionLength) {
          var roundedLength = (value >> 2) << 2;
          this.sectionLength = roundedLength;
          this.sectionBytes = roundedLength << 3;
        } else {
          throw new ArgumentOutOfRangeException("value");
        }
      }
    }

    /// <summary>
    /// テンポを取得または設定します。
    /// </summary>
    /// <value>テンポ。</value>
    public float Tempo {
      get {
        ThrowIfDisposed();
        return tempo;
      }
      set {
        ThrowIfDisposed();
        // Both ends are inclusive, so 0.1 and 10 are accepted. The Pitch and Volume setters below
        // follow the same pattern.
        if (!(value < MinTempo) && !(MaxTempo < value)) {
          tempo = value;
        } else {
          throw new ArgumentOutOfRangeException("value");
        }
      }
    }

    /// <summary>
    /// ピッチを取得または設定します。
    /// </summary>
    /// <value>ピッチ。</value>
    public float Pitch {
      get {
        ThrowIfDisposed();
        return pitch;
      }
      set {
        ThrowIfDisposed();
        if (!(value < MinPitch) && !(MaxPitch < value)) {
          pitch = value;
        } else {
          throw new ArgumentOutOfRangeException("value");
        }
      }
    }

    /// <summary>
    /// ボリュームを取得または設定します。
    /// </summary>
    /// <value>ボリューム。</value>
    public float Volume {
      get {
        ThrowIfDisposed();
        return volume;
      }
      set {
        ThrowIfDisposed();
        if (!(value < MinVolume) && !(MaxVolume < value)) {
          volume = value;
        } else {
          throw new ArgumentOutOfRangeException("value");
        }
      }
    }

    /// <summary>
    /// モノラル化の方式を取得または設定します。
    /// </summary>
    /// <value>モノラル化の方式。</value>
    public MonauralizingMethod Monauralizing {
      get {
        ThrowIfDisposed();
        return monauralizing;
      }
      set {
        ThrowIfDisposed();
        monauralizing = value;
      }
    }

    /// <summary>
    /// エフェクタがサポートしている入力形式を取得します。
    /// </summary>
    /// <returns>入力形式。</returns>
    public PCMFormat GetFormat()
    {
      // IsSupported checks only Channels and BitsPerSample and ignores everything else in the
      // format.
      return new PCMFormat(0, sizeof(short) * 8, 2);
    }

    /// <summary>
    /// エフェクタがサポートしている入力形式であるかどうかを判定します。
    /// </summary>
    /// <param name="format">テストする形式。</param>
    /// <returns>エフェクタがサポートしている入力形式である場合は <c>true</c>、それ以外の場合は <c>false</c>。</returns>
    [return: MarshalAs(UnmanagedType.U1)]
    public bool IsSupported(PCMFormat format)
    {
      return format.Channels == 2 && format.BitsPerSample == sizeof(short) * 8;
    }

    /// <summary>
    /// すべてのパラメータを初期状態にリセットします。
    /// </summary>
    public void ResetParam()
    {
      ThrowIfDisposed();

      SectionLength = 4000;

      ThrowIfDisposed();
      Tempo = 1;

      ThrowIfDisposed();
      Pitch = 1;

      ThrowIfDisposed();
      Volume = 1;

      ThrowIfDisposed();
      Monauralizing = MonauralizingMethod.None;

      // With these defaults: input and output are 4,000 frames (32,000 bytes), soloLength is
      // 4,000, there is no fade, and the mixing buffer is one section long.
      RecalcBufferLength();
    }

    /// <summary>
    /// エフェクト処理を行います。
    /// </summary>
    /// <param name="source">エフェクトをかけるPCMデータ。</param>
    /// <param name="destination">エフェクトがかかったPCMデータ。</param>
    public unsafe void Process(IntPtr source, IntPtr destination)
    {
      ThrowIfDisposed();
      ExceptionManager.ValidateNull(source, "source");
      ExceptionManager.ValidateNull(destination, "destination");

      // The native call receives every buffer pointer and frame count as arguments. These counts
      // are the ones the last RecalcBufferLength computed, not the values the setters hold now.
      if (usingSSE) {
        // nativeコードを開始。 
        ThrowIfDisposed();
        var monauralizing = (int)this.monauralizing;

        ThrowIfDisposed();
        var volume = this.volume;

        ThrowIfDisposed();
        var pitch = this.pitch;

        ThrowIfDisposed();
        var tempo = this.tempo;

        NativeEffector.Fire(sectionLength, tempo, pitch, volume, monauralizing, (short*)source, inputLength, (float*)inputBuffer, (float*)fadingBuffer, fadingBufferLength, (float*)mixingBuffer, mixingBufferLength, fadingLength, soloLength, spacingLength, (float*)transposingBuffer, transposedLength, transposedFadingLength, (float*)outputBuffer, (short*)destination, outputLength);

        // nativeコードを終了。 
      } else {
        Fire(source, destination);
      }
    }

    /// <summary>
    /// パラメータをもとに、バッファの長さを再計算し、
    /// メモリのコミット処理などを行います。
    /// </summary>
    public void RecalcBufferLength()
    {
      ThrowIfDisposed();

      ThrowIfDisposed();

      // Fire(IEffector::Process()) で使用するバッファの現在のサイズを記憶して
      // から、
      // パラメータからバッファのサイズを算出する。 
      var oldFadingBufferBytes = fadingBufferBytes;
      var oldMixingBufferBytes = mixingBufferBytes;
      var oldInputBytes = inputBytes;
      var oldOutputBytes = outputBytes;
      var oldTransposedBytes = transposedBytes;
      inputLength = sectionLength;
      inputBytes = sectionBytes;
      // Output frames are input frames divided by tempo, rounded down to a multiple of 4. A
      // section of 4,000 gives 8,000 at tempo 0.5 and 2,000 at tempo 2.
      outputLength = (int)(inputLength / tempo) >> 2 << 2;
      outputBytes = outputLength << 3;

      if (tempo >= 1) {
        // 圧縮しているから…。 
        soloLength = (int)(outputLength / tempo) >> 2 << 2;
        soloBytes = soloLength << 3;

        // 圧縮（短く）した分、前後にフェードをかけて長らせる。 
        fadingLength = (sectionLength - soloLength) / 2;
        fadingBytes = fadingLength << 3;

        fadingBufferLength = 0;
        fadingBufferBytes = 0;
        spacingLength = 0;
        spacingBytes = 0;

        mixingBufferLength = sectionLength;
        mixingBufferBytes = sectionBytes;
      } else {
        // 伸ばしているから…。 
        fadingLength = (int)((outputLength - sectionLength) / 2 * tempo) >> 1 << 1;
        fadingBytes = fadingLength << 3;
        soloLength = ((outputLength - fadingLength) << 1) - sectionLength;
        soloBytes = soloLength << 3;
        fadingBufferLength = (fadingLength << 1) + soloLength;
        fadingBufferBytes = ((fadingLength << 1) * 8) + (soloLength * 8);

        // Spacing is negative when output is under two sections. For example, tempo 0.9 gives
        // output 4,444 and spacing −3,556, so Slower's blocks overlap in the mixing buffer.
        spacingLength = outputLength - (sectionLength << 1);
        spacingBytes = spacingLength << 3;

        // 重なるかもしれない分を倍増しているから…。 
        mixingBufferLength = (fadingLength * 2 + soloLength - sectionLength) / 2;
        var soloCount = mixingBufferLength / sectionLength + (mixingBufferLength % sectionLength == 0 ? 0 : 1);
        mixingBufferLength = (soloCount * (spacingLength + sectionLength) * 2) + sectionLength;
        mixingBufferLength += mixingBufferLength % 2;
        mixingBufferBytes = mixingBufferLength * 8;
      }

      // At output 4,000, pitch 2 gives 2,000 transposed frames and pitch 0.5 gives 8,000. The
      // count is rounded up to even, and transposedFadingLength is its distance from output: 2,000
      // or 4,000 here.
      transposedLength = (int)(outputLength / pitch);
      transposedLength += transposedLength % 2;
      transposedBytes = transposedLength * 8;
      transposedFadingLength = (outputLength >= transposedLength ? outputLength - transposedLength : transposedLength - outputLength);
      transposedFadingBytes = transposedFadingLength * 8;

      // Each buffer is given its new byte size and old minus new. That difference is positive only
      // when the buffer has shrunk since the previous call.
      var oldFadingBufferBytesSize = oldFadingBufferBytes - fadingBufferBytes;
      NativeEffector.SafeDecommit(fadingBuffer, fadingBufferBytes, oldFadingBufferBytesSize);

      var oldMixingBufferBytesSize = oldMixingBufferBytes - mixingBufferBytes;
      NativeEffector.SafeDecommit(
       mixingBuffer,
       mixingBufferBytes,
       oldMixingBufferBytesSize);

      var oldInputBytesSize = oldInputBytes - inputBytes;
      NativeEffector.SafeDecommit(
       inputBuffer,
       inputBytes,
       oldInputBytesSize);

      var oldOutputBytesSize = oldOutputBytes - outputBytes;
      NativeEffector.SafeDecommit(
       outputBuffer,
       outputBytes,
       oldOutputBytesSize);

      var oldTransposedBytesSize = oldTransposedBytes - transposedBytes;
      NativeEffector.SafeDecommit(
       transposingBuffer,
       transposedBytes,
       oldTransposedBytesSize);

      // The fade buffer is non-empty only on the tempo-below-1 path, so it is committed only
      // there.
      if (0 < fadingBufferBytes) {
        MemoryManager.Commit(
         fadingBufferBytes, fadingBuffer);
      }

      MemoryManager.Commit(
       mixingBufferBytes, mixingBuffer);
      MemoryManager.Commit(
       inputBytes, inputBuffer);
      MemoryManager.Commit(
       outputBytes, outputBuffer);
      MemoryManager.Commit(
       transposedBytes, transposingBuffer);
    }

    /// <summary>
    /// <see cref="StandardEffector" /> クラスで使用されているリソースを解放し、<see cref="StandardEffector" /> クラスの現在のインスタンスで占有されているメモリを解放できるようにします。
    /// </summary>
    /// <param name="disposing">管理されているリソースおよび管理されていないリソースを解放する場合は <c>true</c> を、管理されていないリソースだけを解放する場合は <c>false</c> を指定します。</param>
    protected sealed override void DisposeImpl(
    [MarshalAs(UnmanagedType.U1)]
    bool disposing
    )
    {
      // VirtualFree with MEM_RELEASE takes a size of 0 and frees the whole reserved region; a zero
      // return means failure. Each pointer is reset to zero so a repeated call skips it. The
      // memory is freed whatever the value of disposing.
      unsafe {
        // fadingBufferを破棄します。 
        if (fadingBuffer != IntPtr.Zero) {
          if (APIWrapper.VirtualFree(fadingBuffer, 0, MemoryManager.MEM_RELEASE) ==
           0) {
            ExceptionManager.ThrowExceptionForWin32("::VirtualFree");
          }
          fadingBuffer = IntPtr.Zero;
        }

        // mixingBufferを破棄します。 
        if (mixingBuffer != IntPtr.Zero) {
          if (APIWrapper.VirtualFree(mixingBuffer, 0, MemoryManager.MEM_RELEASE) ==
           0) {
            ExceptionManager.ThrowExceptionForWin32("::VirtualFree");
          }
          mixingBuffer = IntPtr.Zero;
        }

        // inputBufferを破棄します。 
        if (inputBuffer != IntPtr.Zero) {
          if (APIWrapper.VirtualFree(inputBuffer, 0, MemoryManager.MEM_RELEASE) ==
           0) {
            ExceptionManager.ThrowExceptionForWin32("::VirtualFree");
          }
          inputBuffer = IntPtr.Zero;
        }

        // outputBufferを破棄します。 
        if (outputBuffer != IntPtr.Zero) {
          if (APIWrapper.VirtualFree(outputBuffer, 0, MemoryManager.MEM_RELEASE) ==
           0) {
            ExceptionManager.ThrowExceptionForWin32("::VirtualFree");
          }
          outputBuffer = IntPtr.Zero;
        }

        // transposingBufferを破棄します。 
        if (transposingBuffer != IntPtr.Zero) {
          if (APIWrapper.VirtualFree(
           transposingBuffer, 0, MemoryManager.MEM_RELEASE) == 0) {
            ExceptionManager.ThrowExceptionForWin32("::VirtualFree");
          }
          transposingBuffer = IntPtr.Zero;
        }
      }
    }

    /// <summary>
    /// 入力バッファの前後にフェードをかけて、ミキシング バッファに加算します。
    /// </summary>
    unsafe void Faster()
    {
      // 入力ポインタ。 
      var source = (float*)inputBuffer;
      var destination = (float*)mixingBuffer;

      // Read and write positions advance together from frame 0, so input frame k lands on mixing
      // frame k. Using += keeps whatever the mixing buffer already holds there.
      var writtenLength = 0;
      var readLength = 0;
      var fadingLength = this.fadingLength;
      if (0 < fadingLength) {
        do {
          // Fade-in gain is writtenLength / fadingLength, rising from 0 to (fadingLength − 1) /
          // fadingLength. With 1,500 fade frames, the last one gets 1,499 / 1,500.
          var fadeFactor = 1.0f / fadingLength;
          float fadeVolume = writtenLength;

          destination[writtenLength << 1] += fadeVolume * source[readLength << 1] * fadeFactor;
          destination[(writtenLength << 1) + 1] += fadeVolume * source[(readLength << 1) + 1] * fadeFactor;

          ++writtenLength;
          ++readLength;
          fadingLength = this.fadingLength;
        } while (writtenLength < fadingLength);
      }

      var soloLength = this.soloLength;
      // Solo frames are added at full gain.
      for (var i = 0; i < soloLength; ++i) {
        destination[writtenLength << 1] += source[readLength << 1];
        destination[(writtenLength << 1) + 1] += source[(readLength << 1) + 1];

        ++writtenLength;
        ++readLength;
      }

      var fadingLength2 = this.fadingLength;
      var destinationRest = destination + (writtenLength << 1);
      var sourceRest = source + (readLength << 1);
      if (0 < fadingLength2) {
        var n = 0;
        do {
          // Fade-out gain starts at 1 (n = 0) and falls to 1 / fadingLength on the last frame. The
          // three parts cover 2 × fadingLength + soloLength input frames, which is one whole
          // section under the tempo-at-least-1 sizing.
          float fadeVolume = fadingLength2 - n;
          var fadeFactor = 1.0f / fadingLength2;
          *destinationRest += fadeVolume * *sourceRest * fadeFactor;
          *(destinationRest + 1) += fadeVolume * *(sourceRest + 1) * fadeFactor;
          destinationRest += 2;
          sourceRest += 2;
          ++n;
          fadingLength2 = this.fadingLength;
        } while (n < fadingLength2);
      }
    }

    /// <summary>
    /// 入力バッファをセクション単位で繰り返してフェード バッファを作成し、ミキシング バッファに加算します。
    /// </summary>
    unsafe void Slower()
    {
      var source = (float*)inputBuffer;
      var fadingBuffer = (float*)this.fadingBuffer;
      var destination = (float*)mixingBuffer;
      var fadingLength = this.fadingLength;

      var sectionLength = this.sectionLength;
      // Starting read offset within the section. With fadingBufferLength 12,000 and section 4,000,
      // (8,000 / 2) % 4,000 = 0, so readLength is 4,000 and wraps to 0 on the first pass.
      var readLength =
       sectionLength - (this.fadingBufferLength - sectionLength) / 2 % sectionLength;

      // フェード
      var writtenLength = 0;
      if (0 < fadingLength) {
        do {
          sectionLength = this.sectionLength;
          // readLength wraps to 0 at each section end, so the section is read cyclically. Each
          // inner pass copies only up to the next wrap.
          if (readLength == sectionLength) {
            readLength = 0;
          }

          var remainingSampleLength =
           fadingLength - writtenLength;
          var remainingSectionSampleLength =
           sectionLength - readLength;
          var availableSampleLen = Math.Min(
           remainingSampleLength, remainingSectionSampleLength);
          if (0 < availableSampleLen) {
            var count =
             (uint)availableSampleLen;
            do {
              // The gain is the same writtenLength / fadingLength as in Faster, but the result is
              // written into the fade buffer, not added.
              float sampleVolume = writtenLength;
              fadingBuffer[writtenLength << 1] =
               (source[readLength << 1]) * sampleVolume / fadingLength;
              fadingBuffer[(writtenLength << 1) + 1] =
               (source[(readLength << 1) + 1]) * sampleVolume / fadingLength;

              ++writtenLength;
              ++readLength;
              --count;
            } while (0 < count);
          }

          fadingLength = this.fadingLength;
        } while (writtenLength < fadingLength);
      }

      // ソロ
      var soloLength = this.soloLength;
      var writtenLength2 = 0;
      if (0 < soloLength) {
        do {
          sectionLength = this.sectionLength;
          if (readLength == sectionLength) {
            readLength = 0;
          }

          var remainingSampleLength = soloLength - writtenLength2;
          var remainingSectionSampleLength =
           sectionLength - readLength;
          var availableSampleLen = Math.Min(
           remainingSampleLength, remainingSectionSampleLength);
          if (0 < availableSampleLen) {
            var count =
             (uint)availableSampleLen;
            // writtenLength keeps counting across phases, so solo frames follow the fade-in in the
            // fade buffer; writtenLength2 counts only solo frames.
            writtenLength2 += availableSampleLen;
            do {
              fadingBuffer[writtenLength << 1] =
               source[readLength << 1];
              fadingBuffer[(writtenLength << 1) + 1] =
               source[(readLength << 1) + 1];

              ++writtenLength;
              ++readLength;
              --count;
            } while (0 < count);
          }

          soloLength = this.soloLength;
        } while (writtenLength2 < soloLength);
      }

      // リリース
      var fadingLength2 = fadingLength;
      var writtenLength3 = 0;
      if (0 < fadingLength2) {
        do {
          sectionLength = this.sectionLength;
          if (readLength == sectionLength) {
            readLength = 0;
          }

          var remainingSampleLength = fadingLength2 - writtenLength3;
          var remainingSectionSampleLength =
           sectionLength - readLength;
          var availableSampleLen = Math.Min(
           remainingSampleLength, remainingSectionSampleLength);

          if (0 < availableSampleLen) {
            var count =
             (uint)availableSampleLen;
            do {
              // Release gain (fadingLength − writtenLength3) / fadingLength falls from 1 to 1 /
              // fadingLength. After the three phases the fade buffer holds 2 × fadingLength +
              // soloLength frames, which is fadingBufferLength.
              fadingBuffer[writtenLength << 1] =
               (fadingLength - writtenLength3) *
                 source[readLength << 1] / fadingLength;
              fadingLength2 = this.fadingLength;
              fadingBuffer[(writtenLength << 1) + 1] =
               (fadingLength2 - writtenLength3) *
                 source[(readLength << 1) + 1] / fadingLength2;

              ++writtenLength3;
              ++writtenLength;
              ++readLength;
              --count;
            } while (0 < count);
          }

          fadingLength2 = this.fadingLength;
        } while (writtenLength3 < fadingLength2);
      }

      var fadingBufferLength = this.fadingBufferLength;
      var readLength2 = fadingBufferLength;
      sectionLength = this.sectionLength;
      var startAlign =
       ((fadingBufferLength - sectionLength) / 2) % sectionLength;

      // 末尾からstartAlign分だけ前の位置からループ。 
      startAlign =
       readLength2 - (~(((startAlign + sectionLength) - 1) / sectionLength) &
         1) * sectionLength - startAlign;

      // ミキシング
      var mixingPosition = 0;
      // Blocks of the fade buffer are copied from its end towards its start, each after the
      // previous one in the mixing buffer. For 12,000 frames, section 4,000 and spacing 0: frames
      // 8,000–12,000 go to mixing 0–4,000, then 4,000–8,000 go to 4,000–8,000, then 0–4,000 go to
      // 8,000–12,000.
      if (0 < readLength2) {
        var positionOffset = startAlign - readLength2;
        do {
          writtenLength = startAlign;
          if (startAlign < readLength2) {
            do {
              destination[mixingPosition << 1] += fadingBuffer[writtenLength << 1];
              destination[(mixingPosition << 1) + 1] += fadingBuffer[(writtenLength << 1) + 1];
              ++mixingPosition;
              ++writtenLength;
            } while (writtenLength < readLength2);
          }

          sectionLength = this.sectionLength;
          // For two full-section blocks, the two position updates net out to the previous end plus
          // spacingLength. A negative spacing therefore makes the next block overlap the last one
          // and be summed into it.
          mixingPosition = this.spacingLength + positionOffset +
            sectionLength + mixingPosition;
          readLength2 = startAlign;
          // Math.Max makes the final block start at frame 0. The loop ends once readLength2
          // reaches 0.
          startAlign = Math.Max(0, startAlign - sectionLength);
          positionOffset = startAlign - readLength2;

          mixingPosition = this.sectionLength + positionOffset +
            mixingPosition;
        } while (0 < readLength2);
      }
    }

    /// <summary>
    /// 出力バッファにボリュームとモノラル化を適用します。 
    /// </summary>
    unsafe void VolumeFade()
    {
      var outputBuffer = (float*)this.outputBuffer;

      ThrowIfDisposed();
      var volume = this.volume;

      // Add and Subtract divide volume by √2 and write the same value to both channels. With L
      // 0.5, R 0.5 and volume 1, Add gives 1.0 × 0.7071 ≈ 0.707 in each channel and Subtract gives
      // 0.
      MonauralizingMethod monauralizing = this.monauralizing;
      if (monauralizing != MonauralizingMethod.None) {
        switch (monauralizing) {
        case MonauralizingMethod.Add: {
          volume = volume / (float)Math.Sqrt(2);
          var writtenLength = 0;
          if (0 < this.outputLength) {
            do {
              var mono =
               (outputBuffer[(writtenLength << 1) + 1] +
                 outputBuffer[writtenLength << 1]) * volume;
              outputBuffer[writtenLength << 1] = mono;
              outputBuffer[(writtenLength << 1) + 1] = mono;

              ++writtenLength;
            } while (writtenLength < this.outputLength);
          }
        }
        break;

        case MonauralizingMethod.Subtract: {
          volume = volume / (float)Math.Sqrt(2);
          var writtenLength = 0;
          if (0 < this.outputLength) {
            do {
              var mono =
               (outputBuffer[writtenLength << 1] -
                 outputBuffer[(writtenLength << 1) + 1]) * volume;
              outputBuffer[writtenLength << 1] = mono;
              outputBuffer[(writtenLength << 1) + 1] = mono;

              ++writtenLength;
            } while (writtenLength < this.outputLength);
          }
        }
        break;

        // Any other value leaves the buffer unchanged, including its volume.
        default: {
          break;
        }
        }
      } else {
        // Without downmix, each channel is scaled by volume, which lies between 0 and 2.
        var writtenLength = 0;
        if (0 < this.outputLength) {
          do {
            outputBuffer[writtenLength << 1] =
             (outputBuffer[writtenLength << 1]) * volume;
            outputBuffer[(writtenLength << 1) + 1] =
             (volume) * (outputBuffer[(writtenLength << 1) + 1]);

            ++writtenLength;
          } while (writtenLength < this.outputLength);
        }
      }
    }
  }
}
