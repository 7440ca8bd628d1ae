' Copies screen definitions (pantallas) and their child elements from a remote source into the
' local database through the ZenraRaLogica layer. It first inserts any remote relation records
' that have no local match. It then walks the remote screens. Inside one transaction per screen,
' it either replaces an existing local screen and its fields, sub-screens, prints, buttons, charts
' and links, or inserts a new screen with all of them. A failed step rolls back only that screen
' and the run moves on, while a failed read of local data stops the whole run. Module-level flags
' decide whether newer local copies are overwritten, whether changes are only reported, and
' whether a final migration runs.
Imports WINDAZ4
Imports System.Data.SqlClient
Imports WINDAZ4.Cifrado
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports WINDAZ4.ZenraRa2
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports System.Runtime.CompilerServices

Partial Module Main

    ''' <summary>
    ''' Failures are reported through Console rather than returned. When idActualizar has a value,
    ''' only the screen pass is narrowed to that Id; relations are synchronised in full either way.
    ''' Exceptions raised before the per-screen Try, such as in the relation phase or the screen
    ''' download, are not caught here and reach the caller.
    ''' </summary>
    Private Async Function ActualizarPantallas(oCon As SqlClient.SqlConnection, idActualizar As Integer?) As Task
        ' One logic object and its connection serve the whole run, so every select, insert and
        ' transaction below goes through oTL and reports failures through oTL.MessageError.
        Dim oTL As New WINDAZ4.ZenraRa2.ZenraRaLogica
        oTL.InicializarC(oCon)

        Console.Info("Inicio de actualización de Pantallas")
        Console.Info("Inicio de actualización de relaciones")
        ' If the download returns Nothing, an empty list is used instead, so the join below yields
        ' no rows rather than failing.
        Dim tRel As List(Of WINDAZ4.ZenraRa2.Relacion) = If(Await GetRelacionesAsync(), New List(Of WINDAZ4.ZenraRa2.Relacion))
        Dim tRelLocalTable = oTL.Relaciones_Select(Nothing, Nothing, Nothing, Nothing)
        ' Nothing means the local query failed, which is different from an empty table; the run
        ' stops before any screen is touched.
        If tRelLocalTable Is Nothing Then
            Console.Error2("Error buscando las relaciones locales - {0}", oTL.MessageError)
            Exit Function
        End If
        ' Left outer join on the pair (Tipo, IdOriginal). DefaultIfEmpty yields Nothing for remote
        ' relations with no local row holding the same pair, and only those with IdOriginal above
        ' zero survive. Example: with local (A, 5) present, remote (A, 5) is dropped, remote (A,
        ' 7) is inserted and remote (A, 0) is never inserted.
        Dim t = From relRemoto In tRel
                Group Join relLocal In tRelLocalTable.AsEnumerable() On relRemoto.Tipo Equals relLocal("Tipo") And relRemoto.IdOriginal Equals relLocal("IdOriginal") Into Group
                From rel In Group.DefaultIfEmpty()
                Where rel Is Nothing And relRemoto.IdOriginal > 0
                Select relRemoto
        ' The console mode is raised to Debug only for the insert loop. The error path restores
        ' Info itself, because Exit Function skips the reset after the loop.
        Console.Modo = CustomConsole.ModoConsola.Debug
        For Each rel In t
            Console.Trace2("Insertando relacion {0} {1}", rel.Tipo, rel.IdOriginal)
            ' No transaction is passed to this insert, so relations inserted before a failure stay
            ' in place, and the failure ends the run before any screen is processed.
            If Not oTL.Relaciones_Insert(rel.Tipo, rel.IdOriginal, rel.IdNuevo, Nothing) Then
                Console.Modo = CustomConsole.ModoConsola.Info
                Console.Error2("Error al insertar una relación ({0} {1}) - {2}", rel.Tipo, rel.IdOriginal, oTL.MessageError)
                Exit Function
            End If
        Next
        Console.Modo = CustomConsole.ModoConsola.Info

        ' Same Nothing-to-empty fallback as for relations.
        Dim tPantallas As List(Of Pantalla) = If(Await GetPantallasAsync(), New List(Of Pantalla))

        For Each oPantalla As WINDAZ4.ZenraRa2.Pantalla In tPantallas
            ' A remote screen without an Id stops the whole run. No transaction has been opened
            ' yet in this iteration, so there is nothing to roll back.
            If Not oPantalla.Id.HasValue Then
                Console.Error2("Error inesperado al intentar obtener las pantallas remotas")
                Exit Function
            End If
            ' Screens with a negative Id are never synchronised; the same rule appears below for
            ' child elements in the update path.
            If oPantalla.Id < 0 Then Continue For
            ' Example: with idActualizar = 12 the loop still walks the full list, but every screen
            ' except Id 12 is skipped here.
            If idActualizar IsNot Nothing AndAlso oPantalla.Id <> idActualizar Then Continue For
            Console.Trace2("Analizando pantalla {0} - '{1}'", oPantalla.Id, oPantalla.Nombre)

            ' Everything from the local read to the last link insert runs in this transaction, so
            ' a screen is either fully replaced or left as it was. Each normal path below ends
            ' with ConfirmarTransaccion or CancelarTransaccion.
            Dim oTran As SqlClient.SqlTransaction = oTL.EmpezarTransaccion(IsolationLevel.ReadCommitted)
            ' Because this Dim has an initializer inside the loop, continuar is True again for
            ' every screen. The inner loops set it False after rolling back, so the outer loop
            ' skips the remaining steps.
            Dim continuar As Boolean = True

            oPantalla.Usuario = codigoUsuarioDaz

            ' The local row is read by Id inside the transaction. Nothing signals a query error,
            ' unlike a missing screen, which gives zero rows; a query error rolls back and ends
            ' the run.
            Dim oTPantallas As DataTable = oTL.Pantallas_Select(oPantalla.Id, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, oTran)
            If oTPantallas Is Nothing Then
                Console.Error2("Error al intentar obtener las pantallas locales - {0}", oTL.MessageError)
                oTL.CancelarTransaccion(oTran)
                Exit Function
            End If

            Try
                ' The number of local rows with this Id picks the path: 1 replaces the screen, 0
                ' inserts it, and more than one is reported as a duplicate and left untouched.
                Select Case oTPantallas.Rows.Count
                    Case 1
                        Dim oP As New Pantalla(oTPantallas.Rows(0))
                        ' Unless fuerzaActualización is set, a local copy modified at the same
                        ' time as the remote one or later wins. Example: local 10:00 against
                        ' remote 09:30 on the same day skips the screen, while remote 10:30
                        ' updates it.
                        If Not fuerzaActualización AndAlso oP.Modificacion >= oPantalla.Modificacion Then
                            Console.Debug3("La pantalla {0} no se actualizará por tener una fecha de modificación más actual en el cliente", oPantalla.Id)
                            Console.Trace4("Última modificación origen: {0} | Última modificación cliente: {1}", oPantalla.Modificacion.ToString("dd/MM/yyyy HH:mm"), oP.Modificacion.ToString("dd/MM/yyyy HH:mm"))
                            ' Only a read has run in this transaction, so committing here just
                            ' closes it.
                            oTL.ConfirmarTransaccion(oTran)
                            Continue For
                        End If

                        ' In modoConsulta the pending update is only reported, and the transaction
                        ' is rolled back, so nothing is written.
                        If Not modoConsulta Then
                            Console.Info2("Actualizando pantalla '{0}' (Id: {1})", oPantalla.Nombre, oPantalla.Id)
                        Else
                            Console.Info2("La pantalla '{0}' (Id: {1}) tiene una actualización pendiente", oPantalla.Nombre, oPantalla.Id)
                            oTL.CancelarTransaccion(oTran)
                            Continue For
                        End If

                        ' The local children are loaded before anything changes, because these
                        ' lists drive the deletes below; each is read by screen Id within the
                        ' transaction.
                        Dim tCampos As List(Of Campo) = Campo.ListaDesdeTabla(oTL.BaseCampos_Select(oPantalla.Id, Nothing, "", Nothing, oTran))
                        Dim tSubs As List(Of SubPantalla) = SubPantalla.ListaDesdeTabla(oTL.SubPantallas_Select(oPantalla.Id, Nothing, "", Nothing, oTran))
                        Dim tImps As List(Of Impresion) = Impresion.ListaDesdeTabla(oTL.Impresiones_Select(oPantalla.Id, Nothing, Nothing, oTran))
                        Dim tBotones As List(Of Boton) = Boton.ListaDesdeTabla(oTL.Botones_Select(oPantalla.Id, Nothing, Nothing, oTran))
                        Dim tGraficos As List(Of Grafico) = Grafico.ListaDesdeTabla(oTL.Graficos_Select(oPantalla.Id, Nothing, Nothing, oTran))
                        Dim tLinks As List(Of Link) = Link.ListaDesdeTabla(oTL.Links_Select(oPantalla.Id, Nothing, Nothing, oTran))

                        ' Settings kept by the client are copied from the local row onto the
                        ' remote object so the update does not overwrite them: Habilitada,
                        ' GrupoId, Orden, ListaBlanca and ListaNegra.
                        oPantalla.Habilitada = oP.Habilitada
                        oPantalla.GrupoId = oP.GrupoId
                        oPantalla.Orden = oP.Orden
                        oPantalla.ListaBlanca = oP.ListaBlanca
                        oPantalla.ListaNegra = oP.ListaNegra
                        ' Modificacion is set to the local clock rather than the remote date. If
                        ' Pantallas_Update stores this value, a later run re-applies the screen
                        ' only when the remote date is later than this moment, or when the update
                        ' is forced.
                        oPantalla.Modificacion = Now
                        oPantalla.Usuario = codigoUsuarioDaz

                        ' A failed screen update rolls back and moves on to the next screen
                        ' instead of ending the run.
                        If Not oTL.Pantallas_Update(oPantalla, oTran) Then
                            Console.Error2("Error al actualizar la pantalla en el cliente - {0}", oTL.MessageError)
                            oTL.CancelarTransaccion(oTran)
                            Continue For
                        End If

                        Console.Info3("Actualizando campos")
                        Console.Info3("Borrando campos locales")
                        ' Each child kind follows the same order: delete the local items, then
                        ' fetch the remote list and insert it, all in the screen's transaction.
                        ' Deleting first leaves only the remote set, plus any kept negative-Id
                        ' items.
                        For Each c As Campo In tCampos
                            ' Items with a negative Id are kept. A missing Id counts as 0 through
                            ' GetValueOrDefault, so it is deleted. Example: local Ids 4, -2 and
                            ' Nothing delete 4 and Nothing and keep -2.
                            If Not c.Id.GetValueOrDefault() < 0 Then
                                Console.Debug3("Borrando campo '{0}'", c.Nombre)
                                ' Deletes signal failure with False. On the first failure the
                                ' transaction is rolled back, and continuar stops the rest of this
                                ' screen's steps, because the transaction no longer exists.
                                If Not oTL.BaseCampos_Delete(c.PantallaId, c.Id, codigoUsuarioDaz, oTran) Then
                                    Console.Error4("Error - {0}", oTL.MessageError)
                                    oTL.CancelarTransaccion(oTran)
                                    continuar = False
                                    Exit For
                                End If
                            End If
                        Next
                        ' Leaves this screen after a rolled-back delete; the same check follows
                        ' every child loop.
                        If Not continuar Then Continue For

                        ' The remote list is fetched only after the deletes succeed, while the
                        ' transaction is still open. If it came back as Nothing, the For Each
                        ' would throw and the Catch below would roll back.
                        Dim tCamposP As List(Of Campo) = Await GetCamposPantallasAsync(oPantalla.Id)
                        Console.Info3("Insertando campos")
                        For Each c As Campo In tCamposP
                            ' Negative-Id remote items are not inserted, matching the delete
                            ' filter. Example: remote Ids 4 and -2 insert only 4, and a local -2
                            ' survives untouched.
                            If Not c.Id.GetValueOrDefault() < 0 Then
                                Console.Debug3("Insertando campo '{0}'", c.Nombre)
                                c.Usuario = codigoUsuarioDaz
                                ' Insert methods signal failure by returning Nothing, unlike the
                                ' delete methods, which return False.
                                If oTL.BaseCampos_Insert(c, oTran) Is Nothing Then
                                    Console.Error4("Error - {0}", oTL.MessageError)
                                    oTL.CancelarTransaccion(oTran)
                                    continuar = False
                                    Exit For
                                End If
                            End If
                        Next
                        If Not continuar Then Continue For

                        ' Sub-screens follow the same delete-then-insert cycle, keyed by
                        ' PantallaId and Id and stamped with codigoUsuarioDaz.
                        Console.Info3("Actualizando subpantallas")
                        Console.Info3("Borrando subpantallas locales")
                        For Each sp As SubPantalla In tSubs
                            If Not sp.Id.GetValueOrDefault() < 0 Then
                                Console.Debug3("Borrando subpantalla '{0}'", sp.Nombre)
                                If Not oTL.SubPantallas_Delete(sp.PantallaId, sp.Id, codigoUsuarioDaz, oTran) Then
                                    Console.Error4("Error - {0}", oTL.MessageError)
                                    oTL.CancelarTransaccion(oTran)
                                    continuar = False
                                    Exit For
                                End If
                            End If
                        Next
                        If Not continuar Then Continue For

                        ' Sub-screens are fetched from the remote only after every local
                        ' sub-screen with a non-negative Id has been deleted.
                        Dim tSubsP As List(Of SubPantalla) = Await GetSubPantallasPantallasAsync(oPantalla.Id)
                        Console.Info3("Insertando subpantallas")
                        For Each sp As SubPantalla In tSubsP
                            If Not sp.Id.GetValueOrDefault() < 0 Then
                                Console.Debug3("Insertando subpantalla '{0}'", sp.Nombre)
                                sp.Usuario = codigoUsuarioDaz
                                If oTL.SubPantallas_Insert(sp, oTran) Is Nothing Then
                                    Console.Error4("Error - {0}", oTL.MessageError)
                                    oTL.CancelarTransaccion(oTran)
                                    continuar = False
                                    Exit For
                                End If
                            End If
                        Next
                        If Not continuar Then Continue For

                        ' Prints repeat the cycle; a failure here also undoes the fields and
                        ' sub-screens already replaced, because they share the transaction.
                        Console.Info3("Actualizando impresiones")
                        Console.Info3("Borrando impresiones locales")
                        For Each imp As Impresion In tImps
                            If Not imp.Id.GetValueOrDefault() < 0 Then
                                Console.Debug3("Borrando impresión '{0}'", imp.Nombre)
                                If Not oTL.Impresiones_Delete(imp.PantallaId, imp.Id, codigoUsuarioDaz, oTran) Then
                                    Console.Error4("Error - {0}", oTL.MessageError)
                                    oTL.CancelarTransaccion(oTran)
                                    continuar = False
                                    Exit For
                                End If
                            End If
                        Next
                        If Not continuar Then Continue For

                        Dim tImpsP As List(Of Impresion) = Await GetImpresionesPantallasAsync(oPantalla.Id)
                        Console.Info3("Insertando impresiones")
                        For Each imp As Impresion In tImpsP
                            If Not imp.Id.GetValueOrDefault() < 0 Then
                                Console.Debug3("Insertando impresión '{0}'", imp.Nombre)
                                imp.Usuario = codigoUsuarioDaz
                                If oTL.Impresiones_Insert(imp, oTran) Is Nothing Then
                                    Console.Error4("Error - {0}", oTL.MessageError)
                                    oTL.CancelarTransaccion(oTran)
                                    continuar = False
                                    Exit For
                                End If
                            End If
                        Next
                        If Not continuar Then Continue For

                        ' Buttons repeat the cycle with the same negative-Id exemption.
                        Console.Info3("Actualizando botones")
                        Console.Info3("Borrando botones locales")
                        For Each bot As Boton In tBotones
                            If Not bot.Id.GetValueOrDefault() < 0 Then
                                Console.Debug3("Borrando botón '{0}'", bot.Nombre)
                                If Not oTL.Botones_Delete(bot.PantallaId, bot.Id, codigoUsuarioDaz, oTran) Then
                                    Console.Error4("Error - {0}", oTL.MessageError)
                                    oTL.CancelarTransaccion(oTran)
                                    continuar = False
                                    Exit For
                                End If
                            End If
                        Next
                        If Not continuar Then Continue For

                        Dim tBotonesP As List(Of Boton) = Await GetBotonesPantallasAsync(oPantalla.Id)
                        Console.Info3("Insertando botones")
                        For Each bot As Boton In tBotonesP
                            If Not bot.Id.GetValueOrDefault() < 0 Then
                                Console.Debug3("Insertando botón '{0}'", bot.Nombre)
                                bot.Usuario = codigoUsuarioDaz
                                If oTL.Botones_Insert(bot, oTran) Is Nothing Then
                                    Console.Error4("Error - {0}", oTL.MessageError)
                                    oTL.CancelarTransaccion(oTran)
                                    continuar = False
                                    Exit For
                                End If
                            End If
                        Next
                        If Not continuar Then Continue For

                        ' Charts repeat the cycle; the remote charts are fetched only after the
                        ' local deletes succeed.
                        Console.Info3("Actualizando graficos")
                        Console.Info3("Borrando graficos locales")
                        For Each gr As Grafico In tGraficos
                            If Not gr.Id.GetValueOrDefault() < 0 Then
                                Console.Debug3("Borrando grafico '{0}'", gr.Nombre)
                                If Not oTL.Graficos_Delete(gr.PantallaId, gr.Id, codigoUsuarioDaz, oTran) Then
                                    Console.Error4("Error - {0}", oTL.MessageError)
                                    oTL.CancelarTransaccion(oTran)
                                    continuar = False
                                    Exit For
                                End If
                            End If
                        Next
                        If Not continuar Then Continue For

                        Dim tGraficosP As List(Of Grafico) = Await GetGraficosPantallasAsync(oPantalla.Id)
                        Console.Info3("Insertando graficos")
                        For Each gr As Grafico In tGraficosP
                            If Not gr.Id.GetValueOrDefault() < 0 Then
                                Console.Debug3("Insertando grafico '{0}'", gr.Nombre)
                                gr.Usuario = codigoUsuarioDaz
                                If oTL.Graficos_Insert(gr, oTran) Is Nothing Then
                                    Console.Error4("Error - {0}", oTL.MessageError)
                                    oTL.CancelarTransaccion(oTran)
                                    continuar = False
                                    Exit For
                                End If
                            End If
                        Next
                        If Not continuar Then Continue For

                        ' Links are the last child kind; once they succeed, nothing remains but
                        ' the commit.
                        Console.Info3("Actualizando links")
                        Console.Info3("Borrando links locales")
                        For Each ln As Link In tLinks
                            If Not ln.Id.GetValueOrDefault() < 0 Then
                                Console.Debug3("Borrando botón '{0}'", ln.Nombre)
                                If Not oTL.Links_Delete(ln.PantallaId, ln.Id, codigoUsuarioDaz, oTran) Then
                                    Console.Error4("Error - {0}", oTL.MessageError)
                                    oTL.CancelarTransaccion(oTran)
                                    continuar = False
                                    Exit For
                                End If
                            End If
                        Next
                        If Not continuar Then Continue For

                        Dim tLinksP As List(Of Link) = Await GetLinksPantallasAsync(oPantalla.Id)
                        Console.Info3("Insertando links")
                        For Each ln As Link In tLinksP
                            If Not ln.Id.GetValueOrDefault() < 0 Then
                                Console.Debug3("Insertando botón '{0}'", ln.Nombre)
                                ln.Usuario = codigoUsuarioDaz
                                If oTL.Links_Insert(ln, oTran) Is Nothing Then
                                    Console.Error4("Error - {0}", oTL.MessageError)
                                    oTL.CancelarTransaccion(oTran)
                                    continuar = False
                                    Exit For
                                End If
                            End If
                        Next
                        If Not continuar Then Continue For

                        ' Reached only when the screen update and all six child kinds succeeded,
                        ' so the replacement becomes visible as a whole.
                        oTL.ConfirmarTransaccion(oTran)
                        Console.Success2("Pantalla '{0}' ({1}) actualizada correctamente", oPantalla.Nombre, oPantalla.Id)
                    ' No local row: the screen is new to the client.
                    Case 0
                        If Not modoConsulta Then
                            Console.Info2("Insertando pantalla nueva '{0}' (Id: {1})", oPantalla.Nombre, oPantalla.Id)
                        Else
                            ' In modoConsulta the missing screen is only reported and nothing is
                            ' written.
                            Console.Info2("La pantalla '{0}' (Id: {1}) no existe en el cliente", oPantalla.Nombre, oPantalla.Id)
                            oTL.CancelarTransaccion(oTran)
                            Continue For
                        End If

                        ' New screens take the install time from the local clock and always get
                        ' GrupoId 9999, whatever the remote value is.
                        oPantalla.Instalacion = Now
                        oPantalla.GrupoId = 9999
                        oPantalla.Usuario = codigoUsuarioDaz

                        ' Insert failure is signalled by Nothing; the screen is rolled back and
                        ' the next one is processed.
                        If oTL.Pantallas_Insert(oPantalla, False, oTran) Is Nothing Then
                            Console.Error2("Error al insertar la pantalla en el cliente - {0}", oTL.MessageError)
                            oTL.CancelarTransaccion(oTran)
                            Continue For
                        End If

                        ' A new screen has no local children, so there are no deletes. This path
                        ' also has no negative-Id filter, so every remote item is inserted: remote
                        ' Ids 4 and -2 insert both.
                        Dim tCamposP As List(Of Campo) = Await GetCamposPantallasAsync(oPantalla.Id)
                        Console.Info3("Insertando campos")
                        For Each c As Campo In tCamposP
                            Console.Debug4("Insertando campo '{0}'", c.Nombre)
                            c.Usuario = codigoUsuarioDaz
                            If oTL.BaseCampos_Insert(c, oTran) Is Nothing Then
                                Console.Error4("Error - {0}", oTL.MessageError)
                                oTL.CancelarTransaccion(oTran)
                                continuar = False
                                Exit For
                            End If
                        Next
                        If Not continuar Then Continue For

                        ' Sub-screens for the new screen, inserted under the same failure rule as
                        ' the fields.
                        Dim tSubsP As List(Of SubPantalla) = Await GetSubPantallasPantallasAsync(oPantalla.Id)
                        Console.Info3("Insertando subpantallas")
                        For Each sp As SubPantalla In tSubsP
                            Console.Debug3("Insertando total '{0}'", sp.Nombre)
                            sp.Usuario = codigoUsuarioDaz
                            If oTL.SubPantallas_Insert(sp, oTran) Is Nothing Then
                                Console.Error4("Error - {0}", oTL.MessageError)
                                oTL.CancelarTransaccion(oTran)
                                continuar = False
                                Exit For
                            End If
                        Next
                        If Not continuar Then Continue For

                        ' Prints for the new screen; a failure rolls back the screen row and
                        ' everything inserted so far.
                        Dim tImpsP As List(Of Impresion) = Await GetImpresionesPantallasAsync(oPantalla.Id)
                        Console.Info3("Insertando impresiones")
                        For Each imp As Impresion In tImpsP
                            Console.Debug3("Insertando impresion '{0}'", imp.Nombre)
                            imp.Usuario = codigoUsuarioDaz
                            If oTL.Impresiones_Insert(imp, oTran) Is Nothing Then
                                Console.Error4("Error - {0}", oTL.MessageError)
                                oTL.CancelarTransaccion(oTran)
                                continuar = False
                                Exit For
                            End If
                        Next
                        If Not continuar Then Continue For

                        ' Buttons for the new screen, stamped with codigoUsuarioDaz like every
                        ' other inserted item.
                        Dim tBotonesP As List(Of Boton) = Await GetBotonesPantallasAsync(oPantalla.Id)
                        Console.Info3("Insertando botones")
                        For Each bot As Boton In tBotonesP
                            Console.Debug3("Insertando botón '{0}'", bot.Nombre)
                            bot.Usuario = codigoUsuarioDaz
                            If oTL.Botones_Insert(bot, oTran) Is Nothing Then
                                Console.Error4("Error - {0}", oTL.MessageError)
                                oTL.CancelarTransaccion(oTran)
                                continuar = False
                                Exit For
                            End If
                        Next
                        If Not continuar Then Continue For

                        ' Charts for the new screen, fetched only after the buttons have been
                        ' inserted.
                        Dim tGraficosP As List(Of Grafico) = Await GetGraficosPantallasAsync(oPantalla.Id)
                        Console.Info3("Insertando gráficos")
                        For Each gr As Grafico In tGraficosP
                            Console.Debug4("Insertando gráfico '{0}'", gr.Nombre)
                            gr.Usuario = codigoUsuarioDaz
                            If oTL.Graficos_Insert(gr, oTran) Is Nothing Then
                                Console.Error4("Error - {0}", oTL.MessageError)
                                oTL.CancelarTransaccion(oTran)
                                continuar = False
                                Exit For
                            End If
                        Next
                        If Not continuar Then Continue For

                        ' Links come last; their success leads straight to the commit.
                        Dim tLinksP As List(Of Link) = Await GetLinksPantallasAsync(oPantalla.Id)
                        Console.Info3("Insertando links")
                        For Each ln As Link In tLinksP
                            Console.Debug3("Insertando link '{0}'", ln.Nombre)
                            ln.Usuario = codigoUsuarioDaz
                            If oTL.Links_Insert(ln, oTran) Is Nothing Then
                                Console.Error4("Error - {0}", oTL.MessageError)
                                oTL.CancelarTransaccion(oTran)
                                continuar = False
                                Exit For
                            End If
                        Next
                        If Not continuar Then Continue For

                        ' The screen row and all its children become visible together.
                        oTL.ConfirmarTransaccion(oTran)
                        Console.Success2("Pantalla '{0} ({1})' insertada correctamente", oPantalla.Nombre, oPantalla.Id)
                    Case Else
                        ' Duplicate local rows are neither updated nor deleted; the screen is only
                        ' reported, and its transaction is rolled back.
                        Console.Error2("La pantalla '{0}' ({1}) existe más de una vez en el cliente", oPantalla.Nombre, oPantalla.Id)
                        oTL.CancelarTransaccion(oTran)
                End Select
            Catch ex As Exception
                ' Any exception in a screen's steps, including one thrown by a remote fetch, rolls
                ' back that screen only, and the loop goes on with the next one.
                Console.Error2("Error inesperado actualizando una pantalla - {0}", ex.Message)
                oTL.CancelarTransaccion(oTran)
            End Try
        Next

        ' When correMigracion is set, the migration runs after the screen loop, whether or not
        ' individual screens failed.
        If correMigracion Then
            Console.Info("Corriendo migración de pantallas particulares")
            ' The migration gets its own transaction, separate from every screen's, so its failure
            ' undoes only the migration.
            Dim oTran As SqlClient.SqlTransaction = oTL.EmpezarTransaccion(IsolationLevel.ReadCommitted)
            ' MigrarV2 reports failure with False; the error is logged from oTL.MessageError and
            ' the migration's changes are rolled back.
            If Not oTL.MigrarV2(oTran) Then
                Console.Error2("Error al ejecutar la migración - {0}", oTL.MessageError)
                oTL.CancelarTransaccion(oTran)
            Else
                oTL.ConfirmarTransaccion(oTran)
                Console.Success2("Migración finalizada correctamente")
            End If
        End If
    End Function

End Module
