/*
 * Lets a user start and stop a driver through Prilavel.Shdvr, open and close channels 1 to 8, and
 * send one SECS message per button on the channel picked in cbChanel. Each send handler follows
 * the same steps: it allocates send and receive buffers with AllocCoTaskMem, writes a header with
 * set_msg_head, appends items with add_msg_item, calls SendRecv, shows the sent message and, when
 * the result is 0, the reply through msg_disp, and then frees both buffers. Opening a channel
 * starts a poll_msg thread that is kept in poll_tab under its channel number, and Close and
 * Terminate stop these threads. All logging goes through OutText under syncObjectLog, both from
 * the UI and from worker threads that reach the form through formMain.fm. WndProc also logs the
 * strings that arrive as WM_log messages. timer1 runs only while the driver is started and
 * repaints the selected channel's indicator.
 */
namespace PrinoRix
{
  using System;
  using System.Windows.Forms;
  using System.Runtime.InteropServices;

	/// <summary>
	/// メインフォーム
	/// </summary>
	public partial class formMain : Form
	{
    /**
    * デフォルトコンストラクタ
    */
    public formMain()
    {
      // Creates the controls and wires every Click handler, plus Load and FormClosing, so none of
      // the handlers below run before this call.
      InitializeComponent();
    }

    /**
    * メインフォーム ロード時の処理
    */
    private void formMain_Load(object sender, EventArgs e)
    {
      // The worker threads in poll_msg and send_s6f11 log through this static reference. They are
      // created only from buttons that stay disabled until Start, so fm is always set before they
      // use it.
      fm = this;

      this.Top = 0 ;           // ウインドウの左上座標をスクリーンの左上に設定する
      this.Left = 0 ;
    
      formMain.h_main = this.Handle;     // メインハンドルを求める

      // Puts the form into its stopped state: only Start is enabled, and the channel, send and
      // selection groups are disabled.
      btnControl( false );
      // Index 0 makes get_chno return 1, so a channel is always selected before any button can use
      // it.
      cbChanel.SelectedIndex = 0 ;         // CH-1 を初期表示する
      msg_disp.init_msg_disp();            // メッセージ表示クラスの初期化

      // Clears both the text box and LogList. Trimming in OutText then counts lines from zero.
      btnErase_Click( sender, e );         // ログ表示クリア処理
      // The timer is set up here but stays off until btnStart_Click succeeds, so GetStatus is
      // never polled before the driver is started.
      timer1.Interval = 100 ;              // 100msec の周期でタイマー処理をする
      timer1.Enabled = false ;
    }

    /**
    * メインフォームの終了が要求されたときの処理
    */
    private void formMain_FormClosing(object sender, FormClosingEventArgs e)
    {
      // btnStart is disabled only while the driver is running, so its state is used as the
      // "started" flag when the form closes. The Terminate button's handler also stops the sender
      // and the poll threads, which would otherwise keep the process running.
      if (btnStart.Enabled == false)
      {
        btnTerminate_Click(sender, e);              // ドライバ―の終了
      }
    }

    /*
    * フォームのボタンの設定を行う
    * 引数 f に応じてボタンを ON/OFFする。
    */
    private void btnControl( Boolean f )
    {
      // f is true for the started state. Start is always the opposite of the other controls, which
      // lets formMain_FormClosing read it as the started flag.
      btnStart.Enabled      = !f;           // ドライバー開始ボタンとStart処理済み判断
      btnTerminate.Enabled  = f;            // ドライバー終了ボタン
      grbChanel.Enabled     = f;            // チャンネルOpen/Close のグループ
      grbHost.Enabled       = f;            // ホストサイド送信のグループ
      grbEquip.Enabled      = f;            // 装置サイド送信のグループ
      grbChSelect.Enabled   = f;            // ch 選択のグループ

      // The stop button is always reset, whatever f is, and the continuous start button enabled,
      // because a continuous send must be started again explicitly.
      btnS6F11Stop.Enabled  = false;        // S6F11停止ボタンの設定
      btnS6F11Cont.Enabled  = true;
    }

    /**
    *  ドライバ－開始ボタンが押されたとき
    */
    private void btnStart_Click(object sender, EventArgs e) {
      // The return code picks the log line: 0 means success, -1 and -2 each get their own message,
      // and any other value gives the generic start error.
      int ret;

      // ------- Start 要求を出す ---------
      ret = Prilavel.Shdvr.Start( "comm.def" ) ;
      if (ret == 0 )      // 正常終了なら
      {
        // The controls are enabled before the timer is turned on. The first tick then already
        // finds the channel selection group active.
        btnControl(true);       
        OutLog(" * Driver Start OK");
        timer1.Enabled = true;
      }
      else   // 異常終了
      {
        if (ret == -1 ) {
          OutLog("!!! Sorry, trial version : cannot use any more.");
        }
        else if (ret == -2) {
          OutLog("!!! Failed in Licensing procedure. Please try again\n");
        }
        else OutLog(" ! Start error");
      }
    }

