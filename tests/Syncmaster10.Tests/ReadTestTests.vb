<TestFixture>
Public Class ReadTestTests

    ''' <summary>
    ''' Reads one subitem per row in list order, so the asserts also check the sort order.
    ''' </summary>
    Private Shared Function Column(list As ListView, index As Integer) As String()
        Return list.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(index).Text).ToArray()
    End Function

    <Test>
    Public Sub ReadTestShowsLiveBookingsAndFilteredEventsInStartOrder()
        Dim mailbox As String = GraphStandIn.NewMailbox()
        Dim s As New Scenario("[VisaLog]=1, [VisaPrg]=1, [KatExcept]='Fika;Semester'")
        s.AddDatabase("PlanA", "ANNA;" & mailbox)
        s.Exec("PlanA", "INSERT INTO [tblFilter] ([Filternr],[Filternamn]) VALUES (1,'Semester')", "INSERT INTO [tblUppdrag] ([PostID],[Offert]) VALUES (9,1)")
        Dim day As Date = Today.AddDays(7)
        ' Of the six bookings, only Utbildning and Montage are expected to remain. Filter 1 is
        ' named Semester, which KatExcept excludes. The preliminary, offer and deleted bookings
        ' are dropped too, and booking 6 counts as an offer through tblUppdrag row 9.
        s.AddBooking("PlanA", "ANNA", 4, "Ledig", day, day, extra:="[Filter]=1")
        s.AddBooking("PlanA", "ANNA", 5, "Preliminär", day, day, extra:="[PrelBokad]=1")
        s.AddBooking("PlanA", "ANNA", 6, "Offert", day, day, extra:="[Uppref]=9")
        ' The values 800 and 1200 are expected to read as a start at 08:00, shown with its time,
        ' while a booking without times shows the bare date.
        s.AddBooking("PlanA", "ANNA", 1, "Montage", day.AddDays(2), day.AddDays(2), 800, 1200)
        s.AddBooking("PlanA", "ANNA", 2, "Utbildning", day, day.AddDays(1))
        s.AddBooking("PlanA", "ANNA", 3, "Borttagen", day, day, extra:="[Deleted]=1")
        ' The private, abroad and recurring events are expected to be left out, and the all-day
        ' Konferens shows as a bare date.
        s.PostEvent(mailbox, "Privat", day.AddHours(9), day.AddHours(10), isPrivate:=True)
        s.PostEvent(mailbox, "Resa", day.AddHours(11), day.AddHours(12), location:="Sverige")
        s.PostEvent(mailbox, "Möte", day.AddDays(3).AddHours(13), day.AddDays(3).AddHours(14))
        s.PostEvent(mailbox, "Veckomöte", day.AddHours(15), day.AddHours(16), seriesMasterId:="series-1")
        s.PostEvent(mailbox, "Konferens", day.AddDays(1), day.AddDays(2), allDay:=True)
        s.Bootstrap()
        s.Form.Show()
        Try
            s.Form.cboUsers.SelectedIndex = 1
            s.Form.BtnCheck.PerformClick()
            Assert.That(Column(s.Form.ListEP, 5), [Is].EqualTo({"Utbildning", "Montage"}))
            Assert.That(Column(s.Form.ListEP, 1), [Is].EqualTo({day.ToString("yyyy-MM-dd"), day.AddDays(2).ToString("yyyy-MM-dd 08:00:00")}))
            Assert.That(Column(s.Form.ListMS, 4), [Is].EqualTo({"Konferens", "Möte"}))
            Assert.That(Column(s.Form.ListMS, 1), [Is].EqualTo({day.AddDays(1).ToString("yyyy-MM-dd"), day.AddDays(3).ToString("yyyy-MM-dd 13:00:00")}))
            Assert.That({s.Form.lblCntSQL.Text, s.Form.lblCntExchange.Text}, [Is].EqualTo({"2", "2"}))
            StringAssert.Contains("Read data from Exchange", s.StatusFile("LogSynk.TXT"))
            Assert.That(s.StatusFile("ERR_SM.TXT"), [Is].Empty)
        Finally
            s.Form.Close()
        End Try
    End Sub

    <Test>
    Public Sub UnknownMailboxGivesAnEmptyListAndAnError()
        Dim s As New Scenario()
        s.AddDatabase("PlanA", "ANNA;nobody@example.com")
        s.Bootstrap()
        s.Form.Show()
        Try
            s.Form.cboUsers.SelectedIndex = 1
            s.Form.BtnCheck.PerformClick()
            Assert.That(s.Form.ListMS.Items.Count, [Is].EqualTo(0))
            StringAssert.Contains("ReadAppointmentAsync", s.StatusFile("ERR_SM.TXT"))
        Finally
            s.Form.Close()
        End Try
    End Sub

    <Test>
    Public Sub CalendarReadFiltersByCategoryAndHoliday()
        Dim mailbox As String = GraphStandIn.NewMailbox()
        Dim s As New Scenario()
        Dim day As Date = Today.AddDays(3)
        s.PostEvent(mailbox, "Helg", day.AddHours(8), day.AddHours(9), categories:={"Helgdagar"})
        s.PostEvent(mailbox, "Synkad", day.AddHours(10), day.AddHours(11), categories:={"Sync"})
        s.PostEvent(mailbox, "Vanlig", day.AddHours(12), day.AddHours(13), location:="Kontoret i Sweden")
        s.PostEvent(mailbox, "Annan", day.AddHours(14), day.AddHours(15))
        ' Ten more make a second page, read through @odata.nextLink.
        For i As Integer = 1 To 10
            s.PostEvent(mailbox, "Dag " & i, day.AddDays(i).AddHours(8), day.AddDays(i).AddHours(9))
        Next
        s.Bootstrap()
        gsSynka.ExchangeID = mailbox
        Settings.KatSynka = ""
        ' The fourteen events span two pages of ten. Helg and Vanlig are expected to be dropped
        ' for the holiday category and the Sweden location, which leaves twelve.
        Assert.That(ProgramGraph.ReadAppointmentAsync().Select(Function(a) a.Subject),
                    [Is].EqualTo({"Synkad", "Annan"}.Concat(Enumerable.Range(1, 10).Select(Function(i) "Dag " & i))))
        ' Upper-case SYNC is expected to match the category Sync.
        Settings.KatSynka = "SYNC"
        Dim synced = ProgramGraph.ReadAppointmentAsync()
        Assert.That(synced.Select(Function(a) a.Subject), [Is].EqualTo({"Synkad"}))
        Assert.That(synced(0).Start.DateTime, [Is].EqualTo(day.AddHours(10)))
    End Sub

    <Test>
    Public Sub HtmlToTextKeepsLinesAndBulletsAndDropsScripts()
        Dim html As String = "<style>p{}</style><p>Hej&amp;v&auml;lkommen<br>till</p><div>m&ouml;tet</div><ul><li>ett</li><li>tv&aring;</li></ul><script>x()</script>"
        ' Entities are decoded, br, p and div ends become line breaks, and list items get a
        ' bullet. Style and script contents are dropped, and blank input gives an empty string.
        Assert.That(ProgramGraph.HtmlToText(html), [Is].EqualTo("Hej&välkommen" & vbCrLf & "till" & vbCrLf & "mötet" & vbCrLf & "• ett" & vbCrLf & "• två"))
        Assert.That(ProgramGraph.HtmlToText("  "), [Is].EqualTo(""))
    End Sub

End Class
