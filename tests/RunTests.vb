''' <summary>
''' The program's runs through Main, against the stand-in.
''' </summary>
<Collection("StandIn")>
Public Class RunTests
    Private ReadOnly m_server As StandIn
    Private Const Script As String =
        "create table if not exists runs (id integer);" & vbLf & "GO" & vbLf &
        "PRINT 'first batch'" & vbLf & "go  " & vbLf &
        "select 1;" & vbLf & vbLf & "select * from nosuch;" & vbLf & "GO" & vbLf &
        "PRINT 'after the error'"

    Public Sub New(server As StandIn)
        m_server = server
    End Sub

    Private Function Run(ByRef exitCode As Integer, ParamArray args As String()) As String
        Dim code As Integer
        Dim output As String = Capture(Sub() code = Program.Main(m_server.Arguments(args)))
        exitCode = code
        Return output
    End Function

    ''' <summary>
    ''' A relative path: an argument starting with "/" is read as a switch.
    ''' </summary>
    Private Shared Function ScriptFile() As String
        Dim path As String = IO.Path.GetRandomFileName() & ".sql"
        IO.File.WriteAllText(path, Script)
        Return path
    End Function

    <Fact>
    Public Sub ScriptFileRunsEveryBatchAndReportsMessagesAndErrors()
        Dim exitCode As Integer
        Dim output As String = Run(exitCode, ScriptFile())

        ' The exit code is 1 because one batch failed, yet without /b the fourth batch still runs.
        Assert.Equal(1, exitCode)
        Dim first As Integer = output.IndexOf("first batch")
        Dim failure As Integer = output.IndexOf("Message no: 1, Severity 16, State 1, Line 3" & vbCrLf & "no such table: nosuch")
        Assert.InRange(first, 0, failure)
        ' No further message header may follow the failure.
        Assert.Equal(failure, output.LastIndexOf("Message no:"))
        Assert.True(output.IndexOf("after the error") > failure)
    End Sub

    <Fact>
    Public Sub BreakAtFirstErrorRunsNoLaterBatch()
        Dim exitCode As Integer
        Dim output As String = Run(exitCode, ScriptFile(), "/b")

        Assert.Equal(1, exitCode)
        Assert.Contains("no such table: nosuch", output)
        ' /b sets BreakAtFirstError, so SqlScript.Run leaves its loop after batch three.
        Assert.DoesNotContain("after the error", output)
    End Sub

    <Fact>
    Public Sub AnInputThatIsNoFileRunsAsAStatement()
        Dim exitCode As Integer
        Dim output As String = Run(exitCode, "PRINT 'statement ' || 42")

        Assert.Equal(0, exitCode)
        Assert.Contains("statement 42", output)
    End Sub

    <Fact>
    Public Sub LogFileGetsTheRunInTheGivenEncoding()
        Dim log As String = IO.Path.GetRandomFileName() & ".log"
        Dim exitCode As Integer
        ' The second positional names the log. "utf-16" gives little-endian UTF-16, so the
        ' StreamWriter starts the file with FF FE.
        Run(exitCode, ScriptFile(), log, "/enc:utf-16")

        Dim bytes As Byte() = IO.File.ReadAllBytes(log)
        Assert.Equal(New Byte() {&HFF, &HFE}, bytes.Take(2).ToArray())
        Dim text As String = System.Text.Encoding.Unicode.GetString(bytes, 2, bytes.Length - 2)
        Assert.Contains("first batch", text)
        Assert.Contains("Severity 16, State 1, Line 3" & vbCrLf & "no such table: nosuch", text)
    End Sub

    <Fact>
    Public Sub AnUnknownEncodingIsReportedBeforeAnythingRuns()
        Dim exitCode As Integer
        ' GetEncoding throws for the unknown name, and Run returns 1 before building a connection.
        Dim output As String = Run(exitCode, "PRINT 'ran'", "/enc:nonsense")

        Assert.Equal(1, exitCode)
        Assert.Contains("Unknown encoding: nonsense", output)
        Assert.DoesNotContain("ran", output)
    End Sub

    <Fact>
    Public Sub ARefusedLoginIsOnePlainLine()
        Dim exitCode As Integer
        Dim output As String = Run(exitCode, "/pw:wrong", "PRINT 'ran'")

        Assert.Equal(1, exitCode)
        Assert.EndsWith("╝" & Environment.NewLine & "Login failed for user 'tester'." & Environment.NewLine, output)
    End Sub

    <Fact>
    Public Sub CsvWritesEachResultSetToAFileOfItsOwn()
        Dim csv As String = IO.Path.GetRandomFileName() & ".csv"
        Dim exitCode As Integer
        ' Two batches give two result sets, and the second goes to NAME_2.csv beside the first in
        ' the working directory. NULL becomes an empty field, and the value with a comma is
        ' quoted.
        Run(exitCode, "select 1 as id, 'a, b' as name, null as empty;" & vbLf & "GO" & vbLf & "select 'say ""hi""' as quote;", "/csv:" & csv, "/csvh")

        Dim nl As String = Environment.NewLine
        Assert.Equal(0, exitCode)
        Assert.Equal("id,name,empty" & nl & "1,""a, b""," & nl, IO.File.ReadAllText(csv))
        Assert.Equal("quote" & nl & """say """"hi""""""" & nl, IO.File.ReadAllText(IO.Path.GetFileNameWithoutExtension(csv) & "_2.csv"))
    End Sub

    <Fact>
    Public Sub ScalarWritesOnlyTheFirstValueToStdout()
        Dim errors As New IO.StringWriter()
        Dim exitCode As Integer
        ' /scalar skips the header and the bar and sends messages to stderr, here the errors
        ' writer. Stdout gets only the first value of batch one's first result set.
        Dim output As String = Capture(Sub() exitCode = Program.Main(m_server.Arguments(
            "select 'first', 2;" & vbLf & "select 'second';" & vbLf & "PRINT 'reported'", "/scalar")), errors)

        Assert.Equal(0, exitCode)
        Assert.Equal("first" & Environment.NewLine, output)
        Assert.Equal("reported" & Environment.NewLine, errors.ToString())
    End Sub

End Class
