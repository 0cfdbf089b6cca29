Imports GaldatroGUI

Public Class MusicInfoTests
    <Fact>
    Public Sub AnAsxServedOverHttpGivesItsEntriesWithTheirAlternateRefs()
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
End Class
