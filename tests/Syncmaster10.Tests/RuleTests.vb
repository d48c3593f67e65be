''' <summary>
''' Rules that the sync rests on: working-time minutes for pulled events, and the ";USER:id;"
''' pairs that linked bookings keep in EventID.
''' </summary>
<TestFixture>
Public Class RuleTests

    ''' <summary>
    ''' Fixes the working-time globals and the weekend value before each test, so that no result
    ''' depends on what an earlier test left in these shared settings.
    ''' </summary>
    <SetUp>
    Public Sub WorkingDay()
        Settings.ArbTidStart = 16
        Settings.ArbTidSlut = 34
        Settings.TimPerDag = 8
        Person.Helg = 0
    End Sub

    <Test>
    Public Sub WorkingMinutesCountOnlyWorkingHoursOnWeekdays()
        Dim monday As Date = #2026-12-14#
        Assert.That(BeräknaMinuter(monday.AddHours(15), monday.AddDays(1).AddHours(10)), [Is].EqualTo(240))
        ' Friday 15:00 to Monday 10:00 gives the same 240 as Monday to Tuesday, so the weekend
        ' days in between add no minutes.
        Assert.That(BeräknaMinuter(monday.AddDays(-3).AddHours(15), monday.AddHours(10)), [Is].EqualTo(240))
        Assert.That(HeladagenKl(monday.AddHours(8), monday.AddHours(17)), [Is].EqualTo(480))
        Assert.That(HeladagenKl(monday.AddHours(10), monday.AddHours(11.5)), [Is].EqualTo(90))
    End Sub

    <Test>
    Public Sub LinkedEventIDKeepsOnePairPerUser()
        gsSynka.User = "u1"
        gKeyID = "k9"
        Person.EventID = ";R2:abc;U1:old;"
        ' The user's pair is found under the uppercased name, and only its id is replaced. An
        ' existing pair keeps its place. Text before the first semicolon is dropped. An empty
        ' value or one without pairs gets just the new pair.
        Assert.That(SparaEntryIDKopplad(), [Is].EqualTo(";R2:abc;U1:k9;"))
        Person.EventID = ""
        Assert.That(SparaEntryIDKopplad(), [Is].EqualTo(";U1:k9;"))
        Person.EventID = "x;R2:abc;"
        Assert.That(SparaEntryIDKopplad(), [Is].EqualTo(";R2:abc;U1:k9;"))
        Person.EventID = "abc"
        Assert.That(SparaEntryIDKopplad(), [Is].EqualTo(";U1:k9;"))
        Person.EventID = ";"
        Assert.That(SparaEntryIDKopplad(), [Is].EqualTo(";U1:k9;"))
        Person.EventID = ";U1:k9;R2:abc;"
        Assert.That(SparaEntryIDKopplad(), [Is].EqualTo(";U1:k9;R2:abc;"))
    End Sub

End Class
