<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPrincipal
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPrincipal))
        Me.grpLog = New System.Windows.Forms.GroupBox()
        Me.rdLogTrace = New System.Windows.Forms.RadioButton()
        Me.rdLogDebug = New System.Windows.Forms.RadioButton()
        Me.rdLogNormal = New System.Windows.Forms.RadioButton()
        Me.btnEjecutar = New System.Windows.Forms.Button()
        Me.grpActualizar = New System.Windows.Forms.GroupBox()
        Me.rdActualizarPRG = New System.Windows.Forms.RadioButton()
        Me.rdActualizarProyectos = New System.Windows.Forms.RadioButton()
        Me.rdActualizarTodo = New System.Windows.Forms.RadioButton()
        Me.rdActualizarPantallas = New System.Windows.Forms.RadioButton()
        Me.chkFuerza = New System.Windows.Forms.CheckBox()
        Me.chkId = New System.Windows.Forms.CheckBox()
        Me.txtId = New System.Windows.Forms.TextBox()
        Me.chkBackup = New System.Windows.Forms.CheckBox()
        Me.lblTitulo = New System.Windows.Forms.Label()
        Me.chkMigracion = New System.Windows.Forms.CheckBox()
        Me.chkModoConsulta = New System.Windows.Forms.CheckBox()
        Me.grpLog.SuspendLayout()
        Me.grpActualizar.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpLog
        '
        Me.grpLog.Controls.Add(Me.rdLogTrace)
        Me.grpLog.Controls.Add(Me.rdLogDebug)
        Me.grpLog.Controls.Add(Me.rdLogNormal)
        Me.grpLog.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpLog.Location = New System.Drawing.Point(13, 82)
        Me.grpLog.Name = "grpLog"
        Me.grpLog.Size = New System.Drawing.Size(98, 103)
        Me.grpLog.TabIndex = 7
        Me.grpLog.TabStop = False
        Me.grpLog.Text = "Modo Log"
        '
        'rdLogTrace
        '
        Me.rdLogTrace.AutoSize = True
        Me.rdLogTrace.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdLogTrace.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdLogTrace.Location = New System.Drawing.Point(14, 73)
        Me.rdLogTrace.Name = "rdLogTrace"
        Me.rdLogTrace.Size = New System.Drawing.Size(62, 20)
        Me.rdLogTrace.TabIndex = 8
        Me.rdLogTrace.Text = "Trace"
        Me.rdLogTrace.UseVisualStyleBackColor = True
        '
        'rdLogDebug
        '
        Me.rdLogDebug.AutoSize = True
        Me.rdLogDebug.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdLogDebug.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdLogDebug.Location = New System.Drawing.Point(9, 47)
        Me.rdLogDebug.Name = "rdLogDebug"
        Me.rdLogDebug.Size = New System.Drawing.Size(67, 20)
        Me.rdLogDebug.TabIndex = 6
        Me.rdLogDebug.Text = "Debug"
        Me.rdLogDebug.UseVisualStyleBackColor = True
        '
        'rdLogNormal
        '
        Me.rdLogNormal.AutoSize = True
        Me.rdLogNormal.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdLogNormal.Checked = True
        Me.rdLogNormal.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdLogNormal.Location = New System.Drawing.Point(6, 21)
        Me.rdLogNormal.Name = "rdLogNormal"
        Me.rdLogNormal.Size = New System.Drawing.Size(70, 20)
        Me.rdLogNormal.TabIndex = 4
        Me.rdLogNormal.TabStop = True
        Me.rdLogNormal.Text = "Normal"
        Me.rdLogNormal.UseVisualStyleBackColor = True
        '
        'btnEjecutar
        '
        Me.btnEjecutar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnEjecutar.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnEjecutar.Location = New System.Drawing.Point(301, 235)
        Me.btnEjecutar.Name = "btnEjecutar"
        Me.btnEjecutar.Size = New System.Drawing.Size(101, 39)
        Me.btnEjecutar.TabIndex = 8
        Me.btnEjecutar.Text = "Ejecutar"
        Me.btnEjecutar.UseVisualStyleBackColor = True
        '
        'grpActualizar
        '
        Me.grpActualizar.Controls.Add(Me.rdActualizarPRG)
        Me.grpActualizar.Controls.Add(Me.rdActualizarProyectos)
        Me.grpActualizar.Controls.Add(Me.rdActualizarTodo)
        Me.grpActualizar.Controls.Add(Me.rdActualizarPantallas)
        Me.grpActualizar.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpActualizar.Location = New System.Drawing.Point(117, 82)
        Me.grpActualizar.Name = "grpActualizar"
        Me.grpActualizar.Size = New System.Drawing.Size(112, 132)
        Me.grpActualizar.TabIndex = 9
        Me.grpActualizar.TabStop = False
        Me.grpActualizar.Text = "Actualizar"
        '
        'rdActualizarPRG
        '
        Me.rdActualizarPRG.AutoSize = True
        Me.rdActualizarPRG.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdActualizarPRG.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdActualizarPRG.Location = New System.Drawing.Point(33, 99)
        Me.rdActualizarPRG.Name = "rdActualizarPRG"
        Me.rdActualizarPRG.Size = New System.Drawing.Size(62, 20)
        Me.rdActualizarPRG.TabIndex = 11
        Me.rdActualizarPRG.Text = "PRGs"
        Me.rdActualizarPRG.UseVisualStyleBackColor = True
        '
        'rdActualizarProyectos
        '
        Me.rdActualizarProyectos.AutoSize = True
        Me.rdActualizarProyectos.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdActualizarProyectos.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdActualizarProyectos.Location = New System.Drawing.Point(8, 73)
        Me.rdActualizarProyectos.Name = "rdActualizarProyectos"
        Me.rdActualizarProyectos.Size = New System.Drawing.Size(87, 20)
        Me.rdActualizarProyectos.TabIndex = 10
        Me.rdActualizarProyectos.Text = "Proyectos"
        Me.rdActualizarProyectos.UseVisualStyleBackColor = True
        '
        'rdActualizarTodo
        '
        Me.rdActualizarTodo.AutoSize = True
        Me.rdActualizarTodo.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdActualizarTodo.Checked = True
        Me.rdActualizarTodo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdActualizarTodo.Location = New System.Drawing.Point(36, 21)
        Me.rdActualizarTodo.Name = "rdActualizarTodo"
        Me.rdActualizarTodo.Size = New System.Drawing.Size(59, 20)
        Me.rdActualizarTodo.TabIndex = 9
        Me.rdActualizarTodo.TabStop = True
        Me.rdActualizarTodo.Text = "Todo"
        Me.rdActualizarTodo.UseVisualStyleBackColor = True
        '
        'rdActualizarPantallas
        '
        Me.rdActualizarPantallas.AutoSize = True
        Me.rdActualizarPantallas.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdActualizarPantallas.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdActualizarPantallas.Location = New System.Drawing.Point(11, 47)
        Me.rdActualizarPantallas.Name = "rdActualizarPantallas"
        Me.rdActualizarPantallas.Size = New System.Drawing.Size(82, 20)
        Me.rdActualizarPantallas.TabIndex = 8
        Me.rdActualizarPantallas.Text = "Pantallas"
        Me.rdActualizarPantallas.UseVisualStyleBackColor = True
        '
        'chkFuerza
        '
        Me.chkFuerza.AutoSize = True
        Me.chkFuerza.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkFuerza.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkFuerza.Location = New System.Drawing.Point(235, 91)
        Me.chkFuerza.Name = "chkFuerza"
        Me.chkFuerza.Size = New System.Drawing.Size(164, 20)
        Me.chkFuerza.TabIndex = 10
        Me.chkFuerza.Text = "¿Fuerza Actualización?"
        Me.chkFuerza.UseVisualStyleBackColor = True
        '
        'chkId
        '
        Me.chkId.AutoSize = True
        Me.chkId.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkId.Enabled = False
        Me.chkId.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkId.Location = New System.Drawing.Point(236, 171)
        Me.chkId.Name = "chkId"
        Me.chkId.Size = New System.Drawing.Size(71, 20)
        Me.chkId.TabIndex = 13
        Me.chkId.Text = "Solo ID"
        Me.chkId.UseVisualStyleBackColor = True
        '
        'txtId
        '
        Me.txtId.Enabled = False
        Me.txtId.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtId.Location = New System.Drawing.Point(313, 169)
        Me.txtId.Name = "txtId"
        Me.txtId.Size = New System.Drawing.Size(86, 22)
        Me.txtId.TabIndex = 12
        '
        'chkBackup
        '
        Me.chkBackup.AutoSize = True
        Me.chkBackup.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkBackup.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkBackup.Location = New System.Drawing.Point(264, 117)
        Me.chkBackup.Name = "chkBackup"
        Me.chkBackup.Size = New System.Drawing.Size(135, 20)
        Me.chkBackup.TabIndex = 14
        Me.chkBackup.Text = "¿Genera Backup?"
        Me.chkBackup.UseVisualStyleBackColor = True
        '
        'lblTitulo
        '
        Me.lblTitulo.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblTitulo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitulo.Location = New System.Drawing.Point(0, 0)
        Me.lblTitulo.Name = "lblTitulo"
        Me.lblTitulo.Padding = New System.Windows.Forms.Padding(4)
        Me.lblTitulo.Size = New System.Drawing.Size(414, 74)
        Me.lblTitulo.TabIndex = 15
        Me.lblTitulo.Text = resources.GetString("lblTitulo.Text")
        '
        'chkMigracion
        '
        Me.chkMigracion.AutoSize = True
        Me.chkMigracion.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkMigracion.Enabled = False
        Me.chkMigracion.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkMigracion.Location = New System.Drawing.Point(264, 143)
        Me.chkMigracion.Name = "chkMigracion"
        Me.chkMigracion.Size = New System.Drawing.Size(136, 20)
        Me.chkMigracion.TabIndex = 16
        Me.chkMigracion.Text = "¿Corre Migracion?"
        Me.chkMigracion.UseVisualStyleBackColor = True
        Me.chkMigracion.Visible = False
        '
        'chkModoConsulta
        '
        Me.chkModoConsulta.AutoSize = True
        Me.chkModoConsulta.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkModoConsulta.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkModoConsulta.Location = New System.Drawing.Point(251, 197)
        Me.chkModoConsulta.Name = "chkModoConsulta"
        Me.chkModoConsulta.Size = New System.Drawing.Size(148, 20)
        Me.chkModoConsulta.TabIndex = 17
        Me.chkModoConsulta.Text = "Modo Solo Consulta"
        Me.chkModoConsulta.UseVisualStyleBackColor = True
        '
        'frmPrincipal
        '
        Me.AcceptButton = Me.btnEjecutar
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(414, 286)
        Me.Controls.Add(Me.chkModoConsulta)
        Me.Controls.Add(Me.chkMigracion)
        Me.Controls.Add(Me.lblTitulo)
        Me.Controls.Add(Me.chkBackup)
        Me.Controls.Add(Me.chkId)
        Me.Controls.Add(Me.txtId)
        Me.Controls.Add(Me.chkFuerza)
        Me.Controls.Add(Me.grpActualizar)
        Me.Controls.Add(Me.btnEjecutar)
        Me.Controls.Add(Me.grpLog)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "frmPrincipal"
        Me.Text = "Launcher ZenraRa.Updater"
        Me.grpLog.ResumeLayout(False)
        Me.grpLog.PerformLayout()
        Me.grpActualizar.ResumeLayout(False)
        Me.grpActualizar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents grpLog As System.Windows.Forms.GroupBox
    Private WithEvents rdLogTrace As System.Windows.Forms.RadioButton
    Private WithEvents rdLogDebug As System.Windows.Forms.RadioButton
    Private WithEvents rdLogNormal As System.Windows.Forms.RadioButton
    Private WithEvents btnEjecutar As System.Windows.Forms.Button
    Private WithEvents grpActualizar As System.Windows.Forms.GroupBox
    Private WithEvents rdActualizarProyectos As System.Windows.Forms.RadioButton
    Private WithEvents rdActualizarTodo As System.Windows.Forms.RadioButton
    Private WithEvents rdActualizarPantallas As System.Windows.Forms.RadioButton
    Private WithEvents rdActualizarPRG As System.Windows.Forms.RadioButton
    Private WithEvents chkFuerza As System.Windows.Forms.CheckBox
    Private WithEvents chkId As System.Windows.Forms.CheckBox
    Private WithEvents txtId As System.Windows.Forms.TextBox
    Private WithEvents chkBackup As System.Windows.Forms.CheckBox
    Private WithEvents lblTitulo As System.Windows.Forms.Label
    Private WithEvents chkMigracion As System.Windows.Forms.CheckBox
    Private WithEvents chkModoConsulta As System.Windows.Forms.CheckBox

End Class
