''' <summary>
''' Starts the SQL Server stand-in from stubs/ on a free port with a data folder of its own for the
''' tests that run SQL, and stops it when they are done.
''' </summary>
Public Class StandIn : Implements IDisposable
    Public Const User As String = "tester"
    Public Const Password As String = "Secret1"
    Public ReadOnly Port As Integer
    Private ReadOnly m_dataFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private ReadOnly m_process As Process

    Public Sub New()
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        ' Built beside the tests, in the same configuration: tests/bin/CONFIGURATION/net48/
        Dim bin As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Dim stub As String = IO.Path.Combine(bin.Parent.Parent.Parent.Parent.FullName, "stubs", "bin", bin.Parent.Name, "net10.0", "SqlServerStandIn.dll")
        Dim start As New ProcessStartInfo("dotnet", String.Format("""{0}"" {1} ""{2}"" {3} {4}", stub, Port, m_dataFolder, User, Password))
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        m_process = Process.Start(start)
        ' It says so once it listens.
        m_process.StandardOutput.ReadLine()
    End Sub

    ''' <summary>
    ''' The arguments of a run: the given ones, then server, database and login.
    ''' </summary>
    Public Function Arguments(ParamArray given As String()) As String()
        Return given.Concat({"/srv:127.0.0.1," & Port, "/db:tests", "/uid:" & User, "/pw:" & Password}).ToArray()
    End Function

    Public ReadOnly Property ConnectionString As String
        Get
            Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog=tests;User ID={1};Password={2}", Port, User, Password)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        m_process.Kill()
        m_process.WaitForExit()
        IO.Directory.Delete(m_dataFolder, True)
    End Sub
End Class

<CollectionDefinition("StandIn")>
Public Class StandInCollection : Implements ICollectionFixture(Of StandIn)
End Class
