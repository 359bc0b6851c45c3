''' <summary>
''' Maps command-line arguments onto the properties of an options object by reflection. When a
''' CommandLineParser(Of T) is built, it splits the properties marked with
''' CommandLineArgumentAttribute into two lists: switches, which have a switch string, and
''' positional parameters. Each list is sorted by rank and then by name. ReadArguments first applies
''' each slash-prefixed switch and strips those entries, then assigns the leftover entries to the
''' positional properties in sorted order. GetCommandLineParameter and GetHelpText describe the same
''' two lists for display, positional parameters first.
''' </summary>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=False)>
Public Class CommandLineArgumentAttribute : Inherits Attribute
    Private m_name As String
    Private m_rank As Integer
    Private m_switch As String
    Private m_description As String
    Public Sub New(ByVal name As String, ByVal rank As Integer, ByVal description As String)
        Me.m_name = name
        Me.m_rank = rank
        ' An empty switch marks the argument as positional; IsNamedParameter tests exactly this.
        Me.m_switch = String.Empty
        Me.m_description = description
    End Sub

    ''' <summary>
    ''' Supplying a switch makes the property a named option, given as /switch or /switch:value.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal switch As String,
        ByVal rank As Integer, ByVal description As String)
        Me.m_name = name
        Me.m_rank = rank
        Me.m_switch = switch
        Me.m_description = description
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return m_name
        End Get
    End Property
    Public ReadOnly Property IsNamedParameter As Boolean
        Get
            Return Me.m_switch <> String.Empty
        End Get
    End Property

    ''' <summary>
    ''' The rank orders both sorted lists; for positional parameters it decides which leftover
    ''' argument each property receives.
    ''' </summary>
    Public ReadOnly Property Index As Integer
        Get
            Return Me.m_rank
        End Get
    End Property
    Public ReadOnly Property [Switch] As String
        Get
            Return m_switch
        End Get
    End Property
    Public ReadOnly Property Description As String
        Get
            Return m_description
        End Get
    End Property
End Class

Public Class CommandLineParser(Of T)
    Private Class ParaProperty : Implements IComparable(Of ParaProperty)
        Public Property [Property] As Reflection.PropertyInfo
        Public Property Argument As CommandLineArgumentAttribute

        ''' <summary>
        ''' Boolean switches become a bare lowercase flag, e.g. switch "Verbose" gives "/verbose".
        ''' Other switches get a trailing colon, e.g. "/out:", so the value follows directly.
        ''' Positional arguments return an empty string.
        ''' </summary>
        Public ReadOnly Property OptionName As String
            Get
                If Argument.IsNamedParameter Then
                    If Me.Property.PropertyType Is GetType(Boolean) Then
                        Return "/" + Argument.Switch.ToLower
                    Else
                        Return String.Format("/{0}:", Argument.Switch.ToLower)
                    End If
                Else
                    Return String.Empty

                End If
            End Get
        End Property
        Public ReadOnly Property HasValue As Boolean
            Get
                Return Argument.IsNamedParameter AndAlso
                                Me.Property.PropertyType IsNot GetType(Boolean)
            End Get
        End Property

        Public Function CompareTo(other As ParaProperty) As Integer Implements IComparable(Of ParaProperty).CompareTo
            ' Sorts by ascending rank and falls back to a culture-sensitive name comparison on
            ' equal ranks, e.g. ranks 2 and 1 order as 1 then 2.
            Dim ret = Argument.Index - other.Argument.Index
            If ret = 0 Then
                ret = String.Compare(Argument.Name, other.Argument.Name)
            End If
            Return ret
        End Function
    End Class
    Private m_switchList As New List(Of ParaProperty)
    Private m_parameterList As New List(Of ParaProperty)
    Public Sub New()

        ' Only public properties of T that carry the attribute are kept.
        For Each pi As System.Reflection.PropertyInfo In GetType(T).GetProperties
            Dim commandLineOptionAttr = GetCommandlineOptionAttribute(pi)

            If commandLineOptionAttr IsNot Nothing Then
                Dim newProperty As New ParaProperty()
                newProperty.Argument = commandLineOptionAttr
                newProperty.Property = pi
                If commandLineOptionAttr.IsNamedParameter Then
                    m_switchList.Add(newProperty)
                Else
                    m_parameterList.Add(newProperty)
                End If
            End If
        Next
        ' Sorting here fixes the order in which positional values are assigned and the order of
        ' rows in the help output.
        m_switchList.Sort()
        m_parameterList.Sort()

    End Sub

    ''' <summary>
    ''' Returns False when there are no arguments or a help request is seen, telling the caller to
    ''' show help. Switches later in the list than the help token may already have been applied by
    ''' then.
    ''' </summary>
    Public Function ReadArguments(
        ByVal options As T, ByVal args As String()) As Boolean

        Dim argList As New List(Of String)(args)
        If argList.Count = 0 Then
            Return False
        End If

        For i As Integer = argList.Count - 1 To 0 Step -1
            Dim currentArg As String = argList(i)
            ' A bare "help" without a slash is also treated as a help request.
            If currentArg = "/?" OrElse
                String.Compare(currentArg, "/Help", StringComparison.OrdinalIgnoreCase) = 0 OrElse
                String.Compare(currentArg, "help", StringComparison.OrdinalIgnoreCase) = 0 Then
                Return False
            End If
            For Each switchProperty In m_switchList
                Dim likeSwitch = switchProperty.OptionName
                ' Matching is a case-insensitive prefix test, so "/OUT:file.txt" matches "/out:"
                ' and yields the value "file.txt".
                If currentArg.StartsWith(likeSwitch, StringComparison.OrdinalIgnoreCase) Then
                    If likeSwitch.EndsWith(":") Then
                        Dim paraValue = currentArg.Substring(likeSwitch.Length)
                        ' A value switch with nothing after the colon leaves the property
                        ' unchanged.
                        If (paraValue <> String.Empty) Then
                            ' Conversion uses the current culture, so numbers and dates follow
                            ' local formatting. A value that cannot be converted makes ChangeType
                            ' throw out of ReadArguments.
                            Dim value As Object =
                                Convert.ChangeType(paraValue,
                                                   switchProperty.Property.PropertyType,
                                                   System.Globalization.CultureInfo.CurrentCulture)
                            switchProperty.Property.SetValue(options, value, Nothing)
                        End If
                    Else
                        ' The mere presence of a Boolean switch sets it to True.
                        switchProperty.Property.SetValue(options, True, Nothing)
                    End If


                End If
            Next

            ' Every slash-prefixed entry is removed, recognised or not, so it can never become a
            ' positional value.
            If currentArg.StartsWith("/") Then
                argList.Remove(currentArg)
            End If
        Next

        ' Leftover entries fill the positional properties in rank order. Extra entries are
        ' ignored, and properties beyond the supplied count keep their current values; e.g. three
        ' positional properties and two leftovers set only the first two.
        If m_parameterList.Count > 0 AndAlso argList.Count > 0 Then
            Dim argCount As Integer = m_parameterList.Count
            If argCount > argList.Count Then
                argCount = argList.Count
            End If

            For i As Integer = 0 To argCount - 1
                Dim parameterProperty = m_parameterList(i)
                Dim paraValue = argList(i)
                If paraValue <> String.Empty Then

                    Dim value As Object =
                        Convert.ChangeType(paraValue,
                                           parameterProperty.Property.PropertyType,
                                           System.Globalization.CultureInfo.CurrentCulture)
                    parameterProperty.Property.SetValue(options, value, Nothing)
                End If
            Next
        End If
        Return True
    End Function

    Private Function GetCommandlineOptionAttribute(ByVal pi As System.Reflection.PropertyInfo) As CommandLineArgumentAttribute

        ' Inherited attributes are not searched, and only the first match is used.
        Dim attr = pi.GetCustomAttributes(GetType(CommandLineArgumentAttribute), False)

        If attr IsNot Nothing AndAlso attr.Length > 0 Then
            Return DirectCast(attr(0), CommandLineArgumentAttribute)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns a two-column array: column 0 holds usage text and column 1 the description. VB array
    ''' bounds are upper bounds, so rowCount is the total minus one; e.g. one parameter and two
    ''' switches give bounds (2,1), three rows.
    ''' </summary>
    Public Function GetCommandLineParameter() As String(,)

        Dim rowCount = m_parameterList.Count + m_switchList.Count - 1
        Dim parameters(rowCount, 1) As String
        Dim currentRow = -1
        For Each p In m_parameterList
            currentRow += 1
            parameters(currentRow, 0) = String.Format("[{0}]", p.Argument.Name)
            parameters(currentRow, 1) = p.Argument.Description
        Next
        For Each p In m_switchList
            currentRow += 1
            If p.HasValue Then
                ' Value switches show the argument name as a placeholder, e.g. "/out:<File>".
                parameters(currentRow, 0) = String.Format("{0}<{1}>", p.OptionName, p.Argument.Name)
            Else
                parameters(currentRow, 0) = p.OptionName
            End If

            parameters(currentRow, 1) = p.Argument.Description
        Next
        Return parameters

    End Function

    ''' <summary>
    ''' Builds the same entries as GetCommandLineParameter as indented text, each followed by a
    ''' blank line, and ends with the help switches that ReadArguments recognises.
    ''' </summary>
    Public Function GetHelpText() As String
        Dim help As New System.Text.StringBuilder

        For Each p In m_parameterList
            help.Append("  ")
            help.AppendFormat("[{0}]", p.Argument.Name)
            help.Append(vbCrLf)
            help.Append("  ")
            help.AppendLine(p.Argument.Description)
            help.AppendLine()
        Next

        For Each p In m_switchList
            help.Append("  ")
            help.Append(p.OptionName)
            If p.HasValue Then
                help.AppendFormat("<{0}>", p.Argument.Name)
            End If
            help.Append(vbCrLf)
            help.Append("    ")
            help.AppendLine(p.Argument.Description)
            help.AppendLine()
        Next
        help.AppendLine("  /?")
        help.AppendLine("  /help")
        help.AppendLine("    Show program help.")

        Return help.ToString
    End Function

End Class
