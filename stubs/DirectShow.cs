// Stand-in for DirectShow (quartz.dll and the strmbase base classes), namespace
// windows.media.streaming. quartz.CreateFilterGraph gives a filter graph that opens PCM WAV files
// (8 or 16 bits, mono or stereo) and AVI files with PCM sound and an uncompressed video stream.
// RenderFile hands each stream to the filters the application added: an audio stream through a
// CTransformFilter that accepts it (if any) to a CBaseRenderer that accepts the result, a video
// stream to an added renderer that accepts video, or else to the stand-in VideoRenderer. Each
// stream runs on its own thread while the graph runs or is paused: sound as fast as its renderer
// takes it, each video frame when the graph's clock reaches the frame's time. The clock is real
// time while running (frozen while paused), or the sync source set with IMediaFilter.SetSyncSource.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace windows.media.streaming
{
    public enum _FilterState { State_Stopped = 0, State_Paused = 1, State_Running = 2 }

    public enum MediaKind { Audio, Video }

    /// <summary>A stream's media type (AM_MEDIA_TYPE, reduced to what these formats need).</summary>
    public sealed class MediaType
    {
        public MediaKind Kind;
        public tWAVEFORMATEX Audio;
    }

    public static unsafe class quartz
    {
        public const int S_FALSE = 1;
        public const int VFW_E_CANNOT_RENDER = unchecked((int)0x80040218);
        public const int VFW_E_INVALID_FILE_FORMAT = unchecked((int)0x8004022F);
        public const int VFW_E_TYPE_NOT_ACCEPTED = unchecked((int)0x8004022A);
        public const uint AM_SEEKING_NoPositioning = 0;
        public const uint AM_SEEKING_AbsolutePositioning = 1;
        public static readonly Guid IID_IMediaControl = new Guid("56a868b1-0ad4-11ce-b03a-0020af0ba770");
        public static readonly Guid IID_IMediaSeeking = new Guid("36b73880-c2c8-11cf-8b46-00805f6cef60");
        public static readonly Guid IID_IMediaFilter = new Guid("56a86899-0ad4-11ce-b03a-0020af0ba770");

        public static int CreateFilterGraph(IGraphBuilder** ppGraph)
        {
            *ppGraph = (IGraphBuilder*)ComObject.Create(new FilterGraph());
            return 0;
        }
    }

    public unsafe struct IGraphBuilder
    {
        void** lpVtbl;
        IntPtr handle;

        internal FilterGraph Graph { get { fixed (void* p = &this) return ComObject.Of<FilterGraph>(p); } }

        /// <summary>
        /// pName is ignored in this stub; DirectShow records it as the filter's name within the
        /// graph.
        /// </summary>
        public int AddFilter(IBaseFilter* pFilter, string pName) { return Graph.AddFilter(ComObject.Of<CBaseFilter>(pFilter)); }
        public int RenderFile(string lpwstrFile, string lpwstrPlayList) { return Graph.RenderFile(lpwstrFile); }
    }

    public unsafe struct IMediaControl
    {
        void** lpVtbl;
        IntPtr handle;

        FilterGraph Graph { get { fixed (void* p = &this) return ComObject.Of<FilterGraph>(p); } }

        /// <summary>
        /// Each of these always returns S_OK in this stub; DirectShow's Run and Pause can return
        /// S_FALSE while filters have not yet finished changing state.
        /// </summary>
        public int Run() { Graph.SetState(_FilterState.State_Running); return 0; }
        public int Pause() { Graph.SetState(_FilterState.State_Paused); return 0; }
        public int Stop() { Graph.SetState(_FilterState.State_Stopped); return 0; }
    }

    public unsafe struct IMediaSeeking
    {
        void** lpVtbl;
        IntPtr handle;

        FilterGraph Graph { get { fixed (void* p = &this) return ComObject.Of<FilterGraph>(p); } }

        public int SetPositions(long* pCurrent, uint dwCurrentFlags, long* pStop, uint dwStopFlags)
        {
            // Only an absolute current position is applied in this stub; the stop position and
            // relative positioning, which DirectShow supports, are ignored.
            if (pCurrent != null && (dwCurrentFlags & quartz.AM_SEEKING_AbsolutePositioning) != 0) Graph.Seek(*pCurrent);
            return 0;
        }

        public int GetDuration(long* pDuration) { *pDuration = Graph.Duration; return 0; }
    }

    public unsafe struct IMediaFilter
    {
        void** lpVtbl;
        IntPtr handle;

        public int SetSyncSource(IReferenceClock* pClock)
        {
            fixed (void* p = &this)
                ComObject.Of<FilterGraph>(p).Clock = pClock == null ? null : ComObject.Of<CBaseReferenceClock>(pClock);
            return 0;
        }
    }

    public unsafe struct IBaseFilter { void** lpVtbl; IntPtr handle; }

    public unsafe struct IReferenceClock { void** lpVtbl; IntPtr handle; }

    public unsafe struct IMediaSample
    {
        void** lpVtbl;
        IntPtr handle;

        MediaSample Sample { get { fixed (void* p = &this) return ComObject.Of<MediaSample>(p); } }

        public int GetPointer(byte** ppBuffer) { *ppBuffer = (byte*)Sample.data; return 0; }
        public int GetActualDataLength() { return Sample.length; }
        /// <summary>
        /// There is no check against the buffer size in this stub; the base class CMediaSample
        /// returns VFW_E_BUFFER_OVERFLOW for a length larger than its buffer.
        /// </summary>
        public int SetActualDataLength(int length) { Sample.length = length; return 0; }
        public int GetTime(long* pTimeStart, long* pTimeEnd) { *pTimeStart = Sample.start; *pTimeEnd = Sample.end; return 0; }
    }

    sealed class MediaSample : ComObject
    {
        internal readonly IntPtr data;
        internal readonly int size;
        internal int length;
        internal long start, end;

        public MediaSample(int size) { this.size = size; data = Marshal.AllocHGlobal(Math.Max(1, size)); }
        protected override void OnFinalRelease() { Marshal.FreeHGlobal(data); }
    }

    /// <summary>CBaseFilter: a filter knows the graph it joined and whether a stream reaches it.</summary>
    public abstract unsafe class CBaseFilter : ComObject
    {
        internal FilterGraph joined;

        /// <summary>The graph the filter was added to (no reference is added).</summary>
        public IGraphBuilder* Graph { get { return joined == null ? null : (IGraphBuilder*)joined.Pointer; } }

        /// <summary>Whether RenderFile connected a stream to this filter.</summary>
        public bool IsConnected { get; internal set; }
    }

    /// <summary>CBaseRenderer: takes the samples of one stream.</summary>
    public abstract unsafe class CBaseRenderer : CBaseFilter
    {
        /// <summary>Set while the graph stops or seeks: a renderer waiting for room gives up.</summary>
        public bool IsFlushing { get; internal set; }

        public abstract int CheckMediaType(MediaType type);

        /// <summary>S_OK to go on; anything else ends the stream's delivery.</summary>
        public abstract int DoRenderSample(IMediaSample* sample);

        public virtual int EndOfStream() { return 0; }
    }

    /// <summary>CTransformFilter: turns each input sample into an output sample of its output type.</summary>
    public abstract unsafe class CTransformFilter : CBaseFilter
    {
        public abstract int CheckInputType(MediaType type);
        public abstract MediaType GetOutputType(MediaType input);
        public abstract int Transform(IMediaSample* input, IMediaSample* output);
    }

    /// <summary>CBaseReferenceClock: the time, in 100 ns units of stream time.</summary>
    public abstract class CBaseReferenceClock : ComObject
    {
        public abstract long GetTime();
    }

    /// <summary>The stand-in video renderer: takes each frame and notes its time; shows nothing.</summary>
    public sealed unsafe class VideoRenderer : CBaseRenderer
    {
        static readonly List<long> rendered = new List<long>();

        /// <summary>The start times of the frames rendered so far, in order, by every instance.</summary>
        public static long[] RenderedFrameTimes { get { lock (rendered) return rendered.ToArray(); } }

        public override int CheckMediaType(MediaType type) { return type.Kind == MediaKind.Video ? 0 : quartz.VFW_E_TYPE_NOT_ACCEPTED; }

        public override int DoRenderSample(IMediaSample* sample)
        {
            long start, end;
            sample->GetTime(&start, &end);
            lock (rendered) rendered.Add(start);
            return 0;
        }
    }

    /// <summary>One stream of the file: its type and its data as (offset, size) chunks.</summary>
    sealed class StreamInfo
    {
        internal MediaType Type = new MediaType();
        internal MediaType Output;  // what the transform (if any) hands the renderer
        internal readonly List<long[]> Chunks = new List<long[]>();
        internal long FrameTicks;   // video: the time of one frame
        internal CTransformFilter Transform;
        internal CBaseRenderer Renderer;
        internal long Next;         // audio: byte offset; video: frame index
        internal long Bytes { get { long n = 0; foreach (long[] c in Chunks) n += c[1]; return n; } }
    }

    sealed unsafe class FilterGraph : ComObject
    {
        readonly List<CBaseFilter> filters = new List<CBaseFilter>();
        readonly List<StreamInfo> streams = new List<StreamInfo>();
        readonly List<Thread> threads = new List<Thread>();
        readonly object gate = new object();
        string path;
        internal CBaseReferenceClock Clock;
        internal _FilterState State;
        long baseTime;          // stream time when the default clock last started
        long runningSince = -1; // Environment ticks when it started, -1 while frozen
        volatile bool stopping;

        internal long Duration { get; private set; }

        internal int AddFilter(CBaseFilter filter)
        {
            filter.joined = this;
            filters.Add(filter);
            Marshal.AddRef((IntPtr)filter.Pointer);
            return 0;
        }

        internal int RenderFile(string file)
        {
            try
            {
                path = file;
                MediaFile.Parse(file, streams);
            }
            catch (Exception)
            {
                streams.Clear();
                return quartz.VFW_E_INVALID_FILE_FORMAT;
            }
            foreach (StreamInfo s in streams)
            {
                MediaType type = s.Type;
                if (s.Type.Kind == MediaKind.Audio)
                    foreach (CBaseFilter f in filters)
                        if (f is CTransformFilter && ((CTransformFilter)f).CheckInputType(type) == 0)
                        {
                            s.Transform = (CTransformFilter)f;
                            type = s.Transform.GetOutputType(type);
                            break;
                        }
                s.Output = type;
                foreach (CBaseFilter f in filters)
                    if (f is CBaseRenderer && !f.IsConnected && ((CBaseRenderer)f).CheckMediaType(type) == 0)
                    {
                        s.Renderer = (CBaseRenderer)f;
                        break;
                    }
                if (s.Renderer == null && s.Type.Kind == MediaKind.Video)
                    s.Renderer = new VideoRenderer { joined = this };
                // A single stream that no added filter accepts fails the whole call in this stub,
                // and no default audio renderer is inserted. DirectShow inserts its default
                // renderers and can report a partial render with VFW_S_PARTIAL_RENDER.
                if (s.Renderer == null) return quartz.VFW_E_CANNOT_RENDER;
                s.Renderer.IsConnected = true;
                if (s.Transform != null) s.Transform.IsConnected = true;
                long length = s.Type.Kind == MediaKind.Audio ? s.Bytes * TimeSpan.TicksPerSecond / s.Type.Audio.nAvgBytesPerSec : s.Chunks.Count * s.FrameTicks;
                Duration = Math.Max(Duration, length);
            }
            return streams.Count > 0 ? 0 : quartz.VFW_E_INVALID_FILE_FORMAT;
        }

        long StreamTime()
        {
            if (Clock != null) return Clock.GetTime();
            lock (gate) return runningSince < 0 ? baseTime : baseTime + (Environment.TickCount - runningSince) * 10000L;
        }

        internal void SetState(_FilterState state)
        {
            if (state == State) return;
            if (state == _FilterState.State_Stopped) StopStreams();
            lock (gate)
            {
                if (State == _FilterState.State_Running) baseTime = StreamTime();
                runningSince = state == _FilterState.State_Running ? Environment.TickCount : -1;
                State = state;
            }
            if (state != _FilterState.State_Stopped && threads.Count == 0) StartStreams();
        }

        internal void Seek(long position)
        {
            _FilterState state = State;
            StopStreams();
            lock (gate)
            {
                baseTime = position;
                if (runningSince >= 0) runningSince = Environment.TickCount;
            }
            foreach (StreamInfo s in streams)
                s.Next = s.Type.Kind == MediaKind.Audio
                    ? position * s.Type.Audio.nAvgBytesPerSec / TimeSpan.TicksPerSecond / s.Type.Audio.nBlockAlign * s.Type.Audio.nBlockAlign
                    : (position + s.FrameTicks - 1) / s.FrameTicks;
            // A running graph re-cues its renderers after a seek: delivery resumes a little later.
            if (state != _FilterState.State_Stopped) StartStreams(100);
        }

        void StartStreams(int cueMilliseconds = 0)
        {
            stopping = false;
            foreach (StreamInfo s in streams)
            {
                StreamInfo stream = s;
                stream.Renderer.IsFlushing = false;
                var thread = new Thread(() => { Thread.Sleep(cueMilliseconds); Deliver(stream); }) { IsBackground = true, Name = "graphStandIn" };
                threads.Add(thread);
                thread.Start();
            }
        }

        void StopStreams()
        {
            stopping = true;
            foreach (StreamInfo s in streams) s.Renderer.IsFlushing = true;
            foreach (Thread t in threads) t.Join();
            threads.Clear();
        }

        /// <summary>Hands a stream's samples, with their times, to its filters.</summary>
        void Deliver(StreamInfo s)
        {
            using (var file = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                bool audio = s.Type.Kind == MediaKind.Audio;
                tWAVEFORMATEX wf = s.Type.Audio;
                int piece = audio ? Math.Max(wf.nBlockAlign, (int)wf.nAvgBytesPerSec / 20 / wf.nBlockAlign * wf.nBlockAlign) : 0;
                while (!stopping)
                {
                    byte[] data;
                    long start, end;
                    if (audio)
                    {
                        data = Read(file, s, s.Next, piece);
                        if (data.Length == 0) break;
                        start = s.Next * TimeSpan.TicksPerSecond / wf.nAvgBytesPerSec;
                        s.Next += data.Length;
                        end = s.Next * TimeSpan.TicksPerSecond / wf.nAvgBytesPerSec;
                    }
                    else
                    {
                        if (s.Next >= s.Chunks.Count) break;
                        long[] chunk = s.Chunks[(int)s.Next];
                        start = s.Next * s.FrameTicks;
                        end = start + s.FrameTicks;
                        while (!stopping && StreamTime() < start) Thread.Sleep(5);
                        if (stopping) return;
                        data = new byte[chunk[1]];
                        file.Position = chunk[0];
                        file.Read(data, 0, data.Length);
                        s.Next++;
                    }
                    if (Render(s, data, start, end) != 0) return;
                }
                if (!stopping) s.Renderer.EndOfStream();
            }
        }

        int Render(StreamInfo s, byte[] data, long start, long end)
        {
            var input = (IMediaSample*)Create(new MediaSample(data.Length));
            IMediaSample* output = null;
            try
            {
                MediaSample sample = Of<MediaSample>(input);
                Marshal.Copy(data, 0, sample.data, data.Length);
                sample.length = data.Length;
                sample.start = start;
                sample.end = end;
                if (s.Transform == null) return s.Renderer.DoRenderSample(input);
                output = (IMediaSample*)Create(new MediaSample(data.Length / s.Type.Audio.nBlockAlign * s.Output.Audio.nBlockAlign));
                Of<MediaSample>(output).start = start;
                Of<MediaSample>(output).end = end;
                int hr = s.Transform.Transform(input, output);
                return hr != 0 ? hr : s.Renderer.DoRenderSample(output);
            }
            finally
            {
                Marshal.Release((IntPtr)input);
                if (output != null) Marshal.Release((IntPtr)output);
            }
        }

        /// <summary>Reads up to count bytes of an audio stream from its byte offset, across chunks.</summary>
        static byte[] Read(FileStream file, StreamInfo s, long offset, int count)
        {
            var result = new MemoryStream();
            foreach (long[] c in s.Chunks)
            {
                if (offset >= c[1]) { offset -= c[1]; continue; }
                int n = (int)Math.Min(c[1] - offset, count - result.Length);
                var bytes = new byte[n];
                file.Position = c[0] + offset;
                n = file.Read(bytes, 0, n);
                result.Write(bytes, 0, n);
                offset = 0;
                if (result.Length >= count) break;
            }
            return result.ToArray();
        }

        protected override void OnFinalRelease()
        {
            StopStreams();
            foreach (CBaseFilter f in filters)
                if (f.Pointer != null) Marshal.Release((IntPtr)f.Pointer);
            filters.Clear();
        }
    }

    /// <summary>Reads the streams of a PCM WAV or an AVI (PCM sound, uncompressed video) file.</summary>
    static class MediaFile
    {
        internal static void Parse(string path, List<StreamInfo> streams)
        {
            using (var reader = new BinaryReader(File.OpenRead(path)))
            {
                if (Tag(reader) != "RIFF") throw new InvalidDataException("Not a RIFF file.");
                reader.ReadInt32();
                string form = Tag(reader);
                long end = reader.BaseStream.Length;
                if (form == "WAVE")
                {
                    var s = new StreamInfo();
                    streams.Add(s);
                    Walk(reader, end, streams, s, 0);
                }
                else if (form == "AVI ")
                    Walk(reader, end, streams, null, 0);
                else throw new InvalidDataException("Not WAV or AVI.");
                foreach (StreamInfo s in streams)
                {
                    if (s.Type.Kind == MediaKind.Audio)
                    {
                        tWAVEFORMATEX f = s.Type.Audio;
                        if (f.wFormatTag != 1 || (f.wBitsPerSample != 8 && f.wBitsPerSample != 16) || f.nChannels < 1 || f.nChannels > 2)
                            throw new InvalidDataException("Not 8 or 16-bit PCM.");
                    }
                    else if (s.FrameTicks <= 0) throw new InvalidDataException("No frame rate.");
                }
                if (streams.Count == 0 || streams.Exists(s => s.Chunks.Count == 0 && s.Type.Kind == MediaKind.Audio))
                    throw new InvalidDataException("No data.");
            }
        }

        static string Tag(BinaryReader r) { return Encoding.ASCII.GetString(r.ReadBytes(4)); }

        static void Walk(BinaryReader r, long end, List<StreamInfo> streams, StreamInfo wave, long microSecPerFrame)
        {
            while (r.BaseStream.Position + 8 <= end)
            {
                string id = Tag(r);
                long size = r.ReadUInt32();
                long body = r.BaseStream.Position;
                long next = Math.Min(end, body + size + (size & 1));
                if (id == "LIST")
                {
                    string list = Tag(r);
                    if (list == "strl") streams.Add(new StreamInfo());
                    Walk(r, body + size, streams, wave, microSecPerFrame);
                }
                else if (id == "avih") microSecPerFrame = r.ReadUInt32();
                else if (id == "strh")
                {
                    StreamInfo s = streams[streams.Count - 1];
                    string type = Tag(r);
                    s.Type.Kind = type == "vids" ? MediaKind.Video : MediaKind.Audio;
                    r.ReadBytes(16);
                    uint scale = r.ReadUInt32(), rate = r.ReadUInt32();
                    s.FrameTicks = rate > 0 ? scale * TimeSpan.TicksPerSecond / rate : microSecPerFrame * 10;
                }
                else if (id == "strf" || id == "fmt ")
                {
                    StreamInfo s = wave ?? streams[streams.Count - 1];
                    if (s.Type.Kind == MediaKind.Audio)
                        s.Type.Audio = new tWAVEFORMATEX
                        {
                            wFormatTag = r.ReadUInt16(), nChannels = r.ReadUInt16(), nSamplesPerSec = r.ReadUInt32(),
                            nAvgBytesPerSec = r.ReadUInt32(), nBlockAlign = r.ReadUInt16(), wBitsPerSample = r.ReadUInt16()
                        };
                    else
                    {
                        r.ReadBytes(16);    // BITMAPINFOHEADER: size, width, height, planes, bit count
                        if (r.ReadUInt32() != 0) throw new InvalidDataException("Compressed video.");
                    }
                }
                else if (id == "data" && wave != null) wave.Chunks.Add(new[] { body, size });
                else if (wave == null && id.Length == 4 && char.IsDigit(id[0]) && char.IsDigit(id[1]))
                {
                    int index = (id[0] - '0') * 10 + (id[1] - '0');
                    if (index < streams.Count) streams[index].Chunks.Add(new[] { body, size });
                }
                r.BaseStream.Position = next;
            }
        }
    }
}
