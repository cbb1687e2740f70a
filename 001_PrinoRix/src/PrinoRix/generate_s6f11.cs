/*
 * Runs two kinds of background sender on a driver channel, each on its own thread. Both build an
 * S6F11 message once into unmanaged buffers owned by the thread and then call SendRecv in a loop
 * until stop_flag becomes nonzero. poll_msg starts its thread in its constructor and writes each
 * received reply to the form's log. send_s6f11 starts in start(), counts successful round trips
 * and ends on the first nonzero result. stop() sets the flag and joins the thread, so the caller
 * waits until the current SendRecv returns; the buffers are freed only after the loop ends.
 */
using System;
using System.Windows.Forms;
using System.Threading;
using System.Runtime.InteropServices;

namespace PrinoRix
{
  public class poll_msg
  {
    /// <summary>
    /// This field is public because formMain.stop_poll sets it directly as well as through stop().
    /// While it is 0, the loop keeps sending.
    /// </summary>
    public int stop_flag;          // 終了指示フラグ
    public Thread t;               // スレッドインスタンス

    public poll_msg(int ch)
    {
      // msg_buf is captured by the thread delegate, and the message is built inside the thread.
      Prilavel.Shdvr.TMSG_DEF msg_buf;         // 送信メッセージバッファ構造体
      msg_buf = new Prilavel.Shdvr.TMSG_DEF(); 

      /* ------- スレッドを生成する -------- */
      t = new Thread( delegate() {
        IntPtr sbuf = Marshal.AllocCoTaskMem(1024);     // 送信用バッファ領域（カーネルメモリ）を確保する
        IntPtr rbuf = Marshal.AllocCoTaskMem(1024);     // 受信用バッファ領域（カーネルメモリ）を確保する

        byte[] system_byte = new byte[4];  // システムバイトを格納する領域
        int len;                           // 送信メッセージ長を受け取る領域
        int rlen = 0;                      // 受信メッセージ長を受け取る領域

        int ret;

        // ========== Poll用メッセージを生成し、フラグが0の間送信し続ける ===========
        len = Prilavel.Shdvr.set_msg_head( ref msg_buf, sbuf, 1024, 6, 11, 1, system_byte ); // メッセージヘッダーの作成
        uint ppt = 1;
        len = Prilavel.Shdvr.add_msg_item( ref msg_buf, (int)Prilavel.StrFormat.UINT32,  1,  ref ppt );   // Item#1  1 = PPT
        len = Prilavel.Shdvr.add_msg_item( ref msg_buf, 0, 0, (IntPtr)0 );               // L

        // The flag is checked only between SendRecv calls, so a stop waits for the call that is in
        // progress.
        while( stop_flag == 0 )  // 送信成功するまでフラグ監視ループ
        {
          ret = Prilavel.Shdvr.SendRecv( ch, msg_buf.text, len, rbuf, 1024, ref rlen, (IntPtr)0);  // 送受信実行
          // The flag is checked again so that a reply that arrives after a stop request is not
          // logged.
          if ((ret == 0) && (stop_flag == 0))                        // 受信メッセージがあれば、
          {
            formMain.fm.OutLog( "" );                                // ログ出力  
            msg_disp.disp_msg_detail( rbuf, rlen, 2 );               //  メッセージ詳細を出力
            String strbuf;                                           // メッセージ全体を文字列化して出力
            strbuf = Prilavel.Shdvr.PtrToStringAnsiEx( rbuf );
            formMain.fm.OutLog( "         text = " + strbuf );
          }
        }

        // ========== ユーザー領域を開放する =======
        Marshal.FreeCoTaskMem(sbuf);   
        Marshal.FreeCoTaskMem(rbuf);
      } );
      // Starting the thread in the constructor means that creating a poll_msg is enough to begin
      // sending.
      t.Start();
    }

    public void stop()
    {
      stop_flag = 1;
      t.Join();
    }
  }


  public class send_s6f11
  {
    private int stop_flag;  // 終了指示フラグ
    private Thread t;       // スレッドインスタンス

    public send_s6f11()
    {
    }

