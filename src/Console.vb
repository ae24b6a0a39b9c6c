''' <summary>
''' Hands console output and input on to System.Console, so that Console.WriteLine(Nothing)
''' prints an empty line instead of being ambiguous between its overloads.
''' </summary>
Public Class Console

    Public Shared Sub WriteLine(Optional ByVal value As String = Nothing)
        System.Console.WriteLine(value)
    End Sub

    Public Shared Function ReadLine() As String
        Return System.Console.ReadLine()
    End Function

End Class
