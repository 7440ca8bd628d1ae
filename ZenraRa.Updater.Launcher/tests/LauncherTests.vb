' Prueba el formulario real: una copia de este ejecutable, con el nombre del actualizador, graba
' en args.txt los argumentos con que lo inicia el launcher.
Module Grabador
    ''' <summary>
    ''' Runs when this assembly is copied as ZenraRa.Updater.exe and started by the launcher. It
    ''' writes one argument per line to args.txt in the working directory, which the launcher sets
    ''' to the temp folder.
    ''' </summary>
    Sub Main(args As String())
        File.WriteAllLines("args.txt", args)
    End Sub
End Module

Public Class LauncherTests

    ''' <summary>
    ''' Searches nested controls too and takes the first match. A missing name throws.
    ''' </summary>
    Private Shared Function Ctl(Of T As Control)(f As Form, nombre As String) As T
        Return CType(f.Controls.Find(nombre, True)(0), T)
    End Function

    ' Ejecuta el formulario en una carpeta temporal y devuelve los argumentos recibidos (o Nothing)
    ' y los mensajes mostrados.
    Private Shared Function Ejecutar(preparar As Action(Of Form), mensajes As List(Of String)) As String()
        Dim carpeta = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(carpeta)
        ' The launcher starts ZenraRa.Updater.exe by a relative name from the current directory,
        ' so the copy and the directory change must both happen before the click.
        File.Copy(GetType(LauncherTests).Assembly.Location, Path.Combine(carpeta, "ZenraRa.Updater.exe"))
        Dim anterior = Directory.GetCurrentDirectory()
        Directory.SetCurrentDirectory(carpeta)
        Try
            ' Message boxes are modal and would block PerformClick. The timer still fires inside
            ' their loop, records the text from a non-public field, and closes the box so the
            ' handler can return.
            Using f As New frmPrincipal, cerrador As New Timer With {.Interval = 200}
                AddHandler cerrador.Tick, Sub()
                                              For Each abierto As Form In Application.OpenForms.Cast(Of Form).ToList()
                                                  If abierto.GetType().Name = "MessageBoxForm" Then
                                                      mensajes.Add(CStr(abierto.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(abierto)))
                                                      abierto.Close()
                                                  End If
                                              Next
                                          End Sub
                f.Show()
                preparar(f)
                cerrador.Start()
                ' PerformClick runs btnEjecutar_Click synchronously, including any message box it
                ' shows.
                Ctl(Of Button)(f, "btnEjecutar").PerformClick()
            End Using
            Application.DoEvents()
            Dim archivo = Path.Combine(carpeta, "args.txt")
            ' Waits up to 40 × 100 ms = 4 s for the child to write args.txt. After finding it,
            ' waits 200 ms more so the write is finished before reading.
            For i = 1 To 40
                If File.Exists(archivo) Then Threading.Thread.Sleep(200) : Return File.ReadAllLines(archivo)
                Threading.Thread.Sleep(100)
            Next
            ' No file means the handler returned before starting the updater.
            Return Nothing
        Finally
            ' Restores the directory even when the run throws, since the current directory is
            ' shared by the whole process.
            Directory.SetCurrentDirectory(anterior)
        End Try
    End Function

    <Fact>
    Public Sub EjecutarIniciaElActualizadorConLasOpcionesDelFormulario()
        Dim mensajes As New List(Of String)
        Dim args = Ejecutar(Sub(f)
                                Ctl(Of RadioButton)(f, "rdLogTrace").Checked = True
                                Ctl(Of RadioButton)(f, "rdActualizarPantallas").Checked = True
                                Ctl(Of CheckBox)(f, "chkId").Checked = True
                                Ctl(Of TextBox)(f, "txtId").Text = "42"
                                Ctl(Of CheckBox)(f, "chkFuerza").Checked = True
                                Ctl(Of CheckBox)(f, "chkModoConsulta").Checked = True
                            End Sub, mensajes)
        ' The order follows the handler: log, mode, id, flags. "-noback" appears because chkBackup
        ' is left unchecked, and WriteAllLines splits "-id 42" into two entries.
        Assert.Equal({"-launcher", "-trace", "-pant", "-id", "42", "-force", "-noback", "-consulta"}, args)
        Assert.Empty(mensajes)
    End Sub

    <Fact>
    Public Sub ConBackupYPorDefectoNoSeEnviaNoback()
        Dim args = Ejecutar(Sub(f) Ctl(Of CheckBox)(f, "chkBackup").Checked = True, New List(Of String))
        Assert.Equal({"-launcher"}, args)
    End Sub

    <Theory>
    <InlineData("", "Debe especificar un ID si marca la bandera")>
    <InlineData("abc", "El ID especificado no es válido")>
    <InlineData("1.5", "El ID especificado no es válido")>
    <InlineData("-3", "El ID especificado debe ser mayor a 0")>
    Public Sub UnIdInvalidoMuestraSuMensajeYNoIniciaNada(id As String, mensaje As String)
        Dim mensajes As New List(Of String)
        Dim args = Ejecutar(Sub(f)
                                Ctl(Of RadioButton)(f, "rdActualizarProyectos").Checked = True
                                Ctl(Of CheckBox)(f, "chkId").Checked = True
                                Ctl(Of TextBox)(f, "txtId").Text = id
                            End Sub, mensajes)
        Assert.Null(args)
        Assert.Equal({mensaje}, mensajes)
    End Sub

    <Fact>
    Public Sub TodoDeshabilitaLaEleccionDeId()
        ' CheckedChanged handlers run on property changes, so the form never needs to be shown.
        Using f As New frmPrincipal
            Ctl(Of RadioButton)(f, "rdActualizarPRG").Checked = True
            Ctl(Of CheckBox)(f, "chkId").Checked = True
            Assert.True(Ctl(Of TextBox)(f, "txtId").Enabled)
            Ctl(Of RadioButton)(f, "rdActualizarTodo").Checked = True
            Assert.False(Ctl(Of CheckBox)(f, "chkId").Enabled)
            Assert.False(Ctl(Of TextBox)(f, "txtId").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub EscapeTerminaElPrograma()
        Dim exe = GetType(frmPrincipal).Assembly.Location
        ' Starts the real launcher under mono and waits for its window to become visible.
        Using p = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False})
            Dim ventana = Process.Start(New ProcessStartInfo("xdotool", "search --sync --onlyvisible --name ""Launcher ZenraRa.Updater""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim id = ventana.StandardOutput.ReadLine()
            ventana.WaitForExit()
            Dim termino = False
            For i = 1 To 10
                ' Escape is sent up to 10 times, with 1.5 s waits, in case the window does not yet
                ' take keys. The process is killed if it is still running after that.
                Process.Start("xdotool", "key --window " & id & " Escape").WaitForExit()
                termino = p.WaitForExit(1500)
                If termino Then Exit For
            Next
            If Not termino Then p.Kill()
            Assert.True(termino)
            ' The KeyUp handler ends the process with Environment.Exit(0).
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

End Class
