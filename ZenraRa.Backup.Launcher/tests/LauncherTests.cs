/*
 * Exercises the launcher end to end by letting it start a copy of the test assembly that records
 * the arguments it receives. Generar prepares an isolated temporary folder as the current
 * directory, runs a form through a preparation callback and a real click, captures any message
 * boxes with a timer, then polls for the recorded file. A null result means nothing was launched,
 * and the validation tests rely on that. The last test checks the enable rules directly without
 * clicking.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace ZenraRa.Backup.Launcher.Tests
{
    // Una copia de este ejecutable, con el nombre del backup, graba en args.txt los argumentos
    // con que lo inicia el launcher.
    static class Grabador
    {
        /// <summary>
        /// Each argument becomes one line of args.txt. The relative path resolves against the
        /// working directory, which the launcher sets to the temporary folder.
        /// </summary>
        static void Main(string[] args) => File.WriteAllLines("args.txt", args);
    }

    public class LauncherTests
    {
        /// <summary>
        /// Find searches nested controls as well, which is needed for the radio buttons inside
        /// group boxes. Indexing [0] throws if no control has that name.
        /// </summary>
        static T Ctl<T>(Form f, string nombre) where T : Control => (T)f.Controls.Find(nombre, true)[0];

        // Hace clic en Generar desde una carpeta temporal; devuelve los argumentos recibidos (o
        // null) y agrega los mensajes mostrados.
        static string[] Generar(Action<Form> preparar, List<string> mensajes)
        {
            // A new GUID in "N" form gives each call its own folder, so a stale args.txt from an
            // earlier call cannot be read.
            string carpeta = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(carpeta);
            // The copy takes the name the launcher starts. It resolves against the current
            // directory set on the next lines.
            File.Copy(typeof(LauncherTests).Assembly.Location, Path.Combine(carpeta, "ZenraRa.Backup.exe"));
            string anterior = Directory.GetCurrentDirectory();
            Directory.SetCurrentDirectory(carpeta);
            try
            {
                using (var f = new frmPrincipal())
                using (var cerrador = new System.Windows.Forms.Timer { Interval = 200 })
                {
                    // MessageBox.Show blocks inside its own modal loop. That loop still processes
                    // timer messages, so this handler can record the text and close the box,
                    // letting the click handler return.
                    cerrador.Tick += (s, e) =>
                    {
                        foreach (Form abierto in Application.OpenForms.Cast<Form>().ToList())
                            if (abierto.GetType().Name == "MessageBoxForm")
                            {
                                // The text is read from a private field by reflection, because the
                                // shown message is not otherwise exposed.
                                mensajes.Add((string)abierto.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(abierto));
                                abierto.Close();
                            }
                    };
                    f.Show();
                    preparar(f);
                    // The timer starts only after preparation and just before the click, so it
                    // ticks only while a message box may be open.
                    cerrador.Start();
                    Ctl<Button>(f, "btnEjecutar").PerformClick();
                }
                // Processes messages still queued after the form and timer are disposed, before
                // polling begins.
                Application.DoEvents();
                string archivo = Path.Combine(carpeta, "args.txt");
                // Polls up to 40 times, 100 ms apart, so a launch that never happens costs about
                // four seconds before null is returned.
                for (int i = 0; i < 40; i++)
                {
                    // The extra 200 ms lets the child finish writing before the lines are read.
                    if (File.Exists(archivo)) { Thread.Sleep(200); return File.ReadAllLines(archivo); }
                    Thread.Sleep(100);
                }
                return null;
            }
            finally
            {
                // Restores the previous directory even if a step throws, so later tests resolve
                // paths normally.
                Directory.SetCurrentDirectory(anterior);
            }
        }

        [Fact]
        public void GenerarIniciaElBackupConLasOpcionesDelFormulario()
        {
            var mensajes = new List<string>();
            string[] args = Generar(f =>
            {
                Ctl<RadioButton>(f, "rdLogTrace").Checked = true;
                Ctl<RadioButton>(f, "rdBackupPantallas").Checked = true;
                Ctl<CheckBox>(f, "chkNombre").Checked = true;
                Ctl<TextBox>(f, "txtNombre").Text = " copia diaria ";
                Ctl<CheckBox>(f, "chkId").Checked = true;
                Ctl<TextBox>(f, "txtId").Text = "7";
                Ctl<CheckBox>(f, "chkIdNegativo").Checked = true;
                Ctl<CheckBox>(f, "chkGrupo").Checked = true;
                Ctl<TextBox>(f, "txtGrupo").Text = "VENTAS";
                Ctl<CheckBox>(f, "chkAbrir").Checked = true;
                Ctl<CheckBox>(f, "chkStop").Checked = true;
            }, mensajes);
            // The order follows the click handler. -local comes from the default-checked box, and
            // the padded name arrives trimmed as one argument.
            Assert.Equal(new[] { "-trace", "-local", "-nombre", "copia diaria", "-pant", "-id", "7", "-neg", "-grupo", "VENTAS", "-abre", "-stop" }, args);
            Assert.Empty(mensajes);
        }

        [Fact]
        public void PorDefectoEsDebugLocalYSoloNuevo()
        {
            Assert.Equal(new[] { "-debug", "-local", "-solonuevo" }, Generar(f => { }, new List<string>()));
            // Normal adds no log switch and the cleared local box adds nothing, leaving only the
            // scope switch.
            Assert.Equal(new[] { "-proy2" }, Generar(f =>
            {
                Ctl<RadioButton>(f, "rdLogNormal").Checked = true;
                Ctl<CheckBox>(f, "chkLocal").Checked = false;
                Ctl<RadioButton>(f, "rdBackupProyectos").Checked = true;
            }, new List<string>()));
        }

        [Theory]
        [InlineData("chkNombre", "txtNombre", " ", "Debe especificar un nombre personalizado si marca la bandera")]
        [InlineData("chkId", "txtId", "", "Debe especificar un ID si marca la bandera")]
        [InlineData("chkId", "txtId", "7a", "El ID especificado no es válido")]
        [InlineData("chkGrupo", "txtGrupo", "", "Debe especificar un Grupo si marca la bandera")]
        public void UnValorFaltanteOInvalidoMuestraSuMensajeYNoIniciaNada(string check, string texto, string valor, string mensaje)
        {
            var mensajes = new List<string>();
            string[] args = Generar(f =>
            {
                Ctl<CheckBox>(f, check).Checked = true;
                Ctl<TextBox>(f, texto).Text = valor;
            }, mensajes);
            // Null shows that args.txt never appeared, so the process was not started. Exactly one
            // message must have been shown.
            Assert.Null(args);
            Assert.Equal(new[] { mensaje }, mensajes);
        }

        [Theory]
        [InlineData("con \"comillas\" dentro")]
        [InlineData(@"C:\backups\")]
        [InlineData(@"a\""b c\\")]
        public void LosValoresLleganComoUnSoloArgumento(string valor)
        {
            string[] args = Generar(f =>
            {
                Ctl<CheckBox>(f, "chkNombre").Checked = true;
                Ctl<TextBox>(f, "txtNombre").Text = valor;
                Ctl<CheckBox>(f, "chkGrupo").Checked = true;
                Ctl<TextBox>(f, "txtGrupo").Text = valor;
            }, new List<string>());
            // Covers embedded quotes and trailing backslashes. For example a\"b c\\ is quoted as
            // "a\\\"b c\\\\" and parses back to the original value.
            Assert.Equal(new[] { "-debug", "-local", "-nombre", valor, "-solonuevo", "-grupo", valor }, args);
        }

        [Fact]
        public void LasCajasDeTextoSiguenASusCasillas()
        {
            using (var f = new frmPrincipal())
            {
                // The ID checkbox must switch both the ID box and the negative-ID box.
                // CheckedChanged fires even though this form is never shown.
                foreach (var (check, controles) in new[] { ("chkNombre", new[] { "txtNombre" }), ("chkId", new[] { "txtId", "chkIdNegativo" }), ("chkGrupo", new[] { "txtGrupo" }) })
                {
                    Ctl<CheckBox>(f, check).Checked = true;
                    Assert.All(controles, c => Assert.True(Ctl<Control>(f, c).Enabled));
                    Ctl<CheckBox>(f, check).Checked = false;
                    Assert.All(controles, c => Assert.False(Ctl<Control>(f, c).Enabled));
                }
            }
        }
    }
}
