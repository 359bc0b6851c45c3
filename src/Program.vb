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
        If Not settings.Scalar Then header.Show()
        If Not hasArguments Then
            ShowHelp(parser.GetCommandLineParameter(), width)
            Return 0
        End If
        Return Run(settings)
    End Function

    ''' <summary>
    ''' Runs the script file, or the statement when no such file exists, and reports the run on the
    ''' console (stderr with /scalar, whose value alone goes to stdout) and in the log file. Result
    ''' sets go to CSV files with /csv. Returns 0 when every batch ran without error.
    ''' </summary>
    Private Function Run(settings As Settings) As Integer
        Dim out As IO.TextWriter = If(settings.Scalar, Console.Error, Console.Out)
        Dim encoding As System.Text.Encoding
        Try
            encoding = System.Text.Encoding.GetEncoding(If(settings.EncodingName, "utf-8"))
        Catch ex As ArgumentException
            out.WriteLine("Unknown encoding: {0}", settings.EncodingName)
            Return 1
        End Try

        Dim log As IO.TextWriter = IO.TextWriter.Null
        If Not String.IsNullOrEmpty(settings.Logfile) Then log = New IO.StreamWriter(settings.Logfile, False, encoding)
        Dim report As Action(Of String) = Sub(text)
                                              out.WriteLine(text)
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
        Dim batch As Integer
        If Not settings.Scalar AndAlso Not Console.IsOutputRedirected Then
            bar.Show()
            Console.WriteLine()
        End If
        AddHandler script.Progress, Sub(sender, e)
                                        batch = e.Current
                                        bar.MaxValue = e.Total
                                        bar.Value = e.Current
                                        bar.Message = String.Format("Batch {0} of {1}", e.Current, e.Total)
                                    End Sub
        AddHandler script.Message, Sub(sender, e) report(e.ToString())

        ' The first result set goes to FILE, each further one to FILE_2, FILE_3, ... beside it.
        Dim resultSets As Integer
        Dim scalar As Object = Nothing
        AddHandler script.ResultSet,
            Sub(sender, reader)
                resultSets += 1
                Dim csv As IO.TextWriter = IO.TextWriter.Null
                If Not String.IsNullOrEmpty(settings.CsvFile) Then
                    Dim file As String = settings.CsvFile
                    If resultSets > 1 Then file = IO.Path.Combine(IO.Path.GetDirectoryName(file),
                        IO.Path.GetFileNameWithoutExtension(file) & "_" & resultSets & IO.Path.GetExtension(file))
                    csv = New IO.StreamWriter(file, False, encoding)
                End If
                Dim fields(reader.FieldCount - 1) As Object
                If settings.CsvHeader Then
                    For i As Integer = 0 To fields.Length - 1
                        fields(i) = reader.GetName(i)
                    Next
                    csv.WriteLine(CsvLine(fields))
                End If
                While reader.Read()
                    reader.GetValues(fields)
                    If batch = 1 AndAlso resultSets = 1 AndAlso scalar Is Nothing Then scalar = fields(0)
                    csv.WriteLine(CsvLine(fields))
                End While
                csv.Close()
            End Sub

        Try
            Dim sql As String = If(IO.File.Exists(settings.Scriptfile), IO.File.ReadAllText(settings.Scriptfile), settings.Scriptfile)
            Dim success As Boolean = script.Run(If(sql, String.Empty))
            If settings.Scalar AndAlso scalar IsNot Nothing AndAlso Not IsDBNull(scalar) Then Console.WriteLine(scalar)
            Return If(success, 0, 1)
        Catch ex As SqlException
            ' Under Mono the message repeats itself on further lines; its first line says it all.
            report(ex.Message.Split(ControlChars.Lf)(0).TrimEnd())
            Return 1
        Finally
            log.Close()
        End Try
    End Function

    ''' <summary>
    ''' Fields separated by commas; one holding a comma, a quote or a line break is quoted, with its
    ''' quotes doubled. NULL is an empty field.
    ''' </summary>
    Private Function CsvLine(fields As Object()) As String
        Dim texts As String() = fields.Select(Function(f) Convert.ToString(f)).ToArray()
        For i As Integer = 0 To texts.Length - 1
            If texts(i).IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
                texts(i) = """" & texts(i).Replace("""", """""") & """"
            End If
        Next
        Return String.Join(",", texts)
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
