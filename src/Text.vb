' Wraps text into lines no wider than a given width, breaking between words, cutting over-long
' words and breaking at line feeds that end a word piece. Text that already fits and has no line
' feed comes back as one line.
Imports System.Text.RegularExpressions

Friend NotInheritable Class Text
    Private Sub New()
    End Sub
    Public Shared Function Wrap(text As String, width As Integer) As String()

        If text.Length <= width AndAlso Not text.Contains(vbLf) Then
            Dim retval(0) As String
            retval(0) = text
            Return retval
        End If

        'Split the text into words.
        Dim words As New System.Collections.Generic.List(Of String)()
        ' Pieces start at each word start and carry their trailing spaces and punctuation.
        words.AddRange(RegEx.Split(text, "\b(?=\w)"))

        'Explode all words longer than width into several words
        Dim w As Integer = 0
        While w < words.Count
            Dim s As String = words(w)
            While s.Length > width
                Dim p1 As String = s.Substring(0, width)
                Dim p2 As String = s.Substring(width)
                words.RemoveAt(w)
                words.Insert(w, p1)
                words.Insert(w + 1, p2)
                s = p1
            End While
            w += 1
        End While

        'Assemble lines with the exact maximum length
        Dim lines As New List(Of String)()
        Dim line As New System.Text.StringBuilder()
        For Each l As String In words
            ' A piece that ends in a line feed followed only by whitespace is trimmed of spaces,
            ' CR and LF, and it closes its line before the width checks run. A line feed followed
            ' by punctuation in the same piece forces no break.
            If (RegEx.Match(l, "\n\s*$", RegexOptions.CultureInvariant).Success) Then
                line.Append(l.Trim(" "c, ControlChars.Cr, ControlChars.Lf))
                lines.Add(line.ToString())
                line = New System.Text.StringBuilder()
            ElseIf (line.Length + l.Length) <= width Then
                'Check for the overall length of the strings
                line.Append(l)
            ElseIf (line.Length + l.TrimEnd().Length <= width) Then
                'Check for overall length of trimmed strings
                line.Append(l.TrimEnd())
            Else
                lines.Add(line.ToString())
                line = New System.Text.StringBuilder()
                line.Append(l)
            End If
        Next

        ' Emits the last partial line. An empty one is dropped.
        If (line.Length > 0) Then
            lines.Add(line.ToString())
        End If

        Return lines.ToArray()
    End Function
End Class
