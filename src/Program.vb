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
        Return Run(settings)
    End Function

    ''' <summary>
    ''' Runs the script file, or the statement when no such file exists, and reports the run on the
    ''' console and in the log file. Returns 0 when every batch ran without error.
    ''' </summary>
    Private Function Run(settings As Settings) As Integer
        Dim encoding As System.Text.Encoding
        Try
            encoding = System.Text.Encoding.GetEncoding(If(settings.EncodingName, "utf-8"))
        Catch ex As ArgumentException
            Console.WriteLine("Unknown encoding: {0}", settings.EncodingName)
            Return 1
        End Try

        Dim log As IO.TextWriter = IO.TextWriter.Null
        If Not String.IsNullOrEmpty(settings.Logfile) Then log = New IO.StreamWriter(settings.Logfile, False, encoding)
        Dim report As Action(Of String) = Sub(text)
                                              Console.WriteLine(text)
                                              log.WriteLine(text)
                                          End Sub

        Dim connection As New SqlConnectionStringBuilder()
        connection.DataSource = If(settings.Server, String.Empty)
        connection.InitialCatalog = If(settings.Database, String.Empty)
        If String.IsNullOrEmpty(settings.User) Then
            connection.IntegratedSecurity = True
        Else
            connection.UserID = settings.User
            connection.Password = If(settings.Password, String.Empty)
        End If
        Dim script As New SqlScript(connection.ConnectionString)
        script.BreakAtFirstError = settings.BreakAtFirstError

        ' The bar is drawn in place, which only a console can show.
        Dim bar As New ConsoleProgressBar()
        If Not Console.IsOutputRedirected Then
            bar.Show()
            Console.WriteLine()
        End If
        AddHandler script.Progress, Sub(sender, e)
                                        bar.MaxValue = e.Total
                                        bar.Value = e.Current
                                        bar.Message = String.Format("Batch {0} of {1}", e.Current, e.Total)
                                    End Sub
        AddHandler script.Message, Sub(sender, e) report(e.ToString())

        Try
            Dim sql As String = If(IO.File.Exists(settings.Scriptfile), IO.File.ReadAllText(settings.Scriptfile), settings.Scriptfile)
            Return If(script.Run(If(sql, String.Empty)), 0, 1)
        Catch ex As SqlException
            ' Under Mono the message repeats itself on further lines; its first line says it all.
            report(ex.Message.Split(ControlChars.Lf)(0).TrimEnd())
            Return 1
        Finally
            log.Close()
        End Try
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