    public void start(int ch)
    {
      // The flag is cleared before the thread exists, so the loop always runs at least one send.
      stop_flag = 0;
      /* ------- スレッドを生成する -------- */
      t = new Thread( delegate() {

        Prilavel.Shdvr.TMSG_DEF msg_buf;         // 送信メッセージバッファ構造体
        msg_buf = new Prilavel.Shdvr.TMSG_DEF(); 

        IntPtr sbuf = Marshal.AllocCoTaskMem(1024);     // 送信用バッファ領域（カーネルメモリ）を確保する
        IntPtr rbuf = Marshal.AllocCoTaskMem(1024);     // 受信用バッファ領域（カーネルメモリ）を確保する

        byte[] system_byte = new byte[4];  // システムバイトを格納する領域
        int len;                           // 送信メッセージ長を受け取る領域
        int rlen = 0;                      // 受信メッセージ長を受け取る領域

        int ret;

        // ========== S6F11 メッセージを生成し、フラグが0の間送信し続ける ===========
        len = Prilavel.Shdvr.set_msg_head( ref msg_buf, sbuf, 1024, 6, 11, 1, system_byte );  // メッセージヘッダーの作成
        // This builds the same nesting as btnS6F11_Click, with each list count matching the
        // children that follow.
        len = Prilavel.Shdvr.add_msg_item( ref msg_buf, (int)Prilavel.StrFormat.LIST,  3, (IntPtr)0 );  // Item#1
	    uint DataID = 1122;
        len = Prilavel.Shdvr.add_msg_item( ref msg_buf, (int)Prilavel.StrFormat.UINT32, 1, ref DataID );  // Item#1.1 DataID
	    DataID = 3456;
        len = Prilavel.Shdvr.add_msg_item( ref msg_buf, (int)Prilavel.StrFormat.UINT32, 1, ref DataID );  // Item#1.2 CEID
	    len = Prilavel.Shdvr.add_msg_item( ref msg_buf, (int)Prilavel.StrFormat.LIST,  2, (IntPtr)0 );        // Item#1.3
	    len = Prilavel.Shdvr.add_msg_item( ref msg_buf, (int)Prilavel.StrFormat.LIST,  2, (IntPtr)0 );        // Item#1.3.1
	    DataID = 1200;
        len = Prilavel.Shdvr.add_msg_item( ref msg_buf, (int)Prilavel.StrFormat.UINT32, 1, ref DataID );  // Item#1.3.1.1 StatusID
	    len = Prilavel.Shdvr.add_msg_item( ref msg_buf, (int)Prilavel.StrFormat.LIST,  2, (IntPtr)0 );        // Item#1.3.2
        string strdat = "CAR0001";
        len = Prilavel.Shdvr.add_msg_item( ref msg_buf, (int)Prilavel.StrFormat.ASCII, 16, strdat );           // Item#1.3.2.1 CarrierID
        ushort u2d = 1;
        len = Prilavel.Shdvr.add_msg_item( ref msg_buf, (int)Prilavel.StrFormat.UINT2, 1, ref u2d );               // Item#1.3.2.2 CarrierSt
	    len = Prilavel.Shdvr.add_msg_item( ref msg_buf, (int)Prilavel.StrFormat.LIST,  2, (IntPtr)0 );        // Item#1.4
	    DataID = 1201;
        len = Prilavel.Shdvr.add_msg_item( ref msg_buf, (int)Prilavel.StrFormat.UINT32, 1, ref DataID );  // Item#1.4.1 CJID
	    len = Prilavel.Shdvr.add_msg_item( ref msg_buf, (int)Prilavel.StrFormat.LIST,  2, (IntPtr)0 );  // Item#1.5
        strdat = "RCP001";
        len = Prilavel.Shdvr.add_msg_item( ref msg_buf, (int)Prilavel.StrFormat.ASCII, 16, strdat );           // Item#1.5.1 RecipeID
        strdat = "PRJ001";
        len = Prilavel.Shdvr.add_msg_item( ref msg_buf, (int)Prilavel.StrFormat.ASCII, 16, strdat );           // Item#1.5.2 ProcessJobID
	    ret = 0;
	    int   sndcnt = 0;

	    // The loop ends on a stop request or on the first nonzero result. sndcnt counts the
	    // successful round trips: after three replies, the log shows "Counter=3".
	    while( stop_flag == 0)  // 全送信分繰り返す
        {
	      ret = Prilavel.Shdvr.SendRecv( ch, msg_buf.text, len, rbuf, 32, ref rlen, (IntPtr)0);  // 送受信実行
          if (ret == 0)                                // 受信メッセージがあれば、
          {
            sndcnt++;
            formMain.fm.OutLog( "    SND S6F11 Counter=" + sndcnt );    // 送信回数カウント
	      }
	      else
          {
            // After an error, the thread reports the code and ends by itself. The form's buttons
            // stay as they were, and a later stop() only joins a thread that has already finished.
            msg_disp.disp_ret( ret );       // エラーはメッセージ出力する
            break;
          }
        }

        // ========== ユーザー領域を開放する =======
        Marshal.FreeCoTaskMem(sbuf);   
        Marshal.FreeCoTaskMem(rbuf);
      } );
      t.Start();
    }

    public void stop()
    {
      // The caller blocks in Join until the loop sees the flag after its current SendRecv returns.
      stop_flag = 1;
      t.Join();
    }
  }
}
