''' <summary>
''' Holds the options for running a SQL script or statement against a SQL Server database. Each
''' property carries a CommandLineArgument attribute with a name, a Short number and a help text.
''' Every property except the first two also has a short alias.
''' </summary>
Public Class Settings

    ''' <summary>
    ''' Unlike most options here, no short alias is given, only the name, number and help text.
    ''' </summary>
    <CommandLineArgument("SqlInput", 0S, "Path to Sql script or Sql-Statement to execute.")>
    Public Property Scriptfile As String

    <CommandLineArgument("Logfile", 1S, "Optional: Name of logfile.")>
    Public Property Logfile As String

    <CommandLineArgument("Server", "srv", 2S, "Name of SQLServer")>
    Public Property Server As String

    <CommandLineArgument("Database", "db", 3S, "Name of Spider- database")>
    Public Property Database As String

    ''' <summary>
    ''' The help text spans two lines, joined with vbCrLf.
    ''' </summary>
    <CommandLineArgument("User", "uid", 4S, "Database user" & vbCrLf &
         "If not specified, integrated security will be used.")>
    Public Property User As String

    <CommandLineArgument("Password", "pw", 5S, "Database password")>
    Public Property Password As String

    <CommandLineArgument("Break at first error", "b", 6S, "If specified, the execution will stop at the first error.")>
    Public Property BreakAtFirstError As Boolean

    <CommandLineArgument("filename", "csv", 7S, "Write output to csv- file(s).")>
    Public Property CsvFile As String

    <CommandLineArgument("csvheader", "csvh", 8S, "If specified, the names of the columns are written in the first line of a csv-file.")>
    Public Property CsvHeader As Boolean

    ''' <summary>
    ''' Numbering jumps from 8 to 10 here, and no property uses 9.
    ''' </summary>
    <CommandLineArgument("scalar", "scalar", 10S, "If specified, the first result from the first given Sql-statement will be written to stdout.")>
    Public Property Scalar As Boolean

    ''' <summary>
    ''' EncodingName holds only the encoding's name, as a string.
    ''' </summary>
    <CommandLineArgument("encoding", "enc", 11S, "Name of encoding to be used for log or csv files. If not specified, utf-8 will be used." & vbCrLf &
                         "Valid values: 'utf-8', 'utf-16', 'windows-1252', ...")>
    Public Property EncodingName As String

End Class
