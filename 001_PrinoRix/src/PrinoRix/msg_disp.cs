/*
 * Formats sent and received messages as an indented, tag-style text dump and sends each piece of
 * text to the main window as a WM_log message. disp_msg_detail takes the lock, reads the message
 * header through Shdvr, then loops over item codes and hands each one to a matching disp_* reader
 * that prints one line at the current depth. A list item opens a nesting level whose remaining
 * element count is kept in an array, and ck_level counts that array down after each item to print
 * closing markers. init_msg_disp must run before any output, because every write goes to the
 * window handle it stores.
 */
using System;
using System.Windows;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Threading;
using Prilavel;

namespace PrinoRix
{
    public class msg_disp
    {
        /// <summary>
        /// Held for the whole of one disp_msg_detail call, so that the header and item lines of one
        /// message form a single block.
        /// </summary>
        static public object syncObjectLog = new object();

        /// <summary>
        /// Stays IntPtr.Zero until init_msg_disp is called; OutText sends to whatever value it
        /// holds at that moment.
        /// </summary>
        static IntPtr h_main;

        /// <summary>
        /// Reads the handle from formMain.fm, so the main form must already exist when this runs.
        /// </summary>
        static public void init_msg_disp()
        {
            h_main = formMain.fm.Handle;
        }

        /// <summary>
        /// Ends the text with CRLF, whereas OutText does not. Several OutText pieces followed by
        /// one OutLog therefore build a single line: OutText("  ") then OutLog(" &lt;L 2") gives "
        /// &lt;L 2\r\n".
        /// </summary>
        static public void OutLog(string str)
        {
            str = str + "\r\n";
            OutText(str);
        }

        /// <summary>
        /// Passes the text to the main window as message WM_log with an ANSI pointer. SendMessage
        /// does not return until the window has handled it, so the buffer can be freed right after
        /// the call.
        /// </summary>
        static public void OutText(string str)
        {
            IntPtr pstr = Marshal.StringToCoTaskMemAnsi(str);
            WinAPI.SendMessage(h_main, wm_class.WM_log, pstr, IntPtr.Zero);
            Marshal.FreeCoTaskMem(pstr);
        }

        /// <summary>
        /// Gives a base of six spaces plus two per level: level 0 gives 6 spaces and level 2 gives
        /// 10.
        /// </summary>
        static string make_indent(int n)
        {
            string str = "      ";

            while (n > 0)
            {
                str += "  ";
                n--;
            }
            return str;
        }

        /// <summary>
        /// Counts one finished item against the innermost open list. L_n[level] holds how many
        /// elements that list still expects. When the count reaches zero, the list is closed with a
        /// " &gt;" line one level out. A finished list is itself an element of its parent, so the
        /// check then repeats on the parent. Example: &lt;L 2&gt; holding an A and &lt;L 1&gt;
        /// holding a U4. The U4 takes L_n[2] from 1 to 0 and prints " &gt;" at level 1. The
        /// recursive call then takes L_n[1] from 1 to 0 and prints " &gt;" at level 0.
        /// </summary>
        static public void ck_level(ref int level, int[] L_n)
        {
            // Items outside any list are not counted.
            if (level <= 0) return;

            L_n[level]--;
            if (L_n[level] == 0)
            {
                // The level is lowered before the indent is built, so the closing marker lines up
                // with the opening "<L" of the same list.
                level--;
                string str = make_indent(level);
                OutText(str);
                OutLog(" >");
                if (level >= 1) ck_level(ref level, L_n);
            }
        }