    /**
    *  ドライバ－終了ボタンが押されたとき
    */
    private void btnTerminate_Click(object sender, EventArgs e) {
      // The timer is stopped first, so no tick can call GetStatus while the driver is shutting
      // down.
      timer1.Enabled = false;

      // ------ 全チャネルの Poll 処理を停止する ---------
      if (s6f11_class != null)
      {
        // The continuous S6F11 thread calls SendRecv in a loop. stop() joins it here, so it has
        // finished before the poll threads are stopped and Terminate is called.
        s6f11_class.stop();
        s6f11_class = null;
      }

      // poll_tab has 9 slots and is indexed directly by channel number, so this loop covers
      // channels 1 to 8 and slot 0 is never used. stop_poll does nothing for channels that were
      // never opened.
      for (int i = 1; i < 9; i++)
      {
        stop_poll(i);
      }

      // ------- Terminate 要求を出す ---------
      Prilavel.Shdvr.Terminate();
      OutLog(" * Driver Termination OK");
    
      btnControl(false);

      // Once the timer is off, nothing else repaints the indicator, so it is set to the
      // not-selected colour here.
      btnChStatus.BackColor = System.Drawing.Color.Black;
    }

    /**
    *  Chチャネルを獲得する
    */
    private int get_chno() {
      int chno;
      // Maps the combo index 0 to 7 onto channel numbers 1 to 8. For example, "CH-3" has index 2
      // and gives channel 3.
      chno = cbChanel.SelectedIndex + 1;
      return chno;
    }

    /**
    *  Openボタンが押されたとき
    */
    private void btnOpen_Click(object sender, EventArgs e) {
      int ret;
      int chno = get_chno();

      // The poll thread is started whatever the open result is. Opening the same channel twice
      // stops the earlier thread before it starts the new one.
      ret = Prilavel.Shdvr.Open( chno );
      // The raw Open return code is logged as it is. The code does not check it before starting
      // the poll thread.
      OutLog(" * CH-" + chno + " open result=" + ret);

      // ------- 対応チャネルのポーリングタスクを起動する -------
      start_poll(chno);
    }

    /**
    *  Closeボタンが押されたとき
    */
    private void btnClose_Click(object sender, EventArgs e) {
      int ret;
      int chno = get_chno();
      // The cursor is saved so that it can be restored after the Close call below, which can take
      // time.
      Cursor s_cursol = this.Cursor;       // 現在のカーソルを保存する

      // The continuous sender is stopped whichever channel it was started on, not only when it
      // runs on the channel being closed.
      if (s6f11_class != null)
      {
        s6f11_class.stop();
        s6f11_class = null;
      }

      this.Cursor = Cursors.AppStarting;
      // The busy cursor is shown only while the Close call runs and is put back right after it
      // returns.
      ret = Prilavel.Shdvr.Close(chno);         // Close 要求を出す
      this.Cursor = s_cursol;

      OutLog(" * CH-" + chno + " close result=" + ret);

      // ------- 対応チャネルのポーリングタスクを停止する -------
      stop_poll(chno);
    }

    /**
    *  S1F13送信ボタンが押されたとき
    */
    private void btnHS1F13_Click(object sender, EventArgs e) {
      // msg_buf carries the builder state between calls. set_msg_head ties it to sbuf and a size,
      // each add_msg_item then appends to that buffer, and msg_buf.text is what SendRecv sends.
      Prilavel.Shdvr.TMSG_DEF msg_buf;         // 送信メッセージバッファ構造体
      msg_buf = new Prilavel.Shdvr.TMSG_DEF(); 

      IntPtr sbuf;                        // 送信バッファポインタ
      IntPtr rbuf;                        // 受信バッファポインタ
      // These sizes must match the size passed to set_msg_head, here 64 bytes, because that size
      // is the capacity the builder writes into.
      sbuf = Marshal.AllocCoTaskMem(64);  // 送信用バッファ領域（カーネルメモリ）を確保する
      rbuf = Marshal.AllocCoTaskMem(64);  // 受信用バッファ領域（カーネルメモリ）を確保する

      byte[] system_byte = new byte[4];   // システムバイトを格納する領域
      int len;                            // 送信メッセージ長を受け取る領域
      int rlen = 0;                       // 受信メッセージ長を受け取る領域

      // The two numbers after the buffer size give the stream and function, and they match the
      // button label (1 and 13 here).
      len = Prilavel.Shdvr.set_msg_head( ref msg_buf, sbuf, 64, 1, 13, 1, system_byte ); // メッセージヘッダーの作成
      // Each call returns the running message length, so only the last value of len is the full
      // length passed to SendRecv. Here the body is a single list with count 0.
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L, 0, IntPtr.Zero );    // L

      int chno = get_chno();
      // Sends len bytes on the selected channel and waits for the result. A reply of up to the
      // given size is written into rbuf, and its length is placed in rlen.
      int ret = Prilavel.Shdvr.SendRecv( chno, msg_buf.text, len, rbuf, 64, ref rlen, IntPtr.Zero);  // 送受信実行

      // 送信結果を表示する
      msg_disp.disp_msg_detail( sbuf, len, 1 );
      OutLog("          -> send ei=" + ret);

      // 受信メッセージがあれば表示
      if (ret == 0)
      {
        // rlen is only filled in when SendRecv returns 0, so the reply is shown only in that case.
        msg_disp.disp_msg_detail( rbuf, rlen, 2 );
      }

      // 確保したメモリ領域を解放する
      Marshal.FreeCoTaskMem(sbuf);   
      Marshal.FreeCoTaskMem(rbuf);
    }

