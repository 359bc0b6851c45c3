<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ProgramTests

    <Fact>
    Public Sub HelpShowsTheHeaderAndEveryParameter()
        Dim exitCode As Integer = -1
        ' With no arguments ReadArguments returns False, so Main shows the header and the help
        ' frame and returns 0 without calling Run.
        Dim output As String = Capture(Sub() exitCode = Program.Main(New String() {}))

        Assert.Equal(0, exitCode)
        Assert.Contains("ScriptRunner", output)
        Assert.Contains("Runs a SQL script", output)
        Assert.Contains("Copyright", output)
        ' Each usage form from GetCommandLineParameter must appear in the help frame's left
        ' column.
        For Each usage As String In {"[SqlInput]", "[Logfile]", "/srv:<Server>", "/db:<Database>", "/uid:<User>",
                                     "/pw:<Password>", "/b ", "/csv:<filename>", "/csvh", "/scalar", "/enc:<encoding>"}
            Assert.Contains(usage, output)
        Next
        ' The line break in /uid's description starts a row of its own.
        Assert.Matches("│ Database user +│\r?\n│ +│ If not specified, integrated security will be used\.", output)
    End Sub

End Class
