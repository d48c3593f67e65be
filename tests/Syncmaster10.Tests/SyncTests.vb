<TestFixture>
Public Class SyncTests

    Private Shared Function Rows(s As Scenario, db As String, sql As String) As List(Of Object())
        Return s.Query(db, sql)
    End Function

    <Test>
    Public Sub StartSyncForAllUsers()
        Dim anna As String = GraphStandIn.NewMailbox(), bo As String = GraphStandIn.NewMailbox()
        Dim s As New Scenario()
        s.AddDatabase("PlanA", "ANNA;" & anna, "BO;" & bo)
        s.Exec("PlanA", Scenario.CalendarTable("PROJ"), "INSERT INTO [Kopplade] ([TabellID]) VALUES ('PROJ')", "INSERT INTO [tblUppdrag] ([PostID],[UppdragTxt],[Tabell]) VALUES (7,'1234 Skolan','PROJ')")
        Dim day As Date = Today.AddDays(7)
        s.AddBooking("PlanA", "ANNA", 1, "Montage", day, day, 800, 1200)
        s.PostEvent(anna, "Kundbesök", day.AddDays(1).AddHours(13), day.AddDays(1).AddHours(15))
        s.PostEvent(bo, "Skolbesök", day.AddDays(2).AddHours(9), day.AddDays(2).AddHours(10), location:="1234 Skolan")
        s.Bootstrap()
        s.Form.Show()
        Try
            s.Form.BtnStart.PerformClick()
            Dim annaEvents = s.Events(anna)
            Dim montage = annaEvents.Single(Function(e) e.Subject = "Montage")
            Assert.That(s.Query("PlanA", "SELECT [EventID] FROM [ANNA] WHERE [PostID]=1")(0)(0), [Is].EqualTo(montage.Id))
            Dim kund = s.Query("PlanA", "SELECT [Text],[Created],[EventID],[Startkl],[Slutkl] FROM [ANNA] WHERE [PostID]=2")
            Assert.That(kund(0), [Is].EqualTo({"Kundbesök", "Sync", annaEvents.Single(Function(e) e.Subject = "Kundbesök").Id, 1300, 1500}))
            Dim skol = s.Query("PlanA", "SELECT [Text],[EventID],[Resurser],[Uppref] FROM [PROJ]")
            Assert.That(skol(0), [Is].EqualTo({"Skolbesök", ";BO:" & s.Events(bo)(0).Id & ";", ";BO;", 7}))
            Dim last As String = s.StatusFile("loglast.txt")
            StringAssert.StartsWith(ChrW(&HFEFF) & "ANNA;", last)
            StringAssert.Contains(vbLf & "BO;", last)
            StringAssert.EndsWith("COMPLETED" & vbCrLf, last)
            Assert.That(s.Form.ListView3.Items.Count, [Is].EqualTo(2))

            s.Form.BtnStart.PerformClick()
            Dim log As String() = s.StatusFile("LogSynk.TXT").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim results = log.Where(Function(l) l.Contains("Result:")).Select(Function(l) l.Substring(l.IndexOf("Result:"))).ToArray()
            Assert.That(results.Skip(2), [Is].EqualTo({"Result:   ADD=0   MOD=0   DEL=0", "Result:   ADD=0   MOD=0   DEL=0"}))
            Assert.That(s.StatusFile("ERR_SM.TXT"), [Is].Empty)
        Finally
            s.Form.Close()
        End Try
    End Sub

End Class
