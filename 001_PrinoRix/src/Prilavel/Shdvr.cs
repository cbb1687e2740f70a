/*
 * Exposes the native SECS messaging driver shdvr3.dll to C# through P/Invoke declarations,
 * together with the struct and constants those calls exchange. A caller starts the driver with a
 * configuration file, opens a channel, then builds an outgoing message on a TMSG_DEF by calling
 * set_msg_head once and add_msg_item once per item, and sends the buffer with Send or SendRecv. A
 * received buffer from Recv is read back on a TMSG_DEF by calling get_msg_init, then get_msg_head,
 * then get_data_item or one of its siblings. The struct is passed by reference to every one of
 * those calls, so the native side can keep its state in it between calls. Many entry points are
 * bound several times, so the same native function can take pointers, arrays, strings or typed
 * references.
 */
using System;
using System.Runtime.InteropServices;

namespace Prilavel
{
    /// <summary>
    /// Every member is a constant, the nested struct or a static extern method, so the class is
    /// never instantiated to be used.
    /// </summary>
    public class Shdvr
    {
#region Paremeter defined
        /// <summary>
        /// Marshalled by reference to native code, so field order and types must match the native
        /// layout. A struct defaults to sequential layout, so moving or retyping any field shifts
        /// the offset of every later field. With default packing, the three Byte fields are
        /// followed by one byte of padding, so sybt starts at offset 4.
        /// </summary>
        public struct TMSG_DEF
        {
            /// <summary>
            /// The poll thread reads s and f from here after get_msg_init and get_msg_head have
            /// run, and builds its reply header from them.
            /// </summary>
            public Byte s;            /* Stream Number           */
            public Byte f;            /* Function Number         */
            public Byte w;            /* Options Flag            */
            /// <summary>
            /// This is a 4-byte int, while set_msg_head and get_msg_head take the system bytes as a
            /// separate 4-byte array.
            /// </summary>
            public int sybt;        /* System Byte             */

            /// <summary>
            /// The send thread passes this field to SendRecv as the message to send, while it logs
            /// sptr, the buffer it gave set_msg_head.
            /// </summary>
            public IntPtr text;         /* Text Msg Address        */
            public int max_len;     /* Max Msg Length          */
            public int len;         /* Current Msg Length      */
            public int next;        /* Next Item Address       */
            public int item_qty;    /* Item Counter            */
            /// <summary>
            /// Neither poll_msg nor send_s6f11 reads work1 or work2. Removing them would still
            /// change the struct size the native side receives.
            /// </summary>
            public int work1;       /* Work                    */
            public int work2;       /* Work                    */
        }

        /// <summary>
        /// These are result codes of the communication calls. 0 means success, and poll_msg and
        /// send_s6f11 test only for 0.
        /// </summary>
        public const int EI_COMM_NORMAL			=  0;  /* Normal end  */
        public const int EI_COMM_OPEN_ERROR		=  1;  /* File open error  */
        public const int EI_COMM_CH_ERROR		=  2;  /* Channel number error  */
        public const int EI_COMM_SEND_ERROR		=  3;  /* Send error  */
        public const int EI_COMM_RECV_ERROR		=  4;  /* Receive error  */
        public const int EI_COMM_CKSM_ERROR		=  5;  /* Check sum error  */
        public const int EI_COMM_OPENED_ALREADY	=  6;  /* Channel already open   */
        public const int EI_COMM_WRITE_LENGTH_ERR =  7;  /* Write length error  */
        public const int EI_COMM_BUSY			=  8;  /* Send message busy error  */
        /// <summary>
        /// No constant here names the values 9 to 12 or 14 to 19, so a return in those ranges has
        /// no name in this class.
        /// </summary>
        public const int EI_COMM_T3_TIMEOUT		= 13;  /* T3 Reply timeout error  */
        public const int EI_COMM_OTHER_ERROR	= 20;  /* Other error  */
        public const int EI_COMM_RCV_BUFF_OVERFLOW = 21; /* Receive buffer overflow  */
        public const int EI_COMM_DISCONNECTED   = 22;  /* Connection lost error  */

        /// <summary>
        /// This shares the value -1 with EI_NO_MORE_ITEM, so a bare -1 must be read according to
        /// whether a communication call or an item read returned it.
        /// </summary>
        public const int EI_COMM_ACCEPT         = -1;  /* Recv message accept (wait for reply) */

