' Updates a local installation from a remote API, run as a console program. Run parses the
' command-line switches into locals and module fields, then blocks on Proceso. Proceso loads a
' configuration file, points database logging at the configured SQL Server and opens a connection.
' It then resolves the user code and logs into the API, and runs the screen, project and program
' updates in a fixed order before an optional external backup. Failures are reported through
' Environment.ExitCode instead of exceptions, so each step returns early and leaves the remaining
' steps unrun.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Net.Http.Headers
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports NLog
Imports NLog.Layouts
Imports NLog.Targets
Imports WINDAZ4
Imports WINDAZ4.Configuraciones
Imports WINDAZ4.Controles
Imports WINDAZ4.Controles.Formularios
Imports WINDAZ4.My.Resources
Imports WINDAZ4.ZenraRa2
Imports WINDAZ4.Usuarios

Partial Module Main
    ''' <summary>
    ''' Shared console writer used by every routine here. Its Error, Info and Debug methods take a
    ''' format string plus arguments, so literal braces in messages must be doubled.
    ''' </summary>
    Dim Console As New CustomConsole With {.EscribeNivel = False, .UsaColores = Enums.ColoresConsola.Automático}
    ''' <summary>
    ''' One client for the whole run. Proceso sets its BaseAddress and Accept header before
    ''' LogearEnAPI, so any call made before that has no base address.
    ''' </summary>
    Dim httpClient As New HttpClient
    Dim token As String = String.Empty
    Dim user As New Usuario("renrovan", "<PASSWORD>")

    Dim fechaDesde As DateTime = DateTime.MinValue
    ''' <summary>
    ''' When True, LeerIni writes errors to the console instead of opening dialogs, for runs with no
    ''' user present.
    ''' </summary>
    Dim silenciosa As Boolean = False
    ''' <summary>
    ''' Filled by Proceso from the user lookup and written into the Usuario column of any group that
    ''' ActualizarGrupos inserts. It must be set before ActualizarGrupos runs.
    ''' </summary>
    Dim codigoUsuarioDaz As Integer? = Nothing
    Dim fuerzaActualización As Boolean = False
    Dim correBackup As Boolean = True
    Dim ejecutadoPorLauncher As Boolean = False
    Dim mantenerAbierto As Boolean = False
    Dim correMigracion As Boolean = False
    Dim modoConsulta As Boolean = False
    ''' <summary>
    ''' Windows Forms dialogs opened from LeerIni need a single-threaded apartment.
    ''' </summary>
    <STAThread>
    Sub Run()
        Console.Presentacion("RENROVAN - Actualizador ZenraRa", "Actualizador ZenraRa", 150, 40, 150, 10000, 80)

        Dim vars As String() = System.Environment.GetCommandLineArgs()

        Dim actualizarPRGS As Boolean = True
        Dim actualizarPantallas As Boolean = True
        Dim actualizarProyectos As Boolean = True
        Dim idActualizar As Integer? = Nothing

        ' Index 0 of GetCommandLineArgs is the executable path, so parsing starts at 1.
        For x As Integer = 1 To vars.Count - 1
            ' Replacing "/" with "-" and lower-casing makes "/D", "-d" and "-D" the same switch.
            Select Case vars(x).Replace("/", "-").ToLower
                Case "-d", "-debug"
                    Console.NivelLog = LogLevel.Debug
                Case "-t", "-trace"
                    Console.NivelLog = LogLevel.Trace
                ' The three scope switches overwrite all three flags, so the last one wins. For
                ' example, "-pant -prg" leaves only the program update enabled. With no scope
                ' switch, all three updates run.
                Case "-proy"
                    actualizarPRGS = False
                    actualizarPantallas = False
                    actualizarProyectos = True
                Case "-pant"
                    actualizarPRGS = False
                    actualizarPantallas = True
                    actualizarProyectos = False
                Case "-prg"
                    actualizarPRGS = True
                    actualizarPantallas = False
                    actualizarProyectos = False
                ' The next argument is consumed only when it is numeric. With "-id 15" the id is
                ' 15 and x skips past "15". With "-id abc" nothing is consumed, and "abc" is
                ' parsed next as an unknown switch, which ends the program.
                Case "-id"
                    If vars.Length > x + 1 AndAlso IsNumeric(vars(x + 1)) Then
                        idActualizar = CInt(vars(x + 1))
                        x += 1
                    End If
                Case "-c", "-consulta"
                    modoConsulta = True
                Case "-stop"
                    Console.ModoStop = True
                Case "-f", "-force"
                    fuerzaActualización = True
                Case "-nb", "-noback"
                    correBackup = False
                Case "-migracion"
                    correMigracion = True
                Case "-launcher"
                    ejecutadoPorLauncher = True
                Case "-keepopen"
                    mantenerAbierto = True
                ' Help prints and exits at once, so switches after it are never read and no update
                ' runs.
                Case "-h", "-help", "-?"
                    Console.WriteLine("Uso de la aplicación: ZenraRa.Updater.exe [opciones]")
                    Console.WriteLine("-d,  -debug        Inicia la aplicación en modo debug (solo consola)")
                    Console.WriteLine("-t,  -trace        Inicia la aplicación en modo trace (solo consola)")
                    Console.WriteLine("-pant              Actualiza solamente las Pantalas (ZenraRa2)")
                    Console.WriteLine("-proy              Actualiza solamente los Proyectos (ZenraRa2)")
                    Console.WriteLine("-id [xxx]          Actualiza solamente el id indicado")
                    Console.WriteLine("-stop              Agrega stops después de cada mensaje 'Correcto' o 'Error'")
                    Console.WriteLine("-migracion         Además de las actualizaciones corre la migración de información desde las tablas v1 a v2")
                    Console.WriteLine("-f   -force        Fuerza la actualización de los items por más que las fechas de modificación no sean más actuales")
                    Console.WriteLine("-nb  -noback       Indica no correr el proceso de backups de definiciones específicas de la empresa")
                    Console.WriteLine("-h,  -help, -?     Muestra esta ayuda")
                    Environment.Exit(ExitCodes.OK)
                ' Any unknown argument stops the program before the configuration is read or the
                ' database is touched.
                Case Else
                    Console.Error("El parámetro {0} ingresado no es válido", vars(x))
                    Environment.Exit(ExitCodes.ParametroInvalido)
            End Select
        Next

        ' Run is synchronous. GetAwaiter().GetResult() blocks until Proceso completes and rethrows
        ' its exception unwrapped, not inside an AggregateException.
        Proceso(actualizarPRGS, actualizarPantallas, actualizarProyectos, idActualizar).GetAwaiter.GetResult()

        Console.Success("Actualización finalizada" & Environment.NewLine)
        ' The window waits for Enter when started by the launcher without -stop, or whenever
        ' -keepopen was given.
        If (Not Console.ModoStop AndAlso ejecutadoPorLauncher) OrElse mantenerAbierto Then Console.ReadEnter()

    End Sub
    ''' <summary>
    ''' Makes sure the three fixed groups 9999, 9990 and 9991 exist, inside one ReadCommitted
    ''' transaction. A failed insert rolls back the inserts already made in this call, sets exit
    ''' code 1 and returns False. Proceso then skips the pre-process and screen updates.
    ''' </summary>
    Private Function ActualizarGrupos(oCon As SqlConnection) As Boolean

        Dim oLogica As New ZenraRa2.ZenraRaLogica()
        oLogica.InicializarC(oCon)

        Dim oTran = oLogica.EmpezarTransaccion(IsolationLevel.ReadCommitted)

        Try
            Console.Info("Verificando grupos")
            ' In query mode nothing is inserted even when the group is missing. The transaction is
            ' still committed below, with no changes.
            If oLogica.Grupos_Select(9999, Nothing, Nothing, Nothing, Nothing, oTran).Rows.Count = 0 AndAlso Not modoConsulta Then
                Console.Debug2("No existe el grupo 'Novedades' (9999)")
                Console.Info2("Insertando grupo 'Novedades'")
                ' Grupos_Insert signals failure by returning Nothing, with the reason left in
                ' MessageError.
                If oLogica.Grupos_Insert(New Grupo With {.Id = 9999, .Descripcion = "Novedades", .Modificacion = New DateTime(2019, 1, 1), .Usuario = codigoUsuarioDaz}, oTran) Is Nothing Then
                    Console.Error2(oLogica.MessageError)
                    oLogica.CancelarTransaccion(oTran)
                    Environment.ExitCode = 1
                    Return False
                End If
            End If

            If oLogica.Grupos_Select(9990, Nothing, Nothing, Nothing, Nothing, oTran).Rows.Count = 0 AndAlso Not modoConsulta Then
                Console.Debug2("No existe el grupo 'Descartados' (9990)")
                Console.Info2("Insertando grupo 'Descartados'")
                If oLogica.Grupos_Insert(New Grupo With {.Id = 9990, .Descripcion = "Descartados", .Modificacion = New DateTime(2019, 1, 1), .Usuario = codigoUsuarioDaz}, oTran) Is Nothing Then
                    Console.Error2(oLogica.MessageError)
                    oLogica.CancelarTransaccion(oTran)
                    Environment.ExitCode = 1
                    Return False
                End If
            End If

            If oLogica.Grupos_Select(9991, Nothing, Nothing, Nothing, Nothing, oTran).Rows.Count = 0 AndAlso Not modoConsulta Then
                Console.Debug2("No existe el grupo 'Originales RENROVAN' (9991)")
                Console.Info2("Insertando grupo 'Originales RENROVAN'")
                If oLogica.Grupos_Insert(New Grupo With {.Id = 9991, .Descripcion = "Originales RENROVAN", .Modificacion = New DateTime(2019, 1, 1), .Usuario = codigoUsuarioDaz}, oTran) Is Nothing Then
                    Console.Error2(oLogica.MessageError)
                    oLogica.CancelarTransaccion(oTran)
                    Environment.ExitCode = 1
                    Return False
                End If
            End If

            ' Reached only when every group already existed or was inserted. Committing here makes
            ' all three inserts visible together.
            oLogica.ConfirmarTransaccion(oTran)
            Console.Success("Grupos verificados correctamente")

            Return True
        Catch ex As Exception
            Console.Error("Error fatal")
            ' Exception text can contain braces, which the console would read as format
            ' placeholders. Doubling them prints them literally.
            Console.Error(ex.Message.Replace("{", "{{").Replace("}", "}}"))
            Console.Error(ex.StackTrace.Replace("{", "{{").Replace("}", "}}"))
            oLogica.CancelarTransaccion(oTran)
            Environment.ExitCode = 1
        End Try

        ' Reached only after the Catch block, since every successful path has already returned.
        Return False

    End Function
    ''' <summary>
    ''' Picks one configuration file from the executable's folder and loads it. The outcome depends
    ''' on how many files match: none, one or several. On any cancel or failure it sets ExitCode and
    ''' returns False, and Proceso then does nothing.
    ''' </summary>
    Private Function LeerIni() As Boolean

        Dim iniSeleccionado As String = String.Empty

        ' Only the top level of the executable's own folder is searched, never subfolders or the
        ' working directory.
        Dim archivos As List(Of String) = Directory.GetFiles(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), "RENROVAN*.dat", SearchOption.TopDirectoryOnly).ToList

        Select Case archivos.Count
            Case 0
                If silenciosa Then
                    Console.Error("No se ha encontrado un DAT válido para la aplicación")
                    Environment.ExitCode = ExitCodes.DatINI
                    Return False
                Else
                    ' With no file found, an interactive run offers three choices: create a new
                    ' file, import an existing one, or cancel. Any other answer is treated as
                    ' cancel.
                    Dim respuesta As RenrovanDialogResult = RenrovanMessagebox.Show("No se ha encontrado ningún archivo de configuración válido en la carpeta de instalación", "", RenrovanMessageBoxButtons.CrearImportarCancelar, MessageBoxIcon.Question)
                    Select Case respuesta
                        Case RenrovanDialogResult.Crear
                            Dim ofrmCrear As New frmCreateIni
                            If ofrmCrear.ShowDialog = Windows.Forms.DialogResult.OK Then
                                iniSeleccionado = ofrmCrear.Ini
                            Else
                                Environment.ExitCode = ExitCodes.Cancelado
                                Return False
                            End If
                        Case RenrovanDialogResult.Importar
                            Dim importar As New OpenFileDialog With {
                                .AutoUpgradeEnabled = True,
                                .Filter = "Archivos de configuración RENROVAN|RENROVAN*.dat",
                                .Multiselect = False,
                                .SupportMultiDottedExtensions = True,
                                .Title = "Importar configuración"
                                }

                            If importar.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
                                ' SafeFileName holds only the file name. It is copied into the
                                ' executable's folder, the only one searched above.
                                Dim destino As String = Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), importar.SafeFileName)
                                ' An existing file with the same name is never overwritten. That
                                ' case ends the run with YaExiste instead.
                                If Not File.Exists(destino) Then
                                    File.Copy(importar.FileName, destino)
                                    iniSeleccionado = destino
                                Else
                                    MessageBox.Show("El archivo especificado ya existe en la carpeta de la aplicación", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    Environment.ExitCode = ExitCodes.YaExiste
                                    Return False
                                End If
                            Else
                                Environment.ExitCode = ExitCodes.Cancelado
                                Return False
                            End If
                        Case Else
                            Environment.ExitCode = ExitCodes.Cancelado
                            Return False
                    End Select
                End If
            ' With exactly one match it is used without asking.
            Case 1
                iniSeleccionado = archivos.First
            Case Else
                If silenciosa Then
                    Console.Error("No se ha encontrado un DAT válido para la aplicación")
                    Environment.ExitCode = ExitCodes.DatINI
                    Return False
                Else
                    Dim ofrmSeleccionar As New frmSeleccionarEmpresa
                    ofrmSeleccionar.ShowDialog()
                    ' An empty SelectedIni means the user closed the selection form without
                    ' choosing, so the run ends with DatINI.
                    If ofrmSeleccionar.SelectedIni.Length > 0 Then
                        iniSeleccionado = ofrmSeleccionar.SelectedIni
                    Else
                        Environment.ExitCode = ExitCodes.DatINI
                        Return False
                    End If
                End If
        End Select

        ' Proceso reads GlobalVars server and credentials as soon as this function returns True,
        ' so loading has to finish here.
        Miscelaneas.LeerIni(iniSeleccionado)

        Return True

    End Function
    ''' <summary>
    ''' Opens a connection to the fixed database RENROVAN000 on the configured server. It returns
    ''' Nothing on failure after printing the message from AccesoDatos, and the caller maps Nothing
    ''' to ExitCodes.BaseDatos.
    ''' </summary>
    Private Function ConectarBaseDestino() As SqlConnection

        Dim oAcceso As New AccesoDatos
        Dim msg As String = String.Empty
        If oAcceso.Abrir(GlobalVars.servidorSQL, "RENROVAN000", GlobalVars.usuarioSQL, GlobalVars.passwordSQL, msg, True, 30, False) Then
            Return oAcceso.Conexion
        Else
            Console.Error("No se pudo establecer una conexión con la base de datos ({0})", msg)
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Looks up the user code by its fixed name. It returns Nothing when the query fails or finds
    ''' no row. With several rows it logs an error but still returns the first row's U_USUARIO.
    ''' </summary>
    Private Function ObtenerUsuarioRENROVAN(ByRef oCon As SqlConnection) As Integer?

        Dim oLogica As New UsuarioLogica
        oLogica.InicializarC(oCon)

        Dim dt As DataTable = oLogica.BuscarUsuarioPorNombre("renrovan", Nothing)

        ' An empty MessageError is how UsuarioLogica signals that the query itself succeeded.
        If String.IsNullOrEmpty(oLogica.MessageError) Then
            If dt.Rows.Count > 1 Then Console.Error("Hay más de un usuario 'RENROVAN'")
            If dt.Rows.Count < 1 Then Console.Error("No existe el usuario 'RENROVAN'") : Return Nothing

            Dim codUsuario = Integer.Parse(dt.Rows(0)("U_USUARIO"))
            Console.Debug("Usuario 'RENROVAN': {0}", codUsuario)
            Return codUsuario
        Else
            Console.Error(oLogica.MessageError)
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Runs an external backup program and only reports its result. It changes neither the return
    ''' value nor this program's ExitCode.
    ''' </summary>
    Private Sub CorrerBackupEspecificas()

        ' The backup executable lives in a sibling folder. For example, with the updater in
        ' C:\App\Updater it is looked for at C:\App\Backuper\ZenraRa.Backup.exe.
        Dim ubicExe As String = Path.Combine(Directory.GetParent(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)).ToString, "Backuper")
        Dim ejec As String = Path.Combine(ubicExe, "ZenraRa.Backup.exe")

        Console.Info("Iniciando backup de pantallas locales")

        ' A missing backup executable is a warning only, and the update still counts as finished.
        If File.Exists(ejec) Then

            Dim pInfo As New ProcessStartInfo With {
                .FileName = ejec,
                .WorkingDirectory = ubicExe
            }

            Using proceso As New Process With {
                .StartInfo = pInfo
            }

                proceso.Start()
                ' Waits at most 300000 ms, which is 5 minutes. A backup still running then is left
                ' to finish on its own, and its exit code is not read.
                If Not proceso.WaitForExit(300000) Then
                    Console.Warn2("El backup sigue en curso después de 5 minutos")
                    Return
                End If

                ' Only three exit codes produce a message. Any other code is ignored silently.
                Select Case proceso.ExitCode
                    Case ExitCodes.OK
                        Console.Info2("Backup terminado correctamente")
                    Case ExitCodes.BaseDatos
                        Console.Info2("El proceso de backup no ha podido conectarse correctamente a la base de datos")
                    Case ExitCodes.Backup
                        Console.Error2("Ha ocurrido un error al realizar el backup")
                    Case Else
                End Select
            End Using

        Else
            Console.Warn2("Backup no realizado porque el ejecutable ZenraRa.Backup.exe no se encuentra")

        End If

    End Sub
    ''' <summary>
    ''' Runs the whole update and reports failures through Environment.ExitCode: 12 when the
    ''' database connection fails, 58 when the 'renrovan' user is missing, 40 when no API URL is
    ''' configured and 41 when the API login fails. The configuration-file codes 20 to 22 come from
    ''' LeerIni.
    ''' </summary>
    Private Async Function Proceso(actualizaPRGs As Boolean, actualizaPantallas As Boolean, actualizaProyectos As Boolean, idActualizar As Integer?) As Task

        ' Everything below depends on the configuration that LeerIni loads. When it returns False,
        ' the ExitCode it set is left as the result.
        If LeerIni() Then

            ' Points the NLog database target named "logDB" at the same server and credentials as
            ' the update, so log entries go to the product database.
            Dim logD As DatabaseTarget = LogManager.Configuration.FindTargetByName(Of DatabaseTarget)("logDB")
            logD.DBHost = GlobalVars.servidorSQL
            logD.DBDatabase = "RENROVAN000"
            logD.DBUserName = GlobalVars.usuarioSQL
            logD.DBPassword = GlobalVars.passwordSQL

            ' Already-created loggers keep their old target settings until this call pushes the
            ' change to them.
            LogManager.ReconfigExistingLoggers()


            ' The Using block disposes the connection on every Exit Function below as well as on
            ' normal completion.
            Using oCon As SqlConnection = ConectarBaseDestino()
                If oCon Is Nothing Then Environment.ExitCode = ExitCodes.BaseDatos : Exit Function

                ' Must run before ActualizarGrupos, which stamps inserted groups with this code.
                codigoUsuarioDaz = ObtenerUsuarioRENROVAN(oCon)
                If Not codigoUsuarioDaz.HasValue Then Environment.ExitCode = 58 : Exit Function

                Dim url As String = My.Settings.API_URL
                ' BaseAddress lets later requests use relative paths. Accept is cleared first so
                ' repeated configuration never leaves duplicate media types.
                If Not String.IsNullOrEmpty(url) Then
                    httpClient.BaseAddress = New Uri(url)
                    httpClient.DefaultRequestHeaders.Accept.Clear()
                    httpClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                Else
                    Console.Error("No está configurada la URL de la API de RENROVAN")
                    Environment.ExitCode = 40
                    Exit Function
                End If

                ' A failed API login skips every update and the backup.
                If Await LogearEnAPI() Then

                    ' Screens depend on the groups, so a group failure skips both pre-processes
                    ' and screens. Projects and programs below still run.
                    If actualizaPantallas Then
                        If ActualizarGrupos(oCon) Then
                            ' Each step is awaited synchronously with GetResult, so the steps run
                            ' strictly one after another on the connection. They never run
                            ' concurrently.
                            ActualizarPreProcesos(oCon).GetAwaiter.GetResult()
                            ActualizarPantallas(oCon, idActualizar).GetAwaiter.GetResult()
                        Else
                            Console.Error("Error al actualizar lista de grupos. No se actualizarán las pantallas")
                        End If
                    End If
                    If actualizaProyectos Then
                        ActualizarProyectos(oCon, idActualizar).GetAwaiter.GetResult()
                    End If
                    If actualizaPRGs Then
                        ActualizarPrgs(oCon).GetAwaiter.GetResult()
                    End If

                    ' The backup runs last and only after a successful login. -noback turns it
                    ' off.
                    If correBackup Then
                        CorrerBackupEspecificas()
                    End If

                Else
                    Environment.ExitCode = 41

                End If
            End Using

        End If

    End Function

End Module
