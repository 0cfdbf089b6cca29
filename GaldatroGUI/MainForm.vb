' Windows Forms front end of a music player. It keeps a playlist of MusicInfo entries, opens the
' selected entry with one of several readers on a background thread, and passes audio through a
' StandardEffector (pitch, tempo, volume, karaoke) to an AudioOutput. PlayX starts a PlayingThread
' that runs PlayingThreadProc; StopX sets myBreaker to end that run, and a run that ends without
' StopX raises EndOfPlaying, which leads to PlayNext on the UI thread. myReader, myCurrentMusic
' and myBreaker are used by both the UI thread and the playing thread, and worker-side UI updates
' are posted with BeginInvoke. A previous thread must be joined before a new run resets myBreaker,
' and CloseReader must run after a stop and before a different track is opened.
Imports System.IO
Imports System.Threading
Imports System.ComponentModel
Imports System.Globalization
Imports Galdatro

Public Class MainForm

#Region "変数"

    ''' <summary>
    ''' UI handlers change the effector's properties inside SyncLock on this object, so settings are
    ''' never changed halfway through a lock held elsewhere.
    ''' </summary>
    Private myEffector As StandardEffector = Nothing  ' 効果器
    ''' <summary>
    ''' Its WritingStart, WritingStop and PositionChanged handlers below use BeginInvoke to reach
    ''' the UI thread.
    ''' </summary>
    Private WithEvents myOutput As AudioOutput = Nothing
    ''' <summary>
    ''' Set by the playing thread and cleared only by CloseReader. A stop leaves it open, so a
    ''' replay or seek on the same track reuses it instead of reopening the file.
    ''' </summary>
    Private WithEvents myReader As BaseReader = Nothing
    ''' <summary>
    ''' Runs one delegate on a background thread and reports when that delegate has finished, either
    ''' normally or by throwing.
    ''' </summary>
    Private Class PlayingThread
        ' 再生を担うスレッドを管理する
        Public Event EndOfPlaying As EventHandler
        Private Singer As MethodInvoker = Nothing
        Public Thread As Thread = Nothing
        ''' <summary>
        ''' The empty Catch discards whatever Singer throws, and Finally raises EndOfPlaying on the
        ''' worker thread in every case, so subscribers must marshal to the UI thread themselves.
        ''' </summary>
        Private Sub Shout()
            Try
                Singer.Invoke()
            Catch
            Finally
                RaiseEvent EndOfPlaying(Me, EventArgs.Empty)
            End Try
        End Sub
        ''' <summary>
        ''' Thread is public so that PlayX and CloseReader can Join it. IsBackground keeps the
        ''' thread from holding the process open once the form exits.
        ''' </summary>
        Public Sub Sing(ByVal theSinger As MethodInvoker)
            Singer = theSinger
            Thread = New Thread(AddressOf Shout)
            With Thread
                .IsBackground = True
                .Name = "ROCK YOU HIGH"
                .Start()
            End With
        End Sub
    End Class
    ''' <summary>
    ''' Holds the most recently started run. CloseReader sets it to Nothing after joining.
    ''' </summary>
    Private myPlayingThread As PlayingThread = Nothing
    ''' <summary>
    ''' A manual-reset stop signal. StopX sets it and it stays set until PlayingThreadProc resets it
    ''' at the start of the next run.
    ''' </summary>
    Private myBreaker As ManualResetEvent = Nothing
    Private myMusics As MusicInfo() = Nothing   ' リストになっている曲のデータ
    Private myCurrentMusic As MusicInfo = Nothing   ' 再生中の曲のデータ
    ''' <summary>
    ''' PlayX copies the seek bar position here, and PlayingThreadProc seeks to it when the reader
    ''' is seekable. This is how pause and click-to-seek carry over into the next play.
    ''' </summary>
    Private myStartPosition As TimeSpan = TimeSpan.Zero
    ''' <summary>
    ''' True from PlayX until StopX. Only the UI thread writes it. It gates PlayByUser and
    ''' StopByUser, and it also drops late position reports.
    ''' </summary>
    Private myPlayingNow As Boolean = False ' 再生中フラグ
    Private playingColor As Color = Color.Gold
    Private stoppedColor As Color = Color.GreenYellow
    ''' <summary>
    ''' Set while the arrow keys move the dropdown selection, so fileList_SelectedIndexChanged does
    ''' not restart playback for each step.
    ''' </summary>
    Private selectingMusic As Boolean = False
    ''' <summary>
    ''' Pitch ratios matched by index to pitchList's items. Index 12 is 1, which MainForm_Load
    ''' selects. MainForm_Load rounds every entry to five decimals so that finePitch_ValueChanged
    ''' can find a preset with an exact Array.IndexOf.
    ''' </summary>
    Private rateList As Single() = {2, 1.9F, 1.8F, 1.7F, 1.6F, 1.5F, 17 / 12.0F, 4 / 3.0F, 5 / 4.0F, 19 / 16.0F, 9 / 8.0F, 17 / 16.0F, 1, 0.95F, 0.9F, 0.85F, 0.8F, 0.75F, 17 / 24.0F, 2 / 3.0F, 0.625F, 0.59375F, 0.5625F, 0.53125F, 0.5F}

#End Region

