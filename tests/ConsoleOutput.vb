''' <summary>
''' Runs a piece of the program with the console's output and error streams caught, the error
''' stream together with the output unless a writer of its own is given.
''' </summary>
Friend Module ConsoleOutput

    Friend Function Capture(action As Action, Optional errors As IO.TextWriter = Nothing) As String
        Dim out As IO.TextWriter = Console.Out
        Dim err As IO.TextWriter = Console.Error
        Dim caught As New IO.StringWriter()
        Console.SetOut(caught)
        Console.SetError(If(errors, caught))
        Try
            action()
        Finally
            Console.SetOut(out)
            Console.SetError(err)
        End Try
        Return caught.ToString()
    End Function

End Module
