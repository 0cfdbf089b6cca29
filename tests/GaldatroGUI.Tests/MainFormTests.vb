Imports System.Drawing
Imports System.Reflection

''' <summary>Each job of the window, through MainForm as the program joins it.</summary>
Public Class MainFormTests
    ''' <summary>
    ''' Each row is the one argument of the theory below, so the test runs once for each of the five
    ''' kinds of item.
    ''' </summary>
    Public Shared ReadOnly Property Kinds As IEnumerable(Of Object())
        Get
            Return {New Object() {"mp3"}, New Object() {"wav"}, New Object() {"avi"}, New Object() {"asx"}, New Object() {"mms"}}
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(Kinds))>
    Public Sub PlayPlaysTheSelectedItemAndLogsWhatHappens(kind As String)
        ' The MP3 is made first because it is both played as a local file and served over HTTP for
        ' the asx and mms kinds.
        Dim mp3 = Media.Mp3(441, 1)
        Dim url As String = Nothing
        Using Media.Serve(New Dictionary(Of String, Byte()) From {{"/tone.mp3", File.ReadAllBytes(mp3)}}, url)
            Dim files As New Dictionary(Of String, Byte()) From {{"/list.asx", System.Text.Encoding.UTF8.GetBytes("<asx><entry><ref href=""" & url & "tone.mp3""/></entry></asx>")}}
            Dim item = If(kind = "mp3", mp3, If(kind = "wav", Media.Wav(441, 1), If(kind = "avi", Media.Avi(441, 1), If(kind = "asx", url & "list.asx", "mms" & url.Substring(4) & "tone.mp3"))))
            If kind = "asx" Then
                Dim asxUrl As String = Nothing
                ' The list is served from a second server whose entry refers to tone.mp3 on the
                ' first, so the player must fetch the list and then follow it.
                Using Media.Serve(files, asxUrl)
                    item = asxUrl & "list.asx"
                    Play(item, kind)
                End Using
            Else
                Play(item, kind)
            End If
        End Using
    End Sub

    Private Sub Play(item As String, kind As String)
        Using host As New Host()
            host.LoadList(item)
            ' Gives 15 seconds, which leaves room for the network kinds to open before the
            ' 1-second tone plays.
            host.PlayToEnd(15)
            Dim log = host.Log
            Assert.Contains("メディアを開いています...", log)
            Assert.Contains("再生中 : ", log)
            ' The title and author come from the --tt and --ta tags that Media.Mp3 gives lame.
            If kind = "mp3" Then Assert.Contains("曲名 : GUI Tone", log)
            If kind = "mp3" Then Assert.Contains("制作 : GUI Tests", log)
            ' Only the network kinds log an attempt to receive content; "(1/1)" expects a single
            ' attempt.
            If kind = "asx" OrElse kind = "mms" Then Assert.Contains("コンテンツの受信を試行してゐます(1/1)...", log)
        End Using
        ' The WAV is read after the host is disposed; LastWav still gives its path because the
        ' environment variable stays set.
        Dim sound = Media.Sounding(Host.LastWav)
        ' Sounding gives samples at 44100 a second, so a 1-second tone gives 1.0. The range allows
        ' for faint ends that Sounding trims and for slack in decoding.
        Assert.InRange(sound.Length / 44100.0, 0.7, 1.2)
        ' Every kind carries a 441 Hz tone; Frequency counts about 441 upward crossings in 44100
        ' samples.
        Assert.InRange(Media.Frequency(sound), 432, 450)
    End Sub

    <Fact>
    Public Sub AnAddressThatCannotBeOpenedGivesTheErrorAndTheAlert()
        Using host As New Host()
            ' FreePort gives a port that nothing listens on once it is released, so opening the
            ' address fails.
            host.LoadList("mms://127.0.0.1:" & Media.FreePort() & "/radio")
            host.Ui(Sub() host.Form.playButton.PerformClick())
            ' The alert is answered before the log is read, and AnswerAlert reports whether it
            ' showed at all.
            Assert.True(host.AnswerAlert(15), "no alert")
            Assert.Contains("エラー : ", host.Log)
        End Using
    End Sub

    <Fact>
    Public Sub PauseThenPlayResumesWhereItPausedAndStopStops()
        Using host As New Host()
            host.LoadList(Media.Wav(441, 3))
            host.Ui(Sub() host.Form.playButton.PerformClick())
            ' Waiting past 1 second puts the pause point clearly away from the start, so a restart
            ' from zero would be told apart.
            Assert.True(host.WaitFor(Function() host.Form.seekBar.Position.TotalSeconds > 1, 5))
            ' The position is read and the pause is clicked in one call on the UI thread, so no
            ' position update falls between the two.
            Dim paused = host.Ui(Function()
                                     Dim p = host.Form.seekBar.Position
                                     host.Form.pauseButton.PerformClick()
                                     Return p
                                 End Function)
            Assert.Equal(paused, host.Ui(Function() host.Form.seekBar.Position))
            ' After the pause, only play is enabled, as after a stop.
            Assert.True(host.Ui(Function() host.Form.playButton.Enabled AndAlso Not host.Form.pauseButton.Enabled AndAlso Not host.Form.stopButton.Enabled))
            Assert.True(host.WaitFor(Function() host.Form.logWindow.Text.Contains("停止"), 5))
            ' Leaves a gap after the stop is logged before play is clicked again.
            Thread.Sleep(300)
            host.Ui(Sub() host.Form.playButton.PerformClick())
            Assert.True(host.Ui(Function() Not host.Form.playButton.Enabled AndAlso host.Form.pauseButton.Enabled AndAlso host.Form.stopButton.Enabled))
            ' Playback goes on from the pause: the shown position never drops back near the start.
            Assert.True(host.WaitFor(Function() host.Form.seekBar.Position <> paused, 2))
            ' The lower bound lets the position sit up to 0.2 s before the pause point; 3 is the
            ' file's length.
            Assert.InRange(host.Ui(Function() host.Form.seekBar.Position).TotalSeconds, paused.TotalSeconds - 0.2, 3)
            host.Ui(Sub() host.Form.stopButton.PerformClick())
            Assert.True(host.Ui(Function() host.Form.playButton.Enabled AndAlso Not host.Form.stopButton.Enabled))
            ' Split gives one more piece than there are matches, so a length over 3 means "停止"
            ' appears at least three times.
            Assert.True(host.WaitFor(Function() host.Form.logWindow.Text.Split(New String() {"停止"}, StringSplitOptions.None).Length > 3, 5))
        End Using
    End Sub

    <Fact>
    Public Sub APositionReportArrivingAfterStopDoesNotMoveTheStartPoint()
        Using host As New Host()
            host.LoadList(Media.Wav(441, 4))
            host.Ui(Sub() host.Form.playButton.PerformClick())
            Assert.True(host.WaitFor(Function() host.Form.seekBar.Position.TotalSeconds > 1, 5))
            ' 停止, then a report the output raised before the playing thread stopped the reader.
            host.Ui(Sub() host.Form.stopButton.PerformClick())
            ' This is called straight from the test thread, not through Ui, as the output would
            ' call it from its own thread. It reports 3 s just after the stop.
            host.Form.AudioOutput_PositionChanged(Nothing, New Galdatro.TickEventArgs(TimeSpan.FromSeconds(3), TimeSpan.Zero))
            Assert.True(host.WaitFor(Function() host.Form.logWindow.Text.Contains("停止" & vbCrLf), 5))
            ' The late report must leave the seek bar at zero.
            Assert.Equal(TimeSpan.Zero, host.Ui(Function() host.Form.seekBar.Position))
            host.Ui(Sub() host.Form.playButton.PerformClick())
            Assert.True(host.WaitFor(Function() host.Form.seekBar.Position > TimeSpan.Zero, 3))
            ' The restart begins near 0 and not at the reported 3 s.
            Assert.InRange(host.Ui(Function() host.Form.seekBar.Position).TotalSeconds, 0, 1)
        End Using
    End Sub

    <Fact>
    Public Sub StopThenPlayAtOnceLeavesOnePlaybackThatEndsByItself()
        Using host As New Host()
            host.LoadList(Media.Wav(441, 1.5))
            host.Ui(Sub() host.Form.playButton.PerformClick())
            ' Waits 0.3 s into the 1.5-second file, so playback is running when stop and play are
            ' clicked.
            Assert.True(host.WaitFor(Function() host.Form.seekBar.Position.TotalSeconds > 0.3, 5))
            ' 停止 and 再生 inside the playing thread's 100 ms poll.
            host.Ui(Sub()
                        host.Form.stopButton.PerformClick()
                        host.Form.playButton.PerformClick()
                    End Sub)
            ' The play button coming back on within 8 seconds shows that one playback ended by
            ' itself; the log is shown if it does not.
            Assert.True(host.WaitFor(Function() host.Form.playButton.Enabled, 8), host.Log)
        End Using
    End Sub

    ''' <summary>
    ''' Raises the seek bar's protected OnMouseDown through reflection at a point fraction of its
    ''' width across. For example, a width of 400 and 0.75 give x = 300, with y = 2.
    ''' </summary>
    Private Shared Sub ClickSeekBar(host As Host, fraction As Double)
        host.Ui(Sub()
                    Dim bar = host.Form.seekBar
                    Dim onMouseDown = GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance)
                    onMouseDown.Invoke(bar, New Object() {New MouseEventArgs(MouseButtons.Left, 1, CInt(bar.Width * fraction), 2, 0)})
                End Sub)
    End Sub

    <Fact>
    Public Sub AClickOnTheSeekBarMovesPlaybackOrSetsTheStartPoint()
        Using host As New Host()
            host.LoadList(Media.Wav(441, 4))
            host.Ui(Sub() host.Form.playButton.PerformClick())
            Assert.True(host.WaitFor(Function() host.Form.seekBar.Position.TotalSeconds > 0.2, 5))
            ClickSeekBar(host, 0.75)
            ' A click at 0.75 of a 4-second file seeks to 3 s; 2.9 allows for rounding, and 1.5 s
            ' is the time allowed for the jump.
            Assert.True(host.WaitFor(Function() host.Form.seekBar.Position.TotalSeconds >= 2.9, 1.5))
            host.Ui(Sub() host.Form.stopButton.PerformClick())
            Assert.True(host.WaitFor(Function() host.Form.logWindow.Text.Contains("停止"), 5))
            Thread.Sleep(300)
            ' While stopped, a click at half sets the start point to 2 s of the 4-second file
            ' without playing.
            ClickSeekBar(host, 0.5)
            Assert.InRange(host.Ui(Function() host.Form.seekBar.Position).TotalSeconds, 1.9, 2.1)
            ' The time text is built with the culture's time separator, so the expected "00:02" is
            ' built the same way.
            Assert.StartsWith("00" & Globalization.DateTimeFormatInfo.CurrentInfo.TimeSeparator & "02", host.Ui(Function() host.Form.playingTime.Text))
        End Using
    End Sub

    <Fact>
    Public Sub AtTheEndTheNextItemPlaysAndBackToFirstGoesBackToTheFirst()
        Using host As New Host()
            ' There are two 0.6-second items with different tones, so the list moves on soon.
            host.LoadList(Media.Wav(441, 0.6), Media.Wav(882, 0.6))
            host.Ui(Sub() host.Form.backToFirst.Checked = True)
            host.Ui(Sub() host.Form.playButton.PerformClick())
            ' The list moves on to the second item and then wraps back to the first because
            ' backToFirst is set.
            Assert.True(host.WaitFor(Function() host.Form.fileList.SelectedIndex = 1, 10))
            Assert.True(host.WaitFor(Function() host.Form.fileList.SelectedIndex = 0, 10))
            ' Play stays disabled, which shows that playback goes on from the first item instead
            ' of stopping.
            Assert.False(host.Ui(Function() host.Form.playButton.Enabled))
            ' Choosing another item restarts on it.
            host.Ui(Sub() host.Form.fileList.SelectedIndex = 1)
            Assert.True(host.WaitFor(Function() host.Form.logWindow.Text.Contains("再生中"), 5))
            Assert.False(host.Ui(Function() host.Form.playButton.Enabled))
        End Using
    End Sub

    <Fact>
    Public Sub WithOneItemAndBackToFirstItPlaysThatAgain()
        Using host As New Host()
            host.LoadList(Media.Wav(441, 0.6))
            host.Ui(Sub() host.Form.backToFirst.Checked = True)
            host.Ui(Sub() host.Form.playButton.PerformClick())
            ' More than two pieces means "再生中" was logged at least twice: the single item played
            ' once and then again.
            Assert.True(host.WaitFor(Function() host.Form.logWindow.Text.Split(New String() {"再生中"}, StringSplitOptions.None).Length > 2, 10))
        End Using
    End Sub

    <Fact>
    Public Sub TheEffectControlsStayInStepAndReachTheSound()
        Using host As New Host()
            Dim f = host.Form
            ' Choosing the first pitch entry sets the fine pitch to 200.
            host.Ui(Sub() f.pitchList.SelectedIndex = 0)
            Assert.Equal(200D, host.Ui(Function() f.finePitch.Value))
            ' A fine pitch of 150 shows as "+7" in the pitch list, so the two controls follow each
            ' other both ways.
            host.Ui(Sub() f.finePitch.Value = 150)
            Assert.Equal("+7", host.Ui(Function() f.pitchList.Text))
            host.Ui(Sub() f.finePitch.Value = 100)
            ' With the fine pitch at 100, the section length is 4400.
            Assert.Equal(4400D, host.Ui(Function() f.samplesPerProcess.Value))
            host.Ui(Sub() f.fineTempo.Value = 200)
            ' With auto-optimise on, doubling the tempo raises the section length above 4400.
            Assert.True(host.Ui(Function() f.samplesPerProcess.Value > 4400D))
            host.Ui(Sub()
                        f.fineTempo.Value = 100
                        f.autoOptimizeSectionLength.Checked = False
                        f.samplesPerProcess.Value = 2000
                    End Sub)
            ' With auto-optimise off, the section length stays editable.
            Assert.True(host.Ui(Function() f.samplesPerProcess.Enabled))
            host.Ui(Sub()
                        f.volumeFader.Value = 50
                        ' Setting Value does not raise Scroll, so OnScroll is called to act as the
                        ' user dragging the fader.
                        GetType(TrackBar).GetMethod("OnScroll", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f.volumeFader, New Object() {EventArgs.Empty})
                    End Sub)
            Assert.Equal("50%", host.Ui(Function() f.volumeValue.Text))
            host.LoadList(Media.Wav(441, 1))
            host.PlayToEnd(10)
            Dim half = Media.Rms(Media.Sounding(Host.LastWav))
            ' Tone writes at 0.5 × 32767, so 50% volume gives an amplitude of 0.25 × 32767 =
            ' 8191.75. A sine's RMS is its amplitude divided by √2, about 5792, checked to within
            ' 10%.
            Assert.InRange(half, 0.25 * 32767 / Math.Sqrt(2) * 0.9, 0.25 * 32767 / Math.Sqrt(2) * 1.1)

            ' Karaoke removes what both channels share: the tone is the same on both.
            host.LoadList(Media.Wav(441, 1))
            ' Karaoke removes what both channels share, and Tone writes the same sample to both,
            ' so nothing should remain.
            host.Ui(Sub() f.karaokeMode.Checked = True)
            ' Tempo 200 plays the 1-second file in about 0.5 s, which falls inside the 0.4 to 1.6
            ' second range checked below.
            host.Ui(Sub() f.fineTempo.Value = 200)
            Dim clock = Diagnostics.Stopwatch.StartNew()
            host.PlayToEnd(10)
            Assert.InRange(clock.Elapsed.TotalSeconds, 0.4, 1.6)
            ' The result is empty because Sounding finds no left-channel sample above 300.
            Assert.Empty(Media.Sounding(Host.LastWav))
        End Using
    End Sub

    <Fact>
    Public Sub TheStartDelayCountsDownBeforeTheSound()
        Using host As New Host()
            host.LoadList(Media.Wav(441, 0.5))
            ' A 3-second delay starts a countdown on the time display before the sound.
            host.Ui(Sub() host.Form.delaySecondsToPlay.Value = 3)
            host.Ui(Sub() host.Form.playButton.PerformClick())
            Dim separator = Globalization.DateTimeFormatInfo.CurrentInfo.TimeSeparator
            ' The countdown shows as a negative time, "-00:03" and then "-00:01"; if it never
            ' appears, the current text is shown.
            Assert.True(host.WaitFor(Function() host.Form.playingTime.Text.StartsWith("-00" & separator & "03"), 2), host.Ui(Function() host.Form.playingTime.Text))
            Assert.True(host.WaitFor(Function() host.Form.playingTime.Text.StartsWith("-00" & separator & "01"), 4))
            ' After the countdown the display shows both times as 00:00, because the item is only
            ' 0.5 s long.
            Assert.True(host.WaitFor(Function() host.Form.playingTime.Text.StartsWith("00" & separator & "00 / 00" & separator & "00"), 3))
        End Using
    End Sub

    <Fact>
    Public Sub TheDisplayFollowsPlaybackAndClosingWhilePlayingEndsCleanly()
        ' There is no Using here: Dispose is called by hand while the file is still playing, to
        ' show that closing then still ends the UI thread.
        Dim host As New Host()
        host.LoadList(Media.Wav(441, 3))
        ' The time display is green-yellow while idle and turns gold while playing.
        Assert.Equal(Color.GreenYellow, host.Ui(Function() host.Form.playingTime.BackColor))
        host.Ui(Sub() host.Form.playButton.PerformClick())
        Assert.True(host.WaitFor(Function() host.Form.playingTime.BackColor = Color.Gold AndAlso host.Form.seekBar.Playing, 3))
        Dim separator = Globalization.DateTimeFormatInfo.CurrentInfo.TimeSeparator
        ' At 1 s into the 3-second file, the display reads "00:01 / 00:03" in the culture's
        ' separator.
        Assert.True(host.WaitFor(Function() host.Form.playingTime.Text = "00" & separator & "01 / 00" & separator & "03", 4))
        Assert.InRange(host.Ui(Function() host.Form.seekBar.Position).TotalSeconds, 1, 2)
        host.Dispose()
    End Sub
End Class
