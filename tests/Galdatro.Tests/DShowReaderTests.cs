/*
 * Tests DShowReader on WAV and AVI files that Media builds. Each test opens a file with a
 * StandardEffector and an AudioOutput that writes a new WAV file, then plays the file or closes
 * the reader mid-session. It then measures the written sound and, for the AVI, the frame times
 * that VideoRenderer recorded. Together the tests cover the change to 16-bit stereo, seeking,
 * tempo, closing during a session and refusing a text file.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using windows.media.streaming;
using Xunit;

namespace Galdatro.Tests
{
    public class DShowReaderTests
    {
        [Fact]
        public void An8BitMonoWavPlaysAsTheSameToneIn16BitStereoAndEndsByItself()
        {
            string file = Media.Temp(".wav"), wav;
            // One second of 441 Hz at half level, written as 8-bit mono at 22050 Hz: WriteWav
            // keeps the high byte of each sample plus 128.
            Media.WriteWav(file, Media.Tone(22050, 1, 441, 1, 0.5), 22050, 1, 8);
            using (var effector = new StandardEffector())
            using (AudioOutput output = Media.Output(out wav))
            {
                // The ASF reader refuses this WAV, so this file can be played only by the DShow
                // reader.
                Assert.Null(ASFReader.TryOpen(file, effector, output));
                using (DShowReader reader = DShowReader.TryOpen(file, effector, output))
                {
                    Assert.InRange(reader.Metadata.Duration.TotalSeconds, 0.99, 1.01);
                    Assert.True(reader.Metadata.Seekable);
                    Media.PlayToEnd(reader, 10);
                }
            }
            int rate, channels;
            short[] played = Media.ReadWav(wav, out rate, out channels);
            Assert.Equal(22050, rate);
            // The result is 16-bit stereo at the source rate, with the mono channel on both sides.
            Assert.Equal(2, channels);
            // The lower length bound lets one 4000-frame effector section at the tail go unplayed;
            // a half-level sine has an RMS of 0.5 × 32767 / √2 ≈ 11585, checked within 5%.
            double[] left = Media.Sounding(played, 2, 0), right = Media.Sounding(played, 2, 1);
            Assert.InRange(left.Length / 22050.0, 0.95 - 4000 / 22050.0, 1.05);
            Assert.InRange(Media.Frequency(left, rate), 432, 450);
            Assert.InRange(Media.Frequency(right, rate), 432, 450);
            // 8-bit steps of 256 become the 16-bit level.
            Assert.InRange(Media.Rms(left), 0.5 * 32767 / Math.Sqrt(2) * 0.95, 0.5 * 32767 / Math.Sqrt(2) * 1.05);
        }

        [Fact]
        public void ASeekToTheMiddlePlaysFromThere()
        {
            string file = Media.Temp(".wav"), wav;
            Media.WriteWav(file, Media.Tone(44100, 2, 441, 1, 0.5).Concat(Media.Tone(44100, 2, 882, 1, 0.5)).ToArray(), 44100, 2, 16);
            using (var effector = new StandardEffector())
            using (AudioOutput output = Media.Output(out wav))
            using (DShowReader reader = DShowReader.TryOpen(file, effector, output))
            {
                // Seeking to 1.1 s into the two tones leaves about 0.9 s of the 882 Hz tone, and
                // an unplayed tail can make it shorter.
                reader.Seek(TimeSpan.FromSeconds(1.1));
                Media.PlayToEnd(reader, 10);
            }
            int rate, channels;
            double[] left = Media.Sounding(Media.ReadWav(wav, out rate, out channels), 2, 0);
            Assert.InRange(left.Length / 44100.0, 0.75, 0.95);
            Assert.InRange(Media.Frequency(left, rate), 860, 900);
        }

        [Fact]
        public void AnAviPlaysItsSoundWhileItsVideoClockFollowsTheTicksAtTheTempo()
        {
            string file = Media.Temp(".avi"), wav;
            // Two seconds of sound with 8x8 video at 25 frames a second: 50 video frames 40 ms
            // apart, each followed by 1764 stereo frames (7056 bytes) of audio.
            Media.WriteAvi(file, Media.Tone(44100, 2, 441, 2, 0.5), 44100, 25);
            // RenderedFrameTimes keeps growing across tests, so only the entries added after this
            // count belong to this playback.
            int before = VideoRenderer.RenderedFrameTimes.Length;
            using (var effector = new StandardEffector())
            using (AudioOutput output = Media.Output(out wav))
            using (DShowReader reader = DShowReader.TryOpen(file, effector, output))
            {
                // Tempo 2 is set on the effector, with RecalcBufferLength called after the change,
                // and on the output as well.
                effector.Tempo = 2;
                effector.RecalcBufferLength();
                output.SetTempo(2);
                Media.PlayToEnd(reader, 10);
            }
            long[] frames = VideoRenderer.RenderedFrameTimes.Skip(before).ToArray();
            int rate, channels;
            double[] left = Media.Sounding(Media.ReadWav(wav, out rate, out channels), 2, 0);
            Assert.InRange(Media.Frequency(left, rate), 432, 450);
            // From 30 to 50 of the 50 frames may be rendered, and each keeps its file time 400000
            // ticks (40 ms) after the one before. At tempo 2 the last frame time of about 2 s of
            // video is compared with about 1 s of sound played, so the ratio is near 2.
            Assert.InRange(frames.Length, 30, 50);
            for (int i = 1; i < frames.Length; i++) Assert.Equal(frames[i - 1] + 400000, frames[i]);
            Assert.InRange(TimeSpan.FromTicks(frames.Last()).TotalSeconds / (left.Length / 44100.0), 1.8, 2.2);
        }

        [Fact]
        public void ClosingWhileReadingEndsTheReadingSessionFirst()
        {
            string file = Media.Temp(".wav"), wav;
            Media.WriteWav(file, Media.Tone(44100, 2, 441, 3, 0.5), 44100, 2, 16);
            var end = new ManualResetEvent(false);
            using (var effector = new StandardEffector())
            using (AudioOutput output = Media.Output(out wav))
            {
                DShowReader reader = DShowReader.TryOpen(file, effector, output);
                // The file is 3 s long, so a Close after 300 ms comes mid-session, and the end
                // event must already be set when Close returns.
                reader.Start(end);
                Thread.Sleep(300);
                reader.Close();
                Assert.True(end.WaitOne(0), "the reading session was still running");
            }
        }

        [Fact]
        public void ATextFileGivesNull()
        {
            string text = Media.Temp(".txt"), wav;
            // The text starts with the letters RIFF but is not a media file, so TryOpen must give
            // null.
            File.WriteAllText(text, "RIFF? いいえ、ただの文章です。");
            using (var effector = new StandardEffector())
            using (AudioOutput output = Media.Output(out wav))
                Assert.Null(DShowReader.TryOpen(text, effector, output));
        }
    }
}
