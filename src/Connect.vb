Imports Microsoft.Data.SqlClient

''' <summary>
''' Builds the connections to the SQL Server named in tidplan.ini (gsDBConn, filled by
''' ReadFromINI). Authentication 0 uses integrated security, any other value a SQL login with
''' Username and Password. Callers check State and open a closed connection themselves.
''' </summary>
Module Connect

    Private Function ConnString(Databas As String) As String
        Dim csb As New SqlConnectionStringBuilder
        csb("Data Source") = gsDBConn.Servername
        If Databas <> "" Then csb("Initial Catalog") = Databas
        If gsDBConn.Authentication = 0 Then
            csb("Integrated Security") = True
        Else
            csb("User ID") = gsDBConn.Username
            csb("Password") = gsDBConn.Password
        End If
        Return csb.ConnectionString
    End Function

    ''' <summary>
    ''' Points myConn at the selected database gsSchema. An open connection is left as it is.
    ''' </summary>
    Public Sub ConnectToDB()
        If myConn Is Nothing OrElse myConn.State = ConnectionState.Closed Then myConn = New SqlConnection(ConnString(gsSchema))
    End Sub

    ''' <summary>
    ''' A second connection to gsSchema, so lookups can run while a reader is open on myConn.
    ''' </summary>
    Public Sub ConnectToDBUpp(ByRef con As SqlConnection)
        con = New SqlConnection(ConnString(gsSchema))
    End Sub

    ''' <summary>
    ''' ConnEP names no database, so it opens the server's default one, which holds tblDBSynk and
    ''' tblSetSynk.
    ''' </summary>
    Public Sub ConnectToDB_EP()
        ConnEP = New SqlConnection(ConnString(""))
    End Sub

End Module
