''' <summary>
''' Each writer opens its file in append mode with the system default encoding and reports its own
''' failure through LogERR, so a logging error never propagates to the caller.
''' </summary>
Module Logg

    ''' <summary>
    ''' Appends one line per table to LogLast.txt: table, start, end, run time, status, PostID and
    ''' the global add/modify/delete counters. When Tabell is COMPLETED it writes only that word,
    ''' which KörningKlar looks for and AntalSynkade skips.
    ''' </summary>
    Public Sub LogLast(ByVal Tabell As String, ByVal TabStart As Date, ByVal TabSlut As Date, ByVal TabStatus As String, ByVal PostID As Integer)
        Dim s As String
        Dim sStart As String
        Dim sSlut As String
        Dim sKörtid As String
        Dim Span As TimeSpan = TabSlut - TabStart

        Try
            s = gsPathData & "\status\loglast.txt"
            Using fWrite As New IO.StreamWriter(s, True, System.Text.Encoding.Default)
                If Tabell = "COMPLETED" Then
                    fWrite.Write("COMPLETED" & vbNewLine)
                Else
                    sStart = Format(TabStart, "yyyy-MM-dd HH:mm:ss")
                    ' The colon in the pattern is the culture's time separator, so a dot separator
                    ' is turned back into a colon and the log always reads with colons.
                    sStart = Replace(sStart, ".", ":")

                    sSlut = Format(TabSlut, "yyyy-MM-dd HH:mm:ss")
                    sSlut = Replace(sSlut, ".", ":")
                    ' A run that crosses midnight gets a day count. For example, 23:50 to 00:10
                    ' the next day is a 20-minute span and gives 00.00:20:00. A run within one
                    ' date gives 00:20:00.
                    If Format(TabStart, "yyyy-MM-dd") <> Format(TabSlut, "yyyy-MM-dd") Then
                        sKörtid = Span.ToString("dd\.hh\:mm\:ss")
                    Else
                        sKörtid = Span.ToString("hh\:mm\:ss")
                    End If


                    fWrite.Write(Tabell & ";" & sStart & ";" & sSlut & ";" & sKörtid & ";" & TabStatus & ";" & PostID & ";" & cntADD & ";" & cntMOD & ";" & cntDEL & vbNewLine)
                End If
                fWrite.Close()
            End Using
        Catch ex As Exception
            Logg.LogERR("Error=" & ex.HResult, ex.Message, "LogLast")
        End Try
    End Sub
    '---  Status över de som körs per tabell - blir alltid 4 rader
    Public Sub LogAll(ByVal LogStart As Date, ByVal LogSlut As Date, ByVal NoTab As Integer, ByVal Status As String, ByVal NoErr As Integer, ByVal NoAll As Integer)
        Dim s As String
        Dim sStart As String
        Dim sSlut As String
        Dim sKörtid As String
        Dim Span As TimeSpan = LogSlut - LogStart


        Try
            s = gsPathData & "\status\logall.txt"
            Using fWrite As New IO.StreamWriter(s, True, System.Text.Encoding.Default)

                sStart = Format(LogStart, "yyyy-MM-dd HH:mm:ss")
                sStart = Replace(sStart, ".", ":")

                sSlut = Format(LogSlut, "yyyy-MM-dd HH:mm:ss")
                sSlut = Replace(sSlut, ".", ":")

                If Format(LogStart, "yyyy-MM-dd") <> Format(LogSlut, "yyyy-MM-dd") Then
                    sKörtid = Span.ToString("dd\.hh\:mm\:ss")
                Else
                    sKörtid = Span.ToString("hh\:mm\:ss")
                End If

                fWrite.Write(sStart & ";" & sSlut & ";" & sKörtid & ";" & NoTab & ";" & Status & ";" & NoErr & ";" & NoAll & vbNewLine)

                fWrite.Close()
            End Using
        Catch ex As Exception
            Logg.LogERR("Error=" & ex.HResult, ex.Message, "LogAll")
        End Try
    End Sub
    ''' <summary>
    ''' Appends a timestamped line to ERR_SM.TXT with text, description, routine name and the
    ''' current gsSynka.TabellID, each separated by two spaces.
    ''' </summary>
    Public Sub LogERR(sText As String, sDesc As String, sRutin As String)
        Dim s As String

        Try
            s = gsPathData & "\STATUS\ERR_SM.TXT"
            Using fWrite As New IO.StreamWriter(s, True, System.Text.Encoding.Default)
                ' CR LF pairs and then lone CRs are removed so each error stays on one line; lone
                ' line feeds are left in place.
                sDesc = Replace(sDesc, vbCrLf, "")
                sDesc = Replace(sDesc, vbCr, "")
                fWrite.Write(Format(Now, "yyyy-MM-dd HH:mm:ss") & Space(2) & sText & Space(2) & sDesc & Space(2) & ", Rutin: " & sRutin & Space(2) & gsSynka.TabellID & vbNewLine)
                fWrite.Close()
            End Using
            ' Counting happens only after the write succeeded, so a failed write never raises
            ' cntErr.
            If Försök = 1 Then cntErr = cntErr + 1
        Catch ex As Exception
            ' Its own failure goes only to debug output, because calling LogERR from here would
            ' recurse.
            Debug.WriteLine(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes only when Settings.LogOutlook is set. Post and Tabell are added to the line only when
    ''' Post is greater than zero.
    ''' </summary>
    Public Sub LogSynk(ByVal sMode As String, ByVal sRutin As String, Optional ByVal Post As Integer = 0, Optional ByVal Tabell As String = "")
        Dim s As String
        Dim Locked As Boolean = False

        If Settings.LogOutlook = False Then
            Exit Sub
        End If
        Try
            s = gsPathData & "\STATUS\LogSynk.TXT"
            Using fWrite As New IO.StreamWriter(s, True, System.Text.Encoding.Default)
                If Post > 0 Then
                    fWrite.Write(Format(Now, "yyyy-MM-dd HH:mm:ss") & ";" & sMode & ";" & sRutin & ";" & Post & ";" & Tabell & vbNewLine)
                Else
                    fWrite.Write(Format(Now, "yyyy-MM-dd HH:mm:ss") & ";" & sMode & ";" & sRutin & vbNewLine)
                End If
                fWrite.Close()
            End Using
        Catch ex As Exception
            ' This HResult is the case the code treats as a locked file. It triggers one retry
            ' instead of an error entry; every other failure is logged at once.
            If ex.HResult = -2147024864 Then
                Locked = True
            Else
                Logg.LogERR("Error=" & ex.HResult, ex.Message, "LogSynk")
            End If
        End Try
        '--- Om filen är låst, prova igen 
        If Locked Then
            Locked = False
            ' Pauses through Winapi32.Sleep(5000) before the single retry. If the retry also
            ' fails, for any reason, it is logged through LogERR and not retried again.
            Winapi32.Sleep(5000)
            Try
                s = gsPathData & "\STATUS\LogSynk.TXT"
                Using fWrite As New IO.StreamWriter(s, True, System.Text.Encoding.Default)
                    If Post > 0 Then
                        fWrite.Write(Format(Now, "yyyy-MM-dd HH:mm:ss") & ";" & sMode & ";" & sRutin & ";" & Post & ";" & Tabell & vbNewLine)
                    Else
                        fWrite.Write(Format(Now, "yyyy-MM-dd HH:mm:ss") & ";" & sMode & ";" & sRutin & vbNewLine)
                    End If
                    fWrite.Close()
                End Using
            Catch ex As Exception
                Logg.LogERR("Error=" & ex.HResult, ex.Message, "LogSynk")
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Appends one tab-separated ExchangeID, UserID and Permission line to LogUsers.TXT.
    ''' </summary>
    Public Sub LogUsers(ByVal ExchangeID As String, ByVal UserID As String, ByVal Permission As String)
        Dim s As String

        Try
            s = gsPathData & "\STATUS\LogUsers.TXT"
            Using fWrite As New IO.StreamWriter(s, True, System.Text.Encoding.Default)
                fWrite.Write(ExchangeID & vbTab & UserID & vbTab & Permission & vbNewLine)
                fWrite.Close()
            End Using
        Catch ex As Exception
            Logg.LogERR("Error=" & ex.HResult, ex.Message, "LogUsers")
        End Try
    End Sub

    '--- Finns bara när senast körningen
    Public Function HämtaStarttid() As Date
        Dim s As String
        Dim temp As Date
        Dim Rad() As String
        temp = "00:00:00"

        Try
            s = gsPathData & "\status\loglast.txt"
            Using objReader1 As New IO.StreamReader(s, System.Text.Encoding.Default)
                Do While Not objReader1.EndOfStream
                    Rad = Split(objReader1.ReadLine(), ";")
                    temp = Rad(1)
                    Exit Do
                Loop
                objReader1.Close()
            End Using
        Catch ex As Exception
            Logg.LogERR("Error=" & ex.HResult, ex.Message, "HämtaStarttid")
            temp = Now()

        End Try
        Return temp
    End Function


    ''' <summary>
    ''' Counts tables by counting changes in the first field between consecutive non-COMPLETED
    ''' lines. For example, lines for A, A, B, A give 3, because A counts again after B.
    ''' </summary>
    Public Function AntalSynkade() As Integer
        Dim sLine As String
        Dim sTab As String = ""
        Dim PrevTab As String = ""
        Dim AntalSynk As Integer
        Dim p As Integer
        Dim LogPath As String

        AntalSynk = 0
        LogPath = gsPathData & "\status\loglast.txt"
        Try
            Using objReader1 As New IO.StreamReader(LogPath, System.Text.Encoding.Default)
                Do While Not objReader1.EndOfStream
                    sLine = objReader1.ReadLine()
                    If sLine <> "COMPLETED" Then
                        ' A line without a semicolon gives -1 here, so Substring throws and the
                        ' function logs the error and returns 0.
                        p = sLine.IndexOf(";")
                        sTab = sLine.Substring(0, p)
                        If sTab <> PrevTab Then
                            AntalSynk = AntalSynk + 1
                        End If
                        PrevTab = sTab
                    End If
                Loop

                objReader1.Close()
            End Using
            Return AntalSynk
        Catch ex As Exception
            Logg.LogERR("Error=" & ex.HResult, ex.Message, "AntalSynkade")
        End Try
        ' Reached only after an exception; success returns inside the Try.
        Return 0
    End Function


    ''' <summary>
    ''' Reads the whole file and returns True if any line equals COMPLETED, ignoring case.
    ''' LastUserSync ends as the last non-COMPLETED line, or stays unchanged if there is none. If
    ''' the file can't be opened, the error is logged and the result is False.
    ''' </summary>
    Public Function KörningKlar(ByVal Filnamn As String, ByRef LastUserSync As String) As Boolean
        Dim sLine As String

        KörningKlar = False
        Try
            Using objReader1 As New IO.StreamReader(Filnamn, System.Text.Encoding.Default)
                Do While Not objReader1.EndOfStream
                    sLine = objReader1.ReadLine()
                    If sLine.ToUpper = "COMPLETED" Then
                        KörningKlar = True
                    Else
                        LastUserSync = sLine
                    End If
                Loop
                objReader1.Close()
            End Using
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "KörningKlar")
        End Try
    End Function


End Module
