' Each job of ZenraRa.Backup.exe, run as the README starts it: from a folder Backuper whose parent
' holds the .dat, against the SQL Server stand-in and the FTP server.
Public Class BackupTests
    ''' <summary>
    ''' Date stamp in yyyyMMdd form, the same form as the dates in backup file names such as
    ''' 001_20200102.sql.
    ''' </summary>
    Private Shared ReadOnly Hoy As String = Date.Today.ToString("yyyyMMdd")
    ''' <summary>
    ''' The folder that the FTP server serves, so the tests can check uploads as plain files.
    ''' </summary>
    Private Shared ReadOnly Ftp As String = Environment.GetEnvironmentVariable("FTP_DIR")

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with RENROVAN000 reloaded
    ''' from semilla.sql and an empty FTP folder.
    ''' </summary>
    Public Sub New()
        Entorno.Reiniciar()
        For Each archivo In Directory.GetFiles(Ftp)
            File.Delete(archivo)
        Next
    End Sub

    Private Shared Function Instalar() As String
        ' Installs with RENROVAN001.dat in the parent folder. Entorno.Instalar reads the company
        ' from characters 8 to 10 of the name, so "001" gives Empresa=1, and it uses "zenrara" as
        ' the password that the database accepts.
        Return Path.Combine(Entorno.Instalar("Backuper", "RENROVAN001.dat", "zenrara"), "ZenraRa.Backup.exe")
    End Function

    Private Shared Function Script(programa As String, nombre As String) As String
        ' Backups are written to a Backup folder beside the program, so the tests read them from
        ' there.
        Return File.ReadAllText(Path.Combine(Path.GetDirectoryName(programa), "Backup", nombre))
    End Function

    <Theory>
    <InlineData("-h -local", 0, "-grupo [grupo]     Solo hace backup del grupo indicado")>
    <InlineData("-local -xyz", 30, "El parámetro -xyz ingresado no es válido")>
    <InlineData("-local -nombre", 30, "El parámetro -nombre ingresado no es válido")>
    Public Sub AyudaYParametrosInvalidos(args As String, codigo As Integer, texto As String)
        Dim r = Entorno.Correr(Instalar(), args)
        Assert.Equal(codigo, r.Codigo)
        Assert.Contains(texto, r.Salida)
    End Sub

    <Fact>
    Public Sub SinDatSePuedeCrearLaEmpresa()
        Dim programa = Path.Combine(Entorno.Instalar("Backuper"), "ZenraRa.Backup.exe")
        Dim r = Entorno.Correr(programa, "-local", Sub()
                                                       ' Without a .dat, the program opens a window whose
                                                       ' title contains RENROVAN; alt+c leads on to the
                                                       ' configuration dialog.
                                                       Entorno.Teclear("RENROVAN", "alt+c")
                                                       ' The typed values match what Entorno.Instalar
                                                       ' writes for RENROVAN001.dat: company 1, the local
                                                       ' server, then user and password zenrara.
                                                       Entorno.Teclear("Crear configuraci", "type 1", "Tab", "type 127.0.0.1", "Tab", "type zenrara", "Tab", "type zenrara", "Return")
                                                   End Sub)
        Assert.Equal(0, r.Codigo)
        ' The new .dat is expected beside the program, not in the parent folder where
        ' Entorno.Instalar puts them.
        Assert.True(File.Exists(Path.Combine(Path.GetDirectoryName(programa), "RENROVAN001.dat")))
        Assert.Contains("INSERT", Script(programa, $"001_{Hoy}.sql"))
    End Sub

    <Fact>
    Public Sub SinDatYCanceladoTerminaConSuCodigo()
        Dim r = Entorno.Correr(Path.Combine(Entorno.Instalar("Backuper"), "ZenraRa.Backup.exe"), "-local", Sub() Entorno.Teclear("RENROVAN", "Escape"))
        ' Cancelling the first dialog ends the run with exit code 21.
        Assert.Equal(21, r.Codigo)
    End Sub

    <Theory>
    <InlineData("Return", 0)>
    <InlineData("Escape", 20)>
    Public Sub ConVariosDatSeEligeLaEmpresa(tecla As String, codigo As Integer)
        ' Two .dat files make the program ask which company to use before it connects.
        Dim programa = Path.Combine(Entorno.Instalar("Backuper", "RENROVAN001.dat", "zenrara", "RENROVAN002.dat", "otra"), "ZenraRa.Backup.exe")
        Dim r = Entorno.Correr(programa, "-local", Sub() Entorno.Teclear("Seleccionar empresa", tecla))
        Assert.Equal(codigo, r.Codigo)
        ' A backup file for company 001 must exist exactly when the exit code is 0: Return picks a
        ' company, and Escape (code 20) leaves no file.
        Assert.Equal(codigo = 0, File.Exists(Path.Combine(Path.GetDirectoryName(programa), "Backup", $"001_{Hoy}.sql")))
    End Sub

    <Fact>
    Public Sub UnaBaseQueRechazaLaConexionTerminaConCodigo12()
        ' The password "mala" does not match the zenrara login, so the connection fails and the
        ' run exits with 12.
        Dim r = Entorno.Correr(Path.Combine(Entorno.Instalar("Backuper", "RENROVAN001.dat", "mala"), "ZenraRa.Backup.exe"), "")
        Assert.Equal(12, r.Codigo)
        Assert.Contains("No se pudo establecer una conexión con la base de datos", r.Salida)
    End Sub

    <Fact>
    Public Sub ElBackupPorDefectoEscribeLasDefinicionesPropiasYLasSube()
        Dim programa = Instalar()
        ' With no flags, the run both writes the local file and uploads it.
        Dim r = Entorno.Correr(programa, "")
        Assert.Equal(0, r.Codigo)
        Dim texto = Script(programa, $"001_{Hoy}.sql")
        Assert.StartsWith("/****", texto)
        Assert.Contains("USE [RENROVAN000]", texto)
        ' Quotes inside values are doubled as T-SQL requires: Ventas 'propias' becomes N'Ventas
        ' ''propias'''.
        Assert.Contains("INSERT INTO [dbo].[RENROVAN_CONSULTAS](C_ID,C_NOMBRE,C_SQL,C_USUARIO)" & Environment.NewLine & "VALUES (-1,N'Ventas ''propias''',N'SELECT 1',8)" & Environment.NewLine, texto)
        ' Rows of one table share a single VALUES list, separated by a comma and a newline.
        Assert.Contains("VALUES (-1,1,N'desde')," & Environment.NewLine & "(-1,2,N'hasta')", texto)
        Assert.Contains("INSERT INTO [dbo].[RENROVAN_CONSULTAS_BOTONES]", texto)
        Assert.Contains("INSERT INTO [dbo].[RENROVAN_ABMS_CAMPOS]", texto)
        Assert.Contains("INSERT INTO [dbo].[RENROVAN_PROCESOS_PARAMETROS]", texto)
        Assert.Contains("INSERT INTO [proy].[MENU]", texto)
        Assert.Contains("VALUES (-5,N'Pre propio',N'SELECT 2',N'2024-01-01 00:00:00',8)", texto)
        Assert.Contains("(-6,30,N'Pantalla propia',NULL,NULL,NULL,1,NULL,NULL,0,NULL,N'2024-02-03 04:05:06.000',NULL)", texto)
        Assert.Contains("INSERT INTO [renrovan].[Links]", texto)
        Assert.Contains("(-8,9999,N'Otra propia'", texto)
        Assert.Contains("VALUES (-7,N'Proy2 propio'", texto)
        ' The expected rows all carry negative ids. No row with the text "Oficial" and no column
        ' ending in _USUARIO_DES may appear.
        Assert.DoesNotContain("Oficial", texto)
        Assert.DoesNotContain("_USUARIO_DES", texto)
        ' The uploaded copy must match the local file byte for byte.
        Assert.Equal(texto, File.ReadAllText(Path.Combine(Ftp, $"001_{Hoy}.sql")))
    End Sub

    <Fact>
    Public Sub ElNombreVieneDelParametroODeNombre()
        ' This parameter replaces the "001" prefix, so the dated file becomes XYZ_<date>.sql.
        Entorno.Ejecutar("INSERT INTO dbo.RENROVAN_PARAMETROS VALUES ('WZENRARA_EMPRESA_BACKUP', 'C', 'XYZ')")
        Dim programa = Instalar()
        Assert.Equal(0, Entorno.Correr(programa, "-local").Codigo)
        ' -nombre sets the whole file name, with no date, to "copia manual.sql".
        Assert.Equal(0, Entorno.Correr(programa, "-local -nombre ""copia manual""").Codigo)
        Assert.Equal({$"XYZ_{Hoy}.sql", "copia manual.sql"}, Directory.GetFiles(Path.Combine(Path.GetDirectoryName(programa), "Backup")).Select(Function(f) Path.GetFileName(f)).OrderByDescending(Function(f) f))
        ' -local keeps both runs from uploading.
        Assert.Empty(Directory.GetFiles(Ftp))
    End Sub

    <Theory>
    <InlineData("-con", "CONSULTAS", "ABMs")>
    <InlineData("-abm", "ABMs", "PROCESOS")>
    <InlineData("-proc", "PROCESOS", "CONSULTAS")>
    <InlineData("-proy", "PROYECTOS", "PANTALLAS")>
    <InlineData("-pre", "PREPROCESOS", "PANTALLAS")>
    <InlineData("-pant", "Pantalla propia", "PREPROCESOS")>
    <InlineData("-proy2", "PROYECTOS2", "Pantalla propia")>
    <InlineData("-solonuevo", "PROYECTOS2 ******/", "CONSULTAS")>
    <InlineData("-pant -id 8 -neg", "Otra propia", "Pantalla propia")>
    <InlineData("-con -id 1", "Oficial", "Ventas")>
    <InlineData("-grupo 30", "Pantalla propia", "Otra propia")>
    <InlineData("-grupo VENTAS", "INSERT INTO [renrovan].[Grupos]", "CONSULTAS")>
    Public Sub ElAlcanceEligeLoQueSeRespalda(args As String, incluye As String, excluye As String)
        Dim programa = Instalar()
        Assert.Equal(0, Entorno.Correr(programa, "-local " & args).Codigo)
        Dim texto = Script(programa, $"001_{Hoy}.sql")
        Assert.Contains(incluye, texto)
        Assert.DoesNotContain(excluye, texto)
    End Sub

    <Fact>
    Public Sub SinNadaQueRespaldarAvisaYNoDejaArchivo()
        Dim programa = Instalar()
        ' No definition has id 999, so the run finishes with exit code 0 after the warning and
        ' writes nothing, not even an upload.
        Dim r = Entorno.Correr(programa, "-id 999")
        Assert.Equal(0, r.Codigo)
        Assert.Contains("El archivo no contiene ningún INSERT", r.Salida)
        Assert.Empty(Directory.GetFiles(Path.Combine(Path.GetDirectoryName(programa), "Backup")))
        Assert.Empty(Directory.GetFiles(Ftp))
    End Sub

    <Fact>
    Public Sub LaSubidaRecortaElHistorialLocalYElDelFtp()
        Dim programa = Instalar()
        Dim config = programa & ".config"
        ' Lowers the kept history from 10 files to 2 by editing the installed config before the
        ' run.
        File.WriteAllText(config, File.ReadAllText(config).Replace("<value>10</value>", "<value>2</value>"))
        Dim local = Path.Combine(Path.GetDirectoryName(programa), "Backup")
        Directory.CreateDirectory(local)
        For Each nombre In {"001_20200102.sql", "001_20200101.sql", "001_20200103.sql"}
            File.WriteAllText(Path.Combine(local, nombre), "")
            File.WriteAllText(Path.Combine(Ftp, nombre), "")
        Next
        ' A file with another company prefix on the FTP must survive trimming.
        File.WriteAllText(Path.Combine(Ftp, "002_20190101.sql"), "")
        Assert.Equal(0, Entorno.Correr(programa, "").Codigo)
        ' Four 001 files and a limit of 2 keep only the newest two: 20200103 and today. Both
        ' folders are trimmed the same way.
        Assert.Equal({"001_20200103.sql", $"001_{Hoy}.sql"}, Directory.GetFiles(local).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal({"001_20200103.sql", $"001_{Hoy}.sql", "002_20190101.sql"}, Directory.GetFiles(Ftp).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub

    <Fact>
    Public Sub UnHistorialNegativoNoBorraNadaDelFtp()
        Dim programa = Instalar()
        Dim config = programa & ".config"
        ' A negative limit keeps the old FTP file next to today's upload.
        File.WriteAllText(config, File.ReadAllText(config).Replace("<value>10</value>", "<value>-1</value>"))
        File.WriteAllText(Path.Combine(Ftp, "001_20200101.sql"), "")
        Assert.Equal(0, Entorno.Correr(programa, "").Codigo)
        Assert.Equal({"001_20200101.sql", $"001_{Hoy}.sql"}, Directory.GetFiles(Ftp).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub

    <Fact>
    Public Sub ElHistorialLocalLeeLaFechaConUnCodigoDeOtroLargo()
        Entorno.Ejecutar("INSERT INTO dbo.RENROVAN_PARAMETROS VALUES ('WZENRARA_EMPRESA_BACKUP', 'C', 'ABCD')")
        Dim programa = Instalar()
        Dim config = programa & ".config"
        ' With a limit of 1 and the 4-character prefix ABCD, ABCD_20200101.sql is deleted, which
        ' shows the date is read after a prefix of any length.
        File.WriteAllText(config, File.ReadAllText(config).Replace("<value>10</value>", "<value>1</value>"))
        Dim local = Path.Combine(Path.GetDirectoryName(programa), "Backup")
        Directory.CreateDirectory(local)
        File.WriteAllText(Path.Combine(local, "ABCD_20200101.sql"), "")
        Assert.Equal(0, Entorno.Correr(programa, "").Codigo)
        Assert.Equal({$"ABCD_{Hoy}.sql"}, Directory.GetFiles(local).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub LaSubidaUsaLaCuentaFtpDeLaConfiguracion()
        Dim programa = Instalar()
        Dim config = programa & ".config"
        ' An FTP user that the server rejects makes the upload fail with exit code 5, and nothing
        ' reaches the FTP folder.
        File.WriteAllText(config, File.ReadAllText(config).Replace("<value>ftpbackup</value>", "<value>otro</value>"))
        Dim r = Entorno.Correr(programa, "")
        Assert.Equal(5, r.Codigo)
        Assert.Contains("Error subiendo el archivo al FTP", r.Salida)
        Assert.Empty(Directory.GetFiles(Ftp))
    End Sub

    <Fact>
    Public Sub LosHijosOmitenLasDescripcionesYLosDecimalesLlevanPunto()
        Entorno.Ejecutar("ALTER TABLE dbo.renrovan_consultas_parametros ADD ""CP_IMPORTE"" numeric(10,2), ADD ""CP_TIPO_DES"" varchar(20);
                          UPDATE dbo.renrovan_consultas_parametros SET ""CP_IMPORTE"" = 1.5, ""CP_TIPO_DES"" = 'Fecha'")
        ' The child process inherits this locale, whose decimal separator is a comma. The expected
        ' 1.50 shows the numbers are written with a point anyway.
        Environment.SetEnvironmentVariable("LC_ALL", "es_AR.UTF-8")
        Try
            Dim programa = Instalar()
            Assert.Equal(0, Entorno.Correr(programa, "-local -con").Codigo)
            ' numeric(10,2) holding 1.5 is written as 1.50, and the CP_TIPO_DES column is left
            ' out.
            Assert.Contains("VALUES (-1,1,N'desde',1.50)," & Environment.NewLine & "(-1,2,N'hasta',1.50)", Script(programa, $"001_{Hoy}.sql"))
        Finally
            ' Both the locale and the added columns are undone even when an assertion fails, so
            ' later tests in this process are unaffected.
            Environment.SetEnvironmentVariable("LC_ALL", Nothing)
            Entorno.Ejecutar("ALTER TABLE dbo.renrovan_consultas_parametros DROP ""CP_IMPORTE"", DROP ""CP_TIPO_DES""")
        End Try
    End Sub

    <Fact>
    Public Sub LosNivelesMuestranMasYStopPausa()
        Dim programa = Instalar()
        Assert.DoesNotContain("Buscando información", Entorno.Correr(programa, "-local").Salida)
        Assert.Contains("Buscando información", Entorno.Correr(programa, "-local -debug").Salida)
        ' Only -trace shows the step that resolves a group name to its id.
        Assert.Contains("Buscando id de grupo", Entorno.Correr(programa, "-local -pant -trace -grupo VENTAS").Salida)
        Dim conStop = Entorno.Correr(programa, "-local -stop").Salida
        ' -stop prints an empty line and a pause prompt after the final message.
        Assert.Contains("Backup finalizado" & Environment.NewLine & Environment.NewLine & "Presione Enter para continuar...", conStop)
    End Sub
End Class
