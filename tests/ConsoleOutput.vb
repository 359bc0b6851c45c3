''' <summary>
''' Runs a piece of the program with the console's output and error streams caught.
''' </summary>
Friend Module ConsoleOutput

    Friend Function Capture(action As Action) As String
        Dim out As IO.TextWriter = Console.Out
        Dim err As IO.TextWriter = Console.Error
        Dim caught As New IO.StringWriter()
        Console.SetOut(caught)
        Console.SetError(caught)
        Try
            action()
        Finally
            Console.SetOut(out)
            Console.SetError(err)
        End Try
        Return caught.ToString()
    End Function

End Module
