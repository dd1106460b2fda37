''' <summary>
''' Client of the PelveBex workshop server: the unit registers the task types it runs, lists the open job
''' cards and the tasks available to it, creates, starts, cancels, finishes and deletes tasks, sends the
''' operator's changes to the vehicle, operator and mileage (PATCH) and uploads the reports of a task.
''' HTTPS with JSON under scheme://host:port/api/, each request with HTTP basic auth. A call that fails
''' returns Nothing or False and leaves the reason for GetErrorMessage.
''' </summary>
Public Class PelveBexServer

    Public Enum TaskType
        Ac
        Automatic
        Charge
        Recovery
        Vacuum
        Flush
    End Enum

    Public ReadOnly TaskTypeAc As TaskType = TaskType.Ac
    Public ReadOnly TaskTypeAutomatic As TaskType = TaskType.Automatic
    Public ReadOnly TaskTypeCharge As TaskType = TaskType.Charge
    Public ReadOnly TaskTypeRecovery As TaskType = TaskType.Recovery
    Public ReadOnly TaskTypeVacuum As TaskType = TaskType.Vacuum
    Public ReadOnly TaskTypeFlush As TaskType = TaskType.Flush

    ''' <summary>
    ''' Set by the procedure's intro page when the operator changed the vehicle, the operator or the
    ''' mileage of the task; the end of the procedure then sends that change.
    ''' </summary>
    Public FlagSendPatchVehicle As Boolean
    Public FlagSendPatchOperator As Boolean
    Public FlagSendPatchMileage As Boolean

    Private ReadOnly baseUrl As String
    Private ReadOnly authorization As String
    Private errorMessage As String = ""

    Public Sub New(ByVal scheme As String, ByVal host As String, ByVal port As Integer, ByVal user As String, ByVal password As String)
        baseUrl = scheme & "://" & host & ":" & port & "/api/"
        authorization = "Basic " & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(user & ":" & password))
    End Sub

    Public Function GetErrorMessage() As String
        Return errorMessage
    End Function

    ''' <summary>True when the server answers and accepts the user and password.</summary>
    Public Function IsConnected() As Boolean
        Return Request(Of PelveBexWorkshop)("GET", "workshop") IsNot Nothing
    End Function

    ''' <summary>True when the server holds every task type of the unit as registered.</summary>
    Public ReadOnly Property IsRegistered() As Boolean
        Get
            Dim types = Request(Of List(Of String))("GET", "tasktypes")
            Return types IsNot Nothing AndAlso AllTypes().All(Function(t) types.Contains(t))
        End Get
    End Property

    Public Function RegisterTaskTypes() As Boolean
        Return Request(Of List(Of String))("PUT", "tasktypes", AllTypes()) IsNot Nothing
    End Function

    Public Function UnRegisterTaskTypes() As Boolean
        Return Request(Of List(Of String))("DELETE", "tasktypes") IsNot Nothing
    End Function

    Public Function GetWorkshopData() As PelveBexWorkshop
        Return Request(Of PelveBexWorkshop)("GET", "workshop")
    End Function

    ''' <summary>The tasks not yet started whose type the unit registered.</summary>
    Public Function GetAvailableAcTask() As List(Of PelveBexTask)
        Return Request(Of PelveBexTasks)("GET", "tasks/available")
    End Function

    Public Function GetAllOpenJobCards() As List(Of PelveBexJobcard)
        Return Request(Of List(Of PelveBexJobcard))("GET", "jobcards?state=OPEN")
    End Function

    ''' <summary>
    ''' Creates a task of the given type on the job card (row jobcardIndex of the job card list); the
    ''' server answers with the new task, state NEW.
    ''' </summary>
    Public Function AddNewAcTask(ByVal jobcardIndex As Integer, ByVal jobcard As PelveBexJobcard, ByVal type As TaskType) As PelveBexTask
        Dim task = Request(Of PelveBexTask)("POST", "jobcards/" & Uri.EscapeDataString(jobcard.id) & "/tasks", New With {.type = WireName(type)})
        If task Is Nothing Then errorMessage = "Job card " & (jobcardIndex + 1) & ": " & errorMessage
        Return task
    End Function

    ''' <summary>Starts the task; the server answers with the task, state ACTIVE.</summary>
    Public Function TaskStart(ByVal task As PelveBexTask) As PelveBexTask
        Return Request(Of PelveBexTask)("POST", "tasks/" & Uri.EscapeDataString(task.id) & "/start")
    End Function

    Public Function TaskCancel(ByVal task As PelveBexTask) As Boolean
        Return Request(Of PelveBexTask)("POST", task.linkToCancel) IsNot Nothing
    End Function

    Public Function TaskFinish(ByVal task As PelveBexTask) As Boolean
        Return Request(Of PelveBexTask)("POST", task.linkToFinish) IsNot Nothing
    End Function

    Public Function DeleteTask(ByVal task As PelveBexTask) As Boolean
        Return Send("DELETE", "tasks/" & Uri.EscapeDataString(task.id)) IsNot Nothing
    End Function

    ''' <summary>Sends make, model, plate and VIN of the vehicle with that id.</summary>
    Public Function EditVehicleData(ByVal vehicle As PelveBexReport.Vehicle) As Boolean
        Return Request(Of PelveBexVehicle)("PATCH", "vehicles/" & Uri.EscapeDataString(If(vehicle.id, "")),
            New With {.make = vehicle.make, .model = vehicle.model, .licensePlate = vehicle.plate, .vin = vehicle.vin}) IsNot Nothing
    End Function

    Public Function EditOperatorData(ByVal task As PelveBexTask, ByVal operatorName As String) As Boolean
        Return Request(Of PelveBexTask)("PATCH", "tasks/" & Uri.EscapeDataString(task.id), New With {.user = operatorName}) IsNot Nothing
    End Function

    ''' <summary>The mileage belongs to the task's job card.</summary>
    Public Function EditMileageData(ByVal task As PelveBexTask, ByVal km As Integer) As Boolean
        Return Request(Of PelveBexJobcard)("PATCH", "jobcards/" & Uri.EscapeDataString(task.jobcard.id), New With {.mileage = km}) IsNot Nothing
    End Function

    Public Function EditTaskType(ByVal task As PelveBexTask, ByVal type As TaskType) As Boolean
        Return Request(Of PelveBexTask)("PATCH", "tasks/" & Uri.EscapeDataString(task.id), New With {.type = WireName(type)}) IsNot Nothing
    End Function

    ''' <summary>Uploads the file (the XML result or the PDF report) to the task, under the file's name.</summary>
    Public Function PostReport(ByVal taskId As String, ByVal filePath As String) As Boolean
        Dim data As Byte()
        Try
            data = System.IO.File.ReadAllBytes(filePath)
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
        ' The unit's paths use "\", which is no separator for Path.GetFileName off CE.
        Dim name = filePath.Substring(filePath.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
        Dim contentType = If(name.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase), "application/pdf", "application/xml")
        Dim reply = Send("POST", "tasks/" & Uri.EscapeDataString(taskId) & "/reports/" & Uri.EscapeDataString(name), data, contentType)
        Return reply IsNot Nothing AndAlso Parse(Of PelveBexInfo)(reply) IsNot Nothing
    End Function

    Private Shared Function WireName(ByVal type As TaskType) As String
        Return type.ToString().ToUpperInvariant()
    End Function

    Private Shared Function AllTypes() As List(Of String)
        Return [Enum].GetValues(GetType(TaskType)).Cast(Of TaskType)().Select(Function(t) WireName(t)).ToList()
    End Function

    ''' <summary>Sends data (if any) as JSON and reads the JSON answer as T.</summary>
    Private Function Request(Of T As Class)(ByVal method As String, ByVal path As String, Optional ByVal data As Object = Nothing) As T
        Dim body As Byte() = Nothing
        If data IsNot Nothing Then body = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(data))
        Dim reply = Send(method, path, body, "application/json")
        If reply Is Nothing Then Return Nothing
        Return Parse(Of T)(reply)
    End Function

    Private Function Parse(Of T As Class)(ByVal reply As String) As T
        Try
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(reply)
        Catch ex As Exception
            errorMessage = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' One request to path (relative to the API, or a link the server gave); returns the answer's text,
    ''' or Nothing with the reason in errorMessage.
    ''' </summary>
    Private Function Send(ByVal method As String, ByVal path As String, Optional ByVal body As Byte() = Nothing, Optional ByVal contentType As String = Nothing) As String
        Try
            Dim req = CType(System.Net.WebRequest.Create(New Uri(New Uri(baseUrl), path)), System.Net.HttpWebRequest)
            req.Method = method
            req.Headers("Authorization") = authorization
            req.Accept = "application/json"
            req.Timeout = 15000
            ' An empty POST goes with its length 0, or it is refused (411).
            If body Is Nothing And method <> "GET" Then body = New Byte() {}
            If body IsNot Nothing Then
                req.ContentType = contentType
                req.ContentLength = body.Length
                Using s = req.GetRequestStream()
                    s.Write(body, 0, body.Length)
                End Using
            End If
            Using resp = req.GetResponse(), r As New System.IO.StreamReader(resp.GetResponseStream())
                errorMessage = ""
                Return r.ReadToEnd()
            End Using
        Catch ex As System.Net.WebException When TypeOf ex.Response Is System.Net.HttpWebResponse
            Using r As New System.IO.StreamReader(ex.Response.GetResponseStream())
                errorMessage = CInt(CType(ex.Response, System.Net.HttpWebResponse).StatusCode) & " " & r.ReadToEnd()
            End Using
        Catch ex As Exception
            errorMessage = ex.Message
        End Try
        Return Nothing
    End Function

End Class
