using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;

namespace TorsaVo.Tests {
    /// <summary>
    /// Drives the manager's window in this process: its handlers and controls by name, and the
    /// message boxes it opens, which are read and closed.
    /// </summary>
    public static class Ui {
        const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance;

        public static Main Open() {
            var m = new Main();
            m.Show();
            Pump(0.5);
            return m;
        }

        public static void Pump(double seconds) {
            var end = DateTime.Now.AddSeconds(seconds);
            while (DateTime.Now < end) {
                Application.DoEvents();
                Thread.Sleep(20);
            }
        }

        public static bool PumpUntil(Func<bool> condition, double seconds = 30) {
            var end = DateTime.Now.AddSeconds(seconds);
            while (!condition() && DateTime.Now < end) {
                Application.DoEvents();
                Thread.Sleep(20);
            }
            return condition();
        }

        public static T Get<T>(Main m, string name) {
            return (T)typeof(Main).GetField(name, Any).GetValue(m);
        }

        /// <summary>
        /// Calls a handler such as "tsbRun_Click" and returns the texts of the message boxes it
        /// opened, each closed as soon as it shows.
        /// </summary>
        public static List<string> Click(Main m, string handler) {
            var seen = new List<string>();
            var closed = new HashSet<Form>();
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += (s, e) => {
                foreach (Form f in Application.OpenForms.Cast<Form>().ToList()) {
                    if (f is Main || !closed.Add(f)) continue;
                    seen.Add(Describe(f));
                    f.Close();
                }
            };
            timer.Start();
            try {
                typeof(Main).GetMethod(handler, Any).Invoke(m, new object[] { null, EventArgs.Empty });
            } finally {
                timer.Stop();
            }
            return seen;
        }

        static string Describe(Form f) {
            var texts = new List<string> { f.Text };
            for (Type t = f.GetType(); t != null; t = t.BaseType)
                foreach (FieldInfo fi in t.GetFields(Any | BindingFlags.DeclaredOnly))
                    if (fi.FieldType == typeof(string)) texts.Add((string)fi.GetValue(f));
            return string.Join("\n", texts.Where(s => !string.IsNullOrEmpty(s)));
        }
    }
}