        /// <summary>
        /// rs_flag equal to 1 marks a sent message and any other value marks a received one. The
        /// output starts with a blank line, then a header line such as "[S] S1F13 W=1 sybt=00000001
        /// length=10", then one line per item.
        /// </summary>
        static public void disp_msg_detail(IntPtr rmsg, int msg_len, int rs_flag)
        {
            // Index n holds the remaining element count of the list open at depth n. Index 0 is
            // the top level, which ck_level never counts. The array starts with room for 64
            // levels.
            int[] L_n = new int[64];
            int i, k;
            int err = 0;
            int level = 0;
            int msg_s = 0, msg_f = 0, msg_w = 0;
            byte[] sybt = new byte[4];

            // The lock is taken before the message is parsed and released after the last item, so
            // the whole dump runs under it.
            Monitor.Enter(syncObjectLog);

            Shdvr.TMSG_DEF mdef = new Shdvr.TMSG_DEF();
            // get_msg_init binds mdef to the raw buffer, and get_msg_head must follow it to fill
            // the stream, function, W bit and the four sybt bytes. Each later item read advances
            // mdef.
            k = Shdvr.get_msg_init(ref mdef, rmsg, msg_len);
            k = Shdvr.get_msg_head(ref mdef, ref msg_s, ref msg_f, ref msg_w, sybt);

            OutLog("");
            if (rs_flag == 1) OutText("[S] ");
            else OutText("[R] ");

            OutText("S" + msg_s.ToString() + "F" + msg_f.ToString()
                    + " W=" + msg_w.ToString() + " sybt=");
            // Each byte is printed as two hex digits with no separator, so the four bytes form one
            // eight-digit run.
            for (i = 0; i < 4; i++) OutText(sybt[i].ToString("X2"));
            OutText("  length=" + msg_len.ToString());

            OutLog("");

            int type = 0;
            int size = 0;
            for (; ; )
            {
                // EI_NO_MORE_ITEM ends the item stream. Any other value is the item code that
                // selects how the next item is read.
                type = Shdvr.get_item_code_size(ref mdef, ref type, ref size, IntPtr.Zero);
                if (type == Shdvr.EI_NO_MORE_ITEM)
                {
                    if (L_n[0] != 0)
                    {
                        OutLog(">");
                    }
                    break;
                }
                switch (type)
                {
                    case Shdvr.I_L:
                        {
                            // disp_L returns the list's element count. A positive count opens a
                            // new level holding that count. A zero count is an empty list that
                            // disp_L already closed on its own line. A negative count leaves level
                            // unchanged.
                            k = disp_L(ref mdef, level);
                            if (k > 0)
                            {
                                // Doubles the array, for example from 64 to 128, before the index
                                // level+1 would fall outside it, so deep nesting does not
                                // overflow.
                                if (level + 1 >= L_n.Length) Array.Resize(ref L_n, L_n.Length * 2);
                                ++level; L_n[level] = k;
                            }
                            else if (k == 0)
                            {
                                // An empty list inside another list still counts as one element of
                                // that list. At level 0 nothing is counted.
                                if (level != 0)
                                {
                                    if (level + 1 >= L_n.Length) Array.Resize(ref L_n, L_n.Length * 2);
                                    L_n[level + 1] = k;
                                    ck_level(ref level, L_n);
                                }
                            }
                            break;
                        }
                    case Shdvr.I_B:
                        {
                            // The scalar and array items below follow the same pattern: print one
                            // line at the current depth, then let ck_level count it against the
                            // enclosing list.
                            disp_B(ref mdef, level);
                            ck_level(ref level, L_n);
                            break;
                        }
                    case Shdvr.I_A:
                        {
                            disp_A(ref mdef, level);
                            ck_level(ref level, L_n);
                            break;
                        }
                    case Shdvr.I_J:
                        {
                            disp_J(ref mdef, level);
                            ck_level(ref level, L_n);
                            break;
                        }
                    case Shdvr.I_BOOL:
                        {
                            disp_BOOL(ref mdef, level);
                            ck_level(ref level, L_n);
                            break;
                        }
                    case Shdvr.I_I1:
                        {
                            disp_I1(ref mdef, level);
                            ck_level(ref level, L_n);
                            break;
                        }
                    case Shdvr.I_I2:
                        {
                            disp_I2(ref mdef, level);
                            ck_level(ref level, L_n);
                            break;
                        }
                    case Shdvr.I_I4:
                        {
                            disp_I4(ref mdef, level);
                            ck_level(ref level, L_n);
                            break;
                        }
                    case Shdvr.I_I8:
                        {
                            disp_I8(ref mdef, level);
                            ck_level(ref level, L_n);
                            break;
                        }
                    case Shdvr.I_U1:
                        {
                            disp_U1(ref mdef, level);
                            ck_level(ref level, L_n);
                            break;
                        }
                    case Shdvr.I_U2:
                        {
                            disp_U2(ref mdef, level);
                            ck_level(ref level, L_n);
                            break;
                        }
                    case Shdvr.I_U4:
                        {
                            disp_U4(ref mdef, level);
                            ck_level(ref level, L_n);
                            break;
                        }
                    case Shdvr.I_U8:
                        {
                            disp_U8(ref mdef, level);
                            ck_level(ref level, L_n);
                            break;
                        }
                    case Shdvr.I_F:
                        {
                            disp_F4(ref mdef, level);
                            ck_level(ref level, L_n);
                            break;
                        }
                    case Shdvr.I_D:
                        {
                            disp_F8(ref mdef, level);
                            ck_level(ref level, L_n);
                            break;
                        }
                    // The loop stops at the first item code that none of the cases match. Items
                    // after it are not printed.
                    default:
                        {
                            OutLog(" ItemError " + type.ToString());
                            err = 1;
                        }
                        break;
                }
                if (err == 1) break;
            }

            // Released after the item loop, on both the normal end of the stream and the error
            // exit.
            Monitor.Exit(syncObjectLog);
        }

