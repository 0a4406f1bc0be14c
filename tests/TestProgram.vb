' The tests' entry point, in place of the one xunit.v3 generates: under Mono that one returns
' while the runner's thread-pool watchdog is still starting a timer, and the runtime's shutdown
' then aborts at random (exit code 134). Environment.Exit ends with the runner's result at once.
Module TestProgram

    Sub Main(args As String())
        Environment.Exit(Xunit.Runner.InProc.SystemConsole.ConsoleRunner.Run(args).GetAwaiter().GetResult())
    End Sub

End Module
