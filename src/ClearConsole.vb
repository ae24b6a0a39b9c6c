''' <summary>
''' Clears the console window for the "clear" command.
''' </summary>
Public Class ClearConsole

    Public Sub Clear()
        System.Console.Clear()
    End Sub

End Class
