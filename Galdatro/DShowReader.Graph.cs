/*
 * Reads any file that DirectShow can render by building a filter graph whose audio ends in a
 * custom sound renderer that writes each sample into the reader's buffer. BuildGraph adds three
 * managed filters before RenderFile, so the graph builder can connect streams to them: the sound
 * renderer, a PCM converter and a video sink. The converter's accepted input then gives the sample
 * rate and bitrate. The private constructor takes over those parts, links the sound renderer back
 * to the reader and sets metadata from the graph duration. It opens a second video graph when the
 * video sink got connected.
 */
using System;
using windows.media.streaming;

namespace Galdatro
{
    /// <summary>サウンド レンダラ (CBaseRenderer) のネイティブ オブジェクトです。</summary>
    internal unsafe struct CMySoundRenderer { void** lpVtbl; IntPtr handle; }

    /// <summary>PCM フォーマット変換フィルタ (CTransformFilter) のネイティブ オブジェクトです。</summary>
    internal unsafe struct CPCMFormatConverter { void** lpVtbl; IntPtr handle; }

    /// <summary>映像を受け取って捨てるレンダラのネイティブ オブジェクトです。</summary>
    internal unsafe struct CNullVideoRenderer { void** lpVtbl; IntPtr handle; }

    public sealed partial class DShowReader
    {
        /// <summary>リーダの作成前に組み立てたグラフの部品です。</summary>
        private unsafe struct GraphParts
        {
            /// <summary>
            /// Each pointer holds a reference the reader takes over; if BuildGraph fails, it
            /// releases them itself.
            /// </summary>
            public IGraphBuilder* Graph;
            public IMediaSeeking* Seeker;
            public CMySoundRenderer* SoundRenderer;
            public CPCMFormatConverter* Converter;
            public CNullVideoRenderer* VideoDisposer;
            /// <summary>
            /// The converter input's sample rate at 16-bit stereo.
            /// </summary>
            public PCMFormat Format;
            /// <summary>
            /// Bits per second from the converter input's average byte rate.
            /// </summary>
            public int Bitrate;
        }

        /// <summary>指定したファイルを開き、指定したエフェクタを経由して読み込むリーダを作成します。</summary>
        public DShowReader(string filePath, IEffector[] effectors, IPrimaryWriter writer)
            : this(BuildGraph(filePath), effectors, writer, filePath)
        {
        }

        private unsafe DShowReader(GraphParts parts, IEffector[] effectors, IPrimaryWriter writer, string filePath)
            : base(effectors, writer, parts.Format)
        {
            this.graph = parts.Graph;
            this.seeker = parts.Seeker;
            this.soundRenderer = parts.SoundRenderer;
            this.pcmfConverter = parts.Converter;
            this.videoDisposer = parts.VideoDisposer;
            // From here on the renderer writes into this reader; before this its Reader is null
            // and every sample is refused with S_FALSE.
            ComObject.Of<MySoundRenderer>(this.soundRenderer).Reader = this;

            long duration;
            // IMediaSeeking reports the duration in 100-ns media time, which is used directly as
            // TimeSpan ticks.
            ExceptionManager.ThrowExceptionForMethod("IMediaSeeking::GetDuration", this.seeker->GetDuration(&duration));
            ReaderMetadata metadata = new ReaderMetadata();
            metadata.Duration = new TimeSpan(duration);
            metadata.Bitrate = parts.Bitrate;
            metadata.Seekable = true;
            SetMetadata(metadata);

            // 映像のあるファイルは、映像用のグラフでも再生する。
            if (ComObject.Of<NullVideoRenderer>(this.videoDisposer).IsConnected)
                SetupVideoRenderer(filePath);

            NotifyOpened();
        }

