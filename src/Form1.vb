Imports Microsoft.Data.SqlClient
Imports Structur

''' <summary>
''' Main window code. It fills the database combo at load. Choosing a database loads that database's
''' users. READ TEST previews one user's SQL rows in ListEP and Outlook entries in ListMS, and START
''' SYNC hands off to SyncService. State is shared through module-level globals such as gsSchema,
''' gsDBList, ListUsers, gsSynka, myConn, cnt and NoItems.
''' </summary>
Public Class Form1


    ' *********************************************************************************************************************
    '
    '       Title   :   Sync Master 10
    '
    '       Date    :   2024-11-01
    '
    '       Disc    :    Microsoft 365 with OAuth 2.0
    '
    ' *********************************************************************************************************************
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        CenterToScreen()

        Dim Pos As Integer = Me.ProductVersion.IndexOf(".")
        Pos = Me.ProductVersion.IndexOf(".", Pos + 1)

        Me.Text = "Sync Master 10 - Version " & Me.ProductVersion.Substring(0, Pos)

        lblTabell.Text = ""
        ' The counter reads "done (total)", where total is the number of users to sync.
        lblCounter.Text = "0 (" + ListUsers.Count.ToString + ")"


        ' Fills the status-text table at load, so any later lookup by code 0 to 8 finds its
        ' message.
        sStatus(0) = "OK"
        sStatus(1) = "Checksum error in license file"
        sStatus(2) = "License file is missing"
        sStatus(3) = "Max no of calendars exceeded"
        sStatus(4) = "Exchange name is missing"
        sStatus(5) = "License file not found"
        sStatus(6) = "Exchange account not found "
        sStatus(7) = "No permissions"
        sStatus(8) = "An error has occurred"

        ' Without a database list the schema is blank and the database combo stays empty, so no
        ' users are ever loaded.
        If gsDBList Is Nothing Then
            gsSchema = ""
        Else
            With cboDatabas.Items
                .Clear()
                For i As Integer = 0 To gsDBList.Count - 1
                    .Add(gsDBList(i))
                Next
                If .Count > 0 Then
                    ' Setting SelectedIndex fires CboDatabas_SelectedIndexChanged, which connects
                    ' and fills cboUsers; gsSchema is set there again from the same list.
                    cboDatabas.SelectedIndex = 0
                    gsSchema = gsDBList(0)
                End If
            End With

        End If

    End Sub

    Private Sub BtnStart_Click(sender As Object, e As EventArgs) Handles BtnStart.Click

        BtnStart.Enabled = False

        ' Index 0 is the "< Select a user >" placeholder, so it means sync every user; any other
        ' index, including -1 on an empty combo, means one user.
        If cboUsers.SelectedIndex = 0 Then
            OneUserOnly = False
        Else
            OneUserOnly = True
        End If

        ' Resets the shared progress count before the sync, and sets the total to 1 or to the full
        ' user count.
        cnt = 0
        If OneUserOnly = True Then
            lblCounter.Text = "0 (1)"
        Else
            lblCounter.Text = "0 (" + ListUsers.Count.ToString + ")"

        End If

        Dim service = New SyncService()
        ' The button is re-enabled only after StartSynk returns.
        service.StartSynk()

        BtnStart.Enabled = True

    End Sub


    ''' <summary>
    ''' Turns Graph appointments into ListMS rows, dropping unwanted entries. It then shows the kept
    ''' count and sorts both lists on column 1.
    ''' </summary>
    Friend Sub VisaAppointments(appointments As List(Of AppointmentType))

        Dim Location As String
        Dim StartDate As String
        Dim SlutDate As String
        Dim LastModifiedDate As String

        Dim lvi As ListViewItem
        Dim myStoreItems As New List(Of ListViewItem)
        Dim Body As String = ""

        ListMS.Items.Clear()

        ' *** Get the exchange items
        ' *************************************************************************************

        NoItems = appointments.Count

        ' NoItems holds the raw count, including entries skipped below.
        For i1 As Integer = 0 To NoItems - 1
            Try
                CurrentAppointment = appointments(i1)

                ' Private entries are never shown.
                If CurrentAppointment.Sensitivity = AppointmentSensitivity.PrivateItem Then Continue For

                ' *** Categories
                Dim Kategorier As String = ""

                ' Joins categories with commas and cuts the trailing one: "Vab", "Möte" gives
                ' "Vab,Möte".
                If CurrentAppointment.Categories.Count > 0 Then
                    For i As Integer = 0 To CurrentAppointment.Categories.Count - 1
                        Kategorier += CurrentAppointment.Categories(i) + ","
                    Next
                    Kategorier = Kategorier.Substring(0, Kategorier.Length - 1)
                End If

                ' ***    
                If Settings.KatSynka.Length > 0 Then
                    ' *** Skall vi filtrera på kategori Vab - listan
                    If Kategorier.IndexOf(Settings.KatSynka.ToLower) = -1 Then
                        ' *** Inte intresserade av detta event
                        Continue For
                    End If
                End If

                ' *** Location
                If CurrentAppointment.Location Is Nothing Then Location = "" Else Location = CurrentAppointment.Location.ToLower
                ' Location is lowercased first, so "Sweden" and "SVERIGE" are skipped too.
                If Location = "sverige" Or Location = "sweden" Then Continue For

                ' ***    
                If CurrentAppointment.IsRecurring Then Continue For

                ' *** Subject
                Dim Subject As String
                If CurrentAppointment.Subject Is Nothing Then
                    Subject = "Text saknas i Outlook.."
                Else
                    Subject = CurrentAppointment.Subject
                End If
                ' Subjects longer than 60 characters are cut to their first 60.
                If Subject.Length > 60 Then Subject = Subject.Substring(0, 60)

                ' *** Om AllDagEvent - spara endast datum
                If CurrentAppointment.IsAllDay Then
                    ' All-day entries keep only the date, e.g. "2024-05-01"; timed ones keep
                    ' seconds. Both formats sort correctly as text.
                    StartDate = Format(CurrentAppointment.Start.DateTime, "yyyy-MM-dd")
                    SlutDate = Format(CurrentAppointment.Slut.DateTime, "yyyy-MM-dd")
                Else
                    StartDate = Format(CurrentAppointment.Start.DateTime, "yyyy-MM-dd HH:mm:ss")
                    SlutDate = Format(CurrentAppointment.Slut.DateTime, "yyyy-MM-dd HH:mm:ss")

                End If

                ' LastModifiedDateTime is formatted directly, not through a .DateTime member like
                ' Start and Slut.
                LastModifiedDate = Format(CurrentAppointment.LastModifiedDateTime, "yyyy-MM-dd HH:mm:ss")
                Body = Trim(CurrentAppointment.Body)

                lvi = New ListViewItem

                ' Column layout: 0 is blank item text, 1 start, 2 end, 3 all-day flag, 4 subject,
                ' 5 blank, 6 Id, 7 last modified, 8 body, 9 location, 10 categories, 11 ShowAs.
                ' Column 1 is the sort key.
                lvi.SubItems.Add(StartDate)
                lvi.SubItems.Add(SlutDate)
                lvi.SubItems.Add(CurrentAppointment.IsAllDay)
                lvi.SubItems.Add(Subject)
                lvi.SubItems.Add("")
                lvi.SubItems.Add(CurrentAppointment.Id)
                lvi.SubItems.Add(LastModifiedDate)
                lvi.SubItems.Add(Body)
                lvi.SubItems.Add(CurrentAppointment.Location)
                lvi.SubItems.Add(Kategorier)
                lvi.SubItems.Add(CurrentAppointment.ShowAs)

                myStoreItems.Add(lvi)

            Catch ex As Exception
                ' A failing appointment is logged and skipped; the loop goes on with the next.
                LogERR("Error=" + ex.HResult.ToString, ex.Message, "VisaAppointments")
            End Try
        Next

        ' Rows are added in one batch after the loop, not one at a time.
        ListMS.Items.AddRange(myStoreItems.ToArray)
        ListMS.Refresh()

        ' Shows the count after filtering, which can be lower than NoItems.
        lblCntExchange.Text = ListMS.Items.Count.ToString


        ' *** Sort the SQL data by StartDate
        ' *************************************************************************************
        With ListEP
            ' The comparer is given column 1, the start date. The explicit Sort call applies it
            ' once to the rows now in the list.
            .ListViewItemSorter = New ListViewItemComparer(1)
            .Sorting = SortOrder.None
            .Sort()
            .Refresh()
        End With

        ' *** Sort the Exchange data by StartDate
        ' ************************************************************************************* 
        With ListMS
            .ListViewItemSorter = New ListViewItemComparer(1)
            .Sorting = SortOrder.None
            .Sort()
            .Refresh()
        End With

    End Sub

    ''' <summary>
    ''' Builds a text summary of licence, settings and connection, then shows it in a message box.
    ''' </summary>
    Private Sub BtnInfo_Click(sender As Object, e As EventArgs) Handles BtnInfo.Click

        Dim sResult As String

        sResult = "Microsoft Graph" + vbCrLf
        sResult += "Modern Authentication (OAuth 2.0)" + vbCrLf + vbCrLf

        sResult += "Licens för " + Licens.Kund + vbCrLf
        If Licens.Valid Then
            sResult += "Giltig licens, gäller tom " + Licens.Datum + vbCrLf
        Else
            sResult += "Utgången licens, " + Licens.Datum + vbCrLf
        End If
        sResult += vbCrLf
        sResult += "Antal månader = " + Settings.SyncDuration.ToString + vbCrLf
        sResult += "Outlook filter = " + Settings.KatSynka + vbCrLf
        sResult += "Max kalendrar = " + Licens.NoTab.ToString + vbCrLf
        sResult += vbCrLf

        sResult += "Path = " & gsPathData & vbCrLf
        sResult += "Server Name = " & gsDBConn.Servername + vbCrLf
        sResult += "Databas = " + gsSchema

        MsgBox(sResult, MsgBoxStyle.OkOnly, "Sync Master")


    End Sub

    Private Sub Form1_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        Refresh()
    End Sub

    Private Sub CboDatabas_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDatabas.SelectedIndexChanged

        Try

            ' The combo was filled in gsDBList order, so the selected index maps straight to a
            ' schema name.
            gsSchema = gsDBList(cboDatabas.SelectedIndex)

            ConnectToDB()

            ' Read synk - users
            '##############################################################################################
            If myConn.State = ConnectionState.Closed Then
                ' ConnectToDB may leave the connection closed; it is opened here before the users
                ' are read.
                myConn.Open()
            End If

            gsSynka.Databas = gsSchema

            LoadListUsers()

            cboUsers.Items.Clear()
            ' The placeholder at index 0 shifts every user by one, so combo index i maps to
            ' ListUsers(i - 1).
            cboUsers.Items.Add("< Select a user >")

            For t As Integer = 0 To ListUsers.Count - 1
                ' ListUsers entries are ";"-separated; only the first field is shown here.
                Dim sSplit As String() = Split(ListUsers(t), ";")
                cboUsers.Items.Add(sSplit(0))

            Next

            ' Selecting the placeholder also fires CboUsers_SelectedIndexChanged, which resets the
            ' counter to all users.
            cboUsers.SelectedIndex = 0
            BtnCheck.Enabled = False

        Catch ex As Exception
            LogERR("Error=" + ex.HResult.ToString, ex.Message, "cboDatabas_SelectedIndexChanged")
        End Try

    End Sub

    Private Sub CboUsers_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboUsers.SelectedIndexChanged

        ' READ TEST needs a real user, so it is enabled only past the placeholder.
        If cboUsers.SelectedIndex > 0 Then
            BtnCheck.Enabled = True
        Else
            BtnCheck.Enabled = False
        End If


        If cboUsers.SelectedIndex > 0 Then
            lblCounter.Text = "0 (1)"
        Else
            lblCounter.Text = "0 (" + ListUsers.Count.ToString + ")"
        End If

    End Sub


    ''' <summary>
    ''' End stops the process at once, without raising FormClosing or FormClosed.
    ''' </summary>
    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click

        End

    End Sub

    Private Sub BtnCheck_Click(sender As Object, e As EventArgs) Handles BtnCheck.Click

        Dim AllItems As Integer
        Dim synklist As List(Of AppointmentType)

        ' At index 0 the button is disabled, so a real user sits at index 1 or above here.
        If cboUsers.SelectedIndex = -1 Then Exit Sub

        Cursor = Cursors.WaitCursor

        cnt = 0

        ListEP.Items.Clear()
        ListMS.Items.Clear()

        ' Fields: 0 is both the user and the table id, 1 the Exchange id, 2 the user's PostID in
        ' tblEpost, e.g. "ABC;abc-id;6".
        Dim sSplit As String() = Split(ListUsers.Item(cboUsers.SelectedIndex - 1), ";")

        gsSynka.User = sSplit(0)
        gsSynka.TabellID = sSplit(0)
        gsSynka.ExchangeID = sSplit(1)

        Dim PostID As Integer = CInt(sSplit(2))

        gsNamn = gsSynka.TabellID

        LogSynk("RUN", "======================================  Read data", 0, "")

        Try

            ' Reconnects to the selected database in case the schema changed since the users were
            ' loaded.
            gsSchema = gsDBList(cboDatabas.SelectedIndex)

            ConnectToDB()
            If myConn.State = ConnectionState.Closed Then myConn.Open()

            VisaResultat = True

        Catch myex As SqlException
            LogERR("Error=" & myex.HResult.ToString, myex.Message, "Read data SQL")
        Catch ex As Exception
            LogERR("Error=" & ex.HResult.ToString, ex.Message, "Read data SQL")
        Finally

            ' Runs whether or not connecting failed; a failure is logged above and the read below
            ' still goes ahead.
            If myConn.State = ConnectionState.Open Then
                LogSynk("---", "Connected to SQL Server " + myConn.DataSource, 0, "")

                ' *** Logga connection string
                Dim csb As New SqlConnectionStringBuilder(myConn.ConnectionString)
                ' Drops the password before the connection string is written to the sync log.
                csb.Remove("Password")
                LogSynk("---", csb.ConnectionString, 0, "")
            End If
        End Try

        LogSynk("---", "Exchange " + gsSynka.ExchangeID, 0, "")
        LogSynk("---", "Read data from SQL", 0, "")

        VisaResultat = True
        ReadData()

        ListEP.Refresh()
        AllItems = ListEP.Items.Count
        LogSynk("---", "No records=" & AllItems.ToString, 0, "")

        ' *** Get Outlook calendar
        ' *************************************************************************************
        LogSynk("---", "Read data from Exchange", 0, "")
        ' The Outlook entries are read for the gsSynka user set above.
        synklist = ProgramGraph.ReadAppointmentAsync()

        VisaAppointments(synklist)
        ' Overwrites NoItems with the unfiltered Graph count, so the logged number can exceed what
        ' ListMS shows.
        NoItems = synklist.Count

        LogSynk("---", "Number of records=" & NoItems.ToString, 0, "")

        ' *** Sort the SQL data by StartDate
        ' *************************************************************************************
        With ListEP
            ' Sorts both lists again on start-date column 1 after VisaAppointments has filled
            ' ListMS.
            .ListViewItemSorter = New ListViewItemComparer(1)
            .Sorting = SortOrder.None
            .Sort()
        End With

        ' *** Sort Exchange data
        ' *************************************************************************************
        With ListMS
            .ListViewItemSorter = New ListViewItemComparer(1)
            .Sorting = SortOrder.None
            .Sort()
        End With

        ' The wait cursor is restored only when every step above completes.
        Cursor = Cursors.Default


    End Sub


End Class
