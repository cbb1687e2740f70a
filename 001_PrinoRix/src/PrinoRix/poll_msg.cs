/*
 * Answers incoming SECS primary messages on one channel from a background thread that starts as
 * soon as the object is constructed. Each pass asks RecvCk whether a message is waiting, receives
 * it into a 4096-byte buffer, logs it and parses its header. It then builds a reply in a second
 * buffer with the same stream, the function plus one, and the received system bytes. Recognized
 * messages get fixed reply bodies, any other stream except stream 9 gets a header-only function-0
 * reply, and the reply is logged. The loop runs until stop_flag becomes nonzero, and both native
 * buffers are freed on exit.
 */
using System;
using System.Threading;
using System.Runtime.InteropServices;
using Prilavel;
namespace PrinoRix
{
    public class poll_msg
    {
        /// <summary>
        /// chno is fixed at construction and passed to every driver call, so one instance serves
        /// one channel.
        /// </summary>
        public int chno;
        public Thread t;
        /// <summary>
        /// The thread reads this once per pass, and nothing in this class sets it. A nonzero value
        /// ends the loop after the current pass and its 10 ms sleep.
        /// </summary>
        public int stop_flag = 0;

        /// <summary>
        /// The thread starts before the constructor returns and begins polling chno at once. The
        /// public field t is the only handle for waiting on it.
        /// </summary>
        public poll_msg(int ch)
        {
            chno = ch;
            t = new Thread(poll_thread);
            t.Start();
        }

