Imports NLog
Imports WINDAZ4
Imports WINDAZ4.Configuraciones
Imports WINDAZ4.Enums
Imports WINDAZ4.ZenraRa
Imports WINDAZ4.ZenraRa2
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.IO
Imports System.Net
Imports System.Windows.Forms
Imports WINDAZ4.Controles
Imports WINDAZ4.Controles.Formularios

Module Main
    ''' <summary>
    ''' Module-level console that shadows System.Console inside this module, so every
    ''' Console.WriteLine, Info, Error and Debug2 call here goes through this writer. Its log level
    ''' and stop mode are changed later by command-line switches.
    ''' </summary>
    Private Console As New WINDAZ4.CustomConsole With {.EscribeNivel = False, .UsaColores = WINDAZ4.Enums.ColoresConsola.Multicolor}
    ''' <summary>
    ''' Decides how LeerIni reacts when there isn't exactly one configuration file. True logs an
    ''' error and fails; False opens dialogs. Nothing in this module assigns it after the
    ''' declaration.
    ''' </summary>
    Dim silenciosa As Boolean = False

    ''' <summary>
    ''' Section switches read by Proceso. They all start True, so a run with no category switch
    ''' backs up every section. Each category switch in Execute sets one of them (three for
    ''' -solonuevo) and clears the rest, so the last category switch on the command line wins.
    ''' </summary>
    Private backConsultas As Boolean = True
    Private backAbms As Boolean = True
    Private backProcesos As Boolean = True
    Private backProyectos As Boolean = True
    Private backPreProcesos As Boolean = True
    Private backPantallas As Boolean = True
    Private backProyectos2 As Boolean = True

    ''' <summary>
    ''' Row filter shared by every Backup function. Nothing selects only rows whose id is negative.
    ''' A value selects only the row whose id equals it, and that value is negative after -neg.
    ''' </summary>
    Private backId As Integer? = Nothing
    ''' <summary>
    ''' Group code or numeric id given with -grupo; empty means no group filter. When it is
    ''' non-empty, Proceso skips every section except Pantallas.
    ''' </summary>
    Private grupo As String = String.Empty

    ''' <summary>
    ''' True uploads the confirmed file by FTP after trimming the local history. -local turns it
    ''' off, and only then does abreArchivo matter.
    ''' </summary>
    Private subeArchivo As Boolean = True
    Private abreArchivo As Boolean = False
    ''' <summary>
    ''' Custom base name from -nombre. Empty means PrepararArchivo builds the name from the company
    ''' code and today's date.
    ''' </summary>
    Private nombreArchivo As String = String.Empty
    ''' <summary>
    ''' Company prefix chosen by PrepararArchivo for default file names. UploadBackup uses it to
    ''' pick which remote files belong to this company. When it stays Nothing (custom-name runs),
    ''' UploadBackup falls back to the zero-padded company number.
    ''' </summary>
    Private empresa As String = Nothing

    <STAThread>
    Public Sub Execute()
        Dim parameters As String()
        Dim strToCompare As String

        ' Prints the title banner before any argument is processed, so even invalid-switch runs
        ' show it.
        Console.Presentacion("RENROVAN - Backup de Pantallas ZenraRa Específicas", "Backup ZenraRa", 150, 40, 150, 10000, 80)

        ' Levanto los argumentos
        parameters = Environment.GetCommandLineArgs()
        For i = 1 To parameters.Count - 1
            ' Switches accept either "/" or "-" and any case: "/CON" and "-Con" both become
            ' "-con". Only the switch itself is normalised; values are later read from the
            ' untouched array.
            strToCompare = parameters(i).Replace("/", "-").ToLower()
            Select Case strToCompare
                ' Each category switch replaces the whole selection instead of adding to it. "-abm
                ' -proc" ends with only procesos enabled.
                Case "-con"
                    backConsultas = True
                    backAbms = False
                    backProcesos = False
                    backProyectos = False
                    backPreProcesos = False
                    backPantallas = False
                    backProyectos2 = False
                Case "-abm"
                    backConsultas = False
                    backAbms = True
                    backProcesos = False
                    backProyectos = False
                    backPreProcesos = False
                    backPantallas = False
                    backProyectos2 = False
                Case "-proc"
                    backConsultas = False
                    backAbms = False
                    backProcesos = True
                    backProyectos = False
                    backPreProcesos = False
                    backPantallas = False
                    backProyectos2 = False
                Case "-proy"
                    backConsultas = False
                    backAbms = False
                    backProcesos = False
                    backProyectos = True
                    backPreProcesos = False
                    backPantallas = False
                    backProyectos2 = False
                Case "-pant"
                    backConsultas = False
                    backAbms = False
                    backProcesos = False
                    backProyectos = False
                    backPreProcesos = False
                    backPantallas = True
                    backProyectos2 = False
                Case "-proy2"
                    backConsultas = False
                    backAbms = False
                    backProcesos = False
                    backProyectos = False
                    backPreProcesos = False
                    backPantallas = False
                    backProyectos2 = True
                Case "-pre"
                    backConsultas = False
                    backAbms = False
                    backProcesos = False
                    backProyectos = False
                    backPreProcesos = True
                    backPantallas = False
                    backProyectos2 = False
                ' Enables PreProcesos, Pantallas and Proyectos2 together and disables the other
                ' four sections.
                Case "-solonuevo"
                    backConsultas = False
                    backAbms = False
                    backProcesos = False
                    backProyectos = False
                    backPreProcesos = True
                    backPantallas = True
                    backProyectos2 = True
                ' The next argument is consumed only if it parses as an Integer. "-id 12" sets
                ' backId to 12 and skips "12". With no next argument the switch is ignored. A
                ' non-numeric next argument isn't skipped: it is processed as a switch on the next
                ' pass, where an unknown value ends the program.
                Case "-id"
                    If parameters.Count - 1 > i Then
                        Dim candidato As String = parameters(i + 1)
                        Dim temp As Integer

                        If Integer.TryParse(candidato, temp) Then
                            backId = Integer.Parse(parameters(i + 1))
                            i += 1
                        End If
                    End If
                ' Negation applies only to an id already read, so order matters. "-id 12 -neg"
                ' yields -12, while "-neg -id 12" leaves 12. A second -neg flips the sign back.
                Case "-neg", "-negativo", "-negativa", "-especifica"
                    If backId.HasValue Then
                        backId *= -1
                    End If
                Case "-grupo", "-g"
                    ' The group value is taken only if it exists and doesn't start with "-". A
                    ' bare "-grupo" is ignored and grupo stays empty.
                    If Not parameters.Count - 1 <= i AndAlso Not parameters(i + 1).StartsWith("-") Then
                        grupo = parameters(i + 1)
                        i += 1
                    End If
                Case "-local", "-l"
                    subeArchivo = False
                Case "-abre", "-a"
                    abreArchivo = True
                Case "-nombre", "-n"
                    ' Unlike -grupo, a missing or dash-prefixed value here is fatal. The error
                    ' names the next argument, or the switch itself when it is last, and the
                    ' process exits with ParametroInvalido.
                    If parameters.Count - 1 > i AndAlso Not parameters(i + 1).Replace("/", "-").ToLower.StartsWith("-") Then
                        nombreArchivo = parameters(i + 1)
                        i += 1
                    Else
                        Console.Error("El parámetro {0} ingresado no es válido", If(parameters.Count - 1 > i, parameters(i + 1), parameters(i)))
                        Environment.Exit(ExitCodes.ParametroInvalido)
                    End If
                ' -debug and -trace both set the console level, so whichever comes later wins.
                Case "-debug", "-d"
                    Console.NivelLog = LogLevel.Debug
                Case "-trace", "-t"
                    Console.NivelLog = LogLevel.Trace
                Case "-stop"
                    Console.ModoStop = True
                ' The help text is written but parsing continues, so the backup still runs
                ' afterwards with whatever other switches were given.
                Case "-h", "-help", "-?"
                    Console.WriteLine("Uso de la aplicación: ZenraRa.Updater.exe [opciones]")
                    Console.WriteLine("-d,  -debug        Inicia la aplicación en modo debug (solo consola)")
                    Console.WriteLine("-t,  -trace        Inicia la aplicación en modo trace (solo consola)")
                    Console.WriteLine("-stop              Agrega stops después de cada mensaje 'Correcto' o 'Error'")
                    Console.WriteLine("-l,  -local        No sube el archivo al ftp y solo guarda (y abre) una copia local")
                    Console.WriteLine("-n,  -nombre       Especifica un nombre particular para el archivo generado")
                    Console.WriteLine("-pant              Solo hace backup de las pantallas (ZenraRa2)")
                    Console.WriteLine("-proy2             Solo hace backup de los proyectos2 (ZenraRa2)")
                    Console.WriteLine("-solonuevo         Solo hace backup de las tablas nuevas (ZenraRa2)")
                    Console.WriteLine("-id [id]           Solo hace backup del id indicado (solo ingresar positivos)")
                    Console.WriteLine("-neg               Transforma el ID ingresado en negativo (específico). Si no indica un id no hace nada")
                    Console.WriteLine("-grupo [grupo]     Solo hace backup del grupo indicado")
                    Console.WriteLine("-h,  -help,  -?    Muestra esta ayuda")
                ' Any unrecognised argument stops the program immediately with ParametroInvalido,
                ' before any file or connection is touched. This includes a stray value after a
                ' switch that didn't consume it.
                Case Else
                    Console.Error("El parámetro {0} ingresado no es válido", parameters(i))
                    Environment.Exit(ExitCodes.ParametroInvalido)
            End Select
        Next

        ' Runs the backup only after every argument has been parsed, so switch order doesn't
        ' affect which sections run except through the rules above.
        If Proceso() Then
            Console.Success("Backup finalizado" + Environment.NewLine)
            Environment.ExitCode = ExitCodes.OK
        Else
            ' Steps that already set a more specific exit code (database, configuration, cancel)
            ' keep it. Only a code still at OK is turned into the generic Backup code.
            If Environment.ExitCode = ExitCodes.OK Then Environment.ExitCode = ExitCodes.Backup
        End If

    End Sub

    ''' <summary>
    ''' Runs the pipeline in a fixed order: configuration, connection, a .part file with its header,
    ''' each enabled section appended in turn, a content check, the rename to the final name, and
    ''' then either upload or local open. Any failing step returns False at once.
    ''' </summary>
    Private Function Proceso() As Boolean
        Dim oCon As SqlConnection
        Dim fileName As String

        ' Levanto el INI
        If Not LeerIni() Then
            Return False
        End If

        ' Conectar
        oCon = ConectarBaseDestino()
        ' A missing connection is the only failure here that sets its own exit code. Configuration
        ' failures set theirs inside LeerIni.
        If oCon Is Nothing Then
            Environment.ExitCode = ExitCodes.BaseDatos
            Return False
        End If

        ' Crea el archivo que se va a subir
        fileName = PrepararArchivo(oCon)
        ' PrepararArchivo signals failure with an empty path; it has already logged the reason.
        If String.IsNullOrEmpty(fileName) Then
            Return False
        End If

        ' Hace los backups de ser necesario
        If backConsultas AndAlso grupo.Length = 0 AndAlso Not BackupConsultas(fileName, oCon) Then Return False
        If backAbms AndAlso grupo.Length = 0 AndAlso Not BackupABMs(fileName, oCon) Then Return False
        If backProcesos AndAlso grupo.Length = 0 AndAlso Not BackupProcesos(fileName, oCon) Then Return False
        If backProyectos AndAlso grupo.Length = 0 AndAlso Not BackupProyectos(fileName, oCon) Then Return False
        If backPreProcesos AndAlso grupo.Length = 0 AndAlso Not BackupPreProcesos(fileName, oCon) Then Return False
        ' Pantallas is the only section that ignores grupo, because BackupPantallas applies the
        ' group filter itself.
        If backPantallas AndAlso Not BackupPantallas(fileName, oCon) Then Return False
        If backProyectos2 AndAlso grupo.Length = 0 AndAlso Not BackupProyectos2(fileName, oCon) Then Return False

        ' Verifica que tenga al menos un INSERT
        If Not File.ReadAllText(fileName).Contains("INSERT") Then
            Console.Warn("El archivo no contiene ningún INSERT. No se confirma")
            File.Delete(fileName)
            Return True
        End If

        ' Renombra el archivo, quitando el .part
        If Not ConfirmarArchivo(fileName) Then Return False

        If subeArchivo Then
            ' Hace un ciclo de limpiar el backup y subir
            If Not LimpiarHistorial(fileName) Or Not (UploadBackup(fileName)) Then
                Return False
            End If
        Else
            ' Abre el archivo local
            If abreArchivo Then Process.Start(fileName)
        End If

        Return True
    End Function


#Region " Generales "

    ''' <summary>
    ''' Creates a fresh .part script in a Backup folder next to the executable and writes the
    ''' comment header plus the USE/GO lines. Returns the full path, or an empty string on any
    ''' exception, which Proceso treats as failure.
    ''' </summary>
    Private Function PrepararArchivo(ByRef oCon As SqlConnection) As String
        Dim parametrosLogica As WINDAZ4.ParametrosLogica
        Dim fileName As String

        Try
            Console.Info("Preparando archivo de backup")

            ' Lee donde está el ejecutable y busca si hay una carpeta "Backup". De no haberla, la crea.
            Dim ubicacion = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            Console.Debug2("Directorio base: {0}", ubicacion)
            ubicacion = Path.Combine(ubicacion, "Backup")
            If Not Directory.Exists(ubicacion) Then
                Console.Debug2("Directorio de backups no existente. Creando: {0}", ubicacion)
                Directory.CreateDirectory(ubicacion)
            End If

            ' Crea el nombre del archivo. Si no esta indicado se pone el default con la fecha actual
            If String.IsNullOrEmpty(nombreArchivo) Then
                ' Levanto el parametro de zenrara (empresa) opcional
                empresa = GlobalVars.nEmpresa.ToString("D3")
                parametrosLogica = New WINDAZ4.ParametrosLogica()
                parametrosLogica.InicializarC(oCon)
                Dim codigo As String = parametrosLogica.Valor("WZENRARA_EMPRESA_BACKUP", "C", Nothing)
                If Not String.IsNullOrEmpty(codigo) Then
                    empresa = codigo
                End If
                ' Because the name carries only the day, two runs on the same day for the same
                ' company produce the same path. The later run deletes and replaces the earlier
                ' run's files.
                fileName = Path.Combine(ubicacion, String.Format("{0}_{1}.sql.part", empresa, Today.ToString("yyyyMMdd")))
            Else
                ' A custom name only gets ".sql.part" appended, and the empresa field stays
                ' Nothing.
                fileName = Path.Combine(ubicacion, $"{nombreArchivo}.sql.part")
            End If

            ' Borra el archivo temporal
            If File.Exists(fileName) Then
                Console.Debug2("Arcihvo  temporal anterior encontrado. Borrando: {0}", fileName)
                File.Delete(fileName)
            End If

            ' Prepara el header del archivo de backup
            Using StreamWriter = New StreamWriter(fileName, True)
                StreamWriter.WriteLine("/********************************************************************************")
                StreamWriter.WriteLine("Backup automático de pantallas ZenraRa específicas")
                ' The header records the executable's version, the generation time and the SQL
                ' Server data source taken from the connection string, so a script shows where it
                ' came from.
                StreamWriter.WriteLine("Versión exe: {0}", Assembly.GetEntryAssembly().GetName.Version.ToString())
                StreamWriter.WriteLine("Fecha de generación: {0}", Now.ToString("dd/MM/yyyy HH:mm"))
                StreamWriter.WriteLine("Servidor: {0}", New SqlConnectionStringBuilder(oCon.ConnectionString).DataSource)
                StreamWriter.WriteLine("********************************************************************************/")
                ' Scripts always target the same fixed database that ConectarBaseDestino opens. GO
                ' ends the USE batch before the inserts.
                StreamWriter.WriteLine("USE [RENROVAN000]")
                StreamWriter.WriteLine("GO")
                StreamWriter.WriteLine("")
            End Using

            Return fileName
        Catch ex As Exception
            Console.Error2("Error preparando el archivo de backup. {0}", ex.Message)
            ' Any I/O or parameter-lookup exception is reported here and turned into the
            ' empty-path failure signal.
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Removes ".part" from the name by renaming the file. On success the caller's fileName is
    ''' updated; on failure it keeps the .part name and False is returned.
    ''' </summary>
    Private Function ConfirmarArchivo(ByRef fileName As String) As Boolean
        Dim definitivo As String

        Console.Info("Confirmando archivo de backup")

        definitivo = fileName.Replace(".part", "")
        Try
            ' File.Move throws when the destination exists, so a final file with the same name is
            ' deleted first.
            If File.Exists(definitivo) Then
                File.Delete(definitivo)
            End If
            File.Move(fileName, definitivo)
            fileName = definitivo
            Return True
        Catch ex As Exception
            Console.Error2("Error confirmando el archivo de backup. {0}", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keeps at most TamañoHistorial .sql files in the backup folder. Each pass deletes the single
    ''' oldest file and lists the folder again, until the count fits.
    ''' </summary>
    Private Function LimpiarHistorial(ByVal fileName As String) As Boolean
        Dim archivos As String()

        Console.Info("Limpiando historial de archivos")

        Try
            ' A negative setting means no limit, and nothing is deleted.
            If My.Settings.TamañoHistorial < 0 Then Return True

            Dim ubicacion = Path.GetDirectoryName(fileName)

            archivos = Directory.GetFiles(ubicacion, "*.sql")
            Do While archivos.Count > My.Settings.TamañoHistorial
                ' A file's age comes from the last "_"-separated piece of its name, parsed as
                ' yyyyMMdd, so "005_<yyyyMMdd>" sorts by that date. Names without such a piece,
                ' such as most -nombre files, fall back to their last write time. Example: with a
                ' limit of 2 and three files, only the file with the earliest key is deleted.
                File.Delete(archivos.OrderBy(Function(x)
                                                 Dim fecha As DateTime
                                                 If DateTime.TryParseExact(Path.GetFileNameWithoutExtension(x).Split("_"c).Last(), "yyyyMMdd", New System.Globalization.CultureInfo("es-AR"), Globalization.DateTimeStyles.None, fecha) Then Return fecha
                                                 Return File.GetLastWriteTime(x)
                                             End Function).First())
                archivos = Directory.GetFiles(ubicacion, "*.sql")
            Loop

            Return True
        Catch ex As Exception
            ' Cleanup errors are logged as warnings but still return False, which makes Proceso
            ' fail.
            Console.Warn2("Error limpiando el historial. {0}", ex.Message)
            Return False
        End Try
    End Function

#End Region

#Region " Backups "

    ''' <summary>
    ''' Appends the selected consultas and, for each, their parameters, details, totals, printouts
    ''' and buttons. While iterating, rows are turned into "(v1,v2,...)," lines collected in one
    ''' string per table. Each string is written once at the end, so every table becomes a single
    ''' multi-row INSERT. Any exception returns False, reporting MessageError when the logic object
    ''' has one.
    ''' </summary>
    Private Function BackupConsultas(fileName As String, ByRef oCon As SqlConnection) As Boolean
        Dim consultasLogica As ConsultasLogica
        Dim oConsultas As DataTable
        Dim oParams As DataTable
        Dim oDets As DataTable
        Dim oTots As DataTable
        Dim oImps As DataTable
        Dim oBots As DataTable
        Dim selCons As String
        Dim selParams As String
        Dim selDets As String
        Dim selTots As String
        Dim selImps As String
        Dim selBots As String
        Dim sqlColumnas As String
        Dim seleccionado As Boolean

        Console.Info("Generando backup de Consultas")

        consultasLogica = New ConsultasLogica
        consultasLogica.InicializarC(oCon)
        Try
            ' Empezamos a leer
            selCons = String.Empty
            selParams = String.Empty
            selDets = String.Empty
            selTots = String.Empty
            selImps = String.Empty
            selBots = String.Empty

            Console.Debug2("Buscando información")

            ' Append mode places this section after the header and any section written before it.
            Using StreamWriter = New StreamWriter(fileName, True)
                ' Traer las consultas, parámetros, detalles, totales, impresiones y botones
                oConsultas = consultasLogica.ConsultasTraer(Nothing, Nothing, Nothing, Nothing)
                For Each oConsulta As DataRow In oConsultas.Rows
                    seleccionado = False
                    ' Selection rule shared by all sections: with an id, only that exact row;
                    ' otherwise every row with a negative id. Child rows are collected only for
                    ' selected parents.
                    If backId.HasValue Then
                        seleccionado = oConsulta.Item("C_ID") = backId.Value
                    Else
                        seleccionado = oConsulta.Item("C_ID") < 0
                    End If

                    If seleccionado Then
                        selCons &= "("
                        For Each oCampo As DataColumn In oConsultas.Columns
                            ' Column filter used for both values and column names: a name longer
                            ' than five characters that ends in "_DES" is skipped. "NOMBRE_DES" is
                            ' left out, while "C_DES" (exactly five) is kept. Values and headers
                            ' must use the same test, or the counts would not match.
                            If oCampo.ColumnName.Length <= 5 OrElse Not oCampo.ColumnName.EndsWith("_DES") Then
                                selCons &= FormatearCampo(oConsulta(oCampo)) & ","
                            End If
                        Next
                        ' Drops the last comma of this tuple and closes it with ")," plus a
                        ' newline. "(1,N'a'," becomes "(1,N'a'),".
                        selCons = selCons.Remove(selCons.Length - 1) & ")," & Environment.NewLine

                        ' Si carga parámetros, concatena los insert
                        oParams = consultasLogica.ParametrosTraerPorConsulta(CInt(oConsulta("C_ID")), Nothing, Nothing)
                        For Each oParametro As DataRow In oParams.Rows
                            selParams &= "("
                            For Each oCampo As DataColumn In oParams.Columns
                                If oCampo.ColumnName.Length <= 5 OrElse Not oCampo.ColumnName.EndsWith("_DES") Then
                                    selParams &= FormatearCampo(oParametro(oCampo)) & ","
                                End If
                            Next
                            selParams = selParams.Remove(selParams.Length - 1) & ")," & Environment.NewLine
                        Next

                        ' Si carga detalle, concatena los insert
                        oDets = consultasLogica.DetallesTraerPorConsulta(CInt(oConsulta("C_ID")), "", Nothing, Nothing)
                        For Each oDet As DataRow In oDets.Rows
                            selDets &= "("
                            For Each oCampo As DataColumn In oDets.Columns
                                If oCampo.ColumnName.Length <= 5 OrElse Not oCampo.ColumnName.EndsWith("_DES") Then
                                    selDets &= FormatearCampo(oDet(oCampo)) & ","
                                End If
                            Next
                            selDets = selDets.Remove(selDets.Length - 1) & ")," & Environment.NewLine
                        Next

                        ' Si carga totales, concatena los insert
                        oTots = consultasLogica.TotalesTraerPorConsulta(CInt(oConsulta("C_ID")), "", Nothing, Nothing)
                        For Each oTot As DataRow In oTots.Rows
                            selTots &= "("
                            For Each oCampo As DataColumn In oTots.Columns
                                If oCampo.ColumnName.Length <= 5 OrElse Not oCampo.ColumnName.EndsWith("_DES") Then
                                    selTots &= FormatearCampo(oTot(oCampo)) & ","
                                End If
                            Next
                            selTots = selTots.Remove(selTots.Length - 1) & ")," & Environment.NewLine
                        Next

                        ' Si carga impresiones, concatena los insert
                        oImps = consultasLogica.ImpresionesTraerPorConsulta(CInt(oConsulta("C_ID")), "", Nothing, Nothing)
                        For Each oImp As DataRow In oImps.Rows
                            selImps &= "("
                            For Each oCampo As DataColumn In oImps.Columns
                                If oCampo.ColumnName.Length <= 5 OrElse Not oCampo.ColumnName.EndsWith("_DES") Then
                                    selImps &= FormatearCampo(oImp(oCampo)) & ","
                                End If
                            Next
                            selImps = selImps.Remove(selImps.Length - 1) & ")," & Environment.NewLine
                        Next

                        ' Si carga botones, concatena los insert
                        oBots = consultasLogica.BotonesTraerPorConsulta(CInt(oConsulta("C_ID")), "", Nothing, Nothing)
                        For Each oBot As DataRow In oBots.Rows
                            selBots &= "("
                            For Each oCampo As DataColumn In oBots.Columns
                                If oCampo.ColumnName.Length <= 5 OrElse Not oCampo.ColumnName.EndsWith("_DES") Then
                                    selBots &= FormatearCampo(oBot(oCampo)) & ","
                                End If
                            Next
                            selBots = selBots.Remove(selBots.Length - 1) & ")," & Environment.NewLine
                        Next
                    End If
                Next

                ' After the loop each non-empty string ends with ")," and a newline. Trimming and
                ' removing the last character leaves "...)", giving a valid VALUES list. Empty
                ' strings stay empty.
                If selCons.Trim.EndsWith(",") Then selCons = selCons.Trim.Remove(selCons.Trim.Length - 1)
                If selParams.Trim.EndsWith(",") Then selParams = selParams.Trim.Remove(selParams.Trim.Length - 1)
                If selDets.Trim.EndsWith(",") Then selDets = selDets.Trim.Remove(selDets.Trim.Length - 1)
                If selTots.Trim.EndsWith(",") Then selTots = selTots.Trim.Remove(selTots.Trim.Length - 1)
                If selImps.Trim.EndsWith(",") Then selImps = selImps.Trim.Remove(selImps.Trim.Length - 1)
                If selBots.Trim.EndsWith(",") Then selBots = selBots.Trim.Remove(selBots.Trim.Length - 1)
                ' The child inserts are nested under the parent check, so they are written only
                ' when at least one consulta was selected. With none selected, only the "SIN
                ' CONSULTAS" marker is written.
                If selCons.Length > 0 Then
                    StreamWriter.WriteLine("/****** CONSULTAS ******/")
                    StreamWriter.Write("INSERT INTO [dbo].[RENROVAN_CONSULTAS](")
                    sqlColumnas = String.Empty
                    For Each oColumna As DataColumn In oConsultas.Columns
                        If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                            sqlColumnas &= oColumna.ColumnName & ","
                        End If
                    Next
                    ' The column list comes from the same table whose rows were serialised, so its
                    ' order matches the value order inside each tuple.
                    StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                    StreamWriter.WriteLine("VALUES " & selCons)
                    If selParams.Length > 0 Then
                        ' The child table is read again for the first consulta of the full list
                        ' only to take its Columns for the column list. Its rows are not used; the
                        ' values come from selParams.
                        oParams = consultasLogica.ParametrosTraerPorConsulta(CInt(oConsultas.Rows(0).Item("C_ID")), Nothing, Nothing)
                        StreamWriter.WriteLine()
                        StreamWriter.Write("INSERT INTO [dbo].[RENROVAN_CONSULTAS_PARAMETROS](")
                        sqlColumnas = String.Empty
                        For Each oColumna As DataColumn In oParams.Columns
                            If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                                sqlColumnas &= oColumna.ColumnName & ","
                            End If
                        Next
                        StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                        StreamWriter.WriteLine("VALUES " & selParams)
                    End If
                    If selDets.Length > 0 Then
                        oDets = consultasLogica.DetallesTraerPorConsulta(CInt(oConsultas.Rows(0).Item("C_ID")), "", Nothing, Nothing)
                        StreamWriter.WriteLine()
                        StreamWriter.Write("INSERT INTO [dbo].[RENROVAN_CONSULTAS_DETALLE](")
                        sqlColumnas = String.Empty
                        For Each oColumna As DataColumn In oDets.Columns
                            If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                                sqlColumnas &= oColumna.ColumnName & ","
                            End If
                        Next
                        StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                        StreamWriter.WriteLine("VALUES " & selDets)
                    End If
                    If selTots.Length > 0 Then
                        oTots = consultasLogica.TotalesTraerPorConsulta(CInt(oConsultas.Rows(0).Item("C_ID")), "", Nothing, Nothing)
                        StreamWriter.WriteLine()
                        StreamWriter.Write("INSERT INTO [dbo].[RENROVAN_CONSULTAS_TOTALES](")
                        sqlColumnas = String.Empty
                        For Each oColumna As DataColumn In oTots.Columns
                            If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                                sqlColumnas &= oColumna.ColumnName & ","
                            End If
                        Next
                        StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                        StreamWriter.WriteLine("VALUES " & selTots)
                    End If
                    If selImps.Length > 0 Then
                        oImps = consultasLogica.ImpresionesTraerPorConsulta(CInt(oConsultas.Rows(0).Item("C_ID")), "", Nothing, Nothing)
                        StreamWriter.WriteLine()
                        StreamWriter.Write("INSERT INTO [dbo].[RENROVAN_CONSULTAS_IMPRESIONES](")
                        sqlColumnas = String.Empty
                        For Each oColumna As DataColumn In oImps.Columns
                            If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                                sqlColumnas &= oColumna.ColumnName & ","
                            End If
                        Next
                        StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                        StreamWriter.WriteLine("VALUES " & selImps)
                    End If
                    If selBots.Length > 0 Then
                        oBots = consultasLogica.BotonesTraerPorConsulta(CInt(oConsultas.Rows(0).Item("C_ID")), "", Nothing, Nothing)
                        StreamWriter.WriteLine()
                        StreamWriter.Write("INSERT INTO [dbo].[RENROVAN_CONSULTAS_BOTONES](")
                        sqlColumnas = String.Empty
                        For Each oColumna As DataColumn In oBots.Columns
                            If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                                sqlColumnas &= oColumna.ColumnName & ","
                            End If
                        Next
                        StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                        StreamWriter.WriteLine("VALUES " & selBots)
                    End If
                Else
                    StreamWriter.WriteLine("/****** SIN CONSULTAS ******/")
                End If
                ' A blank line separates this section from the next one appended to the file.
                StreamWriter.WriteLine()
            End Using

            Return True
        Catch ex As Exception
            ' Prefers the logic object's MessageError over the exception text when it is
            ' non-empty.
            If String.IsNullOrEmpty(consultasLogica.MessageError) Then
                Console.Error2("Error generando backup de Consultas. {0}", ex.Message)
            Else
                Console.Error2("Error generando backup de Consultas. {0}", consultasLogica.MessageError)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same collect-then-write pattern as BackupConsultas, keyed by A_ID. It covers ABMs and their
    ''' parameters, fields, buttons and printouts, each written as one multi-row INSERT.
    ''' </summary>
    Private Function BackupABMs(fileName As String, ByRef oCon As SqlConnection) As Boolean
        Dim abmsLogica As ABMsLogica
        Dim oAbms As DataTable
        Dim oParams As DataTable
        Dim oCampos As DataTable
        Dim oBots As DataTable
        Dim oImps As DataTable
        Dim selAbms As String
        Dim selParams As String
        Dim selcampos As String
        Dim selBots As String
        Dim selImps As String
        Dim sqlColumnas As String
        Dim seleccionado As Boolean

        Console.Info("Generando backup de ABMs")

        abmsLogica = New ABMsLogica
        abmsLogica.InicializarC(oCon)
        Try
            ' Empezamos a leer
            selAbms = String.Empty
            selParams = String.Empty
            selcampos = String.Empty
            selBots = String.Empty
            selImps = String.Empty

            Console.Debug2("Buscando información")

            Using StreamWriter = New StreamWriter(fileName, True)
                ' Traer los ABMs, parámetros, campos, botones e impresiones
                oAbms = abmsLogica.ABMsTraer(Nothing, Nothing, Nothing, Nothing)
                For Each oAbm As DataRow In oAbms.Rows
                    seleccionado = False
                    ' Same selection rule as the other sections, applied to A_ID.
                    If backId.HasValue Then
                        seleccionado = oAbm.Item("A_ID") = backId.Value
                    Else
                        seleccionado = oAbm.Item("A_ID") < 0
                    End If

                    If seleccionado Then
                        selAbms &= "("
                        For Each oCampo As DataColumn In oAbms.Columns
                            If oCampo.ColumnName.Length <= 5 OrElse Not oCampo.ColumnName.EndsWith("_DES") Then
                                selAbms &= FormatearCampo(oAbm(oCampo)) & ","
                            End If
                        Next
                        selAbms = selAbms.Remove(selAbms.Length - 1) & ")," & Environment.NewLine

                        ' Si carga parámetros, concatena los insert
                        oParams = abmsLogica.ParametrosTraerPorABM(CInt(oAbm("A_ID")), Nothing, Nothing)
                        For Each oParametro As DataRow In oParams.Rows
                            selParams &= "("
                            For Each oCampo As DataColumn In oParams.Columns
                                If oCampo.ColumnName.Length <= 5 OrElse Not oCampo.ColumnName.EndsWith("_DES") Then
                                    selParams &= FormatearCampo(oParametro(oCampo)) & ","
                                End If
                            Next
                            selParams = selParams.Remove(selParams.Length - 1) & ")," & Environment.NewLine
                        Next

                        ' Si carga campos, concatena los insert
                        oCampos = abmsLogica.CamposTraerPorABM(CInt(oAbm("A_ID")), Nothing, Nothing)
                        ' In this loop oCampo is the row and oColumna the column, the reverse of
                        ' the naming in the other loops.
                        For Each oCampo As DataRow In oCampos.Rows
                            selcampos &= "("
                            For Each oColumna As DataColumn In oCampos.Columns
                                If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                                    selcampos &= FormatearCampo(oCampo(oColumna)) & ","
                                End If
                            Next
                            selcampos = selcampos.Remove(selcampos.Length - 1) & ")," & Environment.NewLine
                        Next

                        ' Si carga botones, concatena los insert
                        oBots = abmsLogica.BotonesTraerPorABM(CInt(oAbm("A_ID")), "", Nothing, Nothing)
                        For Each oBot As DataRow In oBots.Rows
                            selBots &= "("
                            For Each oColumna As DataColumn In oBots.Columns
                                If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                                    selBots &= FormatearCampo(oBot(oColumna)) & ","
                                End If
                            Next
                            selBots = selBots.Remove(selBots.Length - 1) & ")," & Environment.NewLine
                        Next

                        ' Si carga impresiones, concatena los insert
                        oImps = abmsLogica.ImpresionesTraerPorABM(CInt(oAbm("A_ID")), "", Nothing, Nothing)
                        For Each oImp As DataRow In oImps.Rows
                            selImps &= "("
                            For Each oColumna As DataColumn In oImps.Columns
                                If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                                    selImps &= FormatearCampo(oImp(oColumna)) & ","
                                End If
                            Next
                            selImps = selImps.Remove(selImps.Length - 1) & ")," & Environment.NewLine
                        Next
                    End If
                Next

                ' Strips the final comma of each collected VALUES list, as in the other sections.
                If selAbms.Trim.EndsWith(",") Then selAbms = selAbms.Trim.Remove(selAbms.Trim.Length - 1)
                If selParams.Trim.EndsWith(",") Then selParams = selParams.Trim.Remove(selParams.Trim.Length - 1)
                If selcampos.Trim.EndsWith(",") Then selcampos = selcampos.Trim.Remove(selcampos.Trim.Length - 1)
                If selBots.Trim.EndsWith(",") Then selBots = selBots.Trim.Remove(selBots.Trim.Length - 1)
                If selImps.Trim.EndsWith(",") Then selImps = selImps.Trim.Remove(selImps.Trim.Length - 1)

                If selAbms.Length > 0 Then
                    StreamWriter.WriteLine("/****** ABMs ******/")
                    StreamWriter.Write("INSERT INTO [dbo].[RENROVAN_ABMS](")
                    sqlColumnas = String.Empty
                    For Each oColumna As DataColumn In oAbms.Columns
                        If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                            sqlColumnas &= oColumna.ColumnName & ","
                        End If
                    Next
                    StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                    StreamWriter.WriteLine("VALUES " & selAbms)
                    If selParams.Length > 0 Then
                        ' As in BackupConsultas, the first ABM's child table is read again only
                        ' for its column names.
                        oParams = abmsLogica.ParametrosTraerPorABM(CInt(oAbms.Rows(0).Item("A_ID")), Nothing, Nothing)
                        StreamWriter.WriteLine()
                        StreamWriter.Write("INSERT INTO [dbo].[RENROVAN_ABMS_PARAMETROS](")
                        sqlColumnas = String.Empty
                        For Each oColumna As DataColumn In oParams.Columns
                            If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                                sqlColumnas &= oColumna.ColumnName & ","
                            End If
                        Next
                        StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                        StreamWriter.WriteLine("VALUES " & selParams)
                    End If
                    If selcampos.Length > 0 Then
                        oCampos = abmsLogica.CamposTraerPorABM(CInt(oAbms.Rows(0).Item("A_ID")), Nothing, Nothing)
                        StreamWriter.WriteLine()
                        StreamWriter.Write("INSERT INTO [dbo].[RENROVAN_ABMS_CAMPOS](")
                        sqlColumnas = String.Empty
                        For Each oColumna As DataColumn In oCampos.Columns
                            If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                                sqlColumnas &= oColumna.ColumnName & ","
                            End If
                        Next
                        StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                        StreamWriter.WriteLine("VALUES " & selcampos)
                    End If
                    If selBots.Length > 0 Then
                        oBots = abmsLogica.BotonesTraerPorABM(CInt(oAbms.Rows(0).Item("A_ID")), "", Nothing, Nothing)
                        StreamWriter.WriteLine()
                        StreamWriter.Write("INSERT INTO [dbo].[RENROVAN_ABMS_BOTONES](")
                        sqlColumnas = String.Empty
                        For Each oColumna As DataColumn In oBots.Columns
                            If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                                sqlColumnas &= oColumna.ColumnName & ","
                            End If
                        Next
                        StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                        StreamWriter.WriteLine("VALUES " & selBots)
                    End If
                    If selImps.Length > 0 Then
                        oImps = abmsLogica.ImpresionesTraerPorABM(CInt(oAbms.Rows(0).Item("A_ID")), "", Nothing, Nothing)
                        StreamWriter.WriteLine()
                        StreamWriter.Write("INSERT INTO [dbo].[RENROVAN_ABMS_IMPRESIONES](")
                        sqlColumnas = String.Empty
                        For Each oColumna As DataColumn In oImps.Columns
                            If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                                sqlColumnas &= oColumna.ColumnName & ","
                            End If
                        Next
                        StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                        StreamWriter.WriteLine("VALUES " & selImps)
                    End If
                Else
                    ' Marker written when no ABM matched, so the script shows that the section ran
                    ' and was empty.
                    StreamWriter.WriteLine("/****** SIN ABMs ******/")
                End If
                StreamWriter.WriteLine()
            End Using

            Return True
        Catch ex As Exception
            If String.IsNullOrEmpty(abmsLogica.MessageError) Then
                Console.Error2("Error generando backup de ABMs. {0}", ex.Message)
            Else
                Console.Error2("Error generando backup de ABMs. {0}", abmsLogica.MessageError)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same collect-then-write pattern, keyed by P_ID, for procesos with their parameters and
    ''' buttons.
    ''' </summary>
    Private Function BackupProcesos(fileName As String, ByRef oCon As SqlConnection) As Boolean
        Dim procesoLogica As ProcesosLogica
        Dim oProcesos As DataTable
        Dim oParams As DataTable
        Dim oBots As DataTable
        Dim selProcesos As String
        Dim selParams As String
        Dim selBots As String
        Dim sqlColumnas As String
        Dim seleccionado As Boolean

        Console.Info("Generando backup de Procesos")

        procesoLogica = New ProcesosLogica
        procesoLogica.InicializarC(oCon)
        Try
            ' Empezamos a leer
            selProcesos = String.Empty
            selParams = String.Empty
            selBots = String.Empty

            Console.Debug2("Buscando información")

            Using StreamWriter = New StreamWriter(fileName, True)
                ' Traer los procesos, parámetros y botones
                oProcesos = procesoLogica.ProcesosTraer(Nothing, Nothing, Nothing, Nothing)
                For Each oProceso As DataRow In oProcesos.Rows
                    seleccionado = False
                    If backId.HasValue Then
                        seleccionado = oProceso.Item("P_ID") = backId.Value
                    Else
                        seleccionado = oProceso.Item("P_ID") < 0
                    End If

                    If seleccionado Then
                        selProcesos &= "("
                        For Each oCampo As DataColumn In oProcesos.Columns
                            If oCampo.ColumnName.Length <= 5 OrElse Not oCampo.ColumnName.EndsWith("_DES") Then
                                selProcesos &= FormatearCampo(oProceso(oCampo)) & ","
                            End If
                        Next
                        selProcesos = selProcesos.Remove(selProcesos.Length - 1) & ")," & Environment.NewLine

                        ' Si carga parámetros, concatena los insert
                        oParams = procesoLogica.ParametrosTraerPorProceso(CInt(oProceso("P_ID")), Nothing, Nothing)
                        For Each oParametro As DataRow In oParams.Rows
                            selParams &= "("
                            For Each oCampo As DataColumn In oParams.Columns
                                If oCampo.ColumnName.Length <= 5 OrElse Not oCampo.ColumnName.EndsWith("_DES") Then
                                    selParams &= FormatearCampo(oParametro(oCampo)) & ","
                                End If
                            Next
                            selParams = selParams.Remove(selParams.Length - 1) & ")," & Environment.NewLine
                        Next

                        ' Si carga botones, concatena los insert
                        oBots = procesoLogica.BotonesTraerPorProceso(CInt(oProceso("P_ID")), "", Nothing, Nothing)
                        For Each oBot As DataRow In oBots.Rows
                            selBots &= "("
                            For Each oCampo As DataColumn In oBots.Columns
                                If oCampo.ColumnName.Length <= 5 OrElse Not oCampo.ColumnName.EndsWith("_DES") Then
                                    selBots &= FormatearCampo(oBot(oCampo)) & ","
                                End If
                            Next
                            selBots = selBots.Remove(selBots.Length - 1) & ")," & Environment.NewLine
                        Next
                    End If
                Next

                If selProcesos.Trim.EndsWith(",") Then selProcesos = selProcesos.Trim.Remove(selProcesos.Trim.Length - 1)
                If selParams.Trim.EndsWith(",") Then selParams = selParams.Trim.Remove(selParams.Trim.Length - 1)
                If selBots.Trim.EndsWith(",") Then selBots = selBots.Trim.Remove(selBots.Trim.Length - 1)
                If selProcesos.Length > 0 Then
                    StreamWriter.WriteLine("/****** PROCESOS ******/")
                    StreamWriter.Write("INSERT INTO [dbo].[RENROVAN_PROCESOS](")
                    sqlColumnas = String.Empty
                    For Each oColumna As DataColumn In oProcesos.Columns
                        If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                            sqlColumnas &= oColumna.ColumnName & ","
                        End If
                    Next
                    StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                    StreamWriter.WriteLine("VALUES " & selProcesos)
                    If selParams.Length > 0 Then
                        ' Only the Columns of this reread table are used, to build the column
                        ' header.
                        oParams = procesoLogica.ParametrosTraerPorProceso(CInt(oProcesos.Rows(0).Item("P_ID")), Nothing, Nothing)
                        StreamWriter.WriteLine()
                        StreamWriter.Write("INSERT INTO [dbo].[RENROVAN_PROCESOS_PARAMETROS](")
                        sqlColumnas = String.Empty
                        For Each oColumna As DataColumn In oParams.Columns
                            If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                                sqlColumnas &= oColumna.ColumnName & ","
                            End If
                        Next
                        StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                        StreamWriter.WriteLine("VALUES " & selParams)
                    End If
                    If selBots.Length > 0 Then
                        oBots = procesoLogica.BotonesTraerPorProceso(CInt(oProcesos.Rows(0).Item("P_ID")), "", Nothing, Nothing)
                        StreamWriter.WriteLine()
                        StreamWriter.Write("INSERT INTO [dbo].[RENROVAN_PROCESOS_BOTONES](")
                        sqlColumnas = String.Empty
                        For Each oColumna As DataColumn In oBots.Columns
                            If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                                sqlColumnas &= oColumna.ColumnName & ","
                            End If
                        Next
                        StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                        StreamWriter.WriteLine("VALUES " & selBots)
                    End If
                Else
                    StreamWriter.WriteLine("/****** SIN PROCESOS ******/")
                End If
                StreamWriter.WriteLine()
            End Using

            Return True
        Catch ex As Exception
            If String.IsNullOrEmpty(procesoLogica.MessageError) Then
                Console.Error2("Error generando backup de Procesos. {0}", ex.Message)
            Else
                Console.Error2("Error generando backup de Procesos. {0}", procesoLogica.MessageError)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern keyed by P_PROYECTO. The menu rows of each selected project come from
    ''' MenuTraePorProyectoTabla and go to the MENU table in the proy schema.
    ''' </summary>
    Private Function BackupProyectos(fileName As String, ByRef oCon As SqlConnection) As Boolean
        Dim proyectosLogica As ProyectosLogica
        Dim oProyectos As DataTable
        Dim oPantallas As DataTable
        Dim selProyectos As String
        Dim selPantallas As String
        Dim sqlColumnas As String
        Dim seleccionado As Boolean

        Console.Info("Generando backup de Proyectos")

        proyectosLogica = New ProyectosLogica
        proyectosLogica.InicializarC(oCon)
        Try
            ' Empezamos a leer
            selProyectos = String.Empty
            selPantallas = String.Empty
            Console.Debug2("Buscando información")

            Using StreamWriter = New StreamWriter(fileName, True)
                ' Traer los proyectos y pantallas
                oProyectos = proyectosLogica.ProyectosTraer(Nothing, "", "", "", "", Nothing)
                For Each oProyecto As DataRow In oProyectos.Rows
                    seleccionado = False
                    If backId.HasValue Then
                        seleccionado = oProyecto.Item("P_PROYECTO") = backId.Value
                    Else
                        seleccionado = oProyecto.Item("P_PROYECTO") < 0
                    End If

                    If seleccionado Then
                        selProyectos &= "("
                        For Each oCampo As DataColumn In oProyectos.Columns
                            If oCampo.ColumnName.Length <= 5 OrElse Not oCampo.ColumnName.EndsWith("_DES") Then
                                selProyectos &= FormatearCampo(oProyecto(oCampo)) & ","
                            End If
                        Next
                        selProyectos = selProyectos.Remove(selProyectos.Length - 1) & ")," & Environment.NewLine

                        ' Si carga pantallas, concatena los insert
                        oPantallas = proyectosLogica.MenuTraePorProyectoTabla(CInt(oProyecto("P_PROYECTO")), Nothing, Nothing)
                        For Each oPantalla As DataRow In oPantallas.Rows
                            selPantallas &= "("
                            For Each oCampo As DataColumn In oPantallas.Columns
                                If oCampo.ColumnName.Length <= 5 OrElse Not oCampo.ColumnName.EndsWith("_DES") Then
                                    selPantallas &= FormatearCampo(oPantalla(oCampo)) & ","
                                End If
                            Next
                            selPantallas = selPantallas.Remove(selPantallas.Length - 1) & ")," & Environment.NewLine
                        Next
                    End If
                Next

                If selProyectos.Trim.EndsWith(",") Then selProyectos = selProyectos.Trim.Remove(selProyectos.Trim.Length - 1)
                If selPantallas.Trim.EndsWith(",") Then selPantallas = selPantallas.Trim.Remove(selPantallas.Trim.Length - 1)
                If selProyectos.Length > 0 Then
                    StreamWriter.WriteLine("/****** PROYECTOS ******/")
                    StreamWriter.Write("INSERT INTO [proy].[PROYECTOS](")
                    sqlColumnas = String.Empty
                    For Each oColumna As DataColumn In oProyectos.Columns
                        If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                            sqlColumnas &= oColumna.ColumnName & ","
                        End If
                    Next
                    StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                    StreamWriter.WriteLine("VALUES " & selProyectos)
                    If selPantallas.Length > 0 Then
                        ' The first project's menu table is read again only for its column names.
                        oPantallas = proyectosLogica.MenuTraePorProyectoTabla(CInt(oProyectos.Rows(0).Item("P_PROYECTO")), Nothing, Nothing)
                        StreamWriter.WriteLine()
                        StreamWriter.Write("INSERT INTO [proy].[MENU](")
                        sqlColumnas = String.Empty
                        For Each oColumna As DataColumn In oPantallas.Columns
                            If oColumna.ColumnName.Length <= 5 OrElse Not oColumna.ColumnName.EndsWith("_DES") Then
                                sqlColumnas &= oColumna.ColumnName & ","
                            End If
                        Next
                        StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                        StreamWriter.WriteLine("VALUES " & selPantallas)
                    End If
                Else
                    StreamWriter.WriteLine("/****** SIN PROYECTOS ******/")
                End If
                StreamWriter.WriteLine()
            End Using

            Return True
        Catch ex As Exception
            If String.IsNullOrEmpty(proyectosLogica.MessageError) Then
                Console.Error2("Error generando backup de Proyectos. {0}", ex.Message)
            Else
                Console.Error2("Error generando backup de Proyectos. {0}", proyectosLogica.MessageError)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Single-table variant keyed by Id, with no child tables. Unlike the other sections it writes
    ''' every column, without the _DES filter, in both the values and the column list.
    ''' </summary>
    Private Function BackupPreProcesos(fileName As String, ByRef oCon As SqlConnection) As Boolean
        Dim TDlogica As New ZenraRaLogica
        Dim dt As DataTable
        Dim valores As String
        Dim sqlColumnas As String
        Dim seleccionado As Boolean

        Console.Info("Generando backup de PreProcesos")

        TDlogica.InicializarC(oCon)
        Try

            ' Empezamos a leer
            valores = String.Empty

            Console.Debug2("Buscando información")

            Using StreamWriter = New StreamWriter(fileName, True)
                ' All PreProcesos rows are loaded, and the id rule below picks which ones are
                ' written.
                dt = TDlogica.PreProcesos_Select(Nothing, Nothing, Nothing)
                For Each row As DataRow In dt.Rows
                    seleccionado = False
                    If backId.HasValue Then
                        seleccionado = row.Item("Id") = backId.Value
                    Else
                        seleccionado = row.Item("Id") < 0
                    End If
                    If seleccionado Then
                        valores &= "("
                        For Each col As DataColumn In dt.Columns
                            ' Every column is serialised here, so the header built below must also
                            ' list every column.
                            valores &= FormatearCampo(row(col)) & ","
                        Next
                        valores = valores.Remove(valores.Length - 1) & ")," & Environment.NewLine
                    End If
                Next

                ' Removes the trailing comma after the last tuple, leaving a valid VALUES list.
                If valores.Trim.EndsWith(",") Then valores = valores.Trim.Remove(valores.Trim.Length - 1)

                If valores.Length > 0 Then
                    StreamWriter.WriteLine("/****** PREPROCESOS ******/")
                    StreamWriter.Write("INSERT INTO [renrovan].[PreProcesos](")
                    sqlColumnas = String.Empty
                    For Each col As DataColumn In dt.Columns
                        sqlColumnas &= col.ColumnName & ","
                    Next
                    StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                    StreamWriter.WriteLine("VALUES " & valores)

                Else
                    StreamWriter.WriteLine("/****** SIN PREPROCESOS ******/")
                End If
                StreamWriter.WriteLine()
            End Using

            Return True
        Catch ex As Exception
            If String.IsNullOrEmpty(TDlogica.MessageError) Then
                Console.Error2("Error generando backup de PreProcesos. {0}", ex.Message)
            Else
                Console.Error2("Error generando backup de PreProcesos. {0}", TDlogica.MessageError)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other sections, rows aren't serialised here. For each selected screen, the script
    ''' text comes from ScriptInsert_GenerarPantalla and is written as is. The group setting narrows
    ''' which screens are listed.
    ''' </summary>
    Private Function BackupPantallas(fileName As String, ByRef oCon As SqlConnection) As Boolean
        Dim dlogica As New ZenraRaLogica
        Dim grupos As DataTable
        Dim dt As DataTable
        Dim grupoSel As Short?
        Dim pant As Pantalla

        Console.Info("Generando backup de Pantallas")

        dlogica.InicializarC(oCon)
        Try
            Console.Debug2("Buscando información")
            Using StreamWriter = New StreamWriter(fileName, True)
                ' Levanto el grupo (si hay)
                grupoSel = Nothing
                ' A group that parses as a Short ("7") is used as the id directly, and no group
                ' script is written. Anything else, such as "VENTAS" or "40000" (which overflows
                ' Short), is looked up by code. The found group's insert script is then written
                ' before the screens.
                If grupo.Length > 0 Then
                    Console.Info3("Grupo ingresado: {0}", grupo)
                    Dim temp As Short
                    If Short.TryParse(grupo, temp) Then
                        ' Ingresaron una ID
                        grupoSel = Short.Parse(grupo)
                    Else
                        Console.Trace3("Buscando id de grupo")
                        ' Ingresaron un código
                        grupos = dlogica.Grupos_Select(codigo:=grupo)
                        ' Only the first matching group is used. An unknown code throws, and the
                        ' Catch turns that into False, so the run fails.
                        If Not grupos Is Nothing AndAlso grupos.Rows.Count > 0 Then
                            grupoSel = CType(grupos.Rows(0).Item("Id"), Short)
                            Console.Debug2("ID grupo: {0}", grupoSel)
                            ' Agrego la creación del grupo en el script
                            StreamWriter.WriteLine("/****** GRUPOS ******/")
                            StreamWriter.WriteLine(dlogica.ScriptInsert_GenerarGrupo(grupoSel))
                        Else
                            Throw New ArgumentException(String.Format("No existe el grupo {0}", grupo))
                        End If
                    End If
                End If
                ' Levanta las pantallas con ese grupo (y !Borrado)
                StreamWriter.WriteLine("/****** PANTALLAS ******/")
                ' The filtered list comes from Pantallas_Select with the resolved group id, or
                ' Nothing when no group was given.
                dt = dlogica.Pantallas_Select(grupoId:=grupoSel, Borrado:=Nothing)
                For Each oPantRow As DataRow In dt.Rows
                    pant = New Pantalla(oPantRow)
                    ' Same selection rule as the other sections, applied to Pantalla.Id built from
                    ' each row: one exact id, or every negative id.
                    If backId.HasValue Then
                        '  Verifico si quiere la pantalla
                        If pant.Id = backId.Value Then
                            StreamWriter.WriteLine(dlogica.ScriptInsert_GenerarPantalla(pant.Id))
                        End If
                    Else
                        If pant.Id < 0 Then
                            StreamWriter.WriteLine(dlogica.ScriptInsert_GenerarPantalla(pant.Id))
                        End If
                    End If
                Next
                StreamWriter.WriteLine()
            End Using
            Return True
        Catch ex As Exception
            If String.IsNullOrEmpty(dlogica.MessageError) Then
                Console.Error2("Error generando backup de Pantallas. {0}", ex.Message)
            Else
                Console.Error2("Error generando backup de Pantallas. {0}", dlogica.MessageError)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the Proyectos table and each selected project's Menu rows with plain SELECTs through
    ''' AccesoDatos on the shared connection. It writes them as two multi-row INSERTs, using the
    ''' same selection and _DES rules as the older sections.
    ''' </summary>
    Private Function BackupProyectos2(fileName As String, ByRef oCon As SqlConnection) As Boolean
        Dim alogica As New AccesoDatos
        Dim dt As DataTable
        Dim strSql As String = Nothing
        Dim valores As String
        Dim menus As String
        Dim sqlColumnas As String
        Dim seleccionado As Boolean

        Console.Info("Generando backup de Proyectos2")

        ' Reuses the connection opened by Proceso instead of opening a new one.
        alogica.Conexion = oCon
        Try
            ' Empezamos a leer
            valores = String.Empty
            menus = String.Empty

            Console.Debug2("Buscando información")
            Using StreamWriter = New StreamWriter(fileName, True)
                ' strSql is passed on every Tabla call. The Catch reports it instead of the
                ' exception message when it is non-empty.
                dt = alogica.Tabla("SELECT * FROM RENROVAN000.renrovan.Proyectos", "Proyectos", Nothing, strSql)
                For Each row As DataRow In dt.Rows
                    seleccionado = False
                    If backId.HasValue Then
                        seleccionado = row.Item("Id") = backId.Value
                    Else
                        seleccionado = row.Item("Id") < 0
                    End If

                    If seleccionado Then
                        valores &= "("
                        For Each col As DataColumn In dt.Columns
                            If col.ColumnName.Length <= 5 OrElse Not col.ColumnName.EndsWith("_DES") Then
                                valores &= FormatearCampo(row(col)) & ","
                            End If
                        Next
                        valores = valores.Remove(valores.Length - 1) & ")," & Environment.NewLine

                        ' Traer el menú del proyecto
                        Dim dtMenu = alogica.Tabla("SELECT * FROM RENROVAN000.renrovan.Menu WHERE ProyectoId = " & CInt(row.Item("Id")), "Menu", Nothing, strSql)
                        For Each rowMenu As DataRow In dtMenu.Rows
                            menus &= "("
                            For Each col As DataColumn In dtMenu.Columns
                                If col.ColumnName.Length <= 5 OrElse Not col.ColumnName.EndsWith("_DES") Then
                                    menus &= FormatearCampo(rowMenu(col)) & ","
                                End If
                            Next
                            menus = menus.Remove(menus.Length - 1) & ")," & Environment.NewLine
                        Next
                    End If
                Next

                If valores.Trim.EndsWith(",") Then valores = valores.Trim.Remove(valores.Trim.Length - 1)
                If menus.Trim.EndsWith(",") Then menus = menus.Trim.Remove(menus.Trim.Length - 1)

                If valores.Length > 0 Then
                    StreamWriter.WriteLine("/****** PROYECTOS2 ******/")
                    StreamWriter.Write("INSERT INTO [renrovan].[Proyectos](")
                    sqlColumnas = String.Empty
                    For Each col As DataColumn In dt.Columns
                        If col.ColumnName.Length <= 5 OrElse Not col.ColumnName.EndsWith("_DES") Then
                            sqlColumnas &= col.ColumnName & ","
                        End If
                    Next
                    StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                    StreamWriter.WriteLine("VALUES " & valores)
                    If menus.Length > 0 Then
                        ' As in the other sections, only the column list of this query, run for
                        ' the first project row, is used.
                        Dim dtMenu = alogica.Tabla("SELECT * FROM RENROVAN000.renrovan.Menu WHERE ProyectoId = " & CInt(dt.Rows(0).Item("Id")), "Menu", Nothing, strSql)
                        StreamWriter.WriteLine()
                        StreamWriter.Write("INSERT INTO [renrovan].[Menu](")
                        sqlColumnas = String.Empty
                        For Each col As DataColumn In dtMenu.Columns
                            If col.ColumnName.Length <= 5 OrElse Not col.ColumnName.EndsWith("_DES") Then
                                sqlColumnas &= col.ColumnName & ","
                            End If
                        Next
                        StreamWriter.WriteLine(sqlColumnas.Remove(sqlColumnas.Length - 1) & ")")
                        StreamWriter.WriteLine("VALUES " & menus)
                    End If
                Else
                    StreamWriter.WriteLine("/****** SIN PROYECTOS2 ******/")
                End If
                StreamWriter.WriteLine()
            End Using

            Return True
        Catch ex As Exception
            If String.IsNullOrEmpty(strSql) Then
                Console.Error2("Error generando backup de Proyectos2. {0}", ex.Message)
            Else
                Console.Error2("Error generando backup de Proyectos2. {0}", strSql)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uploads the confirmed file to the FTP base URL under its own file name. It then lists the
    ''' remote folder and deletes this company's oldest files until at most TamañoHistorial remain.
    ''' Every FTP exception is logged and gives False.
    ''' </summary>
    Private Function UploadBackup(filename As String)
        Try
            Console.Info("Subiendo archivo al FTP de RENROVAN")

            ' Sube el archivo
            Dim request As FtpWebRequest = CrearFTPRequest(New Uri(My.Settings.UrlBaseFTP & Path.GetFileName(filename)), "STOR")

            Dim buffer As Byte() = New Byte(1023) {}
            ' Starts at 1 so the loop is entered. Read returns 0 at end of file, which ends the
            ' loop. A 2,500-byte file is sent as 1024, 1024 and 452 bytes.
            Dim bytesRead As Long = 1
            Dim totalBytes As Long = 0
            Dim fInfo As New FileInfo(filename)

            ' Streams: Source and Upload Destination
            Using fStream As FileStream = fInfo.OpenRead()
                Dim fLength = fStream.Length
                Using uploadStream As Stream = request.GetRequestStream

                    ' Stream the data in 1KB at a time
                    Do While bytesRead >= 1
                        ' Read may return fewer bytes than requested, so only bytesRead bytes are
                        ' written each time.
                        bytesRead = fStream.Read(buffer, 0, 1024)
                        If bytesRead > 0 Then
                            uploadStream.Write(buffer, 0, bytesRead)
                            totalBytes += bytesRead

                        End If
                    Loop

                    ' Terminar y cerrar streams
                    uploadStream.Close()
                    fStream.Close()
                End Using
            End Using

            ' Levanta la lista del FTP
            Dim listado As New List(Of String)

            ' NLST returns one name per line. Only names starting with the company prefix are
            ' kept, so deletion is limited to that prefix. The prefix is empresa, or nEmpresa
            ' padded to three digits when empresa is Nothing.
            Dim ftpResponse As FtpWebResponse = CType(CrearFTPRequest(New Uri(My.Settings.UrlBaseFTP), "NLST").GetResponse(), FtpWebResponse)
            Using streamReader As StreamReader = New StreamReader(ftpResponse.GetResponseStream())
                ' Levanta el archivo uno por uno
                While streamReader.Peek() <> -1
                    Dim archivo As String = streamReader.ReadLine
                    If archivo.StartsWith(If(empresa, GlobalVars.nEmpresa.ToString("D3"))) Then
                        listado.Add(archivo)
                    End If
                End While
            End Using
            ftpResponse.Close()

            ' Si tiene más del máximo, borra el más viejo
            listado.Sort()
            Do While My.Settings.TamañoHistorial >= 0 AndAlso listado.Count > My.Settings.TamañoHistorial
                Dim itemBorrar As String
                itemBorrar = listado.First
                ' Each deletion is its own DELE request. The name is then removed from the list,
                ' which is how the loop reaches the limit.
                Dim request2 As FtpWebRequest = CrearFTPRequest(New Uri(My.Settings.UrlBaseFTP & itemBorrar), "DELE")
                Dim response As FtpWebResponse = CType(request2.GetResponse(), FtpWebResponse)
                response.Close()
                listado.Remove(itemBorrar)
            Loop

            Return True

        Catch ex As Exception
            Console.Error2("Error subiendo el archivo al FTP. {0}", ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Turns a DataRow value into a T-SQL literal for the VALUES lists. The checks run in order:
    ''' DBNull gives NULL; strings become N'...' with single quotes doubled ("it's" becomes
    ''' N'it''s'); Booleans become 1 or 0; a DateTime becomes N'yyyy-MM-dd HH:mm:ss', dropping
    ''' fractions of a second.
    ''' </summary>
    Private Function FormatearCampo(campo As Object)
        If IsDBNull(campo) Then
            Return "NULL"
        ElseIf TypeOf (campo) Is String Then
            Return "N'" & campo.ToString.Replace("'", "''") & "'"
        ElseIf TypeOf (campo) Is Boolean Then
            Return If(CBool(campo), 1, 0)
        ElseIf TypeOf (campo) Is DateTime Then
            Return "N'" & DirectCast(campo, DateTime).ToString("yyyy-MM-dd HH:mm:ss") & "'"
        End If
        ' Everything else is formatted with the invariant culture, so 3.5 is written with a dot
        ' even on a comma-decimal machine. Otherwise "3,5" would split into two values inside the
        ' tuple.
        Return Convert.ToString(campo, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Builds an FtpWebRequest for the given URL and FTP method ("STOR", "NLST" or "DELE" in this
    ''' module). It uses passive binary mode without SSL and the user and password stored in
    ''' settings.
    ''' </summary>
    Private Function CrearFTPRequest(url As Uri, tipo As String) As FtpWebRequest
        Dim nRequest As FtpWebRequest = CType(FtpWebRequest.Create(url), FtpWebRequest)
        nRequest.Method = tipo
        nRequest.EnableSsl = False
        nRequest.UsePassive = True
        nRequest.Credentials = New NetworkCredential(My.Settings.UsuarioFTP, My.Settings.PasswordFTP)
        nRequest.UseBinary = True
        nRequest.UsePassive = True
        Return nRequest
    End Function

#End Region

#Region " Databases "

    ''' <summary>
    ''' Picks the configuration .dat file and loads it with Miscelaneas.LeerIni. Exactly one match
    ''' is used directly. With none or several, it either fails (silent mode) or asks the user,
    ''' setting a specific exit code on every failure or cancel path.
    ''' </summary>
    Private Function LeerIni() As Boolean
        Dim ini As String = String.Empty
        Dim listadoDats As List(Of String)

        ' Veo si hay solo 1 DatINI en el directorio
        If Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location).EndsWith("Backuper") Then
            listadoDats = Directory.GetFiles(Directory.GetParent(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)).FullName, "RENROVAN*.dat", SearchOption.TopDirectoryOnly).ToList
        Else
            listadoDats = Directory.GetFiles(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "RENROVAN*.dat", SearchOption.TopDirectoryOnly).ToList
        End If

        ' The number of matching files decides the path: zero offers to create or import one, one
        ' is used as is, and more asks which to use.
        Select Case listadoDats.Count
            Case 0
                If silenciosa Then
                    Console.Error("No se ha encontrado un DAT válido para la aplicación")
                    Environment.ExitCode = ExitCodes.DatINI
                    Return False
                Else
                    ' Si la cantidad de dats para la aplicación varía, pide que seleccione quiere importar o usar
                    Dim dialog As RenrovanDialogResult
                    dialog = RenrovanMessagebox.Show("No se ha encontrado ningún archivo de configuración válido en la carpeta de instalación", "",
                                                RenrovanMessageBoxButtons.Empresa, MessageBoxIcon.Question)

                    ' The dialog offers creating a new configuration with frmCreateIni or
                    ' importing an existing .dat. Closing it any other way counts as a cancel.
                    Select Case dialog
                        Case RenrovanDialogResult.BtnEmpresa
                            Dim nfrmCreate As New frmCreateIni
                            If nfrmCreate.ShowDialog() = DialogResult.OK Then
                                ini = nfrmCreate.Ini
                            Else
                                Environment.ExitCode = ExitCodes.Cancelado
                                Return False
                            End If

                        Case RenrovanDialogResult.BtnSelectDat
                            Dim importDialog As New OpenFileDialog
                            importDialog.AutoUpgradeEnabled = True
                            importDialog.Filter = "Archivos de configuración RENROVAN|RENROVAN*.dat"
                            importDialog.Multiselect = False
                            importDialog.SupportMultiDottedExtensions = True
                            importDialog.Title = "Importar configuración"
                            ' The chosen file is copied into the folder the search above uses, so
                            ' the next run finds it without prompting. An existing file with that
                            ' name isn't overwritten; the run stops with YaExiste.
                            If importDialog.ShowDialog <> DialogResult.Cancel Then
                                ' Se copia a la carpeta donde se buscan los DAT
                                Dim destino As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
                                If destino.EndsWith("Backuper") Then destino = Directory.GetParent(destino).FullName
                                destino = Path.Combine(destino, importDialog.SafeFileName)
                                If Not File.Exists(destino) Then
                                    File.Copy(importDialog.FileName, destino)
                                    ini = destino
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

            Case 1
                ini = listadoDats.First

            Case Else
                If silenciosa Then
                    Console.Error("No se ha encontrado un DAT válido para la aplicación")
                    Environment.ExitCode = ExitCodes.DatINI
                    Return False
                Else
                    ' Si la cantidad de dats para la aplicación varía, pide que seleccione una (si es necesario)
                    Dim selEmpresa As New frmSeleccionarEmpresa
                    ' The form is modal, and an empty SelectedIni after it closes means no choice
                    ' was made.
                    selEmpresa.ShowDialog()
                    If selEmpresa.SelectedIni.Length > 0 Then
                        ini = selEmpresa.SelectedIni
                    Else
                        Environment.ExitCode = ExitCodes.DatINI
                        Return False
                    End If
                End If
        End Select

        ' Levanto la configuración de la base (RENROVAN000)
        Miscelaneas.LeerIni(ini)
        Return True
    End Function

    ''' <summary>
    ''' Opens a connection to the fixed database named in the script header, using the credentials
    ''' in GlobalVars. On failure it logs the message filled in by Abrir and returns Nothing, which
    ''' Proceso maps to the BaseDatos exit code.
    ''' </summary>
    Private Function ConectarBaseDestino() As SqlConnection
        Dim laConexion As New AccesoDatos()
        Dim msg As String = String.Empty
        If laConexion.Abrir(GlobalVars.servidorSQL, "RENROVAN000", GlobalVars.usuarioSQL,
                            GlobalVars.passwordSQL, msg, True, 30, False) Then
            Return laConexion.Conexion
        Else
            Console.Error("No se pudo establecer una conexión con la base de datos ({0})", msg)
            Return Nothing
        End If
    End Function

#End Region

End Module
