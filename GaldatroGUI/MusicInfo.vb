' Describes a playable item as one or more paths, a title, optional child items and reader
' metadata, and builds arrays of such items from ASX and M3U playlists. The first path is the main
' one and any later paths are alternatives. ParseASX reads a local file or a web address, keeps
' the asx body, expands entryref links recursively, then turns each entry into an item; ParseM3U
' reads a local file line by line. Metadata follows a BaseReader only between AddHandlers and
' RemoveHandlers, which must be given the same reader. Relative paths in both formats are resolved
' against the playlist's folder.
Imports Galdatro
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.IO

Public Class MusicInfo
  Private myChildren As MusicInfo() = Nothing
  ''' <summary>
  ''' Element 0 is the main path returned by FilePath, and any later elements are the alternatives
  ''' returned by GetAltFilePath.
  ''' </summary>
  Private myFilePath As String() = Nothing
  Private myTitle As String = Nothing
  Private myMetadata As New ReaderMetadata

  Public Sub New(ByVal filePath As String, ByVal title As String)
    Me.New({filePath}, title)
  End Sub

  Public Sub New(ByVal filePath As String(), ByVal title As String)
    With Me
      ' The array is cloned, so later changes to the caller's array don't alter this item.
      .myFilePath = CType(filePath.Clone(), String())
      .myTitle = title
    End With
  End Sub

  ''' <summary>
  ''' Returns a shallow copy, so callers can't reorder the stored array; SetChildren must have been
  ''' called first, because the field starts as Nothing.
  ''' </summary>
  Public Function GetChildren() As MusicInfo()
    GetChildren = CType(Me.myChildren.Clone, MusicInfo())
  End Function
  Public Sub SetChildren(ByVal children As MusicInfo())
    Me.myChildren = CType(children.Clone(), MusicInfo())
  End Sub

  Public ReadOnly Property FilePath() As String
    Get
      FilePath = Me.myFilePath(0)
    End Get
  End Property

  Public Function GetAltFilePath() As String()
    If Me.myFilePath.Length > 1 Then
      ' The upper bound is Length - 2, which gives Length - 1 slots: for three paths, a
      ' two-element array receives elements 1 and 2.
      GetAltFilePath = New String(Me.myFilePath.Length - 1 - 1) {}
      Array.Copy(Me.myFilePath, 1, GetAltFilePath, 0, GetAltFilePath.Length)
    Else
      GetAltFilePath = {}
    End If
  End Function

  Public ReadOnly Property Title() As String
    Get
      Title = Me.myTitle
    End Get
  End Property

  Public ReadOnly Property Metadata() As ReaderMetadata
    Get
      Metadata = Me.myMetadata
    End Get
  End Property

  ''' <summary>
  ''' Replaces the metadata with whatever the reader sends; it is registered only by AddHandlers.
  ''' </summary>
  Private Sub BaseReader_MetadataChanged(ByVal sender As Object, ByVal e As SingleParamEventArgs(Of ReaderMetadata))
    Me.myMetadata = e.Param
  End Sub

  Public Sub AddHandlers(ByVal reader As BaseReader)
    ' Subscribes before reading the current value, so a change raised after the snapshot still
    ' reaches the handler; the snapshot is taken while holding the reader's lock.
    AddHandler reader.MetadataChanged, AddressOf BaseReader_MetadataChanged
    SyncLock reader
      Me.myMetadata = reader.Metadata
    End SyncLock

  End Sub

  Public Sub RemoveHandlers(ByVal reader As BaseReader)
    ' AddressOf yields a delegate equal to the one that was added, so this detaches it, provided
    ' the same reader is passed.
    RemoveHandler reader.MetadataChanged, AddressOf BaseReader_MetadataChanged
  End Sub

  ''' <summary>
  ''' Pairs path(i) with title(i), so title needs at least as many elements as path; an empty path
  ''' array gives an empty result.
  ''' </summary>
  Public Shared Function CreateList(ByVal path As String(), ByVal title As String()) As MusicInfo()
    Dim result As MusicInfo() = New MusicInfo(path.Length - 1) {}

    For Cnt As Integer = 0 To result.Length - 1
      result(Cnt) = New MusicInfo(path(Cnt), title(Cnt))
    Next Cnt
    CreateList = result
  End Function

  Public Shared Function ParseASX(ByVal filePath As String, ByVal parseEntryref As Boolean) As MusicInfo()
    ' Starts a fresh, case-insensitive set of playlists being expanded, which the private overload
    ' uses to stop entryref cycles.
    Return ParseASX(filePath, parseEntryref, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
  End Function

  Private Shared Function ParseASX(ByVal filePath As String, ByVal parseEntryref As Boolean, ByVal visiting As HashSet(Of String)) As MusicInfo()
    Const TitleQuery As String = "<\s*title\s*>\s*(.+?)\s*<\s*/title\s*>"
    Const ListTitleQuery As String = "<\s*title\s*>\s*(.+?)\s*<\s*/title\s*>.*?<\s*entry"
    Const EntryQuery As String = "<\s*entry.*?>(.+?)<\s*/entry\s*>"
    Const RefQuery As String = "<\s*ref\s+href\s*=\s*""(.+?)""\s*(?:/>|>\s*<\s*/ref\s*>)"
    Const ASXQuery As String = "<\s*asx.*?>(.+?)<\s*/asx\s*>"
    Const EntryrefQuery As String = "<\s*entryref\s+href\s*=\s*""(.+?)""\s*(?:/>|>\s*<\s*/entryref\s*>)"
    Const RegexOption As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant
    Dim basePath As String = Nothing
    ' Keys the cycle check by full path for local files and by the raw address otherwise.
    Dim visitKey As String = filePath

    Dim allTitles As String
    Dim allEntries As String()
    Dim result As List(Of MusicInfo)

    Dim asxContent As String = Nothing
    Dim fileReader As StreamReader = Nothing

    Try
      If System.IO.File.Exists(filePath) Then
        fileReader = New StreamReader(File.OpenRead(filePath), System.Text.Encoding.Default)
        basePath = Path.GetDirectoryName(filePath)
        visitKey = Path.GetFullPath(filePath)
      Else
        Try
          fileReader = New StreamReader(WebRequest.Create(filePath).GetResponse().GetResponseStream(), System.Text.Encoding.Default)
        Catch webException As WebException When (webException.Status = WebExceptionStatus.ProtocolError)
          If (webException.Response IsNot Nothing) AndAlso (TypeOf webException.Response Is HttpWebResponse) AndAlso (CType(webException.Response, HttpWebResponse).StatusCode = HttpStatusCode.BadRequest) Then
            ' Online radio
            Return {New MusicInfo(filePath, Nothing)}
          Else
            Throw webException
          End If
        Catch webException As WebException When (webException.Status = WebExceptionStatus.ServerProtocolViolation)
          ' Online radio
          Return {New MusicInfo(filePath, Nothing)}
        End Try
        ' Relative refs of a web playlist are resolved against the folder of its address.
        basePath = New Uri(New Uri(filePath), ".").AbsoluteUri
      End If

      ' Line breaks are stripped before matching, and only the text between the asx tags is kept;
      ' a file without those tags yields an empty array once the Finally has closed the reader.
      Dim asxMatch As Match = Regex.Match(Regex.Replace(fileReader.ReadToEnd(), "[\r\n]", String.Empty), ASXQuery, RegexOption)

      ' Doesn't seem to be a valid ASX file
      If asxMatch.Success Then
        asxContent = asxMatch.Groups(1).Value
      Else
        Return {}
      End If
      asxMatch = Nothing ' No More needed
    Finally
      If fileReader IsNot Nothing Then
        fileReader.Close()
        fileReader = Nothing
      End If
    End Try
    result = New List(Of MusicInfo)

    If parseEntryref Then
      Dim allEntryRefs As String() = Nothing
      Dim entryrefMatchCol As MatchCollection = Regex.Matches(asxContent, EntryrefQuery, RegexOption)
      If entryrefMatchCol.Count > 0 Then
        allEntryRefs = New String(entryrefMatchCol.Count - 1) {}
        For Cnt1 As Integer = 0 To allEntryRefs.Length - 1
          allEntryRefs(Cnt1) = entryrefMatchCol(Cnt1).Groups(1).Value
        Next Cnt1
      End If
      entryrefMatchCol = Nothing ' No More needed

      ' Add returns False when this playlist is already being expanded higher up the recursion, so
      ' a cycle is skipped. Removing the key afterwards lets the same playlist still be expanded
      ' from a sibling branch. Items from entryrefs come before this file's own entries.
      If (allEntryRefs IsNot Nothing) AndAlso visiting.Add(visitKey) Then
        Try
          For Each entryref As String In allEntryRefs
            ' A path containing a colon, such as a drive letter or a URL scheme, is used as it is.
            ' Any other path is resolved against the playlist's folder or web folder.
            If entryref.Contains(":") Then
              result.AddRange(ParseASX(entryref, True, visiting))
            Else
              result.AddRange(ParseASX(Path.Combine(basePath, entryref), True, visiting))
            End If
          Next entryref
        Finally
          visiting.Remove(visitKey)
        End Try
      End If
    End If

    allTitles = Nothing
    ' A title that appears before the first entry is taken as the playlist title.
    Dim titleMatch As Match = Regex.Match(asxContent, ListTitleQuery, RegexOption)
    If titleMatch.Success Then
      allTitles = titleMatch.Groups(1).Value
    End If
    titleMatch = Nothing ' No more needed

    allEntries = Nothing
    Dim entryMatchCol As MatchCollection = Regex.Matches(asxContent, EntryQuery, RegexOption)

    If entryMatchCol.Count > 0 Then
      allEntries = New String(entryMatchCol.Count - 1) {}
      For Cnt1 As Integer = 0 To allEntries.Length - 1
        allEntries(Cnt1) = entryMatchCol(Cnt1).Groups(1).Value
      Next Cnt1
    End If
    entryMatchCol = Nothing ' No more needed

    If allEntries IsNot Nothing Then
      For Each entryTxt As String In allEntries
        Dim entryTitle As String = Nothing
        Dim entryTitleMatch As Match = Regex.Match(entryTxt, TitleQuery, RegexOption)
        If entryTitleMatch.Success Then
          entryTitle = entryTitleMatch.Groups(1).Value
        End If
        entryTitleMatch = Nothing

        ' Entries without a ref are skipped; when an entry has several refs, the first becomes the
        ' main path and the others become alternatives.
        Dim refMatchCol As MatchCollection = Regex.Matches(entryTxt, RefQuery, RegexOption)
        If refMatchCol.Count > 0 Then
          Dim allRefs As String() = New String(refMatchCol.Count - 1) {}

          For cnt1 As Integer = 0 To allRefs.Length - 1
            allRefs(cnt1) = refMatchCol(cnt1).Groups(1).Value

            If Not allRefs(cnt1).Contains(":") Then
              allRefs(cnt1) = Path.Combine(basePath, allRefs(cnt1))
            End If
          Next cnt1

          If entryTitle IsNot Nothing Then
            result.Add(New MusicInfo(allRefs, entryTitle))
          ElseIf (allTitles IsNot Nothing) AndAlso (allEntries.Length = 1) Then
            result.Add(New MusicInfo(allRefs, allTitles))
          Else
            result.Add(New MusicInfo(allRefs, vbNullString))
          End If
        End If
        refMatchCol = Nothing

      Next entryTxt
    End If

    Return result.ToArray
  End Function

  Public Shared Function ParseM3U(ByVal filePath As String) As MusicInfo()
    ' Reads only local files; relative lines are resolved against this folder.
    Dim basePath As String = Path.GetDirectoryName(filePath)
    Dim result As List(Of MusicInfo)
    Dim allLines As New List(Of String)
    Dim entryMatch As Match
    Dim songPath As String, songTitle As String
    Dim fileReader As New StreamReader(File.OpenRead(filePath), System.Text.Encoding.Default)
    Try
      songPath = fileReader.ReadLine
      Do While (songPath IsNot Nothing)
        ' Empty lines don't match and are dropped, and leading whitespace is removed from the
        ' rest.
        entryMatch = Regex.Match(songPath, "\s*(.+)\s*")
        If entryMatch.Success Then
          allLines.Add(entryMatch.Groups(1).Value)
        End If
        entryMatch = Nothing

        songPath = fileReader.ReadLine
      Loop
    Finally
      fileReader.Close()
    End Try
    fileReader = Nothing

    If allLines.Count = 0 Then
      Return {}
    End If
    result = New List(Of MusicInfo)

    ' The extended format is recognised only when the first kept line is exactly #EXTM3U;
    ' otherwise every line becomes a path with no title.
    If allLines(0) = "#EXTM3U" Then
      For cnt1 As Integer = 1 To allLines.Count - 1
        songTitle = Nothing
        ' For example, "#EXTINF:123,My Song" (or -1 for a stream) gives the title "My Song", and
        ' the counter then moves on to the path line that follows; a last EXTINF has none.
        entryMatch = Regex.Match(allLines(cnt1), "#EXTINF\s*:\s*-?\d+\s*,\s*(.*)")
        If entryMatch.Success Then
          songTitle = entryMatch.Groups(1).Value
          cnt1 += 1
          If cnt1 > allLines.Count - 1 Then Exit For
        End If
        entryMatch = Nothing

        ' Changing cnt1 inside the loop carries over into the For, so a path line consumed after
        ' an EXTINF is not visited again on the next pass.
        songPath = allLines(cnt1)
        ' A colon marks an absolute path or a URL, the same rule ParseASX uses.
        If songPath.Contains(":") Then
          result.Add(New MusicInfo(songPath, songTitle))
        Else
          result.Add(New MusicInfo(Path.Combine(basePath, songPath), songTitle))
        End If
      Next cnt1
    Else
      For Each songPath In allLines
        If songPath.Contains(":") Then
          result.Add(New MusicInfo(songPath, Nothing))
        Else
          result.Add(New MusicInfo(Path.Combine(basePath, songPath), Nothing))
        End If
      Next songPath
    End If

    Return result.ToArray
  End Function

End Class
