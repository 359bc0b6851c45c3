''' <summary>
''' The start: reads the arguments into a Settings, shows the header and then the help screen or
''' the run.
''' </summary>
Public Module Program

    Public Function Main(args As String()) As Integer
        Dim settings As New Settings()
        Dim parser As New CommandLineParser(Of Settings)()
        Dim hasArguments As Boolean = parser.ReadArguments(settings, args)
        ' Mono reports a console width of 0 when the output is redirected; the frames take 80 there.
        Dim width As Integer = If(Console.BufferWidth > 0, Console.BufferWidth, 80)

        Dim header As New ConsoleHeader(width)
        header.Show()
        If Not hasArguments Then
            ShowHelp(parser.GetCommandLineParameter(), width)
            Return 0
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Lists the usage forms in the left column and their descriptions, wrapped, in the right one.
    ''' </summary>
    Private Sub ShowHelp(parameters As String(,), width As Integer)
        Dim column As Integer = 0
        For row As Integer = 0 To parameters.GetUpperBound(0)
            column = Math.Max(column, parameters(row, 0).Length + 3)
        Next

        Dim frame As New ConsoleFrame(width, parameters.GetLength(0) + 2)
        frame.BorderStyle = ConsoleFrameBorderStyle.Single
        frame.AddLineVertical(column, False)
        Dim y As Integer = 1
        For row As Integer = 0 To parameters.GetUpperBound(0)
            Dim lines As String() = Text.Wrap(parameters(row, 1), width - column - 4)
            frame.InsertLines(y, lines.Length - 1)
            frame.AddText(2, y, parameters(row, 0))
            For Each line As String In lines
                frame.AddText(column + 2, y, line)
                y += 1
            Next
        Next
        frame.Show()
    End Sub

End Module
