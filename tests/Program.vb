''' <summary>
''' Runs the tests. After the runner returns, its watchdog is left a moment to start, since Mono
''' aborts when the process ends while that watchdog is still being set up.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        Dim result As Integer = Xunit.Runner.InProc.SystemConsole.ConsoleRunner.Run(args).GetAwaiter().GetResult()
        Threading.Thread.Sleep(500)
        Return result
    End Function
End Module
