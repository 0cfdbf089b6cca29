using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Galdatro;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Galdatro.Tests
{
    /// <summary>Makes test sounds and files, and measures what the sound stand-in wrote.</summary>
    static class Media
    {
        public static string Temp(string extension)
        {
            return Path.Combine(Path.GetTempPath(), "galdatro-" + Guid.NewGuid().ToString("N") + extension);
        }

        /// <summary>Interleaved 16-bit samples of a sine tone, the same on every channel.</summary>
        public static short[] Tone(int rate, int channels, double frequency, double seconds, double amplitude)
        {
            int frames = (int)(rate * seconds);
            var samples = new short[frames * channels];
            for (int i = 0; i < frames; i++)
                for (int c = 0; c < channels; c++)
                    samples[i * channels + c] = (short)Math.Round(amplitude * 32767 * Math.Sin(2 * Math.PI * frequency * i / rate));
            return samples;
        }

        public static void WriteWav(string path, short[] samples, int rate, int channels, int bits)
        {
            byte[] data = bits == 16
                ? samples.SelectMany(BitConverter.GetBytes).ToArray()
                : samples.Select(s => (byte)((s >> 8) + 128)).ToArray();
            using (var w = new BinaryWriter(File.Create(path)))
            {
                w.Write("RIFF".ToCharArray()); w.Write(36 + data.Length); w.Write("WAVEfmt ".ToCharArray());
                w.Write(16); w.Write((short)1); w.Write((short)channels); w.Write(rate);
                w.Write(rate * channels * bits / 8); w.Write((short)(channels * bits / 8)); w.Write((short)bits);
                w.Write("data".ToCharArray()); w.Write(data.Length); w.Write(data);
            }
        }

        static byte[] Chunk(string id, byte[] body)
        {
            var m = new MemoryStream();
            var w = new BinaryWriter(m);
            w.Write(id.ToCharArray()); w.Write(body.Length); w.Write(body);
            if (body.Length % 2 == 1) w.Write((byte)0);
            return m.ToArray();
        }

        static byte[] List(string type, params byte[][] items)
        {
            return Chunk("LIST", type.Select(c => (byte)c).Concat(items.SelectMany(i => i)).ToArray());
        }

        static byte[] Ints(params int[] values) { return values.SelectMany(BitConverter.GetBytes).ToArray(); }

        /// <summary>An AVI file: 16-bit stereo PCM sound and an uncompressed 8x8 24-bit video at fps frames a second.</summary>
        public static void WriteAvi(string path, short[] stereo, int rate, int fps)
        {
            int frames = stereo.Length / 2 * fps / rate, perFrame = rate / fps * 4;
            byte[] audio = stereo.SelectMany(BitConverter.GetBytes).ToArray();
            byte[] picture = new byte[8 * 8 * 3];
            var movi = Enumerable.Range(0, frames).SelectMany(i => Chunk("00db", picture).Concat(Chunk("01wb", audio.Skip(i * perFrame).Take(perFrame).ToArray()))).ToArray();
            byte[] avih = Ints(1000000 / fps, 0, 0, 0, frames, 0, 2, 0, 8, 8, 0, 0, 0, 0);
            byte[] vids = "vidsDIB ".Select(c => (byte)c).Concat(Ints(0, 0, 0, 1, fps, 0, frames, 0, 0, 0, 0, 0)).ToArray();
            byte[] bitmap = Ints(40, 8, 8).Concat(BitConverter.GetBytes((short)1)).Concat(BitConverter.GetBytes((short)24)).Concat(Ints(0, picture.Length, 0, 0, 0, 0)).ToArray();
            byte[] auds = "auds".Select(c => (byte)c).Concat(Ints(0, 0, 0, 0, 4, rate * 4, 0, stereo.Length / 2, 0, 0, 4, 0, 0)).ToArray();
            byte[] wave = BitConverter.GetBytes((short)1).Concat(BitConverter.GetBytes((short)2)).Concat(Ints(rate, rate * 4))
                .Concat(BitConverter.GetBytes((short)4)).Concat(BitConverter.GetBytes((short)16)).ToArray();
            byte[] body = "AVI ".Select(c => (byte)c).Concat(List("hdrl", Chunk("avih", avih),
                List("strl", Chunk("strh", vids), Chunk("strf", bitmap)), List("strl", Chunk("strh", auds), Chunk("strf", wave))))
                .Concat(List("movi", movi)).ToArray();
            File.WriteAllBytes(path, Chunk("RIFF", body));
        }

        /// <summary>The 16-bit samples, rate and channels of a WAV file the sound stand-in wrote.</summary>
        public static short[] ReadWav(string path, out int rate, out int channels)
        {
            byte[] b = File.ReadAllBytes(path);
            channels = BitConverter.ToInt16(b, 22);
            rate = BitConverter.ToInt32(b, 24);
            var samples = new short[(b.Length - 44) / 2];
            Buffer.BlockCopy(b, 44, samples, 0, samples.Length * 2);
            return samples;
        }

        /// <summary>
        /// Encodes 16-bit samples with lame (the test machine's MP3 encoder), with ID3v2 tags when a title is given:
        /// the title, the author and an 8 KB cover picture (JPEG by its first bytes), as music files carry.
        /// </summary>
        public static string Mp3(short[] samples, int rate, int channels, string title, string author)
        {
            string wav = Temp(".wav"), mp3 = Temp(".mp3"), cover = Temp(".jpg");
            WriteWav(wav, samples, rate, channels, 16);
            if (title != null) File.WriteAllBytes(cover, new byte[] { 0xFF, 0xD8, 0xFF, 0xE0 }.Concat(new byte[8192]).ToArray());
            string tags = title == null ? "" : string.Format("--add-id3v2 --tt \"{0}\" --ta \"{1}\" --ti \"{2}\" ", title, author, cover);
            var lame = Process.Start(new ProcessStartInfo("lame", string.Format("--quiet -b 128 --resample {4} -m {0} {1}\"{2}\" \"{3}\"", channels == 1 ? "m" : "j", tags, wav, mp3, rate / 1000.0)) { UseShellExecute = false });
            lame.WaitForExit();
            File.Delete(wav); File.Delete(cover);
            Assert.Equal(0, lame.ExitCode);
            return mp3;
        }

        /// <summary>A port on 127.0.0.1 that nothing listens on now.</summary>
        public static int FreePort()
        {
            var listener = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            listener.Start();
            int port = ((System.Net.IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        /// <summary>Serves the file's bytes on 127.0.0.1 for any path until disposed; gives the base URL.</summary>
        public static System.Net.HttpListener Serve(byte[] body, string contentType, out string url)
        {
            int port = FreePort();
            url = "http://127.0.0.1:" + port + "/";
            var http = new System.Net.HttpListener();
            http.Prefixes.Add(url);
            http.Start();
            new Thread(() =>
            {
                try
                {
                    while (http.IsListening)
                    {
                        var context = http.GetContext();
                        context.Response.ContentType = contentType;
                        context.Response.ContentLength64 = body.Length;
                        try { context.Response.OutputStream.Write(body, 0, body.Length); context.Response.Close(); }
                        catch (Exception) { }
                    }
                }
                catch (Exception) { }
            }) { IsBackground = true }.Start();
            return http;
        }

        /// <summary>One channel of the frames whose level is above silence, from the first to the last.</summary>
        public static double[] Sounding(short[] samples, int channels, int channel)
        {
            int first = Array.FindIndex(samples, s => Math.Abs((int)s) > 300) / channels;
            int last = Array.FindLastIndex(samples, s => Math.Abs((int)s) > 300) / channels;
            return Enumerable.Range(first, Math.Max(0, last - first + 1)).Select(i => (double)samples[i * channels + channel]).ToArray();
        }

        /// <summary>The frequency from rising zero crossings in the middle half (past the start and end of a sound).</summary>
        public static double Frequency(double[] x, int rate)
        {
            x = x.Skip(x.Length / 4).Take(x.Length / 2).ToArray();
            int crossings = 0;
            for (int i = 1; i < x.Length; i++)
                if (x[i - 1] < 0 && x[i] >= 0) crossings++;
            return crossings * (double)rate / x.Length;
        }

        public static double Rms(double[] x)
        {
            return Math.Sqrt(x.Sum(v => v * v) / Math.Max(1, x.Length));
        }

        /// <summary>Starts the reader and waits until its reading session ends by itself.</summary>
        public static void PlayToEnd(BaseReader reader, int timeoutSeconds)
        {
            // Not disposed: after a failure the session may still set it.
            var end = new ManualResetEvent(false);
            reader.Start(end);
            Assert.True(end.WaitOne(timeoutSeconds * 1000), "the reading session did not end by itself");
            Assert.False(reader.HasErrors(), string.Join("; ", reader.GetErrors().Select(e => e.ToString())));
        }

        /// <summary>A StandardEffector and an AudioOutput writing to a new WAV file.</summary>
        public static AudioOutput Output(out string wav)
        {
            wav = Temp(".wav");
            Environment.SetEnvironmentVariable("GALDATRO_SOUND_OUT", wav);
            return new AudioOutput(IntPtr.Zero);
        }
    }
}