        void poll_thread()
        {
            int st, ei;
            int recv_ei = 0;
            // Both buffers come from COM task memory, outside the managed heap, so their addresses
            // stay fixed across driver calls. The finally block releases them.
            IntPtr msg = Marshal.AllocCoTaskMem(1024 * 4);
            IntPtr rmsg = Marshal.AllocCoTaskMem(1024 * 4);
            int s = 0;
            int f = 0;
            int w = 0;
            byte sbt;
            int sendlen = 0;
            int itemcnt;
            // get_msg_head fills this array and set_msg_head then reuses it, so each reply echoes
            // the system bytes of its request.
            byte[] sybt = new byte[4];
            // Both structs are reused on every pass, with get_msg_init and set_msg_head called
            // again for each message.
            Shdvr.TMSG_DEF reply = new Shdvr.TMSG_DEF();
            Shdvr.TMSG_DEF recvmsg = new Shdvr.TMSG_DEF();
            try
            {
                while (stop_flag == 0)
                {
                    int msglen = 0;
                    // RecvCk returns 1 when a message is waiting; msglen then receives its
                    // size, and the same variable receives the length from Recv.
                    st = Shdvr.RecvCk(chno, ref msglen);
                    if (st == 1)
                    {
                        st = Shdvr.Recv(chno, msg, 1024 * 4, ref msglen, ref recv_ei);
                        if (st == 0)
                        {
                            // Log Display Recieve Message
                            msg_disp.disp_msg_detail(msg, msglen, 2);

                            Shdvr.get_msg_init(ref recvmsg, msg, msglen);
                            Shdvr.get_msg_head(ref recvmsg, ref s, ref f, ref w, sybt);
                            // The reply uses the same stream, the function plus one and wait bit
                            // 0, so S1F13 gives S1F14. This call also seeds itemcnt with the
                            // header-only length.
                            itemcnt = Shdvr.set_msg_head(ref reply, rmsg, 1024 * 4, recvmsg.s, recvmsg.f + 1, 0, sybt);

                            if (s == 1 && f == 13)  // S1F13
                            {
                                // This tests the first item as a list header, with size 1 and no
                                // value buffer; the return value picks one of three reply bodies.
                                ei = Shdvr.get_data_item(ref recvmsg, Shdvr.I_L, 1, IntPtr.Zero);
                                if (ei == 0) //List
                                {
                                    // The body is L[2] <B 0> L[2] <A MODEL1> <A SOFTR1>. Both
                                    // strings are six characters, matching dlen 6.
                                    itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_L, 2, IntPtr.Zero);
                                    sbt = 0;
                                    itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_B, 1, ref sbt);
                                    itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_L, 2, IntPtr.Zero);
                                    itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_A, 6, "MODEL1");
                                    itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_A, 6, "SOFTR1");
                                }
                                else if (ei == 2) //Accept
                                {
                                    // This has the same shape with an empty inner list: L[2] <B 0>
                                    // L[0].
                                    itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_L, 2, IntPtr.Zero);
                                    sbt = 0;
                                    itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_B, 1, ref sbt);
                                    itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_L, 0, IntPtr.Zero);
                                }
                                else //Deny
                                {
                                    // This differs from the branch above only in the binary byte,
                                    // which is 1 instead of 0.
                                    itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_L, 2, IntPtr.Zero);
                                    sbt = 1;
                                    itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_B, 1, ref sbt);
                                    itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_L, 0, IntPtr.Zero);
                                }
                                // itemcnt now holds the length after the last item added, and that
                                // length is sent. The fourth argument, the driver's error output,
                                // is written into sendlen.
                                st = Shdvr.Send(chno, rmsg, itemcnt, ref sendlen);
                            }
                            else if (s == 1 && (f == 15 || f == 17)) // S1F15, S1F17
                            {
                                sbt = 0;
                                // The reply body is a single binary byte, 0.
                                itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_B, 1, ref sbt);
                                st = Shdvr.Send(chno, rmsg, itemcnt, ref sendlen);
                            }
                            else if (s == 2 && f == 31) // S2F31
                            {
                                // The reply body sent is a single binary byte, 0.
                                sbt = 0;
                                itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_B, 1, ref sbt);
                                st = Shdvr.Send(chno, rmsg, itemcnt, ref sendlen);
                                // This item is added after Send has already run, so it is not part
                                // of the reply that was sent, nor of the length that is logged.
                                Shdvr.add_msg_item(ref reply, Shdvr.I_L, 0, IntPtr.Zero);
                            }
                            else if (s == 2 && f == 41) // S2F41
                            {
                                sbt = 0;
                                // The body is L[2] <B 0> L[0].
                                itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_L, 2, IntPtr.Zero);
                                itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_B, 1, ref sbt);
                                itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_L, 0, IntPtr.Zero);
                                st = Shdvr.Send(chno, rmsg, itemcnt, ref sendlen);
                            }
                            else if (s == 3 && f == 17) // S3F17
                            {
                                sbt = 0;
                                // This has the same shape as the S2F41 reply, but the code is an
                                // unsigned 1-byte integer instead of binary.
                                itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_L, 2, IntPtr.Zero);
                                itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_U1, 1, ref sbt);
                                itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_L, 0, IntPtr.Zero);
                                st = Shdvr.Send(chno, rmsg, itemcnt, ref sendlen);
                            }
                            else if ((s == 5 && f == 1) || (s == 6 && f == 11)) // S5F1, S6F11
                            {
                                sbt = 0;
                                // Both messages get a single binary byte, 0, as the reply body.
                                itemcnt = Shdvr.add_msg_item(ref reply, Shdvr.I_B, 1, ref sbt);
                                st = Shdvr.Send(chno, rmsg, itemcnt, ref sendlen);
                            }
                            else
                            {
                                // For stream 9 nothing is sent, yet the log call below still runs
                                // with the header-only length from the first set_msg_head.
                                if (!(s== 9))       // S9Fy CONFUSION, NOT REPLY
                                {
                                    // set_msg_head runs again with function 0 and an empty body,
                                    // which in SECS-II aborts the transaction. This replaces the f
                                    // + 1 header built above.
                                    itemcnt = Shdvr.set_msg_head(ref reply, rmsg, 1024 * 4, recvmsg.s, 0, 0, sybt);
                                    st = Shdvr.Send(chno, rmsg, itemcnt, ref sendlen);
                                }
                            }

                            // Log Display Send Message
                            msg_disp.disp_msg_detail(rmsg, itemcnt, 1);
                        }
                    }
                    // The thread sleeps on every pass, with or without a message, so it handles at
                    // most about one message per 10 ms, roughly 100 per second.
                    Thread.Sleep(10);
                }
            }
            finally
            {
                // This runs even if a driver or log call throws, so neither 4096-byte block
                // outlives the thread.
                Marshal.FreeCoTaskMem(rmsg);
                Marshal.FreeCoTaskMem(msg);
            }
        }
    }
}
