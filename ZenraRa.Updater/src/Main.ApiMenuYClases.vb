' Fetches a project's menu from a web API through the shared httpClient and parses the JSON answer
' into a list of menu items. On a non-success status it reads the error body and logs its message
' and details instead. The error reader falls back to the status reason phrase when the body
' cannot be read, so logging always gets a message object.
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports Newtonsoft.Json
Imports System.Data.Odbc
Imports Newtonsoft.Json.Serialization
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports WINDAZ4.ZenraRa2

Partial Module Main

#Region "Proyecto"
    ''' <summary>
    ''' Returns Nothing when the API answers with a non-success status, so callers must check for it
    ''' before use.
    ''' </summary>
    Private Async Function GetMenuProyectoAsync(proyectoId As Integer) As Task(Of List(Of ItemMenu))
        Dim menuProyecto As List(Of ItemMenu) = Nothing

        Console.Info3("Obteniendo menu para el proyecto id {0}", proyectoId)
        ' The URL is relative, so httpClient needs a base address set before this call.
        Dim response As HttpResponseMessage = Await httpClient.GetAsync($"/api/proyectos2/{proyectoId}/menu")
        If response.IsSuccessStatusCode Then

            Dim strContent As String = Await response.Content.ReadAsStringAsync

            menuProyecto = JsonConvert.DeserializeObject(Of List(Of ItemMenu))(strContent)

            Console.Debug3("Menu obtenido correctamente")
            Console.Trace4("Cantidad de items de menu totales: {0}", menuProyecto.Count.ToString)

        Else
            Dim errorMessage As HttpErrorMessage = Await HttpErrorMessage.Leer(response)
            Console.Error3("Ha ocurrido un error al intentar obtener el menu de proyectos desde la API")
            Console.Error4("Mensaje: {0}", errorMessage.Message)
            Console.Error4("Detalles: {0}", errorMessage.MessageDetail)
        End If

        Return menuProyecto
    End Function
#End Region

End Module
#Region "Clases"
Friend Class Usuario
    Public Property UserName As String
    Public Property Password As String
    Public Property Codigo As Integer
    Public Property Sistema As String

    ''' <summary>
    ''' Codigo and Sistema keep their defaults, 0 and Nothing, until set separately.
    ''' </summary>
    Public Sub New(usuario As String, password As String)
        Me.UserName = usuario
        Me.Password = password
    End Sub
End Class

''' <summary>The error body of the RENROVAN API.</summary>
Friend Class HttpErrorMessage
    Public Property Message As String
    Public Property MessageDetail As String

    ''' <summary>Reads the error body of a failed answer; an empty or non-JSON body gives its status text as the message.</summary>
    Public Shared Async Function Leer(response As HttpResponseMessage) As Task(Of HttpErrorMessage)
        ' Only media-type and JSON parse errors are swallowed here; any other exception reaches
        ' the caller.
        Try
            Dim leido As HttpErrorMessage = Await response.Content.ReadAsAsync(Of HttpErrorMessage)()
            ' A null result, such as from an empty body, falls through to the reason-phrase
            ' fallback.
            If leido IsNot Nothing Then Return leido
        Catch ex As Exception When TypeOf ex Is UnsupportedMediaTypeException OrElse TypeOf ex Is JsonException
        End Try
        Return New HttpErrorMessage With {.Message = response.ReasonPhrase}
    End Function
End Class
#End Region
