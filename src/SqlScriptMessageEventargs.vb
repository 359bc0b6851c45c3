Imports System.Data.SqlClient
''' <summary>
''' Carries one batch of server messages; IsError selects the detailed per-message format in
''' ToString.
''' </summary>
Public Class SqlScriptMessageEventargs : Inherits EventArgs
    ''' <summary>
    ''' Read only by ToString and the IsError property, and fixed at construction; it alone decides
    ''' whether messages get the numbered header from GetErrorText.
    ''' </summary>
    Private m_isError As Boolean
    Private m_terminated As Boolean
    ''' <summary>
    ''' Stored without a null check; ToString reads Count first, so a Nothing collection makes
    ''' ToString throw NullReferenceException.
    ''' </summary>
    Private m_errors As SqlErrorCollection
    Private m_commandText As String

    ''' <summary>
    ''' Stores every argument as given, without validation; this is the only constructor that can
    ''' set ExecutionTerminated or a command text.
    ''' </summary>
    Public Sub New(ByVal errors As SqlErrorCollection, ByVal isError As Boolean, ByVal isTerminated As Boolean, ByVal commandText As String)
        m_isError = isError
        m_errors = errors
        m_terminated = isTerminated
        m_commandText = commandText
    End Sub

    ''' <summary>
    ''' With this constructor, ExecutionTerminated stays False and CommandText is empty.
    ''' </summary>
    Public Sub New(ByVal errors As SqlErrorCollection, ByVal isError As Boolean)
        m_isError = isError
        m_errors = errors
        m_commandText = String.Empty
    End Sub

    Public ReadOnly Property CommandText As String
        Get
            Return m_commandText
        End Get
    End Property

    Public ReadOnly Property IsError As Boolean
        Get
            Return m_isError
        End Get
    End Property

    Public ReadOnly Property ExecutionTerminated As Boolean
        Get
            Return m_terminated
        End Get
    End Property

    Public ReadOnly Property Errors As SqlErrorCollection
        Get
            Return m_errors
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' A single message is returned without separators; several are joined by line breaks, and
        ' none gives an empty string.
        If m_errors.Count = 1 Then
            If m_isError Then
                Return GetErrorText(m_errors(0))
            Else
                Return m_errors(0).Message
            End If
        Else
            Dim sb As New System.Text.StringBuilder
            ' The separator goes in before each message except the first, so two messages give
            ' first, line break, second, with no trailing break. The sb.Length test relies on
            ' every appended text being non-empty; after an empty message the next one gets no
            ' break before it.
            For Each e As SqlError In Errors
                If sb.Length > 0 Then
                    sb.AppendLine()
                End If
                If m_isError Then
                    sb.Append(GetErrorText(e))
                Else
                    sb.Append(e.Message)
                End If
            Next
            Return sb.ToString()
        End If

    End Function

    Private Function GetErrorText(ByVal err As SqlError) As String
        Return String.Format("Message no: {0}, Severity {1}, State {2}, Line {3}{4}{5}", err.Number,
                             err.Class, err.State, err.LineNumber, vbCrLf, err.Message)
    End Function
End Class

''' <summary>
''' Holds one message as separate scalar fields instead of a SqlErrorCollection. IsError is derived
''' from Severity rather than passed in, and ToString builds the same header text as GetErrorText.
''' </summary>
Public Class SqlScriptMessageEventargsOLD : Inherits EventArgs
    Private m_number As Integer
    Private m_lineNo As Integer
    Private m_sev As Integer
    Private m_state As Integer
    Private m_message As String
    Private m_command As String



    ''' <summary>
    ''' The parameters run number, lineNo, severity, state, but the header prints severity and state
    ''' before the line. Callers must pass lineNo second or the values end up under the wrong
    ''' labels.
    ''' </summary>
    Public Sub New(ByVal number As Integer, ByVal lineNo As Integer,
                        ByVal severity As Integer, ByVal state As Integer,
                        ByVal message As String, ByVal commandText As String)
        Me.m_number = number
        Me.m_state = state
        Me.m_lineNo = lineNo
        Me.m_sev = severity
        Me.m_message = message
        m_command = commandText
    End Sub

    Public ReadOnly Property Number As Integer
        Get
            Return Me.m_number
        End Get
    End Property

    Public ReadOnly Property LineNumber As Integer
        Get
            Return Me.m_lineNo
        End Get
    End Property

    Public ReadOnly Property Severity As Integer
        Get
            Return Me.m_sev
        End Get
    End Property

    Public ReadOnly Property State As Integer
        Get
            Return m_state
        End Get
    End Property

    Public ReadOnly Property Message As String
        Get
            Return Me.m_message
        End Get
    End Property

    Public ReadOnly Property CommandText As String
        Get
            Return Me.m_command
        End Get
    End Property

    Public ReadOnly Property IsError As Boolean
        Get
            ' In SQL Server, severity 10 and below marks informational messages; only higher
            ' levels count as errors.
            Return Severity > 10
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' With severity 10 only the bare Message is returned. With 11 the header line is
        ' prepended.
        If IsError Then
            Return String.Format("Message no: {0}, Severity {1}, State {2}, Line {3}{4}{5}", Number,
                                 Severity, State, LineNumber, vbCrLf, Message)
        Else : Return Message
        End If
    End Function
End Class

''' <summary>
''' All values are computed once in the constructor, and only Cancel can change afterwards.
''' </summary>
Public Class SqlScriptProgressEventargs : Inherits EventArgs
    Private m_percent As Integer
    Private m_total As Integer
    Private m_current As Integer
    ''' <summary>
    ''' Starts False, so nothing is cancelled unless a handler sets Cancel to True.
    ''' </summary>
    Private m_cancel As Boolean

    Public Sub New(ByVal current As Integer, ByVal total As Integer)
        m_current = current
        m_total = total
        ' Integer division truncates, so 1 of 3 gives 33. A total of 0 throws
        ' DivideByZeroException, and current * 100 must fit in an Integer.
        m_percent = (current * 100) \ total
    End Sub

    ''' <summary>
    ''' No clamping is applied, so current 12 of total 10 gives 120 and a negative current gives a
    ''' negative percent. Example: 5 of 8 is 500 \ 8 = 62.
    ''' </summary>
    Public ReadOnly Property Percent As Integer
        Get
            Return m_percent
        End Get
    End Property
    Public ReadOnly Property Total As Integer
        Get
            Return m_total
        End Get
    End Property

    Public ReadOnly Property Current As Integer
        Get
            Return m_current
        End Get
    End Property
    ''' <summary>
    ''' The only member an event handler can change.
    ''' </summary>
    Public Property Cancel As Boolean
        Get
            Return m_cancel
        End Get
        Set(ByVal value As Boolean)
            m_cancel = value
        End Set
    End Property
End Class
