using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using Prilavel;
using Xunit;

namespace PrinoRix.Tests
{
    /// <summary>
    /// The main form, open in a working folder of its own whose comm.def joins channel 1 (active)
    /// to channel 2 (passive) on this project's port; Dispose terminates the driver as the
    /// Terminate button does, which ends every poll and sender thread.
    /// </summary>
    public sealed class Rig : IDisposable
    {
        const BindingFlags Members = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public;
        public readonly formMain Form;
        readonly string home = Environment.CurrentDirectory;
        readonly string dir = Path.Combine(Path.GetTempPath(), "prinorix-" + Guid.NewGuid().ToString("N"));

        public Rig(bool commDef = true)
        {
            Directory.CreateDirectory(dir);
            if (commDef)
                File.WriteAllText(Path.Combine(dir, "comm.def"),
                    "# test channels\n1 active 127.0.0.1 15101 3\n2 passive 127.0.0.1 15101 3\n");
            Environment.CurrentDirectory = dir;
            Form = new formMain();
            Form.Show();
        }

        public object Call(string method, params object[] args) =>
            typeof(formMain).GetMethod(method, Members).Invoke(Form, args);

        /// <summary>Runs a button's Click handler, as a click would.</summary>
        public void Click(string button) => Call(button + "_Click", Form, EventArgs.Empty);

        public T Field<T>(string name) => (T)typeof(formMain).GetField(name, Members).GetValue(Form);

        public string Log => Field<TextBox>("txtLog").Text;

        public int Channel { set { Field<ComboBox>("cbChanel").SelectedIndex = value - 1; } }

        /// <summary>
        /// Start is refused (the driver stand-in holds no licence); this puts the form where a
        /// successful Start leaves it.
        /// </summary>
        public void StartBehindLicence()
        {
            Click("btnStart");
            Call("btnControl", true);
            Field<System.Windows.Forms.Timer>("timer1").Enabled = true;
        }

        public void OpenBoth()
        {
            Channel = 2;
            Click("btnOpen");
            Channel = 1;
            Click("btnOpen");
            Assert.True(WaitFor(() => Shdvr.GetStatus(1) == 3 && Shdvr.GetStatus(2) == 3));
        }

        /// <summary>
        /// Waits until cond holds or the time is up, running the form's messages meanwhile as a
        /// live window does: its timer, and the log text that other threads send it, taken
        /// between two messages that msg_disp shows, so that the log holds whole messages.
        /// </summary>
        public static bool WaitFor(Func<bool> cond, int ms = 10000)
        {
            var clock = Stopwatch.StartNew();
            while (!cond())
            {
                if (clock.ElapsedMilliseconds > ms) return false;
                lock (msg_disp.syncObjectLog) Application.DoEvents();
                Thread.Sleep(20);
            }
            return true;
        }

        /// <summary>
        /// The messages in the log, each as its header line and its item lines. A handler's
        /// "-> send" line, indented as an item is, is left out.
        /// </summary>
        public List<List<string>> Messages()
        {
            var list = new List<List<string>>();
            List<string> open = null;
            string log = Regex.Replace(Log, "          -> send ei=-?\\d+\r\n", "");
            foreach (string line in log.Split(new[] { "\r\n" }, StringSplitOptions.None))
            {
                if (line.StartsWith("[S] ") || line.StartsWith("[R] "))
                    list.Add(open = new List<string> { line });
                else if (open != null && line.StartsWith("      "))
                    open.Add(line);
                else
                    open = null;
            }
            return list;
        }

        /// <summary>
        /// The one message whose header starts with head, as its header, " : " and its items one
        /// after another: "[R] S1F14 W=0 sybt=00000001  length=13 : &lt;B[1] = 0&gt;".
        /// </summary>
        public string Message(string head)
        {
            var lines = Assert.Single(Messages(), m => m[0].StartsWith(head));
            return lines[0] + " : " + string.Join(" ", lines.Skip(1).Select(l => l.Trim()));
        }

        public void Dispose()
        {
            if (!Form.IsDisposed) Click("btnTerminate");
            Form.Close();
            Form.Dispose();
            Environment.CurrentDirectory = home;
            Directory.Delete(dir, true);
        }
    }
}
