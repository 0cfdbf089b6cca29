/*
 * Checks RadioListener against locally served media. An MP3 of a one-second 441 Hz tone is served,
 * opened by URL under each scheme in the theory, and played to the end into an output that records
 * to a WAV file. The recorded left channel is then measured for length and pitch. A second test
 * opens a free port where nothing is served and expects errors.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

namespace Galdatro.Tests
{
    public class RadioListenerTests
    {
        /// <summary>
        /// Polls every 100 ms for up to 10 seconds and stops early once the listener opens or
        /// reports errors. Any errors are joined into the first assertion's message, so a timeout
        /// with no errors fails on IsOpened instead.
        /// </summary>
        static void WaitOpened(RadioListener reader)
        {
            var clock = Stopwatch.StartNew();
            while (!reader.IsOpened && !reader.HasErrors() && clock.Elapsed.TotalSeconds < 10) Thread.Sleep(100);
            Assert.False(reader.HasErrors(), string.Join("; ", Array.ConvertAll(reader.GetErrors(), e => e.ToString())));
            Assert.True(reader.IsOpened);
        }

        [Theory]
        [InlineData("http")]
        [InlineData("mms")]
        public void AStreamedMp3ToneOpensPlaysAndEndsByItself(string scheme)
        {
            string url, wav;
            byte[] mp3 = File.ReadAllBytes(Media.Mp3(Media.Tone(44100, 2, 441, 1, 0.5), 44100, 2, "Radio Tone", "Galdatro Tests"));
            // Only the first four characters of the served URL are replaced by the theory's
            // scheme, so the mms case opens the same host, port and path.
            using (Media.Serve(mp3, "audio/mpeg", out url))
            using (var effector = new StandardEffector())
            using (AudioOutput output = Media.Output(out wav))
            using (RadioListener reader = RadioListener.TryOpen(scheme + url.Substring(4) + "tone.mp3", effector, output))
            {
                WaitOpened(reader);
                Assert.Equal("Radio Tone", reader.Metadata.Title);
                Assert.Equal(128000, reader.Metadata.Bitrate);
                Assert.False(reader.Metadata.Seekable);
                Media.PlayToEnd(reader, 10);
            }
            int rate, channels;
            double[] left = Media.Sounding(Media.ReadWav(wav, out rate, out channels), 2, 0);
            // The sounding part of the left channel must last between 0.8 and 1.15 s of the
            // encoded second, with its frequency within 432 to 450 Hz around 441.
            Assert.InRange(left.Length / 44100.0, 0.8, 1.15);
            Assert.InRange(Media.Frequency(left, rate), 432, 450);
        }

        [Fact]
        public void AClosedPortGivesErrorsWithinAFewSeconds()
        {
            string wav;
            using (var effector = new StandardEffector())
            using (AudioOutput output = Media.Output(out wav))
            using (RadioListener reader = RadioListener.TryOpen("http://127.0.0.1:" + Media.FreePort() + "/radio", effector, output))
            {
                var clock = Stopwatch.StartNew();
                while (!reader.HasErrors() && clock.Elapsed.TotalSeconds < 5) Thread.Sleep(100);
                Assert.True(reader.HasErrors());
                Assert.False(reader.IsOpened);
            }
        }
    }
}