    /**
    *  S1F15送信ボタンが押されたとき
    */
    private void btnS1F15_Click(object sender, EventArgs e) {
      Prilavel.Shdvr.TMSG_DEF msg_buf;         // 送信メッセージバッファ構造体
      msg_buf = new Prilavel.Shdvr.TMSG_DEF(); 

      IntPtr sbuf;                        // 送信バッファポインタ
      IntPtr rbuf;                        // 受信バッファポインタ
      sbuf = Marshal.AllocCoTaskMem(32);  // 送信用バッファ領域（カーネルメモリ）を確保する
      rbuf = Marshal.AllocCoTaskMem(32);  // 受信用バッファ領域（カーネルメモリ）を確保する

      byte[] system_byte = new byte[4];   // システムバイトを格納する領域
      int len;                            // 送信メッセージ長を受け取る領域
      int rlen = 0;                       // 受信メッセージ長を受け取る領域

      // S1F15 has a header and no items, so the length returned by set_msg_head is already the
      // full message length.
      len = Prilavel.Shdvr.set_msg_head( ref msg_buf, sbuf, 32, 1, 15, 1, system_byte ); // メッセージヘッダーの作成

      int chno = get_chno();
      int ret = Prilavel.Shdvr.SendRecv( chno, msg_buf.text, len, rbuf, 32, ref rlen, IntPtr.Zero);  // 送受信実行

      // 送信結果を表示する
      msg_disp.disp_msg_detail( sbuf, len, 1 );
      OutLog("          -> send ei=" + ret);

      // 受信メッセージがあれば表示
      if (ret == 0)
      {
        msg_disp.disp_msg_detail( rbuf, rlen, 2 );
      }

      // 確保したメモリ領域を解放する
      Marshal.FreeCoTaskMem(sbuf);   
      Marshal.FreeCoTaskMem(rbuf);
    }

    /**
    *  S1F17送信ボタンが押されたとき
    */
    private void btnS1F17_Click(object sender, EventArgs e) {
      Prilavel.Shdvr.TMSG_DEF msg_buf;         // 送信メッセージバッファ構造体
      msg_buf = new Prilavel.Shdvr.TMSG_DEF(); 

      IntPtr sbuf;                        // 送信バッファポインタ
      IntPtr rbuf;                        // 受信バッファポインタ
      sbuf = Marshal.AllocCoTaskMem(32);  // 送信用バッファ領域（カーネルメモリ）を確保する
      rbuf = Marshal.AllocCoTaskMem(32);  // 受信用バッファ領域（カーネルメモリ）を確保する

      byte[] system_byte = new byte[4];   // システムバイトを格納する領域
      int len;                            // 送信メッセージ長を受け取る領域
      int rlen = 0;                       // 受信メッセージ長を受け取る領域

      // Like S1F15, this message has no body, so len comes from the header alone.
      len = Prilavel.Shdvr.set_msg_head( ref msg_buf, sbuf, 32, 1, 17, 1, system_byte ); // メッセージヘッダーの作成

      int chno = get_chno();
      int ret = Prilavel.Shdvr.SendRecv( chno, msg_buf.text, len, rbuf, 32, ref rlen, IntPtr.Zero);  // 送受信実行

      // 送信結果を表示する
      msg_disp.disp_msg_detail( sbuf, len, 1 );
      OutLog("          -> send ei=" + ret);

      // 受信メッセージがあれば表示
      if (ret == 0)
      {
        msg_disp.disp_msg_detail( rbuf, rlen, 2 );
      }

      // 確保したメモリ領域を解放する
      Marshal.FreeCoTaskMem(sbuf);   
      Marshal.FreeCoTaskMem(rbuf);
    }

    /**
    *  S2F31送信ボタンが押されたとき
    */
    private void btnS2F31_Click(object sender, EventArgs e) {

      DateTime dt = DateTime.Now;
      // Milliseconds are divided by 10 to get hundredths, shown as two digits. For example, 567 ms
      // gives "56".
      string msec =  (dt.Millisecond / 10).ToString("d2");          // 1/100秒を2桁で表す

      // The digits in msec are not DateTime format specifiers, so they are copied into the result
      // as literal text. For example, a time of 14:03:04.567 ends in "14030456", and the whole
      // string has 8 + 6 + 2 = 16 characters, which matches the length passed below.
      string strdate = dt.ToString("yyyyMMddHHmmss" + msec);

      Prilavel.Shdvr.TMSG_DEF msg_buf;         // 送信メッセージバッファ構造体
      msg_buf = new Prilavel.Shdvr.TMSG_DEF();

      IntPtr sbuf;                        // 送信バッファポインタ
      IntPtr rbuf;                        // 受信バッファポインタ
      sbuf = Marshal.AllocCoTaskMem(32);  // 送信用バッファ領域（カーネルメモリ）を確保する
      rbuf = Marshal.AllocCoTaskMem(32);  // 受信用バッファ領域（カーネルメモリ）を確保する

      byte[] system_byte = new byte[4];   // システムバイトを格納する領域
      int len;                            // 送信メッセージ長を受け取る領域
      int rlen = 0;                       // 受信メッセージ長を受け取る領域

      // Stream 2, function 31. The message body is the single time string.
      len = Prilavel.Shdvr.set_msg_head( ref msg_buf, sbuf, 32, 2, 31, 1, system_byte );  // メッセージヘッダーの作成
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_A, 16, strdate );                 // Item#1

