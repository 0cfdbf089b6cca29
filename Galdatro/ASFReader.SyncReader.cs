/*
 * Opens a Windows Media file with a synchronous reader, sets its output 0 to 16-bit stereo PCM at
 * the file's own sample rate, and feeds decoded samples into the base reader's buffer from a
 * background thread. The public constructor runs OpenReader, then SetOutputFormat, whose result
 * goes to the base constructor, and only then the private constructor body. That body stores the
 * pointer, looks up the output's stream number, loads header metadata and reports the reader as
 * open. ReadingThreadProc and OnSeek take the same object lock, so a range change never overlaps a
 * GetNextSample call. GetAttributes and GetAttribute turn raw header attributes into strings and
 * numbers.
 */
using System;
using System.Text;
using System.Threading;
using windows.media;

namespace Galdatro
{
    public sealed partial class ASFReader
    {
        /// <summary>指定したファイルを開き、指定したエフェクタを経由して読み込むリーダを作成します。</summary>
        public ASFReader(string filePath, IEffector[] effectors, IPrimaryWriter writer)
            : this(OpenReader(filePath), effectors, writer)
        {
        }

        /// <summary>開いたリーダを、エフェクタが扱う 16 ビット ステレオ (ファイルのサンプリング レート) で読み込みます。</summary>
        private unsafe ASFReader(IntPtr openedReader, IEffector[] effectors, IPrimaryWriter writer)
            : base(effectors, writer, SetOutputFormat(openedReader))
        {
            // The reader already has its output format from SetOutputFormat, which ran in the base
            // constructor call; from here this object owns the pointer and DisposeImpl closes and
            // releases it.
            this.reader = (IWMSyncReader*)openedReader;
            ushort stream;
            // Output 0 is the only output this class configures, and its stream number is the one
            // ReadingThreadProc asks GetNextSample for.
            ExceptionManager.ThrowExceptionForMethod("IWMSyncReader::GetStreamNumberForOutput",
                this.reader->GetStreamNumberForOutput(0, &stream));
            // Kept as short and cast back to ushort when samples are requested.
            this.streamNum = (short)stream;
            // Header metadata is set before NotifyOpened runs.
            ResetStreamAttribute();
            NotifyOpened();
        }

        /// <summary>同期リーダを作成し、ファイルを開きます。</summary>
        private static unsafe IntPtr OpenReader(string filePath)
        {
            // The file is checked before any COM object is created, so a missing path leaves
            // nothing to release.
            ExceptionManager.ValidateExistence(filePath);
            IWMSyncReader* syncReader;
            // Null and 0 create the reader without a certificate or rights.
            ExceptionManager.ThrowExceptionForMethod("::WMCreateSyncReader", wmvcore.WMCreateSyncReader(null, 0, &syncReader));
            int hr = syncReader->Open(filePath);
            if (hr < 0)
            {
                // The new reader is released before the error is thrown, because no caller holds
                // the pointer yet.
                ComUtil.Release((IUnknown*)syncReader);
                ExceptionManager.ThrowExceptionForMethod("IWMSyncReader::Open", hr);
            }
            // Passed as IntPtr through the constructor chain; ownership moves to the private
            // constructor.
            return new IntPtr(syncReader);
        }

        /// <summary>出力を 16 ビット ステレオ PCM に設定し、そのフォーマットを返します。</summary>
        private static unsafe PCMFormat SetOutputFormat(IntPtr openedReader)
        {
            // Runs inside the base constructor's argument list, before this.reader is set, so it
            // works on the raw pointer.
            IWMSyncReader* syncReader = (IWMSyncReader*)openedReader;
            tWAVEFORMATEX native;
            ExceptionManager.ThrowExceptionForMethod("IWMSyncReader::GetOutputProps", syncReader->GetOutputProps(0, &native));
            // Only the sample rate of the current output format is kept. For example, a 22050 Hz
            // mono 8-bit output becomes 22050 Hz, 16 bits, 2 channels.
            PCMFormat format = new PCMFormat((int)native.nSamplesPerSec, 16, 2);
            tWAVEFORMATEX wfx;
            // ToWAVEFORMATEX fills the stack wfx, and SetOutputProps makes the reader decode
            // straight to that format.
            ExceptionManager.ThrowExceptionForMethod("IWMSyncReader::SetOutputProps",
                syncReader->SetOutputProps(0, format.ToWAVEFORMATEX(&wfx)));
            // The returned format becomes the base reader's format.
            return format;
        }

