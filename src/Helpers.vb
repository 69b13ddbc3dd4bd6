Partial Public Module Helpers

    ''' <summary>
    ''' Writes the message to the console, prefixed with the local time as day/month/year and
    ''' 24-hour time.
    ''' </summary>
    Sub consoleDebug(s As String)
        Console.WriteLine($"{DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")} :: {s}")
    End Sub

End Module
