''' <summary>
''' Windows form that turns the chosen options into a command line and launches ZenraRa.Updater.exe
''' from the current working directory. The two CheckedChanged handlers keep the ID checkbox and
''' textbox usable only when not updating everything. The run button appends switches in a fixed
''' order: -launcher, log mode, update mode, optional -id, then the flag switches. Escape ends the
''' application.
''' </summary>
Public Class frmPrincipal

    'Triggear las opciones de actualizacion
    Private Sub rdActualizarTodo_CheckedChanged(sender As Object, e As EventArgs) Handles rdActualizarTodo.CheckedChanged
        chkId.Enabled = Not rdActualizarTodo.Checked
        ' The textbox needs both conditions, so re-selecting a narrower mode restores it only if
        ' the ID flag was already checked.
        txtId.Enabled = Not rdActualizarTodo.Checked AndAlso chkId.Checked
    End Sub

    Private Sub chkId_CheckedChanged(sender As Object, e As EventArgs) Handles chkId.CheckedChanged
        txtId.Enabled = chkId.Checked
    End Sub


    Private Sub btnEjecutar_Click(sender As Object, e As EventArgs) Handles btnEjecutar.Click

        Dim argument As String = "-launcher"

        'Definimos el modo Log
        If rdLogDebug.Checked Then
            argument &= " -debug"
        ElseIf rdLogTrace.Checked Then
            argument &= " -trace"
        End If

        'Definimos el modo de actualizacion
        If rdActualizarPantallas.Checked Then
            argument &= " -pant"
        ElseIf rdActualizarProyectos.Checked Then
            argument &= " -proy"
        ElseIf rdActualizarPRG.Checked Then
            argument &= " -prg"
        End If

        Dim id As Integer? = Nothing

        'Obtenemos el ID
        If chkId.Enabled AndAlso chkId.Checked Then
            If txtId.Text.Trim.Length = 0 Then
                MessageBox.Show("Debe especificar un ID si marca la bandera")
                Return
            ElseIf Not Integer.TryParse(txtId.Text, New Integer) Then
                MessageBox.Show("El ID especificado no es válido")
                Return
            End If

            id = Integer.Parse(txtId.Text)

            ' Zero passes this check; only negative values are rejected.
            If id < 0 Then
                MessageBox.Show("El ID especificado debe ser mayor a 0")
                Return
            End If

            ' With debug, screens and ID 7, the text so far is "-launcher -debug -pant -id 7".
            argument &= " -id " & id.ToString
        End If

        'Seguimos con las banderas
        If chkFuerza.Checked Then
            argument &= " -force"
        End If

        ' Backup is inverted: an unchecked box adds -noback.
        If Not chkBackup.Checked Then
            argument &= " -noback"
        End If

        If chkMigracion.Checked Then
            argument &= " -migracion"
        End If

        If chkModoConsulta.Checked Then
            argument &= " -consulta"
        End If

        Dim start As New ProcessStartInfo()
        start.FileName = "ZenraRa.Updater.exe"
        start.Arguments = argument
        start.WorkingDirectory = IO.Directory.GetCurrentDirectory

        ' The null-conditional handles Start returning Nothing; disposing releases only the
        ' handle, not the launched process.
        Process.Start(start)?.Dispose()
    End Sub

    Private Sub frmPrincipal_KeyUp(sender As Object, e As KeyEventArgs) Handles MyBase.KeyUp
        If e.KeyCode = Keys.Escape Then
            Environment.Exit(0)
        End If
    End Sub


End Class
