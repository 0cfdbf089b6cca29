/*
 * Tests AudioOutput's writing thread directly. Each test sets a 44.1 kHz 16-bit stereo format,
 * starts writing with an error sink and an event the thread sets when it ends, and queues a tone
 * through Feed from another thread the way a reader does. It then checks the start and stop
 * events, the reported positions and the WAV that was written. Stop, Flush, EndOfStream and
 * Dispose are each checked for how they end or empty the writing.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using Xunit;

namespace Galdatro.Tests
{
    public unsafe class AudioOutputTests
    {
        /// <summary>
        /// Keeps every error the output reports, so a test can assert that none occurred.
        /// </summary>
        class Errors : IErrorInfo
        {
            public readonly List<Exception> List = new List<Exception>();
            public void NotifyError(Exception ex) { List.Add(ex); }
            public Exception[] GetErrors() { return List.ToArray(); }
            public bool HasErrors() { return List.Count > 0; }
        }

        /// <summary>
        /// Hands the tone to the output in chunks from another thread, as a reader does, retrying while it
        /// has no room; each chunk is stamped (or -1 after the first when stampAll is false). EndOfStream follows.
        /// </summary>
        static Thread Feed(AudioOutput output, short[] tone, long firstTicks, bool stampAll, bool endOfStream = true)
        {
            var thread = new Thread(() =>
            {
                // 17640 bytes is 0.1 s of 44.1 kHz 16-bit stereo (44100 × 4 / 10); the last chunk
                // holds whatever is left.
                const int chunk = 17640;
                fixed (short* p = tone)
                    for (int offset = 0; offset < tone.Length * 2; offset += chunk)
                    {
                        int bytes = Math.Min(chunk, tone.Length * 2 - offset);
                        // The stamp comes from the byte offset at 176400 bytes a second: offset
                        // 17640 on a 10 s start gives 100,000,000 + 1,000,000 ticks, that is 10.1
                        // s. When Receive reports no room, the same chunk is offered again after 5
                        // ms.
                        long ticks = offset == 0 || stampAll ? firstTicks + offset * 10000000L / 176400 : -1;
                        while (!output.Receive((IntPtr)((byte*)p + offset), bytes, new TimeSpan(ticks))) Thread.Sleep(5);
                    }
                // Without EndOfStream the writing thread keeps waiting for data, so tests that
                // pass false end it with Stop or call EndOfStream themselves.
                if (endOfStream) output.EndOfStream();
            });
            thread.Start();
            // Returned so a caller can Join it and have all the data queued before the output
            // starts.
            return thread;
        }

        [Fact]
        public void DataComesOutAfterTheCountDownWhilePositionsRunFromMinusTheCountDownToTheLastTimestamp()
        {
            string wav;
            var end = new ManualResetEvent(false);
            using (AudioOutput output = Media.Output(out wav))
            {
                var positions = new List<TimeSpan>();
                int started = 0, stopped = 0;
                output.WritingStart += delegate { started++; };
                output.WritingStop += delegate { stopped++; };
                output.PositionChanged += (s, e) => { lock (positions) positions.Add(e.Position); };
                output.SetFormat(new PCMFormat(44100, 16, 2));
                // With a 0.5 s count-down, the first sound lands at frame 22050 (0.5 × 44100) and
                // the first reported position is about -0.5 s.
                output.CountDown = TimeSpan.FromSeconds(0.5);
                var errors = new Errors();
                output.Start(errors, end);
                // Stamped from 10 s: the 0.5 s tone is 88200 bytes, so its last chunk starts at
                // offset 70560 and is stamped 10.4 s, which keeps the last position between 10.3
                // and 10.5.
                Feed(output, Media.Tone(44100, 2, 441, 0.5, 0.5), TimeSpan.FromSeconds(10).Ticks, true);
                Assert.True(end.WaitOne(15000), "writing did not end");
                Assert.Empty(errors.List);
                Assert.Equal(1, started);
                Assert.Equal(1, stopped);

                int rate, channels;
                short[] played = Media.ReadWav(wav, out rate, out channels);
                // The index of the first interleaved sample above 300, halved to give a frame
                // index.
                int first = Array.FindIndex(played, s => Math.Abs((int)s) > 300) / 2;
                Assert.InRange(first, 22050, 22050 + 100);
                Assert.InRange(Media.Frequency(Media.Sounding(played, 2, 0), rate), 436, 446);

                Assert.InRange(positions.First().TotalSeconds, -0.51, -0.4);
                Assert.InRange(positions.Last().TotalSeconds, 10.3, 10.5);
                for (int i = 1; i < positions.Count; i++) Assert.True(positions[i] >= positions[i - 1]);
            }
        }

        [Fact]
        public void AtTempoTwoThePositionMovesTwiceAsFastAsTheAudioPlayed()
        {
            string wav;
            var end = new ManualResetEvent(false);
            using (AudioOutput output = Media.Output(out wav))
            {
                var clock = Stopwatch.StartNew();
                var seen = new List<Tuple<double, double>>();
                output.PositionChanged += (s, e) => { lock (seen) seen.Add(Tuple.Create(clock.Elapsed.TotalSeconds, e.Position.TotalSeconds)); };
                output.SetFormat(new PCMFormat(44100, 16, 2));
                // At tempo 2, with only the first chunk stamped, the position should advance twice
                // as fast as wall-clock time, so two seconds of sound move it through about four.
                output.SetTempo(2);
                output.Start(new Errors(), end);
                // Two seconds of sound: a span long enough for the timing of the events (the position moves through four).
                Feed(output, Media.Tone(44100, 2, 441, 2, 0.5), 0, false);
                Assert.True(end.WaitOne(15000), "writing did not end");

                // Only positions past zero are kept, so the time before the position starts moving
                // does not flatten the slope of position over elapsed time.
                var moving = seen.Where(x => x.Item2 > 0).ToList();
                double ratio = (moving.Last().Item2 - moving.First().Item2) / (moving.Last().Item1 - moving.First().Item1);
                Assert.InRange(ratio, 1.8, 2.2);
            }
        }

        [Fact]
        public void StopEndsWritingEarlyAndFlushDropsWhatIsQueued()
        {
            string wav;
            var end = new ManualResetEvent(false);
            using (AudioOutput output = Media.Output(out wav))
            {
                output.SetFormat(new PCMFormat(44100, 16, 2));
                // All 0.35 s is queued before Start, so a Stop at 150 ms cuts it short, and the
                // end event must already be set when Stop returns.
                Feed(output, Media.Tone(44100, 2, 441, 0.35, 0.5), 0, true, false).Join();
                var clock = Stopwatch.StartNew();
                output.Start(new Errors(), end);
                Thread.Sleep(150);
                output.Stop();
                Assert.True(end.WaitOne(0));
                Assert.InRange(clock.Elapsed.TotalSeconds, 0, 0.4);

                // The event is reused; the 0.2 s queued next is dropped by Flush before Start, so
                // EndOfStream ends the writing without that tone being played.
                end.Reset();
                Feed(output, Media.Tone(44100, 2, 441, 0.2, 0.5), 0, true, false).Join();
                output.Flush();
                output.Start(new Errors(), end);
                output.EndOfStream();
                Assert.True(end.WaitOne(15000), "writing did not end");
                int rate, channels;
                short[] played = Media.ReadWav(wav, out rate, out channels);
                // Only what played before the stop is in the file: less than the 0.35 s received, and nothing flushed.
                Assert.InRange(Media.Sounding(played, 2, 0).Length, 1, 44100 * 0.28);
            }
        }
    
        [Fact]
        public void DisposingWhileWritingEndsTheWritingThreadFirst()
        {
            string wav;
            var end = new ManualResetEvent(false);
            var errors = new Errors();
            // Started with no data and no EndOfStream, so the thread is still waiting when Dispose
            // runs; Dispose must end it and set the event before returning, with no error
            // reported.
            AudioOutput output = Media.Output(out wav);
            output.SetFormat(new PCMFormat(44100, 16, 2));
            output.Start(errors, end);
            Thread.Sleep(200);
            output.Dispose();
            Assert.True(end.WaitOne(0), "the writing thread was still running");
            Assert.Empty(errors.List);
        }
    }
}
