''' <summary>
''' Draws a 40-cell text progress bar with a percentage, plus a message, at the cursor position
''' captured when it is created. Nothing is drawn until Show sets the visible flag. After that, each
''' change to Value, MaxValue or Message redraws its part and puts the cursor back where it was.
''' </summary>
Public Class ConsoleProgressBar
    Private m_x As Integer
    Private m_y As Integer
    Private m_maxWidth As Integer
    Private m_value As Integer
    Private m_maxValue As Integer = 100
    Private m_visible As Boolean = False
    Private m_message As String
    Private m_lastMessageLen As Integer

    Public Sub New()
        m_x = Console.CursorLeft
        m_y = Console.CursorTop
        m_maxWidth = Console.BufferWidth
        WriteProgress()
    End Sub

    Public Property Message() As String
        Get
            Return m_message
        End Get
        Set(value As String)
            m_message = value
            WriteMessage()
        End Set
    End Property

    Public Property Value() As Integer
        Get
            Return m_value
        End Get
        Set(value As Integer)
            m_value = value
            WriteProgress()
        End Set
    End Property

    Public Property MaxValue() As Integer
        Get
            Return m_maxValue
        End Get
        Set(value As Integer)
            m_maxValue = value
            WriteProgress()
        End Set
    End Property

    Private Sub WriteProgress()
        If (Me.m_visible = True) Then

            ' Draws only when MaxValue is positive and Value does not exceed it. Integer division
            ' truncates, so Value 30 of 120 gives 25% and 10 filled cells plus 30 empty cells.
            If Me.MaxValue > 0 AndAlso Me.MaxValue >= Me.Value Then
                Dim percentComplete As Integer = Me.Value * 100 \ Me.MaxValue
                Dim percentForProgBar As Integer = Me.Value * 40 \ Me.MaxValue
                Dim visible As Boolean = Console.CursorVisible
                Dim cursLeft As Integer = Console.CursorLeft
                Dim cursTop As Integer = Console.CursorTop
                Console.CursorVisible = False
                Console.CursorTop = m_y
                Console.CursorLeft = m_x
                Console.Write(New String("█"c, percentForProgBar))
                Console.Write(New String("░"c, 40 - percentForProgBar))
                Console.Write(" {0,3}%", percentComplete)
                Console.CursorLeft = cursLeft
                Console.CursorTop = cursTop
                Console.CursorVisible = visible
            End If

        End If
    End Sub

    Private Sub WriteMessage()
        If (Me.m_visible = True) Then
            Dim visible As Boolean = Console.CursorVisible
            Dim cursLeft As Integer = Console.CursorLeft
            Dim cursTop As Integer = Console.CursorTop
            Console.CursorTop = m_y
            ' The message starts at column 47, after the 40-cell bar, the 5-character percentage
            ' and a 2-column gap.
            Console.CursorLeft = m_x + 47
            ' A shorter message is padded with spaces to erase the rest of the previous one. For
            ' example, a 4-character message after a 12-character one gets 8 spaces.
            If (m_message.Length < m_lastMessageLen) Then
                Console.Write(m_message.PadRight(m_lastMessageLen, " "c))
            Else
                Console.Write(m_message)
            End If
            m_lastMessageLen = m_message.Length
            Console.CursorLeft = cursLeft
            Console.CursorTop = cursTop
            Console.CursorVisible = visible
        End If

    End Sub

    ''' <summary>
    ''' Draws only the bar. A message set before Show appears only once Message is set again.
    ''' </summary>
    Public Sub Show()

        Me.m_visible = True
        WriteProgress()
    End Sub
End Class
