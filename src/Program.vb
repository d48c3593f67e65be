Imports Microsoft.Data.SqlClient

Module Program

    ''' <summary>
    ''' Entry point, marked STAThread because Windows Forms needs a single-threaded apartment.
    ''' Bootstrap runs first and may end the process. After that, Settings.VisaPrg picks the mode: 0
    ''' runs the sync unattended and Form1 is never shown, while any other value runs the window.
    ''' </summary>
    <STAThread>
    Sub Main()

        Felkod = 0
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Bootstrap()

        ' Unattended path. Form1's controls are still filled here, because the sync reads the
        ' selected database from the same globals the window would use.
        If Settings.VisaPrg = 0 Then
            ' gsDBList stays Nothing when tblDBSynk returned no rows or LoadEPSettings failed, so
            ' the schema is left empty.
            If gsDBList Is Nothing Then
                gsSchema = ""
            Else
                ' Fills the combo and selects the first entry so gsSchema starts on it. For
                ' example, a list of {A, B} gives SelectedIndex 0 and gsSchema "A".
                With Form1.cboDatabas.Items
                    .Clear()
                    For i As Integer = 0 To gsDBList.Count - 1
                        .Add(gsDBList(i))
                    Next
                    If .Count > 0 Then
                        Form1.cboDatabas.SelectedIndex = 0
                        gsSchema = gsDBList(0)
                    End If
                End With
            End If

            ' Working hours come from setup just before the sync, and the hours per day are fixed
            ' at 8.
            Settings.ArbTidStart = HämtaSetup16("ArbTidStart")
            Settings.ArbTidSlut = HämtaSetup16("ArbTidSlut")
            Settings.TimPerDag = 8

            Dim s As SyncService = New SyncService
            s.StartSynk()
        Else
            ' Application.Run blocks until Form1 closes.
            Application.Run(Form1)
        End If

    End Sub

    ''' <summary>
    ''' Fixed order: INI, then licence checks, then an early exit on failure, then settings, list
    ''' setup and the date window. The window must come last because it uses SyncDuration loaded
    ''' from the database.
    ''' </summary>
    Private Sub Bootstrap()

        Felkod = 0
        ' Clears only the first ten slots of sResult.
        Array.Clear(sResult, 0, 10)

        ReadFromINI()

        KollaLicens()

        ' A valid licence can still fail with Felkod 2 if it lacks the sync flag or has a missing
        ' or past end date. Several failing checks all set the same code. A checksum error gives
        ' 1, and a missing file gives 5.
        If Licens.Valid = True Then
            If Licens.SyncPrg = False Then
                Felkod = 2
                LogERR("There is no license for sync in this license file.", "Invalid license", "Sync Master") 'No, license for sync
            End If
            If Licens.Datum = Nothing Then
                Felkod = 2
                LogERR("End date is missing in license file.", "Invalid license", "Sync Master")
            Else
                Dim datum As DateTime = Today
                ' Only dates strictly before Today fail, so a licence ending today still runs.
                If Licens.Datum < Today Then
                    Felkod = 2
                    LogERR("Invalid license file.", "Invalid license", "Sync Master") 'Fel kod
                End If
            End If
        ElseIf Licens.Checkfel = True Then
            Felkod = 1
            LogERR("Checksum error in license file.", "Invalid license", "Sync Master")
        Else
            Felkod = 5
            LogERR("No license file found.", "No license", "Sync Master")
        End If

        ' A nonzero Felkod becomes the process exit code, so a caller can tell 1, 2 and 5 apart.
        If Felkod > 0 Then Environment.Exit(Felkod)

        Felkod = 0

        ' Resets the run counters and marks the log start before any sync work.
        MemStatus = "0"
        giBehörighet = 4
        cnt = 0
        cntErr = 0
        cntSynkTab = 0
        LogStart = Date.Now

        LoadEPSettings()
        LoadData()

        ' For example, with SyncDuration 2, DateFrom is one month before today and DateTo is three
        ' months after DateFrom, which is two months ahead of today.
        DateFrom = DateAdd("m", -1, Today)
        DateTo = DateAdd("m", Settings.SyncDuration + 1, DateFrom)

    End Sub
    ''' <summary>
    ''' Reads the database list and the sync settings over ConnEP. Any exception is logged and the
    ''' method returns, leaving whatever values were not yet read unchanged.
    ''' </summary>
    Private Sub LoadEPSettings()

        Dim rdr As SqlDataReader = Nothing

        Dim i As Integer = 0
        'Läs in sync settings
        Try
            ConnectToDB_EP()
            If ConnEP.State = ConnectionState.Closed Then ConnEP.Open()
            If ConnEP.State = ConnectionState.Open Then

                'Läs in databaser
                myCmd = ConnEP.CreateCommand
                myCmd.CommandText = "SELECT [Databas] FROM [tblDBSynk]"

                rdr = myCmd.ExecuteReader()
                If rdr.HasRows Then
                    While (rdr.Read())
                        'Table 0
                        ReDim Preserve gsDBList(i)
                        gsDBList(i) = rdr("Databas")
                        i += 1
                    End While
                End If
                rdr.Close()

                myCmd = ConnEP.CreateCommand
                myCmd.CommandText = "SELECT * FROM [tblSetSynk]"

                rdr = myCmd.ExecuteReader()

                'Table 1
                While (rdr.Read())
                    ' Appending "" turns DBNull into an empty string, and Val of that gives 0.
                    ' Fields read without it fail on NULL and land in the Catch.
                    Settings.KatSynka = rdr("KatSynka") & ""
                    Settings.KatExcept = rdr("KatExcept") & ""
                    Settings.DataToNote = rdr("DataToNote")
                    Settings.DescToNote = rdr("DescToNote")
                    Settings.BusyStatus1 = Val(rdr("BusyStatus1") & "")
                    Settings.BusyStatus2 = Val(rdr("BusyStatus2") & "")
                    Settings.SyncDuration = rdr("Duration")
                    Settings.LogOutlook = rdr("VisaLog")
                    Settings.VisaPrg = rdr("VisaPrg")
                    Settings.DelOutlook = rdr("DelOutlook")
                    Settings.TypAuth = Val(rdr("TypAuth") & "")
                    Settings.UserSynk = rdr("Admin") & ""
                    Settings.AliasSynk = rdr("AdminSynk") & ""
                    Settings.ClientID = rdr("ClientID") & ""
                    Settings.TenantID = rdr("TenantID") & ""
                    Settings.ClientSecret = rdr("ClientSecret") & ""
                    Settings.OneWay = rdr("OneWay")
                    ' A NULL Delay becomes Nothing instead of throwing on the cast.
                    If (IsDBNull(rdr("Delay"))) Then
                        Settings.Delay = Nothing
                    Else
                        Settings.Delay = rdr("Delay")
                    End If
                End While
                rdr.Close()

            End If
            ConnEP.Close()

        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "LoadEPSettings")
        End Try

    End Sub
    ''' <summary>
    ''' Builds the columns of the three result lists and resets the progress bar. Columns.Add
    ''' appends, so this runs once per start.
    ''' </summary>
    Private Sub LoadData()

        With Form1.ListEP
            .Items.Clear()
            .SmallImageList = Form1.ImageList1


            ' Zero-width columns are hidden from view but still take a subitem index, so their
            ' order fixes where each value sits.
            .Columns.Add("", 20)
            .Columns.Add("Start", 120)
            .Columns.Add("End", 0)
            .Columns.Add("Startkl", 0)
            .Columns.Add("Slutkl", 0)
            .Columns.Add("Taskname", 295)
            .Columns.Add("Deleted", 0)
            .Columns.Add("EntryID", 0)
            .Columns.Add("LastModTime", 120)
            .Columns.Add("PostID", 0)
            .Columns.Add("Tabell", 0)
            .Columns.Add("Anteckningar", 0)
            .Columns.Add("Projekt", 0)
            .Columns.Add("Kategori", 0)
            .Columns.Add("Frånvaro", 0)
            .Columns.Add("Dokref", 0)
            .Columns.Add("Larmkl", 0)
            .Columns.Add("Planned", 0)
            .Columns.Add("PlanModify", 0)
            .Columns.Add("Resurser", 0)
            .Columns.Add("Låst", 0)
            .GridLines = True
        End With

        With Form1.ListMS
            .Items.Clear()
            .SmallImageList = Form1.ImageList1


            .Columns.Add("", 20)
            .Columns.Add("Start", 120)
            .Columns.Add("End", 0)
            .Columns.Add("Allday", 0)
            .Columns.Add("Taskname", 295)
            .Columns.Add("Deleted", 0)
            .Columns.Add("EntryID", 0)
            .Columns.Add("LastModTime", 120)
            .Columns.Add("Anteckningar", 0)
            .Columns.Add("Plats", 0)
            .Columns.Add("Kategori", 0)
            .Columns.Add("Busy", 0)
            .GridLines = True
        End With

        With Form1.ListView3
            .Items.Clear()
            .SmallImageList = Form1.ImageList1

            .Columns.Add("", 20)
            .Columns.Add("Start", 120)
            .Columns.Add("End", 120)
            .Columns.Add("Time", 100)
            .Columns.Add("Kalender", 400)
            .Columns.Add("Status", 400)

            .GridLines = True
            ' Index 3 is the "Time" column.
            .Columns(3).TextAlign = HorizontalAlignment.Right
        End With

        ' The range 0 to 100 lets progress be set as a percentage.
        With Form1.ProgressBar1

            .Minimum = 0
            .Maximum = 100
            .Value = 0

        End With

    End Sub

End Module