#Region "ログ記録"

    ''' <summary>
    ''' Can be called from any thread. A call made off the UI thread posts itself again with
    ''' BeginInvoke and returns at once. Each line gets a timestamp such as "09:05:03 text".
    ''' </summary>
    Private Sub AppendToLog(ByVal text As String)
        ' ログに文字列を追加する
        If InvokeRequired Then
            BeginInvoke(New SingleParamSubCallback(Of String)(AddressOf AppendToLog), New Object() {text})
        Else
            With Date.Now
                logWindow.AppendText(String.Format("{0:00}:{1:00}:{2:00} {3}{4}", .Hour, .Minute, .Second, text, ControlChars.NewLine))
            End With
        End If
    End Sub

#End Region

#Region "デリゲート"

    ''' <summary>
    ''' Posted rather than invoked when off the UI thread, so the playing thread does not wait for
    ''' the user to dismiss the dialog.
    ''' </summary>
    Private Sub Alert(ByVal text As String)
        ' [OK]ボタン付きの警告ダイアログを表示する。
        If InvokeRequired Then
            BeginInvoke(New SingleParamSubCallback(Of String)(AddressOf Alert), New Object() {text})
        Else
            MessageBox.Show(Me, text, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub
    ''' <summary>
    ''' Lets the single-string methods above post themselves back to the UI thread.
    ''' </summary>
    Private Delegate Sub SingleParamSubCallback(Of T)(ByVal param As T)

    ''' <summary>
    ''' fileList_DrawItem also reads seekBar.Playing to choose its colours, so Refresh repaints the
    ''' form with the new state.
    ''' </summary>
    Private Sub ChangeColorToPlayingMode()
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf ChangeColorToPlayingMode))
        Else
            seekBar.Playing = True
            Refresh()
        End If
    End Sub

    Private Sub ChangeColorToStoppedMode()
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf ChangeColorToStoppedMode))
        Else
            seekBar.Playing = False
            Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after a run ends without StopX, while myPlayingNow is still True.
    ''' Advancing SelectedIndex triggers fileList_SelectedIndexChanged, and that handler stops,
    ''' closes and replays with the next track. At the end of the list with backToFirst checked, the
    ''' list wraps to entry 0, while a single entry restarts through StopX and PlayX; StopX has set
    ''' the bar to zero, so the track starts over from the beginning. If no reader was opened,
    ''' playback simply stops.
    ''' </summary>
    Private Sub PlayNext()
        If myReader IsNot Nothing Then
            If fileList.SelectedIndex < fileList.Items.Count - 1 Then
                fileList.SelectedIndex += 1
            Else
                If backToFirst.Checked Then
                    If fileList.Items.Count > 1 Then
                        fileList.SelectedIndex = 0
                    Else
                        StopX()
                        PlayX()
                    End If
                Else
                    StopX()
                End If
            End If
        Else
            StopX()
        End If
    End Sub

    ''' <summary>
    ''' Raised on the playing thread. StopX detaches this handler first, so a user stop never
    ''' advances the list.
    ''' </summary>
    Private Sub PlayingThread_EndOfPlaying(ByVal sender As Object, ByVal e As EventArgs)
        BeginInvoke(New MethodInvoker(AddressOf PlayNext))
    End Sub

    ''' <summary>
    ''' Waits up to 10000 ms for the playing thread to finish. On a timeout it only warns, then
    ''' closes the reader anyway. It does nothing unless a run has been started. Callers run
    ''' StopByUser first so that the thread has already seen myBreaker. RemoveHandlers undoes the
    ''' AddHandlers call made in PlayingThreadProc.
    ''' </summary>
    Private Sub CloseReader()
        If myPlayingThread IsNot Nothing Then
            If Not myPlayingThread.Thread.Join(10000) Then
                Alert("前回の曲の完全な停止を試みましたが、タイムアウトしました。現在の処理は続行されます。")
            End If
            myPlayingThread = Nothing
            If myReader IsNot Nothing Then
                myCurrentMusic.RemoveHandlers(myReader)
                myCurrentMusic = Nothing
                myReader.Close()
                myReader = Nothing
            End If
            UpdatePlayingTime(Nothing, Nothing)
            logWindow.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Recurses down to the innermost exception and logs only that exception's message.
    ''' </summary>
    Private Sub ReportError(ByVal ex As Exception)
        If ex.InnerException IsNot Nothing Then
            ReportError(ex.InnerException)
        Else
            AppendToLog(String.Format("エラー : {0}", ex.Message))
        End If
    End Sub

    Private Sub PlayingThreadProc()
        ' 再生を担うスレッドの実行本体
        Try
            Try
                Dim list As MusicInfo() = Nothing
                ' Clears the stop request left by the previous StopX, so only a stop issued for
                ' this run ends it. PlayX has waited for the previous run to end.
                myBreaker.Reset()
                ' A reader left open by an earlier stop is reused here, so this block runs only
                ' after CloseReader.
                If myReader Is Nothing Then
                    AppendToLog("メディアを開いています...")
                    Dim filePath As String = myCurrentMusic.FilePath
                    If filePath.StartsWith("mms://") OrElse filePath.StartsWith("rtsp://") Then
                        ' .NET Framework 2.0 がサポートしていない形式のプロトコルを使ったURLの特殊扱い
                        ' RadioListener を先に試す。 
                        list = New MusicInfo() {New MusicInfo(myCurrentMusic.FilePath, Nothing)}
                    ElseIf filePath.StartsWith("http://") Then
                        ' 指定されたURIが .asx へのリンクならば開く。
                        Try
                            ' If parsing throws, the empty Catch leaves list as Nothing, no reader
                            ' opens, and the run ends with the alert below.
                            list = MusicInfo.ParseASX(myCurrentMusic.FilePath, True)
                            ' An empty result becomes Nothing so the remote branch is skipped. Any
                            ' non-empty list is kept, and only its first entry is used below.
                            If list.Length > 0 Then
                                If list.Length > 1 Then Exit Try
                            Else
                                list = Nothing
                            End If
                        Catch
                        End Try
                    Else
                        ' Both readers receive the effector and the output, so decoded audio takes
                        ' the same path whichever reader opens the file.
                        myReader = ASFReader.TryOpen(myCurrentMusic.FilePath, myEffector, myOutput)
                        If myReader Is Nothing Then myReader = DShowReader.TryOpen(myCurrentMusic.FilePath, myEffector, myOutput)
                    End If
                End If
                ' Tries the first entry's main address and then each of its alternate addresses in
                ' order, stopping at the first one that opens.
                If myReader Is Nothing AndAlso list IsNot Nothing Then
                    ' リモートファイル
                    Dim urls As New List(Of String)
                    urls.Add(list(0).FilePath)
                    urls.AddRange(list(0).GetAltFilePath())

                    For i As Integer = 0 To urls.Count - 1
                        ' Shows progress as the attempt number over the total, e.g. "(2/3)" for
                        ' the first alternate of an entry with two alternates.
                        AppendToLog(String.Format("コンテンツの受信を試行してゐます({0}/{1})...", i + 1, urls.Count))
                        myReader = RadioListener.TryOpen(urls(i), myEffector, myOutput)
                        If myReader IsNot Nothing Then
                            ' 受信状態が落ちつくまで待機する
                            Do Until myReader.IsOpened
                                If myBreaker.WaitOne(0, False) Then
                                    myReader.Close()
                                    myReader = Nothing
                                    ' Exit Sub still runs the outer Finally, and Shout still
                                    ' raises EndOfPlaying.
                                    Exit Sub ' 停止指令により中断
                                End If
                                If myReader.HasErrors Then
                                    For Each ex As Exception In myReader.GetErrors()
                                        ReportError(ex)
                                    Next
                                    myReader.Close()
                                    myReader = Nothing
                                    Exit Do ' 受信に失敗
                                End If
                                Thread.Sleep(100)
                            Loop
                            ' If every address fails, myReader stays Nothing and the alert at the
                            ' end of this block is shown.
                            If myReader IsNot Nothing Then Exit For ' 受信に成功
                        End If
                    Next
                End If

                If myReader IsNot Nothing Then
                    myCurrentMusic.AddHandlers(myReader)
                    If myCurrentMusic.Metadata.Title IsNot Nothing Then AppendToLog(String.Format("曲名 : {0}", myCurrentMusic.Metadata.Title))
                    If myCurrentMusic.Metadata.Author IsNot Nothing Then AppendToLog(String.Format("制作 : {0}", myCurrentMusic.Metadata.Author))
                    AppendToLog("再生を開始しています...")
                    ' A reader that cannot seek starts from its own current point, and
                    ' myStartPosition is then ignored.
                    If myReader.Metadata.Seekable Then
                        myReader.Seek(myStartPosition)
                    End If
                    Dim endOfReading As New ManualResetEvent(False)
                    Try
                        myReader.Start(endOfReading)
                        ChangeColorToPlayingMode()
                        ' The bitrate is divided by 1024 and rounded to two places, e.g. 131072
                        ' gives "128.00Kbps".
                        AppendToLog(String.Format("再生中 : {0:0.00}Kbps", Math.Round(myReader.Metadata.Bitrate / 1024, 2)))

                        Do
                            ' Either handle ends playback: endOfReading is handed to the reader, and
                            ' myBreaker is set by StopX. A zero timeout plus Sleep makes this a
                            ' 100 ms poll.
                            Select Case WaitHandle.WaitAny(New ManualResetEvent() {endOfReading, myBreaker}, 0, False)
                                Case WaitHandle.WaitTimeout
                                    Thread.Sleep(100)
                                ' Stopping the reader alone would leave audio already queued, so
                                ' the effector buffer and the output are emptied as well. The
                                ' reader stays open for a later replay or seek until CloseReader
                                ' closes it.
                                Case Else
                                    AppendToLog("停止しています...")
                                    myReader.Stop()
                                    myEffector.ClearBuffer()
                                    myOutput.Flush()
                                    ChangeColorToStoppedMode()
                                    Exit Sub
                            End Select
                        Loop
                    Finally
                        ' The handle is closed on every way out of the polling loop, including
                        ' exceptions.
                        endOfReading.Close()
                    End Try
                Else
                    Alert("ファイルを開くことができませんでした。")
                End If
            Catch ex As Exception
                ReportError(ex)
            End Try
        Finally
            ' Runs after every path, including the early Exit Sub statements, and reports any
            ' errors the reader collected while it ran.
            AppendToLog("停止")
            If myReader IsNot Nothing AndAlso myReader.HasErrors Then
                For Each ex As Exception In myReader.GetErrors()
                    ReportError(ex)
                Next
                Alert("予期せぬ問題が発生しました。")
            End If
        End Try
    End Sub

    Public Sub PlayX()
        ' 音楽を再生する
        ' The previous playing thread must see StopX's request before the new one resets it.
        If myPlayingThread IsNot Nothing Then myPlayingThread.Thread.Join()
        myPlayingNow = True
        playButton.Enabled = False
        pauseButton.Enabled = True
        stopButton.Enabled = True
        stopButton.Focus()
        ' fileList.SelectedIndex must not be -1, which playButton_Click checks. PlayingThreadProc
        ' reuses any open reader, so a different track opens only if CloseReader has run first, as
        ' the selection and open handlers do.
        myCurrentMusic = myMusics(fileList.SelectedIndex)
        myStartPosition = seekBar.Position
        ' The delay before output begins, in whole seconds. Until it runs out, positions are
        ' negative and UpdatePlayingTime shows them as a countdown.
        myOutput.CountDown = TimeSpan.FromSeconds(Convert.ToInt32(delaySecondsToPlay.Value))
        myPlayingThread = New PlayingThread()
        ' The handler is attached before the thread starts, so even a run that ends at once
        ' reaches PlayNext.
        AddHandler myPlayingThread.EndOfPlaying, AddressOf PlayingThread_EndOfPlaying
        myPlayingThread.Sing(New MethodInvoker(AddressOf PlayingThreadProc))
    End Sub

    ''' <summary>
    ''' Expects a run to have been started, because it detaches from myPlayingThread. It only
    ''' signals and does not wait; CloseReader or the next PlayX does the joining. Detaching first
    ''' stops the ending run from calling PlayNext.
    ''' </summary>
    Public Sub StopX()
        ' 音楽を停止する
        RemoveHandler myPlayingThread.EndOfPlaying, AddressOf PlayingThread_EndOfPlaying
        ' 停止させる
        myBreaker.Set()
        ' UIを更新する
        seekBar.Position = TimeSpan.Zero
        fineTempo.Enabled = True
        stopButton.Enabled = False
        pauseButton.Enabled = False
        playButton.Enabled = True
        playButton.Focus()
        myPlayingNow = False
    End Sub

    ''' <summary>
    ''' The return value tells callers whether playback actually changed.
    ''' </summary>
    Public Function PlayByUser() As Boolean
        ' ユーザーの操作によって再生を行う。
        If Not myPlayingNow Then
            PlayX()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Callers that switch tracks keep this result and call PlayByUser afterwards only if something
    ''' was playing.
    ''' </summary>
    Public Function StopByUser() As Boolean
        ' ユーザーの操作によって停止を行う。
        If myPlayingNow Then
            StopX()
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "画面構成の変化"

    Private Delegate Sub ChangeBackColorCallback(ByVal target As Control, ByVal c As Color)
    ''' <summary>
    ''' Posted through BeginInvoke by the output handlers, which may be raised off the UI thread.
    ''' </summary>
    Private Sub ChangeBackColor(ByVal target As Control, ByVal c As Color)
        target.BackColor = c
    End Sub

    ''' <summary>
    ''' The time display turns playingColor while the output is writing and stoppedColor when it
    ''' stops.
    ''' </summary>
    Public Sub AudioOutput_WritingStart(ByVal sender As Object, ByVal e As EventArgs) Handles myOutput.WritingStart
        ' 書き込みの開始
        BeginInvoke(New ChangeBackColorCallback(AddressOf ChangeBackColor), New Object() {playingTime, playingColor})
    End Sub

    Public Sub AudioOutput_WritingStop(ByVal sender As Object, ByVal e As EventArgs) Handles myOutput.WritingStop
        ' 書き込みの停止
        BeginInvoke(New ChangeBackColorCallback(AddressOf ChangeBackColor), New Object() {playingTime, stoppedColor})
    End Sub

    Private Delegate Sub UpdatePlayingTimeCallback(ByVal position As TimeSpan?, ByVal duration As TimeSpan?)
    ''' <summary>
    ''' A position of Nothing clears the bar and the text. Otherwise any update within 100 ms of the
    ''' last shown value is skipped; lastTime persists between calls, e.g. after 10.00 s, 10.05 s is
    ''' skipped and 10.10 s is shown. The mm:ss form uses the Minutes component, so hours are not
    ''' shown. Without a duration the time is shown as hh:mm:ss.
    ''' </summary>
    Private Sub UpdatePlayingTime(ByVal position As TimeSpan?, ByVal duration As TimeSpan?)
        Static lastTime As TimeSpan = TimeSpan.Zero

        If position IsNot Nothing Then
            ' 変化があった時だけ更新する
            If Math.Abs((position.Value - lastTime).TotalMilliseconds) < 100 Then Exit Sub
            lastTime = position.Value

            Dim p As TimeSpan = position.Value
            Dim d As TimeSpan = Nothing
            Dim separator As String = DateTimeFormatInfo.CurrentInfo.TimeSeparator

            If duration IsNot Nothing Then
                d = duration.Value
                seekBar.Refresh(p, d)
                If p >= TimeSpan.Zero Then
                    playingTime.Text = String.Format("{0:00}{1}{2:00} / {3:00}{1}{4:00}", p.Minutes, separator, p.Seconds, d.Minutes, d.Seconds)
                Else
                    ' Negative positions come from the countdown. -p.Seconds + 1 counts down whole
                    ' seconds, e.g. -2.3 s has Seconds -2 and shows "-00:03".
                    playingTime.Text = String.Format("-{0:00}{1}{2:00} / {3:00}{1}{4:00}", p.Minutes, separator, -p.Seconds + 1, d.Minutes, d.Seconds)
                End If
            Else
                seekBar.Refresh(p, TimeSpan.Zero)
                If p >= TimeSpan.Zero Then
                    playingTime.Text = String.Format("{0:00}{1}{2:00}{1}{3:00}", p.Hours, separator, p.Minutes, p.Seconds)
                Else
                    playingTime.Text = String.Format("-{0:00}{1}{2:00}{1}{3:00}", p.Hours, separator, p.Minutes, -p.Seconds + 1)
                End If
            End If
        Else
            seekBar.Refresh(TimeSpan.Zero, TimeSpan.Zero)
            playingTime.Text = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' The output reports until the playing thread has stopped the reader: a report that reaches
    ''' the UI thread after StopX is dropped, so the bar stays at the start point StopX set.
    ''' </summary>
    Private Sub UpdatePlayingTimeWhilePlaying(ByVal position As TimeSpan?, ByVal duration As TimeSpan?)
        If myPlayingNow Then UpdatePlayingTime(position, duration)
    End Sub

    ''' <summary>
    ''' Reads the reader's duration on the raising thread. A zero duration is sent as Nothing, so
    ''' the display switches to the duration-less hh:mm:ss form.
    ''' </summary>
    Public Sub AudioOutput_PositionChanged(ByVal sender As Object, ByVal e As TickEventArgs) Handles myOutput.PositionChanged
        Dim fileDuration As TimeSpan = myReader.Metadata.Duration

        ' アクセス権がないスレッドであるための処理。
        If fileDuration <> TimeSpan.Zero Then
            BeginInvoke(New UpdatePlayingTimeCallback(AddressOf UpdatePlayingTimeWhilePlaying), New Object() {e.Position, fileDuration})
        Else
            BeginInvoke(New UpdatePlayingTimeCallback(AddressOf UpdatePlayingTimeWhilePlaying), New Object() {e.Position, Nothing})
        End If
    End Sub

#End Region

#Region "ファイル選択"

    ''' <summary>
    ''' Draws each combo box item itself. The edit portion uses the base colour, the selected item
    ''' 90% of it and other items 75%; e.g. Gold (255,215,0) at 75% becomes (191,161,0). The "[nn] "
    ''' prefix is drawn in the list font, and the title follows it, measured to start right after
    ''' the prefix, in a bold 12 pt font.
    ''' </summary>
    Private Sub fileList_DrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs) Handles fileList.DrawItem
        Dim baseColor As Color
        Dim item As String = String.Empty
        Dim targetBrush As Brush = Brushes.Black

        If seekBar.Playing Then
            baseColor = playingColor
        Else
            baseColor = stoppedColor
        End If
        If (e.State And DrawItemState.ComboBoxEdit) <> 0 Then
            item = fileList.Text
        ElseIf (e.State And DrawItemState.Selected) <> 0 Then
            baseColor = Color.FromArgb(baseColor.R * 90 \ 100, baseColor.G * 90 \ 100, baseColor.B * 90 \ 100)
            If e.Index <> -1 Then item = CStr(fileList.Items(e.Index))
        Else
            baseColor = Color.FromArgb(baseColor.R * 75 \ 100, baseColor.G * 75 \ 100, baseColor.B * 75 \ 100)
            If e.Index <> -1 Then item = CStr(fileList.Items(e.Index))
        End If

        Dim targetBackgroundBrush As New SolidBrush(baseColor)
        e.Graphics.FillRectangle(targetBackgroundBrush, e.Bounds)

        If item IsNot Nothing AndAlso item <> String.Empty Then
            ' For "[01] Song", IndexOf gives 3 and adding 2 keeps "[01] ", including the space.
            Dim numberPart As String = item.Substring(0, item.IndexOf("]"c) + 2)
            Dim numberPartSize As SizeF = e.Graphics.MeasureString(numberPart, e.Font)
            e.Graphics.DrawString(numberPart, e.Font, targetBrush, e.Bounds.X, e.Bounds.Y)
            Dim titlePart As String = item.Substring(numberPart.Length)
            Dim nameFont As New Font("MS UI Gothic", 12, FontStyle.Bold)
            Try
                e.Graphics.DrawString(titlePart, nameFont, targetBrush, e.Bounds.X + numberPartSize.Width, e.Bounds.Y)
            Finally
                nameFont.Dispose()
            End Try
        End If
        targetBackgroundBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Also fired by PlayNext and by UpdateFileList. Stopping and then CloseReader, which joins the
    ''' thread, ensures the new track opens a new reader instead of reusing the old one.
    ''' </summary>
    Private Sub fileList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles fileList.SelectedIndexChanged
        ' 開くべきデータが変化した時の処理である。

        If fileList.SelectedIndex <> -1 AndAlso Not selectingMusic Then
            Dim resumePlaying As Boolean
            resumePlaying = StopByUser()
            CloseReader()
            If resumePlaying Then PlayByUser()
        End If
    End Sub

    ''' <summary>
    ''' The first arrow press only opens the dropdown. Later presses move the selection with
    ''' selectingMusic set, so playback is not switched for each step. Backspace closes the list,
    ''' and e.Handled suppresses the combo box's own key handling.
    ''' </summary>
    Private Sub fileList_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles fileList.KeyDown
        With fileList
            Select Case e.KeyCode
                Case Keys.Back
                    .DroppedDown = False
                    e.Handled = True
                Case Keys.Down, Keys.Right
                    If Not .DroppedDown Then
                        .DroppedDown = True
                    Else
                        If .SelectedIndex < .Items.Count - 1 Then
                            selectingMusic = True
                            Try
                                .SelectedIndex += 1
                            Finally
                                selectingMusic = False
                            End Try
                        End If
                    End If
                    e.Handled = True
                Case Keys.Up, Keys.Left
                    If Not .DroppedDown Then
                        .DroppedDown = True
                    Else
                        If .SelectedIndex > 0 Then
                            selectingMusic = True
                            Try
                                .SelectedIndex -= 1
                            Finally
                                selectingMusic = False
                            End Try
                        End If
                    End If
                    e.Handled = True
            End Select
        End With
    End Sub

#End Region

#Region "シーク"

    ''' <summary>
    ''' Maps the click to a fraction of the duration, e.g. x = 100 on a 400-pixel bar over 4 minutes
    ''' gives 1 minute. A seekable open reader is seeked directly. Without a reader only the display
    ''' moves, provided a duration is known.
    ''' </summary>
    Private Sub seekBar_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles seekBar.MouseDown
        ' シークバーの上でマウスカーソルを押し下げた時に発生するイベントである。
        Dim pos As TimeSpan
        Dim tpos As TimeSpan
        If myReader IsNot Nothing Then
            If myReader.Metadata.Seekable Then
                Try
                    tpos = seekBar.Duration
                    pos = New TimeSpan(tpos.Ticks * e.X \ seekBar.Width)
                    myReader.Seek(pos)
                    ' While playing, the reader's position reports update the display, so only the
                    ' stopped case redraws here.
                    If Not myPlayingNow Then UpdatePlayingTime(pos, seekBar.Duration)
                Catch
                    ' A failed seek stops playback before warning the user.
                    StopByUser()
                    Alert("シークは失敗しました。")
                End Try
            End If
        ElseIf seekBar.Duration <> TimeSpan.Zero Then ' 未再生
            tpos = seekBar.Duration
            pos = New TimeSpan(tpos.Ticks * e.X \ seekBar.Width)
            UpdatePlayingTime(pos, seekBar.Duration)
        End If
    End Sub

#End Region

#Region "ユーザー操作"

    ''' <summary>
    ''' Returns one less than the number of decimal digits, e.g. 123 gives 2. Any value below 10,
    ''' including zero and negatives, gives 0.
    ''' </summary>
    Private Shared Function Log10(ByVal value As Integer) As Integer
        If value >= 10 Then
            Return Log10(value \ 10) + 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Pads each number to the width of the list length: 12 entries give "[{0:00}] {1}" and "[01]
    ''' Title". Without a title, the entry shows its file name without extension or, on request, the
    ''' full path. Setting SelectedIndex to 0 fires fileList_SelectedIndexChanged, which does
    ''' nothing here because callers have already stopped and closed.
    ''' </summary>
    Private Sub UpdateFileList(ByVal useFullPathForTitle As Boolean)
        With fileList
            .Text = String.Empty
            .BeginUpdate()
            With .Items
                .Clear()
                Dim fmt As String = "[{0:" & New String("0"c, Log10(myMusics.Length) + 1) & "}]" & " {1}"
                For i As Integer = 0 To myMusics.Length - 1
                    If myMusics(i).Title Is Nothing Then
                        If Not useFullPathForTitle Then
                            .Add(String.Format(fmt, i + 1, System.IO.Path.GetFileNameWithoutExtension(myMusics(i).FilePath)))
                        Else
                            .Add(String.Format(fmt, i + 1, myMusics(i).FilePath))
                        End If
                    Else
                        .Add(String.Format(fmt, i + 1, myMusics(i).Title))
                    End If
                Next
            End With
            .EndUpdate()
            .SelectedIndex = 0
        End With
    End Sub

    ''' <summary>
    ''' Stops and closes before replacing myMusics, then resumes with the new list's first entry if
    ''' playback was running. The extension comparison ignores case. A playlist that yields no
    ''' entries is rejected, and the old list stays with playback stopped.
    ''' </summary>
    Private Sub openButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles openButton.Click
        ' 「開く」ボタンを押した時に発生するイベントである。
        ' [OK]が押された場合はファイル選択ダイアログを表示する。
        If fileSelector.ShowDialog(Me) = DialogResult.OK Then
            Dim resumePlaying As Boolean = myPlayingNow
            StopByUser()
            CloseReader()
            ' 選択された項目を変換してcurrentに設定する。
            If String.Compare(Path.GetExtension(fileSelector.FileName), ".M3U", True) = 0 Then
                Dim result As MusicInfo() = MusicInfo.ParseM3U(fileSelector.FileName)
                If result IsNot Nothing AndAlso result.Length > 0 Then
                    myMusics = result
                Else
                    Alert("M3U ファイルが壊れているか、誤りがあります。")
                    Exit Sub
                End If
            ElseIf String.Compare(Path.GetExtension(fileSelector.FileName), ".ASX", True) = 0 Then
                Dim result As MusicInfo() = MusicInfo.ParseASX(fileSelector.FileName, False)
                If result IsNot Nothing AndAlso result.Length > 0 Then
                    myMusics = result
                Else
                    Alert("ASX ファイルが壊れているか、誤りがあります。")
                    Exit Sub
                End If
            Else
                ' New String(n - 1) {} makes n empty titles, one per selected file.
                myMusics = MusicInfo.CreateList(fileSelector.FileNames, New String(fileSelector.FileNames.Length - 1) {})
            End If
            UpdateFileList(False)
            playButton.Focus()
            If resumePlaying Then PlayByUser()
        End If
    End Sub

    ''' <summary>
    ''' The input defaults to the selected entry's path. An empty answer, which is also what Cancel
    ''' returns, changes nothing. The address becomes a one-entry list shown by its full path.
    ''' </summary>
    Private Sub addressButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles addressButton.Click
        ' 「アドレス直接指定」ボタンを押した時に発生する。
        ' [OK]が押された場合はアドレス入力欄を表示する。
        Dim defaultText As String = String.Empty
        If fileList.SelectedIndex <> -1 Then defaultText = myMusics(fileList.SelectedIndex).FilePath
        Dim resultText As String = InputBox("再生したいファイルのパスを入力してください。", Application.ProductName, defaultText)
        If resultText IsNot Nothing AndAlso resultText <> String.Empty Then
            Dim resumePlaying As Boolean = myPlayingNow
            StopByUser()
            CloseReader()
            myMusics = MusicInfo.CreateList(New String() {resultText}, New String() {Nothing})
            UpdateFileList(True)
            playButton.Focus()
            If resumePlaying Then PlayByUser()
        End If
    End Sub

    Private Sub playButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles playButton.Click
        ' PlayX indexes myMusics with the selection, so nothing happens while no entry is
        ' selected.
        If fileList.SelectedIndex <> -1 Then PlayByUser()
    End Sub

    ''' <summary>
    ''' Pause is emulated by stopping and then restoring the bar and display at the saved position,
    ''' so the next PlayX picks that position up as myStartPosition. A negative position during the
    ''' countdown is not restored, so playback restarts from zero.
    ''' </summary>
    Private Sub pauseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pauseButton.Click
        ' 一時停止させる。
        Dim p As TimeSpan = seekBar.Position
        StopByUser()
        ' 疑似的に一時停止を実現する
        If p.Ticks >= 0 Then
            seekBar.Position = p ' UpdatePlayingTime drops p as the time already shown, and StopX has reset the bar.
            If seekBar.Duration <> TimeSpan.Zero Then
                UpdatePlayingTime(p, seekBar.Duration)
            Else
                UpdatePlayingTime(p, Nothing)
            End If
        End If
    End Sub

    Private Sub stopButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles stopButton.Click
        ' 再生を停止する。
        StopByUser()
    End Sub

    ''' <summary>
    ''' Galdatro.txt is resolved against the working directory.
    ''' </summary>
    Private Sub manualButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles manualButton.Click
        ' 説明書を開く
        Shell("notepad.exe Galdatro.txt", AppWinStyle.NormalFocus)
    End Sub

#End Region

#Region "効果器の制御"

    ''' <summary>
    ''' Callers hold the effector lock. Writing samplesPerProcess fires
    ''' samplesPerProcess_ValueChanged, which locks the same object again on the same thread and
    ''' applies SectionLength. Without automatic mode, only the buffer length is recalculated.
    ''' </summary>
    Private Sub ValidateEffectorState()
        With myEffector
            ' SectionLength 決定アルゴリズム
            If autoOptimizeSectionLength.Checked Then
                ' With Tempo 1 the Pow term here matches the one in the divisor below, so at
                ' Tempo 1 and Pitch 1 v becomes 1.1 times that term and the result is 4000 * 1.1 =
                ' 4400, the designer default. Higher Tempo gives longer sections, lower Tempo
                ' shorter ones.
                Dim v As Double = Math.Pow(Math.Log(1 + .Tempo * Math.E), Math.E / 2)
                ' The pitch adjustment is v/10 times a factor. The factor is 1 at pitch 1 and 0 at
                ' pitches 1.5 and 0.75, so pitch 2 or 0.5 gives a factor of -1 and, at tempo 1,
                ' 4000 * 0.9 = 3600. Fix truncates before the conversion.
                Dim adju As Double = v / 10
                If .Pitch >= 1 Then
                    v += adju * (1 - (.Pitch - 1) * 2)
                Else
                    v += adju * (1 - (1 - .Pitch) * 4)
                End If
                samplesPerProcess.Value = CInt(Fix(v * 4000 / Math.Pow(Math.Log(1 + Math.E), Math.E / 2)))
            Else
                .RecalcBufferLength()
            End If
        End With
    End Sub

    ''' <summary>
    ''' The control holds a percentage, e.g. 150 becomes 1.5. If a preset matches, selecting it
    ''' writes the same percentage back to finePitch, which does not fire this handler again;
    ''' otherwise the preset text is cleared.
    ''' </summary>
    Private Sub finePitch_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles finePitch.ValueChanged
        If myEffector IsNot Nothing Then
            SyncLock myEffector
                With myEffector
                    .Pitch = Decimal.Divide(finePitch.Value, 100)
                    ValidateEffectorState()
                End With
            End SyncLock
            Dim index As Integer = Array.IndexOf(Me.rateList, myEffector.Pitch)
            If index <> -1 Then
                pitchList.SelectedIndex = index
            Else
                pitchList.Text = String.Empty
            End If
        End If
    End Sub

    Private Sub pitchList_SelectedItemChanged(ByVal sender As Object, ByVal e As EventArgs) Handles pitchList.SelectedItemChanged
        If pitchList.SelectedIndex <> -1 Then
            ' Converts the preset to a percentage, e.g. the rounded 1.33333 becomes 133.333.
            finePitch.Value = CDec(rateList(pitchList.SelectedIndex) * 100)
        End If
    End Sub

    Private Sub fineTempo_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles fineTempo.ValueChanged
        If myEffector IsNot Nothing Then
            SyncLock myEffector
                With myEffector
                    ' The tempo is passed to the output as well as the effector, and section
                    ' length is recomputed since it depends on tempo.
                    .Tempo = Decimal.Divide(fineTempo.Value, 100)
                    ValidateEffectorState()
                    myOutput.SetTempo(.Tempo)
                End With
            End SyncLock
        End If
    End Sub

    Private Sub volumeFader_Scroll(ByVal sender As Object, ByVal e As EventArgs) Handles volumeFader.Scroll
        SyncLock myEffector
            ' The fader is a percentage, e.g. 80 becomes 0.8. The label shows the stored value
            ' converted back.
            myEffector.Volume = CSng(volumeFader.Value / 100)
        End SyncLock
        volumeValue.Text = String.Format("{0}%", CInt(myEffector.Volume * 100))
    End Sub

    Private Sub samplesPerProcess_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles samplesPerProcess.ValueChanged
        If myEffector IsNot Nothing Then
            SyncLock myEffector
                With myEffector
                    ' The value comes either from the user or from ValidateEffectorState in
                    ' automatic mode.
                    .SectionLength = Convert.ToInt32(samplesPerProcess.Value)
                    .RecalcBufferLength()
                End With
            End SyncLock
        End If
    End Sub

    Private Sub autoOptimizeSectionLength_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles autoOptimizeSectionLength.CheckedChanged
        ' In automatic mode the manual control is disabled, because ValidateEffectorState keeps
        ' overwriting it.
        samplesPerProcess.Enabled = Not autoOptimizeSectionLength.Checked
        If myEffector IsNot Nothing Then
            SyncLock myEffector
                With myEffector
                    ValidateEffectorState()
                End With
            End SyncLock
        End If
    End Sub

    Private Sub karaokeMode_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles karaokeMode.CheckedChanged
        If myEffector IsNot Nothing Then
            SyncLock myEffector
                If karaokeMode.Checked Then
                    ' Selects the Subtract monauralizing method while the box is checked and none
                    ' otherwise.
                    myEffector.Monauralizing = MonauralizingMethod.Subtract
                Else
                    myEffector.Monauralizing = MonauralizingMethod.None
                End If
            End SyncLock
        End If
    End Sub

#End Region

#Region "アプリケーション管理"

    ' 開放忘れが無い様にフォームの寿命とを連動させる。
    Private Sub MainForm_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        ' Stopping and closing the reader here, before MainForm_Closed releases myBreaker, the
        ' output and the effector, lets the playing thread finish while those objects still exist.
        StopByUser()
        CloseReader()
    End Sub
    ''' <summary>
    ''' Releases the objects created in MainForm_Load and sets each field to Nothing.
    ''' </summary>
    Private Sub MainForm_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
        ' リソースを解放する
        If myBreaker IsNot Nothing Then
            myBreaker.Close()
            myBreaker = Nothing
        End If
        If myOutput IsNot Nothing Then
            myOutput.Close()
            myOutput = Nothing
        End If
        If myEffector IsNot Nothing Then
            myEffector.Dispose()
            myEffector = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, called through Invoke from the splash thread.
    ''' </summary>
    Private Sub ActivateMe()
        Activate()
        openButton.Focus()
    End Sub

    ''' <summary>
    ''' Runs on its own background thread. No message loop runs on this thread, so Refresh paints
    ''' the splash once, and it is not repainted during the 2000 ms sleep. Invoke blocks until the
    ''' UI thread has activated the form, and only then is the splash closed.
    ''' </summary>
    Private Sub DoSplash()
        ' スプラッシュを表示するためのスレッド開始処理
        With New Form()
            .FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
            .ShowInTaskbar = False
            .BackgroundImage = New Bitmap("Galdatro.jpg")
            .Size = .BackgroundImage.Size()
            .StartPosition = FormStartPosition.CenterScreen
            .TopMost = True
            .Show()
            .Refresh()
            Thread.Sleep(2000)
            Invoke(New MethodInvoker(AddressOf ActivateMe))
            .Close()
        End With
    End Sub

    ''' <summary>
    ''' The effector is created before pitchList is set to index 12 (ratio 1). That selection sets
    ''' finePitch through pitchList_SelectedItemChanged, and finePitch_ValueChanged then sets the
    ''' pitch on the new effector. The output is bound to this form's window handle.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        With New Thread(AddressOf DoSplash)
            .IsBackground = True
            .Start()
        End With

        ' 効果器の準備
        myEffector = New StandardEffector()
        myOutput = New AudioOutput(Me.Handle)
        myBreaker = New ManualResetEvent(False)
        Dim i As Integer
        For i = 0 To rateList.Length - 1
            rateList(i) = CSng(Math.Round(rateList(i), 5))
        Next
        pitchList.SelectedIndex = 12
        Me.playingTime.BackColor = stoppedColor
    End Sub

#End Region

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment. An exception that escapes the message loop
    ''' is shown in a message box, and then Main returns.
    ''' </summary>
    <STAThread()> Public Shared Sub Main()
        Try
            Application.Run(New MainForm())
        Catch ex As Exception
            MessageBox.Show(ex.ToString(), "Unexcepted Problem", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
