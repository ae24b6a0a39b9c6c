''' <summary>
''' Keeps a media library in shared module state and provides search, listing and formatting helpers
''' for a console player. LoadMedia reads a folder and a filter list from the VB registry-backed
''' settings and fills cMedia with full file paths. FindMedia copies matching paths into cFind,
''' ListMedia prints them, and SetIndex points cIndex at the first match. All of these share cMedia,
''' so LoadMedia has to run before any search.
''' </summary>
Module modMain

    Public cMode As Integer
    Public cMedia As New Collection
    Public Sub ListMedia()
        If cFind.Count = 0 Or cFind.Count = 1 Then
            Console.WriteLine()
            Console.WriteLine("-> No selection to list.")
            Console.WriteLine()
            ' cMatches is cleared here and set below, so it shows whether this call printed a
            ' list.
            cMatches = False
            Exit Sub
        Else
            cMatches = True
        End If
        Console.WriteLine()
        Console.WriteLine("-> Listing matches...")
        Console.WriteLine()
        Dim i As Integer = 1
        ' The printed numbers start at 1, matching the 1-based positions in cFind that the "c #"
        ' prompt refers to.
        For i = 1 To cFind.Count
            Console.WriteLine("#" + CStr(i) + " - " + GetName(cFind(i)))
        Next
        Console.WriteLine()
        Console.WriteLine("-> Type c # to select song # or type cancel to cancel the selection.")
        Console.WriteLine()
    End Sub
    ''' <summary>
    ''' This is a Win32 call, and the high bit of its result is set while the given virtual key is
    ''' down.
    ''' </summary>
    Public Declare Function GetAsyncKeyState Lib "user32.dll" (ByVal vKey As Integer) As Short

    Public Const MEDIA_NONE As Integer = 0
    Public Const MEDIA_SHUFFLE As Integer = 1
    Public Const MEDIA_REPEAT As Integer = 2
    Public Const MEDIA_CONT As Integer = 3
    Public Const MEDIA_SHUFFLE_STRING As Integer = 4
    Public cFile As System.IO.FileInfo
    ''' <summary>
    ''' This is a 1-based position in cMedia, and it stays 0 until SetIndex finds a match.
    ''' </summary>
    Public cIndex As Integer = 0
    ''' <summary>
    ''' Holds full paths copied from cMedia; FindMedia rebuilds it and ResetFind empties it.
    ''' </summary>
    Public cFind As New Collection
    Public cMatches As Boolean = False
    Public Sub ResetFind()
        cMatches = False
        cFind = New Collection
    End Sub
    Public Sub SetIndex(ByVal sSearch As String)
        Dim i As Integer
        For i = 1 To cMedia.Count
            ' The test is a case-insensitive substring check on the whole path, so folder names
            ' match too. The first hit wins, and cIndex keeps its old value when nothing matches.
            If InStr(LCase(cMedia.Item(i)), LCase(sSearch)) <> 0 Then
                cIndex = i
                Exit For
            End If
        Next
    End Sub
    Public Function GetPercent(ByVal Complete As Integer, ByVal total As Integer, ByVal MaxPercent As Integer) As Double
        On Error GoTo ErrorHandler
        ' For example, 1 of 3 with MaxPercent 100 gives 33.33 after rounding through the formatted
        ' string; any error jumps to the handler, which returns 0.
        Return CDbl(Format(CDbl(CSng(Complete) / CSng(total)) * MaxPercent, "0.00"))
ErrorHandler:
        Return 0
    End Function
    Public Function BuildInfo(ByVal sPath As String) As String
        Dim f As New IO.FileInfo(sPath)
        If Not f.Exists Then
            Return "-> Error '" + sPath + "' doesn't exist."
        End If
        ' The duration comes from FMod.Media_Length, not from the file at sPath.
        Return Replace(f.Name, f.Extension, "").Trim + " (" + SecToMin(FMod.Media_Length) + ")"
    End Function
    Public Function GetFilter() As System.Array
        ' Without a saved filter the default list is used, and each semicolon-separated pattern
        ' becomes one array element.
        Dim sPresetFilter As String = GetSetting("DPlayer", "Settings", "Filter", "*.mp3;*.wma;*.wav;*.ogg;*.mid")
        Return Split(sPresetFilter, ";")
    End Function
    Public Function SecToMin(ByVal vSeconds As Integer) As String
        ' For example, 125 gives t = 5 and (125 - 5) / 60 = 2, so "2:05"; 180 takes the branch
        ' below and gives "3:00".
        If vSeconds < 60 Then Return "0:" + Format(vSeconds, "00")
        If vSeconds Mod 60 = 0 Then
            vSeconds = vSeconds / 60
            Return CStr(vSeconds) + ":00"
        Else
            Dim t As Integer = vSeconds Mod 60
            vSeconds -= t
            vSeconds = vSeconds / 60
            Return Format(vSeconds, "0") + ":" + Format(t, "00")
        End If
    End Function
    Public Function File_GetSize(ByVal Size As Integer) As String
        ' The ranges step by powers of 1024, so 1536 gives "1.50 KB".
        Select Case Size
            Case 0 To 1023
                Return CStr(Size) + " bytes"
            Case 1024 To 1048575
                Return Format(Size / 1024, "###0.00") + " KB"
            Case 1048576 To 1073741823 ' 1 gig
                Return Format(Size / 1048576, "###0.00") + " MB"
            Case Is > 1073741823
                Return Format(Size / 1073741824, "###0.00") + " GB"
        End Select
    End Function
    Public Function GetName(ByVal sFile As String) As String
        Dim f As New IO.FileInfo(sFile)
        If f.Exists Then
            Return f.Name.Replace(f.Extension, "")
        End If
        Return Nothing
    End Function
    Public Function NewUser(ByVal bWrite As Boolean) As Boolean
        ' A missing setting reads as "True", so the first call reports a new user. Passing bWrite
        ' stores "False", and later calls return the function's default False.
        Dim s As String = GetSetting("DPlayer", "Settings", "FirstRun", CStr(True))
        If s = CStr(True) Then
            NewUser = True
            If bWrite = True Then SaveSetting("DPlayer", "Settings", "FirstRun", CStr(False))
        End If
    End Function
    Public Function GetRandom(ByVal lMax As Integer) As Integer
        Randomize()
        ' Int drops the fraction, so each of 1 to lMax is as likely as the others.
        GetRandom = Int(Rnd() * lMax) + 1
    End Function
    Public Sub FindMedia(ByVal sSearch As String)
        cFind = New Collection
        Dim i As Integer
        For i = 1 To cMedia.Count
            If InStr(LCase(cMedia(i)), LCase(sSearch)) <> 0 Then
                cFind.Add(cMedia(i))
            End If
        Next
    End Sub
    Public Function LoadMedia() As Boolean
        Dim sMedia As String = Nothing
        sMedia = GetSetting("DPlayer", "Settings", "Dir")
        ' With no saved folder this returns False and leaves cMedia untouched.
        If sMedia = Nothing Then Return False
        Try
            Dim d As IO.DirectoryInfo = New IO.DirectoryInfo(sMedia)

            If Not d.Exists Then Return False

            Dim aFilter As System.Array
            aFilter = GetFilter()

            ' The library is replaced only after the folder check, so a failed check keeps the
            ' earlier one.
            cMedia = New Collection

            Dim i As Integer

            ' Each pattern runs its own full walk, so paths are grouped in filter order, and a
            ' file that matches two patterns is added twice.
            For i = 0 To UBound(aFilter)

                LoadDirectory(sMedia, aFilter(i), cMedia)

            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub LoadDirectory(ByVal path As String, ByVal searchPattern As String, _
       ByVal C As Collection)
        Dim i As Integer
        ' Errors are swallowed, so an unreadable directory adds nothing. Each recursive call has
        ' its own Try, so a failure below does not stop the parent.
        Try
            Dim sParts() As String
            Dim directories() As String = System.IO.Directory.GetDirectories(path)
            Dim files() As String = System.IO.Directory.GetFiles(path, searchPattern)
            Array.Sort(directories)
            Array.Sort(files)
            ' Sorted subdirectories are walked depth-first before this folder's own sorted files
            ' are added.
            For i = 0 To UBound(directories)
                sParts = Split(directories(i), IO.Path.DirectorySeparatorChar)
                LoadDirectory(path + IO.Path.DirectorySeparatorChar + sParts(UBound(sParts)), searchPattern, C)
            Next i
            For i = 0 To UBound(files)
                Dim f As New System.IO.FileInfo(files(i))
                C.Add(f.FullName)
            Next i
        Catch
        End Try
    End Sub

End Module
