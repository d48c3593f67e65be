Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Diagnostics.Eventing.Reader

''' <summary>
''' Runs one full sync pass. StartSynk rotates the log and uses the last-run file to choose between
''' syncing every calendar and resuming after a stored user. SyncAllCalendars then walks each
''' database and its user list, and SyncCalendar syncs one calendar in five steps. State passes
''' through module-level globals such as the counters, gsSynka, AvbrytSynk, Felkod, DubbelFel and
''' cntSynkTab rather than through parameters, so call order matters: a database must be connected
''' and its users loaded before any SyncCalendar runs. A cancelled calendar is retried once after
''' five seconds, and the licence cap stops the user loop.
''' </summary>
Public Class SyncService ' ===================================== Starta
    ''' <summary>
    ''' Any exception is logged under StartSynk and swallowed, so AvslutaSynk at the end is skipped
    ''' when an earlier step throws.
    ''' </summary>
    Public Sub StartSynk()
        Try
            Dim AllaSynkade As Boolean
            Dim LastUserSync As String = ""
            If FileSystem.Dir(gsPathData & "\status\logsynk.txt") <> "" Then
                Dim fFilLen As Integer = CInt(FileLen(gsPathData & "\status\logsynk.txt"))
                ' Above 20 MB (20,971,520 bytes) the log is copied to a name with a date suffix
                ' and then deleted, so the next LogSynk call starts a new file.
                If fFilLen > 20 * 1024 * 1024 Then
                    FileCopy(gsPathData & "\status\logsynk.txt", gsPathData & "\status\logsynk" & Format(Now(), "_yyyyMMdd") & ".txt")
                    Kill(gsPathData & "\status\logsynk.txt")
                End If
            End If
            ' The run counters start at zero. SyncCalendar clears the ADD/MOD/DEL counters again
            ' after every calendar.
            cnt = 0
            cntADD = 0
            cntMOD = 0
            cntDEL = 0
            Dim i = Application.ProductVersion.IndexOf(".")
            i = Application.ProductVersion.IndexOf(".", i + 1)
            LogSynk("RUN", "======================================  Start Syncmaster " & Application.ProductVersion.Substring(0, i))
            LogSynk("---", "Path database=" & gsPathDB)
            ' When loglast.txt exists, KörningKlar's result decides between a full run (the file
            ' is deleted) and a resume after the user it hands back in LastUserSync. Without the
            ' file, every calendar is synced.
            If FileSystem.Dir(gsPathData & "\status\loglast.txt") <> "" Then        'Kolla  om sista användaren är färdig, då börjas alla synkas
                AllaSynkade = KörningKlar(gsPathData & "\status\loglast.txt", LastUserSync)
                If AllaSynkade = True Then
                    Kill(gsPathData & "\status\loglast.txt")
                    LogSynk("---", "Sync all ")
                Else
                    LogSynk("---", "Not sync all, continue after the last")
                End If
            Else
                AllaSynkade = True
                LogSynk("---", "Sync all ")
            End If
            If Settings.VisaPrg = 0 Then
                LogSynk("---", "Run Sync Master not visible")
            Else
                LogSynk("---", "Run Sync Master visible")
            End If
            If Settings.TypAuth = 0 Then
                LogSynk("---", "Login Modern Authentication")
            Else
                LogSynk("---", "Login Basic Authentication")
            End If

            ' In single-user mode exactly one calendar is counted. Otherwise the count comes from
            ' NumCalendarToSync, and a visible form selects the first database.
            If OneUserOnly = True Then
                cntAll = 1
            Else
                cntAll = NumCalendarToSync()
                If Settings.VisaPrg = 1 Then
                    Form1.cboDatabas.SelectedIndex = 0
                End If
            End If
            LogSynk("---", "Number of calendars=" & cntAll)
            SyncAllCalendars(AllaSynkade, LastUserSync)
            ' With the form visible, both sides are read again after the run so the final state of
            ' the last calendar is shown.
            If Settings.VisaPrg = 1 Then
                Form1.lblTabell.Text = "Finished"
                VisaResultat = True
                ReadData()
                Dim Appointments As List(Of AppointmentType) = ReadAppointmentAsync()
                Form1.VisaAppointments(Appointments)
            End If

            AvslutaSynk()
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "StartSynk")
        End Try
    End Sub

    ''' <summary>
    ''' AllaSynkade is passed ByVal, so setting it here only changes how this call handles the
    ''' databases that come after the resume point.
    ''' </summary>
    Public Sub SyncAllCalendars(ByVal AllaSynkade As Boolean, LastUserSync As String)  '============ Inför Inför   Inför      Inför    Inför
        Try
            Dim User As String()
            Dim ExchangeKEY As Integer
            Dim Synka As Boolean = False
            Dim LastSynk As String = ""
            ' In single-user mode the database is taken from the combo box, and the loop exits
            ' after that one pass.
            For i = 0 To gsDBList.Count - 1
                If OneUserOnly Then
                    gsSchema = gsDBList(Form1.cboDatabas.SelectedIndex)
                Else
                    gsSchema = gsDBList(i)
                End If
                ' The connection is opened only when it is closed, so an already open connection
                ' is reused across databases.
                ConnectToDB()                       ' ======================================== Connect ============================
                If myConn.State = ConnectionState.Closed Then
                    myConn.Open()
                End If
                gsSynka.Databas = gsSchema
                ' Categories, linked data and the user list are reloaded for each schema, and this
                ' must happen before any user of that schema is synced.
                LaddaKategorier()
                LaddaKopplade()
                LoadListUsers()
                LogSynk("---", "Connected to SQL Server " & myConn.DataSource)
                LogSynk("DB-", "Open database=" & gsSynka.Databas)
                CheckTabellAddColumn("EventID")
                If AllaSynkade = True Then                 'Då ska loglast raderas efter avslutat synk av alla kalendrar
                    Synka = True
                Else
                    ' Only the part before the first ';' is compared, upper-cased on both sides,
                    ' so the match ignores case.
                    LastSynk = Split(LastUserSync, ";")(0).ToUpper
                    Synka = False
                End If

                For UserNr = 0 To ListUsers.Count - 1               'For each User
                    If Settings.VisaPrg = 1 Then
                        ' Uses floating division before truncating: with 4 users, the first user
                        ' gives Int(1/4*100) = 25 and the last gives 100.
                        Dim p1 As Integer = CInt(Int((UserNr + 1) / ListUsers.Count * 100))
                        Form1.ProgressBar1.Value = p1
                        Form1.ProgressBar1.PerformStep()
                    End If
                    If OneUserOnly Then
                        ' The combo index is one ahead of ListUsers, so selection 1 reads
                        ' ListUsers(0).
                        Dim IndexSelect As Integer = Form1.cboUsers.SelectedIndex - 1
                        User = Split(ListUsers(IndexSelect), ";")
                        Synka = True
                    Else
                        ' Entries are ';'-separated. The first field serves as both user and table
                        ' id, the second as the Exchange id, and the third must be numeric. A
                        ' failed CInt throws to the outer handler, which ends every remaining
                        ' database.
                        User = Split(ListUsers(UserNr), ";")
                    End If
                    gsSynka.User = User(0)
                    gsSynka.TabellID = User(0)
                    gsSynka.ExchangeID = User(1)
                    ExchangeKEY = CInt(User(2))
                    gsNamn = gsSynka.TabellID
                    ' The cancel flag and error code are reset per user, so a failure never
                    ' carries over to the next calendar.
                    AvbrytSynk = False
                    Felkod = 0
                    If Synka = True Then
                        Person.Uppref = 0                             'Om MS-id redan finns på annan tabell
                        ' DubbelFel counts cancellations of this user across the first attempt and
                        ' the retry.
                        DubbelFel = 0
                        Try
                            ' The comparison is inclusive: with NoTab = 5, a user still runs while
                            ' cntSynkTab is 5, and the loop stops once it reaches 6.
                            If cntSynkTab <= Licens.NoTab Then
                                Försök = 1
                                SyncCalendar(ExchangeKEY)
                            Else
                                ' Exit For leaves only the user loop. Each later database hits the
                                ' same check on its first user, because cntSynkTab no longer
                                ' grows.
                                Felkod = 3                      'Nr. of users > No users in License
                                Exit For
                            End If

                            ' A cancelled first attempt gets exactly one retry after a 5-second
                            ' pause, marked with Försök = 2.
                            If AvbrytSynk Then
                                AvbrytSynk = False
                                Sleep(5000)
                                Försök = 2
                                SyncCalendar(ExchangeKEY)
                            End If

                        Catch ex As Exception
                            ' An error here is logged and the loop moves on to the next user.
                            LogERR("Error=" & ex.HResult, ex.Message, "ReadAppointment")
                        End Try
                    Else
                        ' The matching user itself is skipped and syncing resumes with the next
                        ' one. For example, with stored user ANNA and users BO, ANNA, CARL, only
                        ' CARL is synced. Later databases then sync from their first user.
                        If gsSynka.User.ToUpper = LastSynk Then    'Kolla om denna används som LastSynk
                            Synka = True
                            AllaSynkade = True
                        End If
                    End If
                    If OneUserOnly Then
                        Exit For
                    End If
                    ' Any non-zero Delay pauses 10 seconds after each user, whatever its value.
                    If Settings.Delay <> 0 Then
                        Sleep(10000)
                    End If
                Next
                If OneUserOnly Then
                    Exit For
                End If
            Next
            ' The COMPLETED entry is written only when the licence cap was not exceeded.
            If cntSynkTab <= Licens.NoTab Then
                LogLast("COMPLETED", Now(), Now(), 0, 0)
            End If

        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SyncAllCalendars")
        End Try
    End Sub

    ''' <summary>
    ''' PostID is only handed to LogLast for this calendar's entry.
    ''' </summary>
    Private Sub SyncCalendar(PostID As Integer)            '--------------Rutin för TRANSPORT      Breaking , Transport
        Try
            Dim ResultSynka As String = ""
            TabStart = Now()                            'Starttid, vid felutskrift
            AvbrytSynk = False
            cnt = cnt + 1
            ' Result slots cycle through 1 to 10, so the eleventh calendar overwrites slot 1 and
            ' only the last ten remain.
            If cnt > 10 Then cnt = 1
            sResult(cnt).Start = Format(TabStart, "yyyy-MM-dd HH:mm:ss")
            sResult(cnt).Slut = ""
            sResult(cnt).Tid = ""
            sResult(cnt).Tabell = gsSynka.TabellID
            If Settings.VisaPrg = 1 Then
                Form1.lblTabell.Text = gsSynka.TabellID
                Form1.lblTabell.Refresh()
                Form1.Refresh()
            End If
            LogSynk("---", "Start sync ---------------------- Table: " & gsSynka.TabellID & "  Nr:" & CStr(cntSynkTab + 1), 0)

            ' A one-item read acts as a probe. With zero items, all five steps are skipped, yet
            ' the calendar still counts toward cntSynkTab below.
            Dim Appointments As List(Of AppointmentType) = ReadOneAppointmentAsync()       'läser en möte
            NoItems = Appointments.Count                                    'Kollar om NoItems = 0 under ReadOneAppointmentAsync
            If NoItems <> 0 Then
                LogSynk("---", "Connected to Exchange Server ")
                Appointments = ReadAppointmentAsync()
                NoItems = Appointments.Count
                LogSynk("---", "Number of records=" & CStr(NoItems), 0)
                LogSynk("---", "Step 1", 0)
                VisaResultat = False
                ' Step 1 searches for new planning records before both sides are fully reloaded in
                ' step 2.
                SökNyaEP()                                  'Reads ALL new EP to modEP
                If Settings.VisaPrg = 1 Then
                    Form1.ListEP.Refresh()
                End If
                LogSynk("---", "Step 2")
                ReadData()                                 'Reads ALL EP to modEP
                Appointments = ReadAppointmentAsync()        'LÄSER ALLA MS
                Form1.VisaAppointments(Appointments)      'Skriver alla MSrecords
                If Settings.VisaPrg = 1 Then
                    Form1.ListEP.Refresh()
                    Form1.ListMS.Refresh()
                End If
                LogSynk("---", "Step 3", 0)
                ' Step 3 adds and modifies items. Steps 4 and 5 run only if it was not cancelled.
                JämförEP_Outlook()                          'ADD + MOD
                If AvbrytSynk = False Then
                    LogSynk("---", "Step 4", 0)
                    ' Reloading both sides here makes the delete pass compare against the data
                    ' left by step 3 rather than the earlier snapshot.
                    ReadData()                               'Reads ALL EP to modEP
                    Appointments = ReadAppointmentAsync()      'LÄSER ALLA MS
                    Form1.VisaAppointments(Appointments)    'Skriver alla MSrecords
                    If Settings.VisaPrg = 1 Then
                        Form1.ListEP.Refresh()
                        Form1.ListMS.Refresh()
                    End If

                    LogSynk("---", "Step 5", 0)
                    JämförOutlook_EP()                       'DEL
                End If
            End If

            ' A cancelled calendar is not counted against the licence. A cancelled retry brings
            ' DubbelFel to 2, which below sets Felkod 8 unless an error code is already set.
            If AvbrytSynk Then
                LogSynk("---", "Sync canceled")
                DubbelFel = DubbelFel + 1
            Else
                cntSynkTab = cntSynkTab + 1
                LogSynk("---", "Result:   ADD=" & CStr(cntADD) & "   MOD=" & CStr(cntMOD) & "   DEL=" & CStr(cntDEL), 0)
            End If

            LogSynk("---", "End sync", 0)

            If DubbelFel = 2 Then
                If Felkod <= 0 Then Felkod = 8
            End If
            TabSlut = Now()
            ' Str adds a leading space for non-negative numbers, so a clean run stores " 0".
            gStatus = Str(Felkod)                         'gStatus returneras till run status > 0 = Break
            If Felkod > 0 Then
                MemStatus = gStatus
                ' Codes 1 to 8 are logged with their sStatus text, and codes 6 to 8 append the
                ' Exchange id. Higher codes only set MemStatus.
                If Felkod <= 8 Then
                    Select Case Felkod
                        Case 1 : ResultSynka = sStatus(1)            'Breaking - Stopp from Run-Rutine, end function
                        Case 2 : ResultSynka = sStatus(2)            'Breaking - Stopp in SynkTab, break
                        Case 3 : ResultSynka = sStatus(3)            'Breaking - Stopp in SyncTab, number of users >> Licens
                        Case 4 : ResultSynka = sStatus(4)            'Transport - Error while running transport program
                        Case 5 : ResultSynka = sStatus(5)            'Transport - Kommunikation with database broken
                        Case 6 : ResultSynka = sStatus(6) & Space(1) & gsSynka.ExchangeID      'Transport - Table does not exist
                        Case 7 : ResultSynka = sStatus(7) & Space(1) & gsSynka.ExchangeID      'Transport - Failed to delete
                        Case 8 : ResultSynka = sStatus(8) & Space(1) & gsSynka.ExchangeID      'Breaking  - Error while sync table
                    End Select
                    LogERR("Error=" & Felkod, ResultSynka, "Main")
                End If

            End If
            ' One LogLast entry is written per calendar, cancelled or not.
            LogLast(gsSynka.TabellID, TabStart, TabSlut, gStatus, PostID)

            ' Clearing the counters after each calendar makes each Result line cover only that
            ' calendar.
            cntADD = 0                                            'Clear counters after each sync
            cntMOD = 0
            cntDEL = 0

            If Settings.VisaPrg = 1 Then
                ResultatKalender()                                    'Resultat för varje tabell
            End If

        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SyncCalendar")
        End Try
    End Sub

End Class
