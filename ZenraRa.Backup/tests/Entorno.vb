' Runs the built programs the way the README starts them, against the stand-ins that .ci/test starts
' (SQL Server stand-in on 127.0.0.1, FTP server in $FTP_DIR), with RENROVAN000 reset to semilla.sql.
Imports System.Diagnostics

Public Class Entorno
    Public Const Conexion = "Data Source=127.0.0.1;Initial Catalog=RENROVAN000;User ID=zenrara;Password=zenrara"
    Public Shared ReadOnly Binarios As String = Path.GetDirectoryName(GetType(Entorno).Assembly.Location)

    Public Shared Sub Reiniciar(Optional sqlAdicional As String = "")
        Ejecutar(File.ReadAllText(Path.Combine(Binarios, "semilla.sql")) & sqlAdicional)
    End Sub

    Public Shared Sub Ejecutar(sql As String)
        Using con As New SqlConnection(Conexion)
            con.Open()
            Call New SqlCommand(sql, con).ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Function Tabla(sql As String) As DataTable
        Dim dt As New DataTable()
        Call New SqlDataAdapter(sql, Conexion).Fill(dt)
        Return dt
    End Function

    ''' <summary>A new installation folder with the given .dat files (name, password) beside the program's folder.</summary>
    Public Shared Function Instalar(carpetaPrograma As String, ParamArray dats As String()) As String
        Dim raiz = Path.Combine(Path.GetTempPath(), "zenrara-" & Guid.NewGuid().ToString("N"))
        Dim destino = Path.Combine(raiz, carpetaPrograma)
        Directory.CreateDirectory(destino)
        For Each archivo In Directory.GetFiles(Binarios)
            File.Copy(archivo, Path.Combine(destino, Path.GetFileName(archivo)))
        Next
        For i = 0 To dats.Length - 1 Step 2
            File.WriteAllLines(Path.Combine(raiz, dats(i)), {"Empresa=" & CInt(dats(i).Substring(8, 3)), "Servidor=127.0.0.1", "Usuario=zenrara", "Password=" & dats(i + 1)})
        Next
        Return destino
    End Function

    ''' <summary>Runs mono program args in its folder; a teclas action drives its windows. Answers the exit code and the output.</summary>
    Public Shared Function Correr(programa As String, args As String, Optional teclas As Action = Nothing) As (Codigo As Integer, Salida As String)
        Dim info As New ProcessStartInfo("mono", $"""{programa}"" {args}") With {.UseShellExecute = False, .RedirectStandardOutput = True,
            .RedirectStandardError = True, .RedirectStandardInput = True, .WorkingDirectory = Path.GetDirectoryName(programa)}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(info)
            p.StandardInput.Close()
            Dim errores = p.StandardError.ReadToEndAsync()
            Dim salida = p.StandardOutput.ReadToEndAsync()
            teclas?.Invoke()
            If Not p.WaitForExit(120000) Then p.Kill()
            Return (p.ExitCode, salida.Result & errores.Result)
        End Using
    End Function

    ''' <summary>Waits for a window with that title (Nothing: the focused one) and sends it keys (xdotool key names) or text.</summary>
    Public Shared Sub Teclear(titulo As String, ParamArray acciones As String())
        If titulo IsNot Nothing Then
            Dim buscar = Process.Start(New ProcessStartInfo("xdotool", $"search --sync --onlyvisible --name ""{titulo}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim ventana = buscar.StandardOutput.ReadLine()
            buscar.WaitForExit()
            Threading.Thread.Sleep(1000)
            Process.Start("xdotool", $"windowfocus --sync {ventana}").WaitForExit()
        End If
        For Each accion In acciones
            Process.Start("xdotool", If(accion.StartsWith("type "), $"type ""{accion.Substring(5)}""", $"key {accion}")).WaitForExit()
            Threading.Thread.Sleep(200)
        Next
    End Sub
End Class
