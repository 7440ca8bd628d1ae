' Copies PRG and pre-process records fetched asynchronously from a source into the local database
' reached through the given SqlConnection. Each routine looks up every incoming record locally by
' its key, opens one local transaction per record, and branches on the number of matching rows:
' none inserts, one updates, more than one is logged as an error and the transaction is cancelled.
' When modoConsulta is set, pending inserts and updates are only reported, and the transaction is
' cancelled before anything is written. Because each record has its own transaction, a failure
' does not undo records already committed. Failures are detected by reading the logic object's
' MessageError after each call, not by catching exceptions.
Imports System.Data.SqlClient
Imports System.Threading
Imports WINDAZ4
Imports WINDAZ4.ZenraRa
Imports WINDAZ4.ZenraRa2

Partial Module Main

    ''' <summary>
    ''' Syncs PRGs matched by system and process, keeping the local enablement flag and company on
    ''' updates so that only the remaining fields come from the source.
    ''' </summary>
    Private Async Function ActualizarPrgs(ByVal oCon As SqlConnection) As Threading.Tasks.Task
        Dim oLogicaLocal As New PRGsLogica
        oLogicaLocal.InicializarC(oCon)

        Console.Info("Inicio de actualización de PRGs")

        ' A Nothing result from GetPRGsAsync becomes an empty list, so the loop simply runs zero
        ' times.
        For Each oPrg In If(Await GetPRGsAsync(), New List(Of Prg))
            Console.Trace2("Analizando PRG {0} - '{1}'", oPrg.P_SISTEMA, oPrg.P_PROCESO)

            ' The lookup's outcome is judged only by MessageError, so a failed lookup skips this
            ' PRG before any transaction is opened.
            Dim dtPrgsLocales = oLogicaLocal.PRGsTraerPorSistemaProceso(oPrg.P_SISTEMA, oPrg.P_PROCESO)
            If String.IsNullOrEmpty(oLogicaLocal.MessageError) Then
                ' The transaction is opened before branching, so every branch below must end it
                ' with ConfirmarTransaccion or CancelarTransaccion.
                Dim oTransLocal = oLogicaLocal.EmpezarTransaccion()
                Select Case dtPrgsLocales.Rows.Count
                    Case 0
                        If Not modoConsulta Then
                            Console.Info2("Insertando PRG nuevo '{0}' - {1}", oPrg.P_SISTEMA, oPrg.P_PROCESO)
                        Else
                            Console.Info("El PRG '{0}' - {1} no existe en el cliente", oPrg.P_SISTEMA, oPrg.P_PROCESO)
                            ' Query mode only reports, ends the transaction without writing anything
                            ' and moves on to the next PRG.
                            oLogicaLocal.CancelarTransaccion(oTransLocal)
                            Continue For
                        End If

                        'El PRG es nuevo en el cliente... se agrega deshabilitado y sin empresa asignada
                        oPrg.P_HABILITA = False
                        oPrg.P_ID_EMP = Nothing 'Para que se "corte" la relación con el cliente
                        ' The PRG object is sent with the flag and company just cleared, so the
                        ' new local row starts disabled and unlinked.
                        If oLogicaLocal.PRGsAgregar(oPrg, oTransLocal) Then
                            oLogicaLocal.ConfirmarTransaccion(oTransLocal)
                            Console.Success2("PRG '{0}' - {1} insertado correctamente", oPrg.P_SISTEMA, oPrg.P_PROCESO)
                        Else
                            Console.Error2("Error al insertar el PRG en el cliente - {0}", oLogicaLocal.MessageError)
                            oLogicaLocal.CancelarTransaccion(oTransLocal)
                        End If
                    Case 1
                        '... tiene distintos datos ... se actualiza
                        If Not modoConsulta Then
                            Console.Info2("Actualizando PRG '{0}' - {1}", oPrg.P_SISTEMA, oPrg.P_PROCESO)
                        Else
                            Console.Info("El PRG '{0}' - {1} tiene una actualización pendiente", oPrg.P_SISTEMA, oPrg.P_PROCESO)
                            oLogicaLocal.CancelarTransaccion(oTransLocal)
                            Continue For
                        End If

                        ' Carrying the local RECNO into the incoming object ties the edit to the
                        ' existing local row.
                        oPrg.RECNO = dtPrgsLocales.Rows(0)("RECNO")

                        'Dejamos de sincronizar la habiliatación
                        oPrg.P_HABILITA = CBool(dtPrgsLocales.Rows(0)("P_HABILITA"))

                        'Mantener la empresa registrada
                        If IsDBNull(dtPrgsLocales.Rows(0)("P_ID_EMP")) Then
                            ' A database null is stored as Nothing rather than as DBNull, so a
                            ' record with no company keeps having none after the edit.
                            oPrg.P_ID_EMP = Nothing
                        Else
                            oPrg.P_ID_EMP = dtPrgsLocales.Rows(0)("P_ID_EMP")
                        End If

                        ' The edit commits only on success; on failure the transaction is
                        ' cancelled and the local row is left as it was.
                        If oLogicaLocal.PRGsEditar(oPrg, oTransLocal) Then
                            oLogicaLocal.ConfirmarTransaccion(oTransLocal)
                            Console.Success2("PRG '{0}' - {1} actualizado correctamente", oPrg.P_SISTEMA, oPrg.P_PROCESO)
                        Else
                            Console.Error2("Error al actualizar el Proyecto en el cliente - {0}", oLogicaLocal.MessageError)
                            oLogicaLocal.CancelarTransaccion(oTransLocal)
                        End If
                    ' Duplicate local rows make the target ambiguous, so nothing is written and
                    ' the transaction is cancelled.
                    Case Else
                        Console.Error2("El PRG '{0}' - {1} existe más de una vez en el cliente", oPrg.P_SISTEMA, oPrg.P_PROCESO)
                        oLogicaLocal.CancelarTransaccion(oTransLocal)
                End Select
            Else
                ' No transaction exists on this path, so there is nothing to cancel.
                Console.Error2("Error al intentar obtener los PRGs locales - {0}", oLogicaLocal.MessageError)
            End If
        Next
    End Function

    ''' <summary>
    ''' Syncs pre-processes by Id, but unlike PRGs an existing row is replaced only when the source
    ''' is newer or a forced update is requested.
    ''' </summary>
    Private Async Function ActualizarPreProcesos(ByVal oCon As SqlConnection) As Threading.Tasks.Task
        Dim oLogicaLocal As New ZenraRaLogica
        oLogicaLocal.InicializarC(oCon)

        Console.Info("Inicio de actualización de PreProcesos")
        For Each oPreProc In If(Await GetPreProcesosAsync(), New List(Of ZenraRa2.PreProceso))
            ' Id is nullable, so the comparison can yield Nothing, which GetValueOrDefault turns
            ' into False. An Id of -3 is skipped, while an Id with no value or a value of 5 is
            ' processed.
            If Not (oPreProc.Id < 0).GetValueOrDefault() Then
                Console.Trace2("Analizando PreProceso {0} ({1})", oPreProc.Nombre, oPreProc.Id)
                ' As with PRGs, a failed lookup is detected through MessageError and skips the
                ' record without opening a transaction.
                Dim dtPreProcesosLocales = oLogicaLocal.PreProcesos_Select(oPreProc.Id)
                If String.IsNullOrEmpty(oLogicaLocal.MessageError) Then
                    Dim oTransLocal = oLogicaLocal.EmpezarTransaccion()
                    Select Case dtPreProcesosLocales.Rows.Count
                        Case 0
                            If Not modoConsulta Then
                                Console.Info2("Insertando PreProceso nuevo '{0}' (Id: {1})", oPreProc.Nombre, oPreProc.Id)
                            Else
                                Console.Info2("El PreProceso '{0}' (Id: {1}) no existe en el cliente", oPreProc.Nombre, oPreProc.Id)
                                oLogicaLocal.CancelarTransaccion(oTransLocal)
                                Continue For
                            End If

                            ' A Nothing result from the insert means failure; any other result
                            ' commits the new row.
                            If oLogicaLocal.PreProcesos_Insert(oPreProc, False, oTransLocal) IsNot Nothing Then
                                oLogicaLocal.ConfirmarTransaccion(oTransLocal)
                                Console.Success2("PreProceso '{0}' (Id: {1}) insertado correctamente", oPreProc.Nombre, oPreProc.Id)
                            Else
                                Console.Error2("Error al insertar el PreProceso en el cliente - {0}", oLogicaLocal.MessageError)
                                oLogicaLocal.CancelarTransaccion(oTransLocal)
                            End If
                        Case 1
                            ' The local row is wrapped in a PreProceso so that its Modificacion
                            ' can be compared with the source.
                            Dim oPreProcLocal = New PreProceso(dtPreProcesosLocales.Rows(0))

                            'Si las fechas de la última modificación del origen es más actual que la actualización local, entonces actualizar
                            If fuerzaActualización OrElse oPreProcLocal.Modificacion < oPreProc.Modificacion Then
                                ' Because the comparison is strict, equal modification times do
                                ' not trigger an update unless fuerzaActualización is set.
                                If Not modoConsulta Then
                                    Console.Info2("Actualizando PreProceso '{0}' (Id: {1})", oPreProc.Nombre, oPreProc.Id)
                                Else
                                    Console.Info2("El PreProceso '{0}' (Id: {1}) tiene una actualización pendiente", oPreProc.Nombre, oPreProc.Id)
                                    oLogicaLocal.CancelarTransaccion(oTransLocal)
                                    Continue For
                                End If

                                '... tiene distintos datos ... se actualiza
                                If oLogicaLocal.PreProcesos_Update(oPreProc, oTransLocal) Then
                                    oLogicaLocal.ConfirmarTransaccion(oTransLocal)
                                    Console.Success2("PreProceso {0} ({1}) actualizado correctamente", oPreProc.Nombre, oPreProc.Id)
                                Else
                                    Console.Error2("Error al actualizar el PreProceso en el cliente - {0}", oLogicaLocal.MessageError)
                                    oLogicaLocal.CancelarTransaccion(oTransLocal)
                                End If
                            Else
                                Console.Debug3("El pre-proceso no se actualizará por tener una fecha de modificación más actual en el cliente")
                                ' Both times are logged to the minute, so two values that differ
                                ' only in seconds print the same.
                                Console.Trace4("Última modificación origen: {0} | Última modificación cliente: {1}", oPreProc.Modificacion.ToString("dd/MM/yyyy HH:mm"), oPreProcLocal.Modificacion.ToString("dd/MM/yyyy HH:mm"))
                                ' Nothing was written, but the transaction is still confirmed so
                                ' it is closed before the next record.
                                oLogicaLocal.ConfirmarTransaccion(oTransLocal)
                            End If
                        Case Else
                            ' More than one local row with the same Id is ambiguous, so the record
                            ' is skipped and its transaction cancelled.
                            Console.Error2("El PreProceso {0} ({1}) existe más de una vez en el cliente", oPreProc.Nombre, oPreProc.Id)
                            oLogicaLocal.CancelarTransaccion(oTransLocal)
                    End Select
                Else
                    Console.Error2("Error al intentar obtener los PreProcesos locales - {0}", oLogicaLocal.MessageError)
                End If
            End If
        Next

    End Function

End Module
