/*
 * Holds the state of the Windows Media file reader and runs its background reading thread. TryOpen
 * turns any constructor failure into null, and the single-effector overload wraps its effector in
 * a one-element array. OnStartReading starts ReadingThreadProc on a new background thread and
 * OnStopReading waits for it to end; the readingThread field links the two.
 */
using System;
using System.Threading;
using windows.media;

namespace Galdatro
{
    /// <summary>ASF ストリームを読み取る読み取り機、PCMシリーズの形式のみをサポートします。</summary>
    public sealed partial class ASFReader : BaseReader
    {
        /// <summary>M.N.VC で作成されたラッパのインスタンス。</summary>
        private unsafe IWMSyncReader* reader;
        /// <summary>オープンしたストリームの番号。</summary>
        private short streamNum;
        /// <summary>読み取りスレッド。</summary>
        private Thread readingThread;

        /// <summary>指定したファイルを、指定したエフェクタを経由して読み込みます。</summary>
        public static ASFReader TryOpen(string filePath, IEffector[] effectors, IPrimaryWriter writer)
        {
            try
            {
                // Every exception is caught, from a missing file to a failing Windows Media call,
                // so callers see only null and not the cause.
                return new ASFReader(filePath, effectors, writer);
            }
            catch (Exception)
            {
                return null;
            }
        }
        /// <summary>指定したファイルを、指定したエフェクタを経由して読み込みます。</summary>
        public static ASFReader TryOpen(string filePath, IEffector effector, IPrimaryWriter writer)
        {
            return ASFReader.TryOpen(filePath, new IEffector[] { effector }, writer);
        }

        #region OnStart/Stop/SwitchReading...
        /// <summary>
        /// 接続されているエフェクタを有効にします。派生クラスから、デバイスを開始させる時使用します。
        /// </summary>
        protected sealed override void OnStartReading()
        {
            readingThread = new Thread(ReadingThreadProc);

            try
            {
                // A background thread does not keep the process alive if reading is never stopped.
                readingThread.IsBackground = true;
                readingThread.Name = "readingThread";
                readingThread.Start();
            }
            catch (Exception)
            {
                // Clearing the field when Start fails keeps OnStopReading from joining a thread
                // that never ran.
                this.readingThread = null;
                throw;
            }
        }

        /// <summary>
        /// 接続されているエフェクタを無効にします。派生クラスから、デバイスを停止させる時使用します。
        /// </summary>
        protected sealed override void OnStopReading()
        {
            // Blocks until the reading thread exits; ReadImpl calls this only after the effector
            // thread has been joined.
            Thread thr = readingThread;
            if (thr != null)
            {
                thr.Join();
                // Clearing the field after Join turns a second stop into a no-op and lets a later
                // start create a fresh thread.
                readingThread = null;
            }
        }
        #endregion

        #region Implementation of M.N.VC {Attribute Reseting and SetSamples}
        /// <summary>
        /// ストリームの属性を再設定して、（COM リソースを開放せずに）リーダの情報を再取得します。
        /// </summary>
        private unsafe void ResetStreamAttribute()
        {
            // Raises MetadataChanged through SetMetadata with attributes read again from the same
            // reader.
            SetMetadata(GetAttributes(new IntPtr(reader)));
        }
        #endregion
    }
}
