' Stand-in for the PelveBex workshop server (job cards, A/C tasks, reports), which cannot be had here.
' It serves what the app's PelveBexServer class calls, over HTTPS with JSON; every request logs in with
' HTTP basic auth against the users of the data file, and a wrong user or password gets 401.
'   GET            /api/workshop                       the workshop's data
'   GET|PUT|DELETE /api/tasktypes                      the task types this user (the unit) registered
'   GET            /api/jobcards?state=OPEN            job cards (in that state)
'   PATCH          /api/jobcards/{id}                  {"mileage": n}
'   POST           /api/jobcards/{id}/tasks            {"type": "AC"} -> the new task, state NEW
'   GET            /api/tasks/available                the NEW tasks of a type this user registered
'   POST           /api/tasks/{id}/start|finish|cancel NEW -> ACTIVE, ACTIVE -> FINISHED, NEW|ACTIVE -> CANCELLED
'   PATCH          /api/tasks/{id}                     {"user": operator} and/or {"type": task type}
'   DELETE         /api/tasks/{id}
'   POST           /api/tasks/{id}/reports/{file}      the file's bytes, kept as reports/{id}/{file} -> {"id": n}
'   PATCH          /api/vehicles/{id}                  make, model, modeltype, licensePlate, vin
' A task goes out with its job card, both with their customer and vehicle in full, and a task with the
' links to finish and cancel it, as the app's PelveBex* classes read them.
' Data: pelvebex.json in the working folder (users, workshop, customers, vehicles, jobcards, tasks, taskTypes,
' nextId), written back after every change.
' Run: mono PelveBexServer.exe <address> <port>. Mono's HttpListener takes the port's certificate from
' $XDG_CONFIG_HOME/.mono/httplistener/<port>.cer and .pvk (start.sh makes them).
Module PelveBexStandIn
    Private Const DataFile As String = "pelvebex.json"
    Private db As JObject

    Private Class Refusal
        Inherits Exception
        Public ReadOnly Status As Integer
        Public Sub New(ByVal status As Integer, ByVal message As String)
            MyBase.New(message)
            Me.Status = status
        End Sub
    End Class

    Sub Main(ByVal args() As String)
        db = JObject.Parse(File.ReadAllText(DataFile))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("https://" & args(0) & ":" & args(1) & "/")
        listener.Start()
        Console.WriteLine("PelveBex stand-in on https://{0}:{1}/", args(0), args(1))
        Do
            Dim ctx = listener.GetContext()
            Dim status As Integer = 200
            Dim answer As String
            ctx.Response.ContentType = "application/json"
            Try
                answer = Serve(ctx.Request, status).ToString()
                If ctx.Request.HttpMethod <> "GET" Then File.WriteAllText(DataFile, db.ToString())
            Catch ex As Exception
                status = If(TypeOf ex Is Refusal, DirectCast(ex, Refusal).Status, 400)
                answer = ex.Message
                ctx.Response.ContentType = "text/plain"
                If status = 401 Then ctx.Response.AddHeader("WWW-Authenticate", "Basic realm=""PelveBex""")
            End Try
            Console.WriteLine("{0} {1} -> {2}", ctx.Request.HttpMethod, ctx.Request.Url.PathAndQuery, status)
            Dim bytes = Text.Encoding.UTF8.GetBytes(answer)
            ctx.Response.StatusCode = status
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Serve(ByVal rq As HttpListenerRequest, ByRef status As Integer) As JToken
        Dim user = LogIn(rq)
        Dim seg = rq.Url.AbsolutePath.Trim("/"c).Split("/"c).Select(AddressOf Uri.UnescapeDataString).ToArray()
        Dim id = If(seg.Length > 2, seg(2), Nothing)
        Dim route = rq.HttpMethod & " /" & String.Join("/", seg.Select(Function(s, i) If(i = 2 AndAlso s <> "available", "{id}", If(i = 4, "{file}", s))))
        Dim body As JToken = Nothing
        If rq.HasEntityBody AndAlso seg.Length < 5 Then body = JToken.Parse(New StreamReader(rq.InputStream).ReadToEnd())
        Select Case route
            Case "GET /api/workshop"
                Return db("workshop")
            Case "GET /api/tasktypes"
                Return If(db("taskTypes")(user), New JArray())
            Case "PUT /api/tasktypes"
                db("taskTypes")(user) = CType(body, JArray)
                Return body
            Case "DELETE /api/tasktypes"
                CType(db("taskTypes"), JObject).Remove(user)
                Return New JArray()
            Case "GET /api/jobcards"
                Dim state = rq.QueryString("state")
                Return New JArray(Items("jobcards").Where(Function(j) state Is Nothing OrElse j.Value(Of String)("state") = state).Select(AddressOf Jobcard))
            Case "PATCH /api/jobcards/{id}"
                Return Jobcard(Patch(Find("jobcards", id), body, "mileage"))
            Case "POST /api/jobcards/{id}/tasks"
                Dim card = Find("jobcards", id)
                If card.Value(Of String)("state") <> "OPEN" Then Throw New Refusal(409, "Job card " & id & " is " & card.Value(Of String)("state"))
                Dim taskId = NextId().ToString()
                db("tasks")(taskId) = New JObject(New JProperty("id", taskId), New JProperty("state", "NEW"),
                    New JProperty("type", body("type")), New JProperty("user", ""), New JProperty("taskInfo", ""), New JProperty("jobcard", id))
                status = 201
                Return Task(db("tasks")(taskId))
            Case "GET /api/tasks/available"
                Dim types = If(db("taskTypes")(user), New JArray()).Values(Of String)().ToList()
                Return New JArray(Items("tasks").Where(Function(t) t.Value(Of String)("state") = "NEW" AndAlso types.Contains(t.Value(Of String)("type"))).Select(AddressOf Task))
            Case "POST /api/tasks/{id}/start"
                Return Move(id, "ACTIVE", "NEW")
            Case "POST /api/tasks/{id}/finish"
                Return Move(id, "FINISHED", "ACTIVE")
            Case "POST /api/tasks/{id}/cancel"
                Return Move(id, "CANCELLED", "NEW", "ACTIVE")
            Case "PATCH /api/tasks/{id}"
                Return Task(Patch(Find("tasks", id), body, "user", "type"))
            Case "DELETE /api/tasks/{id}"
                Find("tasks", id).Parent.Remove()
                Return New JObject()
            Case "POST /api/tasks/{id}/reports/{file}"
                Find("tasks", id)
                Dim folder = Path.Combine("reports", id)
                Directory.CreateDirectory(folder)
                Using f = File.Create(Path.Combine(folder, Path.GetFileName(seg(4))))
                    rq.InputStream.CopyTo(f)
                End Using
                status = 201
                Return New JObject(New JProperty("id", NextId()))
            Case "PATCH /api/vehicles/{id}"
                Return Patch(Find("vehicles", id), body, "make", "model", "modeltype", "licensePlate", "vin")
        End Select
        Throw New Refusal(404, route & ": no such service")
    End Function

    ' The user named by the request's basic auth, when its password is the one in the data file.
    Private Function LogIn(ByVal rq As HttpListenerRequest) As String
        Dim auth = If(rq.Headers("Authorization"), "")
        If auth.StartsWith("Basic ") Then
            Dim pair = Text.Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6))).Split(New Char() {":"c}, 2)
            If pair.Length = 2 AndAlso String.Equals(db("users").Value(Of String)(pair(0)), pair(1)) Then Return pair(0)
        End If
        Throw New Refusal(401, "Wrong user or password")
    End Function

    Private Function Items(ByVal table As String) As IEnumerable(Of JObject)
        Return CType(db(table), JObject).Properties().Select(Function(p) CType(p.Value, JObject))
    End Function

    Private Function Find(ByVal table As String, ByVal id As String) As JObject
        Dim item = TryCast(db(table)(id), JObject)
        If item Is Nothing Then Throw New Refusal(404, "No " & table.TrimEnd("s"c) & " " & id)
        Return item
    End Function

    Private Function Ref(ByVal table As String, ByVal id As String) As JToken
        Return If(id Is Nothing, Nothing, db(table)(id))
    End Function

    Private Function NextId() As Integer
        db("nextId") = db.Value(Of Integer)("nextId") + 1
        Return db.Value(Of Integer)("nextId")
    End Function

    Private Function Jobcard(ByVal j As JObject) As JObject
        Dim r = CType(j.DeepClone(), JObject)
        r("customer") = Ref("customers", j.Value(Of String)("customer"))
        r("vehicle") = Ref("vehicles", j.Value(Of String)("vehicle"))
        Return r
    End Function

    Private Function Task(ByVal t As JObject) As JObject
        Dim r = CType(t.DeepClone(), JObject)
        Dim card = Jobcard(Find("jobcards", t.Value(Of String)("jobcard")))
        r("jobcard") = card
        r("customer") = card("customer")
        r("vehicle") = card("vehicle")
        r("linkToFinish") = "/api/tasks/" & Uri.EscapeDataString(t.Value(Of String)("id")) & "/finish"
        r("linkToCancel") = "/api/tasks/" & Uri.EscapeDataString(t.Value(Of String)("id")) & "/cancel"
        Return r
    End Function

    Private Function Move(ByVal id As String, ByVal toState As String, ByVal ParamArray fromStates() As String) As JObject
        Dim t = Find("tasks", id)
        If Not fromStates.Contains(t.Value(Of String)("state")) Then Throw New Refusal(409, "Task " & id & " is " & t.Value(Of String)("state"))
        t("state") = toState
        Return Task(t)
    End Function

    ' Takes the fields of a PATCH body that may change here; a body naming any other field changes nothing.
    Private Function Patch(ByVal item As JObject, ByVal body As JToken, ByVal ParamArray fields() As String) As JObject
        Dim changes = CType(body, JObject).Properties().ToList()
        Dim other = changes.FirstOrDefault(Function(p) Not fields.Contains(p.Name))
        If other IsNot Nothing Then Throw New Refusal(400, other.Name & " cannot be changed here")
        For Each p In changes
            item(p.Name) = p.Value
        Next
        Return item
    End Function
End Module
