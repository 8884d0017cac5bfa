' These tests run the service against its SQL Server route store by launching SqlServer.exe under
' mono on a free port, backed by a fresh SQLite file. StartServer has to run first, because it
' creates the Routes table from Routes.sql. Only after that can Sql insert rows straight into the
' file. Settings points the service at that process, and Dispose ends the process and deletes the
' file.
Imports System.IO
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>The SQL Server route store, through the stand-in in stubs/SqlServer started as its own process.</summary>
Public Class SqlServerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own database file and
    ''' port.
    ''' </summary>
    Private ReadOnly DatabaseFile As String = Path.Combine(Path.GetTempPath(), "tsr-sql-" & Guid.NewGuid().ToString("N") & ".sqlite")
    Private ReadOnly Port As Integer = ServiceRun.FreePort()
    Private Server As Process

    Private Sub StartServer(Optional Schema As Boolean = True)
        ' The arguments are the executable path, the port, the database file, and the schema path.
        ' The schema path is empty when Schema is False, which leaves the database without a
        ' Routes table.
        Dim Info As New ProcessStartInfo("mono", String.Join(" ", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer.exe"), Port, DatabaseFile, If(Schema, Path.Combine(ServiceRun.RepoRoot, "src", "Routes.sql"), "")))
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Server = Process.Start(Info)
        ' Reading the first output line blocks until the server reports it is listening, so no
        ' request goes out before then.
        Assert.StartsWith("Listening on", Server.StandardOutput.ReadLine())
    End Sub

    Private Function Sql(Statement As String) As String
        ' This opens the same SQLite file directly, without going through the server process.
        Using Connection As New SqliteConnection("Data Source=" & DatabaseFile)
            Connection.Open()
            Using Command As SqliteCommand = Connection.CreateCommand()
                Command.CommandText = Statement
                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    Dim Rows As New List(Of String)
                    While Reader.Read()
                        Rows.Add(Reader.GetString(0) & "|" & Reader.GetString(1) & "|" & Reader.GetString(2))
                    End While
                    Return String.Join(vbLf, Rows)
                End Using
            End Using
        End Using
    End Function

    Private Function Settings(Optional Extra As String = "") As String
        ' Extra comes first. SQL_Server takes the form host,port, so it targets the local process
        ' on its port.
        Return Extra & vbLf & "UseSQLServer=1" & vbLf & "SQL_Server=127.0.0.1," & Port & vbLf & "Username=sa" & vbLf & "Password=any"
    End Function

    <Fact>
    Public Sub InviteIsRoutedFromTheSqlTable()
        StartServer()
        ' The '77' row has an empty pattern, and its URI comes back as written for "7712". "12345"
        ' takes the longer '123' prefix, and ^123(\d)$ captures 4 from its first four digits.
        Sql("INSERT INTO Routes VALUES ('12', '^(\d+)$', 'sip:$1@short.test'), ('123', '^123(\d)$', 'sip:$1@long.test'), ('default', '^(.*)$', 'sip:$1@default.test'), ('77', '', 'sip:plain@plain.test')")
        ' An empty RouteLines leaves the SQL table as the only route source.
        Using Service As New ServiceRun(RouteLines:="", Database:=Settings())
            Assert.Contains("Contact: <sip:4@long.test>", Service.Invite("12345"))
            Assert.Contains("Contact: <sip:plain@plain.test>", Service.Invite("7712"))
            Assert.Contains("Contact: <sip:1299@short.test>", Service.Invite("1299"))
            ' The 'default' row is ignored here and is used only once EnableDefaultRoute=1 is set.
            Assert.StartsWith("SIP/2.0 404", Service.Invite("999"))
        End Using
        Using Service As New ServiceRun(RouteLines:="", Database:=Settings("EnableDefaultRoute=1"))
            Assert.Contains("Contact: <sip:999@default.test>", Service.Invite("999"))
        End Using
    End Sub

    <Fact>
    Public Sub RoutesPageManagesTheSqlTable()
        StartServer()
        Sql("INSERT INTO Routes VALUES ('12', '^(\d+)$', 'sip:$1@short.test'), ('77', '^(.*)$', 'sip:$1@seven.test')")
        Using Service As New ServiceRun(RouteLines:="", Database:=Settings())
            Service.Login()
            Dim Page As String = Service.Http("GET", "/Routes")
            Assert.Contains("Routes?pfx=12", Page)
            Assert.Contains("Routes?pfx=77", Page)
            ' Filtering with "7" keeps the 77 link and drops the 12 link.
            Page = Service.Http("POST", "/Routes", "Selection=7&Filter=Filter")
            Assert.Contains("Routes?pfx=77", Page)
            Assert.DoesNotContain("Routes?pfx=12", Page)

            Assert.Contains("Routing table has been updated.", Service.Http("POST", "/Routes", "Prefix=5555&RegEx=%5E%28.*%29%24&URI=sip%3A%241%40new.test&Save=Save"))
            Assert.Contains("5555|^(.*)$|sip:$1@new.test", Sql("SELECT * FROM Routes WHERE Prefix = '5555'"))
            Assert.Contains("Routing table has been updated.", Service.Http("POST", "/Routes", "Prefix=5555&RegEx=%5E%28.*%29%24&URI=sip%3A%241%40changed.test&Save=Save"))
            ' Saving the same prefix again updates the row in place, and Assert.Equal shows that
            ' exactly one row remains.
            Assert.Equal("5555|^(.*)$|sip:$1@changed.test", Sql("SELECT * FROM Routes WHERE Prefix = '5555'"))
            ' The change takes effect without a restart. The reply carries 5555, not 555512,
            ' because the pattern sees only the first four digits.
            Assert.Contains("Contact: <sip:5555@changed.test>", Service.Invite("555512"))

            Assert.Contains("Route entry for prefix '5555' deleted.", Service.Http("GET", "/Routes?pdx=5555"))
            Assert.Equal("", Sql("SELECT * FROM Routes WHERE Prefix = '5555'"))
            ' A second delete of the same prefix fails because the row is already gone.
            Assert.Contains("Route entry for prefix '5555' could not be deleted.", Service.Http("GET", "/Routes?pdx=5555"))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsSaveKeepsSqlModeAndTheDefaultRoute()
        StartServer()
        Sql("INSERT INTO Routes VALUES ('default', '^(.*)$', 'sip:$1@default.test')")
        Using Service As New ServiceRun(RouteLines:="", Database:=Settings("EnableDefaultRoute=1"))
            Service.Login()
            ' The posted form has no SQL fields. Routing through the default row after the restart
            ' shows that the save kept SQL mode and EnableDefaultRoute.
            Assert.Contains("Setting changes saved", Service.Http("POST", "/Settings", "ListenPort=" & Service.SipPort & "&Logging=1&StartupMode=Automatic&HTTPServerPort=" & Service.HttpPort & "&HTTPServerPassword=TSRServer&Save=Save"))
            Service.Stop()
            Service.Start()
            Assert.Contains("Contact: <sip:999@default.test>", Service.Invite("999"))
        End Using
    End Sub

    <Fact>
    Public Sub StartReportsAMissingRoutesTable()
        ' Without the schema the Routes table does not exist. Start writes the failure to both the
        ' log and the event log.
        StartServer(Schema:=False)
        Using Service As New ServiceRun(RouteLines:="", Database:=Settings())
            Assert.Contains("SQL Server connection test failed: the Routes table could not be found.", Service.Log())
            Assert.Contains("SQL Server connection test failed: the Routes table could not be found.", Service.EventLog())
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Server stays Nothing if a test never started it. The process is killed before its
        ' database file is deleted.
        If Server IsNot Nothing Then Server.Kill()
        File.Delete(DatabaseFile)
    End Sub

End Class
