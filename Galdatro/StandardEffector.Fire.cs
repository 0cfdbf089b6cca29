/*
 * Runs the managed effect chain on one section of interleaved 16-bit stereo audio, and provides
 * the entry points of its native counterpart. Fire widens the source samples to floats in
 * inputBuffer and calls Faster or Slower depending on tempo. Transpose then resamples the first
 * outputLength frames of the mixing buffer into outputBuffer, and VolumeFade runs before the
 * result is clamped back to 16 bits. Mixing-buffer frames beyond outputLength are carried to its
 * start for the next call. All buffers hold frames of two interleaved floats, left at index i << 1
 * and right at (i << 1) + 1.
 */
namespace Galdatro
{
  using System;

  public sealed partial class StandardEffector
  {
    /// <summary>
    /// ミキシング バッファが次の処理に持ち越しているサンプルを破棄します。
    /// </summary>
    public unsafe void ClearBuffer()
    {
      ThrowIfDisposed();
      // Zeroing every byte gives 0.0f in every float, so the carried overlap becomes silence.
      var mixing = (byte*)mixingBuffer;
      for (var i = 0; i < mixingBufferBytes; ++i) {
        mixing[i] = 0;
      }
    }

    /// <summary>
    /// エフェクト処理のマネージド実装です。入力を浮動小数点に変換し、テンポ (Faster / Slower)、
    /// ピッチ (Transpose)、ボリュームとモノラル化 (VolumeFade) を適用して 16 ビットで書き出します。
    /// </summary>
    /// <param name="source">エフェクトをかけるPCMデータ (16 ビット ステレオ、sectionLength フレーム)。</param>
    /// <param name="destination">エフェクトがかかったPCMデータ (outputLength フレーム)。</param>
    unsafe void Fire(IntPtr source, IntPtr destination)
    {
      var src = (short*)source;
      var input = (float*)inputBuffer;
      // There are two samples per frame. Values are not scaled, so they stay within -32768 to
      // 32767.
      for (var i = 0; i < inputLength << 1; ++i) {
        input[i] = src[i];
      }

      // A tempo of exactly 1 goes through Faster.
      if (tempo >= 1) {
        Faster();
      } else {
        Slower();
      }

      Transpose();
      VolumeFade();

      // 16 ビットに飽和させて書き出します。
      var output = (float*)outputBuffer;
      var dst = (short*)destination;
      for (var i = 0; i < outputLength << 1; ++i) {
        var v = output[i];
        // Values are clamped before rounding: 40000.4 gives 32767 and -40000 gives -32768.
        // Math.Round rounds halves to even, so 2.5 gives 2 and 3.5 gives 4.
        dst[i] = v >= short.MaxValue ? short.MaxValue : v <= short.MinValue ? short.MinValue : (short)Math.Round(v);
      }

      // 出力した分を詰めて、残り (重なり) を次の処理に持ち越します。
      var mixing = (float*)mixingBuffer;
      // Each frame is 8 bytes (two floats). For example, with mixingBufferLength 1500 and
      // outputLength 1000, the 500 frames from frame 1000 move to the start (MemoryCopy copes with
      // the overlap) and frames 500 to 1499 are zeroed.
      var carried = mixingBufferLength - outputLength;
      if (carried > 0) {
        Buffer.MemoryCopy(mixing + (outputLength << 1), mixing, carried * 8L, carried * 8L);
      } else {
        carried = 0;
      }
      for (var i = carried << 1; i < mixingBufferLength << 1; ++i) {
        mixing[i] = 0;
      }
    }

