' Builds throwaway fixtures on disk and sets the program's globals for the sync tests. A data
' folder is a new temp folder with STATUS. A server is a folder of SQLite files, one per database
' name, each made from schema.sql, then changed through Exec and read through Query, which open a
' new connection per call. Scenario ties these together: its constructor creates master and resets
' the program's globals, AddDatabase, AddBooking and PostEvent seed both sides, and Bootstrap
' loads settings and data through Program's private methods. After that, the form's button or
' RunUnattended runs the sync.
Imports System.IO
Imports Mono.Data.Sqlite

''' <summary>
''' Folders and databases for the tests: a data folder with its STATUS subfolder, and a server
''' folder for the SQL Server stand-in whose databases are made from src/Database/schema.sql.
''' </summary>
Public Module TestData

    Public Function NewDataFolder() As String
        ' The GUID in N format gives each call its own folder, so tests do not share status files
        ' or databases.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "sm10-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "STATUS"))
        ' The program writes to both STATUS and status; on Linux the one is a link to the other.
        Process.Start("ln", "-s STATUS " & Path.Combine(dir, "status")).WaitForExit()
        Return dir
    End Function

    Public Function Schema() As String
        Return File.ReadAllText(Path.Combine(TestContext.CurrentContext.TestDirectory, "Database", "schema.sql"))
    End Function

    ''' <summary>Creates server\database.db from the schema, then runs the extra SQL.</summary>
    Public Sub CreateDatabase(server As String, database As String, ParamArray sql As String())
        ' The schema goes in first, as one command text, so the extra statements can use its
        ' tables.
        Exec(server, database, {Schema()}.Concat(sql).ToArray())
    End Sub

    Public Sub Exec(server As String, database As String, ParamArray sql As String())
        ' A new connection per call, so nothing is held between calls. Opening creates
        ' server\database.db if it is missing, and WAL mode lets readers run while another
        ' connection writes.
        Using c As New SqliteConnection("Data Source=" & Path.Combine(server, database & ".db") & ";Journal Mode=WAL")
            c.Open()
            ' Statements run in order without a transaction. A failing statement throws, the rest
            ' are skipped, and the earlier ones stay applied.
            For Each statement As String In sql
                Using cmd As SqliteCommand = c.CreateCommand()
                    cmd.CommandText = statement
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Public Function Query(server As String, database As String, sql As String) As List(Of Object())
        Dim rows As New List(Of Object())
        Using c As New SqliteConnection("Data Source=" & Path.Combine(server, database & ".db") & ";Journal Mode=WAL")
            c.Open()
            Using cmd As SqliteCommand = c.CreateCommand()
                cmd.CommandText = sql
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    While r.Read()
                        ' Each row becomes an array in column order, with DBNull.Value for NULL
                        ' columns.
                        Dim values(r.FieldCount - 1) As Object
                        r.GetValues(values)
                        rows.Add(values)
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function

End Module

''' <summary>
''' One try of the program behind the licence check: a data folder, a server folder with master
''' and planning databases, and the Graph stand-in, with the globals that ReadFromINI and a valid
''' licence leave. No licence file is made.
''' </summary>
Public Class Scenario
    ''' <summary>
    ''' Field initialisers run before the constructor body, so the data folder exists and the server
    ''' path is known when New creates the server folder.
    ''' </summary>
    Public ReadOnly Data As String = TestData.NewDataFolder()
    Public ReadOnly Server As String = Path.Combine(Data, "server")

    ''' <summary>
    ''' The settings string is pasted into the SET clause, so it must be valid "[Column]=value"
    ''' pairs.
    ''' </summary>
    Public Sub New(Optional settings As String = "[VisaLog]=1, [VisaPrg]=1")
        Directory.CreateDirectory(Server)
        TestData.CreateDatabase(Server, "master",
            "INSERT INTO [tblSetSynk] ([ClientID],[TenantID],[ClientSecret]) VALUES ('client-1','tenant-1','secret-1')",
            "UPDATE [tblSetSynk] SET " & settings)
        ' Setting the My.Forms entry to Nothing makes the next Form access create a new Form1, so
        ' no test sees an earlier test's controls.
        Global.Syncmaster10.My.MyProject.Forms.Form1 = Nothing
        Global1.gsPathData = Data
        Global1.gsPathDB = Data & "\Databas"
        Global1.gsDBConn = New Structur.DBConnType With {.Servername = Server, .Authentication = 0}
        Global1.gsGraphURL = GraphStandIn.BaseUrl
        Global1.gsDBList = Nothing
        Global1.Settings = Nothing
        Global1.OneUserOnly = False
        ' A valid licence with NoTab 50, so the licence count stops a run only when a test lowers
        ' it.
        Global1.Licens = New Structur.LicensType With {.Valid = True, .SyncPrg = True, .NoTab = 50, .Datum = Today.AddYears(1), .Kund = "Test"}
    End Sub

    ''' <summary>A planning database listed in tblDBSynk, with the given users synced.</summary>
    Public Sub AddDatabase(name As String, ParamArray users As String())
        ' tblKalender is dropped, and each user gets a calendar table of their own built from the
        ' same definition. The user's tblEpost row gets PostID i+1, the table name, the mailbox
        ' and Sync=1.
        Dim sql As New List(Of String) From {"DROP TABLE [tblKalender]"}
        For i As Integer = 0 To users.Length - 1
            Dim user As String() = users(i).Split(";"c)
            sql.Add($"INSERT INTO [tblEpost] ([PostID],[Tabell],[Exchange],[Sync]) VALUES ({i + 1},'{user(0)}','{user(1)}',1)")
            sql.Add(CalendarTable(user(0)))
        Next
        TestData.CreateDatabase(Server, name, sql.ToArray())
        Exec("master", $"INSERT INTO [tblDBSynk] ([Databas]) VALUES ('{name}')")
    End Sub

    Public Shared Function CalendarTable(name As String) As String
        Dim sql As String = TestData.Schema()
        ' Takes the schema text from that CREATE TABLE to the end and renames each [tblKalender]
        ' in it. If that text is missing, IndexOf gives -1 and Substring throws.
        Return sql.Substring(sql.IndexOf("CREATE TABLE [tblKalender]")).Replace("[tblKalender]", "[" & name & "]")
    End Function

    Public Sub Exec(database As String, ParamArray sql As String())
        TestData.Exec(Server, database, sql)
    End Sub

    Public Function Query(database As String, sql As String) As List(Of Object())
        Return TestData.Query(Server, database, sql)
    End Function

    Public Function StatusFile(name As String) As String
        Dim file As String = Path.Combine(Data, "STATUS", name)
        ' A missing file reads as "", so Is.Empty checks on ERR_SM.TXT also pass when the program
        ' never wrote one.
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    ''' <summary>What Program.Bootstrap does once the licence check has passed.</summary>
    Public Sub Bootstrap()
        ' Program's setup methods are private, so they are found by name. If one is renamed,
        ' GetMethod returns Nothing and Invoke throws a NullReferenceException.
        Dim program As Type = GetType(Global1).Assembly.GetType("Syncmaster10.Program")
        ' Counters and status are reset, since these globals otherwise keep an earlier test's
        ' values.
        Felkod = 0
        MemStatus = "0"
        giBehörighet = 4
        cnt = 0
        cntErr = 0
        cntSynkTab = 0
        LogStart = Date.Now
        program.GetMethod("LoadEPSettings", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing)
        program.GetMethod("LoadData", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing)
        ' The sync window starts one month before today and spans SyncDuration+1 months: with
        ' SyncDuration 3, it ends three months after today.
        DateFrom = DateAdd("m", -1, Today)
        DateTo = DateAdd("m", Settings.SyncDuration + 1, DateFrom)
    End Sub

    ''' <summary>A booking row in a calendar table; extra is more "[Column]=value" pairs.</summary>
    Public Sub AddBooking(database As String, table As String, postId As Integer, text As String, start As Date, slut As Date,
                          Optional startkl As Integer = 0, Optional slutkl As Integer = 0, Optional extra As String = "")
        Exec(database, $"INSERT INTO [{table}] ([PostID],[Text],[Startdatum],[Slutdatum],[Startkl],[Slutkl],[Created],[CreatedTime]) VALUES " &
                       $"({postId},'{text}','{start:yyyy-MM-dd}','{slut:yyyy-MM-dd}',{startkl},{slutkl},'PLAN','{Now.AddDays(-1):yyyy-MM-dd HH:mm:ss}')")
        If extra <> "" Then Exec(database, $"UPDATE [{table}] SET {extra} WHERE [PostID]={postId}")
    End Sub

    ''' <summary>Creates an event in a mailbox through the program's own Graph client.</summary>
    Public Function PostEvent(mailbox As String, subject As String, start As Date, slut As Date, Optional allDay As Boolean = False,
                              Optional location As String = "", Optional isPrivate As Boolean = False, Optional categories As String() = Nothing, Optional body As String = "",
                              Optional seriesMasterId As String = Nothing) As String
        ' Start and end are sent as local wall-clock text with the zone name "W. Europe Standard
        ' Time", and a null categories array becomes an empty list.
        Dim e As New Microsoft.Graph.Models.Event With {
            .Subject = subject, .IsAllDay = allDay,
            .Start = New Microsoft.Graph.Models.DateTimeTimeZone With {.DateTime = start.ToString("yyyy-MM-ddTHH:mm:ss"), .TimeZone = "W. Europe Standard Time"},
            .End = New Microsoft.Graph.Models.DateTimeTimeZone With {.DateTime = slut.ToString("yyyy-MM-ddTHH:mm:ss"), .TimeZone = "W. Europe Standard Time"},
            .Location = New Microsoft.Graph.Models.Location With {.DisplayName = location},
            .Categories = If(categories, New String() {}).ToList(), .SeriesMasterId = seriesMasterId,
            .Body = New Microsoft.Graph.Models.ItemBody With {.ContentType = Microsoft.Graph.Models.BodyType.Text, .Content = body},
            .Sensitivity = If(isPrivate, Microsoft.Graph.Models.Sensitivity.Private, Microsoft.Graph.Models.Sensitivity.Normal)}
        Return Calendar().Users(mailbox).Events.PostAsync(e).GetAwaiter().GetResult().Id
    End Function

    ''' <summary>A Graph client of the test's own, as a user's calendar client.</summary>
    Public Shared Function Calendar() As Microsoft.Graph.GraphServiceClient
        Return New Microsoft.Graph.GraphServiceClient(New Azure.Identity.ClientSecretCredential("tenant", "client", "secret"), {"https://graph.microsoft.com/.default"}, GraphStandIn.BaseUrl)
    End Function

    Public Function Events(mailbox As String) As List(Of Microsoft.Graph.Models.Event)
        Return Calendar().Users(mailbox).Events.GetAsync().GetAwaiter().GetResult().Value
    End Function

    ''' <summary>Program.Main's path when VisaPrg is 0, after Bootstrap.</summary>
    Public Sub RunUnattended()
        ' gsDBList must hold at least one name: the first entry is selected and becomes gsSchema.
        With Form.cboDatabas.Items
            .Clear()
            For i As Integer = 0 To gsDBList.Count - 1
                .Add(gsDBList(i))
            Next
            Form.cboDatabas.SelectedIndex = 0
            gsSchema = gsDBList(0)
        End With
        ' Working hours come from tblSetup through HämtaSetup16, and TimPerDag is fixed at 8. All
        ' three are set before StartSynk runs, with the form never shown.
        Settings.ArbTidStart = HämtaSetup16("ArbTidStart")
        Settings.ArbTidSlut = HämtaSetup16("ArbTidSlut")
        Settings.TimPerDag = 8
        Dim service As New SyncService
        service.StartSynk()
    End Sub

    Public ReadOnly Property Form As Form1
        Get
            ' Read on each access, so after the constructor clears Form1, the first use creates a
            ' new form.
            Return Global.Syncmaster10.My.MyProject.Forms.Form1
        End Get
    End Property
End Class