        /// <summary>
        /// Item-level codes run from -30 down to -33, below every communication code, so the two
        /// groups cannot be confused except at -1.
        /// </summary>
        public const int EI_DEF_MSG_ERR         = -30;  /* Message definition error  */
        public const int EI_DEF_MSG_LEN_ERR     = -31;  /* Message length definition error  */
        public const int EI_ITEM_CODE_ERR       = -32;  /* Item code error  */
        public const int EI_ITEM_SIZE_ERR       = -33;  /* Item size error  */
        public const int EI_NO_MORE_ITEM        = -1;   /* No more message item  */

	/* CHST define                                       */
        public const int CHST_NOT_OPEN = 0;             /* Not open */
        public const int CHST_CONNECT_WAIT = 1;         /* Connection wait */
        public const int CHST_SELECT_WAIT = 2;          /* Select wait */
        public const int CHST_SELECTED = 3;             /* Connection established */
        /// <summary>
        /// CHST_DEFINE has the same value, 0, as CHST_NOT_OPEN.
        /// </summary>
        public const int CHST_DEFINE = 0;
    
        /*
        SEMI Standard F19 message sentence code.   
        
        MACRO   CODE   BYTE(Hex)      FORMAT    BIT SYMBOL  MEANING
        I_L         0     00          LIST      L           Data item is a LIST (01number) (02number)
        I_B         32    20          BINARY    B           Binary data (01number) (below 0FF)
        I_BOOL      36    24          BOOLEANE  BOOL        Boolenean data (false=0 or true=1)
        I_T         36    24          BOOLEANE  T           Same as BOOLEANE
        I_A         64    40          ASCII     A           ASCII data string
        I_J         68    44          JIS8      J           JIS8 data string
        I_S1        100   64          1SBINARY  S1          Data item is signed 1 byte integer (-128 - +127)
        I_S2        104   68          2SBINARY  S2          Data item is signed 2 byte integer (-32768 - +32767)
        I_S4        112   70          4SBINARY  S4          Data item is signed 4 byte integer
        I_S8        96    60          8SBINARY  S8          Data item is signed 8 byte integer
        I_I1        100   64          1SBINARY  I1          Same as S1
        I_I2        104   68          2SBINARY  I2          Same as S2
        I_I4        112   70          4SBINARY  I4          Same as S4
        I_I8        96    60          8SBINARY  I8          Same as S8
        I_U8        160   A0          8UBINARY  U8          Data item is unsigned 8 byte integer
        I_U1        164   A4          1UBINARY  U1          Data item is unsigned 1 byte integer (0 - 255) 
        I_U2        168   A8          2UBINARY  U2          Data item is unsigned 2 byte integer (0 - 65535)
        I_U4        176   B0          4UBINARY  U4          Data item is unsigned 4 byte integer
        I_D         128   80          Dobule    D           Data item is double float
        I_F         144   90          Float     F           Data item is float
                    */
        public const int I_L = 0;

        /* code for BINARY */
        public const int I_B = 32;
        
        /* code for BOOLEANE */
        public const int I_BOOL  = 36;
        /// <summary>
        /// I_T and I_BOOL are the same number, as is each I_In and I_Sn pair below. A C# switch
        /// over item codes can therefore list only one name of each pair, because two case labels
        /// with the same constant do not compile.
        /// </summary>
        public const int I_T = 36;

        /* code for ASCII  */
        public const int I_A = 64;

        /* code for JIS8   */
        public const int I_J = 68;
        
        /*  code for Signed integer       */
        public const int I_S1    = 100;
        /// <summary>
        /// Each code is the SECS-II format code shifted left by two bits. For example, 2-byte
        /// signed is octal 32, which is 26, and 26 × 4 = 104. The low two bits stay free because an
        /// encoded item header uses them for the count of length bytes.
        /// </summary>
        public const int I_S2    = 104;
        public const int I_S4    = 112;
        /// <summary>
        /// 8-byte signed is the lowest value in its group because its format code is octal 30,
        /// which is 24, and 24 × 4 = 96.
        /// </summary>
        public const int I_S8    = 96;

        /// <summary>
        /// These are aliases only; changing one without its twin makes the two names disagree.
        /// </summary>
        public const int I_I1    = 100;     /* same as S1 */
        public const int I_I2    = 104;     /* same as S2 */
        public const int I_I4    = 112;     /* same as S4 */
        public const int I_I8    = 96;     /* same as S8 */

        /*  code for Unsigned integer       */
        public const int I_U8    = 160;
        /// <summary>
        /// These follow the same rule: U8 is octal 50 = 40, giving 160, and U1 is octal 51 = 41,
        /// giving 164.
        /// </summary>
        public const int I_U1    = 164;
        public const int I_U2    = 168;
        public const int I_U4    = 176;

