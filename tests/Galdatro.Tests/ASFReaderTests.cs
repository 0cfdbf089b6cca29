/*
 * Tests ASFReader by building an MP3 with Media, opening it with a StandardEffector and an
 * AudioOutput that writes a new WAV file, playing it to the end, and then reading the WAV back to
 * measure its length, channels and pitch. The reader is closed before its written sound is
 * measured, and the null test opens nothing, so one effector and one output serve both of its
 * files.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace Galdatro.Tests
{
    public class ASFReaderTests
    {
        [Theory]
        [InlineData(44100, 2)]
        [InlineData(22050, 1)]
        public void AnMp3OpensWithItsTagsAndPlaysItsToneToTheEnd(int rate, int channels)
        {
            // One second of a 441 Hz tone at half level, encoded at 128 kbit/s with title and
            // author tags, so the tag and bitrate checks below have known values.
            string mp3 = Media.Mp3(Media.Tone(rate, channels, 441, 1, 0.5), rate, channels, "Test Tone", "Galdatro Tests");
            string wav;
            using (var effector = new StandardEffector())
            using (AudioOutput output = Media.Output(out wav))
            {
                // TryOpen gives null for files this reader does not take (see the WAV and text
                // test), so NotNull is checked before the reader is used.
                ASFReader reader = ASFReader.TryOpen(mp3, effector, output);
                Assert.NotNull(reader);
                using (reader)
                {
                    Assert.True(reader.IsOpened);
                    Assert.Equal("Test Tone", reader.Metadata.Title);
                    Assert.Equal("Galdatro Tests", reader.Metadata.Author);
                    Assert.Equal(128000, reader.Metadata.Bitrate);
                    // The range 0.95 to 1.15 s leaves room around the one-second tone for what the
                    // encoding adds.
                    Assert.InRange(reader.Metadata.Duration.TotalSeconds, 0.95, 1.15);
                    Assert.True(reader.Metadata.Seekable);
                    Media.PlayToEnd(reader, 10);
                }
                int outRate, outChannels;
                short[] played = Media.ReadWav(wav, out outRate, out outChannels);
                Assert.Equal(rate, outRate);
                // Two channels in both cases: the 22050 Hz mono file also comes out as stereo.
                Assert.Equal(2, outChannels);
                // Sounding drops the frames at or below a level of 300 at both ends, so the length
                // counts only the audible tone.
                double[] left = Media.Sounding(played, 2, 0), right = Media.Sounding(played, 2, 1);
                // The effector takes whole sections (4000 frames): a shorter tail is not played.
                Assert.InRange(left.Length / (double)rate, 0.95 - 4000.0 / rate, 1.15);
                // Frequency counts rising zero crossings in the middle half: a 441 Hz tone gives
                // about 441 crossings a second, accepted from 432 to 450.
                Assert.InRange(Media.Frequency(left, rate), 432, 450);
                Assert.InRange(Media.Frequency(right, rate), 432, 450);
            }
        }

        [Fact]
        public void ASeekToTheMiddlePlaysFromThere()
        {
            // One second at 441 Hz, then one at 882 Hz.
            short[] tone = Media.Tone(44100, 2, 441, 1, 0.5).Concat(Media.Tone(44100, 2, 882, 1, 0.5)).ToArray();
            string mp3 = Media.Mp3(tone, 44100, 2, null, null);
            string wav;
            using (var effector = new StandardEffector())
            using (AudioOutput output = Media.Output(out wav))
            using (ASFReader reader = ASFReader.TryOpen(mp3, effector, output))
            {
                // Seeking to 1.1 s skips the whole 441 Hz second and 0.1 s of the 882 Hz one,
                // leaving about 0.9 s; hence a length of 0.8 to 1.0 s and a pitch of 860 to 900
                // Hz.
                reader.Seek(TimeSpan.FromSeconds(1.1));
                Media.PlayToEnd(reader, 10);
            }
            int rate, channels;
            double[] left = Media.Sounding(Media.ReadWav(wav, out rate, out channels), 2, 0);
            Assert.InRange(left.Length / 44100.0, 0.8, 1.0);
            Assert.InRange(Media.Frequency(left, rate), 860, 900);
        }

        [Fact]
        public void AWavOrATextFileGivesNull()
        {
            // Both files are of kinds this reader does not take: a valid 16-bit PCM WAV and plain
            // text.
            string wav = Media.Temp(".wav"), text = Media.Temp(".txt"), output;
            Media.WriteWav(wav, Media.Tone(44100, 2, 441, 0.5, 0.5), 44100, 2, 16);
            File.WriteAllText(text, "これは音声ではありません。\\nnot sound\\n");
            using (var effector = new StandardEffector())
            using (AudioOutput audio = Media.Output(out output))
            {
                Assert.Null(ASFReader.TryOpen(wav, effector, audio));
                Assert.Null(ASFReader.TryOpen(text, effector, audio));
            }
        }
    }
}