        /// <summary>ファイルを描画するフィルタ グラフを組み立てます。</summary>
        private static unsafe GraphParts BuildGraph(string filePath)
        {
            ExceptionManager.ValidateExistence(filePath);
            GraphParts parts = new GraphParts();
            IGraphBuilder* g;
            // The graph is stored in parts at once so the catch block can release it if a later
            // step fails.
            ExceptionManager.ThrowExceptionForMethod("::CreateFilterGraph", quartz.CreateFilterGraph(&g));
            parts.Graph = g;
            try
            {
                // The managed converter is kept in a local so its connection state and accepted
                // input can be read after RenderFile.
                PCMFormatConverter converter = new PCMFormatConverter();
                parts.SoundRenderer = (CMySoundRenderer*)ComObject.Create(new MySoundRenderer());
                parts.Converter = (CPCMFormatConverter*)ComObject.Create(converter);
                parts.VideoDisposer = (CNullVideoRenderer*)ComObject.Create(new NullVideoRenderer());
                // Filters already in the graph are tried first when RenderFile connects streams,
                // which is why they are added beforehand.
                ExceptionManager.ThrowExceptionForMethod("IGraphBuilder::AddFilter", g->AddFilter((IBaseFilter*)parts.SoundRenderer, "Sound Renderer"));
                ExceptionManager.ThrowExceptionForMethod("IGraphBuilder::AddFilter", g->AddFilter((IBaseFilter*)parts.Converter, "PCM Format Converter"));
                ExceptionManager.ThrowExceptionForMethod("IGraphBuilder::AddFilter", g->AddFilter((IBaseFilter*)parts.VideoDisposer, "Null Video Renderer"));
                ExceptionManager.ThrowExceptionForMethod("IGraphBuilder::RenderFile", g->RenderFile(filePath, null));
                // The converter accepts only 8- or 16-bit PCM with one or two channels; if nothing
                // connected to it, the file is refused.
                if (!converter.IsConnected)
                    ExceptionManager.ThrowInvalidOperation("音声のストリームがありません。");

                Guid iid = quartz.IID_IMediaSeeking;
                IMediaSeeking* s;
                ComUtil.QueryInterface((IUnknown*)g, (_GUID*)&iid, (void**)&s, "IGraphBuilder", "IMediaSeeking");
                parts.Seeker = s;
                // For example, a 22050 Hz mono 8-bit input gives a 22050 Hz 16-bit stereo reader
                // format.
                parts.Format = new PCMFormat((int)converter.Input.nSamplesPerSec, 16, 2);
                // This is the bitrate of the PCM going into the converter: 44100 Hz 16-bit stereo
                // gives 176400 × 8 = 1411200.
                parts.Bitrate = (int)converter.Input.nAvgBytesPerSec * 8;
                return parts;
            }
            catch (Exception)
            {
                // Releases whatever was created before the failure; parts never created are still
                // null.
                ComUtil.TryRelease((IUnknown*)parts.Graph);
                ComUtil.TryRelease((IUnknown*)parts.SoundRenderer);
                ComUtil.TryRelease((IUnknown*)parts.Converter);
                ComUtil.TryRelease((IUnknown*)parts.VideoDisposer);
                throw;
            }
        }

        /// <summary>フィルタ グラフの状態を切り替えます。</summary>
        internal static unsafe void SwitchFilterState(IntPtr graph, _FilterState state)
        {
            Guid iid = quartz.IID_IMediaControl;
            IMediaControl* control;
            // IMediaControl is queried on each call and released afterwards, so no control pointer
            // is kept.
            ComUtil.QueryInterface((IUnknown*)graph, (_GUID*)&iid, (void**)&control, "IGraphBuilder", "IMediaControl");
            try
            {
                switch (state)
                {
                    case _FilterState.State_Running:
                        ExceptionManager.ThrowExceptionForMethod("IMediaControl::Run", control->Run());
                        break;
                    case _FilterState.State_Paused:
                        ExceptionManager.ThrowExceptionForMethod("IMediaControl::Pause", control->Pause());
                        break;
                    // Any state other than running or paused stops the graph.
                    default:
                        ExceptionManager.ThrowExceptionForMethod("IMediaControl::Stop", control->Stop());
                        break;
                }
            }
            finally
            {
                ComUtil.Release((IUnknown*)control);
            }
        }

