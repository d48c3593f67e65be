' Checks the start-up path against scenario databases: the settings and database list that
' Bootstrap loads, the window's user lists and check button, an unreachable server logged to
' ERR_SM.TXT rather than thrown, and HämtaSetup16 on a tblSetup that lacks the column.
Imports System.IO

<TestFixture>
Public Class DatabaseTests

    <Test>
    Public Sub SettingsLoadReadsTheDatabaseListAndEverySetting()
        ' Admin and AdminSynk are expected back as UserSynk and AliasSynk, and VisaLog=1 as
        ' LogOutlook True.
        Dim s As New Scenario("[KatSynka]='Sync',[KatExcept]='Privat;Semester',[DataToNote]=1,[DescToNote]=1,[BusyStatus1]=1,[BusyStatus2]=1," &
                              "[Duration]=3,[VisaLog]=1,[VisaPrg]=0,[DelOutlook]=1,[TypAuth]=1,[Admin]='admin@example.com',[AdminSynk]='sync'," &
                              "[OneWay]=1,[Delay]=5")
        s.AddDatabase("PlanA")
        s.AddDatabase("PlanB")
        s.Bootstrap()
        Assert.That(gsDBList, [Is].EqualTo({"PlanA", "PlanB"}))
        With Settings
            Assert.That({ .KatSynka, .KatExcept, .UserSynk, .AliasSynk, .ClientID, .TenantID, .ClientSecret},
                        [Is].EqualTo({"Sync", "Privat;Semester", "admin@example.com", "sync", "client-1", "tenant-1", "secret-1"}))
            Assert.That({ .DataToNote, .DescToNote, .BusyStatus1, .BusyStatus2, .SyncDuration, .VisaPrg, .DelOutlook, .TypAuth, .OneWay, .Delay},
                        [Is].EqualTo({1, 1, 1, 1, 3, 0, 1, 1, 1, 5}))
            Assert.That(.LogOutlook, [Is].True)
        End With
        ' The month steps do not cancel out: on 31 March, AddMonths(-1) gives the end of February,
        ' and AddMonths(4) then gives the 28th or 29th of June, not 30 June.
        Assert.That(DateTo, [Is].EqualTo(Today.AddMonths(-1).AddMonths(4)))
    End Sub

    <Test>
    Public Sub WindowListsDatabasesAndTheirUsers()
        Dim s As New Scenario()
        s.AddDatabase("PlanA", "ANNA;anna@example.com", "BO;bo@example.com")
        s.AddDatabase("PlanB", "CARL;carl@example.com")
        s.Bootstrap()
        s.Form.Show()
        Try
            StringAssert.Contains(" - Version ", s.Form.Text)
            Assert.That(s.Form.cboDatabas.Items.Cast(Of String), [Is].EqualTo({"PlanA", "PlanB"}))
            Assert.That(s.Form.cboUsers.Items.Cast(Of String), [Is].EqualTo({"< Select a user >", "ANNA", "BO"}))
            Assert.That(s.Form.BtnCheck.Enabled, [Is].False)

            s.Form.cboDatabas.SelectedIndex = 1
            Assert.That(s.Form.cboUsers.Items.Cast(Of String), [Is].EqualTo({"< Select a user >", "CARL"}))
            Assert.That(gsSchema, [Is].EqualTo("PlanB"))

            s.Form.cboUsers.SelectedIndex = 1
            Assert.That(s.Form.BtnCheck.Enabled, [Is].True)
            ' Going back to the placeholder is expected to leave the counter as it was.
            Assert.That(s.Form.lblCounter.Text, [Is].EqualTo("0 (1)"))
            s.Form.cboUsers.SelectedIndex = 0
            Assert.That(s.Form.lblCounter.Text, [Is].EqualTo("0 (1)"))
            Assert.That(s.Form.BtnCheck.Enabled, [Is].False)
        Finally
            s.Form.Close()
        End Try
    End Sub

    <Test>
    Public Sub MissingServerFolderIsLoggedNotThrown()
        Dim s As New Scenario()
        gsDBConn.Servername = Path.Combine(s.Data, "no-such-server")
        Assert.DoesNotThrow(Sub() s.Bootstrap())
        Assert.That(gsDBList, [Is].Null)
        StringAssert.Contains("LoadEPSettings", s.StatusFile("ERR_SM.TXT"))
    End Sub

    <Test>
    Public Sub HämtaSetup16AddsAMissingColumnThenReadsIt()
        Dim s As New Scenario()
        s.AddDatabase("PlanA")
        ' The rebuilt table lacks ArbTidStart, so the first read is expected to give 0 and to add
        ' the column, which the UPDATE after it needs.
        s.Exec("PlanA", "DROP TABLE [tblSetup]", "CREATE TABLE [tblSetup] ([Annan] SMALLINT NULL)", "INSERT INTO [tblSetup] ([Annan]) VALUES (1)")
        gsSchema = "PlanA"
        Assert.That(HämtaSetup16("ArbTidStart"), [Is].EqualTo(0))
        s.Exec("PlanA", "UPDATE [tblSetup] SET [ArbTidStart]=16")
        Assert.That(HämtaSetup16("ArbTidStart"), [Is].EqualTo(16))
        Assert.That(s.StatusFile("ERR_SM.TXT"), [Is].Empty)
    End Sub

End Class
