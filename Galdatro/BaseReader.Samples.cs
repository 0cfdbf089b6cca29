/*
 * Hands one decoded block to the shared sample buffer, retrying writer access until it is granted
 * or the wait is called off.
 */
using System;
using System.Threading;

namespace Galdatro
{
    public abstract partial class BaseReader
    {
        /// <summary>
        /// 読み込んだサンプルを時刻とともに読み込みバッファに書き込みます。空きがなければ待ち、
        /// ブレーカーが設定されるか abort が真を返したら、書き込まずに偽を返します。
        /// </summary>
        internal bool WriteSample(IntPtr data, int bytes, TimeSpan time, Func<bool> abort)
        {
            ManualResetEvent breaker = GetBreaker();
            SampleBuffer buffer = GetBuffer();
            while (!buffer.TryAcquireWriterLock())
            {
                // Each wait lasts up to 10 ms and returns at once when the breaker is set; abort
                // is checked only after a timeout.
                if (breaker.WaitOne(10, false) || (abort != null && abort()))
                    return false;
            }
            try
            {
                buffer.Write(data, bytes, time);
                return true;
            }
            finally
            {
                buffer.ReleaseWriterLock();
            }
        }
    }
}