        /// <summary>
        /// Reads a list header, for which get_data_item is asked for a single value: the element
        /// count. A nonzero count is printed as an open "&lt;L n" line and returned so that the
        /// caller can track the nesting. A zero count is printed closed as "&lt;L 0&gt;" on the
        /// same line.
        /// </summary>
        static public int disp_L(ref Shdvr.TMSG_DEF mdef, int level)
        {
            int p = Shdvr.get_data_item(ref mdef, Shdvr.I_L, 1, IntPtr.Zero);
            OutText(make_indent(level));
            if (p == 0) 
            {
                OutText(" <L " + p.ToString());
                OutLog(">");
            } else {
                OutLog(" <L " + p.ToString());
            }
            return p;
        }

        /// <summary>
        /// Reads up to 32 elements into a local buffer. get_data_item returns the number read, and
        /// a negative value means failure. For n = 3 with values 1, 2 and 3, the line is " &lt;B[3]
        /// = 1,2,3&gt;". The other numeric readers below follow this same layout and differ only in
        /// element type and tag.
        /// </summary>
        static public void disp_B(ref Shdvr.TMSG_DEF mdef, int level)
        {
            int j;
            byte[] data = new byte[32];

            int n = Shdvr.get_data_item(ref mdef, Shdvr.I_B, 32, ref data[0]);
            OutText(make_indent(level));
            if (n == 0) OutLog(" <B[0]>");
            else if (n > 0)
            {
                string str = " <B[" + n.ToString() + "] = ";
                for (j = 0; j < n; j++)
                {
                    if (j > 0) str += ",";
                    str += data[j].ToString();
                }
                OutLog(str + ">");
            }
            else OutLog("ITEM_B get error");
        }
        /// <summary>
        /// Prints each element as its raw byte value and not as true or false.
        /// </summary>
        static public void disp_BOOL(ref Shdvr.TMSG_DEF mdef, int level)
        {
            int j;
            byte[] data = new byte[32];

            int n = Shdvr.get_data_item(ref mdef, Shdvr.I_BOOL, 32, ref data[0]);
            OutText(make_indent(level));
            if (n == 0) OutLog(" <BOOL[0]>");
            else if (n > 0)
            {
                string str = " <BOOL[" + n.ToString() + "] = ";
                for (j = 0; j < n; j++)
                {
                    if (j > 0) str += ",";
                    str += data[j].ToString();
                }
                OutLog(str + ">");
            }
            else OutLog("ITEM_BOOL get error");
        }
        /// <summary>
        /// Allocates one byte more than the 1024 it passes to get_data_item, so that a terminating
        /// zero can always be written just after the data.
        /// </summary>
        static public void disp_A(ref Shdvr.TMSG_DEF mdef, int level)
        {
            string str;

            IntPtr  rp = Marshal.AllocCoTaskMem(1024 + 1);
            int n = Shdvr.get_data_item(ref mdef, Shdvr.I_A, 1024, rp);
            OutText(make_indent(level));
            if (n == 0) OutLog(" <A[0]>");
            else if (n > 0)
            {
                // The text returned is not zero-terminated, so a zero byte is placed at offset n
                // before the buffer is read as an ANSI string.
                Marshal.WriteByte(rp, n, 0);
                // PtrToStringAnsi stops at the first zero byte, so data holding an embedded zero
                // yields a shorter string. The padding that follows restores the displayed width
                // to n. For example, n = 5 with a zero at offset 2 shows two characters followed
                // by three spaces.
                str = Marshal.PtrToStringAnsi(rp);
                while (str.Length < n) str += " ";
                OutLog(" <A[" + n.ToString() + "] = \"" + str + "\">");
            }
            else OutLog(" ITEM_A get error");

            // Frees the buffer on every path, including the error path.
            Marshal.FreeCoTaskMem(rp);
        }

