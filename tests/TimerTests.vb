''' <summary>What OnTimer does when a song ends, in each play mode.</summary>
Public Class EndOfSongTests
    Inherits PlayerTest

    ''' <summary>
    ''' Each row names a mode and the line printed when the first 1-second song ends. The shuffle
    ''' row checks only the prefix, because the song is picked at random.
    ''' </summary>
    <Theory>
    <InlineData("cont", "-> Continuous: b (0:01)")>
    <InlineData("repeat", "-> Repeat: a (0:01)")>
    <InlineData("shuffle", "-> Shuffle: ")>
    <InlineData("none", "-> No media playing.")>
    Public Sub EndOfSong_FollowsThePlayMode(ByVal mode As String, ByVal expected As String)
        AddSong("a.wav", 1)
        AddSong("b.wav", 1)
        Start()
        Type("dir " & Music, mode, "play")
        ' In none mode nothing is printed when the song ends. The test waits past the 1-second end
        ' and types pos, which must then report no media.
        If mode = "none" Then
            Assert.True(WaitFor("-> Playing: a"))
            Threading.Thread.Sleep(2000)
            Type("pos")
        End If
        ' The whole output is passed as the failure message, so a timeout shows what the player
        ' printed.
        Assert.True(WaitFor(expected), Output)
        Finish()
    End Sub

End Class

''' <summary>
''' The hotkeys, with keys held on the X display that DISPLAY names (the test command runs under
''' xvfb-run). One class, so that no two of them run at once.
''' </summary>
Public Class HotkeyTests
    Inherits PlayerTest

    Private Sub Hold(ByVal ParamArray keys() As String)
        ' Holds the keys for 0.7 seconds and releases them in reverse order. ("Alt_L", "KP_4")
        ' gives "keydown Alt_L keydown KP_4 sleep 0.7 keyup KP_4 keyup Alt_L".
        Dim args As String = String.Join(" ", keys.Select(Function(k) "keydown " & k)) & " sleep 0.7 " & String.Join(" ", keys.Reverse().Select(Function(k) "keyup " & k))
        Using xdotool As Process = Process.Start("xdotool", args)
            xdotool.WaitForExit()
        End Using
    End Sub

    Private Sub StartWithSongs()
        AddSong("a.wav", 5)
        AddSong("b.wav", 5)
        ' True keeps DISPLAY, so the player can see the X display where xdotool presses the keys.
        Start(True)
        Type("dir " & Music)
        Assert.True(WaitFor("(2 files)"))
    End Sub

    <Fact>
    Public Sub AltKeypad4_SetsShuffle()
        StartWithSongs()
        Hold("Alt_L", "KP_4")
        Assert.True(WaitFor("-> Play mode is now shuffle."), Output)
        Finish()
        ' A second Run with the same HOME shows that a mode set by hotkey is saved too.
        Assert.Contains("-> Play mode is shuffle.", Run("mode?"))
    End Sub

    <Fact>
    Public Sub AltKeypad2_PlaysTheNextSong()
        StartWithSongs()
        Hold("Alt_L", "KP_2")
        ' From the start of the list, next plays the first song, a.
        Assert.True(WaitFor("-> Next: a (0:05)"), Output)
        Finish()
    End Sub

    <Fact>
    Public Sub AltKeypad3_WithNoSongs_GoesOnToTheModeKeys()
        Start(True)
        ' With no folder loaded, KP_3 reports no media found. KP_6, held in the same chord, must
        ' still set continuous mode.
        Hold("Alt_L", "KP_3", "KP_6")
        Assert.True(WaitFor("-> Play mode is now continuous."), Output)
        Assert.Contains("-> No media found.", Output)
        Finish()
    End Sub

    <Fact>
    Public Sub PlayPauseKey_PausesTheSong()
        StartWithSongs()
        Type("play")
        Assert.True(WaitFor("-> Playing: a"))
        ' The media play key pauses the song that play has started.
        Hold("XF86AudioPlay")
        Assert.True(WaitFor("-> Paused: a (0:05)"), Output)
        Finish()
    End Sub

End Class
