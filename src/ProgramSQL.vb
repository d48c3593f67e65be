Imports Microsoft.Data.SqlClient
Imports System.IO
Module ProgramSQL
    Dim Tabell As String
    Dim Kopplad As Boolean

    ''' <summary>
    ''' Fills Form1.ListEP with one row per calendar entry in the DateFrom–DateTo window. Rows come
    ''' first from the user's own table gsSynka.TabellID and then from every table in ListaKopplade.
    ''' Deleted rows are then marked and the count is shown. LaddaKopplade runs first and closes
    ''' myConn, so the connection is opened again before the first query. The Finally block closes
    ''' myConn whatever happens, so after a logged error the list may be only partly filled.
    ''' </summary>
    Public Sub ReadData()
        Dim Txt As String
        Dim TabellID As String
        Dim DatFr As String
        Dim StartDatum As Date
        Dim SlutDatum As Date
        Dim startkl As Integer
        Dim slutkl As Integer
        Dim LastMod As Date
        Dim T As Date
        Dim EventText, ResText As String
        Dim pos1, pos2 As Integer
        Dim Senast As String
        Dim Resurser As String
        Dim Uppref, PrelBokad As Integer
        Dim T1, T2, FiltNamn As String
        Dim dat1 As String = ""
        Dim dat2 As String = ""
        Try
            ' Clearing first means each call rebuilds the whole list instead of appending to the
            ' rows of an earlier run.
            Form1.ListEP.Items.Clear()
            Form1.ListEP.Refresh()
            Form1.ListEP.SmallImageList = Form1.ImageList1
            ' ListaKopplade must be loaded before the linked-table part below; LaddaKopplade
            ' leaves it Nothing when the Kopplade table has no rows.
            LaddaKopplade()
            Connect.ConnectToDB()

            If myConn.State = ConnectionState.Closed Then
                myConn.Open()
            End If

            ' *** Egen kalender
            TabellID = "[" & gsSynka.TabellID & "]"
            ' An entry is selected when it starts inside the window, or when it starts before
            ' DateFrom but ends on or after it. For example, an entry running from three days
            ' before DateFrom to one day after it is kept through the second condition. Entries
            ' starting after DateTo are never included.
            DatFr = "((" & TabellID & ".[Startdatum] >= '" & Format(DateFrom, "yyyy-MM-dd") &
                "' AND " & TabellID & ".[Startdatum] <= '" & Format(DateTo, "yyyy-MM-dd") & "')"
            DatFr = DatFr & " OR (" & TabellID & ".[Slutdatum] >= '" & Format(DateFrom, "yyyy-MM-dd") &
                "' AND " & TabellID & ".[Startdatum] < '" & Format(DateFrom, "yyyy-MM-dd") & "'))"

            ' Only rows with Deadline 0 are read. Values are fetched by column name below, so the
            ' order of the SELECT list does not matter.
            Txt = "SELECT [PostID],[Startdatum],[Slutdatum],[Startkl],[Slutkl],[Larmkl],[Text],[Deleted],[PrelBokad],
                        [EventID],[Uppref],[Anteckning],[Filter],[Ledig],[Dokref],[Planned],[PlanModify],[LåsDatum],
                        [LastModTime],[CreatedTime] FROM [" & gsSynka.TabellID & "] WHERE " & DatFr & " AND [Deadline]=0"
            ' With VisaResultat set, deleted rows are left out by the query itself; otherwise they
            ' are read and later shown with image 0.
            If VisaResultat = True Then Txt = Txt & " AND ([Deleted] = 0 Or [Deleted] Is NULL)"

            myCmd = myConn.CreateCommand
            myCmd.Connection = myConn
            myCmd.CommandText = Txt
            ' While this reader is open on myConn, everything called inside the loop must use
            ' another connection. HämtaFilternamn and ProjektStatusOffert open their own through
            ' ConnectToDBUpp, whereas a helper that closed myConn would end the loop.
            myReader = myCmd.ExecuteReader()
            While myReader.Read
                Resurser = ""
                ' Formatting to text and assigning the result back to a Date keeps only the date
                ' part of the stored value.
                StartDatum = Format(myReader("Startdatum"), "yyyy-MM-dd")
                SlutDatum = Format(myReader("Slutdatum"), "yyyy-MM-dd")
                startkl = myReader("Startkl")
                slutkl = myReader("Slutkl")
                dat1 = Format(StartDatum, "yyyy-MM-dd")
                dat2 = Format(SlutDatum, "yyyy-MM-dd")
                ' A nonzero start or end clock time turns both output columns into date-and-time
                ' text built from CnvTimMin. When both clock values are zero, both columns carry
                ' only the date.
                If startkl > 0 Or slutkl > 0 Then
                    T1 = CnvTimMin(startkl)
                    T = CDate(Format(StartDatum, "yyyy-MM-dd " & T1))
                    dat1 = Format(StartDatum, "yyyy-MM-dd " & T1 & ":00")
                Else
                    T = CDate(Format(StartDatum, "yyyy-MM-dd"))
                    dat1 = Format(StartDatum, "yyyy-MM-dd")
                End If
                If startkl > 0 Or slutkl > 0 Then
                    T2 = CnvTimMin(slutkl)
                    dat2 = Format(SlutDatum, "yyyy-MM-dd " & T2 & ":00")
                Else
                    dat2 = Format(SlutDatum, "yyyy-MM-dd")
                End If

                ' CreatedTime stands in when the row has no LastModTime, so column 8 gets a change
                ' time for rows that were never modified.
                If IsDBNull(myReader("LastModTime")) Then
                    LastMod = myReader("CreatedTime")
                Else

                    LastMod = myReader("LastModTime")
                End If
                ' Person.Filter is overwritten for every row, so after the loop it holds the value
                ' of the last row read.
                Person.Filter = myReader("Filter")
                ' Settings.KatExcept is a semicolon-separated list of category names to exclude.
                ' Wrapping both sides in semicolons and lowering the case makes the search match
                ' whole names only, regardless of case. With KatExcept "Semester;Möte", the text
                ' ";semester;möte;" contains ";möte;" for a category named "Möte", but not ";mö;"
                ' for one named "Mö". Matching rows are skipped entirely.
                If Settings.KatExcept.Length > 0 And Person.Filter > 0 Then
                    FiltNamn = ";" & HämtaFilternamn(Person.Filter) & ";"
                    FiltNamn = FiltNamn.ToLower
                    Senast = ";" & Settings.KatExcept & ";"
                    Senast = Senast.ToLower
                    pos1 = InStr(1, Senast, FiltNamn, CompareMethod.Binary)
                    If pos1 > 0 Then Continue While
                End If
                ' Entries linked to a project take their preliminary status from the project's
                ' Offert value. Only when that is 0, or no project row is found, does the row's
                ' own PrelBokad decide. Only entries that end with PrelBokad 0 are listed, so a
                ' project with a nonzero Offert hides all its entries.
                Uppref = myReader("Uppref")
                If Uppref > 0 Then
                    PrelBokad = ProjektStatusOffert(Uppref)
                    If PrelBokad = 0 Then
                        PrelBokad = myReader("PrelBokad")
                    End If
                Else
                    PrelBokad = myReader("PrelBokad")
                End If

                ' Column layout of each list row: 0 empty, 1 start, 2 end, 3 Startkl, 4 Slutkl, 5
                ' Text, 6 Deleted, 7 EventID, 8 last change, 9 PostID, 10 source table, 11
                ' Anteckning, 12 Uppref, 13 Filter, 14 Ledig, 15 Dokref, 16 Larmkl, 17 Planned, 18
                ' PlanModify, 19 Resurser, 20 LåsDatum. For the own calendar, column 19 is always
                ' empty because Resurser is not selected, and column 10 holds the own table id.
                If PrelBokad = 0 Then Form1.ListEP.Items.Add(New ListViewItem(New String() {
                                                                     "", dat1, dat2, startkl, slutkl, myReader("Text"),
                                                                     myReader("Deleted"), myReader("EventID") & "",
                                                                     Format(LastMod, "yyyy-MM-dd HH:mm:ss"), myReader("PostID"),
                                                                     gsSynka.TabellID & "", myReader("Anteckning") & "",
                                                                    myReader("Uppref"), myReader("Filter"), myReader("Ledig"), myReader("Dokref") & "",
                                                                     myReader("Larmkl"), myReader("Planned"), myReader("PlanModify") & "",
                                                                     Resurser, myReader("LåsDatum")}))
            End While
            ' The reader must be closed before myConn runs another command below.
            myReader.Close()

            ' ** Kopplade **
            Dim Antal As Integer = 0
            If ListaKopplade IsNot Nothing Then Antal = ListaKopplade.Count
            If Antal > 0 Then
                Dim Deleted As Boolean
                ' Each linked table is searched for entries whose Resurser or EventID contains the
                ' user's own table id, using the same date window as the own calendar.
                For a = 0 To Antal - 1
                    TabellID = ListaKopplade(a)
                    TabellID = "[" & TabellID & "]"
                    EventText = ""
                    ResText = ""
                    Deleted = False
                    DatFr = "((" & TabellID & ".[Startdatum] >= '" & Format(DateFrom, "yyyy-MM-dd") &
                        "' AND " & TabellID & ".[Startdatum] <= '" & Format(DateTo, "yyyy-MM-dd") & "')"
                    DatFr = DatFr & " OR (" & TabellID & ".[Slutdatum] >= '" & Format(DateFrom, "yyyy-MM-dd") &
                        "' AND " & TabellID & ".[Startdatum] < '" & Format(DateFrom, "yyyy-MM-dd") & "'))"
                    ' The column list matches the own-calendar query plus Resurser. The table name
                    ' comes from ListaKopplade, while the search value is bound through @Synka
                    ' with wildcards on both sides, so it matches anywhere in the text.
                    Txt = "SELECT [PostID],[Startdatum],[Slutdatum],[Startkl],[Slutkl],[Larmkl],[Text],[Deleted],[PrelBokad],
                                  [EventID],[Uppref],[Anteckning],[Filter],[Ledig],[Dokref],[Planned],[PlanModify],[LåsDatum],
                                  [LastModTime],[CreatedTime],[Resurser] FROM [" & ListaKopplade(a) & "] WHERE (([Resurser] LIKE @Synka) OR ([EventID] LIKE @Synka)) AND " & DatFr & " AND [Deadline]=0"

                    If VisaResultat = True Then Txt = Txt & " AND ([Deleted] = 0 Or [Deleted] Is NULL)"

                    If myConn.State = ConnectionState.Closed Then myConn.Open()

                    ' CreateCommand returns a fresh command on each pass, so @Synka has to be
                    ' added again for every table.
                    myCmd = myConn.CreateCommand
                    myCmd.CommandText = Txt
                    myCmd.Parameters.AddWithValue("@Synka", "%" & gsSynka.TabellID & "%")
                    myReader = myCmd.ExecuteReader()
                    While myReader.Read
                        ResText = ""
                        ' EventID in a linked table holds one event id per user as ";NAME:id;"
                        ' segments. The code finds ";", then gsNamn in upper case, then ":", and
                        ' takes the text up to the next ";". Example: EventText
                        ' ";ALFA:abc;BETA:xyz;" with gsNamn "beta" places pos1 at ";BETA:", moves
                        ' it to the colon, finds the ";" after "xyz", and yields ResText "xyz".
                        ' IndexOf is case-sensitive here, so names must be stored in upper case to
                        ' be found.
                        EventText = myReader("EventID") & ""
                        Txt = EventText
                        If Txt.Length > 0 Then
                            Senast = ";" & gsNamn.ToUpper & ":"
                            pos1 = Txt.IndexOf(Senast)
                            If pos1 > -1 Then
                                pos1 = Txt.IndexOf(":", pos1 + 1)
                                pos2 = Txt.IndexOf(";", pos1 + 1)
                                Txt = Txt.Substring(pos1 + 1, pos2 - pos1 - 1)
                                ResText = Txt
                            Else
                                ResText = ""
                            End If
                        End If

                        ' Same date and clock-time handling as for the own calendar above.
                        StartDatum = Format(myReader("Startdatum"), "yyyy-MM-dd")
                        SlutDatum = Format(myReader("Slutdatum"), "yyyy-MM-dd")
                        startkl = myReader("Startkl")
                        slutkl = myReader("Slutkl")
                        dat1 = Format(StartDatum, "yyyy-MM-dd")
                        dat2 = Format(SlutDatum, "yyyy-MM-dd")
                        If startkl > 0 Or slutkl > 0 Then
                            T1 = CnvTimMin(startkl)
                            T = CDate(Format(StartDatum, "yyyy-MM-dd " & T1))
                            dat1 = Format(StartDatum, "yyyy-MM-dd " & T1 & ":00")
                        Else
                            T = CDate(Format(StartDatum, "yyyy-MM-dd"))
                            dat1 = Format(StartDatum, "yyyy-MM-dd")
                        End If

                        If startkl > 0 Or slutkl > 0 Then
                            T2 = CnvTimMin(slutkl)
                            dat2 = Format(SlutDatum, "yyyy-MM-dd " & T2 & ":00")
                        Else
                            dat2 = Format(SlutDatum, "yyyy-MM-dd")
                        End If
                        If IsDBNull(myReader("LastModTime")) Then
                            LastMod = myReader("CreatedTime")
                        Else
                            LastMod = myReader("LastModTime")
                        End If
                        ' A null Resurser becomes an empty string so the IndexOf test below can
                        ' run on it.
                        If IsDBNull(myReader("Resurser")) Then
                            Resurser = ""
                        Else
                            Resurser = myReader("Resurser")
                        End If

                        Person.Filter = myReader("Filter")
                        If Settings.KatExcept.Length > 0 And Person.Filter > 0 Then
                            FiltNamn = ";" & HämtaFilternamn(Person.Filter) & ";"
                            FiltNamn = FiltNamn.ToLower
                            Senast = ";" & Settings.KatExcept & ";"
                            Senast = Senast.ToLower
                            pos1 = InStr(1, Senast, FiltNamn, CompareMethod.Binary)
                            If pos1 > 0 Then Continue While
                        End If

                        Uppref = myReader("Uppref")
                        If Uppref > 0 Then
                            PrelBokad = ProjektStatusOffert(Uppref)
                            If PrelBokad = 0 Then
                                PrelBokad = myReader("PrelBokad")
                            End If
                        Else
                            PrelBokad = myReader("PrelBokad")
                        End If
                        ' A row is passed on as deleted when the own table id is still in EventID
                        ' but no longer in Resurser, even if its Deleted column is false. Example:
                        ' with gsSynka.TabellID absent from Resurser but present in EventText,
                        ' pos1 is -1 and pos2 is at least 0, so Deleted becomes True.
                        Deleted = myReader("Deleted")
                        pos1 = Resurser.IndexOf(gsSynka.TabellID)
                        pos2 = EventText.IndexOf(gsSynka.TabellID)
                        If Deleted = False And pos1 = -1 And pos2 > -1 Then Deleted = True

                        ' Unlike the own-calendar row, column 5 is trimmed, column 6 uses the
                        ' Deleted flag computed above, and column 7 holds only this user's id
                        ' extracted from EventID. Column 10 names the linked table, so later reads
                        ' and writes for the row go to that table.
                        If PrelBokad = 0 Then Form1.ListEP.Items.Add(New ListViewItem(New String() {
                                                                             "", dat1, dat2, startkl, slutkl, Trim(myReader("Text")), Deleted,
                                                                        ResText, Format(LastMod, "yyyy-MM-dd HH:mm:ss"), myReader("PostID"),
                                                                             ListaKopplade(a) & "", myReader("Anteckning") & "",
                                                                            myReader("Uppref"), myReader("Filter"), myReader("Ledig"), myReader("Dokref") & "",
                                                                             myReader("Larmkl"), myReader("Planned"), myReader("PlanModify") & "",
                                                                            Resurser, myReader("LåsDatum")}))
                    End While
                    myReader.Close()
                Next
            End If

            ' Rows whose subitem 6 reads "True", the text a Boolean True converts to, get image 0
            ' of ImageList1.
            For i As Integer = 0 To Form1.ListEP.Items.Count - 1
                If Form1.ListEP.Items(i).SubItems(6).Text = "True" Then
                    Form1.ListEP.Items(i).ImageIndex = 0
                End If
            Next i
            Form1.ListEP.Refresh()
            ' The label shows the rows kept after exclusions, counting own and linked tables
            ' together.
            Form1.lblCntSQL.Text = Form1.ListEP.Items.Count
            Form1.lblCntSQL.Refresh()

        Catch ex As SqlException
            ' Errors are only logged; callers get whatever rows were added before the failure.
            LogERR("Error=" & ex.HResult, ex.Message, "ReadData")
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "ReadData")
        Finally
            myConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the name for a filter number in tblFilter over a separate connection from
    ''' ConnectToDBUpp, so it can run while ReadData's reader is open on myConn. An Integer compared
    ''' with Nothing is compared with 0, so filter 0 returns "" without a query. No matching row, or
    ''' a logged SQL or IO error, also leaves "". With several rows, the last one wins.
    ''' </summary>
    Function HämtaFilternamn(Filter As Integer) As String
        Dim con As SqlConnection = Nothing
        Dim myReader As SqlDataReader = Nothing

        HämtaFilternamn = ""
        If Filter = Nothing Then Exit Function

        Try
            ConnectToDBUpp(con)
            If con.State = ConnectionState.Closed Then con.Open()

            Dim cmd As SqlCommand = con.CreateCommand
            cmd.Connection = con
            cmd.CommandText = "SELECT [Filternamn] FROM [tblFilter] WHERE [Filternr]=" & Filter

            myReader = cmd.ExecuteReader()
            If myReader.HasRows = True Then
                While myReader.Read
                    HämtaFilternamn = myReader.GetString(0)
                End While
            End If
            myReader.Close()

        Catch ex As SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "HämtaFilternamn")
        Catch ex As IOException
            LogERR("Error=" & ex.HResult, ex.Message, "HämtaFilternamn")
        Finally
            con.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns UppdragTxt for the project whose PostID is Uppref, over its own connection. A null
    ''' value, no matching row, or a logged SQL error gives ""; with several rows, the last one read
    ''' wins.
    ''' </summary>
    Function HämtaProjektnamn(Uppref As Integer) As String
        Dim con As SqlConnection = Nothing
        Dim myReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand

        HämtaProjektnamn = ""
        Try
            ConnectToDBUpp(con)
            If con.State = ConnectionState.Closed Then con.Open()
            cmd = con.CreateCommand
            cmd.Connection = con
            cmd.CommandText = "SELECT [UppdragTxt] FROM [tblUppdrag] WHERE [PostID]=" & Uppref
            myReader = cmd.ExecuteReader()
            While myReader.Read
                If myReader.IsDBNull(myReader.GetOrdinal("UppdragTxt")) = False Then
                    HämtaProjektnamn = myReader.GetString(0)
                Else
                    HämtaProjektnamn = ""
                End If
            End While
        Catch ex As SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "HämtaProjektnamn")
        Finally
            If myReader IsNot Nothing Then myReader.Close()
            con.Close()
        End Try
    End Function
    ''' <summary>
    ''' Maps a show-as text, compared in lower case, to an integer busy code: free 0, tentative 1,
    ''' busy 2, oof 3, workingelsewhere also 2, and unknown or anything else 5. Code 4 is never
    ''' returned, so "WorkingElsewhere" and "Busy" yield the same value.
    ''' </summary>
    Function ShowAsToBusyStatus(showAs As String) As Integer
        Select Case showAs.ToLower
            Case "free"
                Return 0
            Case "tentative"
                Return 1
            Case "busy"
                Return 2
            Case "oof"
                Return 3
            Case "workingelsewhere"
                Return 2
            Case "unknown"
                Return 5
            Case Else
                Return 5
        End Select
    End Function
    ''' <summary>
    ''' Maps a busy code to a different numbering: 0 to 4 become one higher (0→1, 3→4, 4→5), while 5
    ''' or any other value becomes 0. It is not the inverse of ShowAsToBusyStatus: "tentative" gives
    ''' 1 there, and 1 gives 2 here.
    ''' </summary>
    Function BusyStatusToShowAs(BusyStatus As Integer) As Integer
        Select Case BusyStatus
            Case 0
                Return 1 ' Free
            Case 1
                Return 2 ' Tentative
            Case 2
                Return 3 ' busy
            Case 3
                Return 4 ' out of office
            Case 4
                Return 5 ' Working elsewhere
            Case 5
                Return 0 ' unknown
            Case Else
                Return 0 ' unknown

        End Select
    End Function

    ''' <summary>
    ''' Returns the project's Beskrivning text, which SkrivDataToNote adds when Settings.DescToNote
    ''' is nonzero. A null value, no row, or a logged error gives "".
    ''' </summary>
    Function HämtaProjektDesc(Uppref As Integer) As String
        Dim con As SqlConnection = Nothing
        Dim myReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand

        HämtaProjektDesc = ""
        Try
            ConnectToDBUpp(con)
            If con.State = ConnectionState.Closed Then con.Open()
            cmd = con.CreateCommand
            cmd.Connection = con
            cmd.CommandText = "SELECT [Beskrivning] FROM [tblUppdrag] WHERE [PostID]=" & Uppref
            myReader = cmd.ExecuteReader()
            While myReader.Read
                If myReader.IsDBNull(myReader.GetOrdinal("Beskrivning")) = False Then
                    HämtaProjektDesc = myReader.GetString(0)
                Else
                    HämtaProjektDesc = ""
                End If
            End While
        Catch ex As SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "HämtaProjektDesc")
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "HämtaProjektDesc")
        Finally
            If myReader IsNot Nothing Then myReader.Close()
            con.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the project's Offert value, read as a 16-bit integer, or 0 when no row matches or an
    ''' error is logged. ReadData treats any nonzero result as a preliminary booking and leaves the
    ''' entry out.
    ''' </summary>
    Function ProjektStatusOffert(Uppref As Integer) As Integer
        Dim con As SqlConnection = Nothing
        Dim myReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand

        ProjektStatusOffert = 0
        Try
            ConnectToDBUpp(con)
            If con.State = ConnectionState.Closed Then con.Open()
            cmd = con.CreateCommand
            cmd.Connection = con
            cmd.CommandText = "SELECT [Offert] FROM [tblUppdrag] WHERE [PostID]=" & Uppref
            myReader = cmd.ExecuteReader()
            While myReader.Read
                ProjektStatusOffert = myReader.GetInt16(0)
            End While
        Catch ex As SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "ProjektStatusOffert")
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "ProjektStatusOffert")
        Finally
            If myReader IsNot Nothing Then myReader.Close()
            con.Close()
        End Try
    End Function
    ' *** Hämta projektnummer eller projektid
    Function HämtaProjektID(Uppref As Integer) As String
        ' Returns the ProjektID text of the project whose PostID is Uppref, over a separate
        ' connection. A null value, no row, or a logged SQL or IO error gives "".
        Dim con As SqlConnection = Nothing
        Dim myReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand

        HämtaProjektID = ""
        Try
            ConnectToDBUpp(con)
            If con.State = ConnectionState.Closed Then con.Open()
            cmd = con.CreateCommand
            cmd.Connection = con
            cmd.CommandText = "SELECT [ProjektID] FROM [tblUppdrag] WHERE [PostID]=" & Uppref
            myReader = cmd.ExecuteReader()
            While myReader.Read
                If myReader.IsDBNull(myReader.GetOrdinal("ProjektID")) = False Then
                    HämtaProjektID = myReader.GetString(0)
                Else
                    HämtaProjektID = ""
                End If
            End While
        Catch ex As SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "HämtaProjektID")
        Catch ex As IOException
            LogERR("Error=" & ex.HResult, ex.Message, "HämtaProjektID")
        Finally
            If myReader IsNot Nothing Then myReader.Close()
            con.Close()
        End Try
    End Function
    ''' <summary>
    ''' Resolves the project manager name in two steps. It first reads the project's ProjektPL
    ''' number from tblUppdrag, then reads Namn from tblProjektPL using that number as PostID. A
    ''' null or zero number skips the second query and returns "".
    ''' </summary>
    Function HämtaProjektPL(PostID As Integer) As String
        Dim con As SqlConnection = Nothing
        Dim cmd As SqlCommand
        Dim Index As Integer
        Dim myReader As SqlDataReader = Nothing

        HämtaProjektPL = ""
        Try
            ConnectToDBUpp(con)
            cmd = con.CreateCommand
            If con.State = ConnectionState.Closed Then con.Open()
            cmd.CommandText = "SELECT [ProjektPL] FROM [tblUppdrag] WHERE [PostID]=" & PostID
            myReader = cmd.ExecuteReader()
            While myReader.Read
                If myReader.IsDBNull(myReader.GetOrdinal("ProjektPL")) = False Then
                    Index = myReader.GetInt16(0)
                Else
                    Index = 0
                End If
            End While
            ' The first reader is closed before the same command runs the second query on the same
            ' connection, because by default a connection carries only one open reader at a time.
            If Index > 0 Then
                myReader.Close()
                cmd.CommandText = "SELECT [Namn] FROM [tblProjektPL] WHERE [PostID]=" & Index
                myReader = cmd.ExecuteReader()
                While myReader.Read
                    If myReader.IsDBNull(myReader.GetOrdinal("Namn")) = False Then
                        HämtaProjektPL = myReader.GetString(0)
                    Else
                        HämtaProjektPL = ""
                    End If
                End While
                myReader.Close()
            End If

        Catch ex As SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "HämtaProjektPL")
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "HämtaProjektPL")
        Finally
            If myReader IsNot Nothing Then myReader.Close()
            con.Close()
        End Try
    End Function
    ''' <summary>
    ''' Turns a semicolon-separated resource string into a comma-separated upper-case list. Each
    ''' element is read from the character after the current leading separator up to the next ";".
    ''' Elements starting with "=" are dropped, and the text from that ";" onward is kept for the
    ''' next pass. Example: ";ab;=x;cd;" yields "AB", skips "=X", yields "CD", then stops with ";"
    ''' left, returning "AB, CD". A tail with no further ";" is appended unchanged. The loop ends
    ''' once fewer than two characters remain.
    ''' </summary>
    Function HämtaResurser(sResurs As String) As String
        Dim Restext As String = sResurs
        sResurs = ""
        While Restext.Length >= 2
            ' InStr and Mid are 1-based, so starting at 2 skips the leading separator, and
            ' Pos - 2 is the length of the text between the two separators.
            Dim Pos As Integer = InStr(2, Restext, ";")
            Dim Resurs As String

            If Pos > 0 Then
                Resurs = UCase(Mid(Restext, 2, Pos - 2))
                If Left(Resurs, 1) = "=" Then
                Else
                    If sResurs.Length > 0 Then
                        sResurs = sResurs & ", " & Resurs
                    Else
                        sResurs = Resurs
                    End If
                End If
                Restext = Mid(Restext, Pos, Restext.Length)
            ElseIf Restext.Length > 0 Then
                If sResurs.Length > 0 Then
                    sResurs = sResurs & ", " & Restext
                Else
                    sResurs = Restext
                End If
                Restext = ""
            End If
        End While
        Return sResurs
    End Function

    ' *** Söker post som har en exakt matchning på projektnamnet.
    Function HämtaUppdragRef(SökProjektnamn As String, ByRef TabellUpp As String) As Integer
        ' Finds a project whose UppdragTxt matches SökProjektnamn through LIKE, which is an exact
        ' match unless the text holds wildcard characters. The last matching row sets both the
        ' returned PostID and TabellUpp. With no match, the result is 0 and TabellUpp keeps its
        ' passed-in value. The shared myConn and myReader are used and closed at the end.
        Dim Index As Integer = 0

        Try
            Connect.ConnectToDB()   ' Ansluter till databasen
            ' *** Öppna DB
            If myConn.State = ConnectionState.Closed Then myConn.Open()

            myCmd = myConn.CreateCommand
            myCmd.CommandText = "SELECT [PostID],[UppdragTxt],[Tabell] FROM [tblUppdrag] WHERE [UppdragTxt] LIKE @Projektnamn"
            myCmd.Parameters.AddWithValue("@Projektnamn", SökProjektnamn & "")
            myReader = myCmd.ExecuteReader()
            While myReader.Read
                If IsDBNull(myReader("PostID")) Then
                    Index = 0
                Else
                    Index = myReader("PostID")
                End If
                TabellUpp = myReader("Tabell") & ""
            End While
        Catch ex As SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "HämtaUppdragRef")
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "HämtaUppdragRef")
        Finally
            myReader.Close()
            myConn.Close()
        End Try
        Return Index
    End Function
    ''' <summary>
    ''' Reads one text column, named by Fält, from tblSetupBok; the last row wins, and "" is
    ''' returned when there is no row or an error occurs. It uses and then closes the shared myConn,
    ''' so it must not be called while another reader is open on myConn.
    ''' </summary>
    Function HämtaSetupBok(Fält As String) As String
        Dim Hämta As SqlDataReader = Nothing
        HämtaSetupBok = ""
        Try
            Connect.ConnectToDB()   ' Ansluter till databasen
            ' *** Öppna DB
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd = myConn.CreateCommand
            myCmd.CommandText = "SELECT [" & Fält & "] FROM [tblSetupBok]"
            Hämta = myCmd.ExecuteReader()
            While Hämta.Read
                HämtaSetupBok = Hämta.GetString(0)
            End While
            Hämta.Close()
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "HämtaSetupBok")
        Finally
            myConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Counts the calendars to synchronise across all databases: gsSchema is set to each entry of
    ''' gsDBList before ConnectToDB, and the tblEpost rows with Sync=1 are summed. Afterwards
    ''' gsSchema is left at the last entry. An error stops the loop and returns the sum reached so
    ''' far: counts of 2 and 3 in the first two databases and a failure in the third return 5.
    ''' </summary>
    Public Function NumCalendarToSync() As Integer
        Dim AntalSync, Sn As Integer
        Try
            Sn = 0
            For i = 0 To gsDBList.Count - 1
                gsSchema = gsDBList(i)
                Connect.ConnectToDB()   ' Ansluter till databasen
                ' *** Öppna DB
                If myConn.State = ConnectionState.Closed Then myConn.Open()
                myCmd = myConn.CreateCommand
                myCmd.CommandText = "SELECT COUNT(*) FROM [tblEpost] WHERE [Sync]=1"
                AntalSync = myCmd.ExecuteScalar
                Sn = Sn + AntalSync
                myConn.Close()
            Next
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "CalendarToSync")
        End Try
        Return Sn
    End Function

    ' *** Fokuserar på att hämta projketnummer ***
    ' *** Differens i databasen beaktas inte vid sökning 
    Function SökProjektnamn(ByRef Projektnummer As String, ByRef TabellUpp As String) As Integer
        ' Finds a non-deleted project whose UppdragTxt starts with the trimmed number followed by
        ' a space. "1234" becomes the pattern "1234 %", which matches "1234 Skola" but not "12345
        ' Skola" or "1234" alone. On a match, both ByRef arguments are replaced with the full
        ' UppdragTxt and Tabell of the last matching row. Any exception is logged and the index
        ' found so far is returned. The shared myReader and myConn are closed at the end.
        Dim Index As Integer = 0
        Projektnummer = Trim(Projektnummer)
        Try
            Connect.ConnectToDB()   ' Ansluter till databasen
            ' *** Öppna DB
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd = myConn.CreateCommand
            myCmd.CommandText = "SELECT [PostID],[UppdragTxt],[Tabell] FROM [tblUppdrag] WHERE [UppdragTxt] LIKE @Projektnummer" & " AND ([Deleted]=0 OR [Deleted] IS NULL)"
            myCmd.Parameters.AddWithValue("@Projektnummer", Projektnummer & " %")
            myReader = myCmd.ExecuteReader()
            While myReader.Read
                Index = myReader("PostID")
                Projektnummer = myReader("UppdragTxt")
                TabellUpp = myReader("Tabell")
            End While
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SökProjektnamn")
        Finally
            If myReader IsNot Nothing Then myReader.Close()
            myConn.Close()
        End Try
        Return Index
    End Function
    ''' <summary>
    ''' Builds a multi-line customer block from tblKunder for the note. The block starts and ends
    ''' with an empty line, and the Adress2, mobile phone and e-mail lines appear only when those
    ''' fields are non-empty. On an SQL error the result stays "".
    ''' </summary>
    Public Function Kundinfo(Kundref As Integer) As String
        Dim con As SqlConnection = Nothing
        Dim myReader As SqlDataReader = Nothing
        Dim Info As String = ""
        Dim cmd As SqlCommand

        Kundinfo = ""
        Try
            ConnectToDBUpp(con)
            If con.State = ConnectionState.Closed Then con.Open()
            cmd = con.CreateCommand
            cmd.Connection = con
            cmd.CommandText = "SELECT * FROM [tblKunder] WHERE [PostID]=" & Kundref
            myReader = cmd.ExecuteReader()
            While myReader.Read
                Info = Info & vbCrLf
                Info = Info & "Kundnr: " & myReader("Kundnummer") & vbCrLf
                Info = Info & "Kund: " & myReader("Kund") & vbCrLf
                Info = Info & "Adress: " & myReader("Adress") & vbCrLf
                If (myReader("Adress2") & "").Length > 0 Then Info = Info & "Adress2: " & myReader("Adress2") & vbCrLf
                Info = Info & "Postadress: " & myReader("Postnr") & " " & myReader("Ort") & vbCrLf
                Info = Info & "Kontakt: " & myReader("Kontakt") & "" & vbCrLf
                Info = Info & "Tel arb: " & myReader("Tel arbete") & "" & vbCrLf
                If (myReader("Tel mobil") & "").Length > 0 Then Info = Info & "Tel mob: " & myReader("Tel mobil") & vbCrLf
                If (myReader("Epost") & "").Length > 0 Then Info = Info & "Epost: " & myReader("Epost") & vbCrLf
                Info = Info & vbCrLf
            End While
            Kundinfo = Info
        Catch ex As SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "Kundinfo")
        Finally
            If myReader IsNot Nothing Then myReader.Close()
            con.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the table ids of linked calendars into ListaKopplade, growing the array by one element
    ''' per row. With no rows it stays Nothing, which both ReadData and ÄrTabellKopplad check for.
    ''' myConn is closed when done, so callers must reopen it.
    ''' </summary>
    Public Sub LaddaKopplade()
        Dim Index As Integer = 0
        ListaKopplade = Nothing
        Try
            Connect.ConnectToDB()   ' Ansluter till databasen
            ' *** Öppna DB
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd = myConn.CreateCommand
            myCmd.CommandText = "SELECT [TabellID] FROM [Kopplade]"
            myReader = myCmd.ExecuteReader()
            While myReader.Read
                ReDim Preserve ListaKopplade(Index)
                ListaKopplade(Index) = myReader.GetString(0)
                Index = Index + 1
            End While
            myReader.Close()
        Catch ex As SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "LaddaKopplade")
        Finally
            myConn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Fills NamnKategori so that each category name sits at the index equal to its Filternr. Rows
    ''' arrive in ascending Filternr order, so the array only has to grow when a larger number
    ''' appears. Example: filters 1 and 3 give an array of four elements, and indexes 0 and 2 are
    ''' then set to "" by the gap-filling loop.
    ''' </summary>
    Public Sub LaddaKategorier()
        Dim Index, Num As Integer
        Num = 0

        Try
            Connect.ConnectToDB()   ' Ansluter till databasen
            ' *** Öppna DB
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd = myConn.CreateCommand
            myCmd.CommandText = "SELECT [Filternr],[Filternamn] FROM [tblFilter] ORDER BY [Filternr]"
            myReader = myCmd.ExecuteReader()
            While myReader.Read
                Index = myReader.GetInt16(0)
                If Index > Num Then
                    ReDim Preserve NamnKategori(Index)
                    Num = Index
                End If
                NamnKategori(Index) = myReader.GetString(1)
            End While
            myReader.Close()
            ' *** Fyller tomma med blank
            If NamnKategori Is Nothing Then Exit Try
            ' Gap filling lets callers read any index up to the highest Filternr without getting
            ' Nothing.
            Dim Antal As Integer = NamnKategori.Count
            For Index = 0 To Antal - 1
                If NamnKategori(Index) = Nothing Then NamnKategori(Index) = ""
            Next
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "LaddaKategorier")
        Finally
            myConn.Close()
        End Try
    End Sub
    ' *** Kontroll om tabellen är kopplad till aktiv kalender
    Public Function ÄrTabellKopplad(TabellID As String) As Boolean
        ÄrTabellKopplad = False
        ' The lookup is case-insensitive and depends on ListaKopplade having been loaded by
        ' LaddaKopplade. A Nothing id or an empty list gives False.
        If TabellID Is Nothing Then Exit Function
        Try
            If ListaKopplade Is Nothing Then
                ÄrTabellKopplad = False
            Else
                Dim Antal As Integer = ListaKopplade.Count
                For a = 0 To Antal - 1
                    If TabellID.ToLower = ListaKopplade(a).ToLower Then
                        ÄrTabellKopplad = True
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "ÄrTabellKopplad")
        End Try
    End Function

    ' *** Hämta post
    Public Sub HämtaPost(TabellID As String, PostID As Integer)
        Dim StartDatum As Date
        Dim SlutDatum As Date

        ' LocalData is replaced on each call, and one entry is copied field by field into Person.
        ' myConn is closed before Fill, which opens a closed connection itself and closes it again
        ' afterwards. Only Rows(0) is used. With no matching row, that access fails before any
        ' assignment, the error is logged, and Person keeps its earlier values.
        LocalData = New DataSet
        Try
            Connect.ConnectToDB()   ' Ansluter till databasen
            ' *** Öppna DB
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            Dim selectSQL = "SELECT * FROM [" & TabellID & "] WHERE [PostID]=" & PostID
            SqlAdapter = New SqlDataAdapter(selectSQL, myConn)
            myConn.Close()
            SqlAdapter.Fill(LocalData, "GetData")
            With LocalData.Tables("GetData")
                Dim post As DataRow = .Rows(0)
                Person.Aktiv = post("Aktiv")
                Person.Text = post("Text")
                StartDatum = post("Startdatum")
                SlutDatum = post("Slutdatum")
                Person.StartDatum = Format(StartDatum, "yyyy-MM-dd")
                Person.SlutDatum = Format(SlutDatum, "yyyy-MM-dd")
                Person.Startkl = post("Startkl")
                Person.Slutkl = post("Slutkl")
                Person.VisaTim = post("VisaTim")
                Person.Tid = post("Tid")
                Person.VerkligTid = post("VerkligTid")
                Person.DebTid = post("DebTid")
                Person.Duration = post("Duration")
                Person.Planned = post("Planned")
                Person.Deleted = post("Deleted")
                Person.Resurser = post("Resurser") & ""
                ' The Created and LastModified texts are read only when their timestamp is set. A
                ' null timestamp clears both the time, to the default Date, and the text.
                If IsDBNull(post("CreatedTime")) Then
                    Person.CreatedTime = Nothing
                    Person.Created = ""
                Else
                    Person.CreatedTime = post("CreatedTime")
                    Person.Created = post("Created")
                End If
                If IsDBNull(post("LastModTime")) Then
                    Person.LastModTime = Nothing
                    Person.LastModified = ""
                Else
                    Person.LastModTime = post("LastModTime")
                    Person.LastModified = post("LastModified")
                End If
                If IsDBNull(post("PlanModify")) Then
                    Person.PlanModify = False
                Else
                    Person.PlanModify = post("PlanModify")
                End If
                If IsDBNull(post("Anteckning")) Then
                    Person.Anteckning = ""
                Else
                    Person.Anteckning = post("Anteckning")
                End If
                If IsDBNull(post("EventID")) Then
                    Person.EventID = Nothing
                Else
                    Person.EventID = post("EventID")
                End If
                Person.Filter = post("Filter")
                Person.Uppdrag = post("Uppdrag")
                Person.Uppref = post("Uppref")
                Person.Helg = post("Helg")
                Person.Ledig = post("Ledig")
                Person.LåsDatum = post("Låsdatum")
                Person.Deadline = post("Deadline")
                If IsDBNull(post("DateDeadline")) Then
                    Person.DateDeadline = Nothing
                Else
                    Person.DateDeadline = post("DateDeadline")
                End If
                Person.Checkbox1 = post("Levererad")
                Person.checkbox2 = post("Fakturerad")
                Person.Checkbox3 = post("Checkbox3")
                Person.Checkbox4 = post("Checkbox4")
                Person.KundRef = post("Kundref")
                Person.Ordernr = post("Ordernr") & ""
            End With
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "HämtaPost")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Aktiv value of one entry as a 16-bit integer, or 0 when no row matches or an
    ''' error is logged.
    ''' </summary>
    Public Function HämtaAktiv(TabellID As String, PostID As Integer) As Integer
        Dim läsaktiv As SqlDataReader = Nothing
        HämtaAktiv = 0
        Try
            Connect.ConnectToDB()   ' Ansluter till databasen
            ' *** Öppna DB
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd = myConn.CreateCommand
            myCmd.CommandText = "SELECT [Aktiv] FROM [" & TabellID & "] WHERE [PostID]=" & PostID
            läsaktiv = myCmd.ExecuteReader()
            While läsaktiv.Read
                HämtaAktiv = läsaktiv.GetInt16(0)
            End While
            läsaktiv.Close()
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "HämtaAktiv")
        Finally
            myConn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Resets every Person field to an empty value so that data from a previous entry does not
    ''' carry over. Prioritet starts at 5, not 0.
    ''' </summary>
    Public Sub InitieraPerson()
        Person.Text = ""
        Person.StartDatum = Nothing
        Person.SlutDatum = Nothing
        Person.KvittDatum = Nothing
        Person.Tid = 0
        Person.Duration = 0
        Person.Planned = 0
        Person.VisaTim = False
        Person.PlanModify = False
        Person.Aktiv = 0
        Person.Startkl = 0
        Person.Slutkl = 0
        Person.LarmKl = 0
        Person.Helg = 0
        Person.Tabell = ""
        Person.Post = 0
        Person.Resurser = Nothing
        Person.Prioritet = 5
        Person.Repetera = 0
        Person.Deadline = 0
        Person.Uppdrag = 0
        Person.Uppref = 0
        Person.Filter = 0
        Person.Anteckning = ""
        Person.Dokument = ""
        Person.ForegAktivitet = Nothing
        Person.SerieMS = Nothing
        Person.Signatur = ""
        Person.BeställtAv = ""
        Person.Ordernr = ""
        Person.KundRef = 0
        Person.KontaktRef = 0
        Person.SummaryRef = 0
        Person.Disposition = 0
        Person.WBS = ""
        Person.WBSID = 0
        Person.Parent = 0
        Person.Summary = 0
        Person.Export = 0
        Person.Info1 = Nothing
        Person.Info2 = Nothing
        Person.Info3 = Nothing
        Person.Info4 = Nothing
        Person.Info5 = Nothing
        Person.Info6 = Nothing
        Person.Info7 = Nothing
        Person.Info8 = Nothing
        Person.Info9 = Nothing
        Person.Info10 = Nothing
        Person.Info11 = Nothing
        Person.OmvMoms = 0
        Person.ROT = 0
        Person.LåsDatum = False
        Person.Löpande = False
        Person.Kostnad = 0
        Person.DebTid = 0
        Person.VerkligTid = 0
        Person.Created = Nothing
        Person.LastModified = Nothing
        Person.CreatedTime = Nothing
        Person.LastModTime = Nothing
        Person.DateDeadline = Nothing
        Person.Prelbokad = 0
        Person.Checkbox1 = 0
        Person.checkbox2 = 0
        Person.Checkbox3 = 0
        Person.Checkbox4 = 0
    End Sub

    ''' <summary>
    ''' Writes the trimmed note and the change stamp from Person back to one row. It reuses the
    ''' command object myCmd left by the last operation, pointing it at myConn and clearing its
    ''' parameters so that values bound earlier do not mix with the three added here.
    ''' </summary>
    Public Sub SparaLastModTime(TabellID As String, PostID As Integer)
        Try
            Connect.ConnectToDB()   ' Ansluter till databasen
            ' *** Öppna DB
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd.Connection = myConn
            myCmd.CommandText = "UPDATE [" & TabellID & "]" &
                "SET [Anteckning]=@Anteckning,[LastModified]=@LastModified,
                                        [LastModTime]=@LastModtime WHERE [PostID]=" & PostID
            With myCmd.Parameters
                .Clear()
                .Add("@Anteckning", SqlDbType.Text).Value = Person.Anteckning.Trim
                .Add("@LastModified", SqlDbType.VarChar, 30).Value = Person.LastModified
                .Add("@LastModtime", SqlDbType.DateTime).Value = Person.LastModTime
            End With
            myCmd.ExecuteNonQuery()
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SparaLastModTime")
        Finally
            myConn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Stores Person.EventID and the change stamp on one row, reusing myCmd in the same way as
    ''' SparaLastModTime.
    ''' </summary>
    Public Sub SparaEntryIDNy(TabellID As String, PostID As Integer)
        Try
            ' *** Sätt tiden om den saknas
            If Person.LastModTime = Nothing Then Person.LastModTime = Now

            Connect.ConnectToDB()   ' Ansluter till databasen
            ' *** Öppna DB
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd.Connection = myConn
            myCmd.CommandText = "UPDATE [" & TabellID & "]" &
                    "SET [EventID]=@EventID,
                                        [LastModified]=@LastModified,
                                        [LastModTime]=@Lastmodtime WHERE [PostID]=" & PostID
            With myCmd.Parameters
                .Clear()
                .Add("@EventID", SqlDbType.Text).Value = Person.EventID
                .Add("@LastModified", SqlDbType.VarChar, 30).Value = Person.LastModified
                .Add("@Lastmodtime", SqlDbType.DateTime).Value = Person.LastModTime
            End With
            myCmd.ExecuteNonQuery()
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SparaEntryIDNy")
        Finally
            myConn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Reads one SMALLINT setting, named by Fält, from tblSetup; a null value or no row gives 0.
    ''' When the read fails with one of the errors handled below, the column is added to tblSetup as
    ''' a nullable SMALLINT, so later calls can read it, and this call returns 0.
    ''' </summary>
    Public Function HämtaSetup16(Fält As String) As Integer
        Dim Läs As SqlDataReader = Nothing
        HämtaSetup16 = 0
        Try
            Connect.ConnectToDB()   ' Ansluter till databasen
            ' *** Öppna DB
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd = myConn.CreateCommand
            myCmd.CommandText = "SELECT [" & Fält & "] FROM [tblSetup]"
            Läs = myCmd.ExecuteReader()
            While Läs.Read
                If Läs.IsDBNull(0) = False Then
                    HämtaSetup16 = Läs.GetInt16(0)
                Else
                    HämtaSetup16 = 0
                End If
            End While
            Läs.Close()
            myConn.Close()
        Catch ex As SqlException
            ' For SqlExceptions with this HResult, error number 207 adds the column Fält, number
            ' 208 is passed over, and any other number is logged. The result stays 0 in all three
            ' cases.
            If ex.HResult = -2146232060 Then
                Select Case ex.Number
                    Case 208

                    Case 207
                        myCmd.CommandText = "ALTER TABLE [tblSetup] ADD [" & Fält & "] SMALLINT NULL"
                        myCmd.ExecuteNonQuery()

                    Case Else
                        LogERR("Error=" & ex.HResult, ex.Message, "HämtaSetup16")
                End Select
            End If
        Catch ex As Exception
            ' Other exceptions with the same HResult reconnect and add the column. For
            ' "HelaDagen", the new column is also set to 1 in every row, although this call still
            ' returns 0.
            If ex.HResult = -2146232060 Then
                myConn.Close()
                Connect.ConnectToDB()   ' Ansluter till databasen
                ' *** Öppna DB
                If myConn.State = ConnectionState.Closed Then myConn.Open()
                myCmd = myConn.CreateCommand
                myCmd.CommandText = "ALTER TABLE [tblSetup] ADD [" & Fält & "] SMALLINT NULL"
                myCmd.ExecuteNonQuery()
                HämtaSetup16 = 0
                If Fält = "HelaDagen" Then
                    myCmd.CommandText = "UPDATE [tblSetup] SET [HelaDagen]=1"
                    myCmd.ExecuteNonQuery()
                End If
            Else
                LogERR("Error=" & ex.HResult, ex.Message, "HämtaSetup16")
            End If
        Finally
            myConn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds Person.Anteckning with a generated customer and project section. Everything from
    ''' "[Kunddata]", in any case, onward is cut off, the user's own text is kept, and a fresh
    ''' section is appended, so calling it again replaces the section instead of repeating it. The
    ''' result is returned, not stored in Person.
    ''' </summary>
    Public Function SkrivDataToNote() As String
        Dim Anteckning As String = Person.Anteckning & ""
        Try
            Dim Index As Integer = Anteckning.IndexOf("[Kunddata]", StringComparison.OrdinalIgnoreCase)
            If Index >= 0 Then Anteckning = Anteckning.Substring(0, Index)
            Anteckning = Anteckning.Trim

            ' The blank line only separates the section from user text; a note with no user text
            ' starts directly with the marker.
            If Anteckning.Length > 0 Then Anteckning = Anteckning & vbCrLf & vbCrLf
            Anteckning = Anteckning & "[Kunddata]" & vbCrLf
            If Person.Uppref > 0 Then
                If Settings.DescToNote <> 0 Then
                    Anteckning = Anteckning & HämtaProjektDesc(Person.Uppref) & vbCrLf
                End If
            End If
            ' Kundinfo adds its own leading and trailing empty line, so the customer block stands
            ' apart from the lines around it.
            If Person.KundRef > 0 Then Anteckning = Anteckning & Kundinfo(Person.KundRef)
            If String.IsNullOrEmpty(Person.Ordernr) = False Then Anteckning = Anteckning & "Order nr: " & Person.Ordernr & vbCrLf
            If Person.Uppref > 0 Then
                ' Each of the three project lookups opens and closes its own connection, so a
                ' project adds three round trips to the database.
                Anteckning = Anteckning & "Projekt nr: " & HämtaProjektID(Person.Uppref) & vbCrLf
                Anteckning = Anteckning & "Projekt: " & HämtaProjektnamn(Person.Uppref) & vbCrLf
                Anteckning = Anteckning & "Projektledare: " & HämtaProjektPL(Person.Uppref) & vbCrLf
            End If
            If String.IsNullOrEmpty(Person.Resurser) = False Then Anteckning = Anteckning & "Resurser: " & HämtaResurser(Person.Resurser) & vbCrLf
            ' Planned is in minutes. A whole number of hours prints without decimals and anything
            ' else with two: 120 gives "2 h" and 90 gives "1.50 h". The decimal separator follows
            ' the current culture.
            If (Person.Planned / 60) = Int(Person.Planned / 60) Then
                Anteckning = Anteckning & "Planerad tid: " & Format(Person.Planned / 60, "0 h") & vbCrLf
            Else
                Anteckning = Anteckning & "Planerad tid: " & Format(Person.Planned / 60, "0.00 h") & vbCrLf
            End If

            ' Comparing a Date with Nothing tests for the default Date, so an unset deadline is
            ' left out.
            If Person.DateDeadline <> Nothing Then Anteckning = Anteckning & "Deadline: " & Format(Person.DateDeadline, "yyyy-MM-dd") & vbCrLf
            If Person.LåsDatum = True Then Anteckning = Anteckning & "Aktiviteten är låst" & vbCrLf


            Anteckning = Anteckning & "Info:" & vbCrLf
            ' Each ticked checkbox adds a fixed text from tblSetupBok: Checkbox1 from Info17,
            ' checkbox2 from Info18, Checkbox3 from Info42 and Checkbox4 from Info43. Each of
            ' these calls opens and closes myConn.
            If Person.Checkbox1 Then Anteckning = Anteckning & HämtaSetupBok("Info17") & vbCrLf
            If Person.checkbox2 Then Anteckning = Anteckning & HämtaSetupBok("Info18") & vbCrLf
            If Person.Checkbox3 Then Anteckning = Anteckning & HämtaSetupBok("Info42") & vbCrLf
            If Person.Checkbox4 Then Anteckning = Anteckning & HämtaSetupBok("Info43") & vbCrLf

            Return Anteckning
        Catch ex As Exception
            ' On any error, the note built so far is returned, so a failing lookup cuts the
            ' section short without losing the user's own text.
            LogERR("Error=" & ex.HResult, ex.Message, "SkrivDataToNote")
            Return Anteckning
        End Try
    End Function

End Module
