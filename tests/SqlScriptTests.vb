<Collection("StandIn")>
Public Class SqlScriptTests
    Private ReadOnly m_server As StandIn

    Public Sub New(server As StandIn)
        m_server = server
    End Sub

    <Fact>
    Public Sub SplitBatchesSplitsAtLinesHoldingOnlyGo()
        ' A line splits the script only when, trimmed, it is GO alone in any case, so GOTO and a
        ' quoted 'GO' stay in the batch. Each batch keeps its own line ending.
        Assert.Equal({"a" & vbLf, "b" & vbCrLf, "c" & vbLf & "GOTO x; select 'GO'" & vbLf},
                     SqlScript.SplitBatches("a" & vbLf & "GO" & vbLf & "b" & vbCrLf & "  go  " & vbCrLf &
                                            "c" & vbLf & "GOTO x; select 'GO'" & vbLf & "Go"))
        ' Batches holding only whitespace are dropped, so nothing is left.
        Assert.Empty(SqlScript.SplitBatches("GO" & vbLf & "  " & vbLf & "GO" & vbLf))
    End Sub

    <Fact>
    Public Sub ProgressComesBeforeEachBatchAndCancelStopsTheRun()
        Dim script As New SqlScript(m_server.ConnectionString)
        Dim progress As New List(Of String)
        Dim messages As New List(Of String)
        AddHandler script.Progress, Sub(sender, e)
                                        progress.Add(e.Current & "/" & e.Total)
                                        ' Cancelling at the second report stops the run before
                                        ' PRINT 'two', yet Run still returns True.
                                        e.Cancel = e.Current = 2
                                    End Sub
        AddHandler script.Message, Sub(sender, e) messages.Add(e.ToString())

        Assert.True(script.Run("PRINT 'one'" & vbLf & "GO" & vbLf & "PRINT 'two'" & vbLf & "GO" & vbLf & "PRINT 'three'"))
        Assert.Equal({"1/3", "2/3"}, progress)
        Assert.Equal({"one"}, messages)
    End Sub

    <Fact>
    Public Sub AFailingBatchWithNoMessageHandlerIsThrown()
        Dim script As New SqlScript(m_server.ConnectionString)

        ' With no Message handler attached, the second batch's error is thrown, carrying that
        ' batch's text.
        Dim ex As SqlScriptException = Assert.Throws(Of SqlScriptException)(Function() script.Run("select 1;" & vbLf & "GO" & vbLf & "select * from nosuch;"))
        Assert.Equal("select * from nosuch;", ex.CommandText)
        Assert.Equal(16, ex.SQLException.Class)
    End Sub

End Class
