' Stand-in for the Microsoft Graph calendar endpoints that ProgramGraph.vb calls, served over
' HttpListener on a loopback port: GET users/{id}/calendar/calendarView, GET and POST
' users/{id}/events, and GET, PATCH and DELETE users/{id}/events/{eventId}. It holds the events of
' the mailboxes named at its start while it runs; an unknown mailbox or event gives 404 with a
' Graph error body. Usage: GraphServer.exe <port> <mailbox> [<mailbox> ...]
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json
Imports System.Threading

Public Module GraphServer

    Private Class CalendarEvent
        Public Id As String
        Public StartUtc As Date
        Public EndUtc As Date
        Public LastModified As Date
        Public Created As Date
        Public ReadOnly Props As New Dictionary(Of String, Object)
    End Class

    Private ReadOnly Mailboxes As New Dictionary(Of String, List(Of CalendarEvent))(StringComparer.OrdinalIgnoreCase)
    Private listener As HttpListener
    Private nextId As Integer

    Sub Main(args As String())
        Start(CInt(args(0)), args.Skip(1))
        Console.WriteLine($"Graph stand-in on http://127.0.0.1:{args(0)}/v1.0 for {String.Join(", ", args.Skip(1))}")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Start(port As Integer, mailboxNames As IEnumerable(Of String))
        For Each name As String In mailboxNames
            Mailboxes(name) = New List(Of CalendarEvent)
        Next
        listener = New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Dim worker As New Thread(Sub()
                                     While listener.IsListening
                                         Dim context As HttpListenerContext = listener.GetContext()
                                         Try
                                             Handle(context)
                                         Catch ex As Exception
                                             Reply(context, 500, ErrorBody("InternalServerError", ex.Message))
                                         End Try
                                     End While
                                 End Sub) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        ' Path: /v1.0/users/{id}/calendar/calendarView or /v1.0/users/{id}/events[/{eventId}]
        Dim parts As String() = request.Url.AbsolutePath.Trim("/"c).Split("/"c).Select(Function(p) Uri.UnescapeDataString(p)).ToArray()
        Dim u As Integer = Array.IndexOf(parts, "users")
        If u < 0 OrElse parts.Length < u + 3 Then
            Reply(context, 400, ErrorBody("BadRequest", "Unsupported request."))
            Return
        End If
        Dim events As List(Of CalendarEvent) = Nothing
        If Not Mailboxes.TryGetValue(parts(u + 1), events) Then
            Reply(context, 404, ErrorBody("ErrorInvalidUser", $"The requested user '{parts(u + 1)}' is invalid."))
            Return
        End If
        Dim query As Specialized.NameValueCollection = request.QueryString
        Dim zone As String = PreferredZone(request)
        Dim rest As String = String.Join("/", parts.Skip(u + 2))

        If rest = "calendar/calendarView" AndAlso request.HttpMethod = "GET" Then
            ' A missing startDateTime or endDateTime makes the parse throw, so the worker answers
            ' 500, where Graph answers 400.
            Dim fromUtc As Date = Date.Parse(query("startDateTime"), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal)
            Dim toUtc As Date = Date.Parse(query("endDateTime"), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal)
            Dim found = events.Where(Function(e) e.StartUtc < toUtc AndAlso e.EndUtc > fromUtc)
            ' The calendar view ignores $top and always pages by 10, while Graph honors $top
            ' there.
            ReplyPage(context, found, zone, 10)
        ElseIf rest = "events" AndAlso request.HttpMethod = "GET" Then
            ReplyPage(context, events, zone, If(query("$top") Is Nothing, 10, CInt(query("$top"))))
        ElseIf rest = "events" AndAlso request.HttpMethod = "POST" Then
            nextId += 1
            ' Ids are short sequential strings, not the long opaque ids that Graph issues.
            Dim e As New CalendarEvent With {.Id = "AAMkAD" & nextId.ToString("D8"), .Created = Date.UtcNow}
            e.Props("subject") = ""
            e.Props("body") = New Dictionary(Of String, Object) From {{"contentType", "text"}, {"content", ""}}
            e.Props("location") = New Dictionary(Of String, Object) From {{"displayName", ""}}
            e.Props("categories") = New String() {}
            e.Props("isAllDay") = False
            e.Props("showAs") = "busy"
            e.Props("sensitivity") = "normal"
            e.Props("isOnlineMeeting") = False
            Apply(e, ReadBody(request))
            events.Add(e)
            Reply(context, 201, Render(e, zone, Nothing))
        ElseIf parts.Length = u + 4 AndAlso parts(u + 2) = "events" Then
            Dim e As CalendarEvent = events.FirstOrDefault(Function(x) x.Id = parts(u + 3))
            If e Is Nothing Then
                Reply(context, 404, ErrorBody("ErrorItemNotFound", "The specified object was not found in the store."))
            ElseIf request.HttpMethod = "GET" Then
                Reply(context, 200, Render(e, zone, query("$select")))
            ElseIf request.HttpMethod = "PATCH" Then
                Apply(e, ReadBody(request))
                Reply(context, 200, Render(e, zone, Nothing))
            ElseIf request.HttpMethod = "DELETE" Then
                events.Remove(e)
                Reply(context, 204, Nothing)
            End If
        Else
            Reply(context, 400, ErrorBody("BadRequest", "Unsupported request."))
        End If
    End Sub

    ' Merges the posted properties into the event; start and end are kept in UTC.
    Private Sub Apply(e As CalendarEvent, body As JsonElement)
        For Each p As JsonProperty In body.EnumerateObject()
            Select Case p.Name
                Case "start" : e.StartUtc = ToUtc(p.Value)
                Case "end" : e.EndUtc = ToUtc(p.Value)
                Case "id", "lastModifiedDateTime", "createdDateTime", "@odata.type"
                ' Any other property is stored as sent, without the checks on names and types that
                ' Graph makes.
                Case Else : e.Props(p.Name) = p.Value
            End Select
        Next
        e.LastModified = Date.UtcNow
    End Sub

    Private Function ToUtc(value As JsonElement) As Date
        Dim clock As Date = Date.Parse(value.GetProperty("dateTime").GetString(), CultureInfo.InvariantCulture, DateTimeStyles.None)
        Return TimeZoneInfo.ConvertTimeToUtc(Date.SpecifyKind(clock, DateTimeKind.Unspecified), FindZone(value.GetProperty("timeZone").GetString()))
    End Function

    Private Function FindZone(name As String) As TimeZoneInfo
        If String.Equals(name, "UTC", StringComparison.OrdinalIgnoreCase) Then Return TimeZoneInfo.Utc
        Return TimeZoneInfo.FindSystemTimeZoneById(name)
    End Function

    ' The zone named by Prefer: outlook.timezone="...", or UTC as Graph answers without it.
    Private Function PreferredZone(request As HttpListenerRequest) As String
        Dim prefer As String = String.Join(",", If(request.Headers.GetValues("Prefer"), New String() {}))
        Dim m = RegularExpressions.Regex.Match(prefer, "outlook\.timezone\s*=\s*""([^""]+)""")
        Return If(m.Success, m.Groups(1).Value, "UTC")
    End Function

    Private Function Render(e As CalendarEvent, zone As String, selectList As String) As Dictionary(Of String, Object)
        Dim all As New Dictionary(Of String, Object)(e.Props)
        all("id") = e.Id
        all("createdDateTime") = e.Created.ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ")
        all("lastModifiedDateTime") = e.LastModified.ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ")
        Dim tz As TimeZoneInfo = FindZone(zone)
        all("start") = New Dictionary(Of String, Object) From {{"dateTime", TimeZoneInfo.ConvertTimeFromUtc(e.StartUtc, tz).ToString("yyyy-MM-ddTHH:mm:ss.fffffff")}, {"timeZone", zone}}
        all("end") = New Dictionary(Of String, Object) From {{"dateTime", TimeZoneInfo.ConvertTimeFromUtc(e.EndUtc, tz).ToString("yyyy-MM-ddTHH:mm:ss.fffffff")}, {"timeZone", zone}}
        If String.IsNullOrEmpty(selectList) Then Return all
        Dim wanted As String() = selectList.Split(","c)
        Return all.Where(Function(kv) kv.Key = "id" OrElse wanted.Contains(kv.Key, StringComparer.OrdinalIgnoreCase)).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value)
    End Function

    ' One page ordered by start, with @odata.nextLink to the next one through $skip.
    Private Sub ReplyPage(context As HttpListenerContext, events As IEnumerable(Of CalendarEvent), zone As String, pageSize As Integer)
        Dim query As Specialized.NameValueCollection = context.Request.QueryString
        Dim skip As Integer = If(query("$skip") Is Nothing, 0, CInt(query("$skip")))
        Dim ordered As List(Of CalendarEvent) = events.OrderBy(Function(e) e.StartUtc).ToList()
        Dim page = ordered.Skip(skip).Take(pageSize).Select(Function(e) Render(e, zone, query("$select"))).ToList()
        Dim result As New Dictionary(Of String, Object) From {{"value", page}}
        ' With $top set, no @odata.nextLink is given even if more events remain, unlike Graph.
        If query("$top") Is Nothing AndAlso skip + pageSize < ordered.Count Then
            Dim builder As New UriBuilder(context.Request.Url)
            Dim rest = context.Request.Url.Query.TrimStart("?"c).Split("&"c).Where(Function(p) p <> "" AndAlso Not p.StartsWith("$skip=") AndAlso Not p.StartsWith("%24skip="))
            builder.Query = String.Join("&", rest.Concat({"$skip=" & (skip + pageSize)}))
            result("@odata.nextLink") = builder.Uri.AbsoluteUri
        End If
        Reply(context, 200, result)
    End Sub

    Private Function ReadBody(request As HttpListenerRequest) As JsonElement
        Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
            Return JsonDocument.Parse(reader.ReadToEnd()).RootElement.Clone()
        End Using
    End Function

    Private Function ErrorBody(code As String, message As String) As Object
        Return New Dictionary(Of String, Object) From {{"error", New Dictionary(Of String, Object) From {{"code", code}, {"message", message}}}}
    End Function

    Private Sub Reply(context As HttpListenerContext, status As Integer, body As Object)
        context.Response.StatusCode = status
        If body IsNot Nothing Then
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(body))
            context.Response.ContentType = "application/json"
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        End If
        context.Response.Close()
    End Sub

End Module