        /// <summary>レンダラが参加しているグラフの再生位置を設定します。</summary>
        private static unsafe void _Executer_SetCurrentPosition(CMySoundRenderer* renderer, long position)
        {
            // The graph is reached through the renderer's Graph property.
            SetPosition(ComObject.Of<MySoundRenderer>(renderer).Graph, position);
        }

        /// <summary>グラフの再生位置を設定します。</summary>
        internal static unsafe void SetPosition(IGraphBuilder* graph, long position)
        {
            Guid iid = quartz.IID_IMediaSeeking;
            IMediaSeeking* s;
            ComUtil.QueryInterface((IUnknown*)graph, (_GUID*)&iid, (void**)&s, "IGraphBuilder", "IMediaSeeking");
            try
            {
                // Only the start position moves; AM_SEEKING_NoPositioning leaves the stop position
                // unchanged. The position is 100-ns media time, the same unit as TimeSpan ticks.
                ExceptionManager.ThrowExceptionForMethod("IMediaSeeking::SetPositions",
                    s->SetPositions(&position, quartz.AM_SEEKING_AbsolutePositioning, null, quartz.AM_SEEKING_NoPositioning));
            }
            finally
            {
                ComUtil.Release((IUnknown*)s);
            }
        }

        /// <summary>指定の位置に移動します。</summary>
        protected sealed override unsafe void OnSeek(TimeSpan seekTo)
        {
            _Executer_SetCurrentPosition(this.soundRenderer, seekTo.Ticks);
        }

        /// <summary>読み取り中なら止めてから、グラフを止めて、フィルタとグラフを解放します。</summary>
        protected override unsafe void DisposeImpl(bool disposing)
        {
            try
            {
                // Order matters: reading is stopped first, then the graph, and only then are the
                // seeker, graph and filters released.
                if (disposing) Stop();
                if (this.graph != null)
                    SwitchFilterState(new IntPtr(this.graph), _FilterState.State_Stopped);
                // Each pointer is nulled after release, so a repeated call does not release it
                // again.
                ComUtil.TryRelease((IUnknown*)this.seeker);
                this.seeker = null;
                ComUtil.TryRelease((IUnknown*)this.graph);
                this.graph = null;
                ComUtil.TryRelease((IUnknown*)this.soundRenderer);
                this.soundRenderer = null;
                ComUtil.TryRelease((IUnknown*)this.pcmfConverter);
                this.pcmfConverter = null;
                ComUtil.TryRelease((IUnknown*)this.videoDisposer);
                this.videoDisposer = null;
            }
            finally
            {
                // Base cleanup runs even when an earlier step throws.
                base.DisposeImpl(disposing);
            }
        }

        /// <summary>
        /// グラフの音声サンプルを時刻とともにリーダのバッファに書き込みます。空きがなければ待ち、
        /// ブレーカーで終わります。ストリームの終わりでブレーカーを設定します。
        /// </summary>
        private sealed unsafe class MySoundRenderer : CBaseRenderer
        {
            /// <summary>
            /// Null until the DShowReader constructor sets it.
            /// </summary>
            internal DShowReader Reader;

            public override int CheckMediaType(MediaType type)
            {
                // Accepts only PCM with two 16-bit channels, which is the type the converter's
                // GetOutputType produces.
                return type.Kind == MediaKind.Audio && type.Audio.wFormatTag == 1 && type.Audio.nChannels == 2
                    && type.Audio.wBitsPerSample == 16 ? 0 : quartz.VFW_E_TYPE_NOT_ACCEPTED;
            }

