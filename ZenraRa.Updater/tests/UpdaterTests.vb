' Each job of ZenraRa.Updater.exe, run as the README starts it (the .dat in its folder, the backup in
' the sibling folder Backuper), against the SQL Server stand-in and the API stand-in serving $API_DATA.
Imports System.Diagnostics

Public Class UpdaterTests
    Private Shared ReadOnly Datos As String = Environment.GetEnvironmentVariable("API_DATA")

    Public Sub New()
        Entorno.Reiniciar()
        Dim origen = Path.Combine(Raiz(), "stubs", "api", "datos")
        Directory.Delete(Datos, True)
        For Each archivo In Directory.GetFiles(origen, "*", SearchOption.AllDirectories)
            Dim destino = Path.Combine(Datos, archivo.Substring(origen.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(destino))
            File.Copy(archivo, destino)
        Next
    End Sub

    Private Shared Function Raiz() As String
        Dim carpeta = Entorno.Binarios
        Do Until Directory.Exists(Path.Combine(carpeta, "stubs"))
            carpeta = Path.GetDirectoryName(carpeta)
        Loop
        Return carpeta
    End Function

    Private Shared Sub Api(ruta As String, json As String)
        File.WriteAllText(Path.Combine(Datos, ruta & ".json"), json)
    End Sub

    ''' <summary>The updater in Updater with its .dat, the backup in the sibling Backuper with the .dat in their parent.</summary>
    Private Shared Function Instalar(Optional password As String = "zenrara") As String
        Dim carpeta = Entorno.Instalar("Updater", "RENROVAN001.dat", password)
        Dim raizInstalacion = Path.GetDirectoryName(carpeta)
        File.Copy(Path.Combine(raizInstalacion, "RENROVAN001.dat"), Path.Combine(carpeta, "RENROVAN001.dat"))
        Directory.CreateDirectory(Path.Combine(raizInstalacion, "Backuper"))
        For Each archivo In Directory.GetFiles(Entorno.Binarios)
            File.Copy(archivo, Path.Combine(raizInstalacion, "Backuper", Path.GetFileName(archivo)))
        Next
        Return Path.Combine(carpeta, "ZenraRa.Updater.exe")
    End Function

    Private Shared Function Correr(args As String) As (Codigo As Integer, Salida As String)
        Return Entorno.Correr(Instalar(), args)
    End Function

    Private Shared Function Valor(sql As String) As Object
        Return Entorno.Tabla(sql).Rows(0)(0)
    End Function

    <Theory>
    <InlineData("-h", 0, "-nb  -noback       Indica no correr el proceso de backups")>
    <InlineData("-noback -xyz", 30, "El parámetro -xyz ingresado no es válido")>
    Public Sub AyudaYParametroInvalido(args As String, codigo As Integer, texto As String)
        Dim r = Correr(args)
        Assert.Equal(codigo, r.Codigo)
        Assert.Contains(texto, r.Salida)
        Assert.Equal(0, Valor("SELECT COUNT(*) FROM renrovan.Grupos WHERE Id > 9000"))
    End Sub

    <Theory>
    <InlineData(0, "RENROVAN", 21)>
    <InlineData(2, "Seleccionar empresa", 20)>
    Public Sub SinDatOConVariosSePreguntaYCancelarTerminaConSuCodigo(dats As Integer, ventana As String, codigo As Integer)
        Dim programa = Instalar()
        Dim carpeta = Path.GetDirectoryName(programa)
        File.Delete(Path.Combine(carpeta, "RENROVAN001.dat"))
        For i = 1 To dats
            File.WriteAllText(Path.Combine(carpeta, $"RENROVAN00{i}.dat"), "Empresa=" & i)
        Next
        Dim r = Entorno.Correr(programa, "-noback", Sub() Entorno.Teclear(ventana, "Escape"))
        Assert.Equal(codigo, r.Codigo)
    End Sub

    <Theory>
    <InlineData("RENROVAN001.dat", 0)>
    <InlineData("copia.dat", 22)>
    Public Sub SinDatSeImportaUnoSalvoQueYaExista(nombre As String, codigo As Integer)
        Dim programa = Instalar()
        Dim carpeta = Path.GetDirectoryName(programa)
        Dim importado = Path.Combine(Path.GetDirectoryName(carpeta), "importar", nombre)
        Directory.CreateDirectory(Path.GetDirectoryName(importado))
        File.Move(Path.Combine(carpeta, "RENROVAN001.dat"), importado)
        File.WriteAllText(Path.Combine(carpeta, "copia.dat"), "")
        Dim r = Entorno.Correr(programa, "-pant -noback", Sub()
                                                             Entorno.Teclear("RENROVAN", "alt+i")
                                                             Entorno.Teclear("Importar", "type " & importado, "Return")
                                                             If codigo = 22 Then Threading.Thread.Sleep(2000) : Entorno.Teclear(Nothing, "Return")
                                                         End Sub)
        Assert.Equal(codigo, r.Codigo)
        Assert.Equal(codigo = 0, File.Exists(Path.Combine(carpeta, "RENROVAN001.dat")))
    End Sub

    <Fact>
    Public Sub LosErroresDeConfiguracionTerminanConSuCodigo()
        Assert.Equal(12, Entorno.Correr(Instalar("mala"), "-noback").Codigo)

        Dim sinApi = Instalar()
        File.WriteAllText(sinApi & ".config", File.ReadAllText(sinApi & ".config").Replace("http://127.0.0.1:5080/", ""))
        Assert.Equal(40, Entorno.Correr(sinApi, "-noback").Codigo)

        Dim rechazada = Instalar()
        File.WriteAllText(rechazada & ".config", File.ReadAllText(rechazada & ".config").Replace(":5080/", ":5081/"))
        Dim api = Path.Combine(Raiz(), "stubs", "api", "bin", "Release", "net10.0", "ApiStandIn.dll")
        Using otra = Process.Start(New ProcessStartInfo("dotnet", $"""{api}"" --urls http://127.0.0.1:5081 --Password otra") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Threading.Thread.Sleep(3000)
            Dim r = Entorno.Correr(rechazada, "-noback")
            otra.Kill()
            Assert.Equal(41, r.Codigo)
            Assert.Contains("Error al autenticar al usuario renrovan - ResponseCode Unauthorized", r.Salida)
        End Using

        Entorno.Ejecutar("DELETE FROM dbo.RENROVAN_USUARIOS WHERE ""U_NOMBRE"" = 'RENROVAN'")
        Assert.Equal(58, Correr("-noback").Codigo)
    End Sub

    <Fact>
    Public Sub UnErrorDeLaApiSinCuerpoSeInformaYLaActualizacionSigue()
        Dim programa = Instalar()
        File.WriteAllText(programa & ".config", File.ReadAllText(programa & ".config").Replace(":5080/", ":5082/"))
        Using api As New Net.HttpListener
            api.Prefixes.Add("http://127.0.0.1:5082/")
            api.Start()
            Threading.Tasks.Task.Run(Sub()
                                         Do
                                             Dim pedido = api.GetContext()
                                             Dim login = pedido.Request.Url.AbsolutePath = "/api/login"
                                             Dim cuerpo = Text.Encoding.UTF8.GetBytes(If(login, """token""", ""))
                                             pedido.Response.StatusCode = If(login, 200, 401)
                                             pedido.Response.OutputStream.Write(cuerpo, 0, cuerpo.Length)
                                             pedido.Response.Close()
                                         Loop
                                     End Sub)
            Dim r = Entorno.Correr(programa, "-noback")
            Assert.Equal(0, r.Codigo)
            Assert.Contains("Ha ocurrido un error al intentar obtener la lista de proyectos desde la API", r.Salida)
            Assert.Contains("Ha ocurrido un error al intentar obtener la lista de PRGs desde la API", r.Salida)
            Assert.Contains("Mensaje: Unauthorized", r.Salida)
        End Using
    End Sub

    <Fact>
    Public Sub LaActualizacionCompletaTraeTodoYCorreElBackup()
        Dim programa = Instalar()
        Dim r = Entorno.Correr(programa, "")
        Assert.Equal(0, r.Codigo)
        Assert.Equal({9990S, 9991S, 9999S}, Entorno.Tabla("SELECT Id FROM renrovan.Grupos WHERE Id > 9000 ORDER BY Id").Rows.Cast(Of DataRow).Select(Function(f) CShort(f(0))))
        Assert.Equal("Saldos", Valor("SELECT Nombre FROM renrovan.PreProcesos WHERE Id = 1"))
        Assert.Equal(10, Valor("SELECT IdNuevo FROM renrovan.Relaciones WHERE Tipo = 'C' AND IdOriginal = 101"))
        Assert.Equal(9999S, Valor("SELECT GrupoId FROM renrovan.Pantallas WHERE Id = 10"))
        Assert.Equal(7, Valor("SELECT Usuario FROM renrovan.Pantallas WHERE Id = 10"))
        For Each hija In {"BaseCampos", "SubPantallas", "Impresiones", "Botones", "Graficos", "Links"}
            Assert.Equal(2, Valor($"SELECT COUNT(*) FROM renrovan.{hija} WHERE PantallaId = 10 AND Usuario = 7"))
        Next
        Assert.Equal(0, Valor("SELECT COUNT(*) FROM renrovan.Pantallas WHERE Id = -3"))
        Assert.Equal({1}, Entorno.Tabla("SELECT Id FROM renrovan.Menu WHERE ProyectoId = 20").Rows.Cast(Of DataRow).Select(Function(f) CInt(f(0))))
        Assert.Equal(0, Valor("SELECT COUNT(*) FROM renrovan.Proyectos WHERE Id = -2"))
        Assert.Equal(2, Valor("SELECT COUNT(*) FROM dbo.RENROVAN_PRGS"))
        Assert.Contains("Backup terminado correctamente", r.Salida)
        Assert.True(File.Exists(Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(programa)), "Backuper", "Backup", $"001_{Date.Today:yyyyMMdd}.sql")))
        Assert.Equal(1, Valor("SELECT COUNT(*) FROM dbo.Log WHERE Mensaje = 'Pantalla ''Clientes (10)'' insertada correctamente'"))
    End Sub

    <Fact>
    Public Sub UnaPantallaMasNuevaEnLaApiSeActualizaConservandoLoLocal()
        Entorno.Ejecutar("INSERT INTO renrovan.Pantallas (Id, GrupoId, Nombre, Orden, Habilitada, ListaBlanca, ListaNegra, Modificacion) VALUES (10, 30, 'Vieja', 8, false, 'a', 'b', '2025-01-01');
                          INSERT INTO renrovan.BaseCampos (PantallaId, Id, Nombre) VALUES (10, 1, 'viejo'), (10, 5, 'sobra'), (10, -1, 'propio');")
        Assert.Equal(0, Correr("-pant -noback").Codigo)
        Dim p = Entorno.Tabla("SELECT * FROM renrovan.Pantallas WHERE Id = 10").Rows(0)
        Assert.Equal({"Clientes", "30", "8", "False", "a", "b"}, {p("Nombre"), p("GrupoId"), p("Orden"), p("Habilitada"), p("ListaBlanca"), p("ListaNegra")}.Select(Function(v) CStr(v)))
        Assert.True(CDate(p("Modificacion")) > Now.AddMinutes(-5))
        Assert.Equal({"propio", "campos 1", "campos 2"}, Entorno.Tabla("SELECT Nombre FROM renrovan.BaseCampos WHERE PantallaId = 10 ORDER BY Id").Rows.Cast(Of DataRow).Select(Function(f) CStr(f(0))))
    End Sub

    <Theory>
    <InlineData("2025-06-01T10:00:00", "", "Vieja")>
    <InlineData("2025-06-01T10:00:00", "-force", "Clientes")>
    <InlineData("2025-06-01T10:00:01", "-consulta", "Vieja")>
    <InlineData("2025-06-01T10:00:01", "-id 11", "Vieja")>
    <InlineData("2025-06-01T10:00:01", "-id 10", "Clientes")>
    Public Sub LaFechaForceConsultaEIdDecidenSiSeActualiza(local As String, args As String, nombre As String)
        Entorno.Ejecutar($"INSERT INTO renrovan.Pantallas (Id, GrupoId, Nombre, Habilitada, Modificacion) VALUES (10, 30, 'Vieja', true, '2025-06-01 10:00:00')")
        Api("pantallas", $"[{{ ""Id"": 10, ""Nombre"": ""Clientes"", ""Habilitada"": true, ""Modificacion"": ""{local}"" }}]")
        Assert.Equal(0, Correr("-pant -noback " & args).Codigo)
        Assert.Equal(nombre, Valor("SELECT Nombre FROM renrovan.Pantallas WHERE Id = 10"))
    End Sub

    <Fact>
    Public Sub UnHijoQueFallaDeshaceSoloSuPantalla()
        Api("pantallas", "[{ ""Id"": 10, ""Nombre"": ""Clientes"", ""Modificacion"": ""2025-06-01T10:00:00"" }, { ""Id"": 11, ""Nombre"": ""Otra"", ""Modificacion"": ""2025-06-01T10:00:00"" }]")
        Api("pantallas/10/links", "[{ ""PantallaId"": 10, ""Id"": 1, ""Nombre"": ""a"" }, { ""PantallaId"": 10, ""Id"": 1, ""Nombre"": ""repetido"" }]")
        Directory.CreateDirectory(Path.Combine(Datos, "pantallas", "11"))
        For Each hija In {"campos", "subpantallas", "impresiones", "botones", "graficos", "links"}
            Api($"pantallas/11/{hija}", "[]")
        Next
        Dim r = Correr("-pant -noback")
        Assert.Equal(0, r.Codigo)
        Assert.Equal({11}, Entorno.Tabla("SELECT Id FROM renrovan.Pantallas WHERE Id > 0 AND Id <> 6").Rows.Cast(Of DataRow).Select(Function(f) CInt(f(0))))
        Assert.Equal(0, Valor("SELECT COUNT(*) FROM renrovan.BaseCampos WHERE PantallaId = 10"))
    End Sub

    <Fact>
    Public Sub LosPreProcesosSeActualizanSiLaApiEsMasNueva()
        Entorno.Ejecutar("INSERT INTO renrovan.PreProcesos VALUES (1, 'Viejo', NULL, '2025-01-01', 7)")
        Assert.Equal(0, Correr("-pant -noback").Codigo)
        Assert.Equal("Saldos", Valor("SELECT Nombre FROM renrovan.PreProcesos WHERE Id = 1"))
        Assert.Equal(0, Valor("SELECT COUNT(*) FROM renrovan.PreProcesos WHERE Id = -1"))
    End Sub

    <Fact>
    Public Sub LosProyectosConservanLaConfiguracionEmpDelCliente()
        Entorno.Ejecutar("INSERT INTO renrovan.Proyectos VALUES (20, 'Viejo', NULL, '2025-01-01', 7);
                          INSERT INTO renrovan.Menu (ProyectoId, Id, Descripcion, EmpDescripcion, EmpVisible) VALUES (20, 1, 'Vieja', 'Mía', false);")
        Assert.Equal(0, Correr("-proy -noback").Codigo)
        Assert.Equal("Ventas", Valor("SELECT Nombre FROM renrovan.Proyectos WHERE Id = 20"))
        Dim m = Entorno.Tabla("SELECT * FROM renrovan.Menu WHERE ProyectoId = 20 ORDER BY Id")
        Assert.Equal({"1 Clientes Mía False", "2 Propia  "}, m.Rows.Cast(Of DataRow).Select(Function(f) $"{f("Id")} {f("Descripcion")} {f("EmpDescripcion")} {f("EmpVisible")}"))
        Assert.Equal(0, Valor("SELECT COUNT(*) FROM renrovan.Pantallas WHERE Id = 10"))
    End Sub

    <Fact>
    Public Sub LosPrgsSeAgreganDeshabilitadosYSeEditanConservandoHabilitacionYEmpresa()
        Entorno.Ejecutar("INSERT INTO dbo.RENROVAN_PRGS (""P_SISTEMA"", ""P_PROCESO"", ""P_DESCRIPCION"", ""P_HABILITA"", ""P_ID_EMP"") VALUES ('CON', 'ASIENTOS', 'viejo', false, 3)")
        Assert.Equal(0, Correr("-prg -noback").Codigo)
        Dim prgs = Entorno.Tabla("SELECT * FROM dbo.RENROVAN_PRGS ORDER BY ""RECNO""")
        Assert.Equal({"CON ASIENTOS Asientos False 3", "VEN FACTURAR Facturación False "}, prgs.Rows.Cast(Of DataRow).Select(Function(f) $"{f("P_SISTEMA")} {f("P_PROCESO")} {f("P_DESCRIPCION")} {f("P_HABILITA")} {f("P_ID_EMP")}"))
        Assert.Equal(0, Valor("SELECT COUNT(*) FROM renrovan.Pantallas WHERE Id = 10"))
    End Sub

    <Theory>
    <InlineData("", "no existe en el cliente")>
    <InlineData("INSERT INTO renrovan.Pantallas (Id, GrupoId, Nombre, Habilitada, Modificacion) VALUES (10, 30, 'Vieja', true, '2020-01-01');
                 INSERT INTO renrovan.PreProcesos VALUES (1, 'Viejo', NULL, '2020-01-01', 7);
                 INSERT INTO renrovan.Proyectos VALUES (20, 'Viejo', NULL, '2020-01-01', 7);
                 INSERT INTO dbo.RENROVAN_PRGS (""P_SISTEMA"", ""P_PROCESO"") VALUES ('VEN', 'FACTURAR'), ('CON', 'ASIENTOS');", "tiene una actualización pendiente")>
    Public Sub LaConsultaNoEscribeNada(locales As String, aviso As String)
        Entorno.Reiniciar(locales)
        Dim r = Correr("-consulta -noback")
        Assert.Equal(0, r.Codigo)
        Assert.Contains($"El PreProceso 'Saldos' (Id: 1) {aviso}", r.Salida)
        Assert.Contains($"La pantalla 'Clientes' (Id: 10) {aviso}", r.Salida)
        Assert.Contains($"El proyecto 'Ventas' (Id: 20) {aviso}", r.Salida)
        Assert.Contains($"El PRG 'CON' - ASIENTOS {aviso}", r.Salida)
        Assert.DoesNotContain("Error", r.Salida)
        Assert.Equal(0, Valor("SELECT (SELECT COUNT(*) FROM renrovan.Grupos WHERE Id > 9000) + (SELECT COUNT(*) FROM renrovan.Pantallas WHERE Nombre = 'Clientes') + (SELECT COUNT(*) FROM renrovan.Proyectos WHERE Nombre = 'Ventas') + (SELECT COUNT(*) FROM renrovan.PreProcesos WHERE Nombre = 'Saldos') + (SELECT COUNT(*) FROM dbo.RENROVAN_PRGS WHERE ""P_DESCRIPCION"" IS NOT NULL)"))
    End Sub

    <Fact>
    Public Sub LaMigracionPasaLasDefinicionesPropiasAV2()
        Assert.Equal(0, Correr("-pant -noback -migracion").Codigo)
        Dim nueva = CInt(Valor("SELECT IdNuevo FROM renrovan.Relaciones WHERE Tipo = 'C' AND IdOriginal = -1"))
        Assert.Equal("Ventas 'propias'", Valor($"SELECT Nombre FROM renrovan.Pantallas WHERE Id = {nueva}"))
        Assert.Equal(2, Valor($"SELECT COUNT(*) FROM renrovan.BaseCampos WHERE PantallaId = {nueva}"))
        Assert.Equal(3, Valor("SELECT COUNT(*) FROM renrovan.Relaciones WHERE IdOriginal < 0"))
    End Sub

    <Fact>
    Public Sub ElLauncherKeepopenYStopEsperanEnter()
        Assert.Contains("Grupos verificados correctamente" & Environment.NewLine & "Presione Enter para continuar...", Correr("-pant -noback -stop").Salida)
        Dim r = Correr("-pant -noback -launcher")
        Assert.DoesNotContain("Grupos verificados correctamente" & Environment.NewLine & "Presione Enter", r.Salida)
        Assert.EndsWith("Actualización finalizada" & Environment.NewLine & Environment.NewLine & "Presione Enter para continuar..." & Environment.NewLine, r.Salida)
        Assert.EndsWith("Presione Enter para continuar..." & Environment.NewLine & "Presione Enter para continuar..." & Environment.NewLine, Correr("-pant -noback -stop -keepopen").Salida)
    End Sub
End Class
