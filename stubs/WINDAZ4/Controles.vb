' Stands in for the maker's library WINDAZ4: the dialogs that find or create a company's .dat file.
Imports System.Drawing

Namespace Controles
    Public Enum RenrovanMessageBoxButtons
        Empresa
        CrearImportarCancelar
    End Enum

    Public Enum RenrovanDialogResult
        Cancelar
        BtnEmpresa
        BtnSelectDat
        Crear
        Importar
    End Enum

    ''' <summary>
    ''' The fixed dialog of these forms. They serve console programs: they leave no Windows Forms
    ''' synchronization context on the thread, so a program that then blocks on its own async work
    ''' doesn't wait on a message loop that no longer runs.
    ''' </summary>
    Public Class Dialogo
        Inherits Form

        Shared Sub New()
            WindowsFormsSynchronizationContext.AutoInstall = False
        End Sub

        Public Sub New(titulo As String, ancho As Integer, alto As Integer)
            Text = titulo
            ClientSize = New Size(ancho, alto)
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterScreen
            MaximizeBox = False
            MinimizeBox = False
        End Sub

        ''' <summary>Adds Aceptar, which runs aceptar, and Cancelar at the bottom right.</summary>
        Protected Sub AgregarBotones(aceptar As Action)
            Dim botonAceptar As New Button With {.Text = "Aceptar", .Location = New Point(ClientSize.Width - 176, ClientSize.Height - 38)}
            Dim botonCancelar As New Button With {.Text = "Cancelar", .Location = New Point(ClientSize.Width - 95, ClientSize.Height - 38), .DialogResult = DialogResult.Cancel}
            AddHandler botonAceptar.Click, Sub() aceptar()
            Controls.AddRange({botonAceptar, botonCancelar})
            AcceptButton = botonAceptar
            CancelButton = botonCancelar
        End Sub
    End Class

    ''' <summary>A message box with the button sets of the company configuration; closing it answers Cancelar.</summary>
    Public Class RenrovanMessagebox
        Public Shared Function Show(texto As String, caption As String, botones As RenrovanMessageBoxButtons, icono As MessageBoxIcon) As RenrovanDialogResult
            Dim opciones = If(botones = RenrovanMessageBoxButtons.Empresa,
                {("&Crear empresa", RenrovanDialogResult.BtnEmpresa), ("&Seleccionar DAT", RenrovanDialogResult.BtnSelectDat), ("Cancelar", RenrovanDialogResult.Cancelar)},
                {("&Crear", RenrovanDialogResult.Crear), ("&Importar", RenrovanDialogResult.Importar), ("Cancelar", RenrovanDialogResult.Cancelar)})
            Dim resultado = RenrovanDialogResult.Cancelar
            Using f As New Dialogo(If(caption = "", "RENROVAN", caption), 420, 110)
                f.Controls.Add(New Label With {.Text = texto, .Location = New Point(12, 12), .Size = New Size(396, 44)})
                For i = 0 To opciones.Length - 1
                    Dim opcion = opciones(i)
                    Dim boton As New Button With {.Text = opcion.Item1, .Location = New Point(12 + i * 136, 66), .Size = New Size(124, 30)}
                    AddHandler boton.Click, Sub()
                                                resultado = opcion.Item2
                                                f.Close()
                                            End Sub
                    f.Controls.Add(boton)
                    If opcion.Item2 = RenrovanDialogResult.Cancelar Then f.CancelButton = boton
                Next
                f.ShowDialog()
            End Using
            Return resultado
        End Function
    End Class

    Namespace Formularios
        ''' <summary>Asks the company's number, SQL server, user and password and writes RENROVAN<nnn>.dat in the current folder.</summary>
        Public Class frmCreateIni
            Inherits Dialogo

            Private ReadOnly campos As New Dictionary(Of String, TextBox)
            Public Property Ini As String = String.Empty

            Public Sub New()
                MyBase.New("Crear configuración", 320, 170)
                For Each nombre In {"Empresa", "Servidor", "Usuario", "Password"}
                    Controls.Add(New Label With {.Text = nombre, .Location = New Point(12, 15 + campos.Count * 30), .AutoSize = True})
                    Dim caja As New TextBox With {.Name = "txt" & nombre, .Location = New Point(100, 12 + campos.Count * 30), .Width = 200, .UseSystemPasswordChar = nombre = "Password"}
                    campos(nombre) = caja
                    Controls.Add(caja)
                Next
                AgregarBotones(AddressOf Aceptar)
            End Sub

            Private Sub Aceptar()
                Dim empresa As Integer
                If Not Integer.TryParse(campos("Empresa").Text, empresa) OrElse empresa < 0 OrElse campos("Servidor").Text.Trim().Length = 0 Then
                    MessageBox.Show("Indique el número de empresa y el servidor", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                Ini = Path.Combine(Directory.GetCurrentDirectory(), $"RENROVAN{empresa:D3}.dat")
                Miscelaneas.EscribirIni(Ini, empresa, campos("Servidor").Text.Trim(), campos("Usuario").Text.Trim(), campos("Password").Text)
                DialogResult = DialogResult.OK
            End Sub
        End Class

        ''' <summary>
        ''' Lists the RENROVAN*.dat files of the program's folder (its parent for a program in a
        ''' "Backuper" folder) to pick one; SelectedIni stays empty when closed without a choice.
        ''' </summary>
        Public Class frmSeleccionarEmpresa
            Inherits Dialogo

            Private ReadOnly lista As New ListBox With {.Location = New Point(12, 12), .Size = New Size(296, 120)}
            Public Property SelectedIni As String = String.Empty

            Public Sub New()
                MyBase.New("Seleccionar empresa", 320, 180)
                Dim carpeta = Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location)
                If carpeta.EndsWith("Backuper") Then carpeta = Directory.GetParent(carpeta).FullName
                lista.Items.AddRange(Directory.GetFiles(carpeta, "RENROVAN*.dat").OrderBy(Function(f) f).ToArray())
                If lista.Items.Count > 0 Then lista.SelectedIndex = 0
                Controls.Add(lista)
                AgregarBotones(Sub()
                                   SelectedIni = CStr(lista.SelectedItem)
                                   DialogResult = DialogResult.OK
                               End Sub)
            End Sub
        End Class
    End Namespace
End Namespace