            public override int DoRenderSample(IMediaSample* sample)
            {
                byte* data;
                long start, end;
                sample->GetPointer(&data);
                // The start time is 100-ns media time and becomes the TimeSpan passed to
                // WriteSample.
                sample->GetTime(&start, &end);
                // The abort callback ends the wait for buffer space once the renderer is flushing,
                // as during a seek; a refused or aborted write returns S_FALSE to the graph.
                if (Reader == null || !Reader.WriteSample(new IntPtr(data), sample->GetActualDataLength(), new TimeSpan(start), () => IsFlushing))
                    return quartz.S_FALSE;
                return 0;
            }

            public override int EndOfStream()
            {
                // End of stream sets the reader's breaker, as end of file does in the Windows
                // Media reader.
                if (Reader != null)
                    Reader.GetBreaker().Set();
                return 0;
            }
        }

        /// <summary>8 または 16 ビットのモノラルまたはステレオ PCM を、16 ビット ステレオに変換します。</summary>
        private sealed unsafe class PCMFormatConverter : CTransformFilter
        {
            /// <summary>
            /// The last accepted input format; Transform and BuildGraph read its rate, channels,
            /// block alignment and bit depth.
            /// </summary>
            internal tWAVEFORMATEX Input;

            public override int CheckInputType(MediaType type)
            {
                tWAVEFORMATEX f = type.Audio;
                // Only integer PCM of 8 or 16 bits with one or two channels is accepted.
                if (type.Kind != MediaKind.Audio || f.wFormatTag != 1 || (f.wBitsPerSample != 8 && f.wBitsPerSample != 16)
                    || f.nChannels < 1 || f.nChannels > 2)
                    return quartz.VFW_E_TYPE_NOT_ACCEPTED;
                Input = f;
                return 0;
            }

            public override MediaType GetOutputType(MediaType input)
            {
                MediaType output = new MediaType();
                output.Kind = MediaKind.Audio;
                tWAVEFORMATEX wfx;
                // Keeps the input rate and forces 16 bits and two channels.
                new PCMFormat((int)input.Audio.nSamplesPerSec, 16, 2).ToWAVEFORMATEX(&wfx);
                output.Audio = wfx;
                return output;
            }

            public override int Transform(IMediaSample* input, IMediaSample* output)
            {
                byte* src;
                short* dst;
                input->GetPointer(&src);
                output->GetPointer((byte**)&dst);
                int channels = Input.nChannels;
                // Frames are whole blocks of nBlockAlign bytes; a trailing partial block is
                // dropped.
                int frames = input->GetActualDataLength() / Input.nBlockAlign;
                for (int i = 0; i < frames; i++)
                {
                    for (int c = 0; c < 2; c++)
                    {
                        // c is capped at channels - 1, so mono input fills both output channels
                        // from the same source sample.
                        int sc = i * channels + Math.Min(c, channels - 1);
                        // 8-bit PCM is unsigned and centered on 128, so subtracting 128 and
                        // shifting left by 8 maps 0..255 to -32768..32512; for example, 200 gives
                        // 72 << 8 = 18432.
                        dst[i * 2 + c] = Input.wBitsPerSample == 8 ? (short)((src[sc] - 128) << 8) : ((short*)src)[sc];
                    }
                }
                // Each output frame holds two 16-bit samples, 4 bytes.
                output->SetActualDataLength(frames * 4);
                return 0;
            }
        }

        /// <summary>音声用のグラフで映像のストリームを受け取り、何もせずに捨てます。</summary>
        private sealed unsafe class NullVideoRenderer : CBaseRenderer
        {
            public override int CheckMediaType(MediaType type)
            {
                // Any video type is accepted, so a video stream connects here and IsConnected
                // tells the constructor that the file has video.
                return type.Kind == MediaKind.Video ? 0 : quartz.VFW_E_TYPE_NOT_ACCEPTED;
            }

            public override int DoRenderSample(IMediaSample* sample)
            {
                // Every video sample is dropped.
                return 0;
            }
        }
    }
}
