''' <summary>The playback commands, through the FMod module and the engine beside DPlayer.exe.</summary>
Public Class PlaybackTests
    Inherits PlayerTest

    ''' <summary>
    ''' Keeps, in their order, only the output lines that start with one of the prefixes.
    ''' Assert.Equal can then check the exact sequence of messages.
    ''' </summary>
    Private Function Lines(ByVal out As String, ByVal ParamArray prefixes() As String) As String()
        Return out.Split(CChar(vbLf)).Where(Function(l) prefixes.Any(Function(p) l.StartsWith(p))).ToArray()
    End Function

    <Fact>
    Public Sub Play_StartsAtTheFirstSong_ThenAtTheCurrentPlace()
        AddSong("a.wav", 2)
        AddSong("b.wav", 2)
        ' Stop does not move the place in the list: the second play gives b again, not a.
        Dim out As String = Run("dir " & Music, "play", "p b.wav", "stop", "play")
        Assert.Equal({"-> Playing: a (0:02)", "-> Playing: b (0:02)", "-> Playing: b (0:02)"}, Lines(out, "-> Playing"))
    End Sub

    <Fact>
    Public Sub NextAndBack_WrapAround()
        AddSong("a.wav", 2)
        AddSong("b.wav", 2)
        ' Both ends wrap. With a and b loaded, the first back goes from the start to b; next goes
        ' from b to a and then on to b.
        Dim out As String = Run("dir " & Music, "back", "next", "next", "back", "back")
        Assert.Equal({"-> Back: b (0:02)", "-> Next: a (0:02)", "-> Next: b (0:02)", "-> Back: a (0:02)", "-> Back: b (0:02)"}, Lines(out, "-> Next", "-> Back"))
    End Sub

    <Fact>
    Public Sub Stop_ClosesTheSong()
        AddSong("a.wav", 2)
        Dim out As String = Run("dir " & Music, "stop", "play", "stop", "info")
        ' A stop with nothing open prints "No media playing.". The info after a real stop prints
        ' it again, which shows that stop closes the song.
        Assert.Equal({"-> No media playing.", "-> Stopped: a (0:02)", "-> No media playing."}, Lines(out, "-> No media playing.", "-> Stopped"))
    End Sub

    <Fact>
    Public Sub Pause_HoldsThePosition_UntilUnpaused()
        AddSong("a.wav", 3)
        Start()
        ' The first pause comes before anything plays, hence the first "No media playing.". The
        ' pause after play pauses a.
        Type("dir " & Music, "pause", "play", "pause")
        Assert.True(WaitFor("-> Paused: a"))
        ' Waiting 1.5 seconds while paused, pos must still read 0:00, which is 0 of 3 seconds, 0%.
        Threading.Thread.Sleep(1500)
        Type("pos", "pause")
        Dim out As String = Finish()
        Assert.Equal({"-> No media playing.", "-> Paused: a (0:03)", "-> 0:00/0:03 (0%)", "-> Unpaused: a (0:03)"}, Lines(out, "-> No media playing.", "-> Paused", "-> 0:", "-> Unpaused"))
    End Sub

    <Fact>
    Public Sub InfoAndPos_DescribeTheCurrentSong()
        AddSong("a.wav", 3)
        Start()
        ' The info and pos typed before dir each print "No media playing.", so exactly two such
        ' lines are expected.
        Type("info", "pos", "dir " & Music, "play", "info")
        Assert.True(WaitFor("-> Song: a"))
        ' At 1.3 seconds in, the truncated position is 1 second: 1 of 3 seconds is 33.33%.
        Threading.Thread.Sleep(1300)
        Type("pos")
        Dim out As String = Finish()
        Assert.Equal(2, Lines(out, "-> No media playing.").Length)
        Assert.Contains("-> Song: a", out)
        ' A 3-second song is a 44-byte header plus 24000 data bytes, 24044 bytes in all. 24044 /
        ' 1024 gives 23.48 KB.
        Assert.Contains("-> Length: 0:03, Size: 23.48 KB", out)
        Assert.Contains("-> 0:01/0:03 (33.33%)", out)
    End Sub

    <Fact>
    Public Sub Stats_ShowsTheEngine()
        ' The driver name, CPU usage and memory text come from the fmod.dll beside DPlayer.exe.
        Assert.Contains("-> Driver: No sound (FMOD 3 stand-in), CPU Usage: 0.00%, Memory Usage: 0 bytes", Run("stats"))
    End Sub

    <Fact>
    Public Sub P_PlaysOneMatch_OrFindsNone()
        AddSong("rock.wav", 2)
        AddSong("jazz.wav", 2)
        ' "jaz" matches one song, so it plays at once with no selection. The failed "p polka"
        ' leaves jazz as the current song, as info shows.
        Dim out As String = Run("dir " & Music, "p jaz", "p polka", "info")
        Assert.Contains("-> Playing: jazz (0:02)", out)
        Assert.Contains("-> No items found for 'polka'.", out)
        Assert.Contains("-> Song: jazz", out)
    End Sub

    <Fact>
    Public Sub P_SeveralMatches_AreListedAndChosen_OrCancelled()
        AddSong("rock 1.wav", 2)
        AddSong("rock 2.wav", 2)
        ' "c 3" is out of range for two matches. "c 2" plays, and the later "c 1" gives no second
        ' Playing line. The second "p rock" makes a new selection that cancel clears, so the next
        ' cancel and list find nothing.
        Dim out As String = Run("dir " & Music, "p rock", "list", "c 3", "c 2", "c 1", "p rock", "cancel", "cancel", "list")
        Assert.Contains("-> Multiple (2) items found for 'rock'. Type 'list' to view them.", out)
        Assert.Contains("#1 - rock 1" & vbLf & "#2 - rock 2", out)
        Assert.Equal({"-> Invalid selection #3.", "-> Playing: rock 2 (0:02)"}, Lines(out, "-> Invalid", "-> Playing"))
        Assert.Contains("-> Selection has been cancelled.", out)
        Assert.Contains("-> No selection to cancel.", out)
        Assert.Contains("-> No selection to list.", out)
    End Sub

    <Fact>
    Public Sub R_PlaysARandomMatch()
        AddSong("rock 1.wav", 2)
        AddSong("rock 2.wav", 2)
        AddSong("jazz.wav", 2)
        Dim out As String = Run("dir " & Music, "r rock", "r jazz", "r polka")
        ' Either match may be picked, so the regex accepts both numbers.
        Assert.Matches("-> Random: [12]/2 - rock [12] \(0:02\)", out)
        Assert.Contains("-> Random: jazz (0:02)", out)
        Assert.Contains("-> No items found for 'polka'.", out)
    End Sub

    <Fact>
    Public Sub R_PlaysARandomSong()
        AddSong("a.wav", 2)
        AddSong("b.wav", 2)
        ' Before any dir there is nothing to pick from.
        Assert.Contains("-> No media found.", Run("r"))
        Assert.Matches("-> Random: [ab] \(0:02\)", Run("dir " & Music, "r"))
    End Sub

    <Fact>
    Public Sub Play_ReportsTheEnginesError_ForABadOrMissingFile()
        AddSong("a.wav", 2)
        ' The text file named b.wav cannot be opened as audio by the engine.
        IO.File.WriteAllText(IO.Path.Combine(Music, "b.wav"), "not a song")
        Start()
        Type("dir " & Music, "next")
        Assert.True(WaitFor("-> Next: a"))
        ' After next has played a, a is deleted. Back wraps to the broken b, and "p a.wav" then
        ' finds a in the list but not on disk. Each failed open leaves nothing loaded, so info
        ' reports no media.
        IO.File.Delete(IO.Path.Combine(Music, "a.wav"))
        Type("back", "p a.wav", "info")
        Dim out As String = Finish()
        Assert.Contains("b.wav': Unknown file format.", out)
        Assert.Contains("a.wav': File not found.", out)
        Assert.Contains("-> No media playing.", out)
    End Sub

End Class
