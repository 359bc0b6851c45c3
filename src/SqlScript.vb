''' <summary>
''' Runs a script batch by batch on one connection. The server's messages and each failing batch
''' come as Message events, and a Progress event before each batch lets the caller cancel the run.
''' </summary>
Public Class SqlScript
    Private m_connectionString As String

    Public Event Message As EventHandler(Of SqlScriptMessageEventargs)
    Public Event Progress As EventHandler(Of SqlScriptProgressEventargs)
    ''' <summary>
    ''' Each result set that a batch returns, before its rows are read.
    ''' </summary>
    Public Event ResultSet(ByVal sender As Object, ByVal reader As SqlDataReader)

    Public Sub New(ByVal connectionString As String)
        m_connectionString = connectionString
    End Sub

    Public Property BreakAtFirstError As Boolean

    ''' <summary>
    ''' Splits at lines holding only GO (any case, spaces around it); blank batches are dropped.
    ''' </summary>
    Public Shared Function SplitBatches(ByVal script As String) As List(Of String)
        Dim batches As New List(Of String)
        For Each batch As String In Regex.Split(script, "^[ \t]*GO[ \t]*(?:\r?\n|\r?$)", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            If batch.Trim() <> String.Empty Then batches.Add(batch)
        Next
        Return batches
    End Function

    ''' <summary>
    ''' Runs the batches in order and returns False when one failed. A failing batch is a Message
    ''' event or, with no handler for it, a SqlScriptException.
    ''' </summary>
    Public Function Run(ByVal script As String) As Boolean
        Dim batches As List(Of String) = SplitBatches(script)
        Dim success As Boolean = True
        Using connection As New SqlConnection(m_connectionString)
            AddHandler connection.InfoMessage, Sub(sender, e) RaiseEvent Message(Me, New SqlScriptMessageEventargs(e.Errors, False))
            connection.Open()
            For i As Integer = 0 To batches.Count - 1
                Dim progressArgs As New SqlScriptProgressEventargs(i + 1, batches.Count)
                RaiseEvent Progress(Me, progressArgs)
                If progressArgs.Cancel Then Exit For
                Try
                    Using command As New SqlCommand(batches(i), connection), reader As SqlDataReader = command.ExecuteReader()
                        Do
                            If reader.FieldCount > 0 Then RaiseEvent ResultSet(Me, reader)
                        Loop While reader.NextResult()
                    End Using
                Catch ex As SqlException
                    success = False
                    If MessageEvent Is Nothing Then Throw New SqlScriptException(ex, batches(i))
                    RaiseEvent Message(Me, New SqlScriptMessageEventargs(ex.Errors, True, BreakAtFirstError, batches(i)))
                    If BreakAtFirstError Then Exit For
                End Try
            Next
        End Using
        Return success
    End Function

End Class
