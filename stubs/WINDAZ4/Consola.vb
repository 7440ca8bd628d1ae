' Stands in for the maker's library WINDAZ4: console, exit codes, global settings and the .dat file.
Imports NLog

Namespace Enums
    Public Enum ColoresConsola
        Monocromo
        Multicolor
        Automático
    End Enum
End Namespace

Public Enum ExitCodes
    OK = 0
    Backup = 5
    BaseDatos = 12
    DatINI = 20
    Cancelado = 21
    YaExiste = 22
    ParametroInvalido = 30
End Enum

Public Class GlobalVars
    Public Shared nEmpresa As Integer
    Public Shared servidorSQL As String
    Public Shared usuarioSQL As String
    Public Shared passwordSQL As String
End Class

Public Class Miscelaneas
    ''' <summary>Reads a RENROVAN*.dat: lines "Empresa=", "Servidor=", "Usuario=" and "Password=".</summary>
    Public Shared Sub LeerIni(archivo As String)
        For Each linea In File.ReadAllLines(archivo)
            Dim partes = linea.Split({"="c}, 2)
            If partes.Length < 2 Then Continue For
            Select Case partes(0).Trim().ToLowerInvariant()
                Case "empresa" : GlobalVars.nEmpresa = Integer.Parse(partes(1).Trim())
                Case "servidor" : GlobalVars.servidorSQL = partes(1).Trim()
                Case "usuario" : GlobalVars.usuarioSQL = partes(1).Trim()
                Case "password" : GlobalVars.passwordSQL = partes(1)
            End Select
        Next
    End Sub

    Public Shared Sub EscribirIni(archivo As String, empresa As Integer, servidor As String, usuario As String, password As String)
        File.WriteAllLines(archivo, {"Empresa=" & empresa, "Servidor=" & servidor, "Usuario=" & usuario, "Password=" & password})
    End Sub
End Class

''' <summary>
''' Writes each message to the console (indented by the digit of the method, in its level's colour,
''' nothing below NivelLog) and logs it through NLog at its level. ModoStop pauses after each success
''' and error message while Modo is Info.
''' </summary>
Public Class CustomConsole
    Public Enum ModoConsola
        Info
        Debug
    End Enum

    Private Shared ReadOnly logger As Logger = LogManager.GetLogger("ZenraRa")

    Public Property EscribeNivel As Boolean
    Public Property UsaColores As Enums.ColoresConsola = Enums.ColoresConsola.Multicolor
    Public Property NivelLog As LogLevel = LogLevel.Info
    Public Property ModoStop As Boolean
    Public Property Modo As ModoConsola = ModoConsola.Info

    Public Sub Presentacion(titulo As String, caption As String, ancho As Integer, alto As Integer, anchoBuffer As Integer, altoBuffer As Integer, anchoLinea As Integer)
        Try
            Console.Title = caption
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is PlatformNotSupportedException
        End Try
        Console.WriteLine(New String("="c, anchoLinea))
        Console.WriteLine(titulo.PadLeft((anchoLinea + titulo.Length) \ 2))
        Console.WriteLine(New String("="c, anchoLinea))
    End Sub

    Public Sub WriteLine(texto As String)
        Console.WriteLine(texto)
    End Sub

    Public Sub ReadEnter()
        Console.WriteLine("Presione Enter para continuar...")
        Console.ReadLine()
    End Sub

    Private Sub Escribir(nivel As LogLevel, palabra As String, color As ConsoleColor, profundidad As Integer, pausa As Boolean, formato As String, args As Object())
        If nivel < NivelLog Then Return
        Dim mensaje = String.Format(formato, args)
        logger.Log(nivel, mensaje)
        Dim colorea = UsaColores = Enums.ColoresConsola.Multicolor OrElse (UsaColores = Enums.ColoresConsola.Automático AndAlso Not Console.IsOutputRedirected)
        If colorea Then Console.ForegroundColor = color
        Console.WriteLine(New String(" "c, (profundidad - 1) * 2) & If(EscribeNivel, "[" & palabra & "] ", "") & mensaje)
        If colorea Then Console.ResetColor()
        If pausa AndAlso ModoStop AndAlso Modo = ModoConsola.Info Then ReadEnter()
    End Sub

    Public Sub Info(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Info, "INFO", ConsoleColor.White, 1, False, formato, args)
    End Sub
    Public Sub Info2(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Info, "INFO", ConsoleColor.White, 2, False, formato, args)
    End Sub
    Public Sub Info3(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Info, "INFO", ConsoleColor.White, 3, False, formato, args)
    End Sub
    Public Sub Debug(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Debug, "DEBUG", ConsoleColor.Cyan, 1, False, formato, args)
    End Sub
    Public Sub Debug2(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Debug, "DEBUG", ConsoleColor.Cyan, 2, False, formato, args)
    End Sub
    Public Sub Debug3(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Debug, "DEBUG", ConsoleColor.Cyan, 3, False, formato, args)
    End Sub
    Public Sub Debug4(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Debug, "DEBUG", ConsoleColor.Cyan, 4, False, formato, args)
    End Sub
    Public Sub Trace2(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Trace, "TRACE", ConsoleColor.DarkGray, 2, False, formato, args)
    End Sub
    Public Sub Trace3(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Trace, "TRACE", ConsoleColor.DarkGray, 3, False, formato, args)
    End Sub
    Public Sub Trace4(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Trace, "TRACE", ConsoleColor.DarkGray, 4, False, formato, args)
    End Sub
    Public Sub Warn(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Warn, "WARN", ConsoleColor.Yellow, 1, False, formato, args)
    End Sub
    Public Sub Warn2(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Warn, "WARN", ConsoleColor.Yellow, 2, False, formato, args)
    End Sub
    Public Sub [Error](formato As String, ParamArray args As Object())
        Escribir(LogLevel.Error, "ERROR", ConsoleColor.Red, 1, True, formato, args)
    End Sub
    Public Sub Error2(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Error, "ERROR", ConsoleColor.Red, 2, True, formato, args)
    End Sub
    Public Sub Error3(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Error, "ERROR", ConsoleColor.Red, 3, True, formato, args)
    End Sub
    Public Sub Error4(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Error, "ERROR", ConsoleColor.Red, 4, True, formato, args)
    End Sub
    Public Sub Success(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Info, "OK", ConsoleColor.Green, 1, True, formato, args)
    End Sub
    Public Sub Success2(formato As String, ParamArray args As Object())
        Escribir(LogLevel.Info, "OK", ConsoleColor.Green, 2, True, formato, args)
    End Sub
End Class
