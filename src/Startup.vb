Imports Microsoft.Data.SqlClient
Imports System.IO
Imports Microsoft.Graph

''' <summary>
''' Sets up and closes a sync run. ReadFromINI fills the global data path and connection settings
''' from tidplan.ini through HämtaINI, which also writes missing keys back with their defaults.
''' CheckTabellAddColumn uses GetAllTables, filtered by KollaSystemtabell, to add a column wherever
''' it is missing; both share the module-level myConn, which each opens and closes. KollaLicens
''' builds its file path from gsPathData, so ReadFromINI must run first; it fills the global Licens
''' record and may set Felkod. AvslutaSynk turns Felkod into the final status and writes the run
''' summary, and most failures are logged through LogERR rather than raised.
''' </summary>
Module Startup


    Sub ReadFromINI()


        Try

            ' Falls back to the program folder when the key is missing, and HämtaINI then also
            ' stores that folder in the INI file.
            Dim INIPath = HämtaINI(Application.StartupPath & "\tidplan.ini", "Databas", "Path", Application.StartupPath)

            gsPathData = INIPath

            ' Strips one trailing backslash so later joins can add their own separator. An empty
            ' value makes Substring throw, which the Catch below only logs, leaving the remaining
            ' settings unread.
            If gsPathData.Substring(gsPathData.Length - 1, 1) = "\" Then
                gsPathData = gsPathData.Substring(0, gsPathData.Length - 1)
            End If

            If gsPathData.Substring(gsPathData.Length - 1, 1) = "\" Then
                gsPathDB = gsPathData & "Databas"
            Else
                ' For example, a data path of C:\Plan gives C:\Plan\Databas.
                gsPathDB = gsPathData & "\Databas"
            End If

            'gsDBConn (Provider, Servername, Authentication, Username, Password)

            INIPath = HämtaINI(Application.StartupPath & "\tidplan.ini", "Connection", "Provider", "SQLOLEDB")
            gsDBConn.Provider = INIPath

            INIPath = HämtaINI(Application.StartupPath & "\tidplan.ini", "Connection", "ServerName", "dbserver.example\SQLEXPRESS")
            gsDBConn.Servername = INIPath

            ' Stored as the raw INI text; the default is "0".
            INIPath = HämtaINI(Application.StartupPath & "\tidplan.ini", "Connection", "Authentication", "0")
            gsDBConn.Authentication = INIPath

            INIPath = HämtaINI(Application.StartupPath & "\tidplan.ini", "Connection", "Username", "")
            gsDBConn.Username = INIPath

            INIPath = HämtaINI(Application.StartupPath & "\tidplan.ini", "Connection", "Password", "")
            gsDBConn.Password = INIPath

            INIPath = HämtaINI(Application.StartupPath & "\tidplan.ini", "Graph", "BaseUrl", "https://graph.microsoft.com/v1.0")
            gsGraphURL = INIPath


        Catch ex As Exception
            LogERR("Error=" & CStr(ex.HResult), ex.Message, "ReadFromINI")
        End Try

    End Sub


    ''' <summary>
    ''' Adds KolumnNamn as a nullable TEXT column to every table that GetAllTables returns and that
    ''' lacks it. If the listing fails, the list stays empty and nothing is altered. Errors inside
    ''' the loop are not caught here and reach the caller.
    ''' </summary>
    Sub CheckTabellAddColumn(KolumnNamn As String)

        Dim listTab As New List(Of String)

        ' Hämta alla tabeller
        Try
            ' GetAllTables logs its own errors and leaves the list empty or partly filled, so this
            ' Catch seldom sees anything.
            Call GetAllTables(listTab)
        Catch ex As Exception
            LogERR("Error=" & CStr(ex.HResult), ex.Message, "CheckTabellAddColumn")
        End Try
        ' GetAllTables closes myConn before returning, so it is reconnected and reopened here.
        ConnectToDB()

        If myConn.State = ConnectionState.Closed Then
            myConn.Open()
        End If


        ' Loopa genom listan av tabeller
        For Each TabellNamn As String In listTab
            ' Kontrollera om kolumnen redan finns i tabellen
            Dim query As String = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS 
            WHERE TABLE_NAME = @TabellNamn AND COLUMN_NAME = @KolumnNamn"

            ' The lookup matches on table name alone, so a table with the same name in any schema
            ' that already has the column counts as having it.
            Using cmd As New SqlCommand(query, myConn)
                cmd.Parameters.AddWithValue("@TabellNamn", TabellNamn)
                cmd.Parameters.AddWithValue("@KolumnNamn", KolumnNamn)

                ' Exekvera frågan och hämta antalet sökta kolumner
                Dim antalKolumner As Integer = Convert.ToInt32(cmd.ExecuteScalar())

                ' Om kolumnen inte finns, lägg till den
                If antalKolumner = 0 Then

                    ' Bygg frågan för att lägga till kolumnen
                    Dim query1 As String = $"ALTER TABLE [{Replace(TabellNamn, "]", "]]")}] ADD [{Replace(KolumnNamn, "]", "]]")}] TEXT NULL"
                    ' Doubling each ] inside the brackets keeps odd names valid; for example,
                    ' table a]b becomes [a]]b].
                    Using cmd1 As New SqlCommand(query1, myConn)
                        cmd1.ExecuteNonQuery()
                    End Using

                End If
            End Using
        Next


        ' Stäng databasanslutningen
        myConn.Close()

    End Sub


    ''' <summary>
    ''' Fills listTab with every base table name from INFORMATION_SCHEMA.TABLES, views left out,
    ''' minus the names KollaSystemtabell excludes. The list is cleared first, so on failure it
    ''' holds only what was added before the error.
    ''' </summary>
    Sub GetAllTables(listTab As List(Of String))

        listTab.Clear()

        Try
            ConnectToDB()
            If myConn.State = ConnectionState.Closed Then
                myConn.Open()
            End If

            Dim adapter As New SqlDataAdapter("SELECT [Table_Name] FROM INFORMATION_SCHEMA.TABLES WHERE [TABLE_TYPE] = 'BASE TABLE'", myConn)


            Using dsTable As New DataSet
                adapter.Fill(dsTable)

                Dim Index As Integer
                Dim TableID As String

                For Index = 0 To dsTable.Tables(0).Rows.Count - 1

                    ' The cell is assigned to a String through implicit conversion.
                    TableID = dsTable.Tables(0).Rows(Index)("Table_Name")

                    If KollaSystemtabell(TableID) = False Then
                        listTab.Add(TableID)
                    End If

                Next

            End Using

            myConn.Close()


        Catch ex As Exception
            LogERR("Error=" & CStr(ex.HResult), ex.Message, "GetAllTables")
        End Try


    End Sub


    ''' <summary>
    ''' Returns True for the listed application and system table names and False for all others. The
    ''' comparison is case-insensitive because the name is lowercased, and the empty Case branches
    ''' keep the initial True.
    ''' </summary>
    Function KollaSystemtabell(TabellID As String) As Boolean

        KollaSystemtabell = True

        Select Case TabellID.ToLower
            Case "kopplade", "tbluppdrag", "tblsummary", "tblfilter", "tblresurser", "historik", "tbladmin", "tbldebtid", "tbltimesheet", "tblsidfot", "tblsidhuvud", "tblsetup", "tblepost"
            Case "tblkunder", "tblkontaktref", "tblsetupbok", "tblmallar", "tblprojektpl", "tblprojekttyp", "tblprojektfas", "tblprojektstatus", "tblconverter"
            Case "tblkompetens", "tblcertifikat", "tblcoming", "tblcreatedmobil", "tblresursnamn"
            Case "tblflerval", "tblsms", "tblsmtp", "tblbundle", "tblinterna"
            Case "tblallaresurser", "tblworkload", "tbloutlookstat", "tblsummatabell", "tblprojekt", "resursnamn", "tblartikel", "tblkontakter"
            Case "tblsystem1", "tblsystem2", "tblsystem3", "tblsystem4", "tblsystem5", "tblsystem6", "tblsystem7", "tblsystem8", "tblsystem9", "tblsystem10"
            Case "msyscompacterror", "sysdiagrams", "database_firewall_rules"
            Case Else
                KollaSystemtabell = False
        End Select

    End Function



    Sub AvslutaSynk()

        Try
            ' Str puts a leading space before non-negative numbers, so Felkod 0 gives " 0".
            gStatus = Str(Felkod)
            Dim AvslutsTid = Now()

            'Kolla senaste statuskod
            If MemStatus = Nothing Then
                ' Keeps the first status recorded in the run, so a later code does not overwrite
                ' it.
                MemStatus = gStatus
            End If

            cntSynkTab = AntalSynkade()

            LogSynk("---", "======================================  End program", 0, "")


            ' Codes 0 and 6 to 8 take the start time from HämtaStarttid; codes 1 to 5 set both
            ' start and end to now. Any other code leaves LogStart as it was.
            Select Case Felkod
                Case 0
                    LogStart = HämtaStarttid()
                Case 1 To 5
                    LogStart = Now()
                    AvslutsTid = Now()
                Case 6 To 8
                    LogStart = HämtaStarttid()
            End Select

            ' The summary is written only when OneUserOnly is False.
            If OneUserOnly = False Then
                LogAll(LogStart, AvslutsTid, cntSynkTab, MemStatus, cntErr, cntAll)
            End If


        Catch ex As Exception
            LogERR("Error=" & CStr(ex.HResult), ex.Message, "AvslutaSynk")
        End Try

    End Sub


    ''' <summary>
    ''' Looks for winep6.dat, first in the data folder and then in the program folder. It checks the
    ''' file's first line against its trailing checksum and then reads length-prefixed hex fields
    ''' into Licens. A missing file or a failed check leaves Licens.Valid False.
    ''' </summary>
    Sub KollaLicens()

        Dim indata As String = ""
        Dim strKontrollsumma As String
        Dim Kontroll As Integer
        Dim i As Integer
        Dim Dec As Integer
        Dim lineData As String
        Dim filnamn As String

        'Kolla licensen i winep6.dat
        filnamn = gsPathData

        If filnamn.Substring(filnamn.Length - 1, 1) = "\" Then
            filnamn = filnamn & "winep6.dat"
        Else
            filnamn = filnamn & "\winep6.dat"
        End If

        Licens.SyncPrg = False
        Licens.NoTab = 0
        Licens.Valid = False
        Licens.Datum = Nothing
        Licens.Checkfel = False
        Licens.Valid = False

        If Dir(filnamn) <> "" Then
            Licens.Valid = True
        Else
            If Strings.Right(Application.StartupPath, 1) = "\" Then
                filnamn = Application.StartupPath & "winep6.dat"
            Else
                filnamn = Application.StartupPath & "\winep6.dat"
            End If
            If Dir(filnamn) <> "" Then
                Licens.Valid = True
            Else
                Licens.Valid = False
            End If
        End If

        If Licens.Valid Then
            Dim fil As Short = FreeFile()

            'Läs in winep6.dat
            FileOpen(fil, filnamn, OpenMode.Input, OpenAccess.Read)
            indata = LineInput(fil)
            FileClose(fil)
            ' The last 10 characters hold the checksum, and everything before them is the body.
            strKontrollsumma = Strings.Right(indata, 10)

            'Kolla att indata längre än 10 tecken
            If indata.Length > 10 Then
                indata = Mid$(indata, 1, indata.Length - 10)
                Kontroll = 0

                ' Each two-character chunk of the body is converted by HexToDec and added up. A
                ' 30-character line leaves a 20-character body, which gives 10 chunks.
                For i = 1 To indata.Length Step 2

                    'Konvertera data till decimaler
                    Dec = HexToDec(Mid(indata, i, 2))
                    Kontroll = Kontroll + Dec

                Next

                'Kolla checksumman, om inte giltig markeras licensen som ogiltig
                If StringToHex(CStr(Kontroll)) <> strKontrollsumma Then
                    Licens.Checkfel = True
                    Licens.Valid = False
                End If
            Else
                Licens.Checkfel = True
                Licens.Valid = False
            End If
        End If

        ' Each field starts with a two-digit length n. The field is its first n+2 characters, and
        ' the next field starts at position n+3; for example, prefix 08 covers positions 1 to 10
        ' and moves on to 11.
        If Licens.Valid Then

            'Kundnamn
            '----------------------------------------------
            lineData = Mid(indata, 1, CInt(Strings.Left(indata, 2) + 2))
            lineData = HexToString(lineData)
            lineData = HexToCha(lineData)
            Licens.Kund = lineData

            'Nästa
            indata = Mid(indata, CInt(Strings.Left(indata, 2) + 3), indata.Length)

            'Hoppa över Giltighet
            indata = Mid(indata, CInt(Strings.Left(indata, 2) + 3), indata.Length)

            'Hoppa över datummet
            indata = Mid(indata, CInt(Strings.Left(indata, 2) + 3), indata.Length)

            'Hoppa över Sökvägen, behöver ej kolla denna
            indata = Mid(indata, CInt(Strings.Left(indata, 2) + 3), indata.Length)

            ' With no fields left, SyncPrg stays False and NoTab stays 0.
            If indata.Length > 0 Then

                'Kolla om synkprogrammet är licensierat
                lineData = Mid(indata, 1, CInt(Strings.Left(indata, 2) + 2))
                lineData = HexToString(lineData)
                lineData = HexToCha(lineData)

                If UCase(lineData) = "TRUE" Then
                    Licens.SyncPrg = True
                Else
                    Licens.SyncPrg = False
                    ' Leaves before the table count and date are read, so they keep their reset
                    ' values.
                    Exit Sub
                End If


                'Nästa
                indata = Mid(indata, CInt(Strings.Left(indata, 2) + 3), indata.Length)

                'Antal Tabeller att synkronisera
                '-------------------------------
                lineData = Mid(indata, 1, CInt(Strings.Left(indata, 2) + 2))
                lineData = HexToString(lineData)
                lineData = HexToCha(lineData)

                ' The stored count is offset by 1000; a stored 1005 gives 5 tables.
                Licens.NoTab = CInt(lineData - 1000)


                'Nästa
                indata = Mid(indata, CInt(Strings.Left(indata, 2) + 3), indata.Length)

                'Referensdatum
                '-------------
                lineData = Mid(indata, 1, CInt(Strings.Left(indata, 2) + 2))
                lineData = HexToString(lineData)
                lineData = HexToCha(lineData)

                If Information.IsDate(lineData) Then
                    Licens.Datum = lineData
                Else
                    ' Text that is not a date is replaced by midnight.
                    Licens.Datum = "00:00:00"
                End If


            End If

            If Licens.Checkfel = True Then
                Felkod = 1
            End If

        End If

    End Sub


    ''' <summary>
    ''' Reads one key through the Win32 profile API into a 255-character buffer, so longer values
    ''' are cut short. A missing key, or an empty value, is treated as absent: DefaultText is
    ''' written back to the file and returned.
    ''' </summary>
    Function HämtaINI(Filnamn As String, Section As String, Sökord As String, DefaultText As String) As String

        Dim Buffer As String
        Dim Pos As Integer
        Dim Resultat As String = ""

        Buffer = Space(255)

        GetPrivateProfileString(Section, Sökord, "", Buffer, Buffer.Length, Filnamn)

        ' The API is given an empty default, so a leading null char means no text came back.
        If Left(Buffer, 1) = vbNullChar Then
            'Nyckeln saknas, skriv in standardvärdet
            WritePrivateProfileString(Section, Sökord, Trim(DefaultText), Filnamn)
            Resultat = DefaultText
        Else
            Pos = InStr(1, Buffer, vbNullChar)
            ' The API null-terminates the text, so only the part before the first null is kept.
            Resultat = Left(Buffer, Pos - 1)
        End If

        HämtaINI = Resultat

    End Function

End Module
