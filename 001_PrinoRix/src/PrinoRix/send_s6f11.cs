/*
 * Sends a fixed S6F11 report on one channel once per second from a background thread, and logs
 * each message and any reply. start sets the channel, clears the stop flag and launches the
 * thread. stop sets the flag and joins, so it needs a prior start on the same instance. Each pass
 * rebuilds the whole message from its header in a 1024-byte native buffer and waits for the reply
 * inside SendRecv.
 */
using System;
using System.Threading;
using System.Runtime.InteropServices;
using Prilavel;
namespace PrinoRix
{
    public class send_s6f11
    {
        private Thread t;
        public int chno = 1;
        private int stop_flag = 0;

        public void start(int ch)
        {
            chno = ch;
            // The flag is cleared before the new thread starts, so start works again after a stop.
            stop_flag = 0;
            t = new Thread(send_thread);
            t.Start();
        }

        public void stop()
        {
            stop_flag = 1;
            // Join waits for the current pass to end, which can include SendRecv's wait and the
            // full 1-second sleep.
            t.Join();
        }

        void send_thread()
        {
            Shdvr.TMSG_DEF smsg = new Shdvr.TMSG_DEF();
            IntPtr sptr = Marshal.AllocCoTaskMem(1024);
            IntPtr rptr = Marshal.AllocCoTaskMem(1024);
            byte[] sybt = new byte[4];
            int len;
            int rlen = 0;

            while (stop_flag == 0)
            {
                // w = 1 asks for a reply. The header is rebuilt every pass, so len restarts from
                // the header-only length.
                len = Shdvr.set_msg_head(ref smsg, sptr, 1024, 6, 11, 1, sybt);
                // The top-level list has three elements: the data ID, the event ID and the list of
                // two reports.
                len = Shdvr.add_msg_item(ref smsg, Shdvr.I_L, 0x03, IntPtr.Zero);
                    // The full body is L[3] <U4 1122> <U4 3456> L[2] <L[2] <U4 1200> L[2] <A
                    // CAR0001> <U2 1>> <L[2] <U4 1201> L[2] <A RCP001> <A PRJ001>>>, and the
                    // indentation below follows this nesting.
                    UInt32 ContID = 1122;
                    len = Shdvr.add_msg_item(ref smsg, Shdvr.I_U4, 1, ref ContID);
                    UInt32 CCode = 3456;
                    len = Shdvr.add_msg_item(ref smsg, Shdvr.I_U4, 1, ref CCode);
                    len = Shdvr.add_msg_item(ref smsg, Shdvr.I_L, 0x02, IntPtr.Zero);
                    len = Shdvr.add_msg_item(ref smsg, Shdvr.I_L, 0x02, IntPtr.Zero);
                        UInt32 DataID = 1200;
                        len = Shdvr.add_msg_item(ref smsg, Shdvr.I_U4, 1, ref DataID);
                        len = Shdvr.add_msg_item(ref smsg, Shdvr.I_L, 0x02, IntPtr.Zero);
                            string CarrID = "CAR0001";
                            len = Shdvr.add_msg_item(ref smsg, Shdvr.I_A, 16, CarrID);
                            UInt16 SlotNo = 1;
                            len = Shdvr.add_msg_item(ref smsg, Shdvr.I_U2, 1, ref SlotNo);
                        len = Shdvr.add_msg_item(ref smsg, Shdvr.I_L, 0x02, IntPtr.Zero);
                            DataID = 1201;
                            len = Shdvr.add_msg_item(ref smsg, Shdvr.I_U4, 1, ref DataID);
                            len = Shdvr.add_msg_item(ref smsg, Shdvr.I_L, 0x02, IntPtr.Zero);
                                string rcpName = "RCP001";
                                len = Shdvr.add_msg_item(ref smsg, Shdvr.I_A, 16, rcpName);
                                string projName = "PRJ001";
                                len = Shdvr.add_msg_item(ref smsg, Shdvr.I_A, 16, projName);

                // len from the last add_msg_item is the length sent. Only 32 bytes are offered for
                // the reply, and ei is IntPtr.Zero, so no error code comes back.
                int ret = Shdvr.SendRecv(chno, smsg.text, len, rptr, 32, ref rlen, IntPtr.Zero);
                //Log Display
                msg_disp.disp_msg_detail(sptr, len, 1);
                if (ret == 0)
                {
                    //Log Display
                    msg_disp.disp_msg_detail(rptr, rlen, 2);
                }
                Thread.Sleep(1000);
            }
            // These calls are reached only after the loop sees stop_flag set, so both buffers stay
            // allocated for the thread's whole run.
            Marshal.FreeCoTaskMem(sptr);
            Marshal.FreeCoTaskMem(rptr);
        }
    }
}
