''' <summary>The start, the lists, clear, the play modes, an unknown command and exit.</summary>
Public Class CommandTests
    Inherits PlayerTest

    <Fact>
    Public Sub Start_ShowsHeaderAndHint_WithNoMediaToLoad()
        ' With no lines, Run types only exit. The fresh HOME has no saved folder, so the start
        ' reports no media.
        Dim out As String = Run()
        Assert.Contains("by Dev", out)
        Assert.Contains("-> Type 'coms' for a list of commands.", out)
        Assert.Contains("-> No media to load...", out)
    End Sub

    <Fact>
    Public Sub SecondStart_RestoresSavedModeAndLoadsSavedFolder()
        AddSong("a.wav", 1)
        AddSong("b.wav", 1)
        ' The first run's dir and repeat are saved under this test's HOME. The second Run shares
        ' that HOME, so it must restore both.
        Run("dir " & Music, "repeat")
        Dim out As String = Run("mode?")
        Assert.Contains("-> Loaded '" & Music & "' (2 files)", out)
        Assert.Contains("-> Play mode is repeat.", out)
    End Sub

    <Fact>
    Public Sub Coms_ListsTheCommands()
        Dim out As String = Run("coms")
        Assert.Contains("-> Basic Commands", out)
        Assert.Contains("mode?                    Displays current mode.", out)
    End Sub

    <Fact>
    Public Sub Hotkeys_ListsTheHotkeys()
        Assert.Contains("ALT + NumPad1            Stop.", Run("hotkeys"))
    End Sub

    <Fact>
    Public Sub About_ShowsTheProgram()
        Assert.Contains("-> About D-Player", Run("about"))
    End Sub

    <Fact>
    Public Sub Clear_ClearsTheConsole()
        Assert.Contains("-> Console has been cleared.", Run("clear"))
    End Sub

    <Fact>
    Public Sub Modes_AreSetAndShown()
        ' Each mode is set and then queried. "cont" is both announced and reported as
        ' "continuous".
        Dim out As String = Run("shuffle", "mode?", "repeat", "mode?", "none", "mode?", "cont", "mode?")
        For Each mode As String In {"shuffle", "repeat", "none", "continuous"}
            Assert.Contains("-> Play mode is now " & mode & ".", out)
            Assert.Contains("-> Play mode is " & mode & ".", out)
        Next
    End Sub

    <Fact>
    Public Sub UnknownCommand_IsNotRecognized()
        Assert.Contains("-> Command 'jump' was not recognized; Type coms for a list of commands.", Run("jump"))
    End Sub

    <Fact>
    Public Sub Exit_EndsThePlayerWhilePlaying()
        AddSong("a.wav", 5)
        ' The 5-second song is still playing when exit arrives. Finish fails unless the process
        ' ends within 10 seconds.
        Assert.Contains("-> Exiting D-Player.", Run("dir " & Music, "play"))
    End Sub

End Class
