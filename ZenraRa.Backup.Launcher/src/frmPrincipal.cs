/*
 * Builds a command line for the backup console program from a fixed dialog and starts that program
 * in the current directory. InitializeComponent creates each control and assigns it through a
 * wrapper property, and the setters for the button and three checkboxes attach their handlers as
 * each control is assigned. The checkbox handlers keep each optional text box, and the negative-ID
 * box, enabled only while its checkbox is ticked. A click reads the options, rejects blank or
 * non-numeric input with a message, quotes free text through QuoteArg and launches the process
 * without waiting for it. Escape ends the launcher at once.
 */
using System;
using System.Drawing;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace ZenraRa.Backup.Launcher
{
    /// <summary>
    /// All option state lives in the controls themselves and is read once per click. The form keeps
    /// no other fields besides the control backing fields.
    /// </summary>
    public class frmPrincipal : Form
    {

        // Form overrides dispose to clean up the component list.
        [DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                // Nothing in this form assigns components, so it stays null and this branch is
                // skipped. The check keeps Dispose valid whether or not the container is ever
                // created.
                if (disposing && components != null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                // Runs in finally so the base form still releases its handle and child controls
                // even if disposing the container throws.
                base.Dispose(disposing);
            }
        }

        // Required by the Windows Form Designer
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// The designer defaults are Debug logging, back up everything, local only, and the three
        /// text inputs disabled until their checkboxes are ticked.
        /// </summary>
        public frmPrincipal()
        {
            // The handler is attached before InitializeComponent sets KeyPreview. It still
            // receives keys from child controls, because KeyPreview is set before the form is
            // shown.
            KeyUp += new KeyEventHandler(frmPrincipal_KeyUp);
            // The designer sets the text boxes and the negative-ID box to disabled directly.
            // CheckedChanged fires only on a change, and their checkboxes start unchecked, so no
            // handler runs to set that initial state.
            InitializeComponent();
        }

        // NOTE: The following procedure is required by the Windows Form Designer
        // It can be modified using the Windows Form Designer.  
        // Do not modify it using the code editor.
        [DebuggerStepThrough()]
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPrincipal));
            btnEjecutar = new Button();
            txtId = new TextBox();
            grpLog = new GroupBox();
            rdLogTrace = new RadioButton();
            rdLogDebug = new RadioButton();
            rdLogNormal = new RadioButton();
            grpBackupDe = new GroupBox();
            rdBackupProyectos = new RadioButton();
            rdBackupTodo = new RadioButton();
            rdBackupPantallas = new RadioButton();
            chkLocal = new CheckBox();
            chkNombre = new CheckBox();
            txtNombre = new TextBox();
            chkId = new CheckBox();
            lblTitulo = new Label();
            chkGrupo = new CheckBox();
            txtGrupo = new TextBox();
            chkAbrir = new CheckBox();
            chkStop = new CheckBox();
            chkIdNegativo = new CheckBox();
            grpLog.SuspendLayout();
            grpBackupDe.SuspendLayout();
            this.SuspendLayout();
            // btnEjecutar
            btnEjecutar.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            btnEjecutar.Font = new Font("Microsoft Sans Serif", 12f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            btnEjecutar.Location = new Point(258, 318);
            btnEjecutar.Name = "btnEjecutar";
            btnEjecutar.Size = new Size(150, 50);
            btnEjecutar.TabIndex = 0;
            btnEjecutar.Text = "Generar";
            btnEjecutar.UseVisualStyleBackColor = true;
            // txtId
            txtId.Enabled = false;
            txtId.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            txtId.Location = new Point(322, 233);
            txtId.Name = "txtId";
            txtId.Size = new Size(86, 22);
            txtId.TabIndex = 4;
            // grpLog
            grpLog.Controls.Add(rdLogTrace);
            grpLog.Controls.Add(rdLogDebug);
            grpLog.Controls.Add(rdLogNormal);
            grpLog.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            grpLog.Location = new Point(12, 149);
            grpLog.Name = "grpLog";
            grpLog.Size = new Size(98, 103);
            grpLog.TabIndex = 6;
            grpLog.TabStop = false;
            grpLog.Text = "Modo Log";
            // rdLogTrace
            rdLogTrace.AutoSize = true;
            rdLogTrace.CheckAlign = ContentAlignment.MiddleRight;
            rdLogTrace.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            rdLogTrace.Location = new Point(14, 73);
            rdLogTrace.Name = "rdLogTrace";
            rdLogTrace.Size = new Size(62, 20);
            rdLogTrace.TabIndex = 8;
            rdLogTrace.Text = "Trace";
            rdLogTrace.UseVisualStyleBackColor = true;
            // rdLogDebug
            rdLogDebug.AutoSize = true;
            rdLogDebug.CheckAlign = ContentAlignment.MiddleRight;
            rdLogDebug.Checked = true;
            rdLogDebug.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            rdLogDebug.Location = new Point(9, 47);
            rdLogDebug.Name = "rdLogDebug";
            rdLogDebug.Size = new Size(67, 20);
            rdLogDebug.TabIndex = 6;
            rdLogDebug.TabStop = true;
            rdLogDebug.Text = "Debug";
            rdLogDebug.UseVisualStyleBackColor = true;
            // rdLogNormal
            rdLogNormal.AutoSize = true;
            rdLogNormal.CheckAlign = ContentAlignment.MiddleRight;
            rdLogNormal.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            rdLogNormal.Location = new Point(6, 21);
            rdLogNormal.Name = "rdLogNormal";
            rdLogNormal.Size = new Size(70, 20);
            rdLogNormal.TabIndex = 4;
            rdLogNormal.Text = "Normal";
            rdLogNormal.UseVisualStyleBackColor = true;
            // grpBackupDe
            grpBackupDe.Controls.Add(rdBackupProyectos);
            grpBackupDe.Controls.Add(rdBackupTodo);
            grpBackupDe.Controls.Add(rdBackupPantallas);
            grpBackupDe.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            grpBackupDe.Location = new Point(116, 149);
            grpBackupDe.Name = "grpBackupDe";
            grpBackupDe.Size = new Size(112, 106);
            grpBackupDe.TabIndex = 7;
            grpBackupDe.TabStop = false;
            grpBackupDe.Text = "Backup De";
            // rdBackupProyectos
            rdBackupProyectos.AutoSize = true;
            rdBackupProyectos.CheckAlign = ContentAlignment.MiddleRight;
            rdBackupProyectos.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            rdBackupProyectos.Location = new Point(8, 73);
            rdBackupProyectos.Name = "rdBackupProyectos";
            rdBackupProyectos.Size = new Size(87, 20);
            rdBackupProyectos.TabIndex = 10;
            rdBackupProyectos.Text = "Proyectos";
            rdBackupProyectos.UseVisualStyleBackColor = true;
            // rdBackupTodo
            rdBackupTodo.AutoSize = true;
            rdBackupTodo.CheckAlign = ContentAlignment.MiddleRight;
            rdBackupTodo.Checked = true;
            rdBackupTodo.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            rdBackupTodo.Location = new Point(36, 21);
            rdBackupTodo.Name = "rdBackupTodo";
            rdBackupTodo.Size = new Size(59, 20);
            rdBackupTodo.TabIndex = 9;
            rdBackupTodo.TabStop = true;
            rdBackupTodo.Text = "Todo";
            rdBackupTodo.UseVisualStyleBackColor = true;
            // rdBackupPantallas
            rdBackupPantallas.AutoSize = true;
            rdBackupPantallas.CheckAlign = ContentAlignment.MiddleRight;
            rdBackupPantallas.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            rdBackupPantallas.Location = new Point(11, 47);
            rdBackupPantallas.Name = "rdBackupPantallas";
            rdBackupPantallas.Size = new Size(82, 20);
            rdBackupPantallas.TabIndex = 8;
            rdBackupPantallas.Text = "Pantallas";
            rdBackupPantallas.UseVisualStyleBackColor = true;
            // chkLocal
            chkLocal.AutoSize = true;
            chkLocal.CheckAlign = ContentAlignment.MiddleRight;
            chkLocal.Checked = true;
            chkLocal.CheckState = CheckState.Checked;
            chkLocal.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            chkLocal.Location = new Point(236, 159);
            chkLocal.Name = "chkLocal";
            chkLocal.Size = new Size(101, 20);
            chkLocal.TabIndex = 8;
            chkLocal.Text = "¿Solo local?";
            chkLocal.UseVisualStyleBackColor = true;
            // chkNombre
            chkNombre.AutoSize = true;
            chkNombre.CheckAlign = ContentAlignment.MiddleRight;
            chkNombre.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            chkNombre.Location = new Point(236, 185);
            chkNombre.Name = "chkNombre";
            chkNombre.Size = new Size(146, 20);
            chkNombre.TabIndex = 9;
            chkNombre.Text = "¿Nombre Especial?";
            chkNombre.UseVisualStyleBackColor = true;
            // txtNombre
            txtNombre.Enabled = false;
            txtNombre.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            txtNombre.Location = new Point(237, 205);
            txtNombre.Name = "txtNombre";
            txtNombre.Size = new Size(171, 22);
            txtNombre.TabIndex = 10;
            // chkId
            chkId.AutoSize = true;
            chkId.CheckAlign = ContentAlignment.MiddleRight;
            chkId.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            chkId.Location = new Point(245, 235);
            chkId.Name = "chkId";
            chkId.Size = new Size(71, 20);
            chkId.TabIndex = 11;
            chkId.Text = "Solo ID";
            chkId.UseVisualStyleBackColor = true;
            // lblTitulo
            lblTitulo.Dock = DockStyle.Top;
            lblTitulo.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            lblTitulo.Location = new Point(0, 0);
            lblTitulo.Name = "lblTitulo";
            lblTitulo.Padding = new Padding(4);
            lblTitulo.Size = new Size(414, 136);
            lblTitulo.TabIndex = 12;
            lblTitulo.Text = resources.GetString("lblTitulo.Text");
            // chkGrupo
            chkGrupo.AutoSize = true;
            chkGrupo.CheckAlign = ContentAlignment.MiddleRight;
            chkGrupo.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            chkGrupo.Location = new Point(221, 289);
            chkGrupo.Name = "chkGrupo";
            chkGrupo.Size = new Size(95, 20);
            chkGrupo.TabIndex = 14;
            chkGrupo.Text = "Solo Grupo";
            chkGrupo.UseVisualStyleBackColor = true;
            // txtGrupo
            txtGrupo.Enabled = false;
            txtGrupo.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            txtGrupo.Location = new Point(322, 287);
            txtGrupo.Name = "txtGrupo";
            txtGrupo.Size = new Size(86, 22);
            txtGrupo.TabIndex = 13;
            // chkAbrir
            chkAbrir.AutoSize = true;
            chkAbrir.CheckAlign = ContentAlignment.MiddleRight;
            chkAbrir.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            chkAbrir.Location = new Point(38, 322);
            chkAbrir.Name = "chkAbrir";
            chkAbrir.Size = new Size(181, 20);
            chkAbrir.TabIndex = 15;
            chkAbrir.Text = "¿Abrir archivo al terminar?";
            chkAbrir.UseVisualStyleBackColor = true;
            // chkStop
            chkStop.AutoSize = true;
            chkStop.CheckAlign = ContentAlignment.MiddleRight;
            chkStop.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            chkStop.Location = new Point(12, 348);
            chkStop.Name = "chkStop";
            chkStop.Size = new Size(207, 20);
            chkStop.TabIndex = 16;
            chkStop.Text = "¿Mantener abierta la consola?";
            chkStop.UseVisualStyleBackColor = true;
            // chkIdNegativo
            chkIdNegativo.AutoSize = true;
            chkIdNegativo.CheckAlign = ContentAlignment.MiddleRight;
            chkIdNegativo.Enabled = false;
            chkIdNegativo.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            chkIdNegativo.Location = new Point(245, 261);
            chkIdNegativo.Name = "chkIdNegativo";
            chkIdNegativo.Size = new Size(95, 20);
            chkIdNegativo.TabIndex = 17;
            chkIdNegativo.Text = "ID negativo";
            chkIdNegativo.UseVisualStyleBackColor = true;
            // frmPrincipal
            AcceptButton = btnEjecutar;
            AutoScaleDimensions = new SizeF(6f, 13f);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(414, 380);
            Controls.Add(chkIdNegativo);
            Controls.Add(chkStop);
            Controls.Add(chkAbrir);
            Controls.Add(chkGrupo);
            Controls.Add(txtGrupo);
            Controls.Add(lblTitulo);
            Controls.Add(chkId);
            Controls.Add(txtNombre);
            Controls.Add(chkNombre);
            Controls.Add(chkLocal);
            Controls.Add(grpBackupDe);
            Controls.Add(grpLog);
            Controls.Add(txtId);
            Controls.Add(btnEjecutar);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            Icon = (Icon)resources.GetObject("$this.Icon");
            KeyPreview = true;
            MaximizeBox = false;
            Name = "frmPrincipal";
            Text = "Launcher ZenraRa.Backup";
            grpLog.ResumeLayout(false);
            grpLog.PerformLayout();
            grpBackupDe.ResumeLayout(false);
            grpBackupDe.PerformLayout();
            ResumeLayout(false);
            PerformLayout();
        }

        /// <summary>
        /// Assign through btnEjecutar rather than this field, or the Click handler will not follow
        /// the control.
        /// </summary>
        private Button _btnEjecutar;

        /// <summary>
        /// Re-pointing the control moves the Click handler from the old button to the new one, so
        /// the handler is never attached twice. The checkbox properties below follow the same
        /// pattern for their CheckedChanged handlers.
        /// </summary>
        private Button btnEjecutar
        {
            get
            {
                return _btnEjecutar;
            }

            // Synchronized locks the whole form instance while the handler is swapped.
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // A delegate built from the same method on the same instance compares equal, so -=
                // removes the handler added earlier even though this is a new delegate object.
                EventHandler handler = btnEjecutar_Click;
                // On the first assignment from InitializeComponent the field is still null, so
                // there is nothing to detach.
                if (_btnEjecutar != null)
                {
                    _btnEjecutar.Click -= handler;
                }

                // The old button is detached before the field changes. Assigning null therefore
                // leaves no button with the handler.
                _btnEjecutar = value;
                if (_btnEjecutar != null)
                {
                    _btnEjecutar.Click += handler;
                }
            }
        }

        private TextBox _txtId;

        /// <summary>
        /// This wrapper and the other handler-free ones only store the control. The text boxes have
        /// no handlers of their own; their Enabled state is driven by the checkbox handlers.
        /// </summary>
        private TextBox txtId
        {
            get
            {
                return _txtId;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _txtId = value;
            }
        }

        private GroupBox _grpLog;

        private GroupBox grpLog
        {
            get
            {
                return _grpLog;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _grpLog = value;
            }
        }

        private RadioButton _rdLogTrace;

        private RadioButton rdLogTrace
        {
            get
            {
                return _rdLogTrace;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _rdLogTrace = value;
            }
        }

        private RadioButton _rdLogDebug;

        private RadioButton rdLogDebug
        {
            get
            {
                return _rdLogDebug;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _rdLogDebug = value;
            }
        }

        private RadioButton _rdLogNormal;

        private RadioButton rdLogNormal
        {
            get
            {
                return _rdLogNormal;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _rdLogNormal = value;
            }
        }

        private GroupBox _grpBackupDe;

        private GroupBox grpBackupDe
        {
            get
            {
                return _grpBackupDe;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _grpBackupDe = value;
            }
        }

        private RadioButton _rdBackupProyectos;

        private RadioButton rdBackupProyectos
        {
            get
            {
                return _rdBackupProyectos;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _rdBackupProyectos = value;
            }
        }

        private RadioButton _rdBackupTodo;

        private RadioButton rdBackupTodo
        {
            get
            {
                return _rdBackupTodo;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _rdBackupTodo = value;
            }
        }

        private RadioButton _rdBackupPantallas;

        private RadioButton rdBackupPantallas
        {
            get
            {
                return _rdBackupPantallas;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _rdBackupPantallas = value;
            }
        }

        /// <summary>
        /// Ticked by the designer, so -local is sent unless the user clears it. It has no handler
        /// and is only read at click time.
        /// </summary>
        private CheckBox _chkLocal;

        private CheckBox chkLocal
        {
            get
            {
                return _chkLocal;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _chkLocal = value;
            }
        }

        private CheckBox _chkNombre;

        private CheckBox chkNombre
        {
            get
            {
                return _chkNombre;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // Same detach-then-attach pattern as btnEjecutar, so txtNombre follows this box
                // from the moment the designer assigns it.
                EventHandler handler = chkNombre_CheckedChanged;
                if (_chkNombre != null)
                {
                    _chkNombre.CheckedChanged -= handler;
                }

                _chkNombre = value;
                if (_chkNombre != null)
                {
                    _chkNombre.CheckedChanged += handler;
                }
            }
        }

        private TextBox _txtNombre;

        private TextBox txtNombre
        {
            get
            {
                return _txtNombre;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _txtNombre = value;
            }
        }

        private CheckBox _chkId;

        private CheckBox chkId
        {
            get
            {
                return _chkId;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // This handler drives two controls, the ID box and the negative-ID box.
                EventHandler handler = chkId_CheckedChanged;
                if (_chkId != null)
                {
                    _chkId.CheckedChanged -= handler;
                }

                _chkId = value;
                if (_chkId != null)
                {
                    _chkId.CheckedChanged += handler;
                }
            }
        }

        private Label _lblTitulo;

        private Label lblTitulo
        {
            get
            {
                return _lblTitulo;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _lblTitulo = value;
            }
        }

        private CheckBox _chkGrupo;

        private CheckBox chkGrupo
        {
            get
            {
                return _chkGrupo;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // Same pattern for the group filter. The handler toggles txtGrupo.
                EventHandler handler = chkGrupo_CheckedChanged;
                if (_chkGrupo != null)
                {
                    _chkGrupo.CheckedChanged -= handler;
                }

                _chkGrupo = value;
                if (_chkGrupo != null)
                {
                    _chkGrupo.CheckedChanged += handler;
                }
            }
        }

        private TextBox _txtGrupo;

        private TextBox txtGrupo
        {
            get
            {
                return _txtGrupo;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _txtGrupo = value;
            }
        }

        private CheckBox _chkAbrir;

        private CheckBox chkAbrir
        {
            get
            {
                return _chkAbrir;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _chkAbrir = value;
            }
        }

        private CheckBox _chkStop;

        private CheckBox chkStop
        {
            get
            {
                return _chkStop;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _chkStop = value;
            }
        }

        /// <summary>
        /// Starts disabled in the designer and is enabled only through chkId_CheckedChanged.
        /// </summary>
        private CheckBox _chkIdNegativo;

        private CheckBox chkIdNegativo
        {
            get
            {
                return _chkIdNegativo;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _chkIdNegativo = value;
            }
        }

        private void chkNombre_CheckedChanged(object sender, EventArgs e)
        {
            // Enabled mirrors Checked. Any typed text is kept when the box is cleared, but the
            // click handler reads txtNombre only while chkNombre is checked.
            txtNombre.Enabled = chkNombre.Checked;
        }

        /// <summary>
        /// The negative-ID option is only meaningful together with an ID, so it is enabled and
        /// disabled along with the ID box. Its checked state is kept when disabled, but it is only
        /// read inside the chkId branch.
        /// </summary>
        private void chkId_CheckedChanged(object sender, EventArgs e)
        {
            txtId.Enabled = chkId.Checked;
            chkIdNegativo.Enabled = chkId.Checked;
        }

        private void chkGrupo_CheckedChanged(object sender, EventArgs e)
        {
            // Same rule for the group text, which is read only while chkGrupo is checked.
            txtGrupo.Enabled = chkGrupo.Checked;
        }

        /// <summary>
        /// Wraps a free-text value in double quotes so spaces and quotes reach the console program
        /// as one argument.
        /// </summary>
        private static string QuoteArg(string value)
        {
            // Backslashes directly before a quote are doubled and the quote gets its own
            // backslash, following the Windows command-line parsing rules. For example a\"b
            // becomes a\\\"b.
            string escaped = Regex.Replace(value, @"(\\*)""", @"$1$1\""");
            // Trailing backslashes are doubled so they cannot escape the closing quote added
            // below. For example C:\dir\ becomes "C:\dir\\".
            escaped = Regex.Replace(escaped, @"(\\+)$", "$1$1");
            // For example copia diaria becomes "copia diaria". An empty value would become "", but
            // every caller rejects blank text before quoting.
            return "\"" + escaped + "\"";
        }

        /// <summary>
        /// Switches are appended in a fixed order: log level, local, name, backup scope, ID and
        /// sign, group, open, and keep-console. With the designer defaults the result is " -debug
        /// -local -solonuevo".
        /// </summary>
        private void btnEjecutar_Click(object sender, EventArgs e)
        {
            // Every switch is appended with a leading space, so the argument string begins with a
            // space. The console program must tolerate that leading space.
            string arg = "";
            // Normal level adds no switch, so the console program's default level applies when
            // neither Debug nor Trace is checked.
            if (rdLogDebug.Checked)
            {
                // Debug is tested first. Because the radio buttons share a group box, at most one
                // of Debug and Trace can be checked anyway.
                arg += " -debug";
            }
            else if (rdLogTrace.Checked)
            {
                arg += " -trace";
            }

            if (chkLocal.Checked)
            {
                // The switch has no value. When the box is cleared, nothing is sent for this
                // option.
                arg += " -local";
            }

            if (chkNombre.Checked)
            {
                // A checked box with a blank or whitespace-only name stops the launch, so no
                // switch is ever sent without a value. The same check is repeated for the ID and
                // the group.
                if (txtNombre.Text.Trim().Length <= 0)
                {
                    MessageBox.Show("Debe especificar un nombre personalizado si marca la bandera");
                    return;
                }

                // Trimming happens before quoting. For example " copia diaria " is sent as "copia
                // diaria", a single argument without the outer spaces.
                arg = arg + " -nombre " + QuoteArg(txtNombre.Text.Trim());
            }

            // rdBackupTodo is never read. Any state where neither Pantallas nor Proyectos is
            // checked falls to the else branch and sends -solonuevo.
            if (rdBackupPantallas.Checked)
            {
                arg += " -pant";
            }
            else if (rdBackupProyectos.Checked)
            {
                arg += " -proy2";
            }
            else
            {
                arg += " -solonuevo";
            }

            if (chkId.Checked)
            {
                // The emptiness test runs first, so a blank ID gets its own message rather than
                // the invalid-ID one.
                if (txtId.Text.Trim().Length <= 0)
                {
                    MessageBox.Show("Debe especificar un ID si marca la bandera");
                    return;
                }

                // TryParse uses the current culture and accepts a leading sign and surrounding
                // spaces, so "-5" passes here even when the negative box is unchecked.
                if (!int.TryParse(txtId.Text, out _))
                {
                    // For example "7a" fails TryParse and stops here, and nothing is launched.
                    MessageBox.Show("El ID especificado no es válido");
                    return;
                }

                // Only the ID is passed unquoted, because int.TryParse has already accepted it as
                // an integer. Surrounding spaces are trimmed before it is appended.
                arg = arg + " -id " + txtId.Text.Trim();
                // The sign flag is read only inside this branch. A checked negative box with an
                // unchecked ID box sends nothing.
                if (chkIdNegativo.Checked)
                {
                    // The trailing space only adds whitespace between arguments. The console
                    // program still receives -neg as its own argument.
                    arg += " -neg ";
                }
            }

            if (chkGrupo.Checked)
            {
                // A group value is required whenever the box is ticked. Like the name, it is
                // trimmed before the check and before quoting.
                if (txtGrupo.Text.Trim().Length <= 0)
                {
                    MessageBox.Show("Debe especificar un Grupo si marca la bandera");
                    return;
                }

                // Quoting keeps a group name with spaces or quotes as one argument. For example
                // VENTAS arrives as VENTAS.
                arg = arg + " -grupo " + QuoteArg(txtGrupo.Text.Trim());
            }

            if (chkAbrir.Checked)
            {
                // Plain flags need no validation. They are appended last, after every check that
                // could stop the launch has passed.
                arg += " -abre";
            }

            if (chkStop.Checked)
            {
                // With no check failed, the full string is now complete and is handed to
                // Process.Start unchanged.
                arg += " -stop";
            }

            // The executable name is resolved relative to the current directory, which is also
            // passed as the working directory. Launching the form from another folder changes
            // which file is started. The launch does not wait for the process, and a missing
            // executable raises an exception here.
            Process.Start(new ProcessStartInfo() { FileName = "ZenraRa.Backup.exe", Arguments = arg, WorkingDirectory = Directory.GetCurrentDirectory() });
        }

        /// <summary>
        /// Escape ends the whole process immediately through Environment.Exit instead of closing
        /// the form normally. Any console program already started keeps running.
        /// </summary>
        private void frmPrincipal_KeyUp(object sender, KeyEventArgs e)
        {
            // KeyPreview lets this fire even while a text box or checkbox has focus.
            if (e.KeyCode == Keys.Escape)
            {
                // Exit code 0 is reported whether or not anything was launched.
                Environment.Exit(0);
            }
        }
    }
}
