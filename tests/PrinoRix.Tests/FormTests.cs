/*
 * Drives the main form through Rig, which opens it in a folder of its own and calls button Click
 * handlers by reflection. Each test then reads the log text box to check the result. The tests
 * cover writing and erasing the log, a log line written from a worker thread, Start with and
 * without comm.def, and the tree logged for S8F1 on a channel that was never opened.
 */
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace PrinoRix.Tests
{
    public class FormTests
    {
        [Fact]
        public void FormOpens_LogsLines_AndEraseEmptiesTheLog()
        {
            using (var rig = new Rig())
            {
                Assert.Same(rig.Form, formMain.fm);
                Assert.True(rig.Field<Button>("btnStart").Enabled);
                // Before Start, only Start is usable and the host group box stays disabled.
                Assert.False(rig.Field<GroupBox>("grbHost").Enabled);
                rig.Form.OutLog("first");
                rig.Form.OutLog("second");
                // OutLog ends every line with CRLF, so two calls give "first\r\nsecond\r\n".
                Assert.Equal("first\r\nsecond\r\n", rig.Log);

                rig.Click("btnErase");
                Assert.Equal("", rig.Log);
                // Erase must empty both the text box and the static LogList, which holds the lines
                // behind it.
                Assert.Empty(formMain.LogList.Items);
            }
        }

        [Fact]
        public void MsgDispOutLog_FromAWorkerThread_ReachesTheLogOnTheWindowsThreadOnly_AfterTheLineBefore()
        {
            using (var rig = new Rig())
            {
                var writers = new List<Thread>();
                // Records the thread each text change runs on; the handler runs on whichever
                // thread changes the text.
                rig.Field<TextBox>("txtLog").TextChanged += (s, e) => writers.Add(Thread.CurrentThread);
                msg_disp.OutLog("from the test");
                var worker = new Thread(() => msg_disp.OutLog("from a worker"));
                worker.Start();
                worker.Join();
                // The worker's line arrives only while WaitFor pumps messages, so the test waits
                // for the whole expected text, with the worker's line after the test's own.
                Assert.True(Rig.WaitFor(() => rig.Log == "from the test\r\nfrom a worker\r\n"));
                // Exactly one distinct thread, the test's, may have changed the text box.
                Assert.Equal(new[] { Thread.CurrentThread }, writers.Distinct());
            }
        }

        [Fact]
        public void Start_WithoutCommDef_IsAnError_WithTheShippedOne_IsRefusedForWantOfALicence()
        {
            using (var rig = new Rig(commDef: false))
            {
                // Without comm.def in the working folder, Start logs only its error line.
                rig.Click("btnStart");
                Assert.Equal(" ! Start error\r\n", rig.Log);

                // Rig made the working folder current, so the copy goes next to the form.
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "comm.def"), "comm.def");
                rig.Click("btnStart");
                // The message brings its own "\n" before the CRLF that OutLog adds.
                Assert.EndsWith("\r\n!!! Failed in Licensing procedure. Please try again\n\r\n", rig.Log);
                // A refused Start leaves the Start button enabled.
                Assert.True(rig.Field<Button>("btnStart").Enabled);
            }
        }

        [Fact]
        public void S8F1_OnAChannelNotOpen_LogsEi2_AndTheSentTreeOfEveryFormat()
        {
            using (var rig = new Rig())
            {
                rig.StartBehindLicence();
                rig.Click("btnS8F1");
                // Channel 1 was never opened, so the send gives ei=2, yet the message still
                // appears in the log.
                Assert.Contains("\r\n          -> send ei=2\r\n", rig.Log);
                // The cut A and J texts are left unasserted.
                Assert.Matches(@"^\[S\] S8F1 W=1 sybt=00000000  length=\d+ : <L 6 <L 2 <A\[32\] = "".*""> <J\[32\] = "".*""> > "
                    + @"<L 4 <B\[4\] = 1,2,3,4> <BOOL\[4\] = 1,0,1,0> <I1\[4\] = 1,2,3,4> <U1\[4\] = 4,5,6,7> > "
                    + @"<L 2 <I2\[4\] = 1,2,3,4> <U2\[4\] = 4,5,6,7> > <L 2 <I4\[4\] = 1,2,3,4> <U4\[4\] = 4,5,6,7> > "
                    + @"<L 2 <I8\[4\] = 1,2,3,4> <U8\[4\] = 4,5,6,7> > <L 2 <F4\[4\] = 1.1,2.2,3.3,4.4> <F8\[4\] = 4.4,5.5,6.6,7.7> > >$",
                    rig.Message("[S] S8F1"));

                // Every list is closed at the depth it was opened at.
                var opened = new Stack<int>();
                // Skip(1) drops the header. A "<L" line that does not end in ">" opens a list at
                // its indent, and a lone ">" must close the innermost one at that same indent.
                // One-line lists such as "<L 0>" are never pushed.
                foreach (string line in rig.Messages().Single().Skip(1))
                {
                    int indent = line.Length - line.TrimStart().Length;
                    if (line.Trim().StartsWith("<L ") && !line.EndsWith(">")) opened.Push(indent);
                    else if (line.Trim() == ">") Assert.Equal(opened.Pop(), indent);
                }
                // An empty stack means no list was left open.
                Assert.Empty(opened);
            }
        }
    }
}
