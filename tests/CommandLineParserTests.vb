''' <summary>
''' Checks how CommandLineParser over Settings fills a Settings and what ReadArguments returns, and
''' checks the usage table and help text built from the same parameters. Each test makes a fresh
''' parser.
''' </summary>
Public Class CommandLineParserTests

    <Fact>
    Public Sub ReadArgumentsFillsSwitchesAndPositionalsInOrder()
        Dim settings As New Settings With {.Database = "kept"}
        Dim parser As New CommandLineParser(Of Settings)()

        ' Switch names match in any case, and positionals fill Scriptfile and then Logfile. The
        ' empty /db: keeps the preset "kept", and the surplus "extra" still lets the call return
        ' True.
        Assert.True(parser.ReadArguments(settings, {"/SRV:db1", "script.sql", "/b", "run.log", "/db:", "/uid:sa", "extra"}))

        Assert.Equal("script.sql", settings.Scriptfile)
        Assert.Equal("run.log", settings.Logfile)
        Assert.Equal("db1", settings.Server)
        Assert.Equal("kept", settings.Database)
        Assert.Equal("sa", settings.User)
        Assert.True(settings.BreakAtFirstError)
        Assert.False(settings.CsvHeader)
    End Sub

    <Fact>
    Public Sub NoArgumentsOrAHelpRequestAnywhereReturnFalse()
        Dim parser As New CommandLineParser(Of Settings)()

        Assert.False(parser.ReadArguments(New Settings(), New String() {}))
        ' A help word anywhere, in any case and even after other arguments, makes the call return
        ' False, which Main takes as the cue for the help screen.
        Assert.False(parser.ReadArguments(New Settings(), {"script.sql", "HELP", "/srv:db1"}))
        Assert.False(parser.ReadArguments(New Settings(), {"/?", "script.sql"}))
    End Sub

    <Fact>
    Public Sub GetCommandLineParameterListsPositionalsFirstThenSwitches()
        Dim parameters As String(,) = New CommandLineParser(Of Settings)().GetCommandLineParameter()

        ' The two positional rows come first, then nine switches. Program.ShowHelp sizes its frame
        ' from this count.
        Assert.Equal(11, parameters.GetLength(0))
        Assert.Equal("[SqlInput]", parameters(0, 0))
        Assert.Equal("[Logfile]", parameters(1, 0))
        Assert.Equal("/srv:<Server>", parameters(2, 0))
        Assert.Equal("Name of SQLServer", parameters(2, 1))
        Assert.Equal("/b", parameters(6, 0))
        Assert.Equal("/enc:<encoding>", parameters(10, 0))
    End Sub

    <Fact>
    Public Sub GetHelpTextIndentsDescriptionsAndEndsWithHelpSwitches()
        Dim help As String = New CommandLineParser(Of Settings)().GetHelpText()

        Assert.StartsWith("  [SqlInput]" & vbCrLf & "  Path to Sql script", help)
        Assert.Contains("  /srv:<Server>" & vbCrLf & "    Name of SQLServer", help)
        Assert.Contains("  /csvh" & vbCrLf & "    If specified", help)
        Assert.EndsWith("  /help" & Environment.NewLine & "    Show program help." & Environment.NewLine, help)
    End Sub

End Class