        /// <summary>
        /// 読み取りスレッドの本体です。サンプルを時刻とともに読み込みバッファに書き込み、
        /// 空きがなければ待ちます。ブレーカーで終わり、ファイルの終わりでブレーカーを設定します。
        /// </summary>
        private unsafe void ReadingThreadProc()
        {
            // The breaker is fetched once; both a stop request and end of file end the loop
            // through it.
            ManualResetEvent breaker = GetBreaker();
            try
            {
                // A zero timeout polls without blocking, so every pass checks for a stop before
                // the next sample is read.
                while (!breaker.WaitOne(0, false))
                {
                    INSSBuffer* sample;
                    ulong time, duration;
                    uint flags, output;
                    ushort stream;
                    int hr;
                    // The object lock keeps this call from overlapping SetRange in OnSeek.
                    using (new AutoLock(this))
                        hr = this.reader->GetNextSample((ushort)this.streamNum, &sample, &time, &duration, &flags, &output, &stream);
                    // End of file is tested before the error check, so it sets the breaker and
                    // ends the loop instead of throwing.
                    if (hr == wmvcore.NS_E_NO_MORE_SAMPLES)
                    {
                        breaker.Set();
                        break;
                    }
                    // Any other failing result throws into the catch below, which reports it and
                    // ends the thread.
                    ExceptionManager.ThrowExceptionForMethod("IWMSyncReader::GetNextSample", hr);
                    try
                    {
                        byte* data;
                        uint length;
                        ExceptionManager.ThrowExceptionForMethod("INSSBuffer::GetBufferAndLength", sample->GetBufferAndLength(&data, &length));
                        // The sample time is in 100-ns units, the same as TimeSpan ticks.
                        // WriteSample returns false when the breaker is set while it waits for
                        // space, and reading then stops.
                        if (!WriteSample(new IntPtr(data), (int)length, new TimeSpan((long)time), null))
                            break;
                    }
                    finally
                    {
                        // The sample is released on every path, including a false WriteSample or a
                        // throwing GetBufferAndLength.
                        ComUtil.Release((IUnknown*)sample);
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception that escapes a thread procedure ends the process, so it is reported
                // through NotifyError instead.
                NotifyError(ex);
            }
        }

        /// <summary>リーダを指定の位置に移動します。</summary>
        protected sealed override unsafe void OnSeek(TimeSpan seekTo)
        {
            using (new AutoLock(this))
            {
                // SetRange with duration 0 reads from seekTo to the end of the file; TimeSpan
                // ticks and the reader's time are both 100-ns units.
                ExceptionManager.ThrowExceptionForMethod("IWMSyncReader::SetRange", this.reader->SetRange((ulong)seekTo.Ticks, 0));
            }
        }

        /// <summary>読み取り中なら止めてから、リーダを閉じて解放します。</summary>
        protected override unsafe void DisposeImpl(bool disposing)
        {
            try
            {
                // When disposing, Stop runs before the reader is closed and released.
                if (disposing) Stop();
                if (this.reader != null)
                {
                    this.reader->Close();
                    ComUtil.Release((IUnknown*)this.reader);
                    // Nulling the pointer makes a repeated call skip Close and Release.
                    this.reader = null;
                }
            }
            finally
            {
                // Base cleanup runs even when Stop or Close throws.
                base.DisposeImpl(disposing);
            }
        }

        /// <summary>
        /// Windows Media のリーダ (同期または非同期) のヘッダから、曲名・制作者・著作権・ビットレート・長さ・シークの可否を読み取ります。
        /// </summary>
        public static unsafe ReaderMetadata GetAttributes(IntPtr reader)
        {
            ExceptionManager.ValidateNull(reader, "reader");
            Guid iid = wmvcore.IID_IWMHeaderInfo;
            IWMHeaderInfo* info;
            // Header attributes are read through IWMHeaderInfo, queried from the given reader; the
            // finally block releases it.
            ComUtil.QueryInterface((IUnknown*)reader, (_GUID*)&iid, (void**)&info, "IWMReader", "IWMHeaderInfo");
            try
            {
                ReaderMetadata metadata = new ReaderMetadata();
                metadata.Title = GetAttribute(info, "Title") as string;
                metadata.Author = GetAttribute(info, "Author") as string;
                metadata.Copyright = GetAttribute(info, "Copyright") as string;
                // A missing numeric attribute becomes 0 through ??, so Bitrate and Duration are 0
                // and Seekable is false when the header lacks them.
                metadata.Bitrate = Convert.ToInt32(GetAttribute(info, "Bitrate") ?? 0);
                // Duration is stored in 100-ns units and is used directly as TimeSpan ticks.
                metadata.Duration = new TimeSpan(Convert.ToInt64(GetAttribute(info, "Duration") ?? 0L));
                // GetAttribute returns this value as Int32 through its default case, and any
                // nonzero value counts as true.
                metadata.Seekable = Convert.ToInt32(GetAttribute(info, "Seekable") ?? 0) != 0;
                return metadata;
            }
            finally
            {
                ComUtil.Release((IUnknown*)info);
            }
        }

        /// <summary>属性の値を型に合わせて返します。属性がなければ null です。</summary>
        private static unsafe object GetAttribute(IWMHeaderInfo* info, string name)
        {
            // Stream 0 selects file-level attributes.
            ushort stream = 0;
            ushort length = 0;
            WMT_ATTR_DATATYPE type;
            // A first call with a null buffer only asks for the value's length in bytes. If it
            // fails, which includes an absent attribute, the method returns null.
            if (info->GetAttributeByName(&stream, name, &type, null, &length) < 0)
                return null;
            byte[] value = new byte[length];
            fixed (byte* p = value)
                ExceptionManager.ThrowExceptionForMethod("IWMHeaderInfo::GetAttributeByName",
                    info->GetAttributeByName(&stream, name, &type, p, &length));
            // Strings are UTF-16 with a terminating null that TrimEnd removes, so the 6 bytes of
            // "AB" plus terminator give "AB". QWORD is read as Int64 and WORD is widened to int.
            // Every other type, DWORD and BOOL among them, is read as Int32.
            switch (type)
            {
                case WMT_ATTR_DATATYPE.WMT_TYPE_STRING: return Encoding.Unicode.GetString(value).TrimEnd('\0');
                case WMT_ATTR_DATATYPE.WMT_TYPE_QWORD: return BitConverter.ToInt64(value, 0);
                case WMT_ATTR_DATATYPE.WMT_TYPE_WORD: return (int)BitConverter.ToUInt16(value, 0);
                default: return BitConverter.ToInt32(value, 0);
            }
        }
    }
}
