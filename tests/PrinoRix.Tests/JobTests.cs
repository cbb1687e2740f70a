/*
 * Runs the form's jobs with channel 1 and channel 2 of Rig's comm.def joined to each other, after
 * StartBehindLicence has put the form in its started state. A request is a button click;
 * SendsAndIsAnswered takes the system bytes from the logged request and follows the reply with the
 * same bytes through both ends. Other tests cover channel status, continuous S6F11, Close,
 * Terminate, product info, trimming the log, a denied S1F13 and a request nobody answers.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Prilavel;
using Xunit;

namespace PrinoRix.Tests
{
    /// <summary>The jobs of the form over two channels joined to each other, behind the licence check.</summary>
    public class JobTests
    {
        /// <summary>
        /// Clicks button on the selected channel: the request goes out, is answered with tree by
        /// the other channel's poll thread, which logs both, and the reply has the request's
        /// system bytes.
        /// </summary>
        static void SendsAndIsAnswered(Rig rig, string button, string request, string reply, string tree)
        {
            // The request header is read straight after the click with no wait, so it must already
            // be in the log when the handler returns.
            rig.Click(button);
            // sybt is the eight-character field of the logged request header.
            string sybt = Regex.Match(rig.Message("[S] " + request + " W=1"), "sybt=(\\w{8})").Groups[1].Value;
            // A nonzero value sets it apart from the 00000000 logged for a channel that was never
            // opened.
            Assert.NotEqual("00000000", sybt);
            // The tree is a plain string here, not a regex. Message fails unless exactly one reply
            // with these system bytes was logged.
            Assert.EndsWith(" : " + tree, rig.Message("[R] " + reply + " W=0 sybt=" + sybt));
            // The other end's send of the reply is logged from its poll thread, so the test waits
            // for it.
            Assert.True(Rig.WaitFor(() => rig.Messages().Any(m => m[0].StartsWith("[S] " + reply + " W=0 sybt=" + sybt))));
            // Called only for its Assert.Single: the request must be received exactly once.
            rig.Message("[R] " + request + " W=1 sybt=" + sybt);
        }

        /// <summary>The event report that both S6F11 senders build: a data ID, an event ID and two reports.</summary>
        const string S6F11Tree = @" : <L 3 <U4\[1\] = 1122> <U4\[1\] = 3456> <L 2 <L 2 <U4\[1\] = 1200> <L 2 <A\[16\] = ""CAR0001 *""> <U2\[1\] = 1> > > "
            + @"<L 2 <U4\[1\] = 1201> <L 2 <A\[16\] = ""RCP001 *""> <A\[16\] = ""PRJ001 *""> > > > >$";

        [Fact]
        public void Open_BothEndsGetSelected_StatusAndIndicatorShowIt()
        {
            using (var rig = new Rig())
            {
                rig.StartBehindLicence();
                rig.OpenBoth();
                // Channel 2, the passive end, is opened first, so its line comes first.
                Assert.Contains(" * CH-2 open result=0\r\n * CH-1 open result=0\r\n", rig.Log);
                // poll_tab is indexed by channel number, so slots 1 and 2 fill.
                Assert.NotNull(rig.Field<poll_msg[]>("poll_tab")[1]);
                Assert.NotNull(rig.Field<poll_msg[]>("poll_tab")[2]);
                rig.Click("btnStatus");
                Assert.EndsWith(" * CH-1 status = 3\r\n    HSMS selected\r\n", rig.Log);
                // The indicator colour is not checked at once but waited for.
                Assert.True(Rig.WaitFor(() => rig.Field<Button>("btnChStatus").BackColor == Color.Lime));

                // The setter takes SelectedIndex 2, which is channel 3. That channel is not in
                // comm.def and shows status 0.
                rig.Channel = 3;
                rig.Click("btnStatus");
                Assert.EndsWith(" * CH-3 status = 0\r\n    HSMS not selected\r\n", rig.Log);
                Assert.True(Rig.WaitFor(() => rig.Field<Button>("btnChStatus").BackColor == Color.Black));

                rig.Channel = 5;
                rig.Click("btnOpen");
                // Channel 5 is also outside comm.def, and its open returns 2.
                Assert.Contains(" * CH-5 open result=2\r\n", rig.Log);

                // Opening a channel again ends the poll thread it had.
                rig.Channel = 1;
                // Holds the first poll object so that its thread can be checked after the reopen.
                var first = rig.Field<poll_msg[]>("poll_tab")[1];
                rig.Click("btnOpen");
                // The reopen returns 6, yet it still replaces the poll object and ends the old
                // object's thread t.
                Assert.Contains(" * CH-1 open result=6\r\n", rig.Log);
                Assert.False(first.t.IsAlive);
                Assert.NotSame(first, rig.Field<poll_msg[]>("poll_tab")[1]);
            }
        }

        [Fact]
        public void HostSide_EveryRequestOnCh1_IsAnsweredByCh2()
        {
            using (var rig = new Rig())
            {
                rig.StartBehindLicence();
                rig.OpenBoth();
                SendsAndIsAnswered(rig, "btnHS1F13", "S1F13", "S1F14", "<L 2 <B[1] = 0> <L 2 <A[6] = \"MODEL1\"> <A[6] = \"SOFTR1\"> > >");
                SendsAndIsAnswered(rig, "btnS1F15", "S1F15", "S1F16", "<B[1] = 0>");
                SendsAndIsAnswered(rig, "btnS1F17", "S1F17", "S1F18", "<B[1] = 0>");
                SendsAndIsAnswered(rig, "btnS2F31", "S2F31", "S2F32", "<B[1] = 0>");
                SendsAndIsAnswered(rig, "btnS3F17", "S3F17", "S3F18", "<L 2 <U1[1] = 0> <L 0> >");
                SendsAndIsAnswered(rig, "btnS2F41", "S2F41", "S2F42", "<L 2 <B[1] = 0> <L 0> >");
                // S8F0 has no body, so its reply line ends in " : " and tree is empty.
                SendsAndIsAnswered(rig, "btnS8F1", "S8F1", "S8F0", "");
                // Each of the seven sends above logs ei=0.
                Assert.Equal(7, Regex.Matches(rig.Log, "          -> send ei=0\r\n").Count);
            }
        }

        [Fact]
        public void EquipmentSide_EveryRequestOnCh2_IsAnsweredByCh1()
        {
            using (var rig = new Rig())
            {
                rig.StartBehindLicence();
                rig.OpenBoth();
                // Channel 2 sends as the equipment and channel 1 answers.
                rig.Channel = 2;
                SendsAndIsAnswered(rig, "btnES1F13", "S1F13", "S1F14", "<L 2 <B[1] = 0> <L 0> >");
                SendsAndIsAnswered(rig, "btnS5F1", "S5F1", "S5F2", "<B[1] = 0>");
                SendsAndIsAnswered(rig, "btnS6F11", "S6F11", "S6F12", "<B[1] = 0>");
                // The regex allows padding after the short texts in the A[16] items.
                Assert.Matches(S6F11Tree, rig.Message("[S] S6F11"));
            }
        }

        [Fact]
        public void ContinuousS6F11_SendsAboutOnceASecond_UntilStopped()
        {
            using (var rig = new Rig())
            {
                rig.StartBehindLicence();
                rig.OpenBoth();
                rig.Channel = 2;
                // The clock starts before the click so that it covers the first send.
                var clock = Stopwatch.StartNew();
                rig.Click("btnS6F11Cont");
                Assert.True(rig.Field<Button>("btnS6F11Stop").Enabled);
                Assert.True(Rig.WaitFor(() => rig.Messages().Count(m => m[0].StartsWith("[R] S6F12 W=0")) >= 3));
                // Three replies within 1.8 to 5 seconds fit one send about every second, with
                // slack for scheduling.
                Assert.InRange(clock.ElapsedMilliseconds, 1800, 5000);

                rig.Click("btnS6F11Stop");
                Assert.False(rig.Field<Button>("btnS6F11Stop").Enabled);
                Assert.True(rig.Field<Button>("btnS6F11Cont").Enabled);
                // Replies to the last sends may still be arriving, so each one is waited for
                // below.
                var sent = rig.Messages().Where(m => m[0].StartsWith("[S] S6F11 W=1")).ToList();
                foreach (var m in sent)
                {
                    string reply = "[R] S6F12 W=0 " + Regex.Match(m[0], "sybt=\\w{8}").Value;
                    Assert.True(Rig.WaitFor(() => rig.Log.Contains(reply)));
                    rig.Message(reply);
                    // Every repeated S6F11 carries the same report tree.
                    Assert.Matches(S6F11Tree, rig.Message(m[0]));
                }
            }
        }

        [Fact]
        public void Close_EndsTheChannelsPollAndTheSender_AndTheOtherEndDropsOut()
        {
            using (var rig = new Rig())
            {
                rig.StartBehindLicence();
                rig.OpenBoth();
                // After OpenBoth channel 1 is selected, so the continuous sender runs on channel
                // 1, the channel that is then closed.
                rig.Click("btnS6F11Cont");
                rig.Click("btnClose");
                Assert.Contains(" * CH-1 close result=0\r\n", rig.Log);
                Assert.Null(rig.Field<poll_msg[]>("poll_tab")[1]);
                // Close must also drop the continuous sender.
                Assert.Null(rig.Field<send_s6f11>("s6f11_class"));
                Assert.Equal(0, Shdvr.GetStatus(1));
                // The far end only leaves status 3 once it notices the drop, so the test waits.
                Assert.True(Rig.WaitFor(() => Shdvr.GetStatus(2) != 3));
            }
        }

        [Fact]
        public void Terminate_EndsEveryPoll_AndClosingTheFormTerminatesToo()
        {
            using (var rig = new Rig())
            {
                rig.StartBehindLicence();
                rig.OpenBoth();
                rig.Click("btnS6F11Cont");
                rig.Click("btnTerminate");
                Assert.EndsWith(" * Driver Termination OK\r\n", rig.Log);
                // Terminate clears every slot, not just the selected channel's.
                Assert.All(rig.Field<poll_msg[]>("poll_tab"), Assert.Null);
                Assert.Equal(Color.Black, rig.Field<Button>("btnChStatus").BackColor);
                Assert.True(rig.Field<Button>("btnStart").Enabled);
                Assert.Equal(0, Shdvr.GetStatus(2));

                // Starts and opens again so that closing the form can be checked against the same
                // state.
                rig.StartBehindLicence();
                // Re-enabling the controls makes the continuous button usable again after the
                // earlier stop.
                Assert.True(rig.Field<Button>("btnS6F11Cont").Enabled);
                rig.OpenBoth();
                // Closing the shown form disposes it, so Rig.Dispose skips its own Terminate
                // click.
                rig.Form.Close();
                Assert.All(rig.Field<poll_msg[]>("poll_tab"), Assert.Null);
                Assert.Equal(0, Shdvr.GetStatus(2));
            }
        }

        [Fact]
        public void ProductInfo_NamesTheChannelsOfCommDef()
        {
            using (var rig = new Rig())
            {
                // Product info works after a refused Start, without StartBehindLicence.
                rig.Click("btnStart");
                rig.Click("btnGetSN");
                // The info block ends with the comm.def name, its channel numbers and a blank
                // line.
                Assert.Matches("\r\n\\*----- 製品情報 -----\r\n.*comm.def, channels 1 2\r\n\r\n$", rig.Log);

                // The overload for a text buffer hands back what the driver wrote.
                var text = new StringBuilder(256);
                Shdvr.GetSerialNo(text);
                Assert.EndsWith("comm.def, channels 1 2", text.ToString());
            }
        }

        [Fact]
        public void Log_PastItsLimit_DropsTheOldest500_AndKeepsTheNewestInTheTextBox()
        {
            using (var rig = new Rig())
            {
                for (int i = 1; i <= 3001; i++) rig.Form.OutLog("line " + i);
                var lines = formMain.LogList.Items.Cast<string>().ToList();
                Assert.Equal(2501, lines.Count);
                Assert.Equal("line 501\r\n", lines[0]);
                // The text box holds exactly the kept items, in order.
                Assert.Equal(string.Concat(lines), rig.Log);
                Assert.EndsWith("line 3001\r\n", rig.Log);
            }
        }

        [Fact]
        public void S1F13_WithABodyOtherThanAnEmptyListOrAListOfTwo_IsDenied()
        {
            using (var rig = new Rig())
            {
                rig.StartBehindLicence();
                rig.OpenBoth();
                // Built by hand: a list of one ASCII item is neither an empty list nor a list of
                // two, so the reply's B item is 1 rather than 0.
                var msg = new Shdvr.TMSG_DEF();
                // Unmanaged 64-byte buffers for the message and the reply, freed right after
                // SendRecv.
                IntPtr sbuf = Marshal.AllocCoTaskMem(64), rbuf = Marshal.AllocCoTaskMem(64);
                int rlen = 0;
                Shdvr.set_msg_head(ref msg, sbuf, 64, 1, 13, 1, new byte[4]);
                // Each add returns the running length, so the last return is the length to send.
                int len = Shdvr.add_msg_item(ref msg, Shdvr.I_L, 1, IntPtr.Zero);
                len = Shdvr.add_msg_item(ref msg, Shdvr.I_A, 6, "EQ1000");
                // The exchange itself succeeds with 0; the denial shows only in the reply body.
                Assert.Equal(0, Shdvr.SendRecv(1, sbuf, len, rbuf, 64, ref rlen, IntPtr.Zero));
                Marshal.FreeCoTaskMem(sbuf);
                Marshal.FreeCoTaskMem(rbuf);
                // Log.Contains is checked first so that Message's Assert.Single is not tried
                // before channel 2 has logged its reply.
                Assert.True(Rig.WaitFor(() => rig.Log.Contains("[S] S1F14") && rig.Message("[S] S1F14").EndsWith(" : <L 2 <B[1] = 1> <L 0> >")));
            }
        }

        [Fact]
        public void Request_NobodyAnswers_EndsInT3Timeout()
        {
            using (var rig = new Rig())
            {
                rig.StartBehindLicence();
                // Opened directly, channel 2 gets no poll_tab entry from the form.
                Assert.Equal(0, Shdvr.Open(2));     // no poll thread answers on this end
                rig.Click("btnOpen");
                Assert.True(Rig.WaitFor(() => Shdvr.GetStatus(1) == 3));
                rig.Click("btnS1F15");
                // With no reply, the send ends in ei=13 and no S1F16 is ever received.
                Assert.Contains("\r\n          -> send ei=13\r\n", rig.Log);
                Assert.DoesNotContain(rig.Messages(), m => m[0].StartsWith("[R] S1F16"));
            }
        }
    }
}
