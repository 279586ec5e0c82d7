''' <summary>
''' Exercises clsLog end to end with the log path taken from the first argument, which must be
''' present. It writes an error, a warning, a message and a caught exception, then sends an event
''' log entry and prints the file name and the result.
''' </summary>
Module Program
    ' Usage: Example <log file path>
    Sub Main(ByVal args As String())
        Dim log As New clsLog()
        log.Init("ExampleApp", args(0))

        log.Log("An error", "Startup", clsLog._logLevelType.ErrorType)
        log.Log("A warning")
        log.Log("A message", , clsLog._logLevelType.MessageType)
        Try
            Throw New InvalidOperationException("Example failure")
        Catch ex As Exception
            log.LogException(ex, "Main")
        End Try
        Dim written As Boolean = log.WriteToEventLog("ExampleApp started")

        Console.WriteLine("Log file: " & log.FileName)
        Console.WriteLine("WriteToEventLog returned: " & written)
    End Sub
End Module
