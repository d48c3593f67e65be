Imports Azure.Core
Imports System.Net
Imports Microsoft.Graph
Imports Microsoft.Graph.Me
Imports System.Text.RegularExpressions
Imports Microsoft.Graph.Models
Imports Microsoft.Graph.Users.Item.MailFolders.Item.Messages
Imports Microsoft.Graph.Users.Item.Events.Item.Instances
Imports Microsoft.Kiota.Abstractions
Imports System.Threading.Tasks

''' <summary>
''' Every routine here works against the mailbox of gsSynka.ExchangeID and builds its own Graph
''' client with the .default scope. The add and update routines take their input from the shared
''' Person and Settings values and write their results back into Person and the counters.
''' </summary>
Module ProgramGraph

    ''' <summary>
    ''' Turns an HTML body into readable text in a fixed order: drop script and style blocks with
    ''' their content, turn line breaks, paragraph ends, div ends and list items into CRLF or
    ''' bullets, strip every other tag, decode entities, then collapse blank lines. Null or
    ''' whitespace input gives an empty string. Example: "&lt;p&gt;Hej&lt;br&gt;då&lt;/p&gt;"
    ''' becomes "Hej" CRLF "då" CRLF after the tag steps, and "Hej" CRLF "då" after the trim.
    ''' </summary>
    Public Function HtmlToText(input As String) As String
        If String.IsNullOrWhiteSpace(input) Then Return ""

        ' 1. Ta bort script och style helt
        Dim result As String = Regex.Replace(input, "<(script|style)[^>]*>.*?</\1>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        ' 2. Ersätt block/styckeelement med radbrytningar
        result = Regex.Replace(result, "<br\s*/?>", vbCrLf, RegexOptions.IgnoreCase)
        ' Block ends must be replaced before the generic tag strip below, or that step would
        ' delete them without leaving a line break.
        result = Regex.Replace(result, "</p\s*>", vbCrLf, RegexOptions.IgnoreCase)
        result = Regex.Replace(result, "</div\s*>", vbCrLf, RegexOptions.IgnoreCase)
        ' The opening li tag becomes a bullet and the closing one a line break, so each list item
        ' lands on its own line.
        result = Regex.Replace(result, "<li[^>]*>", "• ", RegexOptions.IgnoreCase)
        result = Regex.Replace(result, "</li>", vbCrLf, RegexOptions.IgnoreCase)

        ' 3. Ta bort övriga HTML-taggar
        result = Regex.Replace(result, "<.*?>", "")

        ' 4. Decoda specialtecken
        result = System.Net.WebUtility.HtmlDecode(result)

        ' 5. Ta bort överflödiga radbrytningar
        result = Regex.Replace(result, "\r\n\s*\r\n", vbCrLf)         ' ta bort radbrytningar med bara blanksteg
        ' The line above merges a CRLF, any whitespace and another CRLF into one CRLF, so blank
        ' lines between paragraphs disappear. This pass only matches LF characters that directly
        ' follow each other, and it caps such runs at a double CRLF.
        result = Regex.Replace(result, "\n{3,}", vbCrLf & vbCrLf)     ' förhindra mer än 2 radbrytningar i rad

        ' 6. Trimma början och slut
        Return result.Trim()
    End Function

    ''' <summary>
    ''' Reads the calendar view synchronously and follows every page. It then filters each event and
    ''' maps it to an AppointmentType with start and end in local time. Any exception is logged and
    ''' the list built so far is returned, so a failure part-way through gives a partial list
    ''' instead of an error.
    ''' </summary>
    Public Function ReadAppointmentAsync() As List(Of AppointmentType)
        Dim graphClient = GetGraphServiceClient(New String() {"https://graph.microsoft.com/.default"})
        Dim appointments As New List(Of AppointmentType)
        Try

            ' The window runs from one month before now to SyncDuration plus one months after now.
            ' With SyncDuration 3 it covers one month back and four ahead.
            Dim rstart As DateTime = DateTime.UtcNow.AddMonths(-1)
            Dim rend As DateTime = DateTime.UtcNow.AddMonths(Settings.SyncDuration + 1)
            Dim allAppointments As New List(Of [Event])

            Dim response = graphClient.Users(gsSynka.ExchangeID).Calendar.CalendarView.GetAsync(
                Sub(config)
                    ' Start and end are sent as round-trip ISO 8601 strings, and the calendar view
                    ' returns recurring series as individual occurrences inside the window.
                    config.QueryParameters.StartDateTime = rstart.ToUniversalTime().ToString("o")
                    config.QueryParameters.EndDateTime = rend.ToUniversalTime().ToString("o")
                    config.QueryParameters.Orderby = New String() {"start/dateTime"}
                    config.QueryParameters.Select = New String() {"id", "subject", "body", "start", "end", "isAllDay", "location", "categories", "showAs", "lastModifiedDateTime", "sensitivity", "isOnlineMeeting", "iCalUId", "seriesMasterId"}
                    ' Asks Graph for times in W. Europe Standard Time and for bodies as text. The
                    ' HTML branch below still handles a body that arrives as HTML.
                    config.Headers.Add("Prefer", {"outlook.timezone=""W. Europe Standard Time""", "outlook.body-content-type=""text"""})
                End Sub).GetAwaiter().GetResult()
            ' The first response holds only the first page; the loop below collects the rest.
            If response.Value IsNot Nothing Then allAppointments.AddRange(response.Value)

            ' Hantera paginering
            While response.OdataNextLink IsNot Nothing
                ' Each next link already carries the query and the paging position, so it is
                ' requested as it stands until no next link comes back.
                response = graphClient.Users(gsSynka.ExchangeID).Calendar.CalendarView.WithUrl(response.OdataNextLink).GetAsync().GetAwaiter().GetResult()
                If response.Value IsNot Nothing Then
                    allAppointments.AddRange(response.Value)
                End If
            End While

            ' Filtrera och konvertera till AppointmentType
            For Each appointment In allAppointments
                ' Hoppa över privata möten
                If appointment.Sensitivity = Sensitivity.Private Then Continue For
                ' Events whose location contains sverige or sweden, in any letter case, are
                ' skipped. A missing location counts as empty and passes.
                Dim location As String = If(appointment.Location?.DisplayName, "")
                If location.ToLower.Contains("sverige") OrElse location.ToLower.Contains("sweden") Then Continue For
                Dim categories As New List(Of String)()
                If appointment.Categories IsNot Nothing Then
                    ' Categories are lowercased once here so the checks below ignore case. This
                    ' lowercased list is also what the AppointmentType carries.
                    categories = appointment.Categories.Select(Function(c) c.ToLower).ToList()
                End If
                ' When KatSynka is set, only events with that category pass and the holiday check
                ' is not used. When it is empty, events tagged helgdagar or holiday are dropped
                ' and all others pass, uncategorised ones included.
                If Not String.IsNullOrEmpty(Settings.KatSynka) Then
                    ' Filtrera kategorier om det finns någon i inställningen
                    If Not categories.Contains(Settings.KatSynka.ToLower) Then
                        Continue For
                    End If
                Else
                    ' Om det inte finns någon kategori i inställningen då skippas aptn med kategori helgdagar
                    If categories.Contains("helgdagar") OrElse categories.Contains("holiday") Then Continue For
                End If


                ' Each time is converted from the zone the event reports, looked up by its Windows
                ' id, into the machine's local zone. An unknown id throws, which ends the whole
                ' read through the catch below.
                Dim startZon As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(appointment.Start.TimeZone)
                Dim slutZon As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(appointment.End.TimeZone)

                Dim body As String = appointment.Body?.Content

                ' HTML bodies are reduced with HtmlToText; a text body is kept as it is.
                If appointment.Body?.ContentType = BodyType.Html Then
                    body = HtmlToText(body)
                End If

                ' Online meetings always get an empty body, whatever their content was.
                If appointment.IsOnlineMeeting = True Then
                    body = ""
                End If

                ' Id and ConvertedId both get the Graph id, and an empty subject becomes (no
                ' subject). ShowAs is stored as the enum name, or as an empty string when the
                ' value is unset. An occurrence of a series carries seriesMasterId and is marked
                ' IsRecurring.
                Dim appt = New AppointmentType With {
                    .Id = appointment.Id,
                    .ConvertedId = appointment.Id,
                    .Subject = If(String.IsNullOrEmpty(appointment.Subject), "(no subject)", appointment.Subject),
                    .Body = body,
                    .Start = TimeZoneInfo.ConvertTime(DateTime.Parse(appointment.Start.DateTime), startZon, TimeZoneInfo.Local),
                    .Slut = TimeZoneInfo.ConvertTime(DateTime.Parse(appointment.End.DateTime), slutZon, TimeZoneInfo.Local),
                    .IsAllDay = appointment.IsAllDay.GetValueOrDefault(False),
                    .Location = appointment.Location?.DisplayName,
                    .Categories = categories,
                    .ShowAs = appointment.ShowAs.ToString(),
                    .LastModifiedDateTime = appointment.LastModifiedDateTime?.ToLocalTime().DateTime,
                    .Sensitivity = appointment.Sensitivity.GetValueOrDefault(),
                    .IsOnlineMeeting = appointment.IsOnlineMeeting,
                    .IsRecurring = appointment.SeriesMasterId IsNot Nothing
                }
                appointments.Add(appt)
            Next
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, "Error reading appointment: " & ex.Message, "ReadAppointmentAsync")
        End Try
        Return appointments
    End Function

    ''' <summary>
    ''' Fetches a single event, Top 1 ordered by start, so the earliest-starting one. Categories is
    ''' left as Nothing. Unlike the other routines, an error is logged and then rethrown. An empty
    ''' calendar gives an empty list.
    ''' </summary>
    Public Function ReadOneAppointmentAsync() As List(Of AppointmentType)
        Dim graphClient = GetGraphServiceClient(New String() {"https://graph.microsoft.com/.default"})
        Dim appointments As New List(Of AppointmentType)
        Try

            Dim response = graphClient.Users(gsSynka.ExchangeID).Events.GetAsync(Sub(config)
                                                                                     config.QueryParameters.Top = 1
                                                                                     config.QueryParameters.Orderby = New String() {"start/dateTime"}
                                                                                     config.QueryParameters.Select = New String() {"id", "subject", "body", "start", "end", "isAllDay", "location", "categories", "showAs", "lastModifiedDateTime", "sensitivity", "IsOnlineMeeting", "recurrence"}
                                                                                 End Sub).GetAwaiter().GetResult().Value

            If response IsNot Nothing AndAlso response.Count > 0 Then
                Dim appointment = response(0)
                ' No time zone header is sent here. The start and end strings are converted to
                ' DateTime and treated as UTC when they are moved to local time.
                Dim appt = New AppointmentType With {
                    .Id = appointment.Id,
                    .ConvertedId = appointment.Id,
                    .Subject = If(String.IsNullOrEmpty(appointment.Subject), "(no subject)", appointment.Subject),
                    .Body = appointment.Body.Content?.Trim(),
                    .Start = TimeZoneInfo.ConvertTimeFromUtc(appointment.Start.DateTime, TimeZoneInfo.Local),
                    .Slut = TimeZoneInfo.ConvertTimeFromUtc(appointment.End.DateTime, TimeZoneInfo.Local),
                    .IsAllDay = appointment.IsAllDay.GetValueOrDefault(False),
                    .Location = appointment.Location?.DisplayName,
                    .Categories = Nothing,
                    .ShowAs = appointment.ShowAs.ToString(),
                    .LastModifiedDateTime = appointment.LastModifiedDateTime?.ToLocalTime().DateTime,
                    .Sensitivity = appointment.Sensitivity.GetValueOrDefault(),
                    .IsOnlineMeeting = appointment.IsOnlineMeeting
                }
                appointments.Add(appt)
            End If
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, "Error reading appointment: " & ex.Message, "ReadOneAppointmentAsync")
            Throw
        End Try
        Return appointments
    End Function

    ''' <summary>
    ''' Deletes the event with the given Graph id. Any failure, including an id that no longer
    ''' exists, is logged and swallowed, so the caller gets no signal.
    ''' </summary>
    Public Sub DelAppointmentAsync(EventID As String)
        Dim graphClient = GetGraphServiceClient(New String() {"https://graph.microsoft.com/.default"})
        Try
            graphClient.Users(gsSynka.ExchangeID).Events(EventID).DeleteAsync().GetAwaiter().GetResult()
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, "Error deleting appointment: " & ex.Message, "DelAppointmentAsync")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new event from the current Person record and posts it. There is no Await, so all
    ''' the work finishes before the task is returned. On success it increments cntADD, stores the
    ''' new Graph id in gKeyID and marks Person as synced. On failure it only logs and leaves those
    ''' values unchanged.
    ''' </summary>
    Public Async Function AddAppointmentAsync() As Task
        Dim graphClient = GetGraphServiceClient(New String() {"https://graph.microsoft.com/.default"})
        Dim Anteckning As String = ""
        Dim Projektnamn As String = ""
        Dim HelaDagen As Boolean
        Dim ReminderOnOff As Boolean
        Dim start As DateTime
        Dim slut As DateTime
        Dim categorien As New List(Of String)()
        Dim busystatus As Integer
        Try
            ' When DataToNote is set, the note text is regenerated and written back into Person
            ' before it is used.
            If Settings.DataToNote <> 0 Then Person.Anteckning = SkrivDataToNote()
            If Person.Anteckning.Length > 0 Then
                Anteckning = Person.Anteckning.Trim
            Else
                Anteckning = ""
            End If
            If Person.Uppref > 0 Then Projektnamn = HämtaProjektnamn(Person.Uppref)

            ' A start or end clock value above zero makes a timed event; both at zero make an
            ' all-day event. The all-day end is the day after SlutDatum because that end is
            ' exclusive, so a one-day entry runs from midnight to the next midnight.
            If Person.Startkl > 0 Or Person.Slutkl > 0 Then
                HelaDagen = False
                ' The date and the CnvTimMin text are joined and then converted to DateTime by
                ' VB's implicit string conversion.
                start = Format(Person.StartDatum, "yyyy-MM-dd") & " " & CnvTimMin(Person.Startkl)
                slut = Format(Person.SlutDatum, "yyyy-MM-dd") & " " & CnvTimMin(Person.Slutkl)
            Else
                HelaDagen = True
                start = Format(Person.StartDatum, "yyyy-MM-dd")
                slut = DateAdd("d", 1, Person.SlutDatum)
                slut = Format(slut, "yyyy-MM-dd")
            End If

            ' LarmKl doubles as the reminder lead time in minutes. When it is zero, 0 minutes is
            ' still sent but the reminder is off.
            If Person.LarmKl > 0 Then
                ReminderOnOff = True
            Else
                ReminderOnOff = False
            End If

            ' eq kategorien    NamnKategori(Person.Filter)
            If Person.Filter > 0 Then
                categorien.Add(NamnKategori(Person.Filter))
            End If
            ' KatSynka is added in its stored case. ReadAppointmentAsync compares in lowercase, so
            ' it finds the event again when that setting is in use.
            If Settings.KatSynka.Length > 0 Then categorien.Add(Settings.KatSynka)

            ' The absence lookup is written back into Person.Ledig, so the caller sees the result
            ' after this call.
            If HämtaFrånvaroKat(Person.Filter) = 1 Then
                Person.Ledig = 1
            Else
                Person.Ledig = 0
            End If

            ' These codes go to BusyStatusToShowAs. Ledig gives 3. A timed event uses BusyStatus2;
            ' an all-day event uses BusyStatus1 only when Planned is nonzero. In both settings 0
            ' maps to 0 and 1 maps to 2. An unplanned all-day event gets 0, and a setting other
            ' than 0 or 1 leaves the Integer default of 0. Example: timed, not Ledig, BusyStatus2
            ' = 1 gives 2.
            If Person.Ledig = 1 Then
                busystatus = 3
            Else
                If Person.Startkl > 0 Or Person.Slutkl > 0 Then
                    Select Case Settings.BusyStatus2
                        Case 0
                            busystatus = 0
                        Case 1
                            busystatus = 2
                    End Select
                Else
                    If Person.Planned = 0 Then
                        busystatus = 0
                    Else
                        Select Case Settings.BusyStatus1
                            Case 0
                                busystatus = 0
                            Case 1
                                busystatus = 2
                        End Select
                    End If
                End If
            End If

            ' Start and end are sent as plain clock text with the zone named separately. Exchange
            ' therefore reads 08:00 as 08:00 W. Europe Standard Time, whatever zone the machine
            ' uses.
            Dim Appointment As New [Event]() With {
                .Subject = Trim(Person.Text),
                .Body = New ItemBody() With {
                    .ContentType = BodyType.Text,
                    .Content = Anteckning
                },
                .IsAllDay = HelaDagen,
                .Start = New DateTimeTimeZone With {
                    .DateTime = start.ToString("yyyy-MM-ddTHH:mm:ss"),
                    .TimeZone = "W. Europe Standard Time"
                },
                .End = New DateTimeTimeZone With {
                    .DateTime = slut.ToString("yyyy-MM-ddTHH:mm:ss"),
                    .TimeZone = "W. Europe Standard Time"
                },
                .Location = New Location With {
                    .DisplayName = Projektnamn
                },
                .ReminderMinutesBeforeStart = Person.LarmKl,
                .IsReminderOn = ReminderOnOff,
                .Categories = categorien,
                .ShowAs = BusyStatusToShowAs(busystatus)
            }
            ' Posts the event synchronously; the returned event supplies the new id and the
            ' modification stamp.
            Dim nyApp = graphClient.Users(gsSynka.ExchangeID).Events.PostAsync(Appointment).GetAwaiter().GetResult()
            cntADD += 1
            gKeyID = nyApp.Id
            Person.LastModified = "Sync"
            ' The stamp is converted to local time, as ReadAppointmentAsync reads it. The local
            ' clock is used when no stamp comes back.
            If nyApp.LastModifiedDateTime.HasValue Then
                Person.LastModTime = nyApp.LastModifiedDateTime.Value.ToLocalTime().DateTime
            Else
                Person.LastModTime = DateTime.Now
            End If
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, "Error adding appointment: " & ex.Message, "AddAppointmentAsync")
        End Try
    End Function

    ''' <summary>
    ''' Sends the current Person record as a patch to an existing event, then reads back the event's
    ''' lastModifiedDateTime and returns it as Person.LastModTime. If the patch or the read fails,
    ''' the returned value is whatever LastModTime held before the call.
    ''' </summary>
    Public Async Function UpdateAppointmentAsync(EventID As String) As Task(Of DateTime)

        Dim graphClient = GetGraphServiceClient(New String() {"https://graph.microsoft.com/.default"})
        Dim Projektnamn As String = ""
        Dim Anteckning As String = ""
        Dim categorien As New List(Of String)()
        Dim busystatus As Integer
        Dim HelaDagen As Boolean
        Dim ReminderOnOff As Boolean
        Dim start As DateTime
        Dim slut As DateTime

        Try

            ' The note, location, time, reminder, category and busy rules repeat those in
            ' AddAppointmentAsync, so a change to one must also be made in the other.
            If Settings.DataToNote <> 0 Then Person.Anteckning = SkrivDataToNote()
            If Person.Anteckning.Length > 0 Then
                Anteckning = Person.Anteckning.Trim
            Else
                Anteckning = ""
            End If
            If Person.Uppref > 0 Then Projektnamn = HämtaProjektnamn(Person.Uppref)

            If Person.Startkl > 0 Or Person.Slutkl > 0 Then
                HelaDagen = False
                ' Here the date and time text is parsed explicitly with DateTime.Parse, which uses
                ' the current culture.
                start = DateTime.Parse($"{Person.StartDatum:yyyy-MM-dd} {CnvTimMin(Person.Startkl)}")
                slut = DateTime.Parse($"{Person.SlutDatum:yyyy-MM-dd} {CnvTimMin(Person.Slutkl)}")
            Else
                HelaDagen = True
                ' .Date drops any time part, so the all-day event starts and ends at midnight.
                start = Person.StartDatum.Date
                slut = Person.SlutDatum.AddDays(1).Date
            End If

            If Person.LarmKl > 0 Then
                ReminderOnOff = True
            Else
                ReminderOnOff = False
            End If

            ' eq kategorien    NamnKategori(Person.Filter)
            If Person.Filter > 0 Then
                categorien.Add(NamnKategori(Person.Filter))
            End If
            If Settings.KatSynka.Length > 0 Then categorien.Add(Settings.KatSynka)

            If HämtaFrånvaroKat(Person.Filter) = 1 Then
                Person.Ledig = 1
            Else
                Person.Ledig = 0
            End If

            If Person.Ledig = 1 Then
                busystatus = 3
            Else
                If Person.Startkl > 0 Or Person.Slutkl > 0 Then
                    Select Case Settings.BusyStatus2
                        Case 0
                            busystatus = 0
                        Case 1
                            busystatus = 2
                    End Select
                Else
                    If Person.Planned = 0 Then
                        busystatus = 0
                    Else
                        Select Case Settings.BusyStatus1
                            Case 0
                                busystatus = 0
                            Case 1
                                busystatus = 2
                        End Select
                    End If
                End If
            End If

            ' The DateTimeOffset with zero offset is formatted without an offset specifier, so
            ' only the clock digits are sent. 08:00 stays 08:00, and the zone comes from the
            ' TimeZone field.
            Dim appt As New [Event]() With {
                .Subject = Trim(Person.Text),
                .IsAllDay = HelaDagen,
                .Start = New DateTimeTimeZone With {
                    .DateTime = New DateTimeOffset(start, TimeSpan.Zero).ToString("yyyy-MM-ddTHH:mm:ss"),
                    .TimeZone = "W. Europe Standard Time"
                },
                .End = New DateTimeTimeZone With {
                    .DateTime = New DateTimeOffset(slut, TimeSpan.Zero).ToString("yyyy-MM-ddTHH:mm:ss"),
                    .TimeZone = "W. Europe Standard Time"
                },
                .Location = New Location With {
                    .DisplayName = Projektnamn
                },
                .ReminderMinutesBeforeStart = Person.LarmKl,
                .IsReminderOn = ReminderOnOff,
                .Categories = categorien,
                .ShowAs = BusyStatusToShowAs(busystatus)
            }

            ' The body is always part of the patch, so it replaces the event's notes, even when
            ' the note is empty.
            appt.Body = New ItemBody With {
                    .ContentType = BodyType.Text,
                    .Content = Anteckning
            }


            ' This is the only awaited call, and its result is not used for the modification
            ' stamp.
            Dim updatedEvent = Await graphClient.Users(gsSynka.ExchangeID).Events(EventID).PatchAsync(appt)
            ' cntMOD is counted as soon as the patch succeeds, even if the follow-up read then
            ' fails.
            cntMOD += 1


            ' Hämta eventets senaste ändringstid från Exchange
            Dim updatedEventDetails = graphClient.Users(gsSynka.ExchangeID).Events(EventID).GetAsync(Sub(requestConfiguration)
                                                                                        ' Only lastModifiedDateTime is selected, which keeps
                                                                                        ' the follow-up read small.
                                                                                        requestConfiguration.QueryParameters.Select = New String() {"lastModifiedDateTime"}
                                                                                    End Sub).GetAwaiter().GetResult()
            If updatedEventDetails.LastModifiedDateTime.HasValue Then
                Person.LastModTime = updatedEventDetails.LastModifiedDateTime.Value.ToLocalTime().DateTime
            Else
                Person.LastModTime = DateTime.Now   ' Om ingen modifieringstid hittades, sätt till nuvarande tid
            End If
            Person.LastModified = "Sync"

        Catch ex As Exception
            ' Exceptions with this HResult are not logged unless the service returned them; all
            ' others are. In both cases the error is swallowed and the function still returns.
            If (ex.HResult <> -2146233088) OrElse TypeOf ex Is Microsoft.Kiota.Abstractions.ApiException Then 'Shadow copy löses inte
                LogERR("Error=" & ex.HResult, "Error update appointment: " & ex.Message, "UpdateAppointmentAsync")
            End If
        End Try

        Return Person.LastModTime
    End Function

End Module
