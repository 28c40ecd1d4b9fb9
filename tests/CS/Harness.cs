using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Investment_OFX_Writer;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Tests.CS
{
    /// <summary>
    /// Runs the program's main window (the default Form1, past its licence check) on one UI thread
    /// for every test, and answers the forms that open modally.
    /// </summary>
    public static class Harness
    {
        static Thread ui;
        static Form1 main;
        static Action<Form> answer;
        static Exception failure;
        static readonly HashSet<Form> handled = new HashSet<Form>();

        /// <summary>The repository's root folder.</summary>
        public static string Root
        {
            get
            {
                var dir = AppDomain.CurrentDomain.BaseDirectory;
                while (!File.Exists(Path.Combine(dir, "Directory.Build.props")))
                    dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar));
                return dir;
            }
        }

        /// <summary>Where the build puts the scripts: the program's downloads folder.</summary>
        public static string Downloads => Path.Combine(Root, "025_InvestmentOFXWriter", "src", "bin", "Debug", "net48", "downloads");

        /// <summary>The started main window; start-up's own dialog (the trial's License) is cancelled.</summary>
        public static Form1 Program
        {
            get
            {
                if (ui == null)
                {
                    var started = new ManualResetEventSlim();
                    ui = new Thread(() =>
                    {
                        main = Investment_OFX_Writer.My.MyProject.Forms.Form1;
                        var timer = new System.Windows.Forms.Timer { Interval = 100 };
                        timer.Tick += Answer_Tick;
                        timer.Start();
                        main.Shown += (s, e) => started.Set();
                        Application.Run(main);
                    }) { IsBackground = true };
                    ui.SetApartmentState(ApartmentState.STA);
                    ui.Start();
                    started.Wait();
                    if (!SpinWait.SpinUntil(() => (bool)main.Invoke(new Func<bool>(() => Form1._initializationComplete && main.ToolStrip1.Enabled)), 60000))
                        throw new InvalidOperationException("The program did not open its script stack (run the tests with the console runner beside them, as the README says): " + (string)main.Invoke(new Func<string>(() => main.TextBox1.Text)));
                }
                return main;
            }
        }

        static void Answer_Tick(object sender, EventArgs e)
        {
            foreach (var f in Application.OpenForms.Cast<Form>().ToList())
            {
                if (f == main || !f.Visible || !handled.Add(f)) continue;
                // Answered from the message loop, so a dialog the answer opens gets its own turn.
                var handler = answer;
                f.BeginInvoke(new Action(() =>
                {
                    try { if (handler == null) f.Close(); else handler(f); }
                    catch (Exception ex)
                    {
                        // A handler that fails closes the form, so the test reports it instead of waiting.
                        failure = ex;
                        f.Close();
                    }
                }));
            }
        }

        /// <summary>Runs code on the UI thread; its exceptions come back to the test.</summary>
        public static void OnUI(Action action) => Program.Invoke(action);

        public static T OnUI<T>(Func<T> func) => (T)Program.Invoke(func);

        /// <summary>Runs action with the program's UI thread in the given culture (as on a machine set to it).</summary>
        public static void InCulture(string name, Action action)
        {
            // Mono's Invoke runs a call in the culture of the thread that invokes it: both are set.
            var was = Thread.CurrentThread.CurrentCulture;
            var culture = new System.Globalization.CultureInfo(name);
            Thread.CurrentThread.CurrentCulture = culture;
            OnUI(() => Thread.CurrentThread.CurrentCulture = culture);
            try { action(); }
            finally
            {
                Thread.CurrentThread.CurrentCulture = was;
                OnUI(() => Thread.CurrentThread.CurrentCulture = was);
            }
        }

        /// <summary>While action runs, each form that opens is handed to handler to answer.</summary>
        public static void Answering(Action<Form> handler, Action action)
        {
            var started = Program;
            answer = handler;
            failure = null;
            try { OnUI(action); }
            finally { answer = null; }
            if (failure != null) throw new InvalidOperationException("A dialog's answer failed.", failure);
        }

        /// <summary>Clicks the form's button whose text (without its "&amp;") is text.</summary>
        public static void Click(Form f, string text)
        {
            var all = new List<Control>();
            var pending = new Queue<Control>(new Control[] { f });
            while (pending.Count > 0)
            {
                var c = pending.Dequeue();
                all.Add(c);
                foreach (Control child in c.Controls) pending.Enqueue(child);
            }
            all.OfType<Button>().First(b => b.Text.Replace("&", "") == text).PerformClick();
        }

        /// <summary>Form1.LoadPlugins on the built script, and the button it put in the stack.</summary>
        public static ToolStripButton LoadScript(string name) => OnUI(() =>
        {
            Program.LoadPlugins(Path.Combine(Downloads, name + ".dll"), false);
            return Program.ToolStrip1.Items.OfType<ToolStripButton>().Last(b => ((string)b.Tag).Replace(" ", "") == name);
        });

        /// <summary>The import step after the file dialog, as the button's click runs it.</summary>
        public static bool Import(ToolStripButton button, string fpath) => OnUI(() => Program.ImportFile(button, fpath));

        /// <summary>Empties the grid, the securities and the maps.</summary>
        public static void Clear() => OnUI(() =>
        {
            SerializedTables.PayLoad.Clear();
            SerializedTables.PayLoad.DefaultView.Sort = string.Empty;
            SerializedTables.StockTable.Clear();
            SerializedTables.MapsDictionary.Clear();
        });

        /// <summary>The grid's rows.</summary>
        public static List<DataRow> Rows => SerializedTables.PayLoad.Rows.Cast<DataRow>().ToList();

        /// <summary>A file of the given lines in a fresh temporary folder.</summary>
        public static string TempFile(string name, params string[] lines)
        {
            var dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            var fpath = Path.Combine(dir, name);
            File.WriteAllLines(fpath, lines);
            return fpath;
        }
    }
}
