' Copies projects and their menus from a remote HTTP API into the local SQL database, and logs the
' program in to that API. Every project is written in its own transaction: a new project is
' inserted together with its whole menu, and an existing one is updated only when the remote copy
' is newer or an update is forced. The module-level httpClient, token, user, codigoUsuarioDaz,
' modoConsulta and fuerzaActualización are shared across these methods. LogearEnAPI sets the
' bearer header on httpClient, so later requests sent through that client carry the token.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Net.Http.Headers
Imports WINDAZ4
Imports WINDAZ4.CustomConsole
Imports WINDAZ4.Utiles
Imports WINDAZ4.WindAzButton
Imports ZenraRa
Imports WINDAZ4.XFC
Imports WINDAZ4.ZenraRa2
Imports WINDAZ4.ZenraRa2.ItemMenu.eAccion
Imports System.Data.Sql

Partial Module Main

  ''' <summary>
  ''' When idActualizar has a value, only the project with that Id is processed. For example, with
  ''' remote Ids 3, 5 and -1 and idActualizar = 5, only project 5 is handled.
  ''' </summary>
  Private Async Function ActualizarProyectos(oCon As SqlConnection, idActualizar As Integer?) As Task
    Dim da As New ZenraRaLogica
    da.InicializarC(oCon)
    Dim dtProyectos As DataTable
    Dim oTran As SqlTransaction
    Dim huboCambios As Boolean

    Console.Info("Inicio de actualización de Proyectos")

    ' A Nothing result from the API is treated as an empty list, so no project is processed.
    Dim listProyectos = If(Await GetProyectosAsync(), New List(Of Proyecto))

    For Each item In listProyectos
      If item.Id < 0 Then Continue For
      If idActualizar.HasValue AndAlso item.Id <> idActualizar Then Continue For

      Console.Trace2("Analizando proyecto {0} - '{1}'", item.Id, item.Nombre)
      item.Usuario = codigoUsuarioDaz

      dtProyectos = da.Proyectos_Select(item.Id)
      ' A failed local query stops the whole run, not just this project.
      If dtProyectos Is Nothing Then
        Console.Error2("Error al intentar obtener las pantallas locales - {0}", da.MessageError)
        Exit For
      End If

      ' The flag starts True and is cleared only when a menu write fails. This lets the code after
      ' each inner loop skip the commit.
      oTran = da.EmpezarTransaccion()
      huboCambios = True

      Try
        ' The number of local rows with this Id chooses the path: zero rows means insert, one row
        ' means update, and more than one row is logged and rolled back.
        Select Case dtProyectos.Rows.Count
          Case 0
            ' In query mode the project is only reported and nothing is written.
            If Not modoConsulta Then
              Console.Info2("Insertando proyecto nuevo '{0}' (Id: {1})", item.Nombre, item.Id)
            Else
              Console.Info2("El proyecto '{0}' (Id: {1}) no existe en el cliente", item.Nombre, item.Id)
              da.CancelarTransaccion(oTran)
              Continue For
            End If

            item.Modificacion = Now

            If da.Proyectos_Insert(item, False, oTran) Is Nothing Then
              Console.Error2("Error al insertar el proyecto en el cliente - {0}", da.MessageError)
              da.CancelarTransaccion(oTran)
              Continue For
            End If

            ' The project row and all its menu entries share one transaction, so a single failed
            ' menu insert discards the project as well.
            Dim listMenuProyecto = Await GetMenuProyectoAsync(item.Id)

            Console.Info3("Insertando menu")
            For Each itemMenu In listMenuProyecto
              ' Entries with a negative Id, or whose Parametro points to a negative value, are not
              ' copied to the client.
              If itemMenu.Id < 0 Then
                Console.Debug4("Salteando menu {0} por ser negativo", itemMenu.Descripcion)
                Continue For
              End If
              If itemMenu.Parametro IsNot Nothing AndAlso itemMenu.Parametro < 0 Then
                Console.Debug4("Salteando menu {0} por apuntar a pantalla negativa", itemMenu.Descripcion)
                Continue For
              End If

              Console.Debug4("Insertando menu '{0}'", itemMenu.Descripcion)
              itemMenu.Usuario = codigoUsuarioDaz

              If da.Menu_Insert(itemMenu, False, oTran) Is Nothing Then
                Console.Error4("Error - {0}", da.MessageError)
                da.CancelarTransaccion(oTran)
                huboCambios = False
                Exit For
              End If
            Next

            ' This Continue For moves to the next project; the transaction was already cancelled
            ' inside the menu loop.
            If Not huboCambios Then Continue For

            da.ConfirmarTransaccion(oTran)
            Console.Success2("Proyecto '{0} ({1})' insertada correctamente", item.Nombre, item.Id)

          Case 1
            Dim proyectoLocal As New Proyecto(dtProyectos.Rows(0))
            ' The local copy is kept if it is newer. For example, a local copy modified at 10:00
            ' and a remote copy at 09:00 means the project is skipped, unless fuerzaActualización
            ' is set. The empty transaction is still confirmed so that it is closed.
            If Not fuerzaActualización AndAlso proyectoLocal.Modificacion > item.Modificacion Then
              Console.Debug3("El proyecto {0} no se actualizará por tener una fecha de modificación más actual en el cliente", item.Id)
              Console.Trace4("Última modificación origen: {0} | Última modificación cliente: {1}", item.Modificacion.ToString("dd/MM/yyyy HH:mm"), proyectoLocal.Modificacion.ToString("dd/MM/yyyy HH:mm"))
              da.ConfirmarTransaccion(oTran)
              Continue For
            End If

            If Not modoConsulta Then
              Console.Info2("Actualizando proyecto '{0}' (Id: {1})", item.Nombre, item.Id)
            Else
              Console.Info2("El proyecto '{0}' (Id: {1}) tiene una actualización pendiente", item.Nombre, item.Id)
              da.CancelarTransaccion(oTran)
              Continue For
            End If

            ' The local menu is read inside the transaction before the update, so it can be
            ' matched by Id with the incoming entries.
            Dim listMenuBase = ItemMenu.ListaDesdeTabla(da.Menu_Select(item.Id,,,,,, oTran))

            item.Modificacion = DateAndTime.Now
            If Not da.Proyectos_Update(item, oTran) Then
              Console.Error2("Error al actualizar el proyecto en el cliente - {0}", da.MessageError)
              da.CancelarTransaccion(oTran)
              Continue For
            End If

            Console.Info3("Actualizando menu")
            Dim listMenuProyecto = Await GetMenuProyectoAsync(item.Id)

            For Each itemMenu In listMenuProyecto
              If itemMenu.Id < 0 Then Continue For
              itemMenu.Usuario = codigoUsuarioDaz

              Console.Debug3("Verificando menu '{0}'", itemMenu.Descripcion)

              ' A remote entry with no local match is inserted, and the loop moves on to the next
              ' entry.
              Dim oMenuCliente = listMenuBase.Where(Function(i) i.Id = itemMenu.Id).FirstOrDefault
              If oMenuCliente Is Nothing Then
                If Not da.Menu_Insert(itemMenu, False, oTran) Is Nothing Then Continue For
                Console.Error4("Error - {0}", da.MessageError)
                da.CancelarTransaccion(oTran)
                huboCambios = False
                Exit For
              End If

              ' The Emp* fields are taken from the client's existing row, so the update keeps
              ' those local values instead of the remote ones.
              itemMenu.EmpAbreNuevaVentana = oMenuCliente.EmpAbreNuevaVentana
              itemMenu.EmpAccion = oMenuCliente.EmpAccion
              itemMenu.EmpDescripcion = oMenuCliente.EmpDescripcion
              itemMenu.EmpHabilitado = oMenuCliente.EmpHabilitado
              itemMenu.EmpModificacion = oMenuCliente.EmpModificacion
              itemMenu.EmpOrden = oMenuCliente.EmpOrden
              itemMenu.EmpPadre = oMenuCliente.EmpPadre
              itemMenu.EmpParametro = oMenuCliente.EmpParametro
              itemMenu.EmpUsuario = oMenuCliente.EmpUsuario
              itemMenu.EmpVisible = oMenuCliente.EmpVisible

              If Not da.Menu_Update(itemMenu, True, oTran) Then
                Console.Error4("Error - {0}", da.MessageError)
                da.CancelarTransaccion(oTran)
                huboCambios = False
                Exit For
              End If
            Next

            If Not huboCambios Then Continue For

            da.ConfirmarTransaccion(oTran)
            Console.Success2("Proyecto '{0}' ({1}) actualizado correctamente", item.Nombre, item.Id)

          Case Else
            Console.Error2("El proyecto '{0}' ({1}) existe más de una vez en el cliente", item.Nombre, item.Id)
            da.CancelarTransaccion(oTran)

        End Select
      Catch ex As Exception
        ' Any exception rolls back only this project; the loop then goes on with the next one.
        Console.Error2("Error inesperado actualizando un proyecto - {0}", ex.Message)
        da.CancelarTransaccion(oTran)
      End Try

    Next

  End Function


  ''' <summary>
  ''' Returns the response body when the status code is a success, and the reason phrase otherwise,
  ''' so both outcomes come back as a plain string.
  ''' </summary>
  Private Async Function GetUserAuthenticatedAsync() As Task(Of String)
    Dim rta As String = Nothing
    Dim response As HttpResponseMessage = Await httpClient.GetAsync("/login")
    If response.IsSuccessStatusCode Then
      rta = Await response.Content.ReadAsStringAsync
    Else
      rta = response.ReasonPhrase
    End If

    Return rta

  End Function

  ''' <summary>
  ''' Returns True only for a 200 OK response. Any other status, or an exception such as a
  ''' connection failure, is logged and returns False.
  ''' </summary>
  Private Async Function LogearEnAPI() As Task(Of Boolean)
    Console.Debug("Conectando a {0}", httpClient.BaseAddress.ToString)
    Console.Info("Autenticando usuario en la API")

    Try
      Dim response As HttpResponseMessage = Await httpClient.PostAsJsonAsync("/api/login", user)

      If response.StatusCode = HttpStatusCode.OK Then
        ' The body arrives as a JSON string literal, so its quotes are stripped. For example,
        ' "abc" including the quotes becomes abc.
        token = (Await response.Content.ReadAsStringAsync).Replace("""", "")
        httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token)
        Console.Success("Usuario autenticado correctamente")
        Return True
      Else
        Console.Error("Error al autenticar al usuario {0} - ResponseCode {1}", user.UserName, response.StatusCode)
        Return False
      End If
    Catch ex As Exception
      Console.Error("Error al intentar conectarse a la API. Ex: {0}", ex.Message)
      Return False
    End Try

  End Function

End Module
