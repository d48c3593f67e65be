Module Rutiner
    ''' <summary>
    ''' XORs each character of Indata with the next character of the repeating key sNyckel, so
    ''' running the result through again restores the input. The For bound is read once when the
    ''' loop starts, so reusing Nyckel as the current key code inside the loop does not change how
    ''' many characters are processed. Indata is ByVal, so only the local copy is rewritten.
    ''' </summary>
    Public Function HexToCha(Indata As String) As String
        Dim i, Nyckel, n As Integer
        Dim sNyckel As String

        sNyckel = "TxRxGnD"
        Nyckel = Indata.Length
        i = 1 'Teckna nyckel
        For n = 1 To Nyckel
            Nyckel = Asc(Mid$(sNyckel, i, 1))
            i += 1
            If i > sNyckel.Length Then i = 1
            Mid(Indata, n, 1) = Chr(Asc(Mid$(Indata, n, 1)) Xor Nyckel)
        Next
        Return Indata
    End Function

    ''' <summary>
    ''' Walks the digits from the right, weighting each by the next power of 16. Letters map by
    ''' subtracting 55 from the character code, so "A" gives 10 and "F" gives 15. For "1F" the
    ''' result is 15*1 + 1*16 = 31. Any conversion or overflow error is logged and 0 is returned.
    ''' </summary>
    Public Function HexToDec(pValue As String) As Integer
        Dim lTalutv As Integer
        Dim i, lTalinl As Integer
        Dim byDecVal As Byte
        Dim strVal As String

        Try
            For i = pValue.Length() To 1 Step -1
                strVal = Mid(pValue, i, 1)
                If strVal >= "0" AndAlso strVal <= "9" Then
                    byDecVal = CInt(Mid(pValue, i, 1))
                Else
                    byDecVal = Asc(Mid(pValue, i, 1)) - 55
                End If
                lTalutv = CInt(lTalutv + ((16 ^ lTalinl) * byDecVal))
                lTalinl += 1
            Next
            HexToDec = lTalutv
        Catch ex As Exception
            Logg.LogERR($"Error={ex.HResult}", ex.Message, "HexToDec")
            Return 0
        End Try
    End Function

    Public Function HexToString(INData As String) As String
        Dim HX, OutData As String
        Dim Tal, i As Integer

        HexToString = ""
        OutData = ""

        ' The first two characters give the length of the hex payload that follows, the layout
        ' StringToHex writes. Each pair is then turned into one character. For "044142", Val("04")
        ' is 4, the payload is "4142", and the result is "AB".
        INData = Mid$(INData, 3, Val(Microsoft.VisualBasic.Left(INData, 2)))
        Tal = INData.Length

        For i = 1 To Tal Step 2
            HX = Mid$(INData, i, 2)
            OutData = OutData & Chr(Val("&H" & HX))
        Next
        HexToString = OutData
    End Function

    Public Function StringToHex(INData As String) As String
        Dim sHex As String
        Dim i, Tal As Integer

        StringToHex = ""
        sHex = ""
        Tal = INData.Length
        ' Each character code becomes two uppercase hex digits, with a single digit padded by "0",
        ' so "AB" gives "4142".
        For i = 1 To Tal
            sHex = Hex(Asc(Mid$(INData, i, 1)))
            If sHex.Length = 1 Then sHex = "0" & sHex
            StringToHex = StringToHex & sHex
        Next
        ' The digit count is put in front as two digits, so "4142" becomes "044142", which
        ' HexToString reads back.
        StringToHex = Format(StringToHex.Length, "00") & StringToHex
    End Function

    ''' <summary>
    ''' Turns an HHMM integer into "HH:mm": 930 is padded to "0930" and becomes "09:30", and 2400 is
    ''' folded to 0 so it gives "00:00". If formatting throws, the error is logged and the initial
    ''' "00:00:00", which still carries seconds, is returned.
    ''' </summary>
    Public Function CnvTimMin(Tid As Integer) As String
        Dim Text As String = "00:00:00"

        Try
            If Tid = 2400 Then Tid = 0
            Dim Tim As String = Format(Tid, "0000")
            Text = String.Concat(Tim.Substring(0, 2), ":", Tim.Substring(2, 2))
        Catch ex As Exception
            Logg.LogERR($"Error={ex.HResult}", ex.Message, "CnvTimMin")
        End Try
        Return Text
    End Function

    ''' <summary>
    ''' Counts Monday to Friday dates from Date1 to Date2 inclusive. Weekday with vbMonday numbers
    ''' Monday 1 through Sunday 7. When Date1 is later, the walk runs backwards and the count is
    ''' negative. Because D keeps Date1's time of day, the last date counts only if Date2's time is
    ''' not earlier: Mon 10:00 to Tue 09:00 gives 1, not 2.
    ''' </summary>
    Public Function BeräknaArbdagar(Date1 As DateTime, Date2 As DateTime) As Integer
        Dim Dagar As Integer = 0

        Dim D As DateTime = Date1

        If D <= Date2 Then
            While D <= Date2
                If Weekday(D, vbMonday) <= 5 Then
                    Dagar += 1
                End If
                D = DateAdd("d", 1, D)
            End While
        Else
            ' Loopar baklänges för negativt antal dagar
            While D >= Date2
                ' Kolla att dagen inte är en helg och vi räknar helger eller inte
                If Weekday(D, vbMonday) <= 5 Then
                    Dagar -= 1
                End If
                D = DateAdd("d", -1, D)
            End While
        End If

        Return Dagar
    End Function

    ''' <summary>
    ''' Unlike BeräknaArbdagar, the start date itself is skipped, and weekend dates count when
    ''' Person.Helg is 1. Friday to Monday gives 1 with Helg 0 and 3 with Helg 1. Equal dates give
    ''' 0.
    ''' </summary>
    Public Function BeräknaArbdagarHelg(Date1 As DateTime, Date2 As DateTime) As Integer
        Dim Dagar As Integer = 0

        Dim D As DateTime = Date1
        If D <= Date2 Then
            D = DateAdd("d", 1, D)
            While D <= Date2
                ' Kolla att dagen inte är en helg och vi räknar helger eller inte
                If Weekday(D, vbMonday) <= 5 Or (Weekday(D, vbMonday) > 5 And Person.Helg = 1) Then
                    Dagar += 1
                End If
                D = DateAdd("d", 1, D)
            End While
        Else
            D = DateAdd("d", -1, D)
            ' Loopar baklänges för negativt antal dagar
            While D >= Date2
                ' Kolla att dagen inte är en helg och vi räknar helger eller inte
                If Weekday(D, vbMonday) <= 5 Or (Weekday(D, vbMonday) > 5 And Person.Helg = 1) Then
                    Dagar -= 1
                End If
                D = DateAdd("d", -1, D)
            End While
        End If

        Return Dagar
    End Function

    Public Function HeladagenKl(Start As DateTime, Slut As Date) As Integer
        Dim TStart, TSlut, tID As Integer

        Dim txtTid, txtTidSlut As String
        ' Dagar is 1 when no counted day lies after Start's date.
        Dim Dagar = BeräknaArbdagarHelg(Start, Slut) + 1

        HeladagenKl = 0
        txtTid = Format(Start, "HH:mm")

        txtTidSlut = Format(Slut, "HH:mm")
        ' Times become half-hour slot numbers, the units of Settings.ArbTidStart and ArbTidSlut.
        ' The hour is doubled and any non-zero minutes add one, so 08:00 is 16 and 08:15 is 17.
        TStart = CInt(txtTid.Substring(0, 2)) * 2
        TSlut = CInt(txtTidSlut.Substring(0, 2)) * 2
        If txtTid.Substring(txtTid.Length - 2, 2) <> "00" Then TStart += 1
        If txtTidSlut.Substring(txtTidSlut.Length - 2, 2) <> "00" Then TSlut += 1
        ' And binds tighter than Or, so this branch runs for an exact full working day or for any
        ' span reaching a further counted day.
        If TStart = Settings.ArbTidStart And TSlut = Settings.ArbTidSlut Or Dagar > 1 Then
            Dim LunchHalv As String
            Dim Lunch As DateTime
            ' The cut-off time on Start's date comes from the end slot: an even slot such as 34
            ' gives 17:00, and an odd one such as 33 gives 16:30.
            If Settings.ArbTidSlut / 2 = Settings.ArbTidSlut \ 2 Then
                LunchHalv = $"{Settings.ArbTidSlut \ 2}:00"
            Else
                LunchHalv = $"{Settings.ArbTidSlut \ 2}:30"
            End If
            Lunch = Format(Start, "yyyy-MM-dd") & " " & LunchHalv
            ' tID is how far the minutes from Start to that cut-off exceed 480, and that excess is
            ' taken off the whole span. With slots 16 and 34, and Start 08:00 and Slut 17:00 on
            ' one day, both calls give 540, tID is 60 and the result is 480.
            tID = BeräknaMinuter(Start, Lunch) - 480
            HeladagenKl = BeräknaMinuter(Start, Slut)
            HeladagenKl -= tID
        Else
            HeladagenKl = BeräknaMinuter(Start, Slut)
        End If
    End Function

    Public Function BeräknaMinuter(Start As Date, Slut As Date) As Integer
        Dim Minuter As Integer = 0

        Try
            If Settings.TimPerDag = 8 Then 'Om arbetstid=8
                ' Slots are halved to whole hours. The implicit conversion rounds halves to even,
                ' so slot 33 becomes 16 and slot 35 becomes 18.
                Dim Starttid As Integer = Settings.ArbTidStart / 2
                Dim Sluttid As Integer = Settings.ArbTidSlut / 2

                Dim Slut1, S, S1 As DateTime
                Dim Dagar As Integer

                Slut1 = Slut
                S = Format(Start, "yyyy-MM-dd")
                S1 = Format(Slut, "yyyy-MM-dd")
                ' Dagar counts the calendar dates touched, taken from the date parts only.
                Dagar = DateDiff(DateInterval.Day, S, S1) + 1

                '' Olika dagar ================================================================== 
                If Dagar = 1 And (Val(Format(Start, "HH")) <= Starttid Or Val(Format(Slut, "HH")) >= Sluttid) Then
                    Minuter = DateDiff(DateInterval.Minute, Start, Slut)
                ElseIf Dagar > 0 Or Format(Slut, "HH:mm") = "00:00" Then
                    Minuter = 0
                    Dim Dag As Date = Start
                    ' Slut1 is clipped to the end hour so the walk below stops there. Minutes past
                    ' it are added back afterwards.
                    If Val(Format(Slut1, "HH")) > Sluttid Then Slut1 = Format(Slut1, "yyyy-MM-dd " & Format(Sluttid, "00") & ":00:00")
                    ' Steps one minute at a time on the first and last dates and one hour at a
                    ' time on the dates between. Each step inside working hours adds 1 or 60, on
                    ' weekdays only, or on any day when Person.Helg is 1. On the last date the
                    ' end-hour limit is not applied, because Slut1 is already clipped. With hours
                    ' 8 to 17, Mon 15:00 to Tue 10:00 counts 120 plus 120, giving 240.
                    While Format(Dag, "yyyy-MM-dd HH:mm:ss") < Slut1
                        If Val(Format(Dag, "HH")) >= Starttid AndAlso (Val(Format(Dag, "HH")) < Sluttid Or Format(Dag, "yyyy-MM-dd") = S1) AndAlso (Weekday(Dag, vbMonday) <= 5 Or Person.Helg = 1) Then
                            If Format(Dag, "yyyy-MM-dd") = S Or Format(Dag, "yyyy-MM-dd") = S1 Then
                                Minuter += 1
                            Else
                                Minuter += 60
                            End If
                        End If

                        ''Den första eller sista dagen i intervallet? ================================================================
                        If Format(Dag, "yyyy-MM-dd") = S Or Format(Dag, "yyyy-MM-dd") = S1 Then
                            Dag = DateAdd(DateInterval.Minute, 1, Dag)
                        Else
                            Dag = DateAdd(DateInterval.Minute, 60, Dag)
                        End If
                    End While

                    ' Time before the start hour on the first day, and after the end hour on the
                    ' last day, is added in full outside the walk.
                    If Val(Format(Start, "HH")) < Starttid Then Minuter += DateDiff(DateInterval.Minute, Start, CDate(Format(Start, "yyyy-MM-dd") & " " & Format(Starttid, "00") & ":00:00"))

                    If Val(Format(Slut, "HH")) > Sluttid Then Minuter += DateDiff(DateInterval.Minute, CDate(Format(Slut, "yyyy-MM-dd") & " " & Format(Sluttid, "00") & ":00:00"), Slut)
                Else
                    ' Reached only when Slut's date is earlier than Start's and Slut is not at
                    ' midnight, so the plain minute difference is negative.
                    Minuter = DateDiff(DateInterval.Minute, Start, Slut)
                End If
            Else
                ' Without an eight-hour day setting, no working-hour rules are applied.
                Minuter = DateDiff(DateInterval.Minute, Start, Slut)
            End If
        Catch ex As Exception
            Logg.LogERR($"Error={ex.HResult}", ex.Message, "BeräknaMinuter")
        Finally
            ' If an exception is caught, whatever Minuter held by then is returned.
            BeräknaMinuter = Minuter
        End Try
        Return Minuter
    End Function

    ''' <summary>
    ''' Returns the index of the first category name equal to Katnamn, ignoring case. An empty name
    ''' or no match returns 0, the same as a match on the first entry.
    ''' </summary>
    Public Function SökFilter(Katnamn As String) As Integer
        SökFilter = 0
        If Katnamn.Length > 0 Then
            For i As Integer = 0 To NamnKategori.Count - 1
                If Katnamn.ToLower = NamnKategori(i).ToLower Then
                    SökFilter = i
                    Exit For
                End If
            Next
        End If
    End Function

End Module
