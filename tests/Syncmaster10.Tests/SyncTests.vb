''' <summary>
''' Runs whole syncs end to end against SQLite planning databases and GraphStandIn mailboxes, then
''' checks both sides: event subjects and ids in the mailboxes, rows and EventID values in the
''' calendar tables, and the files in STATUS. Each test builds a Scenario, seeds bookings with
''' AddBooking and events with PostEvent, then calls Bootstrap and either clicks BtnStart on the
''' shown form or calls RunUnattended. Paired seeds bookings that are already linked to events. Sync
''' wraps a single button run and closes the form in Finally, so a failing run does not leave the
''' form open.
''' </summary>
<TestFixture>
Public Class SyncTests

    <Test>
    Public Sub StartSyncForAllUsers()
        Dim anna As String = GraphStandIn.NewMailbox(), bo As String = GraphStandIn.NewMailbox()
        Dim s As New Scenario()
        s.AddDatabase("PlanA", "ANNA;" & anna, "BO;" & bo)
        ' PROJ becomes a linked calendar table, and assignment 7 ("1234 Skolan") is what the
        ' second user's events are matched to. An event whose location equals that text and one
        ' whose location equals just its leading "1234" both land in PROJ with Uppref 7.
        s.Exec("PlanA", Scenario.CalendarTable("PROJ"), "INSERT INTO [Kopplade] ([TabellID]) VALUES ('PROJ')", "INSERT INTO [tblUppdrag] ([PostID],[UppdragTxt],[Tabell]) VALUES (7,'1234 Skolan','PROJ')")
        Dim day As Date = Today.AddDays(7)
        ' Startkl and Slutkl hold times as hhmm numbers. This booking runs 08:00–12:00, and the
        ' event pulled below at 13:00–15:00 comes back as 1300 and 1500.
        s.AddBooking("PlanA", "ANNA", 1, "Montage", day, day, 800, 1200)
        s.PostEvent(anna, "Kundbesök", day.AddDays(1).AddHours(13), day.AddDays(1).AddHours(15))
        s.PostEvent(bo, "Skolbesök", day.AddDays(2).AddHours(9), day.AddDays(2).AddHours(10), location:="1234 Skolan")
        s.PostEvent(bo, "Skolmöte", day.AddDays(3).AddHours(9), day.AddDays(3).AddHours(10), location:="1234")
        s.Bootstrap()
        s.Form.Show()
        Try
            s.Form.BtnStart.PerformClick()
            Dim annaEvents = s.Events(anna)
            Dim montage = annaEvents.Single(Function(e) e.Subject = "Montage")
            Assert.That(s.Query("PlanA", "SELECT [EventID] FROM [ANNA] WHERE [PostID]=1")(0)(0), [Is].EqualTo(montage.Id))
            Assert.That(montage.ShowAs, [Is].EqualTo(Microsoft.Graph.Models.FreeBusyStatus.Free))
            Dim kund = s.Query("PlanA", "SELECT [Text],[Created],[EventID],[Startkl],[Slutkl] FROM [ANNA] WHERE [PostID]=2")
            ' A pulled event becomes a new row with the next PostID, Created set to "Sync" and the
            ' event's id in EventID.
            Assert.That(kund(0), [Is].EqualTo({"Kundbesök", "Sync", annaEvents.Single(Function(e) e.Subject = "Kundbesök").Id, 1300, 1500}))
            Dim skol = s.Query("PlanA", "SELECT [Text],[EventID],[Resurser],[Uppref] FROM [PROJ] ORDER BY [PostID]")
            Assert.That(skol(0), [Is].EqualTo({"Skolbesök", ";BO:" & s.Events(bo)(0).Id & ";", ";BO;", 7}))
            Assert.That(skol(1), [Is].EqualTo({"Skolmöte", ";BO:" & s.Events(bo)(1).Id & ";", ";BO;", 7}))
            ' After a push, LastModTime holds the event's LastModifiedDateTime converted to local
            ' time, within one second.
            Assert.That(CDate(s.Query("PlanA", "SELECT [LastModTime] FROM [ANNA] WHERE [PostID]=1")(0)(0)), [Is].EqualTo(montage.LastModifiedDateTime.Value.LocalDateTime).Within(1).Seconds)
            Dim last As String = s.StatusFile("loglast.txt")
            ' loglast.txt starts with a byte order mark, has one line per synced user in order,
            ' and ends with a COMPLETED line.
            StringAssert.StartsWith(ChrW(&HFEFF) & "ANNA;", last)
            StringAssert.Contains(vbLf & "BO;", last)
            StringAssert.EndsWith("COMPLETED" & vbCrLf, last)
            Assert.That(s.Form.ListView3.Items.Count, [Is].EqualTo(2))
            StringAssert.EndsWith(";2;0;0;2" & vbCrLf, s.StatusFile("logall.txt"))

            ' A second run on the same state. LogSynk.TXT keeps the lines of both runs, so the
            ' first two results come from the first run and the last two come from this one. The
            ' first run added one push and one pull for the first user and two pulls for the
            ' second user; this run finds nothing left to add.
            s.Form.BtnStart.PerformClick()
            Dim log As String() = s.StatusFile("LogSynk.TXT").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim results = log.Where(Function(l) l.Contains("Result:")).Select(Function(l) l.Substring(l.IndexOf("Result:"))).ToArray()
            Assert.That(results, [Is].EqualTo({"Result:   ADD=2   MOD=0   DEL=0", "Result:   ADD=2   MOD=0   DEL=0",
                                               "Result:   ADD=0   MOD=0   DEL=0", "Result:   ADD=0   MOD=0   DEL=0"}))
            Assert.That(s.StatusFile("ERR_SM.TXT"), [Is].Empty)
        Finally
            s.Form.Close()
        End Try
    End Sub

    ''' <summary>A user whose bookings are already paired with events, as a first sync leaves them.</summary>
    Private Shared Function Paired(s As Scenario, mailbox As String, day As Date, ParamArray bookings As String()) As String()
        Dim ids As New List(Of String)
        For i As Integer = 0 To bookings.Length - 1
            ' Each entry has the form "event subject|booking text|LastModTime", with an optional
            ' fourth part of extra SET pairs. Entry i goes to day i at 08:00–10:00 as PostID i+1.
            Dim b As String() = bookings(i).Split("|"c)
            Dim id As String = s.PostEvent(mailbox, b(0), day.AddDays(i).AddHours(8), day.AddDays(i).AddHours(10))
            s.AddBooking("PlanA", "ANNA", i + 1, b(1), day.AddDays(i), day.AddDays(i), 800, 1000,
                         $"[EventID]='{id}',[LastModified]='PLAN',[LastModTime]='{b(2)}'" & If(b.Length > 3, "," & b(3), ""))
            ids.Add(id)
        Next
        Return ids.ToArray()
    End Function

    Private Shared Sub Sync(s As Scenario)
        s.Bootstrap()
        s.Form.Show()
        Try
            s.Form.BtnStart.PerformClick()
        Finally
            s.Form.Close()
        End Try
    End Sub

    <Test>
    Public Sub ChangedPairIsPushedOrPulledByTimestampAndPlanModify()
        Dim anna As String = GraphStandIn.NewMailbox()
        Dim s As New Scenario()
        s.AddDatabase("PlanA", "ANNA;" & anna)
        Dim day As Date = Today.AddDays(5)
        Dim later As String = Now.AddMinutes(5).ToString("yyyy-MM-dd HH:mm:ss"), earlier As String = Now.AddDays(-2).ToString("yyyy-MM-dd HH:mm:ss")
        ' Three pairs whose texts differ. The first booking is stamped five minutes ahead, so it
        ' is newer than its event and gets pushed. The second is two days old, so the event is
        ' newer and is pulled into the row. The third is old too, but PlanModify=1 pushes it
        ' anyway.
        Dim ids = Paired(s, anna, day, "Montage|Montage ny|" & later, "Städning ändrad|Städning|" & earlier, "Möte|Möte planerat|" & earlier & "|[PlanModify]=1")
        Sync(s)
        Dim subjects = s.Events(anna).ToDictionary(Function(e) e.Id, Function(e) e.Subject)
        Assert.That({subjects(ids(0)), subjects(ids(2))}, [Is].EqualTo({"Montage ny", "Möte planerat"}))
        ' The pulled row takes the event's subject and times, and LastModified becomes the user's
        ' table name.
        Assert.That(s.Query("PlanA", "SELECT [Text],[Startkl],[Slutkl],[LastModified] FROM [ANNA] WHERE [PostID]=2")(0), [Is].EqualTo({"Städning ändrad", 800, 1000, "ANNA"}))
        Assert.That(s.StatusFile("ERR_SM.TXT"), [Is].Empty)
        ' Called directly, UpdateAppointmentAsync returns the event's new LastModifiedDateTime in
        ' local time.
        Dim pushed As Date = Task.Run(Function() UpdateAppointmentAsync(ids(0))).GetAwaiter().GetResult()
        Assert.That(pushed, [Is].EqualTo(s.Events(anna).Single(Function(e) e.Id = ids(0)).LastModifiedDateTime.Value.LocalDateTime).Within(1).Seconds)
        ' An id with no event is logged to ERR_SM.TXT rather than thrown, since GetResult would
        ' rethrow an exception and fail the test.
        Task.Run(Function() UpdateAppointmentAsync("gone-1")).GetAwaiter().GetResult()
        StringAssert.Contains("Error update appointment", s.StatusFile("ERR_SM.TXT"))
    End Sub

    <Test>
    Public Sub DeletedAndVanishedPairsAreDeletedOrUnlinked()
        Dim anna As String = GraphStandIn.NewMailbox()
        Dim s As New Scenario("[VisaLog]=1, [VisaPrg]=1, [DelOutlook]=1")
        s.AddDatabase("PlanA", "ANNA;" & anna)
        s.Exec("PlanA", Scenario.CalendarTable("PROJ"), "INSERT INTO [Kopplade] ([TabellID]) VALUES ('PROJ')")
        Dim day As Date = Today.AddDays(4)
        Dim old As String = Now.AddDays(-2).ToString("yyyy-MM-dd HH:mm:ss")
        ' With DelOutlook set to 1, a booking marked Deleted takes its event with it, and a
        ' booking whose event has vanished is marked Deleted. A locked one (LåsDatum) only loses
        ' its EventID. A linked PROJ row whose only pair points to a vanished event loses both
        ' Resurser and EventID.
        Dim ids = Paired(s, anna, day, "Borttagen|Borttagen|" & old & "|[Deleted]=1", "Kvar|Kvar|" & old)
        s.AddBooking("PlanA", "ANNA", 3, "Försvunnen", day, day, 900, 1000, $"[EventID]='gone-1',[LastModified]='PLAN',[LastModTime]='{old}'")
        s.AddBooking("PlanA", "ANNA", 4, "Låst", day, day, 900, 1000, $"[EventID]='gone-2',[LåsDatum]=1,[LastModified]='PLAN',[LastModTime]='{old}'")
        s.AddBooking("PlanA", "PROJ", 1, "Projekt", day, day, 900, 1000, $"[Resurser]=';ANNA;',[EventID]=';ANNA:gone-3;',[LastModified]='PLAN',[LastModTime]='{old}'")
        Sync(s)
        Assert.That(s.Events(anna).Select(Function(e) e.Id), [Is].EqualTo({ids(1)}))
        Assert.That(s.Query("PlanA", "SELECT [Deleted] FROM [ANNA] WHERE [PostID]=3")(0)(0), [Is].True)
        Assert.That(s.Query("PlanA", "SELECT [EventID],[Deleted] FROM [ANNA] WHERE [PostID]=4")(0), [Is].EqualTo({"", False}))
        Assert.That(s.Query("PlanA", "SELECT [Resurser],[EventID] FROM [PROJ]")(0), [Is].EqualTo({"", ""}))
        Assert.That(s.StatusFile("ERR_SM.TXT"), [Is].Empty)
    End Sub

    <Test>
    Public Sub LinkedBookingReachesTheCalendarAndLeavesWithTheUser()
        Dim anna As String = GraphStandIn.NewMailbox()
        Dim s As New Scenario()
        ' The user's table is named in mixed case while Resurser lists it in uppercase, and the
        ' pair written back uses the uppercase name.
        s.AddDatabase("PlanA", "Anna;" & anna)
        s.Exec("PlanA", Scenario.CalendarTable("PROJ"), "INSERT INTO [Kopplade] ([TabellID]) VALUES ('PROJ')")
        Dim day As Date = Today.AddDays(6)
        s.PostEvent(anna, "Eget", day.AddHours(7), day.AddHours(8))
        ' Resurser names a user who is not synced in this database and whose pair must be kept,
        ' next to the synced user, who has no pair yet.
        s.AddBooking("PlanA", "PROJ", 1, "Projekt", day, day, 900, 1100, "[Resurser]=';BO;ANNA;',[EventID]=';BO:bo-1;'")
        Sync(s)
        Dim projekt = s.Events(anna).Single(Function(e) e.Subject = "Projekt")
        Assert.That(s.Query("PlanA", "SELECT [EventID] FROM [PROJ]")(0)(0), [Is].EqualTo(";BO:bo-1;ANNA:" & projekt.Id & ";"))

        ' Taking the user out of Resurser makes the next sync delete that event and drop only that
        ' user's pair.
        s.Exec("PlanA", "UPDATE [PROJ] SET [Resurser]=';BO;'")
        Sync(s)
        Assert.That(s.Events(anna).Select(Function(e) e.Subject), [Is].EqualTo({"Eget"}))
        Assert.That(s.Query("PlanA", "SELECT [EventID] FROM [PROJ]")(0)(0), [Is].EqualTo(";BO:bo-1;"))
        Assert.That(s.StatusFile("ERR_SM.TXT"), [Is].Empty)
    End Sub

    <Test>
    Public Sub StartSyncForTheSelectedUserOnly()
        Dim anna As String = GraphStandIn.NewMailbox(), bo As String = GraphStandIn.NewMailbox()
        Dim s As New Scenario()
        s.AddDatabase("PlanA", "ANNA;" & anna, "BO;" & bo)
        Dim day As Date = Today.AddDays(3)
        s.PostEvent(anna, "Anna", day.AddHours(8), day.AddHours(9))
        s.PostEvent(bo, "Bo", day.AddHours(8), day.AddHours(9))
        s.Bootstrap()
        s.Form.Show()
        Try
            ' Index 2 in cboUsers limits the run to the second user. The first user's table stays
            ' empty, and loglast.txt lists only the second user before COMPLETED.
            s.Form.cboUsers.SelectedIndex = 2
            s.Form.BtnStart.PerformClick()
            Assert.That(s.Form.lblCounter.Text, [Is].EqualTo("1 (2)"))
        Finally
            s.Form.Close()
        End Try
        Assert.That(s.Query("PlanA", "SELECT [Text] FROM [BO]").Select(Function(r) r(0)), [Is].EqualTo({"Bo"}))
        Assert.That(s.Query("PlanA", "SELECT COUNT(*) FROM [ANNA]")(0)(0), [Is].EqualTo(0))
        Assert.That(s.StatusFile("loglast.txt").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Split(";"c)(0).Trim(ChrW(&HFEFF))), [Is].EqualTo({"BO", "COMPLETED"}))
    End Sub

    <Test>
    Public Sub RunResumesAfterTheLastUserAndStopsAtTheLicenceCount()
        Dim users = Enumerable.Range(1, 4).Select(Function(i) GraphStandIn.NewMailbox()).ToArray()
        Dim s As New Scenario()
        s.AddDatabase("PlanA", "ANNA;" & users(0), "BO;" & users(1), "CARL;" & users(2), "DORA;" & users(3))
        Dim day As Date = Today.AddDays(3)
        For Each mailbox As String In users
            s.PostEvent(mailbox, "Kalender", day.AddHours(8), day.AddHours(9))
        Next
        ' A loglast.txt whose last user line names the first user and has no COMPLETED line, so
        ' the run resumes with the next user.
        IO.File.WriteAllText(IO.Path.Combine(s.Data, "STATUS", "loglast.txt"), "ANNA;2026-01-01 10:00:00;2026-01-01 10:00:01;00:00:01; 0;1;0;0;0" & vbCrLf)
        ' The count is inclusive: with 1, BO and CARL run and DORA does not.
        Licens.NoTab = 1
        Sync(s)
        Dim names = s.StatusFile("loglast.txt").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Split(";"c)(0))
        Assert.That(names, [Is].EqualTo({"ANNA", "BO", "CARL"}))
        ' The first user, already done, and the user past the licence count get no rows, while the
        ' third user's table holds its pulled event.
        Assert.That(s.Query("PlanA", "SELECT COUNT(*) FROM [DORA]")(0)(0), [Is].EqualTo(0))
        Assert.That(s.Query("PlanA", "SELECT COUNT(*) FROM [ANNA]")(0)(0), [Is].EqualTo(0))
        Assert.That(s.Query("PlanA", "SELECT COUNT(*) FROM [CARL]")(0)(0), [Is].EqualTo(1))
    End Sub

    <Test>
    Public Sub UnattendedRunSyncsWithoutTheWindowAndAddsMissingSetupColumns()
        Dim anna As String = GraphStandIn.NewMailbox()
        Dim s As New Scenario("[VisaLog]=1, [VisaPrg]=0")
        s.AddDatabase("PlanA", "ANNA;" & anna)
        ' tblSetup is rebuilt with only ArbTidStart, so the run must add ArbTidSlut. Extra is a
        ' table without EventID, and the run must add that column too.
        s.Exec("PlanA", "DROP TABLE [tblSetup]", "CREATE TABLE [tblSetup] ([ArbTidStart] SMALLINT NULL)", "INSERT INTO [tblSetup] ([ArbTidStart]) VALUES (16)",
               "CREATE VIEW [vEpost] AS SELECT * FROM [tblEpost]", "CREATE TABLE [Extra] ([PostID] INT)")
        Dim day As Date = Today.AddDays(3)
        s.PostEvent(anna, "Resa", day.AddHours(8), day.AddHours(9))
        ' A booking with no start or end time, pushed alongside the pulled event.
        s.AddBooking("PlanA", "ANNA", 1, "Montage", day.AddDays(1), day.AddDays(1))
        s.Bootstrap()
        s.RunUnattended()
        Assert.That(s.Form.Visible, [Is].False)
        Assert.That(Settings.ArbTidStart, [Is].EqualTo(16))
        Assert.That(s.Query("PlanA", "SELECT COUNT(*) FROM pragma_table_info('tblSetup') WHERE name='ArbTidSlut'")(0)(0), [Is].EqualTo(1))
        Assert.That(s.Query("PlanA", "SELECT COUNT(*) FROM pragma_table_info('Extra') WHERE name='EventID'")(0)(0), [Is].EqualTo(1))
        Assert.That(s.Events(anna).Select(Function(e) e.Subject).OrderBy(Function(x) x), [Is].EqualTo({"Montage", "Resa"}))
        Assert.That(s.Query("PlanA", "SELECT [Text] FROM [ANNA] ORDER BY [PostID]").Select(Function(r) r(0)), [Is].EqualTo({"Montage", "Resa"}))
        StringAssert.Contains("not visible", s.StatusFile("LogSynk.TXT"))
        StringAssert.EndsWith("COMPLETED" & vbCrLf, s.StatusFile("loglast.txt"))
    End Sub

    <Test>
    Public Sub NotesGetCustomerAndProjectDataWhenDataToNoteIsOn()
        Dim anna As String = GraphStandIn.NewMailbox()
        Dim s As New Scenario("[VisaLog]=1, [VisaPrg]=1, [DataToNote]=1, [DescToNote]=1")
        s.AddDatabase("PlanA", "ANNA;" & anna)
        ' Assignment 7 carries the project number, description and project leader 2, and customer
        ' 3 supplies the customer lines of the note.
        s.Exec("PlanA", "INSERT INTO [tblUppdrag] ([PostID],[UppdragTxt],[ProjektID],[Beskrivning],[ProjektPL]) VALUES (7,'1234 Skolan','P-1234','Nytt tak',2)",
               "INSERT INTO [tblProjektPL] ([PostID],[Namn]) VALUES (2,'Pia')",
               "INSERT INTO [tblKunder] ([PostID],[Kundnummer],[Kund],[Ort],[Adress2]) VALUES (3,'K-9','Skolan AB','Lund',NULL)")
        Dim day As Date = Today.AddDays(2)
        s.PostEvent(anna, "Annat", day.AddHours(7), day.AddHours(8))
        ' Planned is in minutes: 480 appears in the note as "Planerad tid: 8 h", after the
        ' booking's own Anteckning text and the [Kunddata] block.
        s.AddBooking("PlanA", "ANNA", 1, "Takbyte", day, day, 800, 1600, "[Anteckning]='Ta med stege',[Uppref]=7,[Kundref]=3,[Ordernr]='O-5',[Planned]=480")
        Sync(s)
        Dim note As String = s.Events(anna).Single(Function(e) e.Subject = "Takbyte").Body.Content
        ' Splitting with RemoveEmptyEntries means blank lines in the body are not checked, only
        ' the order and text of the other lines.
        Assert.That(note.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries),
                    [Is].EqualTo({"Ta med stege", "[Kunddata]", "Nytt tak", "Kundnr: K-9", "Kund: Skolan AB", "Adress: ", "Postadress:  Lund", "Kontakt: ",
                                  "Tel arb: ", "Order nr: O-5", "Projekt nr: P-1234", "Projekt: 1234 Skolan", "Projektledare: Pia", "Planerad tid: 8 h", "Info:"}))
        Assert.That(s.StatusFile("ERR_SM.TXT"), [Is].Empty)
    End Sub

End Class
