/*
 * Checks StandardEffector, which turns fixed-size sections of interleaved 16-bit stereo into
 * output sections. Run synthesizes one continuous sine tone over several calls. It sizes each
 * input from InputBytes and each output from OutputBytes, which the tests re-read after every
 * RecalcBufferLength. The left channel of the result is then measured for frequency, RMS level or
 * peak. Settings are always changed before RecalcBufferLength is called, so the sizes match the
 * new tempo, pitch or section length.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Xunit;

namespace Galdatro.Tests
{
    public unsafe class StandardEffectorTests
    {
        /// <summary>
        /// The same rate drives both the synthesis and the frequency measurement.
        /// </summary>
        const int Rate = 44100;

        /// <summary>Feeds a continuous stereo tone section by section; returns all output frames.</summary>
        static short[] Run(StandardEffector effector, int calls, double frequency, double amplitude, double right = 1)
        {
            var output = new List<short>();
            long frame = 0;
            for (int call = 0; call < calls; call++)
            {
                // Dividing by 4 gives frames, since each frame holds two 16-bit samples. frame
                // keeps counting across calls, so the sine phase runs on across section edges
                // without a jump.
                int frames = effector.InputBytes / 4;
                var input = new short[frames * 2];
                for (int i = 0; i < frames; i++, frame++)
                {
                    // An amplitude of 0.5 gives a peak of about 16383, and the cast truncates
                    // toward zero. right scales the right channel: 1 copies the left, 0 leaves it
                    // silent.
                    double v = amplitude * 32767 * Math.Sin(2 * Math.PI * frequency * frame / Rate);
                    input[i * 2] = (short)v;
                    input[i * 2 + 1] = (short)(v * right);
                }
                var result = new short[effector.OutputBytes / 2];
                fixed (short* src = input)
                fixed (short* dst = result)
                    effector.Process((IntPtr)src, (IntPtr)dst);
                output.AddRange(result);
            }
            return output.ToArray();
        }

        /// <summary>
        /// Takes every even-index sample, which is the left channel, after dropping skipFrames
        /// frames. Callers skip one output section so the first section is left out of the
        /// frequency measurement.
        /// </summary>
        static double[] Left(short[] stereo, int skipFrames)
        {
            return Enumerable.Range(skipFrames, stereo.Length / 2 - skipFrames).Select(i => (double)stereo[i * 2]).ToArray();
        }

        [Fact]
        public void AtTempoOnePitchOneVolumeOneTheOutputIsTheInput()
        {
            using (var effector = new StandardEffector())
            {
                Assert.Equal(effector.InputBytes, effector.OutputBytes);
                short[] output = Run(effector, 3, 441, 0.5);
                short[] input = Media.Tone(Rate, 2, 441, output.Length / 2.0 / Rate, 0.5);
                // Each output sample may differ from Media.Tone's sample by at most one unit.
                for (int i = 0; i < output.Length; i++) Assert.InRange(output[i] - input[i], -1, 1);
            }
        }

        [Theory]
        [InlineData(2.0f)]
        [InlineData(0.5f)]
        public void TempoChangesTheFramesPerCallAndKeepsTheFrequency(float tempo)
        {
            using (var effector = new StandardEffector())
            {
                effector.Tempo = tempo;
                effector.RecalcBufferLength();
                // Output bytes times tempo must be within 2% of input bytes. At tempo 2, a section
                // comes out at about half its input size.
                Assert.InRange(effector.OutputBytes * tempo, effector.InputBytes * 0.98, effector.InputBytes * 1.02);
                short[] output = Run(effector, 8, 441, 0.3);
                Assert.InRange(Media.Frequency(Left(output, effector.OutputBytes / 4), Rate), 441 * 0.97, 441 * 1.03);
            }
        }

        [Theory]
        [InlineData(2.0f)]
        [InlineData(0.5f)]
        public void PitchChangesTheFrequencyAndKeepsTheLength(float pitch)
        {
            using (var effector = new StandardEffector())
            {
                effector.Pitch = pitch;
                effector.RecalcBufferLength();
                // Pitch alone leaves the input and output sizes equal.
                Assert.Equal(effector.InputBytes, effector.OutputBytes);
                short[] output = Run(effector, 6, 441, 0.5);
                Assert.InRange(Media.Frequency(Left(output, effector.OutputBytes / 4), Rate), 441 * pitch * 0.97, 441 * pitch * 1.03);
            }
        }

        [Fact]
        public void VolumeScalesTheLevelAndClipsPastTheRange()
        {
            using (var effector = new StandardEffector())
            {
                double full = Media.Rms(Left(Run(effector, 2, 441, 0.4), 0));
                effector.Volume = 0.5f;
                Assert.InRange(Media.Rms(Left(Run(effector, 2, 441, 0.4), 0)) / full, 0.49, 0.51);

                effector.Volume = 2;
                // An amplitude of 0.9 at volume 2 asks for about 1.8 times full scale, so both
                // short extremes must appear.
                short[] loud = Run(effector, 1, 441, 0.9);
                short[] input = Media.Tone(Rate, 2, 441, loud.Length / 2.0 / Rate, 0.9);
                Assert.Contains(short.MaxValue, loud);
                Assert.Contains(short.MinValue, loud);
                // The sign must match the input, which shows the samples are held at the limits
                // rather than wrapping around. Input samples with magnitude under 2 are exempt
                // because their sign carries nothing.
                for (int i = 0; i < loud.Length; i++)
                    Assert.True(Math.Sign(loud[i]) == Math.Sign(input[i]) || Math.Abs((int)input[i]) < 2, "wrapped at " + i);
            }
        }

        [Fact]
        public void SubtractSilencesWhatBothChannelsShareAndAddKeepsIt()
        {
            using (var effector = new StandardEffector())
            {
                effector.Monauralizing = MonauralizingMethod.Subtract;
                // Identical channels cancel to an RMS of at most 2. For scale, a 0.5-amplitude
                // sine has an RMS of about 11585.
                Assert.InRange(Media.Rms(Left(Run(effector, 2, 441, 0.5), 0)), 0, 2);
                // A signal on the left only stays.
                Assert.InRange(Media.Rms(Left(Run(effector, 2, 441, 0.5, 0), 0)), 4000, 10000);
                effector.Monauralizing = MonauralizingMethod.Add;
                Assert.InRange(Media.Rms(Left(Run(effector, 2, 441, 0.5), 0)), 16000, 17500);
            }
        }

        [Fact]
        public void AfterClearBufferNothingOfTheEarlierInputComesOut()
        {
            using (var effector = new StandardEffector())
            {
                effector.Tempo = 0.5f;
                effector.RecalcBufferLength();
                Run(effector, 2, 441, 0.8);
                // At tempo 0.5, a call fed silence still puts out part of the earlier tone.
                Assert.NotEqual(0, Run(effector, 1, 441, 0).Max());
                Run(effector, 2, 441, 0.8);
                effector.ClearBuffer();
                // After ClearBuffer, a call fed silence gives output whose maximum is zero.
                Assert.Equal(0, Run(effector, 1, 441, 0).Max());
            }
        }

        [Fact]
        public void ChangingSectionTempoAndPitchBetweenCallsWorksOnBothSidesOfTempoOne()
        {
            using (var effector = new StandardEffector())
            {
                // Each tuple is (SectionLength, Tempo, Pitch). The tempos fall on both sides of 1,
                // and the order moves between them several times.
                var settings = new[] { Tuple.Create(1000, 0.5f, 1.3f), Tuple.Create(20000, 0.3f, 0.7f), Tuple.Create(200, 3f, 2f),
                    Tuple.Create(7777, 0.75f, 0.5f), Tuple.Create(4400, 10f, 1f), Tuple.Create(300, 0.1f, 1.5f), Tuple.Create(20000, 0.1f, 1f), Tuple.Create(4000, 1f, 1f) };
                foreach (var s in settings)
                {
                    effector.SectionLength = s.Item1;
                    effector.Tempo = s.Item2;
                    effector.Pitch = s.Item3;
                    effector.RecalcBufferLength();
                    // Worked example for (1000, 0.5f): 1000 / 4 * 4 = 1000, 1000 / 0.5 = 2000,
                    // 2000 / 4 * 4 = 2000, and 2000 * 4 = 8000 bytes. For (200, 3f): 66 becomes
                    // 64, giving 256.
                    Assert.Equal((int)(s.Item1 / 4 * 4 / s.Item2) / 4 * 4 * 4, effector.OutputBytes);
                    short[] output = Run(effector, 3, 441, 0.3);
                    // A 0.3 tone peaks at about 9830, so a peak of at least 3000 shows the tone
                    // still comes through after each change.
                    Assert.InRange(output.Max(), 3000, 32767);
                }
            }
        }
    
        [Fact]
        public void AVirtualMemoryCallThatFailsThrows()
        {
            // Not a reserved address: VirtualFree fails with a positive Win32 error code.
            Assert.Throws<System.ComponentModel.Win32Exception>(() => MemoryManager.Release(new IntPtr(4096)));
        }
    }
}
