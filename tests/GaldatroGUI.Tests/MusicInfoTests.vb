Imports GaldatroGUI

Public Class MusicInfoTests
    <Fact>
    Public Sub AnAsxServedOverHttpGivesItsEntriesWithTheirAlternateRefs()
        ' The first entry has two refs: the first becomes FilePath and the second is kept as an
        ' alternate, while the second entry has no alternate.
        Dim asx = "<asx version=""3.0""><title>List</title>" &
                  "<entry><title>First</title><ref href=""http://127.0.0.1/a.mp3""/><ref href=""mms://127.0.0.1/a""/></entry>" &
                  "<entry><title>Second</title><ref href=""http://127.0.0.1/b.mp3""/></entry></asx>"
        Dim url As String = Nothing
        Using Media.Serve(New Dictionary(Of String, Byte()) From {{"/list.asx", System.Text.Encoding.UTF8.GetBytes(asx)}}, url)
            Dim list = MusicInfo.ParseASX(url & "list.asx", True)
            Assert.Equal(2, list.Length)
            Assert.Equal("First", list(0).Title)
            Assert.Equal("http://127.0.0.1/a.mp3", list(0).FilePath)
            Assert.Equal(New String() {"mms://127.0.0.1/a"}, list(0).GetAltFilePath())
            Assert.Equal("Second", list(1).Title)
            Assert.Empty(list(1).GetAltFilePath())
        End Using
    End Sub

    <Fact>
    Public Sub AnAsxServedOverHttpResolvesRelativeRefsAndEntryrefsAgainstItsAddress()
        ' The entryref comes first, so its list's entries come before "Here" in the result.
        Dim list = "<asx><entryref href=""more.asx""/><entry><title>Here</title><ref href=""a.mp3""/></entry></asx>"
        Dim more = "<asx><entry><title>There</title><ref href=""sub/b.mp3""/></entry></asx>"
        Dim url As String = Nothing
        Using Media.Serve(New Dictionary(Of String, Byte()) From {{"/lists/list.asx", System.Text.Encoding.UTF8.GetBytes(list)}, {"/lists/more.asx", System.Text.Encoding.UTF8.GetBytes(more)}}, url)
            Dim result = MusicInfo.ParseASX(url & "lists/list.asx", True)
            Assert.Equal(New String() {"There", "Here"}, result.Select(Function(m) m.Title))
            ' Each relative href resolves against the folder of the list that holds it, here
            ' /lists/, including "sub/b.mp3" from the list brought in by the entryref.
            Assert.Equal(New String() {url & "lists/sub/b.mp3", url & "lists/a.mp3"}, result.Select(Function(m) m.FilePath))
        End Using
    End Sub

    <Fact>
    Public Sub AnExtendedM3uGivesEachPathTheTitleOfItsExtinfDurationMinusOneIncluded()
        Dim file = Media.Temp(".m3u")
        ' The first path has a duration of -1 and must still get its title. The relative "a.wav"
        ' must resolve against the M3U file's own folder.
        IO.File.WriteAllText(file, "#EXTM3U" & vbLf & "#EXTINF:-1,Live" & vbLf & "http://127.0.0.1/live" & vbLf & "#EXTINF:5,Local" & vbLf & "a.wav" & vbLf)
        Dim result = MusicInfo.ParseM3U(file)
        Assert.Equal(New String() {"Live", "Local"}, result.Select(Function(m) m.Title))
        Assert.Equal(New String() {"http://127.0.0.1/live", Path.Combine(Path.GetDirectoryName(file), "a.wav")}, result.Select(Function(m) m.FilePath))
    End Sub
End Class
