''' <summary>The program's start: the window, the manual button, closing.</summary>
Public Class StartTests
    <Fact>
    Public Sub TheWindowShowsItsFourTabsTheManualButtonShowsTheManualAndClosingEnds()
        ' A notepad.exe first on PATH that notes what it was asked to show.
        Dim folder = Media.Temp(""), noted = Path.Combine(folder, "shown.txt")
        Directory.CreateDirectory(folder)
        ' This is a shell script named notepad.exe that copies the contents of the file it is
        ' given into shown.txt.
        File.WriteAllText(Path.Combine(folder, "notepad.exe"), "#!/bin/sh" & vbLf & "cat ""$1"" > """ & noted & """" & vbLf)
        Diagnostics.Process.Start("chmod", "+x " & Path.Combine(folder, "notepad.exe")).WaitForExit()
        Dim oldPath = Environment.GetEnvironmentVariable("PATH")
        ' Putting the folder first on PATH means that this script is found before any real
        ' notepad.
        Environment.SetEnvironmentVariable("PATH", folder & ":" & oldPath)
        Try
            Using host As New Host()
                Assert.Equal(4, host.Ui(Function() host.Form.TabControl1.TabPages.Count))
                Assert.Equal("0", host.Ui(Function() host.Form.pitchList.Text))
                host.Ui(Sub() host.Form.manualButton.PerformClick())
                Dim clock = Diagnostics.Stopwatch.StartNew()
                ' Waits up to 10 seconds for the copy to hold the manual's text.
                Do Until File.Exists(noted) AndAlso File.ReadAllText(noted).Contains("説明書") OrElse clock.Elapsed.TotalSeconds > 10
                    Thread.Sleep(100)
                Loop
                ' The manual shown must be exactly Galdatro.txt from the working folder.
                Assert.Equal(File.ReadAllText("Galdatro.txt"), File.ReadAllText(noted))
            End Using
        Finally
            ' PATH is restored even if the test fails, so later tests do not pick up the script.
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
    End Sub
End Class
