/*
 * Reads audio through a DirectShow filter graph. TryOpen wraps construction so that any exception
 * yields null instead of propagating. The BaseReader start and stop hooks drive the graph between
 * the running and stopped states, and stopping also rewinds the sound renderer. The pointer fields
 * hold the native graph and filter objects that these hooks work on.
 */
using System;
using windows.media;
using windows.media.streaming;

namespace Galdatro
{
    /// <summary>
    /// IMediaDet で扱えるすべてのオーディオ種別を読み取る読み取り機です。
    /// </summary>
    public sealed partial class DShowReader : BaseReader
    {
        #region  Implementation of M.N.VC {Interfaces}

        /// <summary>The Sound Renderer.</summary>
        private unsafe CMySoundRenderer* soundRenderer;
        /// <summary>The PCM Format Converter.</summary>
        private unsafe CPCMFormatConverter* pcmfConverter;
        /// <summary>The Video Renderer that Null Pointer Reference.</summary>
        private unsafe CNullVideoRenderer* videoDisposer;
        /// <summary>The DirectShow Filter Graph.</summary>
        private unsafe IGraphBuilder* graph;
        /// <summary>The Media Seeker.</summary>
        private unsafe IMediaSeeking* seeker;

        #endregion

        /// <summary>指定したファイルを、指定したエフェクタを経由して読み込みます。</summary>
        public static DShowReader TryOpen(string filePath, IEffector[] effectors, IPrimaryWriter writer)
        {
            try
            {
                // Any exception, including argument validation failures, is swallowed; callers see
                // only null.
                return new DShowReader(filePath, effectors, writer);
            }
            catch (Exception)
            {
                return null;
            }
        }
        /// <summary>指定したファイルを、指定したエフェクタを経由して読み込みます。</summary>
        public static DShowReader TryOpen(string filePath, IEffector effector, IPrimaryWriter writer)
        {
            // Wraps the single effector in a one-element array and uses the array overload.
            return DShowReader.TryOpen(filePath, new IEffector[] { effector }, writer);
        }
        #region OnStart/Stop/SwitchReading...
        /// <summary>
        /// 接続されているエフェクタを有効にします。派生クラスから、デバイスを開始させる時使用します。
        /// </summary>
        protected sealed override unsafe void OnStartReading()
        {
            // Runs on the reader thread after every attached writer has been started.
            SwitchFilterState(new IntPtr(graph), _FilterState.State_Running);
        }

        /// <summary>
        /// 接続されているエフェクタを無効にします。派生クラスから、デバイスを停止させる時使用します。
        /// </summary>
        protected sealed override unsafe void OnStopReading()
        {
            // BaseReader calls this only if OnStartReading completed, after the effector thread
            // has ended.
            SwitchFilterState(new IntPtr(graph), _FilterState.State_Stopped);
            _Executer_SetCurrentPosition(soundRenderer, 0);    // 再生位置を先頭に戻す
        }
        #endregion
    }
}