        /*  code for Real    */
        public const int I_D     = 128;
        /// <summary>
        /// Double is octal 40 = 32, giving 128, and float is octal 44 = 36, giving 144.
        /// </summary>
        public const int I_F     = 144;


        #endregion

        #region API of SHDVR3.DLL

/* initial and terminate function     */
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_Start@4", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int Start(string ConfFile);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_Start@4", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int Start(byte[] ConfFile);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_Terminate@0", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern void Terminate();

/* setup function   */
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_Open@4", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int Open(int chno);
/// <summary>
/// chno is the same channel number that every communication call takes. poll_msg receives it in its
/// constructor and send_s6f11 in start.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_Close@4", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int Close(int chno);

/* communication    */
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_SendRecv@28", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int SendRecv(int chno, IntPtr smsg, int slen, IntPtr rmsg, int rsize, ref int rlen, ref int ei);
/// <summary>
/// The IntPtr form of ei lets a caller pass IntPtr.Zero instead of a variable, as send_s6f11 does.
/// rlen is by reference so the received length comes back to the caller.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_SendRecv@28", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int SendRecv(int chno, IntPtr smsg, int slen, IntPtr rmsg, int rsize, ref int rlen, IntPtr ei);
/// <summary>
/// For slen, both callers pass the value returned by the last set_msg_head or add_msg_item call on
/// that message.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_Send@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int Send(int chno, IntPtr smsg, int slen, ref int ei);
/// <summary>
/// This overload lets a caller pass IntPtr.Zero when it does not want the error code back.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_Send@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int Send(int chno, IntPtr smsg, int slen, IntPtr ei);
/// <summary>
/// The poll thread calls Recv only after RecvCk has returned 1. It passes its 4096-byte buffer size
/// as rsize and reuses the msglen variable for rlen.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_Recv@20", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int Recv(int chno, IntPtr rmsg, int rsize, ref int rlen, ref int ei);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_Recv@20", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int Recv(int chno, IntPtr rmsg, int rsize, ref int rlen, IntPtr ei);
/// <summary>
/// msize is by reference so the waiting message's size comes back to the caller.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_RecvCk@8", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int RecvCk(int chno, ref int msize);

/* get current status (u32 is not acceptable )                   */
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_GetStatus@4", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int GetStatus(int chno);
/// <summary>
/// The three overloads let the serial number buffer be passed as a StringBuilder, a pointer or a
/// byte array.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_GetSerialNo@4", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern void GetSerialNo(System.Text.StringBuilder snbuff);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_GetSerialNo@4", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern void GetSerialNo(IntPtr snbuff);
/// <summary>
/// A byte array of bytes is pinned for the duration of the call, so what the driver writes lands in
/// it directly. With the IntPtr overload, the caller allocates and frees the memory itself.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_GetSerialNo@4", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern void GetSerialNo(byte[] snbuff);

/* message assembly function  */
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_set_msg_head@28", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int set_msg_head(ref TMSG_DEF mdef, IntPtr msg_ptr, int max_len, int s, int f, int w, byte[] sybt);
/// <summary>
/// Both callers run this before any add_msg_item on the same TMSG_DEF. When no item follows, its
/// return is the length sent, as in the poll thread's function-0 reply. w is the wait bit: the send
/// thread passes 1 for S6F11, and the poll thread passes 0 for replies.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_set_msg_head@28", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int set_msg_head(ref TMSG_DEF mdef, IntPtr msg_ptr, int max_len, int s, int f, int w, IntPtr sybt);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_set_msg_head@28", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int set_msg_head(ref TMSG_DEF mdef, byte[] msg_ptr, int max_len, int s, int f, int w, byte[] sybt);

/// <summary>
/// In the callers, dlen counts elements rather than bytes. A list header passes its child count
/// with IntPtr.Zero as val, so L with 2 makes the next two items its children. A single U4 passes
/// 1, and "MODEL1" passes 6. Each call returns the message length so far, and the last return is
/// the one sent.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_add_msg_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int add_msg_item(ref TMSG_DEF mdef, int item_code, int dlen, IntPtr val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_add_msg_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int add_msg_item(ref TMSG_DEF mdef, int item_code, int dlen, byte[] val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_add_msg_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int add_msg_item(ref TMSG_DEF mdef, int item_code, int dlen, ref byte val);
/// <summary>
/// Under CharSet.Ansi, the string is copied into an ANSI buffer with a trailing zero before the
/// call.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_add_msg_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int add_msg_item(ref TMSG_DEF mdef, int item_code, int dlen, string val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_add_msg_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int add_msg_item(ref TMSG_DEF mdef, int item_code, int dlen, ref char val);
/// <summary>
/// Each ref overload passes the address of one variable of that type, so the driver reads the
/// caller's variable during the call.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_add_msg_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int add_msg_item(ref TMSG_DEF mdef, int item_code, int dlen, ref Int16 val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_add_msg_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int add_msg_item(ref TMSG_DEF mdef, int item_code, int dlen, ref int val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_add_msg_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int add_msg_item(ref TMSG_DEF mdef, int item_code, int dlen, ref Int64 val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_add_msg_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int add_msg_item(ref TMSG_DEF mdef, int item_code, int dlen, ref UInt16 val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_add_msg_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int add_msg_item(ref TMSG_DEF mdef, int item_code, int dlen, ref UInt32 val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_add_msg_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int add_msg_item(ref TMSG_DEF mdef, int item_code, int dlen, ref UInt64 val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_add_msg_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int add_msg_item(ref TMSG_DEF mdef, int item_code, int dlen, ref bool val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_add_msg_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int add_msg_item(ref TMSG_DEF mdef, int item_code, int dlen, ref float val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_add_msg_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int add_msg_item(ref TMSG_DEF mdef, int item_code, int dlen, ref double val);

/// <summary>
/// This takes only an item code and no TMSG_DEF, so its result does not depend on any message being
/// built or parsed.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_item_unit_size@4", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_item_unit_size(int icode);

/// <summary>
/// In the poll thread this runs first on a received buffer, with the length Recv returned, before
/// get_msg_head and any item read on the same struct.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_msg_init@12", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_msg_init(ref TMSG_DEF mdef, IntPtr msg_ptr, int msg_len);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_msg_init@12", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_msg_init(ref TMSG_DEF mdef, byte[] msg_ptr, int msg_len);
/// <summary>
/// The poll thread passes the returned sybt array straight to set_msg_head, so its reply carries
/// the system bytes of the message it answers.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_msg_head@20", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_msg_head(ref TMSG_DEF mdef, ref int s, ref int f, ref int w, byte[] sybt);
/// <summary>
/// item_code and size are by reference so the driver can report them back. The Int64 and UInt64
/// overloads give it an 8-byte slot, as wide as the largest numeric items in the code table.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_item_code_size@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_item_code_size(ref TMSG_DEF mdef, ref int item_code, ref int size, IntPtr val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_item_code_size@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_item_code_size(ref TMSG_DEF mdef, ref int item_code, ref int size, ref Int64 val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_item_code_size@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_item_code_size(ref TMSG_DEF mdef, ref int item_code, ref int size, ref UInt64 val);

/// <summary>
/// item_code is the type the caller expects. The poll thread calls this with I_L, size 1 and
/// IntPtr.Zero to test the first item of S1F13, then branches on a return of 0 or 2.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_data_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_data_item(ref TMSG_DEF mdef, int item_code, int size, IntPtr val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_data_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_data_item(ref TMSG_DEF mdef, int item_code, int size, ref byte val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_data_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_data_item(ref TMSG_DEF mdef, int item_code, int size, byte[] val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_data_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_data_item(ref TMSG_DEF mdef, int item_code, int size, string val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_data_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_data_item(ref TMSG_DEF mdef, int item_code, int size, ref char val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_data_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_data_item(ref TMSG_DEF mdef, int item_code, int size, ref Int16 val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_data_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_data_item(ref TMSG_DEF mdef, int item_code, int size, ref int val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_data_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_data_item(ref TMSG_DEF mdef, int item_code, int size, ref Int64 val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_data_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_data_item(ref TMSG_DEF mdef, int item_code, int size, ref UInt16 val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_data_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_data_item(ref TMSG_DEF mdef, int item_code, int size, ref UInt32 val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_data_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_data_item(ref TMSG_DEF mdef, int item_code, int size, ref UInt64 val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_data_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_data_item(ref TMSG_DEF mdef, int item_code, int size, ref float val);
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_data_item@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_data_item(ref TMSG_DEF mdef, int item_code, int size, ref double val);

/// <summary>
/// Unlike get_data_item, item_code and size are by reference here, so the driver can report the
/// type and size of the item it found.
/// </summary>
[System.Runtime.InteropServices.DllImport("shdvr3.dll", EntryPoint = "_SECS_get_any_item_data@16", CharSet = System.Runtime.InteropServices.CharSet.Ansi)]
public static extern int get_any_item_data(ref TMSG_DEF mdef, ref int item_code, ref int size, IntPtr val);
        #endregion
    }
}
