Imports Microsoft.Data.SqlClient

''' <summary>
''' Groups the passes that compare the ListEP and ListMS list views and write changes back to the
''' database or the calendar. Every routine here works through the shared Person record and the
''' shared myConn, myCmd and myReader objects, and each one overwrites what the previous one left
''' there. The routines must therefore run one after another, and Person must be filled right before
''' each save.
''' </summary>
Module modSynka
    ''' <summary>
    ''' SetColData fills this column list and ValData just before SparaNyPost builds its INSERT.
    ''' ValData must name one parameter per column, in the same order. Otherwise the INSERT fails on
    ''' a count mismatch or puts values into the wrong columns.
    ''' </summary>
    Dim ColData As String
    Dim ValData As String
    ''' <summary>
    ''' For every database row in ListEP it looks for calendar items in ListMS with the same entry
    ''' ID (ListEP column 7 against ListMS column 6). For each matching pair it decides to delete
    ''' the calendar item, detach a linked resource, push the row to the calendar, or pull the item
    ''' into the row. A row with no match is instead unlinked, detached or soft-deleted in the
    ''' database. It adds to cntDEL and cntMOD as it goes, and errors set AvbrytSynk.
    ''' </summary>
    Function JämförEP_Outlook()
        Dim cnt As Integer
        Dim cntEP As Integer
        Dim cntO As Integer

        Dim EP_EntryID As String
        Dim EW_EntryID As String

        Dim EP_Sdatum As Date
        Dim EW_Sdatum As Date
        Dim SammaPost As Boolean
        Dim Projektnamn As String
        Dim OutlookExist As Boolean
        Dim HeltDag As Boolean

        Dim EP_Namn As String = ""
        Dim EP_PostID As Integer
        Dim EP_Del As Boolean
        Dim EP_Del_Res As Boolean
        Dim KatMS As String = ""
        Dim EP_Resurser As String
        Dim EP_ResEventID As Integer
        Dim PlanModify As Boolean

        Try
            cntEP = Form1.ListEP.Items.Count
            cntO = Form1.ListMS.Items.Count
            ' The inner loop has no Exit For, so if two calendar items carry the same entry ID,
            ' both are handled against the same row. OutlookExist records whether any match was
            ' seen, so the no-match handling after the loop runs only for rows absent from the
            ' calendar.
            For p = 0 To cntEP - 1
                EP_EntryID = Form1.ListEP.Items(p).SubItems(7).Text
                ' TryParse yields False when the column text is not a Boolean, so an unreadable
                ' deleted flag is treated as not deleted.
                Boolean.TryParse(Form1.ListEP.Items(p).SubItems(6).Text, EP_Del)
                EP_Resurser = Form1.ListEP.Items(p).SubItems(19).Text
                ' Plain substring search on the upper-cased table ID; -1 means this table's ID is
                ' not in the row's resource list from column 19. Example: resources ";R1;R2;" with
                ' ID "r2" give 4, while ";R1;" gives -1.
                EP_ResEventID = EP_Resurser.IndexOf(gsSynka.TabellID.ToUpper)
                OutlookExist = False
                For f = 0 To cntO - 1
                    EW_EntryID = Form1.ListMS.Items(f).SubItems(6).Text
                    ' Samma post i Outlook och EP
                    If EP_EntryID = EW_EntryID Then
                        OutlookExist = True
                        If EP_Del = True Then
                            ' Raden är borttagen ifrån EventPlanner, ta bort den även ifrån Outlook
                            DelAppointmentAsync(EP_EntryID)
                            LogSynk("---", "DEL Deleted in Outlook", Form1.ListEP.Items(p).SubItems(9).Text, "")
                            cntDEL += 1
                        Else
                            EP_Namn = Form1.ListEP.Items(p).SubItems(10).Text
                            EP_PostID = Form1.ListEP.Items(p).SubItems(9).Text
                            ' Radlöses i EP och Outlook
                            If EP_ResEventID = -1 And ÄrTabellKopplad(EP_Namn) Then
                                DelAppointmentAsync(EP_EntryID)
                                LogSynk("---", "DEL Deleted in Outlook", EP_PostID, "")
                                cntDEL += 1
                                ' Ta bort resursen
                                HämtaPost(EP_Namn, EP_PostID)
                                ' Example: EventID ";R1:abc;R2:xyz;" with ID R1 and entry abc
                                ' becomes ";R2:xyz;". ";R1:abc;" alone becomes ";", which the next
                                ' check turns into an empty string.
                                Person.EventID = Person.EventID.Replace(";" + gsSynka.TabellID.ToUpper + ":" + EP_EntryID + ";", ";")
                                If Person.EventID.Length = 1 Then
                                    Person.EventID = ""
                                End If
                                ' SparaPost writes Aktiv, Resurser, EventID and the change stamps
                                ' from Person, so the shortened EventID must be on Person before
                                ' this call. An empty EventID is stored as NULL.
                                SparaPost(EP_Namn, EP_PostID)
                            Else
                                EP_Sdatum = Form1.ListEP.Items(p).SubItems(8).Text
                                EW_Sdatum = Form1.ListMS.Items(f).SubItems(7).Text
                                ' Timestamps within two seconds count as the same version, and
                                ' nothing is synced. Example: a row stamped 10:00:00 and an item
                                ' stamped 10:00:02 differ by 2, which is not over 2, so the pair
                                ' is skipped. At 10:00:03 the pair goes on to the field
                                ' comparison. A difference too large for Integer makes CInt throw
                                ' into the outer catch.
                                Dim TimeDiff As Integer = Math.Abs(CInt((EP_Sdatum - EW_Sdatum).TotalSeconds))
                                ' SammaPost ends True only when the timestamps differ and the
                                ' field comparison also finds a difference. Despite its name, True
                                ' here means the two sides disagree and need syncing.
                                SammaPost = False
                                If TimeDiff > 2 Then
                                    Boolean.TryParse(Form1.ListEP.Items(p).SubItems(18).Text, PlanModify)
                                    ' EP post
                                    Dim EP_Post As New PersonType
                                    Dim MS_Post As New PersonType
                                    With Form1.ListEP.Items(p)
                                        EP_Post.Text = .SubItems(5).Text
                                        EP_Post.StartDatum = .SubItems(1).Text
                                        EP_Post.SlutDatum = .SubItems(2).Text
                                        EP_Post.Startkl = .SubItems(3).Text
                                        EP_Post.Slutkl = .SubItems(4).Text
                                        EP_Post.Anteckning = .SubItems(11).Text.Trim
                                        ' The note is trimmed, and a CR followed by CRLF is
                                        ' collapsed to a single CRLF. A row note carrying a stray
                                        ' carriage return can then still compare equal to the
                                        ' calendar body.
                                        EP_Post.Anteckning = EP_Post.Anteckning.Replace(vbCr + vbCrLf, vbCrLf)
                                        EP_Post.Uppref = .SubItems(12).Text
                                        EP_Post.Ledig = .SubItems(14).Text
                                    End With
                                    ' Outlook post
                                    With Form1.ListMS.Items(f)
                                        MS_Post.Text = .SubItems(4).Text
                                        MS_Post.StartDatum = .SubItems(1).Text
                                        MS_Post.SlutDatum = .SubItems(2).Text
                                        Boolean.TryParse(.SubItems(3).Text, HeltDag)
                                        ' All-day calendar items end at midnight after their last
                                        ' day. One day is subtracted to match the database's
                                        ' inclusive end date, and the clock times become 0.
                                        ' Example: an item from Monday to Wednesday ends Thursday
                                        ' 00:00 in the calendar and becomes Wednesday here.
                                        If HeltDag Then
                                            MS_Post.SlutDatum = DateAdd("d", -1, MS_Post.SlutDatum)
                                            MS_Post.Startkl = 0
                                            MS_Post.Slutkl = 0
                                        Else
                                            Dim Tid As Date
                                            Tid = .SubItems(1).Text
                                            ' Clock times are kept as HHmm integers: 09:30 formats
                                            ' to "0930", which CInt turns into 930. Midnight gives
                                            ' 0.
                                            MS_Post.Startkl = CInt(Format$(Tid, "HHmm"))
                                            Tid = .SubItems(2).Text
                                            MS_Post.Slutkl = CInt(Format$(Tid, "HHmm"))
                                        End If
                                        MS_Post.Anteckning = .SubItems(8).Text.Trim
                                        Projektnamn = .SubItems(9).Text.Trim
                                        MS_Post.Uppref = 0
                                        Dim TabellUpp As String = ""
                                        Dim UppR As Integer
                                        ' Column 9 is looked up as a project name, first with
                                        ' HämtaUppdragRef and then with SökProjektnamn when that
                                        ' returns 0. Uppref stays 0 when the column is empty or
                                        ' neither lookup finds anything.
                                        If Projektnamn <> "" Then
                                            UppR = HämtaUppdragRef(Projektnamn, TabellUpp)
                                            If UppR = 0 Then
                                                UppR = SökProjektnamn(Projektnamn, TabellUpp)
                                            End If
                                            MS_Post.Uppref = UppR
                                        End If
                                        ' Only a ShowAsToBusyStatus result of 3 sets Ledig to 1.
                                        ' Any other show-as value leaves Ledig as New created it.
                                        If ShowAsToBusyStatus(.SubItems(11).Text) = 3 Then
                                            MS_Post.Ledig = 1
                                        End If
                                    End With
                                    If EP_Post.Equals(MS_Post) Then
                                        SammaPost = False
                                    Else
                                        SammaPost = True
                                    End If
                                End If
                                ' Tidsstämpeln i Outlook var nyare än i EP, push
                                If SammaPost Then
                                    ' The database row wins if its timestamp is later, if its
                                    ' PlanModify flag from column 18 is set, or if Settings.OneWay
                                    ' is on. Otherwise the calendar item wins. Example: a row at
                                    ' 10:05 and an item at 10:00 push to the calendar. A row at
                                    ' 10:00 and an item at 10:05, with both flags off, pull into
                                    ' the database.
                                    If EP_Sdatum > EW_Sdatum Or PlanModify Or Settings.OneWay Then
                                        ' Person is reset before being filled, so nothing from an
                                        ' earlier row carries into this update. HämtaPost then
                                        ' runs with the row's table and PostID before the calendar
                                        ' is touched.
                                        InitieraPerson()
                                        With Form1.ListEP.Items(p)
                                            Person.Text = .SubItems(5).Text
                                            Person.StartDatum = .SubItems(1).Text
                                            Person.SlutDatum = .SubItems(2).Text
                                            Person.Startkl = .SubItems(3).Text
                                            Person.Slutkl = .SubItems(4).Text
                                            Person.LarmKl = .SubItems(16).Text
                                            Person.Anteckning = .SubItems(11).Text.Trim
                                            Person.Uppref = .SubItems(12).Text
                                            Person.Filter = .SubItems(13).Text
                                            Person.Ledig = .SubItems(14).Text

                                            EP_Namn = .SubItems(10).Text
                                            EP_PostID = CInt(.SubItems(9).Text)
                                        End With
                                        HämtaPost(EP_Namn, EP_PostID)

                                        ' Kolla Dataatt logiken
                                        If Settings.DataToNote Then
                                            Person.Anteckning = SkrivDataToNote()
                                        End If
                                        UpdateAppointmentAsync(EW_EntryID)
                                        LogSynk("---", "MOD Sync SQL -> Outlook", EP_PostID, EP_Namn)
                                        cntMOD += 1
                                        ' A LastModTime equal to Date.MinValue is replaced by the
                                        ' current time before SparaLastModTime stores it.
                                        ' LastModified becomes "Sync".
                                        If Person.LastModTime = Date.MinValue Then Person.LastModTime = Date.Now
                                        Person.LastModified = "Sync"
                                        SparaLastModTime(EP_Namn, EP_PostID)
                                    Else
                                        ' Pull branch. EP_Sdatum and EW_Sdatum are reused to hold
                                        ' the calendar item's start and end, replacing the
                                        ' timestamps compared above. Person gets the dates as
                                        ' yyyy-MM-dd text.
                                        InitieraPerson()
                                        With Form1.ListMS.Items(f)
                                            Person.Text = .SubItems(4).Text
                                            EP_Sdatum = .SubItems(1).Text
                                            Person.StartDatum = Format$(EP_Sdatum, "yyyy-MM-dd")
                                            EW_Sdatum = .SubItems(2).Text
                                            Person.SlutDatum = Format$(EW_Sdatum, "yyyy-MM-dd")
                                            Boolean.TryParse(.SubItems(3).Text, HeltDag)
                                            If HeltDag Then
                                                Person.SlutDatum = DateAdd("d", -1, Person.SlutDatum)
                                                ' Every calendar day counts as 8 hours here,
                                                ' weekends included. Example: Monday to Wednesday
                                                ' gives DateDiff 2, plus 1 is 3 days, so Tid is 24
                                                ' and Duration 1440. New items in JämförOutlook_EP
                                                ' count working days instead.
                                                Person.Tid = CInt(DateDiff("d", Person.StartDatum, Person.SlutDatum) + 1)
                                                Person.Tid = Person.Tid * 8
                                                Person.Duration = Person.Tid * 60
                                            Else
                                                Dim Tid As Date
                                                Tid = Form1.ListMS.Items(f).SubItems(1).Text
                                                Person.Startkl = CInt(Format$(Tid, "HHmm"))
                                                Tid = Form1.ListMS.Items(f).SubItems(2).Text
                                                Person.Slutkl = CInt(Format$(Tid, "HHmm"))
                                                Person.VisaTim = True
                                                cnt = BeräknaMinuter(EP_Sdatum, EW_Sdatum)
                                                cnt = HeladagenKl(EP_Sdatum, EW_Sdatum)
                                                ' Duration takes the HeladagenKl value for the
                                                ' item's start and end. Tid is Duration / 60,
                                                ' rounded by CInt (halves go to the even number) and
                                                ' raised to at least 1. Example: 90 gives 1.5 and
                                                ' Tid 2, 150 gives 2.5 and Tid 2, and 20 gives 0 and
                                                ' then 1.
                                                Person.Duration = cnt
                                                Person.Tid = CInt(Person.Duration / 60.0)
                                                If Person.Tid < 1 Then Person.Tid = 1 ' Längre än noll
                                                Person.VisaTim = True
                                            End If
                                            ' The alarm time is kept from the database row;
                                            ' nothing is read from the calendar item for it.
                                            Person.LarmKl = Form1.ListEP.Items(p).SubItems(16).Text
                                            Boolean.TryParse(Form1.ListEP.Items(p).SubItems(18).Text, Person.PlanModify)
                                            ' With PlanModify set on the row (column 18), the
                                            ' planned value from column 17 is kept. Otherwise
                                            ' Planned follows the new Duration.
                                            If Person.PlanModify Then
                                                Person.Planned = Form1.ListEP.Items(p).SubItems(17).Text
                                            Else
                                                Person.Planned = Person.Duration
                                            End If
                                            Person.Anteckning = Form1.ListMS.Items(f).SubItems(8).Text.Trim
                                            KatMS = .SubItems(10).Text
                                            ' Categories are lower-cased, Settings.KatSynka is
                                            ' removed, commas are removed, and the rest goes to
                                            ' SökFilter. Example: "Sync, Meeting" with KatSynka
                                            ' "Sync" becomes "sync, meeting", then ", meeting",
                                            ' then " meeting" with its leading space. If only
                                            ' KatSynka was present, Filter becomes 0. With no
                                            ' categories at all, Filter stays as InitieraPerson
                                            ' left it.
                                            If KatMS.Length > 0 Then
                                                KatMS = KatMS.ToLower
                                                If Settings.KatSynka.Length > 0 Then
                                                    KatMS = KatMS.Replace(Settings.KatSynka.ToLower, "")
                                                End If
                                                If KatMS.Length > 0 Then
                                                    KatMS = KatMS.Replace(",", "")
                                                    Person.Filter = SökFilter(KatMS)
                                                Else
                                                    Person.Filter = 0
                                                End If
                                            End If
                                            If ShowAsToBusyStatus(.SubItems(11).Text) = 3 Then
                                                Person.Ledig = 1
                                            End If
                                            ' The row takes the calendar item's own modification
                                            ' time, not the time of this sync. After SynkaTillSQL
                                            ' writes it, the stored LastModTime equals the item's
                                            ' timestamp.
                                            Person.LastModTime = CDate(.SubItems(7).Text)
                                            EP_Namn = Form1.ListEP.Items(p).SubItems(10).Text
                                            EP_PostID = CInt(Form1.ListEP.Items(p).SubItems(9).Text)
                                        End With
                                        ' SynkaTillSQL runs the UPDATE and counts cntMOD itself,
                                        ' so this branch adds nothing to the counters.
                                        SynkaTillSQL(EP_Namn, EP_PostID, EW_EntryID)
                                        LogSynk("---", "MOD Sync Outlook -> SQL", EP_PostID, EP_Namn)
                                    End If
                                End If ' Samma post
                            End If ' Radlöses
                        End If
                    End If
                Next f
                ' Rows with no calendar match are handled only when they are not flagged deleted,
                ' Settings.DelOutlook is on, and ListMS holds at least one item. With an empty
                ' ListMS no database row is unlinked, detached or deleted here.
                If OutlookExist = False Then
                    If EP_Del = False Then
                        If Settings.DelOutlook And Form1.ListMS.Items.Count > 0 Then
                            ' This inner Try stops one failing row from ending the pass. The error
                            ' is logged and AvbrytSynk is set, but the loop moves on to the next
                            ' row.
                            Try
                                ' Radlöses i Outlook
                                EP_Namn = Form1.ListEP.Items(p).SubItems(10).Text
                                EP_PostID = CInt(Form1.ListEP.Items(p).SubItems(9).Text)
                                ' The column 6 text is converted implicitly to Boolean. Text that
                                ' is not a valid Boolean throws here and lands in the inner
                                ' handler.
                                EP_Del_Res = Form1.ListEP.Items(p).SubItems(6).Text
                                If EP_Del_Res = False Then
                                    HämtaPost(EP_Namn, EP_PostID)
                                    ' A locked date keeps the row and drops only its link to the
                                    ' vanished item. In a linked table, this table's "ID:entry"
                                    ' pair is cut from EventID; otherwise EventID is cleared.
                                    ' Either way the row again matches one of SökNyaEP's queries,
                                    ' so a later run sends it to the calendar again.
                                    If Person.LåsDatum Then
                                        ' Each branch opens its own connection and points myCmd at
                                        ' myConn, since routines such as HämtaFrånvaroKat replace
                                        ' myCmd with a new command.
                                        ConnectToDB()
                                        If myConn.State = ConnectionState.Closed Then myConn.Open()
                                        myCmd.Connection = myConn
                                        If ÄrTabellKopplad(EP_Namn) Then
                                            Person.EventID = Person.EventID.Replace(";" + gsSynka.TabellID.ToUpper + ":" + EP_EntryID + ";", ";")
                                            If Person.EventID.Length = 1 Then
                                                Person.EventID = ""
                                            End If
                                        Else
                                            Person.EventID = ""
                                        End If
                                        If Person.EventID Is Nothing Then Person.EventID = ""
                                        ' Only EventID and the two change stamps are written;
                                        ' dates, text and resources stay as stored. LastModified
                                        ' gets this table's ID and LastModTime the current time.
                                        myCmd.CommandText = "UPDATE [" + EP_Namn + "]SET [EventID]=@EventID, [LastModified]=@LastModified, [LastModTime]=@Lastmodtime" +
                                            " WHERE [PostID]=" & EP_PostID
                                        With myCmd.Parameters
                                            .Clear()
                                            .Add("@EventID", SqlDbType.Text).Value = Person.EventID
                                            .Add("@Lastmodified", SqlDbType.VarChar, 30).Value = gsSynka.TabellID
                                            .Add("@Lastmodtime", SqlDbType.DateTime).Value = Date.Now
                                        End With
                                        ' ExecuteNonQuery returns the number of rows hit. The log
                                        ' line and the counter need exactly one updated row, so a
                                        ' PostID that no longer exists changes nothing and logs
                                        ' nothing.
                                        If myCmd.ExecuteNonQuery = 1 Then
                                            ' Det låsta datumet finns kvar men Eventid har bytts till MOD
                                            LogSynk("---", "MOD Locked in EP, reset EventID", EP_PostID, EP_Namn)
                                            cntMOD += 1
                                        End If
                                        myCmd.Connection.Close()
                                        myConn.Close()
                                    Else ' Låsdatum

                                        If ÄrTabellKopplad(EP_Namn) Then
                                            ' Raden har tagits bort i EP men inte Outlook, endast resursen borttagen
                                            ' Resursen är borttagen från Outlook -> Begärd resurs
                                            ' Resursen finns kvar i Outlook -> Bokad resurs
                                            EP_ResEventID = EP_Resurser.IndexOf(";" + gsSynka.TabellID.ToUpper + ";")
                                            ' Something is written only when ";ID;" appears in the
                                            ' resource list as a delimited entry and the row still
                                            ' has an EventID. Then this table's entry is removed
                                            ' from Resurser and its pair from EventID. Example:
                                            ' Resurser ";R1;R2;" with ID R1 becomes ";R2;", and
                                            ' ";R1;" alone becomes an empty string through the
                                            ' single-";" check. The list is reread from column 19
                                            ' because EP_Resurser was only searched above.
                                            If EP_ResEventID > -1 Then
                                                If (Person.EventID Is Nothing) Or Person.EventID = "" Then

                                                Else
                                                    ' Finns resursen kvar i Outlook?
                                                    ' Alla resurser finns i Person.Resurser
                                                    ' Ta bort resursen från resurslistan
                                                    ConnectToDB()
                                                    If myConn.State = ConnectionState.Closed Then
                                                        myConn.Open()
                                                    End If
                                                    myCmd.Connection = myConn
                                                    EP_Resurser = Form1.ListEP.Items(p).SubItems(19).Text
                                                    EP_Resurser = EP_Resurser.Replace(";" + gsSynka.TabellID.ToUpper + ";", ";")
                                                    If EP_Resurser.Length = 1 Then
                                                        EP_Resurser = ""
                                                    End If
                                                    Person.EventID = Person.EventID.Replace(";" + gsSynka.TabellID.ToUpper + ":" + EP_EntryID + ";", ";")
                                                    If Person.EventID.Length = 1 Then
                                                        Person.EventID = ""
                                                    End If
                                                    If Person.EventID Is Nothing Then Person.EventID = ""
                                                    myCmd.CommandText = "UPDATE [" + EP_Namn + "]SET [Resurser]=@Resurser, [EventID]=@EventID, [LastModified]=@LastModified, [LastModTime]=@Lastmodtime" +
                                                        " WHERE [PostID]=" & EP_PostID
                                                    With myCmd.Parameters
                                                        .Clear()
                                                        .Add("@Resurser", SqlDbType.Text).Value = EP_Resurser
                                                        .Add("@EventID", SqlDbType.Text).Value = Person.EventID
                                                        .Add("@Lastmodified", SqlDbType.VarChar, 30).Value = gsSynka.TabellID
                                                        .Add("@Lastmodtime", SqlDbType.DateTime).Value = Date.Now
                                                    End With
                                                    If myCmd.ExecuteNonQuery = 1 Then
                                                        LogSynk("---", "DEL Delete resource in EP", EP_PostID, EP_Namn)
                                                        cntDEL += 1
                                                    End If
                                                    myCmd.Connection.Close()
                                                    myConn.Close()
                                                End If
                                            End If

                                        Else ' Inte ÄrTabellKopplad
                                            ' Not linked: the row is soft-deleted by setting
                                            ' Deleted to 1 and stays in the table. SökNyaEP's
                                            ' queries require Deleted = 0, so it no longer picks
                                            ' the row up.
                                            ConnectToDB()
                                            If myConn.State = ConnectionState.Closed Then myConn.Open()
                                            myCmd.Connection = myConn
                                            myCmd.CommandText = "UPDATE [" + EP_Namn + "]SET [Deleted]=@Deleted, [LastModified]=@LastModified, [LastModTime]=@Lastmodtime" +
                                                " WHERE [PostID]=" & EP_PostID
                                            With myCmd.Parameters
                                                .Clear()
                                                .Add("@Deleted", SqlDbType.Bit).Value = True
                                                .Add("@Lastmodified", SqlDbType.VarChar, 30).Value = gsSynka.TabellID
                                                .Add("@Lastmodtime", SqlDbType.DateTime).Value = Date.Now
                                            End With
                                            If myCmd.ExecuteNonQuery = 1 Then
                                                LogSynk("---", "DEL Deleted in EP", EP_PostID, EP_Namn)
                                                cntDEL += 1
                                            End If
                                            myCmd.Connection.Close()
                                            myConn.Close()
                                        End If ' Kopplade/Icke kopplade resurser
                                    End If ' Låsdatum
                                End If ' DEL_Res = False
                            Catch ex As SqlException
                                LogERR("Error=" & ex.HResult, ex.Message, "JämförEP_Outlook")
                                AvbrytSynk = True
                            Catch ex As Exception
                                LogERR("Error=" & ex.HResult, ex.Message, "JämförEP_Outlook")
                                AvbrytSynk = True
                            End Try
                        End If
                    End If ' Del_Res
                End If
            Next p
        Catch ex As SqlException
            ' Reached for failures outside the inner Try, such as a bad column index, a date text
            ' that will not convert, or an error while deleting or updating a matched item. The
            ' remaining rows are not processed.
            LogERR("Error=" & ex.HResult, ex.Message, "JämförEP_Outlook")
            AvbrytSynk = True
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "JämförEP_Outlook")
            AvbrytSynk = True
        End Try
        ' Always returns 0; results travel only through the database, the calendar, the counters
        ' and AvbrytSynk.
        Return 0
    End Function

    ''' <summary>
    ''' For each calendar item whose entry ID matches no ListEP row, it builds a new booking in
    ''' Person and inserts it with SparaNyPost. The booking goes into a project's table in the
    ''' linked EventID form when a project is found, and into this table with the bare entry ID
    ''' otherwise. Matched items are left to JämförEP_Outlook. Errors are logged without setting
    ''' AvbrytSynk, and it always returns 0.
    ''' </summary>
    Function JämförOutlook_EP() As Integer
        Dim cnt As Integer
        Dim cntEP As Integer
        Dim cntO As Integer

        Dim EW_EntryID As String
        Dim EP_EntryID As String
        Dim Namn As String = ""
        Dim HeltDag As Boolean
        Dim BDag As Integer
        Dim StartTime As String
        Dim Startdatum As Date
        Dim Slutdatum As Date
        Dim SammaPost As Boolean
        Dim KatMS As String = ""
        Dim CreatedTime As Date
        Dim Projektnamn As String
        Dim UppR As Integer

        'Outlook to EP
        Try
            cntEP = Form1.ListEP.Items.Count
            cntO = Form1.ListMS.Items.Count
            ' EntryID i Outlook
            For p = 0 To cntO - 1
                EW_EntryID = Form1.ListMS.Items(p).SubItems(6).Text
                SammaPost = False
                ' Stops at the first row with the same entry ID; only items with no match at all
                ' get a new row.
                For f = 0 To cntEP - 1
                    EP_EntryID = Form1.ListEP.Items(f).SubItems(7).Text
                    ' Samma Entryid i Outlook och EP
                    If EP_EntryID = EW_EntryID Then
                        SammaPost = True
                        Exit For
                    End If
                Next f
                ' Ny post i Outlook
                If SammaPost = False Then
                    InitieraPerson()
                    Boolean.TryParse(Form1.ListMS.Items(p).SubItems(3).Text, HeltDag)
                    ' All-day hours come from working days. BeräknaArbetsdagar counts Monday to
                    ' Friday in the inclusive range, or every day if the start is on a weekend,
                    ' and each day counts 8 hours. Example: Friday to Monday counts 2 days, so Tid
                    ' is 16 and Duration 960.
                    If HeltDag Then
                        Startdatum = Form1.ListMS.Items(p).SubItems(1).Text
                        Slutdatum = Form1.ListMS.Items(p).SubItems(2).Text
                        ' Observera att slutdatum i Outlook är nästa dag och i EP samma dag
                        Slutdatum = DateAdd("d", -1, Slutdatum)
                        Person.StartDatum = Format$(Startdatum, "yyyy-MM-dd")
                        Person.SlutDatum = Format$(Slutdatum, "yyyy-MM-dd")
                        Person.Startkl = 0
                        Person.Slutkl = 0
                        Person.Tid = BeräknaArbetsdagar(Startdatum, Slutdatum)
                        Person.Tid = Person.Tid * 8
                        Person.Duration = Person.Tid * 60
                    Else
                        Startdatum = Form1.ListMS.Items(p).SubItems(1).Text
                        Slutdatum = Form1.ListMS.Items(p).SubItems(2).Text
                        Person.StartDatum = Format$(Startdatum, "yyyy-MM-dd")
                        Person.SlutDatum = Format$(Slutdatum, "yyyy-MM-dd")
                        ' Clock times are taken as HH:mm with the colon removed, so 14:05 becomes
                        ' 1405. HeladagenKl gets start and end rebuilt from the formatted date
                        ' plus CnvTimMin of that HHmm value, not the original date values.
                        StartTime = Format$(Startdatum, "HH:mm")
                        Person.Startkl = CInt(StartTime.Replace(":", ""))
                        StartTime = Format$(Slutdatum, "HH:mm")
                        Person.Slutkl = CInt(StartTime.Replace(":", ""))
                        BDag = HeladagenKl(CDate(Person.StartDatum + " " + CnvTimMin(Person.Startkl)), CDate(Person.SlutDatum + " " + CnvTimMin(Person.Slutkl)))
                        Person.Duration = BDag
                        ' Rounds like the pull branch of JämförEP_Outlook: CInt sends halves to
                        ' the even number, and anything under half an hour becomes 0 and then 1.
                        Person.Tid = CInt(Person.Duration / 60.0)
                        If Person.Tid < 1 Then Person.Tid = 1 ' Längre än noll
                        Person.VisaTim = True
                    End If
                    ' A new row always starts with Planned equal to Duration.
                    Person.Planned = Person.Duration
                    Person.Text = Form1.ListMS.Items(p).SubItems(4).Text
                    ' EventID starts as the bare entry ID; the project branch below may replace it
                    ' with the linked ";ID:entry;" form.
                    Person.EventID = Form1.ListMS.Items(p).SubItems(6).Text
                    Person.Resurser = ""
                    Person.Anteckning = Form1.ListMS.Items(p).SubItems(8).Text.Trim
                    ' Same category reduction as in JämförEP_Outlook, except that an item with no
                    ' categories also ends with Filter 0 here.
                    KatMS = Form1.ListMS.Items(p).SubItems(10).Text
                    KatMS = KatMS.ToLower
                    If Settings.KatSynka.Length > 0 Then
                        KatMS = KatMS.Replace(Settings.KatSynka.ToLower, "")
                    End If
                    If KatMS.Length > 0 Then
                        KatMS = KatMS.Replace(",", "")
                        Person.Filter = SökFilter(KatMS)
                    Else
                        Person.Filter = 0
                    End If
                    Person.Created = "Sync"
                    Person.CreatedTime = CDate(Form1.ListMS.Items(p).SubItems(7).Text)
                    Projektnamn = Form1.ListMS.Items(p).SubItems(9).Text.Trim
                    ' Column 9 is tried as a project name, first with HämtaUppdragRef and then
                    ' with SökProjektnamn. Namn, passed to both, later names the table to insert
                    ' into. Only a match found by SökProjektnamn triggers UpdateAppointmentAsync
                    ' on the item.
                    If Projektnamn.Length > 0 Then
                        UppR = HämtaUppdragRef(Projektnamn, Namn)
                        If UppR > 0 Then
                            Person.Uppdrag = -1
                            Person.Uppref = UppR
                        Else
                            UppR = SökProjektnamn(Projektnamn, Namn)
                            If UppR > 0 Then
                                Person.Uppdrag = -1
                                Person.Uppref = UppR
                                UpdateAppointmentAsync(EW_EntryID)
                            End If
                        End If
                        Person.Plats = Projektnamn
                        Person.LastModTime = CreatedTime
                    End If
                    ' With a project ref, the booking is written in the linked form that
                    ' JämförEP_Outlook and SökNyaEP search for. Example: table ID "r1" and entry
                    ' "abc" give Resurser ";R1;" and EventID ";R1:abc;". Without one, the row goes
                    ' into this table with the bare entry ID.
                    If Person.Uppref > 0 Then
                        Person.Ledig = 0 ' Upptagen.. Ledig visas av tablefontcolor
                        Person.Tabell = Namn
                        Person.Resurser = ";" + gsSynka.TabellID.ToUpper + ";"
                        Person.EventID = ";" + gsSynka.TabellID.ToUpper + ":" + EW_EntryID + ";" ' EW_EntryID ska in även här men nu kommer den från Outlook
                        ' SparaNyPost hands the new PostID back through cnt, which is used only
                        ' for the log line.
                        SparaNyPost(Namn, cnt)
                        LogSynk("---", "ADD New in EP", cnt, Namn)
                    Else
                        Person.Resurser = ""
                        Person.EventID = EW_EntryID ' EW_EntryID ska in även här men nu kommer den från Outlook
                        SparaNyPost(gsSynka.TabellID, cnt)
                        LogSynk("---", "ADD New in EP", cnt, gsSynka.TabellID)
                    End If

                End If
            Next p
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "JämförOutlook_EP")
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Steps one day at a time from Date1 to Date2 inclusive. Weekday with vbMonday numbers Monday
    ''' 1 to Sunday 7, so values above 5 are weekend days. Weekends are skipped unless Person.Helg
    ''' is nonzero, and a weekend start sets it to -1 so every day counts. Example: Saturday to
    ''' Monday gives 3, Friday to Monday gives 2, and Date2 before Date1 gives 0. Person.Helg may
    ''' change as a side effect.
    ''' </summary>
    Function BeräknaArbetsdagar(Date1 As Date, Date2 As Date) As Integer
        Dim i As Integer = 0
        Dim tempdate As Date

        tempdate = Date1
        If (Weekday(tempdate, vbMonday) > 5) Then Person.Helg = -1
        While (tempdate <= Date2)
            If (Weekday(tempdate, vbMonday) <= 5) Or Person.Helg Then i = i + 1
            tempdate = DateAdd("d", 1, tempdate)
        End While
        Return i
    End Function

    ''' <summary>
    ''' Writes the calendar-derived fields in Person over an existing row (table TabellID, row
    ''' PostID) after settling Helg, Ledig and Aktiv. It then refreshes the project status when
    ''' Uppref is set. cntMOD grows only on a one-row update, and errors are only logged, so the
    ''' caller carries on.
    ''' </summary>
    Private Sub SynkaTillSQL(TabellID As String, PostID As Integer, EWSid As String)
        Try
            ' Helg becomes 1 when the start or end falls on Saturday or Sunday; a weekday-only
            ' range leaves Helg as it was.
            If Weekday(Person.StartDatum, vbMonday) > 5 Or Weekday(Person.SlutDatum, vbMonday) > 5 Then Person.Helg = 1
            ' Ledig is 1 only for an absence category (SetLedig) in a table that is not linked;
            ' otherwise it is 0. HämtaFrånvaroKat replaces myCmd and closes myConn, so it must run
            ' before the command below is prepared.
            If HämtaFrånvaroKat(Person.Filter) = 1 Then
                If ÄrTabellKopplad(TabellID) Then
                    Person.Ledig = 0
                Else
                    Person.Ledig = 1
                End If
            Else
                Person.Ledig = 0
            End If
            ' Aktiv comes from the stored row. A title ending in "-klar", "- klar", "-klart" or "-
            ' klart", in any case, turns it off. Example: "Montage - Klart" matches "- klart"
            ' after lower-casing. An inactive row is never switched back on here.
            Person.Aktiv = HämtaAktiv(TabellID, PostID)
            If Person.Aktiv = True Then
                Dim txt As String
                txt = Person.Text
                txt = txt.ToLower
                If txt.EndsWith("-klar", StringComparison.OrdinalIgnoreCase) OrElse txt.EndsWith("- klar", StringComparison.OrdinalIgnoreCase) Then
                    Person.Aktiv = False
                End If
                If txt.EndsWith("-klart", StringComparison.OrdinalIgnoreCase) OrElse txt.EndsWith("- klart", StringComparison.OrdinalIgnoreCase) Then
                    Person.Aktiv = False
                End If
            End If
            ConnectToDB()
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd.Connection = myConn
            ' Every calendar-side field is written. LastModified gets this table's ID, and
            ' LastModTime comes from Person rather than the clock.
            myCmd.CommandText = "UPDATE [" + TabellID + "]SET [Text]=@Text,[Aktiv]=@Aktiv,[Startdatum]=@Startdatum,[Slutdatum]=@Slutdatum,[Startkl]=@Startkl,[Slutkl]=@Slutkl,[Larmkl]=@Larmkl,[Helg]=@Helg,[Tid]=@Tid,[Duration]=@Duration,
                [Planned]=@Planned,[VisaTim]=@VisaTim,[Filter]=@Filter,[Ledig]=@Ledig,[Anteckning]=@Anteckning,[LastModified]=@LastModified,[LastModTime]=@Lastmodtime WHERE [PostID]=" & PostID
            With myCmd.Parameters
                .Clear()
                .Add("@Text", SqlDbType.VarChar, 60).Value = Person.Text
                .Add("@Aktiv", SqlDbType.SmallInt).Value = Person.Aktiv
                .Add("@Startdatum", SqlDbType.DateTime).Value = Person.StartDatum
                .Add("@Slutdatum", SqlDbType.DateTime).Value = Person.SlutDatum
                .Add("@Startkl", SqlDbType.SmallInt).Value = Person.Startkl
                .Add("@Slutkl", SqlDbType.SmallInt).Value = Person.Slutkl
                .Add("@Larmkl", SqlDbType.SmallInt).Value = Person.LarmKl
                .Add("@Helg", SqlDbType.SmallInt).Value = Person.Helg
                .Add("@Tid", SqlDbType.SmallInt).Value = Person.Tid
                .Add("@Duration", SqlDbType.Int).Value = Person.Duration
                .Add("@Planned", SqlDbType.Int).Value = Person.Planned
                .Add("@VisaTim", SqlDbType.Bit).Value = Person.VisaTim
                .Add("@Filter", SqlDbType.SmallInt).Value = Person.Filter
                .Add("@Ledig", SqlDbType.SmallInt).Value = Person.Ledig
                If Person.Anteckning.Length > 0 Then
                    .Add("@Anteckning", SqlDbType.Text).Value = Person.Anteckning.Trim
                Else
                    .Add("@Anteckning", SqlDbType.Text).Value = ""
                End If
                .Add("@Lastmodified", SqlDbType.VarChar, 30).Value = gsSynka.TabellID
                .Add("@Lastmodtime", SqlDbType.DateTime).Value = Person.LastModTime
            End With
            If myCmd.ExecuteNonQuery = 1 Then
                cntMOD += 1
            End If
            myCmd.Connection.Close()
            myConn.Close()
            ' Reached only when the UPDATE did not throw, so a failed write skips the project
            ' status refresh.
            If Person.Uppref > 0 Then
                UpdateProjectStatus(Person.Uppref)
            End If
        Catch ex As SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "SynkaTillSQL")
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SynkaTillSQL")
        End Try
    End Sub

    ''' <summary>
    ''' Saves the link fields of Person (Aktiv, Resurser, EventID and the change stamps) to an
    ''' existing row, after deciding Ledig and Aktiv much as SynkaTillSQL does. cntADD grows on a
    ''' one-row update, the project status is refreshed when Uppref is set, and errors are only
    ''' logged.
    ''' </summary>
    Sub SparaPost(TabellID As String, PostID As Integer)
        Try
            If HämtaFrånvaroKat(Person.Filter) = 1 Then
                If ÄrTabellKopplad(TabellID) Then
                    Person.Ledig = 0
                Else
                    Person.Ledig = 1
                End If
            Else
                Person.Ledig = 0
            End If
            Person.Aktiv = HämtaAktiv(TabellID, PostID)
            If Person.Aktiv = True Then
                Dim txt As String
                txt = Person.Text
                txt = txt.ToLower
                ' The text must be longer than the suffix, so a title that is exactly "-klart"
                ' keeps Aktiv. Unlike SynkaTillSQL, only the "-klart" and "- klart" endings are
                ' checked.
                If txt.Length > 6 Then
                    If txt.Substring(txt.Length - 6, 6) = "-klart" Then
                        Person.Aktiv = False
                    End If
                End If
                If txt.Length > 7 Then
                    If txt.Substring(txt.Length - 7, 7) = "- klart" Then
                        Person.Aktiv = False
                    End If
                End If
            End If
            ' HämtaAktiv replaces myCmd and closes myConn, so the connection is made after it.
            ConnectToDB()
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd.Connection = myConn

            myCmd.CommandText = "UPDATE [" + TabellID + "]SET [Aktiv]=@Aktiv,
                                        [Resurser]=@Resurser,
                                        [EventID]=@EventID,
                                        [LastModified]=@LastModified,
                                        [LastModTime]=@Lastmodtime WHERE [PostID]=" & PostID
            With myCmd.Parameters
                .Clear()
                .Add("@Aktiv", SqlDbType.SmallInt).Value = Person.Aktiv
                .Add("@Resurser", SqlDbType.Text).Value = Person.Resurser
                ' An empty EventID is stored as NULL, which SökNyaEP's first query looks for.
                ' Person.EventID must not be Nothing here, or Length throws into the catch.
                If Person.EventID.Length = 0 Then
                    .Add("@EventID", SqlDbType.Text).Value = DBNull.Value
                Else
                    .Add("@EventID", SqlDbType.Text).Value = Person.EventID
                End If
                .Add("@Lastmodified", SqlDbType.VarChar, 30).Value = gsSynka.TabellID
                ' A LastModTime equal to Date.MinValue is stored as the current time.
                If Person.LastModTime = Date.MinValue Then
                    .Add("@Lastmodtime", SqlDbType.DateTime).Value = Now
                Else
                    .Add("@Lastmodtime", SqlDbType.DateTime).Value = Person.LastModTime
                End If
            End With
            If myCmd.ExecuteNonQuery = 1 Then
                cntADD += 1
            End If
            myCmd.Connection.Close()
            myConn.Close()
            If Person.Uppref > 0 Then
                UpdateProjectStatus(Person.Uppref)
            End If
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SparaPost")
        End Try
    End Sub

    ''' <summary>
    ''' Inserts Person as a new row in table TabellID and returns the new PostID through the ByRef
    ''' argument. The ID is one past the largest PostID. In an empty table ExecuteScalar returns
    ''' Nothing, CInt makes that 0, and the first row gets 1. SetColData must run after the ID is
    ''' read and before the INSERT runs, because it fills both the column text and the parameters.
    ''' </summary>
    Sub SparaNyPost(TabellID As String, ByRef PostID As Integer)
        Try
            ConnectToDB()
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd.Connection = myConn
            myCmd.Parameters.Clear()
            myCmd.CommandText = "SELECT TOP 1 [PostID] FROM [" + TabellID + "] ORDER BY [PostID] DESC"
            PostID = CInt(myCmd.ExecuteScalar)
            PostID += 1
            SetColData(TabellID, PostID) ' Lägger in data i ColData & ValData
            myCmd.CommandText = "INSERT INTO [" + TabellID + "] (" & ColData & ") VALUES (" & ValData & ")"
            ' cntADD counts only an INSERT that hits exactly one row. If the INSERT throws, PostID
            ' still holds the computed value and the error is only logged.
            If myCmd.ExecuteNonQuery = 1 Then
                cntADD += 1
            End If
            myConn.Close()
            If Person.Uppref > 0 Then
                UpdateProjectStatus(Person.Uppref)
            End If
        Catch ex As SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "SparaNyPost")
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SparaNyPost")
        End Try
    End Sub

    ''' <summary>
    ''' Builds ColData and ValData, then clears and refills myCmd.Parameters, so myCmd must already
    ''' be the command that will run the INSERT. Most values come from Person. Some are fixed for a
    ''' new row: Aktiv -1, Resurs 0, Deleted False, LastModified and LastModTime NULL, and CreatedTime
    ''' now; Created is Person.Created.
    ''' </summary>
    Private Sub SetColData(TabellID As String, PostID As Integer)
        ColData = "[PostID],[Startdatum],[Slutdatum],[KvittDatum],[Text],[Tid],[Aktiv],[Startkl],[Slutkl],[Larmkl],[Helg],[Tabell],[Post],[Prioritet],[Repetera],[Deadline]," &
                    "[DateDeadline],[Filter],[Uppdrag],[Uppref],[DebTid],[Resurs],[Resurser],[OrigStartdatum],[OrigSLutdatum],[OrigTid],[Anteckning],[Duration]," &
                    "[Planned],[Created],[CreatedTime],[LastModified],[LastModTime],[Parent],[Summaryref],[Summary],[WBS],[WBSID],[Disposition],[VisaTim],[Kostnad]," &
                    "[Ledig],[Levererad],[Fakturerad],[Checkbox3],[Checkbox4],[VerkligTid],[PlanTid],[PlanModify],[Dokument]," &
                    "[ForegAktivitet],[SerieMS],[Kundref],[Kontaktref],[Export],[LåsDatum],[Löpande],[Dokref],[Intervall],[MånadTyp],[MånadSteg],[MånadDag],[Veckodagar]," &
                    "[SerieTyp],[SerieSlut],[Eventid]," &
                    "[Privat],[TypAvJobb],[Kortare],[Avdelning],[HelaPerioden],[TextHighlight],[Signatur],[Kalender]," &
                    "[BeställtAv],[Deleted],[Plats],[Arbetsorder],[ExtSystem],[Ordernr],[PrelBokad],[PlanStopp],[KlarOkvitt],[ImportDate],[BundleRef]," &
                    "[InternRef],[Milestone],[BeredningKlar],[Planerad]"
        ValData = "@PostID,@Startdatum,@Slutdatum,@Kvittdatum,@Text,@Tid,@Aktiv,@Startkl,@Slutkl,@Larmkl,@Helg,@Tabell,@Post,@Prioritet,@Repetera,@Deadline," &
                    "@Datedeadline,@Filter,@Uppdrag,@Uppref,@Debtid,@Resurs,@Resurser,@Origstartdatum,@Origslutdatum,@Origtid,@Anteckning,@Duration," &
                    "@Planned,@Created,@CreatedTime,@LastModified,@LastModTime,@Parent,@Summaryref,@Summary,@WBS,@WBSID,@Disposition,@Visatim,@Kostnad," &
                    "@Ledig,@Levererad,@Fakturerad,@Checkbox3,@Checkbox4,@Verkligtid,@PlanTid,@PlanModify,@Dokument," &
                    "@Foregaktivitet,@SerieMS,@Kundref,@Kontaktref,@Export,@Låsdatum,@Löpande,@Dokref,@Intervall,@Månadtyp,@Månadsteg,@Månaddag,@Veckodagar," &
                    "@SerieTyp,@SerieSlut,@Eventid," &
                    "@Privat,@Typavjobb,@Kortare,@Avdelning,@Helaperioden,@Texthighlight,@Signatur,@Kalender," &
                    "@Beställtav,@Deleted,@Plats,@Arbetsorder,@Extsystem,@Ordernr,@Prelbokad,@Planstopp,@Klarokvitt,@Importdate,@Bundleref," &
                    "@Internref,@Milestone,@Beredningklar,@Planerad"
        ' Same weekend rule as in SynkaTillSQL, applied before Helg becomes a parameter.
        If Weekday(Person.StartDatum, vbMonday) > 5 Or Weekday(Person.SlutDatum, vbMonday) > 5 Then Person.Helg = 1
        With myCmd.Parameters
            .Clear()
            .Add("@PostID", SqlDbType.Int).Value = PostID
            ' Dates go in as yyyy-MM-dd text for DateTime parameters. The same values fill
            ' OrigStartdatum and OrigSlutdatum, and OrigTid equals Tid, so a new row starts with
            ' its original and current plan equal.
            .Add("@Startdatum", SqlDbType.DateTime).Value = Format$(Person.StartDatum, "yyyy-MM-dd")
            .Add("@Slutdatum", SqlDbType.DateTime).Value = Format$(Person.SlutDatum, "yyyy-MM-dd")
            .Add("@KvittDatum", SqlDbType.DateTime).Value = DBNull.Value
            .Add("@Text", SqlDbType.VarChar, 60).Value = Person.Text
            .Add("@Tid", SqlDbType.SmallInt).Value = Person.Tid
            .Add("@Aktiv", SqlDbType.SmallInt).Value = -1
            .Add("@Startkl", SqlDbType.SmallInt).Value = Person.Startkl
            .Add("@Slutkl", SqlDbType.SmallInt).Value = Person.Slutkl
            .Add("@Larmkl", SqlDbType.SmallInt).Value = Person.LarmKl
            .Add("@Helg", SqlDbType.SmallInt).Value = Person.Helg
            If TabellID.Length > 0 Then
                .Add("@Tabell", SqlDbType.VarChar, 40).Value = TabellID
            Else
                .Add("@Tabell", SqlDbType.VarChar, 40).Value = ""
            End If
            ' Post repeats the new PostID, and Tabell holds the table name passed in.
            .Add("@Post", SqlDbType.Int).Value = PostID
            .Add("@Prioritet", SqlDbType.SmallInt).Value = Person.Prioritet
            .Add("@Repetera", SqlDbType.Int).Value = Person.Repetera
            .Add("@Deadline", SqlDbType.SmallInt).Value = Person.Deadline
            ' A DateDeadline equal to Date.MinValue is written as NULL; SerieSlut is handled the
            ' same way.
            If Person.DateDeadline = Date.MinValue Then
                .Add("@Datedeadline", SqlDbType.DateTime).Value = DBNull.Value
            Else
                .Add("@Datedeadline", SqlDbType.DateTime).Value = Person.DateDeadline
            End If
            .Add("@Filter", SqlDbType.SmallInt).Value = Person.Filter
            .Add("@Uppdrag", SqlDbType.SmallInt).Value = Person.Uppdrag
            .Add("@Uppref", SqlDbType.Int).Value = Person.Uppref
            .Add("@DebTid", SqlDbType.Int).Value = Person.DebTid
            .Add("@Resurs", SqlDbType.Int).Value = 0

            If Person.Resurser.Length > 0 Then
                .Add("@Resurser", SqlDbType.Text).Value = Person.Resurser
            Else
                .Add("@Resurser", SqlDbType.Text).Value = ""
            End If

            .Add("@Origstartdatum", SqlDbType.DateTime).Value = Format$(Person.StartDatum, "yyyy-MM-dd")
            .Add("@Origslutdatum", SqlDbType.DateTime).Value = Format$(Person.SlutDatum, "yyyy-MM-dd")
            .Add("@Origtid", SqlDbType.SmallInt).Value = Person.Tid
            If Person.Anteckning.Length > 0 Then
                .Add("@Anteckning", SqlDbType.Text).Value = Person.Anteckning.Trim
            Else
                .Add("@Anteckning", SqlDbType.Text).Value = ""
            End If
            .Add("@Duration", SqlDbType.Int).Value = Person.Duration
            .Add("@Planned", SqlDbType.Int).Value = Person.Planned
            .Add("@Created", SqlDbType.VarChar, 30).Value = Person.Created
            .Add("@CreatedTime", SqlDbType.DateTime).Value = Now
            .Add("@LastModified", SqlDbType.VarChar, 30).Value = DBNull.Value
            .Add("@LastModTime", SqlDbType.DateTime).Value = DBNull.Value
            .Add("@Parent", SqlDbType.Int).Value = Person.Parent
            .Add("@Summaryref", SqlDbType.Int).Value = Person.SummaryRef
            .Add("@Summary", SqlDbType.SmallInt).Value = Person.Summary
            If Person.WBS.Length > 0 Then
                .Add("@WBS", SqlDbType.VarChar, 17).Value = Person.WBS
            Else
                .Add("@WBS", SqlDbType.VarChar, 17).Value = ""
            End If
            .Add("@WBSID", SqlDbType.SmallInt).Value = Person.WBSID
            .Add("@Disposition", SqlDbType.Int).Value = Person.Disposition
            .Add("@VisaTim", SqlDbType.Bit).Value = Person.VisaTim
            .Add("@Kostnad", SqlDbType.Float).Value = Person.Kostnad
            .Add("@Ledig", SqlDbType.SmallInt).Value = Person.Ledig
            .Add("@Levererad", SqlDbType.SmallInt).Value = Person.Checkbox1
            .Add("@Fakturerad", SqlDbType.SmallInt).Value = Person.checkbox2

            .Add("@Checkbox3", SqlDbType.SmallInt).Value = Person.Checkbox3
            .Add("@Checkbox4", SqlDbType.SmallInt).Value = Person.Checkbox4
            .Add("@VerkligTid", SqlDbType.Float).Value = 0
            .Add("@PlanTid", SqlDbType.Int).Value = DBNull.Value
            .Add("@PlanModify", SqlDbType.Bit).Value = Person.PlanModify
            .Add("@Dokument", SqlDbType.VarChar, 255).Value = DBNull.Value
            .Add("@ForegAktivitet", SqlDbType.VarChar, 255).Value = DBNull.Value
            .Add("@SerieMS", SqlDbType.Bit).Value = False
            .Add("@Kundref", SqlDbType.Int).Value = 0
            .Add("@Kontaktref", SqlDbType.Int).Value = 0
            .Add("@Export", SqlDbType.SmallInt).Value = 0
            .Add("@LåsDatum", SqlDbType.Bit).Value = Person.LåsDatum
            .Add("@Löpande", SqlDbType.Bit).Value = False
            .Add("@Dokref", SqlDbType.Text).Value = DBNull.Value
            .Add("@Intervall", SqlDbType.SmallInt).Value = Person.Intervall
            .Add("@Månadtyp", SqlDbType.Bit).Value = Person.MånadTyp
            .Add("@Månadsteg", SqlDbType.SmallInt).Value = Person.MånadSteg
            .Add("@Månaddag", SqlDbType.SmallInt).Value = Person.MånadDag
            .Add("@Veckodagar", SqlDbType.SmallInt).Value = Person.Veckodagar
            .Add("@Serietyp", SqlDbType.SmallInt).Value = Person.SerieTyp
            If Person.SerieSlut = Date.MinValue Then
                .Add("@Serieslut", SqlDbType.DateTime).Value = DBNull.Value
            Else
                .Add("@Serieslut", SqlDbType.DateTime).Value = Person.SerieSlut
            End If
            ' EventID is written as given, so the caller chooses between the bare entry ID and the
            ' ";ID:entry;" form.
            .Add("@Eventid", SqlDbType.Text).Value = Person.EventID
            .Add("@Privat", SqlDbType.SmallInt).Value = 0
            .Add("@Typavjobb", SqlDbType.SmallInt).Value = 0
            .Add("@Kortare", SqlDbType.SmallInt).Value = 0
            .Add("@Avdelning", SqlDbType.VarChar, 20).Value = DBNull.Value
            .Add("@Helaperioden", SqlDbType.Bit).Value = DBNull.Value
            .Add("@Texthighlight", SqlDbType.Int).Value = DBNull.Value
            .Add("@Kalender", SqlDbType.SmallInt).Value = DBNull.Value
            .Add("@Signatur", SqlDbType.VarChar, 8).Value = DBNull.Value
            .Add("@Beställtav", SqlDbType.VarChar, 60).Value = DBNull.Value
            .Add("@Deleted", SqlDbType.Bit).Value = False
            .Add("@Plats", SqlDbType.VarChar, 60).Value = DBNull.Value
            .Add("@Arbetsorder", SqlDbType.VarChar, 15).Value = DBNull.Value
            .Add("@Extsystem", SqlDbType.VarChar, 3).Value = DBNull.Value
            .Add("@Ordernr", SqlDbType.VarChar, 20).Value = DBNull.Value
            .Add("@Prelbokad", SqlDbType.SmallInt).Value = 0
            .Add("@Planstopp", SqlDbType.SmallInt).Value = 0
            .Add("@Klarokvitt", SqlDbType.SmallInt).Value = 0
            .Add("@Importdate", SqlDbType.DateTime).Value = DBNull.Value
            .Add("@Bundleref", SqlDbType.Int).Value = 0
            .Add("@Internref", SqlDbType.Int).Value = 0
            .Add("@Milestone", SqlDbType.Int).Value = DBNull.Value
            .Add("@Beredningklar", SqlDbType.SmallInt).Value = 0
            .Add("@Planerad", SqlDbType.SmallInt).Value = 0
        End With
    End Sub
    ''' <summary>
    ''' Returns 1 when tblFilter has a row for this FilterNr with SetLedig true, and 0 otherwise.
    ''' With several rows the last one read decides, and a missing row gives 0. It replaces the
    ''' shared myCmd with a new command on myConn and closes myConn when done.
    ''' </summary>
    Function HämtaFrånvaroKat(Index As Integer) As Integer
        Dim Frånvaro As Integer = 0
        Dim Ledig As Boolean

        Try
            ConnectToDB()
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd = myConn.CreateCommand
            myCmd.CommandText = "SELECT [SetLedig] FROM [tblFilter] WHERE [FilterNr]= " & Index
            myReader = myCmd.ExecuteReader
            While myReader.Read
                Ledig = myReader.GetBoolean(0)
            End While
            myReader.Close()
            myConn.Close()
        Catch ex As System.IO.IOException
        Finally
            If myReader IsNot Nothing Then myReader.Close()
            myConn.Close()
        End Try
        If Ledig Then Frånvaro = 1 Else Frånvaro = 0
        Return Frånvaro
    End Function

    ''' <summary>
    ''' Returns Person.EventID in the ";a;b;" form with exactly one "USER:key" pair for the current
    ''' user, where USER is gsSynka.User upper-cased and key is gKeyID as is. Other pairs keep their
    ''' order, and the new pair goes last. Example: ";R2:abc;U1:old;" for user "u1" and key "k9"
    ''' becomes ";R2:abc;U1:k9;". An empty EventID gives ";U1:k9;". On any error the single-pair
    ''' form is returned after logging.
    ''' </summary>
    Function SparaEntryIDKopplad() As String
        Dim EventID As String = Person.EventID
        Dim expectedKey As String
        Dim startIndex As Integer

        Try
            ' Om EventID saknas, returnera en ny EventID med bara den aktuella sammansättningen
            If String.IsNullOrEmpty(EventID) Then
                Return ";" & gsSynka.User.ToUpperInvariant() & ":" & gKeyID & ";"
            End If

            ' Kontrollera att strängen börjar med ett semikolon
            If EventID.Length > 0 Then
                ' Om EventID inte inleds med ";" leta fram det första semikolonet och klipp bort allt före
                If Not EventID.StartsWith(";") Then
                    ' Text before the first ";" is dropped, so "x;R2:abc;" becomes ";R2:abc;".
                    ' With no ";" at all, the result is the new pair alone.
                    startIndex = EventID.IndexOf(";"c)
                    If startIndex >= 0 Then
                        EventID = EventID.Substring(startIndex)
                    Else
                        Return ";" & gsSynka.User.ToUpperInvariant() & ":" & gKeyID & ";"
                    End If
                End If

                ' Om strängen enbart består av ";", returnera bara den aktuella sammansättningen
                If EventID = ";" Then Return ";" & gsSynka.User.ToUpperInvariant() & ":" & gKeyID & ";"

                ' Definiera den förväntade uppdateringen
                expectedKey = ";" & gsSynka.User.ToUpperInvariant() & ":" & gKeyID & ";"

                ' Om den sparade EventID redan innehåller den aktuella matchsträngen – gör ingenting
                If EventID.Contains(expectedKey) Then
                    ' An EventID that already holds the exact pair is returned unchanged.
                    Return EventID
                Else
                    ' Denna EventID måste uppdateras.
                    ' A. Dela in strängen i delar (avgränsade med ";")
                    ' B. Filtrera bort eventuella tomma poster och poster som börjar med gsSynka.User följt av ":".
                    ' C. Lägg till den aktuella sammansättningen och skapa en ny sträng.
                    Dim parts As List(Of String)
                    Dim splitted As String() = EventID.Split(";"c)
                    ' Empty parts are dropped, so doubled ";;" collapse, and the rebuilt string
                    ' starts and ends with a single ";".
                    parts = splitted.Where(Function(x) x <> "").ToList()
                    Dim prefixToRemove As String = gsSynka.User.ToUpperInvariant() & ":"
                    parts.RemoveAll(Function(x) x.StartsWith(prefixToRemove))
                    parts.Add(prefixToRemove & gKeyID)
                    Return ";" & String.Join(";", parts) & ";"
                End If
            Else
                ' Om den sparade EventID är tom, skapa en ny EventID med bara den nya sammansättningen
                Return ";" & gsSynka.User.ToUpperInvariant() & ":" & gKeyID & ";"
            End If

        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SparaEntryIDKopplad")
            Return ";" & gsSynka.User.ToUpperInvariant() & ":" & gKeyID & ";"
        End Try
    End Function

    ''' <summary>
    ''' Sends bookings not yet in the calendar, in two phases that both use ListEP as a work list.
    ''' First, rows of this table with no EventID inside the DateFrom to DateTo window are added as
    ''' appointments, and the new ID is saved. Then rows of each table in ListaKopplade that list
    ''' this table's ID among their resources, but hold no pair for it in EventID, are added, and
    ''' the user's pair is merged into their EventID. Rows whose filter is in Settings.KatExcept, or
    ''' whose PrelBokad resolves nonzero, are skipped.
    ''' </summary>
    Public Async Function SökNyaEP() As Task
        Dim cnt As Integer
        Dim cntTabels As Integer
        Dim cmnd As String
        Dim Kol As String
        Dim EP_DatumHHmm As String
        Dim Datum As Date
        Dim Startdatum As String
        Dim Slutdatum As String
        Dim EP_PostID As Integer
        Dim Pos As Integer
        Dim UppREP As Integer
        Dim PrelBokad As Integer
        Dim EP_Namn As String = ""
        Dim ResTabellName As String
        Dim p As Integer
        Dim NyKoll As Boolean
        Dim TabellData As String
        Dim KatEPOL As String
        Dim KatExcept As String

        ' Kolla efter nya poster i EP (rena EP poster)
        Form1.ListEP.Items.Clear()
        ' ListEP gets this routine's own column layout: 1 start, 2 end, 3 and 4 clock times, 5
        ' text, 6 Deleted, 7 EventID, 8 change time, 9 PostID, 10 table, 11 note, 12 Uppref, 13
        ' Filter, 14 Ledig, 15 Dokref, 16 Larmkl, 17 Planned, 18 PlanModify.
        Form1.ListEP.Refresh()
        Try
            Kol = "[" + gsSynka.TabellID + "]"
            ' A row qualifies if it starts inside DateFrom to DateTo, or starts before DateFrom
            ' and ends on or after it. Example: with a window from day 10 to day 20, a row from
            ' day 5 to day 12 qualifies by the second clause. Rows from day 5 to day 8, or
            ' starting on day 21, do not.
            cmnd = "((" & Kol & ".[Startdatum] >= '" & Format$(DateFrom, "yyyy-MM-dd") & "' AND " & Kol & ".[Startdatum] <= '" & Format$(DateTo, "yyyy-MM-dd") & "')"
            cmnd = cmnd & " OR (" & Kol & ".[Slutdatum] >= '" & Format$(DateFrom, "yyyy-MM-dd") & "' AND " & Kol & ".[Startdatum] < '" & Format$(DateFrom, "yyyy-MM-dd") & "'))"
            TabellData = "SELECT [PostID],[Startdatum],[Slutdatum],[Startkl],[Slutkl],[Larmkl],[Text],[Deleted],[EventID],[Uppref],[PrelBokad],[Anteckning],[Filter]," &
                "[Ledig],[LastModTime],[CreatedTime],[Dokref],[Planned],[PlanModify] FROM"
            ' Nya poster i EP
            cmnd = TabellData & " [" + gsSynka.TabellID + "] WHERE ([EventID] IS NULL OR [EventID] LIKE '') AND " & cmnd & " AND [Deleted] = 0"
            ' Only rows with EventID NULL or empty and Deleted = 0 are read, so linked or
            ' soft-deleted rows never reach the calendar from this phase.
            ConnectToDB()
            If myConn.State = ConnectionState.Closed Then
                myConn.Open()
            End If
            myCmd = myConn.CreateCommand
            myCmd.CommandText = cmnd
            myReader = myCmd.ExecuteReader
            If myReader.HasRows Then
                While myReader.Read
                    ' The change time for column 8 is LastModTime, or CreatedTime when LastModTime
                    ' is NULL.
                    If IsDBNull(myReader.Item("LastModTime")) Then Datum = myReader.Item("CreatedTime") Else Datum = myReader.Item("LastModTime")
                    NyKoll = True
                    ' Vilken kategori?
                    Person.Filter = myReader.Item("Filter")
                    ' The filter name and Settings.KatExcept are both wrapped in ";" and
                    ' lower-cased, so only a whole name matches. Example: KatExcept "A;Bc" gives
                    ' ";a;bc;". Filter "Bc" gives ";bc;", which is found, so the row is skipped;
                    ' "B" gives ";b;", which is not. Filter 0 is never excluded.
                    If Settings.KatExcept.Length > 0 And Person.Filter > 0 Then
                        KatEPOL = ";" + HämtaFilternamn(Person.Filter) + ";"
                        KatEPOL = KatEPOL.ToLower
                        KatExcept = ";" + Settings.KatExcept + ";"
                        KatExcept = KatExcept.ToLower
                        Pos = InStr(1, KatExcept, KatEPOL)
                        If Pos > 0 Then NyKoll = False
                    End If
                    If NyKoll Then
                        ' Prelbokad
                        UppREP = myReader.Item("Uppref")
                        ' With a project ref, ProjektStatusOffert decides first, and the row's own
                        ' PrelBokad is used only when that returns 0. Rows are queued only when
                        ' the final value is 0.
                        If UppREP > 0 Then
                            PrelBokad = ProjektStatusOffert(UppREP)
                            If PrelBokad = 0 Then
                                PrelBokad = myReader.Item("PrelBokad")
                            End If
                        Else
                            PrelBokad = myReader.Item("PrelBokad")
                        End If
                        ' Leta ny post i EP eller Outlook som saknas län nu
                        If (myReader.Item("Startkl") > 0 Or myReader.Item("Slutkl") > 0) Then
                            EP_DatumHHmm = Format$(myReader.Item("Startdatum"), "yyyy-MM-dd ") + CnvTimMin(CInt(myReader.Item("Startkl")))
                            Startdatum = EP_DatumHHmm
                            EP_DatumHHmm = Format$(myReader.Item("Slutdatum"), "yyyy-MM-dd ") + CnvTimMin(CInt(myReader.Item("Slutkl")))
                            Slutdatum = EP_DatumHHmm
                        Else
                            Startdatum = Format$(myReader.Item("Startdatum"), "yyyy-MM-dd")
                            Slutdatum = Format$(myReader.Item("Slutdatum"), "yyyy-MM-dd")
                        End If
                        If PrelBokad = 0 Then
                            ' The array order must follow the column layout, since the loop below
                            ' reads by index. Appending an empty string turns NULL text columns
                            ' into empty text.
                            Form1.ListEP.Items.Add(New ListViewItem(New String() {"", Startdatum, Slutdatum, myReader.Item("Startkl"),
                                                            myReader.Item("Slutkl"), myReader.Item("Text"), myReader.Item("Deleted"), myReader.Item("EventID") & "",
                                                            Format(Datum, "yyyy-MM-dd HH:mm:ss"), myReader.Item("PostID"),
                                                            gsSynka.TabellID + "", myReader.Item("Anteckning") & "", myReader.Item("Uppref"),
                                                            myReader.Item("Filter"), myReader.Item("Ledig"), myReader.Item("Dokref") & "",
                                                            myReader.Item("Larmkl"), myReader.Item("Planned"), myReader.Item("PlanModify") & ""}))
                        End If
                    End If
                End While
            End If
            myReader.Close()
            myConn.Close()
            If Form1.ListEP.Items.Count > 0 Then LogSynk("---", "ADD New in resource tables = " & Form1.ListEP.Items.Count, 0, "")

            ' Person is rebuilt for each queued row, with Tid as calendar days times 8, weekends
            ' included. Example: Monday to Friday gives 5 days, so Tid is 40 and Duration 2400.
            For cnt = 0 To Form1.ListEP.Items.Count - 1
                InitieraPerson()
                With Form1.ListEP.Items(cnt)
                    Person.Text = .SubItems(5).Text
                    Person.StartDatum = .SubItems(1).Text
                    Person.SlutDatum = .SubItems(2).Text
                    Person.Startkl = .SubItems(3).Text
                    Person.Slutkl = .SubItems(4).Text
                    Person.Tid = DateDiff("d", Person.StartDatum, Person.SlutDatum) + 1
                    Person.Tid = Person.Tid * 8
                    Person.Duration = Person.Tid * 60
                    Person.LarmKl = .SubItems(16).Text
                    Dim PlanModify As String
                    ' Hämta kolumnen - var noga med att den existerar
                    PlanModify = .SubItems(18).Text

                    ' The PlanModify text is compared with "true" after trimming and lower-casing;
                    ' empty or any other text counts as False.
                    If String.IsNullOrWhiteSpace(PlanModify) Then
                        Person.PlanModify = False
                    Else
                        ' Konvertera sträng till Boolean: till exempel "TRUE" eller "true" => True
                        Person.PlanModify = (PlanModify.Trim().ToLower() = "true")
                    End If

                    If Person.PlanModify Then
                        Person.Planned = .SubItems(17).Text
                    Else
                        Person.Planned = Person.Duration
                    End If
                    Person.Anteckning = .SubItems(11).Text.Trim
                    Person.Uppref = .SubItems(12).Text
                    Person.Filter = .SubItems(13).Text
                    Person.Ledig = .SubItems(14).Text
                    Person.Dokref = .SubItems(15).Text

                    EP_Namn = Form1.ListEP.Items(cnt).SubItems(10).Text
                    EP_PostID = CInt(Form1.ListEP.Items(cnt).SubItems(9).Text)
                End With
                HämtaPost(EP_Namn, EP_PostID)
                ' Awaited, so gKeyID is read only after AddAppointmentAsync completes, which also
                ' counts the new event in cntADD.
                Await AddAppointmentAsync()
                Person.EventID = gKeyID
                Person.LastModified = "Sync"
                SparaEntryIDNy(EP_Namn, EP_PostID)

            Next cnt

            ' Emptied so the linked-table phase starts from an empty list.
            Form1.ListEP.Items.Clear()

        Catch ex As SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "SökNyaEP")
            AvbrytSynk = True
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SökNyaEP")
            AvbrytSynk = True
        Finally
            myReader.Close()
            myConn.Close()
        End Try

        ' Runs even when the first phase set AvbrytSynk, and is skipped when ListaKopplade is
        ' Nothing or empty.
        If ListaKopplade IsNot Nothing AndAlso ListaKopplade.Count > 0 Then
            cntTabels = ListaKopplade.Count - 1
            For p = 0 To cntTabels
                ResTabellName = ListaKopplade(p)
                Kol = "[" + ResTabellName + "]"
                Try
                    cmnd = "((" & Kol & ".[Startdatum] >= '" & Format$(DateFrom, "yyyy-MM-dd") & "' AND " & Kol & ".[Startdatum] <= '" & Format$(DateTo, "yyyy-MM-dd") & "')"
                    cmnd = cmnd & " OR (" & Kol & ".[Slutdatum] >= '" & Format$(DateFrom, "yyyy-MM-dd") & "' AND " & Kol & ".[Startdatum] < '" & Format$(DateFrom, "yyyy-MM-dd") & "'))"
                    TabellData = "SELECT [PostID],[Startdatum],[Slutdatum],[Startkl],[Slutkl],[Larmkl],[Text],[Deleted],[PrelBokad],[EventID],[Uppref],[Anteckning]," &
                        "[Filter],[Ledig],[LastModTime],[CreatedTime],[Dokref],[Planned],[PlanModify] FROM"
                    ' Är EP post Resursen och koppla till en post i Outlook
                    cmnd = TabellData & " [" + ResTabellName + "] WHERE [Resurser] LIKE '%' + @Resurs + '%' AND ([EventID] NOT LIKE '%;' + @Resurs + ':%'" & " OR [EventID] IS NULL OR [EventID] LIKE '') AND " & cmnd & " AND [Deleted] = 0"
                    ConnectToDB()
                    If myConn.State = ConnectionState.Closed Then
                        myConn.Open()
                    End If
                    myCmd = myConn.CreateCommand
                    myCmd.CommandText = cmnd
                    ' The query needs Resurser to contain this table's upper-cased ID and EventID
                    ' to lack a ";ID:" pair or be empty. Example: for ID "R1", a row with Resurser
                    ' ";R1;R2;" and EventID ";R2:xyz;" qualifies. One with EventID
                    ' ";R2:xyz;R1:abc;" does not.
                    myCmd.Parameters.Add("@Resurs", SqlDbType.VarChar, 255).Value = gsSynka.TabellID.ToUpper
                    myReader = myCmd.ExecuteReader
                    If myReader.HasRows Then
                        While myReader.Read
                            ' Reset per row, so one row's exclusion does not carry to the next.
                            NyKoll = True ' Ny varje gång
                            ' Vilken kategori?
                            Person.Filter = myReader.Item("Filter")
                            If Settings.KatExcept.Length > 0 And Person.Filter > 0 Then
                                KatEPOL = ";" + HämtaFilternamn(Person.Filter) + ";"
                                KatEPOL = KatEPOL.ToLower
                                KatExcept = ";" + Settings.KatExcept + ";"
                                KatExcept = KatExcept.ToLower
                                Pos = InStr(1, KatExcept, KatEPOL)
                                If Pos > 0 Then NyKoll = False
                            End If
                            If NyKoll Then
                                Dim EP_EntryIDinfo As String = myReader.Item("EventID") & ""
                                ' Takes the entry ID between ";ID:" and the next ";". Example:
                                ' ";R2:xyz;R1:abc;" with ID R1 finds the pair at 7, the ":" at 10
                                ' and the ";" at 14, giving "abc". A row with a nonempty result is
                                ' not queued.
                                If EP_EntryIDinfo.Length > 0 Then
                                    Dim Resurs As String = (";" + gsSynka.TabellID.ToUpper + ":")
                                    Pos = EP_EntryIDinfo.IndexOf(Resurs)
                                    If Pos = -1 Then
                                        ' Denna post är ej tidigare kopplad till en post i Outlook och skall därför skrivas till Outlook.
                                        EP_EntryIDinfo = ""
                                    Else
                                        Pos = EP_EntryIDinfo.IndexOf(":", Pos + 1)
                                        Dim n As Integer = EP_EntryIDinfo.IndexOf(";", Pos + 1)
                                        EP_EntryIDinfo = EP_EntryIDinfo.Substring(Pos + 1, n - Pos - 1)
                                    End If
                                End If
                                If IsDBNull(myReader.Item("LastModTime")) Then Datum = myReader.Item("CreatedTime") Else Datum = myReader.Item("LastModTime")
                                ' Prelbokad
                                UppREP = myReader.Item("Uppref")
                                If UppREP > 0 Then
                                    PrelBokad = ProjektStatusOffert(UppREP)
                                    If PrelBokad = 0 Then
                                        PrelBokad = myReader.Item("PrelBokad")
                                    End If
                                Else
                                    PrelBokad = myReader.Item("PrelBokad")
                                End If
                                If (myReader.Item("Startkl") > 0 Or myReader.Item("Slutkl") > 0) Then
                                    EP_DatumHHmm = Format$(myReader.Item("Startdatum"), "yyyy-MM-dd ") + CnvTimMin(CInt(myReader.Item("Startkl")))
                                    Startdatum = EP_DatumHHmm
                                    EP_DatumHHmm = Format$(myReader.Item("Slutdatum"), "yyyy-MM-dd ") + CnvTimMin(CInt(myReader.Item("Slutkl")))
                                    Slutdatum = EP_DatumHHmm
                                Else
                                    Startdatum = Format$(myReader.Item("Startdatum"), "yyyy-MM-dd")
                                    Slutdatum = Format$(myReader.Item("Slutdatum"), "yyyy-MM-dd")
                                End If
                                ' Only rows with no pair for this table and PrelBokad 0 are
                                ' queued. The list gathers rows from every linked table, each
                                ' tagged with its table in column 10.
                                If EP_EntryIDinfo.Length = 0 And PrelBokad = 0 Then
                                    Form1.ListEP.Items.Add(New ListViewItem(New String() {"", Startdatum, Slutdatum, myReader.Item("Startkl"),
                                                            myReader.Item("Slutkl"), myReader.Item("Text"), myReader.Item("Deleted"), EP_EntryIDinfo,
                                                            Format(Datum, "yyyy-MM-dd HH:mm:ss"), myReader.Item("PostID"),
                                                            ResTabellName + "", myReader.Item("Anteckning") & "", myReader.Item("Uppref"),
                                                            myReader.Item("Filter"), myReader.Item("Ledig"), myReader.Item("Dokref") & "",
                                                            myReader.Item("Larmkl"), myReader.Item("Planned"), myReader.Item("PlanModify") & ""}))
                                End If
                            End If
                        End While
                    End If
                Catch ex As SqlException
                    LogERR("Error=" & ex.HResult, ex.Message, "SökNyaEP")
                    AvbrytSynk = True
                Catch ex As Exception
                    ' An exception with HResult -2146232060 is neither logged nor flagged. Any
                    ' other exception is logged and sets AvbrytSynk. Either way the loop continues
                    ' with the next table.
                    Select Case ex.HResult
                        Case -2146232060
                        Case Else
                            LogERR("Error=" & ex.HResult, ex.Message, "SökNyaEP")
                            AvbrytSynk = True
                    End Select
                Finally
                    ' Runs for every table, so each table gets its own ConnectToDB and a fresh
                    ' open.
                    myReader.Close()
                    myConn.Close()
                End Try
            Next
            If Form1.ListEP.Items.Count > 0 Then
                LogSynk("---", "ADD New in linked tables = " & Form1.ListEP.Items.Count, 0, "")
            End If
            ' Each queued row is loaded by table and PostID and sent with AddAppointmentAsync.
            ' SparaEntryIDKopplad then rebuilds its EventID so the user's pair sits beside pairs
            ' already stored. Created becomes "Sync", and CreatedTime takes LastModTime. Each row
            ' has its own Try, so a failure is logged without setting AvbrytSynk, and the next row
            ' still runs.
            Dim cntR As Integer = Form1.ListEP.Items.Count - 1
            For p = 0 To cntR
                Try
                    EP_Namn = Form1.ListEP.Items(p).SubItems(10).Text
                    EP_PostID = CInt(Form1.ListEP.Items(p).SubItems(9).Text)
                    HämtaPost(EP_Namn, EP_PostID)
                    Await AddAppointmentAsync()
                    Person.EventID = SparaEntryIDKopplad()
                    Person.CreatedTime = Person.LastModTime
                    Person.Created = "Sync"
                    SparaEntryIDNy(EP_Namn, EP_PostID)
                Catch ex As Exception
                    LogERR("Error=" & ex.HResult, ex.Message, "SökNyaEP")
                End Try
            Next p
        End If
    End Function

End Module
