''' <summary>
''' Base of the tests: each test has a folder of its own, with a HOME for the player's settings
''' and a music folder for the songs it makes, and starts src/bin/Debug/net48/DPlayer.exe as a
''' user does.
''' </summary>
Public MustInherit Class PlayerTest
    Implements IDisposable

    Private Shared ReadOnly Exe As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", "bin", "Debug", "net48", "DPlayer.exe"))
    Protected ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "dplayer-" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly Music As String = IO.Path.Combine(Root, "music")
    Private mProcess As Process
    Private ReadOnly mOutput As New Text.StringBuilder

    Protected Sub New()
        IO.Directory.CreateDirectory(IO.Path.Combine(Root, "home"))
        IO.Directory.CreateDirectory(Music)
    End Sub

    ''' <summary>Writes a silent WAV song (8000 Hz, mono, 8 bits) of the given length below Music.</summary>
    Protected Sub AddSong(ByVal name As String, ByVal seconds As Integer)
        Dim path As String = IO.Path.Combine(Music, name)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        Using w As New IO.BinaryWriter(IO.File.Create(path))
            Dim size As Integer = 8000 * seconds
            w.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + size)
            w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt ")) : w.Write(16)
            w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(8000) : w.Write(CShort(1)) : w.Write(CShort(8))
            w.Write(Text.Encoding.ASCII.GetBytes("data")) : w.Write(size)
            w.Write(Enumerable.Repeat(CByte(128), size).ToArray())
        End Using
    End Sub

    ''' <summary>Starts the player; DISPLAY is handed on only where withDisplay is set.</summary>
    Protected Sub Start(Optional ByVal withDisplay As Boolean = False)
        Dim info As New ProcessStartInfo("mono", """" & Exe & """")
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("HOME") = IO.Path.Combine(Root, "home")
        If Not withDisplay Then info.EnvironmentVariables.Remove("DISPLAY")
        mOutput.Clear()
        mProcess = Process.Start(info)
        AddHandler mProcess.OutputDataReceived, Sub(sender, e)
                                                    SyncLock mOutput
                                                        mOutput.AppendLine(e.Data)
                                                    End SyncLock
                                                End Sub
        mProcess.BeginOutputReadLine()
    End Sub

    Protected Sub Type(ParamArray lines() As String)
        For Each line As String In lines
            mProcess.StandardInput.WriteLine(line)
        Next
        mProcess.StandardInput.Flush()
    End Sub

    ''' <summary>What the player has printed so far.</summary>
    Protected ReadOnly Property Output As String
        Get
            SyncLock mOutput
                Return mOutput.ToString()
            End SyncLock
        End Get
    End Property

    ''' <summary>Waits up to 10 seconds for the output to hold text.</summary>
    Protected Function WaitFor(ByVal text As String) As Boolean
        Dim until As Date = Now.AddSeconds(10)
        Do Until Output.Contains(text) OrElse Now > until
            Threading.Thread.Sleep(50)
        Loop
        Return Output.Contains(text)
    End Function

    ''' <summary>Types "exit", waits for the player to end and returns all that it printed.</summary>
    Protected Function Finish() As String
        Type("exit")
        Assert.True(mProcess.WaitForExit(10000), "the player did not end after exit")
        mProcess.WaitForExit()
        Return Output
    End Function

    ''' <summary>Starts the player, types the lines and "exit", and returns all that it printed.</summary>
    Protected Function Run(ParamArray lines() As String) As String
        Start()
        Type(lines)
        Return Finish()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mProcess IsNot Nothing AndAlso Not mProcess.HasExited Then mProcess.Kill()
        IO.Directory.Delete(Root, True)
    End Sub

End Class
