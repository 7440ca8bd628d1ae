' Fetches one screen's buttons, charts and links, and separately the whole project list, from a
' REST API through the module's httpClient. Each function sends one GET request. On a success
' status it reads the body as a string, deserializes it with Json.NET into a typed list and logs
' the count. On any other status it reads the error body into HttpErrorMessage, logs its message
' and detail, and returns Nothing, so callers must check the result before use. Transport failures
' thrown by GetAsync are not caught here and reach the awaiting caller.
Imports WINDAZ4
Imports WINDAZ4.Interface
Imports WINDAZ4.ZenraRa2
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports NLog
Imports System.Net.Http.Formatting

Partial Module Main
    ''' <summary>
    ''' The path is built from the id; for example, pantallaId 7 gives /api/pantallas/7/botones.
    ''' Because the path is relative, httpClient needs a BaseAddress or GetAsync throws.
    ''' </summary>
    Private Async Function GetBotonesPantallasAsync(pantallaId As Integer) As Task(Of List(Of Boton))
        ' This stays Nothing unless the response has a 2xx status, which is how a failed request
        ' reaches the caller.
        Dim botones As List(Of Boton) = Nothing

        Console.Info3("Obteniendo lista de botones para la pantalla id {0}", pantallaId)
        Dim response As HttpResponseMessage = Await httpClient.GetAsync($"/api/pantallas/{pantallaId}/botones")
        If response.IsSuccessStatusCode Then
            Dim json As String = Await response.Content.ReadAsStringAsync()
            botones = JsonConvert.DeserializeObject(Of List(Of Boton))(json)
            Console.Debug3("Botones obtenidos correctamente")
            Console.Trace4("Cantidad total de botones: {0}", botones.Count.ToString)
        Else
            ' The error body is read with the default Web API formatters as JSON or XML matching
            ' HttpErrorMessage. With any other content, its status text is logged as the message.
            Dim errorMessage As HttpErrorMessage = Await HttpErrorMessage.Leer(response)
            Console.Error3("Ha ocurrido un error al intentar obtener la lista de botones de pantallas desde la API")
            Console.Error4("Mensaje: {0}", errorMessage.Message)
            Console.Error4("Detalles: {0}", errorMessage.MessageDetail)
        End If

        Return botones
    End Function

    ''' <summary>
    ''' This follows the same flow as GetBotonesPantallasAsync with the graficos segment. An empty
    ''' JSON array gives an empty list, which differs from the Nothing returned on an error status.
    ''' </summary>
    Private Async Function GetGraficosPantallasAsync(pantallaId As Integer) As Task(Of List(Of Grafico))
        Dim graficos As List(Of Grafico) = Nothing

        Console.Info3("Obteniendo lista de graficos para la pantalla id {0}", pantallaId)
        Dim response As HttpResponseMessage = Await httpClient.GetAsync($"/api/pantallas/{pantallaId}/graficos")
        If response.IsSuccessStatusCode Then
            Dim json As String = Await response.Content.ReadAsStringAsync()
            graficos = JsonConvert.DeserializeObject(Of List(Of Grafico))(json)
            Console.Debug3("Graficos obtenidos correctamente")
            Console.Trace4("Cantidad total de graficos: {0}", graficos.Count.ToString)
        Else
            ' The error body is read the same way as for buttons; only the first log line names
            ' the resource.
            Dim errorMessage As HttpErrorMessage = Await HttpErrorMessage.Leer(response)
            Console.Error3("Ha ocurrido un error al intentar obtener la lista de graficos de pantallas desde la API")
            Console.Error4("Mensaje: {0}", errorMessage.Message)
            Console.Error4("Detalles: {0}", errorMessage.MessageDetail)
        End If

        Return graficos
    End Function

    ''' <summary>
    ''' This is the same pattern for the screen's links segment, and it also returns Nothing when
    ''' the status is not a success.
    ''' </summary>
    Private Async Function GetLinksPantallasAsync(pantallaId As Integer) As Task(Of List(Of Link))
        Dim links As List(Of Link) = Nothing

        Console.Info3("Obteniendo lista de links para la pantalla id {0}", pantallaId)
        Dim response As HttpResponseMessage = Await httpClient.GetAsync($"/api/pantallas/{pantallaId}/links")
        If response.IsSuccessStatusCode Then
            Dim json As String = Await response.Content.ReadAsStringAsync()
            links = JsonConvert.DeserializeObject(Of List(Of Link))(json)
            Console.Debug3("Links obtenidos correctamente")
            Console.Trace4("Cantidad total de links: {0}", links.Count.ToString)
        Else
            Dim errorMessage As HttpErrorMessage = Await HttpErrorMessage.Leer(response)
            Console.Error3("Ha ocurrido un error al intentar obtener la lista de links de pantallas desde la API")
            Console.Error4("Mensaje: {0}", errorMessage.Message)
            Console.Error4("Detalles: {0}", errorMessage.MessageDetail)
        End If

        Return links
    End Function

    ''' <summary>
    ''' This takes no id and requests /api/proyectos2 with the same success and error handling. Its
    ''' log calls use numeric suffixes one lower than the per-screen functions.
    ''' </summary>
    Private Async Function GetProyectosAsync() As Task(Of List(Of Proyecto))
        Dim proyectos As List(Of Proyecto) = Nothing

        Console.Info2("Obteniendo lista de proyectos desde API")
        Dim response As HttpResponseMessage = Await httpClient.GetAsync("/api/proyectos2")
        If response.IsSuccessStatusCode Then
            Dim json As String = Await response.Content.ReadAsStringAsync()
            proyectos = JsonConvert.DeserializeObject(Of List(Of Proyecto))(json)
            Console.Debug2("Proyectos obtenidos correctamente")
            Console.Trace3("Cantidad de proyectos totales: {0}", proyectos.Count.ToString)
        Else
            Dim errorMessage As HttpErrorMessage = Await HttpErrorMessage.Leer(response)
            Console.Error2("Ha ocurrido un error al intentar obtener la lista de proyectos desde la API")
            Console.Error3("Mensaje: {0}", errorMessage.Message)
            Console.Error3("Detalles: {0}", errorMessage.MessageDetail)
        End If

        ' Nothing here means the request got an error status, not that there are no projects.
        Return proyectos
    End Function

End Module
