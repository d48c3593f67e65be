Imports Syncmaster10.RunOL
Imports System.Windows.Forms.LinkLabel
Imports SqlClient = Microsoft.Data.SqlClient

Module RunSynk

    Private result As New List(Of Structur.AppointmentType)

    ''' <summary>
    ''' Sets a project's start and end dates in tblUppdrag to the earliest Startdatum and latest
    ''' Slutdatum among its non-deleted rows, in the table named by the project's Tabell column.
    ''' Each of the three steps opens its own connection through Connect.ConnectToDBUpp and closes
    ''' it before the next.
    ''' </summary>
    Public Sub UpdateProjectStatus(Uppref As Integer)
        Dim myCmd As SqlClient.SqlCommand
        Dim myConnect As SqlClient.SqlConnection = Nothing
        Dim myDataReader As SqlClient.SqlDataReader = Nothing
        Dim Min, Max As Date
        Dim Tabell As String = ""

        Try
            Connect.ConnectToDBUpp(myConnect)
            If myConnect.State = ConnectionState.Closed Then myConnect.Open()

            myCmd = myConnect.CreateCommand
            myCmd.Connection = myConnect
            myCmd.CommandText = $"SELECT [Tabell] FROM [tblUppdrag] WHERE [PostID]={Uppref}"
            myDataReader = myCmd.ExecuteReader()
            While myDataReader.Read()
                ' With several matching rows the last one read wins. With none, Tabell stays
                ' empty.
                Tabell = CStr(myDataReader("Tabell"))
            End While
            myDataReader.Close()
            myConnect.Close()

            Connect.ConnectToDBUpp(myConnect)
            If myConnect.State = ConnectionState.Closed Then myConnect.Open()
            myCmd = myConnect.CreateCommand
            myCmd.Connection = myConnect
            ' Any "]" in the table name is doubled so the name stays inside its brackets. Only
            ' rows whose Deleted is 0 or NULL are used.
            myCmd.CommandText = $"SELECT MIN([Startdatum]) AS MinDatum, MAX([Slutdatum]) AS MaxDatum FROM [{Tabell.Replace("]", "]]")}] Where [Uppref]={Uppref} AND ([Deleted]=0 OR [Deleted] IS NULL)"
            myDataReader = myCmd.ExecuteReader()
            While myDataReader.Read()
                ' If no rows match, MIN and MAX come back as NULL and CDate throws on the DBNull,
                ' so the error is logged and no update is made.
                Min = CDate(myDataReader("MinDatum"))
                Max = CDate(myDataReader("MaxDatum"))
            End While
            myDataReader.Close()
            myConnect.Close()

            Connect.ConnectToDBUpp(myConnect)
            If myConnect.State = ConnectionState.Closed Then myConnect.Open()
            myCmd = myConnect.CreateCommand
            myCmd.Connection = myConnect
            myCmd.CommandText = $"UPDATE [tblUppdrag]SET [Startdatum]=@MinDate,
                                        [Slutdatum]=@MaxDate WHERE [PostID]={Uppref}"
            ' The dates go in as typed parameters, so no date text is formatted into the SQL.
            With myCmd.Parameters
                .Clear()
                .Add("@MinDate", SqlDbType.DateTime).Value = Min
                .Add("@MaxDate", SqlDbType.DateTime).Value = Max
            End With
            myCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            Logg.LogERR($"Error={ex.HResult}", ex.Message, "UpdateProjectStatus")
        Catch ex As Exception
            Logg.LogERR($"Error={ex.HResult}", ex.Message, "UpdateProjectStatus")
        Finally
            ' Whichever step failed, the last reader and connection are closed here.
            If myDataReader IsNot Nothing Then myDataReader.Close()
            If myConnect IsNot Nothing Then myConnect.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Fills ListUsers with one "Tabell;Exchange;PostID" string per row marked for syncing, ordered
    ''' by Tabell, using the shared myConn, myCmd and myReader.
    ''' </summary>
    Public Sub LoadListUsers()
        Try
            Connect.ConnectToDB()
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd = myConn.CreateCommand
            myCmd.Connection = myConn
            myCmd.CommandText = "SELECT [PostID],[Tabell],[Exchange] FROM [tblEpost] WHERE [Sync]=1 ORDER BY [Tabell]"
            myCmd.Parameters.Clear()
            myReader = myCmd.ExecuteReader()
            ' The old list is cleared only after the query has run, so a failing query leaves the
            ' previous entries in place.
            ListUsers.Clear()
            While myReader.Read()
                ListUsers.Add(myReader("Tabell") & ";" & myReader("Exchange") & ";" & myReader("PostID"))
            End While
            myReader.Close()
            myConn.Close()
        Catch ex As SqlClient.SqlException
            Logg.LogERR($"Error={ex.HResult}", ex.Message, "LoadListUsers")
        Catch ex As Exception
            Logg.LogERR($"Error={ex.HResult}", ex.Message, "LoadListUsers")
        Finally
            If myReader IsNot Nothing Then myReader.Close()
            myConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Closes the current run entry sResult(cnt): it stamps the end time, works out the elapsed
    ''' time, records Felkod as the status and shows the row in ListView3.
    ''' </summary>
    Public Sub ResultatKalender()
        Dim Datum1, Datum2 As DateTime

        sResult(cnt).Slut = Format(Now, "yyyy-MM-dd HH:mm:ss")

        Datum1 = CType(sResult(cnt).Start, DateTime)
        Datum2 = CType(sResult(cnt).Slut, DateTime)
        Dim TimeDifference As TimeSpan = Datum2 - Datum1
        ' A run that crosses midnight gets a day part, so 23:50 to 00:10 the next day shows
        ' "00.00:20:00". A same-day run shows only "hh:mm:ss".
        If Format(Datum1, "yyyy-MM-dd") <> Format(Datum2, "yyyy-MM-dd") Then
            sResult(cnt).Tid = TimeDifference.ToString("dd\.hh\:mm\:ss")
        Else
            sResult(cnt).Tid = TimeDifference.ToString("hh\:mm\:ss")
        End If

        sResult(cnt).Status = CStr(Felkod)

        If Settings.VisaPrg = 1 Then
            Form1.lblCounter.Text = $"{UserNr + 1} ({ListUsers.Count})"
        End If

        'Visa resultat
        Dim lvResult As ListView = Form1.ListView3
        ' Once ten rows are shown, the list is emptied before adding, so it holds between one and
        ' ten of the latest runs.
        If lvResult.Items.Count >= 10 Then
            lvResult.Items.Clear()
        End If
        ' Status codes of 6 and above also show gsSynka.ExchangeID after the status text.
        If Felkod < 6 Then
            lvResult.Items.Add(New ListViewItem(New String() {"", sResult(cnt).Start, sResult(cnt).Slut, sResult(cnt).Tid, sResult(cnt).Tabell, sStatus(sResult(cnt).Status)}))
        Else
            lvResult.Items.Add(New ListViewItem(New String() {"", sResult(cnt).Start, sResult(cnt).Slut, sResult(cnt).Tid, sResult(cnt).Tabell, sStatus(sResult(cnt).Status) & Space(1) & gsSynka.ExchangeID}))
        End If
        lvResult.Refresh()
        lvResult = Nothing
    End Sub
End Module
