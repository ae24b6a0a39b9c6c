''' <summary>dir and refresh.</summary>
Public Class FolderTests
    Inherits PlayerTest

    <Fact>
    Public Sub Dir_LoadsSubfoldersFirst()
        AddSong("a.wav", 1)
        AddSong(IO.Path.Combine("sub", "b.wav"), 1)
        ' "p .wav" matches both songs, so list shows the order they were loaded in. The song in
        ' the subfolder comes first.
        Dim out As String = Run("dir " & Music, "p .wav", "list")
        Assert.Contains("-> Loaded '" & Music & "' (2 files)", out)
        Assert.Contains("#1 - b" & vbLf & "#2 - a", out)
    End Sub

    <Fact>
    Public Sub Dir_MissingFolder_IsRefused()
        Dim missing As String = IO.Path.Combine(Root, "missing")
        ' A refused dir leaves no folder to refresh, so refresh reports an error.
        Dim out As String = Run("dir " & missing, "refresh")
        Assert.Contains("-> Directory '" & missing & "' doesn't exist.", out)
        Assert.Contains("-> Error Refreshing '", out)
    End Sub

    <Fact>
    Public Sub Refresh_CountsTheNewSongs()
        AddSong("a.wav", 1)
        Start()
        Type("dir " & Music)
        ' Waiting for the first load before adding b.wav makes refresh find exactly one new file.
        Assert.True(WaitFor("(1 files)"))
        AddSong("b.wav", 1)
        Type("refresh")
        Assert.Contains("-> Refreshed '" & Music & "' (2 files - 1 new)", Finish())
    End Sub

End Class
