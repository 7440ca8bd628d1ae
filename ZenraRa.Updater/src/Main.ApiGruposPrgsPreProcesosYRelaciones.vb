' Fetches four reference lists (grupos, PRGs, preprocesos and relaciones) from the REST API
' through the module's shared httpClient, each with a GET to its own relative path. Every function
' returns the deserialized list on a success status and Nothing otherwise, so callers must check
' for Nothing before using the result. A non-success status never throws here, while transport
' errors from GetAsync propagate to the caller. The functions share no state besides httpClient
' and can be called in any order.
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports Newtonsoft.Json
Imports WINDAZ4
Imports WINDAZ4.ZenraRa

Partial Module Main

#Region "Helpers del Usuario"
    ''' <summary>
    ''' Unlike the other three fetchers, this one logs nothing on failure and does not read the
    ''' error body, so a failed request shows only as a Nothing result.
    ''' </summary>
    Private Async Function GetGruposAsync() As Task(Of List(Of Grupo))
        Console.Info("Obteniendo lista de grupos de consultas")
        Dim grupos As List(Of Grupo) = Nothing
        ' The path is relative, so httpClient needs a BaseAddress before any of these calls;
        ' without it GetAsync raises InvalidOperationException.
        Dim response As HttpResponseMessage = Await httpClient.GetAsync("/api/grupos")

        If response.IsSuccessStatusCode Then
            grupos = Await response.Content.ReadAsAsync(Of List(Of Grupo))()
        End If

        Return grupos
    End Function

    Private Async Function GetPRGsAsync() As Task(Of List(Of Prg))
        Dim prgs As List(Of Prg) = Nothing

        Console.Info2("Obteniendo lista de PRGs desde API")

        Dim response As HttpResponseMessage = Await httpClient.GetAsync("/api/prgs")

        If response.IsSuccessStatusCode Then
            ' ReadAsAsync uses the System.Net.Http.Formatting media-type formatters, chosen by the
            ' response content type.
            prgs = Await response.Content.ReadAsAsync(Of List(Of Prg))()
            Console.Debug2("PRGs obtenidos correctamente")
            Console.Trace3("Cantidad de PRGs totales: {0}", prgs.Count.ToString)
        Else
            ' The error body is parsed by HttpErrorMessage.Leer only to log its Message and
            ' MessageDetail; prgs stays Nothing and is returned as the failure signal.
            Dim httpError As HttpErrorMessage = Await HttpErrorMessage.Leer(response)
            Console.Error2("Ha ocurrido un error al intentar obtener la lista de PRGs desde la API")
            Console.Error3("Mensaje: {0}", httpError.Message)
            Console.Error3("Detalles: {0}", httpError.MessageDetail)
        End If

        Return prgs
    End Function

    Private Async Function GetPreProcesosAsync() As Task(Of List(Of ZenraRa2.PreProceso))
        Dim preprocesos As List(Of ZenraRa2.PreProceso) = Nothing

        Console.Info2("Obteniendo lista de PreProcesos desde API")

        Dim response As HttpResponseMessage = Await httpClient.GetAsync("/api/preprocesos")

        If response.IsSuccessStatusCode Then
            Dim json As String = Await response.Content.ReadAsStringAsync()
            ' PreProcesos are read as raw text and parsed by Json.NET with default settings,
            ' bypassing the content-type formatters that grupos and PRGs go through.
            preprocesos = JsonConvert.DeserializeObject(Of List(Of ZenraRa2.PreProceso))(json)
            Console.Debug2("PreProcesos obtenidos correctamente")
            Console.Trace3("Cantidad de PreProcesos totales: {0}", preprocesos.Count.ToString)
        Else
            Dim httpError As HttpErrorMessage = Await HttpErrorMessage.Leer(response)
            Console.Error2("Ha ocurrido un error al intentar obtener la lista de PreProcesos desde la API")
            Console.Error3("Mensaje: {0}", httpError.Message)
            Console.Error3("Detalles: {0}", httpError.MessageDetail)
        End If

        Return preprocesos
    End Function

    Private Async Function GetRelacionesAsync() As Task(Of List(Of ZenraRa2.Relacion))
        Dim relaciones As List(Of ZenraRa2.Relacion) = Nothing

        Console.Info2("Obteniendo lista de relaciones desde API")

        Dim response As HttpResponseMessage = Await httpClient.GetAsync("/api/relaciones")

        If response.IsSuccessStatusCode Then
            Dim json As String = Await response.Content.ReadAsStringAsync()
            relaciones = JsonConvert.DeserializeObject(Of List(Of ZenraRa2.Relacion))(json)
            Console.Debug2("Relaciones obtenidas correctamente")
            Console.Trace3("Cantidad de relaciones totales: {0}", relaciones.Count.ToString)
        Else
            ' Same failure path as for PRGs: log the parsed error and fall through with relaciones
            ' still Nothing.
            Dim httpError As HttpErrorMessage = Await HttpErrorMessage.Leer(response)
            Console.Error2("Ha ocurrido un error al intentar obtener la lista de relaciones desde la API")
            Console.Error3("Mensaje: {0}", httpError.Message)
            Console.Error3("Detalles: {0}", httpError.MessageDetail)
        End If

        Return relaciones
    End Function

#End Region

End Module
