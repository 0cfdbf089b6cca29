/*
 * Reads a stream through a Windows Media reader into the BaseReader pipeline; the TryOpen
 * overloads build it and report failure as null, and ResetStreamAttribute replaces the reader's
 * metadata from the current stream attributes, which raises MetadataChanged.
 */
using System;
using System.Threading;
using windows.media;

namespace Galdatro
{
    public sealed partial class RadioListener : BaseReader
    {
        #region Implementation of M.N.VC {interfaces to control}
        private unsafe IWMReader* reader;
        private unsafe CWMReaderCallback* readerCallback;
        #endregion

        private string filePath;
        private TimeSpan seekTo;
        private ManualResetEvent playingNow;
        private ManualResetEvent onClosed;
        private AutoResetEvent statusChanged;

        private System.Threading.RegisteredWaitHandle rwh;

        /// <summary>
        /// Any exception from construction is swallowed and reported only as a null result, so
        /// callers must check for null and cannot learn the cause.
        /// </summary>
        public static RadioListener TryOpen(string filePath, IEffector[] effectors, IPrimaryWriter writer)
        {
            try
            {
                return new RadioListener(filePath, effectors, writer);
            }
            catch (Exception)
            {
                return null;
            }
        }
        /// <summary>
        /// Wraps the single effector in a one-element array and delegates to the array overload.
        /// </summary>
        public static RadioListener TryOpen(string filePath, IEffector effector, IPrimaryWriter writer)
        {
            return TryOpen(filePath, new IEffector[] { effector }, writer);
        }

        #region Implementation of M.N.VC {Attribute Reseting and SetSamples}
        /// <summary>
        /// ストリームの属性を再設定して、（COM リソースを開放せずに）リーダの情報を再取得します。
        /// </summary>
        private unsafe void ResetStreamAttribute()
        {
            // Uses the ASF attribute reader, so stream metadata changes during playback reach
            // MetadataChanged subscribers.
            SetMetadata(ASFReader.GetAttributes(new IntPtr(reader)));
        }
        #endregion
    }
}
