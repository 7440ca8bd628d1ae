' Downloads screen definitions from a REST API: the list of screens, and, for a given screen id,
' its fields, sub-screens and print layouts. All four functions follow one pattern. Each sends a
' GET with the module's shared httpClient and, on a success status, deserializes the JSON body
' into a list and logs its count. On any other status, each reads the error body with
' HttpErrorMessage.Leer, logs its message and details, and returns Nothing. The request paths are
' relative, so httpClient must already have a BaseAddress before any of these is called.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Http.Formatting

Imports Newtonsoft.Json
Imports NLog
Imports WINDAZ4
Imports WINDAZ4.ZenraRa2

Imports DB = WINDAZ4.MySQLQueryBuilder
Imports NLog.Config
Imports NLog.Targets
Imports WINDAZ4.Controles

Partial Module Main

#Region "Funciones para bajar las Pantallas"

    ''' <summary>
    ''' Callers must test the result for Nothing before using it, because a failed request returns
    ''' Nothing instead of throwing.
    ''' </summary>
    Private Async Function GetPantallasAsync() As Task(Of List(Of ZenraRa2.Pantalla))

        Dim pantallas As List(Of ZenraRa2.Pantalla) = Nothing

        Console.Info2("Obteniendo lista de pantallas desde API")

        ' Obtener la lista de pantallas
        Dim response As HttpResponseMessage = Await httpClient.GetAsync("/api/pantallas")
        ' IsSuccessStatusCode is true only for statuses 200 to 299, so a 404 or 500 takes the Else
        ' branch. Exceptions thrown by GetAsync, such as a network failure or timeout, are not
        ' caught here and reach the caller.
        If response.IsSuccessStatusCode Then
            Dim json As String = Await response.Content.ReadAsStringAsync()
            pantallas = JsonConvert.DeserializeObject(Of List(Of Pantalla))(json)
            Console.Debug2("Pantallas obtenidas correctamente")
            Console.Trace3("Cantidad de pantallas totales: {0}", pantallas.Count.ToString)
        Else
            ' The error body is parsed only to fill the log lines below. Nothing from it reaches
            ' the caller beyond the Nothing result.
            Dim httpError = Await HttpErrorMessage.Leer(response)
            Console.Error2("Ha ocurrido un error al intentar obtener la lista de pantallas desde la API")
            Console.Error3("Mensaje: {0}", httpError.Message)
            Console.Error3("Detalles: {0}", httpError.MessageDetail)
        End If

        Return pantallas

    End Function

#End Region

#Region "Funciones para bajar los Campos de las Pantallas"

    ''' <summary>
    ''' The id is formatted into the path, so pantallaId 7 requests /api/pantallas/7/campos. The
    ''' result follows the same contract as GetPantallasAsync: a list on success, Nothing on
    ''' failure.
    ''' </summary>
    Private Async Function GetCamposPantallasAsync(pantallaId As Integer) As Task(Of List(Of ZenraRa2.Campo))

        Dim campos As List(Of ZenraRa2.Campo) = Nothing

        Console.Info3("Obteniendo lista de campos para la pantalla id {0}", pantallaId)

        ' Obtener la lista de campos de la pantalla
        Dim response As HttpResponseMessage = Await httpClient.GetAsync(String.Format("/api/pantallas/{0}/campos", pantallaId))
        If response.IsSuccessStatusCode Then
            Dim json As String = Await response.Content.ReadAsStringAsync()
            campos = JsonConvert.DeserializeObject(Of List(Of Campo))(json)
            Console.Debug3("Campos obtenidos correctamente")
            Console.Trace4("Cantidad total de campos: {0}", campos.Count.ToString)
        Else
            Dim httpError = Await HttpErrorMessage.Leer(response)
            Console.Error3("Ha ocurrido un error al intentar obtener la lista de campos de pantallas desde la API")
            Console.Error4("Mensaje: {0}", httpError.Message)
            Console.Error4("Detalles: {0}", httpError.MessageDetail)
        End If

        Return campos

    End Function

#End Region

#Region "Funciones para bajar las SubPantallas de las Pantallas"

    ''' <summary>
    ''' Same request-and-log pattern as GetCamposPantallasAsync, but the path ends in /subpantallas,
    ''' e.g. /api/pantallas/7/subpantallas.
    ''' </summary>
    Private Async Function GetSubPantallasPantallasAsync(pantallaId As Integer) As Task(Of List(Of ZenraRa2.SubPantalla))

        Dim subPantallas As List(Of ZenraRa2.SubPantalla) = Nothing

        Console.Info3("Obteniendo lista de subpantallas para la pantalla id {0}", pantallaId)

        ' Obtener la lista de subpantallas de la pantalla
        Dim response As HttpResponseMessage = Await httpClient.GetAsync(String.Format("/api/pantallas/{0}/subpantallas", pantallaId))
        If response.IsSuccessStatusCode Then
            Dim json As String = Await response.Content.ReadAsStringAsync()
            subPantallas = JsonConvert.DeserializeObject(Of List(Of SubPantalla))(json)
            Console.Debug3("Subpantallas obtenidas correctamente")
            Console.Trace4("Cantidad total de subpantallas: {0}", subPantallas.Count.ToString)
        Else
            Dim httpError = Await HttpErrorMessage.Leer(response)
            Console.Error3("Ha ocurrido un error al intentar obtener la lista de subpantallas de pantallas desde la API")
            Console.Error4("Mensaje: {0}", httpError.Message)
            Console.Error4("Detalles: {0}", httpError.MessageDetail)
        End If

        Return subPantallas

    End Function

#End Region

#Region "Funciones para bajar las Impresiones de las Pantallas"

    ''' <summary>
    ''' Same pattern again for /impresiones. Unlike the other three functions, it deserializes with
    ''' custom settings.
    ''' </summary>
    Private Async Function GetImpresionesPantallasAsync(pantallaId As Integer) As Task(Of List(Of ZenraRa2.Impresion))

        Dim impresiones As List(Of ZenraRa2.Impresion) = Nothing

        Console.Info3("Obteniendo lista de impresiones para la pantalla id {0}", pantallaId)

        ' Obtener la lista de impresiones de la pantalla
        Dim response As HttpResponseMessage = Await httpClient.GetAsync(String.Format("/api/pantallas/{0}/impresiones", pantallaId))
        If response.IsSuccessStatusCode Then
            Dim json As String = Await response.Content.ReadAsStringAsync()
            Dim json2 As String = Await response.Content.ReadAsStringAsync()
            Dim j As String = json2
            ' With NullValueHandling.Ignore, Json.NET skips properties whose JSON value is null,
            ' so they keep their default values. For example, a null sent for an Integer property
            ' leaves it at 0 instead of raising a serialization error.
            Dim settings1 As JsonSerializerSettings = New JsonSerializerSettings()
            settings1.NullValueHandling = NullValueHandling.Ignore
            impresiones = JsonConvert.DeserializeObject(Of List(Of Impresion))(j, settings1)
            Console.Debug3("Impresiones obtenidos correctamente")
            Console.Trace4("Cantidad total de impresiones: {0}", impresiones.Count.ToString)
        Else
            Dim httpError = Await HttpErrorMessage.Leer(response)
            Console.Error3("Ha ocurrido un error al intentar obtener la lista de impresiones de pantallas desde la API")
            Console.Error4("Mensaje: {0}", httpError.Message)
            Console.Error4("Detalles: {0}", httpError.MessageDetail)
        End If

        ' This is Nothing when the status was not a success, so callers need the same Nothing
        ' check as for the other lists.
        Return impresiones

    End Function

#End Region

End Module
