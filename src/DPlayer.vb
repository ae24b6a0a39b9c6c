' Runs a console music player on top of the FMod wrapper: Main starts the sound engine, loads the
' saved media folder and play mode, then reads one command per line until 'exit' or end of input.
' A System.Timers.Timer calls OnTimer every 500 ms on a pool thread. OnTimer polls the keyboard
' for the ALT+NumPad hotkeys and four media keys, and advances playback by cMode when a track
' reaches its end. Both paths share the same module state: cMedia (the library, read at positions
' 1 to Count), cFind and cMatches from the last search, cIndex, cMode, and whatever track FMod
' holds. A hotkey can therefore change the track between two typed commands. Most track changes
' follow one pattern: OpenFile, SetIndex with the same path, then a message built by BuildInfo.
Imports System.IO
Imports System.Timers
Module DPlayer

    ''' <summary>
    ''' Module-level FileInfo that OnTimer uses for the stop and random hotkeys and the end-of-track
    ''' shuffle; Main declares a local of the same name, which hides this one inside Main, so the
    ''' two never hold the same value.
    ''' </summary>
    Public objFile As FileInfo   'Object for File IO

    Sub Main()

        Dim objTimer As System.Timers.Timer

        'Start & Check FMOD Started
        Dim bStarted As Boolean
        ' The engine must start before anything else. On failure the FMod error text is shown and
        ' Main returns after Enter, so no timer is created and no media is loaded.
        bStarted = FMod.FSOUND_Init(44100, 32, 0)
        FMod.ResetFMod()
        If bStarted = False Then
            Console.WriteLine(Nothing)
            Console.WriteLine(Nothing)
            Console.WriteLine("-> Encountered Error - " & Now)
            Console.WriteLine(Nothing)
            Console.WriteLine(Nothing)
            Console.WriteLine(FMod.FSOUND_GetErrorString(FMod.FSOUND_GetError))
            Console.WriteLine(Nothing)
            Console.WriteLine(Nothing)
            Console.WriteLine("-> If this error is repetative, please report it to bugs@studio.example.")
            Console.WriteLine(Nothing)
            Console.WriteLine(Nothing)
            Console.WriteLine("Press enter to exit...")
            Console.ReadLine()
            Exit Sub
        End If

        'Listen for HotKeys
        objTimer = New System.Timers.Timer()
        ' OnTimer runs on a thread-pool thread each time the timer elapses, so hotkeys and
        ' end-of-track handling run alongside the blocking ReadLine below and change the same
        ' module state. The timer starts before the header and media load, so hotkeys are already
        ' live while cMedia may still be empty.
        AddHandler objTimer.Elapsed, AddressOf OnTimer
        ' Keys are only sampled at these 500 ms ticks, and an action fires once for each tick that
        ' sees its keys held, so holding a hotkey across two ticks runs it twice.
        objTimer.Interval = 500
        objTimer.Enabled = True

        'File System Objects
        Dim sInput As String = Nothing
        ' Only the 'clear' command uses this object.
        Dim objClear As New ClearConsole
        ' This local hides the module-level objFile for the whole of Main; only the 'r' command
        ' assigns it.
        Dim objFile As FileInfo

        'Startup Header
        Console.WriteLine(Nothing)
        Console.WriteLine("    dBBBBb         dBBBBBb  dBP dBBBBBb dBP dBP dBBBP dBBBBBb")
        Console.WriteLine("       dB'             dB'           BB    dBP            dBP")
        Console.WriteLine("  dBP dB'          dBBBP' dBP    dBP BB   dBP dBBP    dBBBBK ")
        Console.WriteLine(" dBP dB' dBBBBBP  dBP    dBP    dBP  BB  dBP dBP     dBP  BB ")
        Console.WriteLine("dBBBBB'          dBP    dBBBBP dBBBBBBB dBP dBBBBP  dBP  dB' ")
        Console.WriteLine("                          by Dev                             ")
        Console.WriteLine(Nothing)

        'New User Check
        If NewUser(False) Then
            Console.WriteLine("-> Type 'coms' for a list of commands.")
            Console.WriteLine(Nothing)
        End If

        'Get Default Mode
        cMode = Val(GetSetting("DPlayer", "Settings", "Mode", MEDIA_CONT))

        'Load Media
        Console.WriteLine("-> Loading media...")
        ' The result of LoadMedia only changes the message; the command loop starts either way, so
        ' 'dir' can still point the player at a folder.
        If LoadMedia() Then
            Console.WriteLine("-> Loaded '" & GetSetting("DPlayer", "Settings", "Dir", Nothing) & "' (" & Format(cMedia.Count, "#,##0") & " files)")
            Console.WriteLine(Nothing)
        Else
            Console.WriteLine("-> No media to load...")
        End If

        'Start Main Loop
        Do
            ' Each command runs inside its own Try. A failing command, for example an index
            ' outside cMedia or cFind, only prints the exception text, and the loop goes on to
            ' read the next line.
            Try

                'Parse Command
                sInput = Console.ReadLine()
                ' At the end of input ReadLine gives Nothing, and the player ends as on "exit".
                If sInput Is Nothing Then sInput = "exit"
                ' In Visual Basic an empty string compares equal to Nothing, so a blank line is
                ' skipped without a message. The Nothing from end of input was already turned into
                ' 'exit' above.
                If sInput = Nothing Then Continue Do
                ' Exact commands are matched lowered and trimmed, so 'EXIT ' still works. Commands
                ' with an argument fall through to Case Else, where Like is tested against the raw
                ' input rather than this lowered text.
                Select Case sInput.ToLower.Trim

                    Case "coms"
                        Console.WriteLine(Nothing)
                        Console.WriteLine("-> Basic Commands")
                        Console.WriteLine("coms                     Commands list.")
                        Console.WriteLine("clear                    Clears the console window.")
                        Console.WriteLine("dir [path]               Sets media directory to [path].")
                        Console.WriteLine("refresh                  Refreshes current media directory.")
                        Console.WriteLine("stats                    Current usage statistics for the audio engine.")
                        Console.WriteLine("info                     Gives information about the current song.")
                        Console.WriteLine("hotkeys                  Displays the HotKey configuration.")
                        Console.WriteLine("about                    About this program.")
                        Console.WriteLine("exit                     Exits this program.")
                        Console.WriteLine(Nothing)
                        Console.WriteLine("-> Player Commands")
                        Console.WriteLine("p [search]               Finds and plays a song contianing [search].")
                        Console.WriteLine("r [search]               Finds and plays a random song contianing [search].")
                        Console.WriteLine("r                        Plays a random song.")
                        Console.WriteLine("pos                      Current song position.")
                        Console.WriteLine("play                     Executes the Play command.")
                        Console.WriteLine("back                     Executes the Back command.")
                        Console.WriteLine("next                     Executes the Next command.")
                        Console.WriteLine("stop                     Executes the Stop command.")
                        Console.WriteLine("pause                    Toggles the Pause command.")
                        Console.WriteLine(Nothing)
                        Console.WriteLine(Nothing)
                        Console.WriteLine("-> Mode Commands")
                        Console.WriteLine("shuffle                  Enabled shuffle play mode.")
                        Console.WriteLine("cont                     Enabled continuous play mode.")
                        Console.WriteLine("repeat                   Enabled repeat play mode.")
                        Console.WriteLine("none                     Disables all play modes.")
                        Console.WriteLine("mode?                    Displays current mode.")
                        Console.WriteLine(Nothing)

                    Case "stats"
                        Console.WriteLine(Nothing)
                        Console.WriteLine("-> Driver: " & FMod.Media_GetDriver() & ", CPU Usage: " & FMod.Media_CPUUsage() & "%, Memory Usage: " & FMod.Media_MemoryUsage())
                        Console.WriteLine(Nothing)

                    Case "info"
                        ' A FileInfo is built only to read the track's size in bytes, which
                        ' File_GetSize formats.
                        If FMod.MediaFileName <> Nothing Then
                            cFile = New FileInfo(FMod.MediaFileName)
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> Song: " & GetName(FMod.MediaFileName))
                            Console.WriteLine("-> Length: " & SecToMin(FMod.Media_Length) & ", Size: " & File_GetSize(cFile.Length))
                            Console.WriteLine(Nothing)
                        Else
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> No media playing.")
                            Console.WriteLine(Nothing)
                        End If

                    Case "hotkeys"
                        Console.WriteLine(Nothing)
                        Console.WriteLine("-> HotKeys")
                        Console.WriteLine("ALT + NumPad2            Next.")
                        Console.WriteLine("ALT + NumPad8            Back.")
                        Console.WriteLine("ALT + NumPad4            Shuffle mode.")
                        Console.WriteLine("ALT + NumPad3            Random.")
                        Console.WriteLine("ALT + NumPad6            Continuous mode.")
                        Console.WriteLine("ALT + NumPad5            Pause.")
                        Console.WriteLine("ALT + NumPad7            None.")
                        Console.WriteLine("ALT + NumPad9            Repeat mode.")
                        Console.WriteLine("ALT + NumPad1            Stop.")
                        Console.WriteLine(Nothing)

                    Case "pos"
                        If FMod.MediaFileName <> Nothing Then
                            Console.WriteLine(Nothing)
                            ' Position and length both go through SecToMin, and the percentage is
                            ' left to GetPercent with a scale of 100.
                            Console.WriteLine("-> " & SecToMin(FMod.Media_Position) & "/" & SecToMin(FMod.Media_Length) & " (" & GetPercent(FMod.Media_Position, FMod.Media_Length, 100) & "%)")
                            Console.WriteLine(Nothing)
                        Else
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> No media playing.")
                            Console.WriteLine(Nothing)
                        End If

                    ' Each mode command does two things. It saves the mode, so the next start
                    ' reads it back, and it sets cMode, which OnTimer reads when a track ends.
                    Case "shuffle"
                        SaveSetting("DPlayer", "Settings", "Mode", MEDIA_SHUFFLE)
                        cMode = MEDIA_SHUFFLE
                        Console.WriteLine(Nothing)
                        Console.WriteLine("-> Play mode is now shuffle.")
                        Console.WriteLine(Nothing)

                    Case "repeat"
                        SaveSetting("DPlayer", "Settings", "Mode", MEDIA_REPEAT)
                        cMode = MEDIA_REPEAT
                        Console.WriteLine(Nothing)
                        Console.WriteLine("-> Play mode is now repeat.")
                        Console.WriteLine(Nothing)

                    Case "cont"
                        SaveSetting("DPlayer", "Settings", "Mode", MEDIA_CONT)
                        cMode = MEDIA_CONT
                        Console.WriteLine(Nothing)
                        Console.WriteLine("-> Play mode is now continuous.")
                        Console.WriteLine(Nothing)

                    Case "none"
                        SaveSetting("DPlayer", "Settings", "Mode", MEDIA_NONE)
                        cMode = MEDIA_NONE
                        Console.WriteLine(Nothing)
                        Console.WriteLine("-> Play mode is now none.")
                        Console.WriteLine(Nothing)

                    Case "mode?"
                        Console.WriteLine(Nothing)
                        Select Case cMode
                            Case MEDIA_NONE
                                Console.WriteLine("-> Play mode is none.")
                            Case MEDIA_SHUFFLE
                                Console.WriteLine("-> Play mode is shuffle.")
                            Case MEDIA_REPEAT
                                Console.WriteLine("-> Play mode is repeat.")
                            Case MEDIA_CONT
                                Console.WriteLine("-> Play mode is continuous.")
                            Case MEDIA_SHUFFLE_STRING
                                Console.WriteLine("-> Play mode is shuffle on [search].")
                            ' Covers a saved or assigned mode that matches none of the five
                            ' constants above.
                            Case Else
                                Console.WriteLine("-> Play mode is unknown.")
                        End Select
                        Console.WriteLine(Nothing)

                    ' Ends any pending selection and treats cIndex 0 as the first entry before
                    ' opening cMedia(cIndex).
                    Case "play"
                        ResetFind()
                        If cIndex = 0 Then cIndex = 1
                        FMod.OpenFile(cMedia(cIndex))
                        SetIndex(cMedia(cIndex))
                        Console.WriteLine(Nothing)
                        Console.WriteLine("-> Playing: " & BuildInfo(cMedia(cIndex)))
                        Console.WriteLine(Nothing)

                    ' Next wraps around the 1-based library. With 3 files, cIndex 3 goes to 1,
                    ' cIndex 0 goes to 1, and cIndex 2 goes to 3.
                    Case "next"
                        ResetFind()
                        If cIndex = cMedia.Count Then
                            cIndex = 1
                            FMod.OpenFile(cMedia(cIndex))
                            SetIndex(cMedia(cIndex))
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> Next: " & BuildInfo(cMedia(cIndex)))
                            Console.WriteLine(Nothing)
                        ElseIf cIndex = 0 Then
                            cIndex = 1
                            FMod.OpenFile(cMedia(cIndex))
                            SetIndex(cMedia(cIndex))
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> Next: " & BuildInfo(cMedia(cIndex)))
                            Console.WriteLine(Nothing)
                        Else
                            cIndex += 1
                            FMod.OpenFile(cMedia(cIndex))
                            SetIndex(cMedia(cIndex))
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> Next: " & BuildInfo(cMedia(cIndex)))
                            Console.WriteLine(Nothing)
                        End If

                    ' Back mirrors next. With 3 files, cIndex 1 and cIndex 0 both go to 3, and
                    ' cIndex 3 goes to 2.
                    Case "back"
                        ResetFind()
                        If cIndex = 1 Then
                            cIndex = cMedia.Count
                            FMod.OpenFile(cMedia(cIndex))
                            SetIndex(cMedia(cIndex))
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> Back: " & BuildInfo(cMedia(cIndex)))
                            Console.WriteLine(Nothing)
                        ElseIf cIndex = 0 Then
                            cIndex = cMedia.Count
                            FMod.OpenFile(cMedia(cIndex))
                            SetIndex(cMedia(cIndex))
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> Back: " & BuildInfo(cMedia(cIndex)))
                            Console.WriteLine(Nothing)
                        Else
                            cIndex -= 1
                            FMod.OpenFile(cMedia(cIndex))
                            SetIndex(cMedia(cIndex))
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> Back: " & BuildInfo(cMedia(cIndex)))
                            Console.WriteLine(Nothing)
                        End If

                    Case "exit"
                        ' The current track and then the engine are closed before Exit Do leaves
                        ' the loop and Main returns.
                        FMod.CloseFile()
                        FMod.FSOUND_Close()
                        Console.WriteLine(Nothing)
                        Console.WriteLine("-> Exiting D-Player.")
                        Exit Do

                    Case "pause"
                        ' PauseFile works as a toggle, since the same call is made in both
                        ' branches. PauseState, read before the call, only picks which message is
                        ' printed.
                        If FMod.MediaFileName <> Nothing Then
                            If FMod.PauseState = False Then
                                FMod.PauseFile()
                                Console.WriteLine(Nothing)
                                Console.WriteLine("-> Paused: " & BuildInfo(FMod.MediaFileName))
                                Console.WriteLine(Nothing)
                            Else
                                FMod.PauseFile()
                                Console.WriteLine(Nothing)
                                Console.WriteLine("-> Unpaused: " & BuildInfo(FMod.MediaFileName))
                                Console.WriteLine(Nothing)
                            End If
                        Else
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> No media playing.")
                            Console.WriteLine(Nothing)
                        End If

                    Case "refresh"
                        ResetFind()
                        ' Current first holds the count before the reload, then the difference.
                        ' For example, 120 files before and 125 after prints '5 new'; if files
                        ' were removed from the folder, the figure goes negative.
                        Dim Current As Integer = cMedia.Count
                        If LoadMedia() Then
                            Current = cMedia.Count - Current
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> Refreshed '" & GetSetting("DPlayer", "Settings", "Dir", "D:\Music\") & "' (" & cMedia.Count & " files - " & Current & " new)")
                            Console.WriteLine(Nothing)
                        Else
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> Error Refreshing '" & GetSetting("DPlayer", "Settings", "Dir", "D:\Music\") & "'...")
                            Console.WriteLine(Nothing)
                        End If

                    Case "about"
                        Console.WriteLine(Nothing)
                        Console.WriteLine("-> About D-Player")
                        Console.WriteLine("Programmer               Jon Doe aka Dev")
                        Console.WriteLine("Company                  Example Studio Inc.")
                        Console.WriteLine("Language                 Visual Basic .NET 2003")
                        Console.WriteLine("E-Mail                   author@studio.example")
                        Console.WriteLine("Website                  http://studio.example/")
                        Console.WriteLine(Nothing)

                    Case "stop"
                        ResetFind()
                        If FMod.MediaFileName <> Nothing Then
                            ' The name is read into objStop and printed before CloseFile runs.
                            Dim objStop As New FileInfo(FMod.MediaFileName)
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> Stopped: " & BuildInfo(objStop.FullName))
                            Console.WriteLine(Nothing)
                            FMod.CloseFile()
                        Else
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> No media playing.")
                            Console.WriteLine(Nothing)
                        End If

                    Case "clear"
                        objClear.Clear()
                        Console.WriteLine("-> Console has been cleared.")
                        Console.WriteLine(Nothing)

                    Case "r"
                        ResetFind()
                        If cMedia.Count = 0 Then
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> No media found.")
                            Console.WriteLine(Nothing)
                        Else
                            ' GetRandom(cMedia.Count) picks a position in cMedia. The file is
                            ' checked on disk first, so one removed since the last load or refresh
                            ' is reported instead of opened.
                            objFile = New FileInfo(cMedia(GetRandom(cMedia.Count)))
                            If objFile.Exists = False Then
                                Console.WriteLine(Nothing)
                                Console.WriteLine("-> Error '" & objFile.FullName & "' doesn't exist")
                                Console.WriteLine(Nothing)
                            Else
                                FMod.OpenFile(objFile.FullName)
                                SetIndex(objFile.FullName)
                                Console.WriteLine(Nothing)
                                Console.WriteLine("-> Random: " & BuildInfo(objFile.FullName))
                                Console.WriteLine(Nothing)
                            End If
                            objFile = Nothing
                        End If

                    Case "list"
                        ' 'list' is the follow-up that the multiple-match message of 'p' points
                        ' to.
                        ListMedia()

                    Case "cancel"
                        ' ResetFind runs in both branches; cMatches only decides which message is
                        ' printed.
                        If cMatches = True Then
                            ResetFind()
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> Selection has been cancelled.")
                            Console.WriteLine(Nothing)
                        Else
                            ResetFind()
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> No selection to cancel.")
                            Console.WriteLine(Nothing)
                        End If

                    Case Else
                        Select Case True
                            ' 'c N' picks entry N of the last 'p' result and only acts while
                            ' cMatches is True; otherwise it prints nothing. Val reads the number
                            ' after 'c ', so 'c 2' gives 2 and 'c x' gives 0, which is rejected as
                            ' below 1.
                            Case sInput Like "c *"
                                If cMatches = True Then
                                    Dim I As Integer = Val(sInput.Substring(2))
                                    If I < 1 Or I > cFind.Count Then
                                        Console.WriteLine(Nothing)
                                        Console.WriteLine("-> Invalid selection #" & sInput.Substring(2) & ".")
                                        Console.WriteLine(Nothing)
                                    Else
                                        FMod.OpenFile(cFind(I))
                                        SetIndex(cFind(I))
                                        Console.WriteLine(Nothing)
                                        Console.WriteLine("-> Playing: " & BuildInfo(cFind(I)))
                                        Console.WriteLine(Nothing)
                                        ' The selection is cleared only after a valid pick, so an
                                        ' invalid number can be retried against the same list.
                                        ResetFind()
                                    End If
                                End If

                            ' FindMedia fills cFind, read from position 1. Several matches only
                            ' set cMatches and wait for 'list' and 'c N'; one match plays at once;
                            ' none prints a message.
                            Case sInput Like "p *"
                                ResetFind()
                                FindMedia(sInput.Substring(2))
                                If cFind.Count > 1 Then
                                    Console.WriteLine(Nothing)
                                    Console.WriteLine("-> Multiple (" & Format(cFind.Count, "#,##0") & ") items found for '" & sInput.Substring(2) & "'. Type 'list' to view them.")
                                    Console.WriteLine(Nothing)
                                    cMatches = True
                                ElseIf cFind.Count = 1 Then
                                    FMod.OpenFile(cFind(1))
                                    SetIndex(cFind(1))
                                    Console.WriteLine(Nothing)
                                    Console.WriteLine("-> Playing: " & BuildInfo(cFind(1)))
                                    Console.WriteLine(Nothing)
                                ElseIf cFind.Count = 0 Then
                                    Console.WriteLine(Nothing)
                                    Console.WriteLine("-> No items found for '" & sInput.Substring(2) & "'.")
                                    Console.WriteLine(Nothing)
                                End If

                            ' Searches the same way as 'p' but plays a random match instead of
                            ' asking. cMatches stays False after ResetFind, so 'c N' cannot follow
                            ' this command.
                            Case sInput Like "r *"
                                ResetFind()
                                FindMedia(sInput.Substring(2))
                                If cFind.Count > 1 Then
                                    ' Here cIndex holds a position within cFind, not cMedia, and
                                    ' is printed as for example 'Random: 4/9' before SetIndex is
                                    ' given the chosen path.
                                    cIndex = GetRandom(cFind.Count)
                                    FMod.OpenFile(cFind(cIndex))
                                    Console.WriteLine(Nothing)
                                    Console.WriteLine("-> Random: " & cIndex & "/" & cFind.Count & " - " & BuildInfo(cFind(cIndex)))
                                    Console.WriteLine(Nothing)
                                    SetIndex(cFind(cIndex))
                                ElseIf cFind.Count = 1 Then
                                    FMod.OpenFile(cFind(1))
                                    Console.WriteLine(Nothing)
                                    Console.WriteLine("-> Random: " & BuildInfo(cFind(1)))
                                    Console.WriteLine(Nothing)
                                    SetIndex(cFind(1))
                                ElseIf cFind.Count = 0 Then
                                    Console.WriteLine(Nothing)
                                    Console.WriteLine("-> No items found for '" & sInput.Substring(2) & "'.")
                                    Console.WriteLine(Nothing)
                                End If

                            Case sInput Like "dir *"
                                ' The folder must exist before it is saved, so a mistyped path
                                ' leaves the stored 'Dir' setting and the loaded cMedia unchanged;
                                ' only the pending search is reset.
                                Dim objDir As New DirectoryInfo(sInput.Substring(4).Trim())
                                ResetFind()
                                If objDir.Exists = False Then
                                    Console.WriteLine(Nothing)
                                    Console.WriteLine("-> Directory '" & sInput.Substring(4).Trim() & "' doesn't exist.")
                                    Console.WriteLine(Nothing)
                                Else
                                    ' The setting is saved before LoadMedia runs, so a load that
                                    ' then fails still keeps the new folder as the stored one.
                                    SaveSetting("DPlayer", "Settings", "Dir", sInput.Substring(4).Trim())
                                    If LoadMedia() Then
                                        Console.WriteLine(Nothing)
                                        Console.WriteLine("-> Loaded '" & GetSetting("DPlayer", "Settings", "Dir", "D:\Music\") & "' (" & cMedia.Count & " files)")
                                        Console.WriteLine(Nothing)
                                    Else
                                        Console.WriteLine(Nothing)
                                        Console.WriteLine("-> Error Loading '" & GetSetting("DPlayer", "Settings", "Dir", "D:\Music\") & "'...")
                                        Console.WriteLine(Nothing)
                                    End If
                                End If

                            Case Else
                                Console.WriteLine(Nothing)
                                Console.WriteLine("-> Command '" & sInput & "' was not recognized; Type coms for a list of commands.")
                                Console.WriteLine(Nothing)
                        End Select

                End Select

            Catch exc As Exception
                Console.WriteLine(Nothing)
                Console.WriteLine(Nothing)
                Console.WriteLine("-> Encountered Error - " & Now)
                Console.WriteLine(Nothing)
                Console.WriteLine(Nothing)
                Console.WriteLine(exc.ToString)
                Console.WriteLine(Nothing)
                Console.WriteLine(Nothing)
                Console.WriteLine("-> If this error is repetative, please report it to bugs@studio.example.")
                Console.WriteLine(Nothing)
                Console.WriteLine(Nothing)
            End Try
        Loop

    End Sub

    ''' <summary>
    ''' Polls the keyboard once per tick, runs the matching actions, then checks whether the current
    ''' track has ended. iStart records at most one of the four media keys, with 0 meaning none: 4
    ''' random, 3 pause, 2 back, 1 stop. The ALT+NumPad checks that follow are guarded by iStart,
    ''' and more than one action can fire in the same tick when several keys are held.
    ''' </summary>
    Public Sub OnTimer(ByVal source As Object, ByVal e As ElapsedEventArgs)

        'Media Keys
        Dim iStart As Integer
        ' Any non-zero GetAsyncKeyState result counts as pressed. The media keys are tested in
        ' this order and the first match wins.
        If GetAsyncKeyState(176) <> 0 Then
            iStart = 4
        ElseIf GetAsyncKeyState(179) <> 0 Then
            iStart = 3
        ElseIf GetAsyncKeyState(177) <> 0 Then
            iStart = 2
        ElseIf GetAsyncKeyState(178) <> 0 Then
            iStart = 1
        Else
            iStart = 0
        End If

        If iStart = 0 Then
            ' ALT (18) with NumPad4 (100) sets shuffle, matching the 'hotkeys' list. It is only
            ' checked when no media key was seen, and like the typed command it also saves the
            ' mode.
            If GetAsyncKeyState(18) <> 0 And GetAsyncKeyState(100) <> 0 Then
                SaveSetting("DPlayer", "Settings", "Mode", MEDIA_SHUFFLE)
                cMode = MEDIA_SHUFFLE
                Console.WriteLine(Nothing)
                Console.WriteLine("-> Play mode is now shuffle.")
                Console.WriteLine(Nothing)
            End If
        End If
        ' Stop runs for its media key, or for ALT+NumPad1 (97) only when no media key was seen.
        ' 'And' evaluates both key states every time.
        If iStart = 1 OrElse (iStart = 0 AndAlso (GetAsyncKeyState(18) <> 0 And GetAsyncKeyState(97) <> 0)) Then
            ResetFind()
            If FMod.MediaFileName <> Nothing Then
                objFile = New FileInfo(FMod.MediaFileName)
                Console.WriteLine(Nothing)
                Console.WriteLine("-> Stopped: " & BuildInfo(objFile.FullName))
                Console.WriteLine(Nothing)
                FMod.CloseFile()
            Else
                Console.WriteLine(Nothing)
                Console.WriteLine("-> No media playing.")
                Console.WriteLine(Nothing)
            End If
        End If
        ' Next has no media key of its own. ALT+NumPad2 (98) works when iStart is 0 or 1, so it
        ' can follow a stop in the same tick, and it wraps exactly like the typed 'next'.
        If iStart <= 1 AndAlso (GetAsyncKeyState(18) <> 0 And GetAsyncKeyState(98) <> 0) Then
            ResetFind()
            If cIndex = cMedia.Count Then
                cIndex = 1
                FMod.OpenFile(cMedia(cIndex))
                SetIndex(cMedia(cIndex))
                Console.WriteLine(Nothing)
                Console.WriteLine("-> Next: " & BuildInfo(cMedia(cIndex)))
                Console.WriteLine(Nothing)
            ElseIf cIndex = 0 Then
                cIndex = 1
                FMod.OpenFile(cMedia(cIndex))
                SetIndex(cMedia(cIndex))
                Console.WriteLine(Nothing)
                Console.WriteLine("-> Next: " & BuildInfo(cMedia(cIndex)))
                Console.WriteLine(Nothing)
            Else
                cIndex += 1
                FMod.OpenFile(cMedia(cIndex))
                SetIndex(cMedia(cIndex))
                Console.WriteLine(Nothing)
                Console.WriteLine("-> Next: " & BuildInfo(cMedia(cIndex)))
                Console.WriteLine(Nothing)
            End If
        End If
        ' Back runs for its media key, or for ALT+NumPad8 (104) when iStart is at most 1.
        If iStart = 2 OrElse (iStart <= 1 AndAlso (GetAsyncKeyState(18) <> 0 And GetAsyncKeyState(104) <> 0)) Then
            ResetFind()
            If cIndex = 1 Then
                cIndex = cMedia.Count
                FMod.OpenFile(cMedia(cIndex))
                SetIndex(cMedia(cIndex))
                Console.WriteLine(Nothing)
                Console.WriteLine("-> Back: " & BuildInfo(cMedia(cIndex)))
                Console.WriteLine(Nothing)
            ElseIf cIndex = 0 Then
                cIndex = cMedia.Count
                FMod.OpenFile(cMedia(cIndex))
                SetIndex(cMedia(cIndex))
                Console.WriteLine(Nothing)
                Console.WriteLine("-> Back: " & BuildInfo(cMedia(cIndex)))
                Console.WriteLine(Nothing)
            Else
                cIndex -= 1
                FMod.OpenFile(cMedia(cIndex))
                SetIndex(cMedia(cIndex))
                Console.WriteLine(Nothing)
                Console.WriteLine("-> Back: " & BuildInfo(cMedia(cIndex)))
                Console.WriteLine(Nothing)
            End If
        End If
        ' Pause runs for its media key, or for ALT+NumPad5 (101) when iStart is at most 2. With
        ' nothing loaded, iStart becomes 4 so the random step below plays a track instead;
        ' pressing pause while idle starts a random song.
        If iStart = 3 OrElse (iStart <= 2 AndAlso (GetAsyncKeyState(18) <> 0 And GetAsyncKeyState(101) <> 0)) Then
            If FMod.MediaFileName <> Nothing Then
                If FMod.PauseState = False Then
                    FMod.PauseFile()
                    Console.WriteLine(Nothing)
                    Console.WriteLine("-> Paused: " & BuildInfo(FMod.MediaFileName))
                    Console.WriteLine(Nothing)
                Else
                    FMod.PauseFile()
                    Console.WriteLine(Nothing)
                    Console.WriteLine("-> Unpaused: " & BuildInfo(FMod.MediaFileName))
                    Console.WriteLine(Nothing)
                End If
            Else
                iStart = 4
            End If
        End If
        ' Random runs when iStart is 4, whether from its media key or the pause fallback above,
        ' and for ALT+NumPad3 (99) whatever iStart holds.
        If iStart = 4 OrElse (GetAsyncKeyState(18) <> 0 And GetAsyncKeyState(99) <> 0) Then
            ResetFind()
            If cMedia.Count = 0 Then
                Console.WriteLine(Nothing)
                Console.WriteLine("-> No media found.")
                Console.WriteLine(Nothing)
            Else
                ' Uses the module-level objFile, which the stop step above also assigns, and sets
                ' it back to Nothing afterwards.
                objFile = New FileInfo(cMedia(GetRandom(cMedia.Count)))
                If objFile.Exists = False Then
                    Console.WriteLine(Nothing)
                    Console.WriteLine("-> Error '" & objFile.FullName & "' doesn't exist")
                    Console.WriteLine(Nothing)
                Else
                    FMod.OpenFile(objFile.FullName)
                    SetIndex(objFile.FullName)
                    Console.WriteLine(Nothing)
                    Console.WriteLine("-> Random: " & BuildInfo(objFile.FullName))
                    Console.WriteLine(Nothing)
                End If
                objFile = Nothing
            End If
        End If
        ' The remaining mode hotkeys are checked on every tick whatever iStart holds: NumPad6
        ' (102) continuous, NumPad9 (105) repeat and NumPad7 (103) none.
        If GetAsyncKeyState(18) <> 0 And GetAsyncKeyState(102) <> 0 Then
            SaveSetting("DPlayer", "Settings", "Mode", MEDIA_CONT)
            cMode = MEDIA_CONT
            Console.WriteLine(Nothing)
            Console.WriteLine("-> Play mode is now continuous.")
            Console.WriteLine(Nothing)
        End If
        If GetAsyncKeyState(18) <> 0 And GetAsyncKeyState(105) <> 0 Then
            SaveSetting("DPlayer", "Settings", "Mode", MEDIA_REPEAT)
            cMode = MEDIA_REPEAT
            Console.WriteLine(Nothing)
            Console.WriteLine("-> Play mode is now repeat.")
            Console.WriteLine(Nothing)
        End If
        If GetAsyncKeyState(18) <> 0 And GetAsyncKeyState(103) <> 0 Then
            SaveSetting("DPlayer", "Settings", "Mode", MEDIA_NONE)
            cMode = MEDIA_NONE
            Console.WriteLine(Nothing)
            Console.WriteLine("-> Play mode is now none.")
            Console.WriteLine(Nothing)
        End If
        ' A track counts as ended when its length is non-zero, its position equals that length,
        ' and a file name is set. The action then follows cMode; a value outside these four cases
        ' leaves the track as it is.
        If FMod.Media_Length() <> 0 And FMod.Media_Position() = FMod.Media_Length() AndAlso FMod.MediaFileName <> Nothing Then
            Select Case cMode
                Case MEDIA_NONE
                    ' With no mode, the finished track is closed and nothing else is opened.
                    FMod.CloseFile()
                Case MEDIA_SHUFFLE
                    ResetFind()
                    objFile = New FileInfo(cMedia(GetRandom(cMedia.Count)))
                    ' If the picked file is missing on disk the tick ends without playing; this is
                    ' the last step, so nothing else is skipped.
                    If objFile.Exists = False Then Exit Sub
                    FMod.OpenFile(objFile.FullName)
                    SetIndex(objFile.FullName)
                    Console.WriteLine(Nothing)
                    Console.WriteLine("-> Shuffle: " & BuildInfo(objFile.FullName))
                    Console.WriteLine(Nothing)
                Case MEDIA_REPEAT
                    ' The current path is kept in a local and reopened from the start. SetIndex is
                    ' not called here, so cIndex keeps its value.
                    Dim sFile As String
                    sFile = FMod.MediaFileName
                    ResetFind()
                    FMod.OpenFile(sFile)
                    Console.WriteLine(Nothing)
                    Console.WriteLine("-> Repeat: " & BuildInfo(sFile))
                    Console.WriteLine(Nothing)
                Case MEDIA_CONT
                    ResetFind()
                    ' Continuous advances like 'next': the last entry wraps to 1 and cIndex 0
                    ' starts at 1. With 3 files, the tracks after track 2 play in the order 3,
                    ' then 1.
                    If cIndex = cMedia.Count Then
                        cIndex = 1
                        FMod.OpenFile(cMedia(cIndex))
                        SetIndex(cMedia(cIndex))
                        Console.WriteLine(Nothing)
                        Console.WriteLine("-> Continuous: " & BuildInfo(cMedia(cIndex)))
                        Console.WriteLine(Nothing)
                    Else
                        If cIndex = 0 Then
                            cIndex = 1
                            FMod.OpenFile(cMedia(cIndex))
                            SetIndex(cMedia(cIndex))
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> Continuous: " & BuildInfo(cMedia(cIndex)))
                            Console.WriteLine(Nothing)
                        Else
                            cIndex += 1
                            FMod.OpenFile(cMedia(cIndex))
                            SetIndex(cMedia(cIndex))
                            Console.WriteLine(Nothing)
                            Console.WriteLine("-> Continuous: " & BuildInfo(cMedia(cIndex)))
                            Console.WriteLine(Nothing)
                        End If
                    End If
            End Select
        End If

    End Sub

End Module