      int chno = get_chno();
      int ret = Prilavel.Shdvr.SendRecv( chno, msg_buf.text, len, rbuf, 32, ref rlen, IntPtr.Zero);  // 送受信実行

      // 送信結果を表示する
      msg_disp.disp_msg_detail( sbuf, len, 1 );
      OutLog("          -> send ei=" + ret);

      // 受信メッセージがあれば表示
      if (ret == 0)
      {
        msg_disp.disp_msg_detail( rbuf, rlen, 2 );
      }

      // 確保したメモリ領域を解放する
      Marshal.FreeCoTaskMem(sbuf);   
      Marshal.FreeCoTaskMem(rbuf);
    }

    /**
    *  S3F17送信ボタンが押されたとき
    */
    private void btnS3F17_Click(object sender, EventArgs e) {
      Prilavel.Shdvr.TMSG_DEF msg_buf;         // 送信メッセージバッファ構造体
      msg_buf = new Prilavel.Shdvr.TMSG_DEF(); 

      IntPtr sbuf;                        // 送信バッファポインタ
      IntPtr rbuf;                        // 受信バッファポインタ
      sbuf = Marshal.AllocCoTaskMem(1024);// 送信用バッファ領域（カーネルメモリ）を確保する
      rbuf = Marshal.AllocCoTaskMem(1024);// 受信用バッファ領域（カーネルメモリ）を確保する

      byte[] system_byte = new byte[4];   // システムバイトを格納する領域
      int len;                            // 送信メッセージ長を受け取る領域
      int rlen = 0;                       // 受信メッセージ長を受け取る領域

      len = Prilavel.Shdvr.set_msg_head( ref msg_buf, sbuf, 1024, 3, 17, 1, system_byte ); // メッセージヘッダーの作成
      // List counts alone set the nesting: the L[6] takes the next six items as its children. Here
      // those are U4, A, A, U2, U4 and an empty L, in that order.
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  6, IntPtr.Zero );    // Item#1
	    uint i4dat = 1122;
      // Numeric items are passed by reference to a local variable, together with an element count
      // of 1.
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_U4,  1,  ref i4dat );    // Item#1.1
	    string sdat = "ProceedWithCarrier";
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_A, 30, sdat);        // Item#1.2
	    sdat = "CAR0001";
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_A, 16, sdat);        // Item#1.3
	    ushort u2dat = 1;
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_U2,  1,  ref u2dat );              // Item#1.4 CarrierSt
      i4dat = 1;
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_U4,  1,  ref i4dat );    // Item#1.5
      // An empty list, with count 0, is the sixth child that completes the L[6] above.
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  0, IntPtr.Zero );    // Item#1.6

      int chno = get_chno();
      int ret = Prilavel.Shdvr.SendRecv( chno, msg_buf.text, len, rbuf, 32, ref rlen, IntPtr.Zero);  // 送受信実行

      // 送信結果を表示する
      msg_disp.disp_msg_detail( sbuf, len, 1 );
      OutLog("          -> send ei=" + ret);

      // 受信メッセージがあれば表示
      if (ret == 0)
      {
        msg_disp.disp_msg_detail( rbuf, rlen, 2 );
      }

      // 確保したメモリ領域を解放する
      Marshal.FreeCoTaskMem(sbuf);   
      Marshal.FreeCoTaskMem(rbuf);
    }

    /**
    *  S2F41送信ボタンが押されたとき
    */
    private void btnS2F41_Click(object sender, EventArgs e)
    {

      Prilavel.Shdvr.TMSG_DEF msg_buf;         // 送信メッセージバッファ構造体
      msg_buf = new Prilavel.Shdvr.TMSG_DEF();

      IntPtr sbuf;                        // 送信バッファポインタ
      IntPtr rbuf;                        // 受信バッファポインタ
      sbuf = Marshal.AllocCoTaskMem(1024);// 送信用バッファ領域（カーネルメモリ）を確保する
      rbuf = Marshal.AllocCoTaskMem(1024);// 受信用バッファ領域（カーネルメモリ）を確保する

      byte[] system_byte = new byte[4];   // システムバイトを格納する領域
      int len;                            // 送信メッセージ長を受け取る領域
      int rlen = 0;                       // 受信メッセージ長を受け取る領域

      len = Prilavel.Shdvr.set_msg_head(ref msg_buf, sbuf, 1024, 2, 41, 1, system_byte); // メッセージヘッダーの作成
      // The items nest as L[2]{A "PP-select", L[2]{L[2]{A "CarrierID", A "CAR0001"}, L[2]{A
      // "PORTID", U2 2}}}. Each list count matches the number of children that follow it.
      len = Prilavel.Shdvr.add_msg_item(ref msg_buf, Prilavel.Shdvr.I_L, 2, IntPtr.Zero);     // Item#1
      ushort u2dat;
      string sdat = "PP-select";
      len = Prilavel.Shdvr.add_msg_item(ref msg_buf, Prilavel.Shdvr.I_A, 16, sdat);        // Item#1.1
      len = Prilavel.Shdvr.add_msg_item(ref msg_buf, Prilavel.Shdvr.I_L, 2, IntPtr.Zero);             // Item#1.2
      len = Prilavel.Shdvr.add_msg_item(ref msg_buf, Prilavel.Shdvr.I_L, 2, IntPtr.Zero);             // Item#1.2.1
      len = Prilavel.Shdvr.add_msg_item(ref msg_buf, Prilavel.Shdvr.I_A, 16, "CarrierID");        // Item#1.2.1.1
      sdat = "CAR0001";
      len = Prilavel.Shdvr.add_msg_item(ref msg_buf, Prilavel.Shdvr.I_A, 16, sdat);        // Item#1.2.1.2
      len = Prilavel.Shdvr.add_msg_item(ref msg_buf, Prilavel.Shdvr.I_L, 2, IntPtr.Zero);             // Item#1.2.2
      len = Prilavel.Shdvr.add_msg_item(ref msg_buf, Prilavel.Shdvr.I_A, 16, "PORTID");        // Item#1.2.2.1
      u2dat = 2;
      len = Prilavel.Shdvr.add_msg_item(ref msg_buf, Prilavel.Shdvr.I_U2, 1, ref u2dat);  // Item#1.2.2.2
      int chno = get_chno();
      int ret = Prilavel.Shdvr.SendRecv(chno, msg_buf.text, len, rbuf, 1024, ref rlen, IntPtr.Zero);  // 送受信実行

      // 送信結果を表示する
      msg_disp.disp_msg_detail(sbuf, len, 1);
      OutLog("          -> send ei=" + ret);

      // 受信メッセージがあれば表示
      if (ret == 0)
      {
        msg_disp.disp_msg_detail(rbuf, rlen, 2);
      }

      // 確保したメモリ領域を解放する
      Marshal.FreeCoTaskMem(sbuf);
      Marshal.FreeCoTaskMem(rbuf);
    }

    /**
    *  S8F1送信ボタンが押されたとき
    */
    private void btnS8F1_Click(object sender, EventArgs e) {
      Prilavel.Shdvr.TMSG_DEF msg_buf;         // 送信メッセージバッファ構造体
      msg_buf = new Prilavel.Shdvr.TMSG_DEF(); 

      IntPtr sbuf;                        // 送信バッファポインタ
      IntPtr rbuf;                        // 受信バッファポインタ
      sbuf = Marshal.AllocCoTaskMem(1024);// 送信用バッファ領域（カーネルメモリ）を確保する
      rbuf = Marshal.AllocCoTaskMem(1024);// 受信用バッファ領域（カーネルメモリ）を確保する

      byte[] system_byte = new byte[4];   // システムバイトを格納する領域
      int len;                            // 送信メッセージ長を受け取る領域
      int rlen = 0;                       // 受信メッセージ長を受け取る領域

      string strdat;                     // 作業領域
      // Only the first four elements of each array are filled. Each item passes a reference to
      // element 0 and a count of 4, which hands over those four values.
      byte[]  byte_x = new byte[64];
      short[]  s2_x = new short[16];
      ushort[]  u2_x = new ushort[16];
      int[]  i4_x = new int[16];
      uint[]  u4_x = new uint[16];
      long[]  i8_x = new long[16];
      ulong[]  u8_x = new ulong[16];
      float[]  f_x = new float[16];
      double[]  d_x = new double[16];


      len = Prilavel.Shdvr.set_msg_head( ref msg_buf, sbuf, 1024, 8, 1, 1, system_byte ); // メッセージヘッダーの作成
      // The top L[6] holds six lists: 1.1 with A and J, 1.2 with B, BOOL, I1 and U1, then four
      // L[2] lists that pair I2/U2, I4/U4, I8/U8 and F/D.
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  6, IntPtr.Zero );      // Item#1

      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  2, IntPtr.Zero );      // Item#1.1
      strdat = "これは全Formatのテストです。";          // 32byte（全角16文字）を入力する
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_A, 32, strdat);  // A 32b
      strdat = "これはformat I_Jのテストです。";         // 32byte（全角16文字）を入力する
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_J,  32, strdat);  // J 32b

      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  4, IntPtr.Zero );      // Item#1.2
      byte_x[0]=1; byte_x[1]=2; byte_x[2]=3; byte_x[3]=4; 
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_B,    4, ref byte_x[0] );     // B 4
      // The BOOLEAN values are 1 and 0 bytes in the same byte array that is used for B.
      byte_x[0]=1; byte_x[1]=0;  byte_x[2]=1;   byte_x[3]=0; 
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_BOOL, 4, ref byte_x[0] );     // BOOLEAN 4
      // An I1 item takes one byte per element, as the byte array holds them.
      byte_x[0]=1; byte_x[1]=2; byte_x[2]=3; byte_x[3]=4; 
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_I1,   4, ref byte_x[0] );    // I1 4
      byte_x[0]=4; byte_x[1]=5; byte_x[2]=6; byte_x[3]=7; 
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_U1,    4, ref byte_x[0] );     // U1 4

      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  2, IntPtr.Zero);     // Item#1.3
      s2_x[0] = 1; s2_x[1]=2; s2_x[2]=3; s2_x[3]=4; 
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_I2,  4,  ref s2_x[0]);
      u2_x[0] = 4; u2_x[1]=5; u2_x[2]=6; u2_x[3]=7; 
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_U2, 4, ref u2_x[0]);    // U
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  2, IntPtr.Zero);      // Item#1.4
      i4_x[0] = 1; i4_x[1]=2; i4_x[2]=3; i4_x[3]=4; 
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_I4,  4, ref i4_x[0] );
      u4_x[0] = 4; u4_x[1]=5; u4_x[2]=6; u4_x[3]=7; 
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_U4, 4, ref u4_x[0] );
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  2, IntPtr.Zero );     // Item#1.5
      i8_x[0] = 1; i8_x[1]=2; i8_x[2]=3; i8_x[3]=4; 
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_I8,  4, ref i8_x[0] );
      u8_x[0] = 4; u8_x[1]=5; u8_x[2]=6; u8_x[3]=7; 
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_U8, 4, ref u8_x[0] );
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  2, IntPtr.Zero );    // Item#1.6
      // The casts are needed because these literals are double and f_x holds float.
      f_x[0] = (float)1.1; f_x[1]=(float)2.2; f_x[2]=(float)3.3; f_x[3]=(float)4.4; 
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_F, 4, ref f_x[0] );
      d_x[0] = 4.4; d_x[1]=5.5; d_x[2]=6.6; d_x[3]=7.7; 
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_D, 4, ref d_x[0]);

      int chno = get_chno();
      int ret = Prilavel.Shdvr.SendRecv( chno, msg_buf.text, len, rbuf, 1024, ref rlen, IntPtr.Zero);  // 送受信実行

      // 送信結果を表示する
      msg_disp.disp_msg_detail( sbuf, len, 1 );
      OutLog("          -> send ei=" + ret);

      // 受信メッセージがあれば表示
      if (ret == 0)
      {
        msg_disp.disp_msg_detail( rbuf, rlen, 2 );
      }

      // 確保したメモリ領域を解放する
      Marshal.FreeCoTaskMem(sbuf);   
      Marshal.FreeCoTaskMem(rbuf);

    }

    /**
    *  ES1F13送信ボタンが押されたとき
    */
    private void btnES1F13_Click(object sender, EventArgs e) {
      Prilavel.Shdvr.TMSG_DEF msg_buf;         // 送信メッセージバッファ構造体
      msg_buf = new Prilavel.Shdvr.TMSG_DEF(); 

      IntPtr sbuf;                        // 送信バッファポインタ
      IntPtr rbuf;                        // 受信バッファポインタ
      sbuf = Marshal.AllocCoTaskMem(64);  // 送信用バッファ領域（カーネルメモリ）を確保する
      rbuf = Marshal.AllocCoTaskMem(64);  // 受信用バッファ領域（カーネルメモリ）を確保する

      byte[] system_byte = new byte[4];   // システムバイトを格納する領域
      int len;                            // 送信メッセージ長を受け取る領域
      int rlen = 0;                       // 受信メッセージ長を受け取る領域

      // The equipment-side S1F13 body is L[2] with two A items. "EQ1000" and "REV-10" each have
      // exactly 6 characters, which matches the length of 6 passed for each.
      len = Prilavel.Shdvr.set_msg_head( ref msg_buf, sbuf, 64, 1, 13 , 1, system_byte ); // メッセージヘッダーの作成
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  2, IntPtr.Zero );        // Item#1
	  string sdat = "EQ1000";
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_A, 6, sdat  );    // Item#1.1
	  sdat = "REV-10";
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_A, 6,  sdat  );    // Item#1.2

      int chno = get_chno();
      int ret = Prilavel.Shdvr.SendRecv( chno, msg_buf.text, len, rbuf, 64, ref rlen, IntPtr.Zero);  // 送受信実行

      // 送信結果を表示する
      msg_disp.disp_msg_detail( sbuf, len, 1 );
      OutLog("          -> send ei=" + ret);

      // 受信メッセージがあれば表示
      if (ret == 0)
      {
        msg_disp.disp_msg_detail( rbuf, rlen, 2 );
      }

      // 確保したメモリ領域を解放する
      Marshal.FreeCoTaskMem(sbuf);   
      Marshal.FreeCoTaskMem(rbuf);
    }

    /**
    *  S5F1送信ボタンが押されたとき
    */
    private void btnS5F1_Click(object sender, EventArgs e) {
      Prilavel.Shdvr.TMSG_DEF msg_buf;         // 送信メッセージバッファ構造体
      msg_buf = new Prilavel.Shdvr.TMSG_DEF(); 

      IntPtr sbuf;                        // 送信バッファポインタ
      IntPtr rbuf;                        // 受信バッファポインタ
      sbuf = Marshal.AllocCoTaskMem(64);  // 送信用バッファ領域（カーネルメモリ）を確保する
      rbuf = Marshal.AllocCoTaskMem(64);  // 受信用バッファ領域（カーネルメモリ）を確保する

      byte[] system_byte = new byte[4];   // システムバイトを格納する領域
      int len;                            // 送信メッセージ長を受け取る領域
      int rlen = 0;                       // 受信メッセージ長を受け取る領域

      len = Prilavel.Shdvr.set_msg_head( ref msg_buf, sbuf, 64, 5, 1, 1, system_byte );      // メッセージヘッダーの作成
      // The body is L[3] holding a 1-byte B, a U4 and a 40-byte A. The string below is "ALARM-"
      // (6) plus "1234" (4) plus three times "1234567890" (30), which makes 40.
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  3, IntPtr.Zero );        // Item#1

      byte u1dat = 146;
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_B,   1, ref u1dat );    // Item#1.1
      uint i4dat = 1234;
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_U4, 1, ref i4dat );    // Item#1.2
      string sdat = "ALARM-1234123456789012345678901234567890";
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_A, 40, sdat);    // Item#1.3 (40byte)

      int chno = get_chno();
      int ret = Prilavel.Shdvr.SendRecv( chno, msg_buf.text, len, rbuf, 64, ref rlen, IntPtr.Zero);  // 送受信実行

      // 送信結果を表示する
      msg_disp.disp_msg_detail( sbuf, len, 1 );
      OutLog("          -> send ei=" + ret);

      // 受信メッセージがあれば表示
      if (ret == 0)
      {
        msg_disp.disp_msg_detail( rbuf, rlen, 2 );
      }

      // 確保したメモリ領域を解放する
      Marshal.FreeCoTaskMem(sbuf);   
      Marshal.FreeCoTaskMem(rbuf);
    }


    // S6F11 電文の送信処理
    private void btnS6F11_Click(object sender, EventArgs e) {
      Prilavel.Shdvr.TMSG_DEF msg_buf;         // 送信メッセージバッファ構造体
      msg_buf = new Prilavel.Shdvr.TMSG_DEF(); 

      IntPtr sbuf;                        // 送信バッファポインタ
      IntPtr rbuf;                        // 受信バッファポインタ
      sbuf = Marshal.AllocCoTaskMem(1024);// 送信用バッファ領域（カーネルメモリ）を確保する
      rbuf = Marshal.AllocCoTaskMem(1024);// 受信用バッファ領域（カーネルメモリ）を確保する

      byte[] system_byte = new byte[4];   // システムバイトを格納する領域
      int len;                            // 送信メッセージ長を受け取る領域
      int rlen = 0;                       // 受信メッセージ長を受け取る領域

      len = Prilavel.Shdvr.set_msg_head( ref msg_buf, sbuf, 1024, 6, 11, 1, system_byte );  // メッセージヘッダーの作成
      // The nesting follows from the counts, not from the item labels: L[3]{U4 1122, U4 3456,
      // L[2]{L[2]{U4 1200, L[2]{A, U2}}, L[2]{U4 1201, L[2]{A, A}}}}.
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  3, IntPtr.Zero );     // Item#1
	  uint DataID = 1122;
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_U4, 1, ref DataID );  // Item#1.1 DataID
	  DataID = 3456;
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_U4, 1, ref DataID );  // Item#1.2 CEID
	  len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  2, IntPtr.Zero );        // Item#1.3
	  len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  2, IntPtr.Zero );        // Item#1.3.1
	  DataID = 1200;
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_U4, 1, ref DataID );  // Item#1.3.1.1 StatusID
	  len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  2, IntPtr.Zero );        // Item#1.3.2
      string strdat = "CAR0001";
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_A, 16, strdat );           // Item#1.3.2.1 CarrierID
      ushort u2d = 1;
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_U2, 1, ref u2d );               // Item#1.3.2.2 CarrierSt
	  len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  2, IntPtr.Zero );        // Item#1.4
	  DataID = 1201;
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_U4, 1, ref DataID );  // Item#1.4.1 CJID
	  len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_L,  2, IntPtr.Zero );  // Item#1.5
      strdat = "RCP001";
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_A, 16, strdat );           // Item#1.5.1 RecipeID
      strdat = "PRJ001";
      len = Prilavel.Shdvr.add_msg_item( ref msg_buf, Prilavel.Shdvr.I_A, 16, strdat );           // Item#1.5.2 ProcessJobID

      int chno = get_chno();
      int ret = Prilavel.Shdvr.SendRecv( chno, msg_buf.text, len, rbuf, 32, ref rlen, IntPtr.Zero);  // 送受信実行

      // 送信結果を表示する
      msg_disp.disp_msg_detail( sbuf, len, 1 );
      OutLog("          -> send ei=" + ret);

      // 受信メッセージがあれば表示
      if (ret == 0)
      {
        msg_disp.disp_msg_detail( rbuf, rlen, 2 );
      }

      // 確保したメモリ領域を解放する
      Marshal.FreeCoTaskMem(sbuf);   
      Marshal.FreeCoTaskMem(rbuf);
    }

    /// <summary>
    /// Starts a background thread that sends S6F11 over and over on the channel selected at this
    /// moment. Changing the combo box afterwards does not move it to another channel.
    /// </summary>
    private void btnS6F11Cont_Click(object sender, EventArgs e)
    {
      int    chno = get_chno();                // Select されているchを獲得する
      s6f11_class = new send_s6f11();
      s6f11_class.start(chno);

      // The Start button is disabled, so a second sender cannot be created while s6f11_class holds
      // a running one.
      btnS6F11Cont.Enabled = false;
      btnS6F11Stop.Enabled = true;
    }

    private void btnS6F11Stop_Click(object sender, EventArgs e)
    {
      if (s6f11_class != null)
      {
        // stop() joins the thread. The UI thread therefore waits until the current SendRecv
        // returns. If the thread already ended after an error, stop() returns at once.
        s6f11_class.stop();
      }

      btnS6F11Cont.Enabled = true;
      btnS6F11Stop.Enabled = false;
      s6f11_class = null;
    }

    // ログの出力
    public void OutLog(string str)
    {
      // "\r\n" is the line break the multiline TextBox shows. Each OutLog call therefore adds one
      // visible line and one LogList item.
      OutText(str + "\r\n");
    }

    public void OutText(string str)
    {
      // Both the UI and the poll/S6F11 threads call this, so the lock keeps the text box and
      // LogList appends in the same order.
      lock (syncObjectLog)
      {
        txtLog.AppendText(str);
        LogList.Items.Add(str);

        // LogList holds one item for each OutText call, whether or not the string ends in a
        // newline. For example, when the 3001st item arrives, the first 500 are removed, which
        // leaves 2501, and the text box is rebuilt from them.
        if( LogList.Items.Count > MAX_LOG_LINE )    // ログデータ数が多い場合は古いデータを消去
        {
          for(int i=0;i<LOG_MARGINE;i++)                   // 指定行数分を削除する
          {
            LogList.Items.RemoveAt( 0 );
          }
          txtLog.Clear();                           // テキストボックスをクリアする
          txtLog.Visible = false;                   // リストボックスの更新の際に見えない様にする
          // Every line is copied back, the one just added included.
          for(int i=0; i< LogList.Items.Count;i++ )
          {
            txtLog.AppendText( LogList.Items[i].ToString() );
          }
          txtLog.Visible = true;
        }
      }

    }

    private void btnErase_Click(object sender, EventArgs e)
    {
      // Both stores are cleared together, so the text box and LogList keep the same content for
      // the next trim.
      txtLog.Clear();
      LogList.Items.Clear();

    }

    private void btnGetSN_Click(object sender, EventArgs e)
    {
      IntPtr ptr;
      // GetSerialNo fills this 256-byte buffer, and the text is read up to its first zero byte as
      // an ANSI string.
      ptr=Marshal.AllocCoTaskMem(256);        // 256バイトのメモリ領域を確保する

      Prilavel.Shdvr.GetSerialNo( ptr );

      String strbuf;                             // 文字列化して表示
      strbuf = Marshal.PtrToStringAnsi( ptr );
      OutLog("*----- 製品情報 -----");
      OutLog(strbuf);
      OutLog("");

      Marshal.FreeCoTaskMem(ptr);             // メモリ領域を開放する
    }

    // Chの状態を表示する (3: HSMS mode)
    private void btnStatus_Click(object sender, EventArgs e)
    {
      // Uses the same index-to-channel mapping as get_chno: selected index + 1.
      int chno = cbChanel.SelectedIndex + 1;
      int ret = Prilavel.Shdvr.GetStatus( chno );
      OutLog(" * CH-" + chno + " status = " + ret);
      // CHST_SELECTED means HSMS is selected, and every other value is treated as not selected.
      if (ret == Prilavel.Shdvr.CHST_SELECTED) OutLog( "    HSMS selected" );
      else          OutLog( "    HSMS not selected" );
    }

    // chno に対応するポーリングタスクを起動する
    void start_poll(int chno)
    {
      // The poll_msg constructor starts its thread at once, so after this line the slot holds a
      // thread that is already sending.
      stop_poll(chno);
      poll_tab[chno] = new poll_msg( chno );  
    }

    // chno に対応するポーリングタスクを停止する
    void stop_poll(int chno)
    {
      if(poll_tab[chno] != null)
      {
        // The flag is set before Join so that the thread leaves its loop. Join blocks the UI until
        // the thread's current SendRecv returns. The slot is cleared so that a later stop_poll on
        // the same channel does nothing.
        poll_tab[chno].stop_flag = 1;
        poll_tab[chno].t.Join();
        poll_tab[chno] = null;
      }
    }

    private void timer1_Tick( object sender, EventArgs e )
    {
      // 現在のChの Start/Select 状態を表示する
      int chno = get_chno();
      // Runs on the UI thread every 100 ms, and only while the driver is started. It always
      // queries the channel selected in the combo box at that moment.
      int ret = Prilavel.Shdvr.GetStatus( chno );
      // The indicator turns lime only for CHST_SELECTED, the same value btnStatus_Click treats as
      // selected.
      if (ret == Prilavel.Shdvr.CHST_SELECTED) btnChStatus.BackColor = System.Drawing.Color.Lime;
      else          btnChStatus.BackColor = System.Drawing.Color.Black;
    }

    /**                           
    *  ウィンドウメッセージのハンドリングを行う
    */
    [System.Security.Permissions.PermissionSet(
	    System.Security.Permissions.SecurityAction.Demand, Name="FullTrust")]
    protected override void WndProc(
		    ref Message m )
    {
      IntPtr ptr;
      String strbuf;
    
      switch( m.Msg )
      { 

        // Message WM_log carries a pointer to an ANSI string in WParam. It is read and logged
        // without a trailing newline, because OutText is used instead of OutLog.
        case     wm_class.WM_log:
          ptr = m.WParam;    
          strbuf = Marshal.PtrToStringAnsi( ptr );
          OutText( strbuf );
          break;
      }

      // Every message, including WM_log, is still passed to the base handler.
      base.WndProc( ref m );
    }

    /*
    * コンポーネント デザイナで使用されているリソースを破棄します。
    */
    protected override void Dispose( bool disposing )
    {
      // components holds only the designer-created timers, so they are disposed here together with
      // the form.
      if( disposing && (components != null) )
      {
        components.Dispose();
       }
      base.Dispose( disposing );
    }
  }
}
