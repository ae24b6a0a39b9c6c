''' <summary>
''' The player's link to FMOD 3 (fmod.dll). One stream plays at a time; MediaFileName names it
''' and is Nothing while no file is loaded.
''' </summary>
Module FMod

    ''' <summary>
    ''' Passed as the channel to FSOUND_Stream_Play so the engine picks a channel itself; ResetFMod
    ''' also stores it in mChannel when no stream is open.
    ''' </summary>
    Public Const FSOUND_FREE As Integer = -1
    ''' <summary>
    ''' The mode flags passed to FSOUND_Stream_Open in OpenFile.
    ''' </summary>
    Public Const FSOUND_NORMAL As Integer = 0

    ' FMOD's signed char results are declared As Byte, and its const char* result As IntPtr.
    Public Declare Function FSOUND_Init Lib "fmod.dll" (ByVal mixrate As Integer, ByVal maxsoftwarechannels As Integer, ByVal flags As Integer) As Byte
    Public Declare Sub FSOUND_Close Lib "fmod.dll" ()
    Public Declare Function FSOUND_GetError Lib "fmod.dll" () As Integer
    ''' <summary>
    ''' Returns the stream handle, or IntPtr.Zero when the file cannot be opened; OpenFile checks
    ''' for that zero.
    ''' </summary>
    Public Declare Function FSOUND_Stream_Open Lib "fmod.dll" (ByVal name As String, ByVal mode As Integer, ByVal offset As Integer, ByVal length As Integer) As IntPtr
    ''' <summary>
    ''' The channel number returned here is kept in mChannel, because pausing works on the channel
    ''' and not on the stream.
    ''' </summary>
    Public Declare Function FSOUND_Stream_Play Lib "fmod.dll" (ByVal channel As Integer, ByVal stream As IntPtr) As Integer
    Public Declare Function FSOUND_Stream_Stop Lib "fmod.dll" (ByVal stream As IntPtr) As Byte
    Public Declare Function FSOUND_Stream_Close Lib "fmod.dll" (ByVal stream As IntPtr) As Byte
    Public Declare Function FSOUND_Stream_GetLengthMs Lib "fmod.dll" (ByVal stream As IntPtr) As Integer
    Public Declare Function FSOUND_Stream_GetTime Lib "fmod.dll" (ByVal stream As IntPtr) As Integer
    Public Declare Function FSOUND_SetPaused Lib "fmod.dll" (ByVal channel As Integer, ByVal paused As Byte) As Byte
    Public Declare Function FSOUND_GetDriver Lib "fmod.dll" () As Integer
    Public Declare Function FSOUND_GetDriverName Lib "fmod.dll" (ByVal id As Integer) As IntPtr
    Public Declare Function FSOUND_GetCPUUsage Lib "fmod.dll" () As Single
    ''' <summary>
    ''' Both counters are ByRef, so the engine writes them into the caller's variables.
    ''' </summary>
    Public Declare Sub FSOUND_GetMemoryStats Lib "fmod.dll" (ByRef currentalloced As Integer, ByRef maxalloced As Integer)

    ''' <summary>
    ''' Set only by OpenFile, after a successful open; CloseFile and ResetFMod put it back to
    ''' Nothing.
    ''' </summary>
    Public MediaFileName As String
    ''' <summary>
    ''' Toggled by PauseFile and cleared by ResetFMod, so each newly opened file starts unpaused.
    ''' </summary>
    Public PauseState As Boolean
    ''' <summary>
    ''' IntPtr.Zero means that no stream is open. CloseFile, Media_Length and Media_Position check
    ''' for it before calling the engine.
    ''' </summary>
    Private mStream As IntPtr
    Private mChannel As Integer

    ''' <summary>
    ''' Turns a FSOUND_GetError code into readable text. Codes 0 to 19 have their own text, and any
    ''' other code gives "Unknown error.". OpenFile puts this text in the exception it throws.
    ''' </summary>
    Public Function FSOUND_GetErrorString(ByVal code As Integer) As String
        Select Case code
            Case 0 : Return "No errors."
            Case 1 : Return "Cannot call this command after FSOUND_Init; call FSOUND_Close first."
            Case 2 : Return "This command failed because FSOUND_Init was not called."
            Case 3 : Return "Error initializing output device."
            Case 4 : Return "The output device is already in use and cannot be reused."
            Case 5 : Return "Playing the sound failed."
            Case 6 : Return "Soundcard does not support the features needed for this sound system."
            Case 7 : Return "Error setting cooperative level for the hardware."
            Case 8 : Return "Error creating the hardware sound buffer."
            Case 9 : Return "File not found."
            Case 10 : Return "Unknown file format."
            Case 11 : Return "Error loading file."
            Case 12 : Return "Not enough memory."
            Case 13 : Return "The version number of this file format is not supported."
            Case 14 : Return "An invalid parameter was passed to this function."
            Case 15 : Return "EAX extensions are not supported by this soundcard."
            Case 16 : Return "Failed to allocate a new channel."
            Case 17 : Return "Recording is not supported on this machine."
            Case 18 : Return "Required Media Player codec is not installed."
            Case 19 : Return "An error occurred opening the CD device."
            Case Else : Return "Unknown error."
        End Select
    End Function

    ''' <summary>
    ''' Only forgets the stream; it does not stop or close it. CloseFile stops and closes the stream
    ''' first, then calls this.
    ''' </summary>
    Public Sub ResetFMod()
        mStream = IntPtr.Zero
        mChannel = FSOUND_FREE
        MediaFileName = Nothing
        PauseState = False
    End Sub

    ''' <summary>
    ''' Closes the current stream, then opens and plays sPath. A file FMOD cannot open throws
    ''' with FMOD's error text, and nothing is loaded.
    ''' </summary>
    Public Sub OpenFile(ByVal sPath As String)
        ' Closing first means an open that fails below still leaves the player with nothing
        ' loaded, rather than holding on to the old stream.
        CloseFile()
        Dim s As IntPtr = FSOUND_Stream_Open(sPath, FSOUND_NORMAL, 0, 0)
        ' The error code is read straight after the failed open. A text file named b.wav gives
        ' code 10, so the message is "'…/b.wav': Unknown file format.".
        If s = IntPtr.Zero Then Throw New IO.IOException("'" & sPath & "': " & FSOUND_GetErrorString(FSOUND_GetError()))
        mStream = s
        ' The handle is stored before play, so CloseFile can release it whatever channel comes
        ' back.
        mChannel = FSOUND_Stream_Play(FSOUND_FREE, s)
        MediaFileName = sPath
    End Sub

    Public Sub CloseFile()
        ' Calling this with nothing open only resets the state.
        If mStream <> IntPtr.Zero Then
            FSOUND_Stream_Stop(mStream)
            FSOUND_Stream_Close(mStream)
        End If
        ResetFMod()
    End Sub

    Public Sub PauseFile()
        PauseState = Not PauseState
        ' The flag is flipped first and then sent as 1 or 0. A second call therefore resumes the
        ' channel.
        FSOUND_SetPaused(mChannel, IIf(PauseState, 1, 0))
    End Sub

    ''' <summary>Length of the current stream in whole seconds, 0 with none loaded.</summary>
    Public Function Media_Length() As Integer
        If mStream = IntPtr.Zero Then Return 0
        ' Integer division drops the part-second: a length of 2999 ms gives 2, and 3000 ms gives
        ' 3.
        Return FSOUND_Stream_GetLengthMs(mStream) \ 1000
    End Function

    ''' <summary>Played time of the current stream in whole seconds, 0 with none loaded.</summary>
    Public Function Media_Position() As Integer
        If mStream = IntPtr.Zero Then Return 0
        ' Truncated the same way: 1300 ms played gives 1, which the pos test shows as 0:01 of
        ' 0:03.
        Return FSOUND_Stream_GetTime(mStream) \ 1000
    End Function

    Public Function Media_GetDriver() As String
        ' The driver name comes back as a pointer to an ANSI C string, which is copied into a .NET
        ' string here.
        Return Runtime.InteropServices.Marshal.PtrToStringAnsi(FSOUND_GetDriverName(FSOUND_GetDriver()))
    End Function

    Public Function Media_CPUUsage() As String
        ' Always two decimals: a usage of 0 gives "0.00".
        Return Format(FSOUND_GetCPUUsage(), "0.00")
    End Function

    Public Function Media_MemoryUsage() As String
        Dim iCurrent, iMax As Integer
        FSOUND_GetMemoryStats(iCurrent, iMax)
        ' Only the amount allocated now is passed to File_GetSize; the peak is read but not shown.
        Return File_GetSize(iCurrent)
    End Function

End Module
