Imports System.Text.RegularExpressions

Public Class ConsoleHeader
    Inherits ConsoleFrame
    Public Sub New()
        ' A width of 0 lets ConsoleFrame use the console buffer width.
        Me.New(0)
    End Sub
    Public Sub New(width As Integer)
        ' GetExecutingAssembly returns the assembly that contains this code, not the caller's
        ' assembly.
        MyClass.New(System.Reflection.Assembly.GetExecutingAssembly, width)
    End Sub
    Public Sub New(assembly As System.Reflection.Assembly, width As Integer)
        MyBase.New(width, 8)
        ' Because the style starts as None, this assignment makes the setter draw the border.
        Me.BorderStyle = ConsoleFrameBorderStyle.Double
        Me.AddLineHorizontal(2, True)
        Me.AddText(4, 1, assembly.GetName.Name)


        Dim name As System.Reflection.AssemblyName = assembly.GetName
        Dim descriptionAttr As System.Reflection.AssemblyDescriptionAttribute = Nothing
        Dim companyAttr As System.Reflection.AssemblyCompanyAttribute = Nothing
        Dim copyrightAttr As System.Reflection.AssemblyCopyrightAttribute = Nothing
        InitializeCustomAttribute(Of System.Reflection.AssemblyDescriptionAttribute)(descriptionAttr, assembly)
        InitializeCustomAttribute(Of System.Reflection.AssemblyCompanyAttribute)(companyAttr, assembly)
        InitializeCustomAttribute(Of System.Reflection.AssemblyCopyrightAttribute)(copyrightAttr, assembly)

        Dim linesAdded As Integer
        Dim copyrightX As Integer
        If descriptionAttr IsNot Nothing Then
            Dim i As Integer = -1
            ' Width - 6 keeps lines that start at column 4 clear of the right border.
            For Each line As String In Text.Wrap(descriptionAttr.Description, Me.Width - 6)

                i += 1
                Me.AddText(4, 3 + i, line)
            Next
            linesAdded = i
            If linesAdded > 0 Then Me.IncreaseHeight(linesAdded)


        End If
        If companyAttr IsNot Nothing Then
            Me.AddText(4, 5 + linesAdded, companyAttr.Company)
        End If
        If copyrightAttr IsNot Nothing Then
            copyrightX = copyrightAttr.Copyright.Length
            Me.AddText(4, 6 + linesAdded, copyrightAttr.Copyright)
        End If
        Me.AddText(copyrightX + 14, 6 + linesAdded, name.Version.ToString)

    End Sub

    ''' <summary>
    ''' Splits the text into word pieces, cuts pieces longer than width, then packs the pieces into
    ''' lines of at most width characters.
    ''' </summary>
    Private Function WrapText(text As String, width As Integer) As String()
        If text.Length <= width Then
            Dim retval(0) As String
            retval(0) = text
            Return retval
        End If

        'Split the text into words.
        Dim words As New System.Collections.Generic.List(Of String)()
        ' Splits before each word start, so each piece is a word with its trailing spaces and
        ' punctuation. A match at position 0 yields an empty first piece. Example: "Hi, all" gives
        ' "", "Hi, " and "all".
        words.AddRange(RegEx.Split(text, "\b(?=\w)"))

        'Explode all words longer than width into several words
        Dim w As Integer = 0
        While w < words.Count
            Dim s As String = words(w)
            ' Example: with width 10, a 25-character piece becomes 10 and 15 characters, and the
            ' 15-character remainder is cut again on the next pass.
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
            'Check for the overall length of the strings

            If (line.Length + l.Length) <= width Then
                line.Append(l)
            Else
                'Check for overall length of trimmed strings
                If (line.Length + l.TrimEnd().Length <= width) Then
                    line.Append(l.TrimEnd())
                Else

                    lines.Add(line.ToString())
                    line = New System.Text.StringBuilder()
                    line.Append(l)
                End If
            End If
        Next

        If (line.Length > 0) Then
            lines.Add(line.ToString())
        End If

        Return lines.ToArray()
    End Function

    ''' <summary>
    ''' Sets attribute to the first matching attribute on the assembly, or to Nothing when there is
    ''' none.
    ''' </summary>
    Private Shared Sub InitializeCustomAttribute(Of T As Attribute)(ByRef attribute As T,
                                                                    ass As System.Reflection.Assembly)
        Dim attrType As Type = GetType(T)
        Dim attributes As Object() = ass.GetCustomAttributes(attrType, False)
        If attributes IsNot Nothing AndAlso attributes.Length > 0 Then
            attribute = CType(attributes(0), T)
        Else
            attribute = Nothing
        End If
    End Sub


End Class