        /// <summary>
        /// Works the same way as disp_A, with the J tag.
        /// </summary>
        static public void disp_J(ref Shdvr.TMSG_DEF mdef, int level)
        {
            string str;

            IntPtr rp = Marshal.AllocCoTaskMem(1024 + 1);
            int n = Shdvr.get_data_item(ref mdef, Shdvr.I_J, 1024, rp);
            OutText(make_indent(level));
            if (n == 0) OutLog(" <J[0]>");
            else if (n > 0)
            {
                Marshal.WriteByte(rp, n, 0);
                str = Marshal.PtrToStringAnsi(rp);
                while (str.Length < n) str += " ";
                OutLog(" <J[" + n.ToString() + "] = \"" + str + "\">");
            }
            else OutLog(" ITEM_A get error");

            Marshal.FreeCoTaskMem(rp);
        }

        /// <summary>
        /// Copies elements into a byte array, so each value prints in the range 0 to 255.
        /// </summary>
        static public void disp_I1(ref Shdvr.TMSG_DEF mdef, int level)
        {
            int j;
            byte[] data = new byte[32];

            int n = Shdvr.get_data_item(ref mdef, Shdvr.I_I1, 32, ref data[0]);
            OutText(make_indent(level));
            if (n == 0) OutLog(" <I1[0]>");
            else if (n > 0)
            {
                string str = " <I1[" + n.ToString() + "] = ";
                for (j = 0; j < n; j++)
                {
                    if (j > 0) str += ",";
                    str += data[j].ToString();
                }
                OutLog(str + ">");
            }
            else
            {
                OutLog("ITEM_I1 get error");
            }
        }
        /// <summary>
        /// Here and in the following readers, the array's element type sets how get_data_item's
        /// output is read and printed: short, int, long, byte, ushort, uint and ulong, in turn.
        /// </summary>
        static public void disp_I2(ref Shdvr.TMSG_DEF mdef, int level)
        {
            int j;
            short[] data = new short[32];

            int n = Shdvr.get_data_item(ref mdef, Shdvr.I_I2, 32, ref data[0]);
            OutText(make_indent(level));
            if (n == 0) OutLog(" <I2[0]>");
            else if (n > 0)
            {
                string str = " <I2[" + n.ToString() + "] = ";
                for (j = 0; j < n; j++)
                {
                    if (j > 0) str += ",";
                    str += data[j].ToString();
                }
                OutLog(str + ">");
            }
            else
            {
                OutLog("ITEM_I2 get error");
            }
        }
        static public void disp_I4(ref Shdvr.TMSG_DEF mdef, int level)
        {
            int j;
            int[] data = new int[32];

            int n = Shdvr.get_data_item(ref mdef, Shdvr.I_I4, 32, ref data[0]);
            OutText(make_indent(level));
            if (n == 0) OutLog(" <I4[0]>");
            else if (n > 0)
            {
                string str = " <I4[" + n.ToString() + "] = ";
                for (j = 0; j < n; j++)
                {
                    if (j > 0) str += ",";
                    str += data[j].ToString();
                }
                OutLog(str + ">");
            }
            else
            {
                OutLog("ITEM_I4 get error");
            }
        }
        static public void disp_I8(ref Shdvr.TMSG_DEF mdef, int level)
        {
            int j;
            long[] data = new long[32];

            int n = Shdvr.get_data_item(ref mdef, Shdvr.I_I8, 32, ref data[0]);
            OutText(make_indent(level));
            if (n == 0) OutLog(" <I8[0]>");
            else if (n > 0)
            {
                string str = " <I8[" + n.ToString() + "] = ";
                for (j = 0; j < n; j++)
                {
                    if (j > 0) str += ",";
                    str += data[j].ToString();
                }
                OutLog(str + ">");
            }
            else
            {
                OutLog("ITEM_I8 get error");
            }
        }

