''' <summary>
''' Holds a character grid in memory and prints it to the console, with box-drawing lines that join
''' where they meet. Each cell has a bit mask of line connections beside its character. The line
''' methods OR bits into the mask and redraw the cell from LineCharString, while AddText writes
''' characters directly. IncreaseHeight and InsertLines grow the grid downward, and Show wraps
''' OnShow in the frame's colors.
''' </summary>
Public Class ConsoleFrame

    ''' <summary>
    ''' Indexed directly by a cell's mask. Single-line bits sit in the low nibble and double-line
    ''' bits in the high nibble.
    ''' </summary>
    Public Const LineCharString As String = " │─└││┌├─┘─┴┐┤┬┼║║╙╙║║╙╙╜╜╨╨╜╜╨╨═╘═╘╒╞╒╞═╘═╘╒╞╒╞╚╚╚╚╚╚╚╚╚╚╚╚╚╚╚╚║║╓╓║║╓╓╖║╥╥╖╖╥╥║║╟╟║║╟╟╢╢╫╫╢╢╫╫╔╔╔╔╔╔╔╔╔╔╔╔╔╔╔╔╠╠╠╠╠╠╠╠╠╠╠╠╠╠╠╠═╛═╛╕╡╕╡═╛═╛╕╡╕╡╝╝╝╝╝╝╝╝╝╝╝╝╝╝╝╝═╧═╧╤╪╤╪═╧═╧╤╪╤╪╩╩╩╩╩╩╩╩╩╩╩╩╩╩╩╩╗╗╗╗╗╗╗╗╗╗╗╗╗╗╗╗╣╣╣╣╣╣╣╣╣╣╣╣╣╣╣╣╦╦╦╦╦╦╦╦╦╦╦╦╦╦╦╦╬╬╬╬╬╬╬╬╬╬╬╬╬╬╬╬"

    ''' <summary>
    ''' Sizes of zero or less fall back to the console buffer width or window height. The grids are
    ''' indexed (x, y) with y last, because ReDim Preserve can only grow the last dimension.
    ''' </summary>
    Public Sub New(width As Integer, height As Integer)

        If width <= 0 Then width = System.Console.BufferWidth
        If height <= 0 Then height = System.Console.WindowHeight

        m_height = height
        m_width = width

        Dim charmap(m_width - 1, m_height - 1) As Char
        Me.m_lineMask = New Integer(m_width - 1, m_height - 1) {}

        For x As Integer = 0 To charmap.GetUpperBound(0)
            For y As Integer = 0 To charmap.GetUpperBound(1)
                charmap(x, y) = " "c
            Next
        Next

        m_chars = charmap

    End Sub

    Public ReadOnly Property Width() As Integer
        Get
            Return Me.m_width
        End Get
    End Property
    Public ReadOnly Property Height() As Integer
        Get
            Return Me.m_height
        End Get
    End Property

    ''' <summary>
    ''' Moves the old last row's mask to the new last row, so a bottom border stays at the bottom.
    ''' Rows from the old last row on are redrawn from their masks, which replaces any text there.
    ''' </summary>
    Public Sub IncreaseHeight(lines As Integer)
        If lines < 1 Then Exit Sub

        Dim x_ceil As Integer = Me.m_chars.GetUpperBound(0)
        Dim y_ceil As Integer = Me.m_chars.GetUpperBound(1)
        Dim y_ceil_new As Integer = y_ceil + lines
        ReDim Preserve m_chars(x_ceil, y_ceil_new)
        ReDim Preserve m_lineMask(x_ceil, y_ceil_new)

        For x As Integer = 0 To x_ceil
            Me.m_lineMask(x, y_ceil_new) = Me.m_lineMask(x, y_ceil)
            Me.m_chars(x, y_ceil_new) = LineCharString(Me.m_lineMask(x, y_ceil_new))
            For y As Integer = y_ceil To y_ceil_new - 1
                ' Each gap row takes the row above And &H55, which keeps only the bits vertical
                ' lines set (&H1, &H4, &H10, &H40). Example: a cell above holding &H50 and an old
                ' bottom cell holding &H30 leave &H50 in the gap and &H30 at the new bottom.
                Me.m_lineMask(x, y) = Me.m_lineMask(x, y - 1) And &H55
                Me.m_chars(x, y) = LineCharString(Me.m_lineMask(x, y))
            Next
        Next
        Me.m_height = Me.m_height + lines
    End Sub

    ''' <summary>
    ''' Opens number rows below row index. Copying runs from the bottom up so each source is read
    ''' before it is overwritten. The new rows take row index's mask and are drawn from it, so they
    ''' get its lines but not its text. Example: index 2 and number 1 move rows 3–7 to rows 4–8.
    ''' </summary>
    Public Sub InsertLines(index As Integer, number As Integer)
        If number < 1 Then Exit Sub

        Dim x_ceil As Integer = Me.m_chars.GetUpperBound(0)
        Dim y_ceil As Integer = Me.m_chars.GetUpperBound(1)
        Dim y_ceil_new As Integer = y_ceil + number
        ReDim Preserve m_chars(x_ceil, y_ceil_new)
        ReDim Preserve m_lineMask(x_ceil, y_ceil_new)

        For x As Integer = 0 To x_ceil
            Dim y_src As Integer
            For y As Integer = y_ceil_new To index + 1 Step -1
                y_src = y - number
                If y_src < index Then
                    y_src = index
                End If
                Me.m_lineMask(x, y) = Me.m_lineMask(x, y_src)
                If y_src = index Then
                    Me.m_chars(x, y) = LineCharString(Me.m_lineMask(x, y_src))
                Else
                    Me.m_chars(x, y) = Me.m_chars(x, y_src)
                End If
            Next
        Next
        Me.m_height = Me.m_height + number

    End Sub

    Private m_borderStyle As ConsoleFrameBorderStyle = ConsoleFrameBorderStyle.None

    Public Property BorderStyle As ConsoleFrameBorderStyle
        Get
            Return Me.m_borderStyle
        End Get
        Set(value As ConsoleFrameBorderStyle)
            ' Lines are ORed into the masks, so a new style adds to the old border. Setting None
            ' draws nothing and leaves the existing border in place.
            If Me.m_borderStyle <> value Then SetBorder(value)
            Me.m_borderStyle = value
        End Set
    End Property

    Private m_bgcolor As System.ConsoleColor = ConsoleColor.Black

    Public Property BackgroundColor As ConsoleColor
        Get
            Return m_bgcolor
        End Get
        Set(value As ConsoleColor)
            m_bgcolor = value
        End Set
    End Property

    Private m_fgcolor As ConsoleColor = ConsoleColor.Gray

    Public Property ForegroundColor As ConsoleColor
        Get
            Return m_fgcolor
        End Get
        Set(value As ConsoleColor)
            m_fgcolor = value
        End Set
    End Property

    ''' <summary>
    ''' The Finally block restores the console's earlier colors even if OnShow throws, and the
    ''' exception still propagates.
    ''' </summary>
    Public Sub Show()
        Dim storedBgcolor As ConsoleColor = Console.BackgroundColor
        Dim storedFgcolor As ConsoleColor = Console.ForegroundColor
        Try
            Console.BackgroundColor = BackgroundColor
            Console.ForegroundColor = ForegroundColor
            OnShow()
        Catch ex As Exception
            Throw
        Finally
            Console.ForegroundColor = storedFgcolor
            Console.BackgroundColor = storedBgcolor
        End Try

    End Sub

    Protected Overridable Sub OnShow()
        ' Redirected output has a buffer width of 0 under Mono: nothing is clipped there.
        Dim consoleWidth As Integer = If(Console.BufferWidth > 0, Console.BufferWidth, Integer.MaxValue)

        If Console.CursorLeft > 0 Then Console.WriteLine()

        For y As Integer = 0 To Me.m_chars.GetUpperBound(1)
            Dim x As Integer
            For x = 0 To Me.m_chars.GetUpperBound(0)
                If x >= consoleWidth Then Exit For
                Console.Write(Me.m_chars(x, y))
            Next
            ' No newline is written when the row reached the buffer width, since the cursor has
            ' already wrapped. Example: with an 80-column buffer, an 80- or 100-wide row leaves x
            ' at 80 and adds no newline, while a 60-wide row leaves x at 60 and adds one.
            If x < consoleWidth Then Console.WriteLine()
        Next


    End Sub

    ''' <summary>
    ''' Writes characters only, not masks. The strict checks keep the starting point off the last
    ''' column and last row, and characters past the last column are dropped.
    ''' </summary>
    Public Sub AddText(x As Integer, y As Integer, text As String)
        Dim x_ceil As Integer = Me.m_chars.GetUpperBound(0)
        Dim y_ceil As Integer = Me.m_chars.GetUpperBound(1)
        If (x < x_ceil And y < y_ceil) Then
            For offset As Integer = 0 To text.Length - 1
                If (x + offset <= x_ceil) Then
                    Me.m_chars(x + offset, y) = text.Chars(offset)
                End If
            Next
        End If
    End Sub

    Public Sub AddLineVertical(x As Integer, [double] As Boolean)
        AddLineVertical(x, 0, Me.Height, [double])
    End Sub

    ''' <summary>
    ''' The ends get &amp;H4 (top) and &amp;H1 (bottom), and the middle cells get their OR, &amp;H5.
    ''' Double lines shift these to &amp;H40, &amp;H10 and &amp;H50. Every covered cell is redrawn,
    ''' which replaces any text there. Example: length 8 from y 0 puts the middle cells at rows 1–6,
    ''' and length 1 gives a single &amp;H5 cell.
    ''' </summary>
    Public Sub AddLineVertical(x As Integer, y As Integer, length As Integer, [double] As Boolean)
        Dim left_top As Byte = &H4
        Dim vertical As Byte = &H5
        Dim left_bottom As Byte = &H1
        If [double] Then
            left_top = CByte(left_top << 4)
            vertical = CByte(vertical << 4)
            left_bottom = CByte(left_bottom << 4)
        End If

        length -= 1
        m_lineMask(x, y) = m_lineMask(x, y) Or left_top
        For i As Integer = 1 To length - 1
            m_lineMask(x, y + i) = m_lineMask(x, y + i) Or vertical
        Next
        m_lineMask(x, y + length) = m_lineMask(x, y + length) Or left_bottom
        For i As Integer = 0 To length
            m_chars(x, y + i) = LineCharString(m_lineMask(x, y + i))
        Next

    End Sub

    Public Sub AddLineHorizontal(y As Integer, [double] As Boolean)
        AddLineHorizontal(0, y, Me.Width, [double])
    End Sub
    ''' <summary>
    ''' Uses the same scheme along row y: &amp;H2 at the left end, &amp;H8 at the right end and
    ''' &amp;HA in between, shifted into the high nibble for double lines.
    ''' </summary>
    Public Sub AddLineHorizontal(x As Integer, y As Integer, length As Integer, [double] As Boolean)
        Dim top_left As Byte = &H2
        Dim horizontal As Byte = &HA
        Dim top_right As Byte = &H8
        If [double] Then
            top_left = CByte(top_left << 4)
            horizontal = CByte(horizontal << 4)
            top_right = CByte(top_right << 4)
        End If

        length -= 1
        m_lineMask(x, y) = m_lineMask(x, y) Or top_left
        For i As Integer = 1 To length - 1
            m_lineMask(x + i, y) = m_lineMask(x + i, y) Or horizontal
        Next
        m_lineMask(x + length, y) = m_lineMask(x + length, y) Or top_right
        For i As Integer = 0 To length
            m_chars(x + i, y) = LineCharString(m_lineMask(x + i, y))
        Next

    End Sub

    ''' <summary>
    ''' Each corner gets one horizontal and one vertical end bit. For example, a double top-left
    ''' corner becomes &amp;H20 Or &amp;H40 = &amp;H60.
    ''' </summary>
    Private Sub SetBorder(style As ConsoleFrameBorderStyle)

        Dim [double] As Boolean = (style = ConsoleFrameBorderStyle.Double)
        If style = ConsoleFrameBorderStyle.None Then Exit Sub

        Me.AddLineHorizontal(0, [double])
        Me.AddLineHorizontal(Me.Height - 1, [double])
        Me.AddLineVertical(0, [double])
        Me.AddLineVertical(Me.Width - 1, [double])

    End Sub

    Private m_width As Integer
    Private m_height As Integer
    Private m_chars As Char(,)
    ''' <summary>
    ''' Holds the connection bits for each cell, in the same shape as m_chars. Line characters are
    ''' drawn from these masks.
    ''' </summary>
    Private m_lineMask As Integer(,)

End Class

Public Enum ConsoleFrameBorderStyle
    None = 0
    [Single] = 1
    [Double] = 2
End Enum
