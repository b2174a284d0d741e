' Runs the native bin/XXHERemote built by `make all` with one key in a fresh data folder, with the
' stand-in bin/XXEngine3 running there where a job needs the engine, and checks the files it leaves.
' Paths that show a message box run under the DISPLAY that `make test` gets from xvfb-run; the
' helper is killed once the files are checked.
Imports System.IO
Imports Xunit

Public Class RemoteTests
    Implements IDisposable

    ''' <summary>
    ''' Bin is the bin folder four levels above the test assembly's folder, and every program a test
    ''' starts is taken from there.
    ''' </summary>
    Private Shared ReadOnly Bin As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../bin"))
    ''' <summary>
    ''' Each test gets a fresh temporary data folder, so no marker file carries over from another
    ''' test; Dispose deletes it.
    ''' </summary>
    Private ReadOnly Dir As String = Directory.CreateTempSubdirectory("xxhe").FullName
    ''' <summary>
    ''' Every started process is kept here so Dispose can end those still running: helpers held open
    ''' by a message box, and the engine, which only stops when X3Quit.dat appears.
    ''' </summary>
    Private ReadOnly Started As New List(Of Process)

    Private Function Start(Name As String, Args As String) As Process
        ' The data folder is the working directory, so the relative file names the helper and the
        ' engine use resolve inside it.
        Dim p = Process.Start(New ProcessStartInfo(Path.Combine(Bin, Name), Args) With {.WorkingDirectory = Dir})
        Started.Add(p)
        Return p
    End Function

    Private Sub StartEngine()
        Start("XXEngine3", "KEY42 17")
        Threading.Thread.Sleep(300)
    End Sub

    ' Runs the helper with Key and returns whether it ended within Seconds.
    Private Function Run(Key As String, Optional Seconds As Integer = 30) As Boolean
        ' On a timeout WaitForExit returns False without ending the helper, so tests that expect a
        ' box assert False and leave the kill to Dispose.
        Return Start("XXHERemote", Key).WaitForExit(Seconds * 1000)
    End Function

    Private Sub Write(Name As String, ParamArray Lines() As String)
        File.WriteAllLines(Path.Combine(Dir, Name), Lines)
    End Sub

    Private Function Read(Name As String) As String
        ' Trim drops the line end WriteAllLines adds, so comparisons see only the content.
        Return File.ReadAllText(Path.Combine(Dir, Name)).Trim()
    End Function

    Private Function Has(Name As String) As Boolean
        Return File.Exists(Path.Combine(Dir, Name))
    End Function

    Private Function DataFile(Line2 As String) As String()
        ' Fifteen lines: the second carries the lock text, and the fourteenth starts with a
        ' four-character right-aligned number, "   5", that an End key is expected to turn into "
        ' 17".
        Dim Lines = Enumerable.Range(1, 15).Select(Function(i) "line " & i).ToArray()
        Lines(1) = Line2
        Lines(13) = "   5rest of 14"
        Return Lines
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In Started
            If Not p.HasExited Then p.Kill()
            ' Waiting after Kill lets each process let go of the folder before the recursive
            ' delete.
            p.WaitForExit()
        Next
        Directory.Delete(Dir, True)
    End Sub

    Private Sub VolumeFolder(Level As String, Remote As String)
        Write("XXStartThroughV.dat", Level)
        Write("XXVV.dat", Level)
        File.WriteAllText(Path.Combine(Dir, "Remote.dat"), Remote) ' as the helper writes it: no line end
        Write("XXDat0000.dao", "a", "b", "x:VL:-27:y")
        ' The thirteenth line, index 12, holds 10 and is expected to move by the same step as the
        ' level.
        Write("XXDat0001.dat", Enumerable.Range(1, 14).Select(Function(i) If(i = 13, "10", "d")).ToArray())
        StartEngine()
    End Sub

    <Fact>
    Public Sub ForwardSendsKeyToXXHighEndOnly()
        Write("VolumeForNoWallpaper.tst", "")
        File.Copy(Path.Combine(Bin, "XXHighEnd.exe"), Path.Combine(Dir, "XXHighEnd.exe"))
        Assert.True(Run("x"))
        ' The helper may finish before XXHighEnd writes its log, so this polls for up to 100 × 100
        ' ms = 10 seconds.
        For i = 1 To 100
            If Has("XXHighEnd.log") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' The lowercase key x is expected to reach XXHighEnd as X, with nothing recorded in
        ' Remote.dat.
        Assert.Equal("X", Read("XXHighEnd.log"))
        Assert.False(Has("Remote.dat"))
    End Sub

    <Fact>
    Public Sub WaitsForOtherInstanceWhileRequestPending()
        Run("P", 2) ' no paused playback: its box keeps this instance alive
        Write("XXRequestPending.dat", "")
        ' This second helper is Started(1); it must still be waiting after 2 seconds, with
        ' Remote.dat still showing P.
        Assert.False(Run("K", 2))
        Assert.Equal("P", Read("Remote.dat"))
        File.Delete(Path.Combine(Dir, "XXRequestPending.dat"))
        ' Removing the pending marker should release it within 5 seconds, after which it records
        ' its own key.
        Assert.True(Started(1).WaitForExit(5000))
        Assert.Equal("K", Read("Remote.dat"))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub UpMovesLevelsByStepsFromRemote(ShortDao As Boolean)
        VolumeFolder("30", "2")
        If ShortDao Then ' repaired from XXDat0000.das
            File.Move(Path.Combine(Dir, "XXDat0000.dao"), Path.Combine(Dir, "XXDat0000.das"))
            Write("XXDat0000.dao", "a", "b")
        End If
        Assert.True(Run("U"))
        ' Worked example: level 30 with step 2 from Remote.dat gives 32, and the index 12 line
        ' goes from 10 to 12.
        Assert.Equal("32", Read("XXVV.dat"))
        Assert.Equal("26", Read("XXVX.dat"))
        Assert.Equal("32", File.ReadLines(Path.Combine(Dir, "XXStartThroughV.dat")).First())
        Assert.Equal("12", File.ReadLines(Path.Combine(Dir, "XXDat0001.dat")).ElementAt(12))
        Assert.True(Has("XXShutOff.dat"))
    End Sub

    <Fact>
    Public Sub DownMovesOneLevelWhenRemoteIsNoNumber()
        ' A Remote.dat that is not a number means a step of one: 30 becomes 29, and the index 12
        ' line goes from 10 to 9.
        VolumeFolder("30", "N")
        Assert.True(Run("D"))
        Assert.Equal("29", Read("XXVV.dat"))
        Assert.Equal("9", File.ReadLines(Path.Combine(Dir, "XXDat0001.dat")).ElementAt(12))
    End Sub

    <Theory>
    <InlineData("U", "48")>
    <InlineData("D", "0")>
    Public Sub VolumeStopsAtItsLimit(Key As String, Level As String)
        ' At 48 going up, or 0 going down, neither the level nor the index 12 line changes.
        VolumeFolder(Level, "")
        Assert.True(Run(Key))
        Assert.Equal(Level, Read("XXVV.dat"))
        Assert.Equal("10", File.ReadLines(Path.Combine(Dir, "XXDat0001.dat")).ElementAt(12))
    End Sub

    <Fact>
    Public Sub PauseKeyResumesPausedPlayback()
        Write("X3Pause.dat", "KEY42", "17")
        Assert.True(Run("P"))
        Assert.True(Has("X3ResumeFromPause.dat"))
        Assert.True(Has("X3Restart.dat"))
    End Sub

    <Fact>
    Public Sub PauseKeyWithNothingPausedShowsBox()
        ' With no X3Pause.dat and no engine running, the helper shows a box and is still alive
        ' after 3 seconds.
        Assert.False(Run("P", 3))
        Assert.False(Has("X3ResumeFromPause.dat"))
    End Sub

    <Fact>
    Public Sub PauseKeySkipsWhileEngineActive()
        StartEngine()
        Assert.True(Run("P"))
        Assert.True(Has("X3Skip1m.dat"))
        Assert.True(Has("XXStartThrough.dat"))
    End Sub

    <Fact>
    Public Sub EndPausesAndWritesPlayLine()
        ' The lock text contains KEY42, the key the engine writes, so the data is expected to be
        ' updated and the filter .dat to replace the .dao.
        Write("XXDat0001.dao", DataFile("lock KEY42 here"))
        Write("XXFlt0001.dao", "old")
        Write("XXFlt0001.dat", "new")
        StartEngine()
        Assert.True(Run("E"))
        Assert.Equal({"KEY42", "17"}, File.ReadAllLines(Path.Combine(Dir, "X3Pause.dat")))
        Assert.Equal("  17rest of 14", File.ReadLines(Path.Combine(Dir, "XXDat0001.dao")).ElementAt(13))
        Assert.Equal("new", Read("XXFlt0001.dao"))
        Assert.False(Has("XXFlt0001.dat"))
    End Sub

    <Fact>
    Public Sub EndLeavesDataOnLockMismatch()
        Write("XXDat0001.dao", DataFile("lock OTHER"))
        StartEngine()
        Assert.False(Run("E", 5)) ' the "file mismatch" box
        Assert.False(Has("XXDat0001.dat"))
        Assert.Equal(DataFile("lock OTHER"), File.ReadAllLines(Path.Combine(Dir, "XXDat0001.dao")))
    End Sub

    <Theory>
    <InlineData("N", "X3MustNext.dat")>
    <InlineData("L", "X3MustNextAlbum.dat")>
    Public Sub NextTrackAndAlbumSetMarkers(Key As String, Marker As String)
        StartEngine()
        Assert.True(Run(Key))
        Assert.True(Has(Marker))
        Assert.True(Has("X3MustIdle.dat"))
        Assert.Equal(Key, Read("Remote.dat"))
    End Sub

    <Fact>
    Public Sub StopClearsPauseAndRequestsIdle()
        Write("X3Pause.dat", "KEY42", "17")
        Write("X3Restart.dat", "")
        StartEngine()
        Assert.True(Run("S"))
        Assert.False(Has("X3Pause.dat"))
        Assert.False(Has("X3Restart.dat"))
        Assert.True(Has("X3MustIdle.dat"))
    End Sub

    <Fact>
    Public Sub OtherKeyIsOnlyRecorded()
        Assert.True(Run("k"))
        ' Any other key only leaves Remote.dat, uppercased from k to K.
        Assert.Equal({"Remote.dat"}, Directory.GetFiles(Dir).Select(AddressOf Path.GetFileName))
        Assert.Equal("K", Read("Remote.dat"))
    End Sub
End Class