        static public void disp_U1(ref Shdvr.TMSG_DEF mdef, int level)
        {
            int j;
            byte[] data = new byte[32];

            int n = Shdvr.get_data_item(ref mdef, Shdvr.I_U1, 32, ref data[0]);
            OutText(make_indent(level));
            if (n == 0) OutLog(" <U1[0]>");
            else if (n > 0)
            {
                string str = " <U1[" + n.ToString() + "] = ";
                for (j = 0; j < n; j++)
                {
                    if (j > 0) str += ",";
                    str += data[j].ToString();
                }
                OutLog(str + ">");
            }
            else
            {
                OutLog("ITEM_I1 get error");
            }
        }
        static public void disp_U2(ref Shdvr.TMSG_DEF mdef, int level)
        {
            int j;
            ushort[] data = new ushort[32];

            int n = Shdvr.get_data_item(ref mdef, Shdvr.I_U2, 32, ref data[0]);
            OutText(make_indent(level));
            if (n == 0) OutLog(" <U2[0]>");
            else if (n > 0)
            {
                string str = " <U2[" + n.ToString() + "] = ";
                for (j = 0; j < n; j++)
                {
                    if (j > 0) str += ",";
                    str += data[j].ToString();
                }
                OutLog(str + ">");
            }
            else
            {
                OutLog("ITEM_U2 get error");
            }
        }
        static public void disp_U4(ref Shdvr.TMSG_DEF mdef, int level)
        {
            int j;
            uint[] data = new uint[32];

            int n = Shdvr.get_data_item(ref mdef, Shdvr.I_U4, 32, ref data[0]);
            OutText(make_indent(level));
            if (n == 0) OutLog(" <U4[0]>");
            else if (n > 0)
            {
                string str = " <U4[" + n.ToString() + "] = ";
                for (j = 0; j < n; j++)
                {
                    if (j > 0) str += ",";
                    str += data[j].ToString();
                }
                OutLog(str + ">");
            }
            else
            {
                OutLog("ITEM_U4 get error");
            }
        }
        static public void disp_U8(ref Shdvr.TMSG_DEF mdef, int level)
        {
            int j;
            ulong[] data = new ulong[32];

            int n = Shdvr.get_data_item(ref mdef, Shdvr.I_U8, 32, ref data[0]);
            OutText(make_indent(level));
            if (n == 0) OutLog(" <U8[0]>");
            else if (n > 0)
            {
                string str = " <U8[" + n.ToString() + "] = ";
                for (j = 0; j < n; j++)
                {
                    if (j > 0) str += ",";
                    str += data[j].ToString();
                }
                OutLog(str + ">");
            }
            else
            {
                OutLog("ITEM_U8 get error");
            }
        }

        /// <summary>
        /// float.ToString uses the current culture's number format, so the decimal separator it
        /// produces depends on the machine's settings.
        /// </summary>
        static public void disp_F4(ref Shdvr.TMSG_DEF mdef, int level)
        {
            int j;
            float[] data = new float[32];

            int n = Shdvr.get_data_item(ref mdef, Shdvr.I_F, 32, ref data[0]);
            OutText(make_indent(level));
            if (n == 0) OutLog(" <F4[0]>");
            else if (n > 0)
            {
                string str = " <F4[" + n.ToString() + "] = ";
                for (j = 0; j < n; j++)
                {
                    if (j > 0) str += ",";
                    str += data[j].ToString();
                }
                OutLog(str + ">");
            }
            else
            {
                OutLog("ITEM_F4 get error");
            }
        }
        /// <summary>
        /// Works the same way as disp_F4, reading doubles for items with code I_D.
        /// </summary>
        static public void disp_F8(ref Shdvr.TMSG_DEF mdef, int level)
        {
            int j;
            double[] data = new double[32];

            int n = Shdvr.get_data_item(ref mdef, Shdvr.I_D, 32, ref data[0]);
            OutText(make_indent(level));
            if (n == 0) OutLog(" <F8[0]>");
            else if (n > 0)
            {
                string str = " <F8[" + n.ToString() + "] = ";
                for (j = 0; j < n; j++)
                {
                    if (j > 0) str += ",";
                    str += data[j].ToString();
                }
                OutLog(str + ">");
            }
            else
            {
                OutLog("ITEM_F8 get error");
            }
        }

    }
}
