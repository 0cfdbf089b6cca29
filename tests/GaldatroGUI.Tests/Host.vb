Imports System.Net
Imports System.Reflection
Imports GaldatroGUI

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a MainForm on its own STA thread with a message loop, as Sub Main does, and lets a test
''' act on it on that thread.
''' </summary>
Friend NotInheritable Class Host
    Implements IDisposable

    Public Form As MainForm
    ''' <summary>The WAV file the sound stand-in writes for the reader opened last.</summary>
    Public Shared ReadOnly Property LastWav As String
        Get
            Return Environment.GetEnvironmentVariable("GALDATRO_SOUND_OUT")
        End Get
    End Property
    Private ReadOnly uiThread As Thread
    ''' <summary>Set once the splash (MainForm.DoSplash) has shown and closed: it invokes the window before it closes.</summary>
    Private ReadOnly splashEnded As New ManualResetEvent(False)

    Public Sub New()
        Environment.SetEnvironmentVariable("GALDATRO_SOUND_OUT", Media.Temp(".wav"))
        Dim shown As New ManualResetEvent(False)
        ' The splash is the second form open at the start: watch it come and go.
        With New Thread(Sub()
                            Do Until Application.OpenForms.Count > 1 : Thread.Sleep(10) : Loop
                            Do While Application.OpenForms.Count > 1 : Thread.Sleep(10) : Loop
                            splashEnded.Set()
                        End Sub)
            .IsBackground = True
            .Start()
        End With
        uiThread = New Thread(Sub()
                                  Form = New MainForm()
                                  AddHandler Form.Shown, Sub() shown.Set()
                                  Application.Run(Form)
                              End Sub)
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.IsBackground = True
        uiThread.Start()
        Assert.True(shown.WaitOne(20000), "the window did not show")
        ' No start delay unless a test sets one.
        Ui(Sub() Form.delaySecondsToPlay.Value = 0)
    End Sub

    Public Sub Ui(action As Action)
        Form.Invoke(action)
    End Sub

    Public Function Ui(Of T)(f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    Public Function WaitFor(condition As Func(Of Boolean), seconds As Double) As Boolean
        Dim clock = Diagnostics.Stopwatch.StartNew()
        Do Until Ui(condition)
            If clock.Elapsed.TotalSeconds > seconds Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    Public ReadOnly Property Log As String
        Get
            Return Ui(Function() Form.logWindow.Text)
        End Get
    End Property

    ''' <summary>What "ファイルを開く" does once its dialog has given the files.</summary>
    Public Sub LoadList(ParamArray paths As String())
        Ui(Sub()
               Dim t = GetType(MainForm)
               t.GetField("myMusics", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Form, MusicInfo.CreateList(paths, New String(paths.Length - 1) {}))
               t.GetMethod("UpdateFileList", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, New Object() {False})
           End Sub)
    End Sub

    ''' <summary>Plays the selected item and waits until the list stops by itself.</summary>
    Public Sub PlayToEnd(seconds As Double)
        Ui(Sub() Form.playButton.PerformClick())
        Assert.True(WaitFor(Function() Not Form.playButton.Enabled, 2))
        Assert.True(WaitFor(Function() Form.playButton.Enabled AndAlso Form.logWindow.Text.Contains("停止"), seconds), Log)
    End Sub

    ''' <summary>
    ''' Answers the modal alert with Enter through the X server, as a user would, once it shows
    ''' (its window is titled with Application.ProductName); gives whether one showed within the time and went away.
    ''' </summary>
    Public Function AnswerAlert(seconds As Integer) As Boolean
        Dim search = Function(options As String) " xdotool search --onlyvisible " & options & " --name ""^" & Text.RegularExpressions.Regex.Escape(Application.ProductName) & "$"""
        Dim run = Function(command As String) As Integer
                      Dim p = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("timeout", command) With {.UseShellExecute = False, .RedirectStandardOutput = True})
                      p.StandardOutput.ReadToEnd()
                      p.WaitForExit()
                      Return p.ExitCode
                  End Function
        If run(seconds & search("--sync")) <> 0 Then Return False
        ' Enter may come before the alert's button has the focus: press it until the alert is gone.
        For i = 1 To 20
            run("5" & search("") & " windowfocus --sync key Return")
            Thread.Sleep(250)
            If run("5" & search("")) <> 0 Then Return True
        Next
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If uiThread.IsAlive Then
            ' The splash lives 2 seconds and then activates the window: close after it.
            Assert.True(splashEnded.WaitOne(20000), "the splash did not close")
            Ui(Sub() Form.Close())
            Assert.True(uiThread.Join(15000), "the window did not close")
        End If
    End Sub
End Class