    /// <summary>
    /// ミキシング バッファの出力部分を transposedLength フレームにリサンプリングしてピッチを変え、
    /// transposedFadingLength のクロスフェードで outputLength フレームに合わせて出力バッファに書きます。
    /// </summary>
    unsafe void Transpose()
    {
      var mixing = (float*)mixingBuffer;
      var transposed = (float*)transposingBuffer;
      var output = (float*)outputBuffer;
      var outLength = outputLength;
      var length = transposedLength;

      for (var j = 0; j < length; ++j) {
        // Linear interpolation maps outLength frames onto length frames. With outLength 1000 and
        // length 800, j = 1 reads position 1.25, giving 0.75 of frame 1 plus 0.25 of frame 2.
        // Clamping k1 keeps the last frame from reading past outLength - 1.
        var position = (double)j * outLength / length;
        var k = (int)position;
        var f = (float)(position - k);
        var k1 = Math.Min(k + 1, outLength - 1);
        transposed[j << 1] = mixing[k << 1] * (1 - f) + mixing[k1 << 1] * f;
        transposed[(j << 1) + 1] = mixing[(k << 1) + 1] * (1 - f) + mixing[(k1 << 1) + 1] * f;
      }

      // 長すぎれば末尾の transposedFadingLength を飛ばし、短ければ同じだけ繰り返します。
      // どちらも二つの読み位置 (i と i + shift) をクロスフェードでつなぎ、末尾は常に変速バッファの末尾になります。
      var shift = length - outLength;
      // Example with transposedFadingLength 100: for length 1200 and outLength 1000, shift is 200
      // and frames 900 to 999 fade from transposed[i] toward transposed[i + 200], reaching frame
      // 1199 at the last output frame. For length 800, shift is -200, the fade runs over frames
      // 100 to 799, and frames 800 to 999 copy transposed frames 600 to 799.
      var fadeStart = length >= outLength ? outLength - transposedFadingLength : transposedFadingLength;
      var fadeEnd = Math.Min(outLength, length);
      for (var i = 0; i < outLength; ++i) {
        float w = i < fadeStart ? 0 : i >= fadeEnd ? 1 : (float)(i - fadeStart + 1) / (fadeEnd - fadeStart + 1);
        var a = i < length ? i : length - 1;
        var b = Math.Max(0, Math.Min(length - 1, i + shift));
        output[i << 1] = transposed[a << 1] * (1 - w) + transposed[b << 1] * w;
        output[(i << 1) + 1] = transposed[(a << 1) + 1] * (1 - w) + transposed[(b << 1) + 1] * w;
      }
    }
  }

  /// <summary>
  /// エフェクタのネイティブ部分の入り口です。
  /// </summary>
  internal static unsafe class NativeEffector
  {
    /// <summary>
    /// プロセッサの機能ワード (CPUID の EDX) を返します。このランタイムのマネージド コードは
    /// CPUID を発行できないため、何も報告しません (Process は常にマネージドの Fire を使います)。
    /// </summary>
    public static CPUFeature GetCPUFeature()
    {
      return CPUFeature.None;
    }

    /// <summary>
    /// SSE によるネイティブのエフェクト処理です。このビルドには含まれません。
    /// </summary>
    public static void Fire(int sectionLength, float tempo, float pitch, float volume, int monauralizing, short* source, int inputLength, float* inputBuffer, float* fadingBuffer, int fadingBufferLength, float* mixingBuffer, int mixingBufferLength, int fadingLength, int soloLength, int spacingLength, float* transposingBuffer, int transposedLength, int transposedFadingLength, float* outputBuffer, short* destination, int outputLength)
    {
      throw new NotSupportedException("SSE のネイティブ ルーチン NativeEffector.Fire は、このビルドには含まれていません。");
    }

    /// <summary>
    /// バッファが縮んだとき、残すバイトより後ろのページをデコミットします。
    /// 残すバイトと共有するページは残し、縮んでいなければ何もしません。
    /// </summary>
    /// <param name="buffer">予約済みのバッファの先頭アドレス。</param>
    /// <param name="keptBytes">残すバイト数。</param>
    /// <param name="shrunkBytes">縮んだバイト数。</param>
    public static void SafeDecommit(IntPtr buffer, int keptBytes, int shrunkBytes)
    {
      if (shrunkBytes <= 0) {
        return;
      }
      var page = Environment.SystemPageSize;
      // Both ends are rounded up to whole pages. With 4096-byte pages, kept 5000 and shrunk 10000
      // give start 8192 and end 16384, so the page holding bytes 4096 to 8191 stays. Kept 5000 and
      // shrunk 2000 give start and end both 8192, so nothing is decommitted.
      var start = (keptBytes + page - 1) / page * page;
      var end = (keptBytes + shrunkBytes + page - 1) / page * page;
      if (start < end) {
        MemoryManager.Decommit(new IntPtr(buffer.ToInt64() + start), end - start);
      }
    }
  }
}
