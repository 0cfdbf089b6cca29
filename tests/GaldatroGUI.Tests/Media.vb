Imports System.Net

''' <summary>Makes test files (tones, MP3 through lame, AVI) and measures what the sound stand-in wrote.</summary>
Friend Module Media
    ''' <summary>
    ''' A GUID in the name keeps each call's path distinct; with "" it gives a bare path that
    ''' callers can use as a folder.
    ''' </summary>
    Public Function Temp(extension As String) As String
        Return Path.Combine(Path.GetTempPath(), "galdatro-gui-" & Guid.NewGuid().ToString("N") & extension)
    End Function

    ''' <summary>
    ''' Gives interleaved stereo 16-bit samples at half full scale, with the same value on both
    ''' channels. For example, rate 44100 and 1 s give 44100 frames, or 88200 shorts.
    ''' </summary>
    Public Function Tone(rate As Integer, frequency As Double, seconds As Double) As Short()
        Dim frames = CInt(rate * seconds)
        Dim samples(frames * 2 - 1) As Short
        For i = 0 To frames - 1
            ' The sine at frame i is sin(2π·f·i/rate), scaled by 0.5 × 32767, so the peak is about
            ' 16384 and never overflows a Short.
            samples(i * 2) = CShort(Math.Round(0.5 * 32767 * Math.Sin(2 * Math.PI * frequency * i / rate)))
            samples(i * 2 + 1) = samples(i * 2)
        Next
        Return samples
    End Function

    Private Function Bytes(samples As Short()) As Byte()
        Return samples.SelectMany(Function(s) BitConverter.GetBytes(s)).ToArray()
    End Function

    ''' <summary>
    ''' A RIFF chunk is made of the four-letter id, the body length, and the body. An odd body gets
    ''' one zero byte of padding that the length does not count.
    ''' </summary>
    Private Function Chunk(id As String, body As Byte()) As Byte()
        Dim pad = If(body.Length Mod 2 = 1, New Byte() {0}, New Byte() {})
        Return Text.Encoding.ASCII.GetBytes(id).Concat(BitConverter.GetBytes(body.Length)).Concat(body).Concat(pad).ToArray()
    End Function

    Private Function Ints(ParamArray values As Integer()) As Byte()
        Return values.SelectMany(Function(v) BitConverter.GetBytes(v)).ToArray()
    End Function

    ''' <summary>
    ''' rate * 4 is the byte rate, because each stereo frame of two 16-bit samples takes 4 bytes.
    ''' </summary>
    Private Function WaveFormat(rate As Integer) As Byte()
        Return Ints(&H20001, rate, rate * 4, &H100004)
    End Function

    ''' <summary>A 16-bit stereo WAV file of a tone.</summary>
    Public Function Wav(frequency As Double, seconds As Double) As String
        Dim file = Temp(".wav")
        Dim data = Bytes(Tone(44100, frequency, seconds))
        ' The RIFF header plus the fmt and data chunk headers come to 44 bytes before the samples,
        ' which is the offset Sounding skips.
        IO.File.WriteAllBytes(file, Chunk("RIFF", Text.Encoding.ASCII.GetBytes("WAVE").Concat(Chunk("fmt ", WaveFormat(44100))).Concat(Chunk("data", data)).ToArray()))
        Return file
    End Function

    ''' <summary>An MP3 file of a tone with title and author tags, encoded by lame.</summary>
    Public Function Mp3(frequency As Double, seconds As Double) As String
        Dim source = Wav(frequency, seconds), file = Temp(".mp3")
        ' The title and author tags written here are what MainFormTests expects to find in the
        ' log.
        Dim lame = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("lame", String.Format("--quiet -b 128 --add-id3v2 --tt ""GUI Tone"" --ta ""GUI Tests"" ""{0}"" ""{1}""", source, file)) With {.UseShellExecute = False})
        lame.WaitForExit()
        ' A nonzero exit code, such as when lame fails, fails the test here rather than later at
        ' playback.
        Assert.Equal(0, lame.ExitCode)
        Return file
    End Function

    ''' <summary>An AVI file: the tone as PCM and an uncompressed 8x8 video at 25 frames a second.</summary>
    Public Function Avi(frequency As Double, seconds As Double) As String
        ' Each video frame carries 44100 \ 25 = 1764 stereo frames, or 7056 bytes of audio. One
        ' second gives 25 frames, which uses the 176400 bytes of audio exactly.
        Dim file = Temp(".avi"), frames = CInt(seconds * 25), perFrame = (44100 \ 25) * 4
        Dim audio = Bytes(Tone(44100, frequency, seconds)), picture(8 * 8 * 3 - 1) As Byte
        ' The movi list alternates one picture chunk and that frame's slice of audio. Skip and
        ' Take give a shorter or empty slice once the audio runs out.
        Dim movi = Enumerable.Range(0, frames).SelectMany(Function(i) Chunk("00db", picture).Concat(Chunk("01wb", audio.Skip(i * perFrame).Take(perFrame).ToArray()))).ToArray()
        Dim list = Function(type As String, body As Byte()) Chunk("LIST", Text.Encoding.ASCII.GetBytes(type).Concat(body).ToArray())
        Dim vids = Text.Encoding.ASCII.GetBytes("vidsDIB ").Concat(Ints(0, 0, 0, 1, 25, 0, frames, 0, 0, 0, 0, 0)).ToArray()
        Dim bitmap = Ints(40, 8, 8, &H180001, 0, picture.Length, 0, 0, 0, 0)
        ' audio.Length \ 4 is the length of the audio stream in 4-byte stereo frames.
        Dim auds = Text.Encoding.ASCII.GetBytes("auds").Concat(Ints(0, 0, 0, 0, 4, 44100 * 4, 0, audio.Length \ 4, 0, 0, 4, 0, 0)).ToArray()
        Dim header = list("hdrl", Chunk("avih", Ints(40000, 0, 0, 0, frames, 0, 2, 0, 8, 8, 0, 0, 0, 0)).Concat(
            list("strl", Chunk("strh", vids).Concat(Chunk("strf", bitmap)).ToArray())).Concat(
            list("strl", Chunk("strh", auds).Concat(Chunk("strf", WaveFormat(44100))).ToArray())).ToArray())
        IO.File.WriteAllBytes(file, Chunk("RIFF", Text.Encoding.ASCII.GetBytes("AVI ").Concat(header).Concat(list("movi", movi)).ToArray()))
        Return file
    End Function

    ''' <summary>The left channel of what the sound stand-in wrote, from the first to the last sound.</summary>
    Public Function Sounding(wavFile As String) As Double()
        Dim b = IO.File.ReadAllBytes(wavFile)
        Dim left = Enumerable.Range(0, (b.Length - 44) \ 4).Select(Function(i) CDbl(BitConverter.ToInt16(b, 44 + i * 4))).ToArray()
        ' Samples at or below 300 in size count as silence. Trimming them from both ends keeps
        ' delay and fade out of the length and pitch measures.
        Dim first = Array.FindIndex(left, Function(v) Math.Abs(v) > 300), last = Array.FindLastIndex(left, Function(v) Math.Abs(v) > 300)
        ' All-silent output gives an empty array, which the karaoke test relies on.
        If first < 0 Then Return New Double() {}
        Return left.Skip(first).Take(last - first + 1).ToArray()
    End Function

    Public Function Frequency(x As Double()) As Double
        ' Counts rises through zero, one per cycle. For example, 441 Hz over 44100 samples gives
        ' about 441 crossings, and 441 × 44100 / 44100 = 441.
        Dim crossings = Enumerable.Range(1, x.Length - 1).Count(Function(i) x(i - 1) < 0 AndAlso x(i) >= 0)
        Return crossings * 44100.0 / x.Length
    End Function

    Public Function Rms(x As Double()) As Double
        ' Math.Max keeps an empty array from dividing by zero; it gives 0.
        Return Math.Sqrt(x.Sum(Function(v) v * v) / Math.Max(1, x.Length))
    End Function

    Public Function FreePort() As Integer
        ' Port 0 lets the system choose an unused port, which is read back and then released for
        ' the caller.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>Serves files by path on 127.0.0.1 until disposed; gives the base URL.</summary>
    Public Function Serve(files As Dictionary(Of String, Byte()), ByRef url As String) As HttpListener
        ' The port from FreePort is used for a fresh HttpListener prefix, so each call gets its
        ' own base URL.
        url = "http://127.0.0.1:" & FreePort() & "/"
        Dim http As New HttpListener()
        http.Prefixes.Add(url)
        http.Start()
        Dim worker As New Thread(Sub()
                                     Try
                                         While http.IsListening
                                             ' GetContext blocks until a request comes. Once the
                                             ' listener is stopped by disposal, it throws and the
                                             ' outer Catch ends the thread.
                                             Dim context = http.GetContext()
                                             Dim body As Byte() = Nothing
                                             If files.TryGetValue(context.Request.Url.AbsolutePath, body) Then
                                                 context.Response.ContentLength64 = body.Length
                                                 ' A failed write, such as when the client hangs up,
                                                 ' is ignored, so the server keeps serving.
                                                 Try
                                                     context.Response.OutputStream.Write(body, 0, body.Length)
                                                 Catch
                                                 End Try
                                             Else
                                                 ' A path not in the dictionary gets 404.
                                                 context.Response.StatusCode = 404
                                             End If
                                             context.Response.Close()
                                         End While
                                     Catch
                                     End Try
                                 End Sub)
        worker.IsBackground = True
        worker.Start()
        Return http
    End Function
End Module
