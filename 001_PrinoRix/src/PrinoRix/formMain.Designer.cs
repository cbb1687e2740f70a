namespace PrinoRix
{
  using System;
  using System.Windows.Forms;

  /// <summary>
  /// メインフォーム
  /// </summary>
  public partial class formMain : Form
  {
    const int MAX_LOG_LINE = 3000;   // ログの最大行数
    const int LOG_MARGINE  = 500;    // 同時に削除する行数
    public static ListBox LogList = new ListBox() ;       // ログデータ用のリストボックス

    public static object syncObjectLog = new object();

    public static formMain fm;
    public static IntPtr h_main;

    private poll_msg[] poll_tab = new poll_msg[9];
    int[] stop_flag   = new int[9];

    private send_s6f11 s6f11_class; 

    private System.ComponentModel.IContainer components = null;

    #region Windows フォーム デザイナで生成されたコード

    /// <summary>
    /// デザイナ サポートに必要なメソッドです。このメソッドの内容を 
    /// コード エディタで変更しないでください。
    /// </summary>
    private void InitializeComponent()
    {
      this.components = new System.ComponentModel.Container();
      this.grbDriver = new System.Windows.Forms.GroupBox();
      this.btnTerminate = new System.Windows.Forms.Button();
      this.btnStart = new System.Windows.Forms.Button();
      this.grbChanel = new System.Windows.Forms.GroupBox();
      this.btnClose = new System.Windows.Forms.Button();
      this.btnOpen = new System.Windows.Forms.Button();
      this.grbHost = new System.Windows.Forms.GroupBox();
      this.btnS8F1 = new System.Windows.Forms.Button();
      this.btnS2F41 = new System.Windows.Forms.Button();
      this.btnS3F17 = new System.Windows.Forms.Button();
      this.btnS2F31 = new System.Windows.Forms.Button();
      this.btnS1F17 = new System.Windows.Forms.Button();
      this.btnS1F15 = new System.Windows.Forms.Button();
      this.btnHS1F13 = new System.Windows.Forms.Button();
      this.grbChSelect = new System.Windows.Forms.GroupBox();
      this.btnChStatus = new System.Windows.Forms.Button();
      this.cbChanel = new System.Windows.Forms.ComboBox();
      this.btnStatus = new System.Windows.Forms.Button();
      this.grbEquip = new System.Windows.Forms.GroupBox();
      this.btnS6F11Stop = new System.Windows.Forms.Button();
      this.btnS6F11Cont = new System.Windows.Forms.Button();
      this.btnES1F13 = new System.Windows.Forms.Button();
      this.btnS6F11 = new System.Windows.Forms.Button();
      this.btnS5F1 = new System.Windows.Forms.Button();
      this.timer1 = new System.Windows.Forms.Timer(this.components);
      this.timer2 = new System.Windows.Forms.Timer(this.components);
      this.txtLog = new System.Windows.Forms.TextBox();
      this.btnErase = new System.Windows.Forms.Button();
      this.btnGetSN = new System.Windows.Forms.Button();
      this.grbDriver.SuspendLayout();
      this.grbChanel.SuspendLayout();
      this.grbHost.SuspendLayout();
      this.grbChSelect.SuspendLayout();
      this.grbEquip.SuspendLayout();
      this.SuspendLayout();
      // 
      // grbDriver
      // 
      this.grbDriver.Controls.Add(this.btnTerminate);
      this.grbDriver.Controls.Add(this.btnStart);
      this.grbDriver.Location = new System.Drawing.Point(2, 3);
      this.grbDriver.Name = "grbDriver";
      this.grbDriver.Size = new System.Drawing.Size(139, 90);
      this.grbDriver.TabIndex = 0;
      this.grbDriver.TabStop = false;
      this.grbDriver.Text = "ﾄﾞﾗｲﾊﾞｰ開始/終了";
      // 
      // btnTerminate
      // 
      this.btnTerminate.Location = new System.Drawing.Point(21, 50);
      this.btnTerminate.Name = "btnTerminate";
      this.btnTerminate.Size = new System.Drawing.Size(92, 23);
      this.btnTerminate.TabIndex = 3;
      this.btnTerminate.Text = "終了";
      this.btnTerminate.UseVisualStyleBackColor = true;
      this.btnTerminate.Click += new System.EventHandler(this.btnTerminate_Click);
      // 
      // btnStart
      // 
      this.btnStart.Location = new System.Drawing.Point(21, 18);
      this.btnStart.Name = "btnStart";
      this.btnStart.Size = new System.Drawing.Size(92, 23);
      this.btnStart.TabIndex = 2;
      this.btnStart.Text = "開始";
      this.btnStart.UseVisualStyleBackColor = true;
      this.btnStart.Click += new System.EventHandler(this.btnStart_Click);
      // 
      // grbChanel
      // 
      this.grbChanel.Controls.Add(this.btnClose);
      this.grbChanel.Controls.Add(this.btnOpen);
      this.grbChanel.Location = new System.Drawing.Point(2, 109);
      this.grbChanel.Name = "grbChanel";
      this.grbChanel.Size = new System.Drawing.Size(139, 90);
      this.grbChanel.TabIndex = 1;
      this.grbChanel.TabStop = false;
      this.grbChanel.Text = "ﾁｬﾝﾈﾙ Open / Close";
      // 
      // btnClose
      // 
      this.btnClose.Location = new System.Drawing.Point(21, 50);
      this.btnClose.Name = "btnClose";
      this.btnClose.Size = new System.Drawing.Size(92, 23);
      this.btnClose.TabIndex = 3;
      this.btnClose.Text = "Close";
      this.btnClose.UseVisualStyleBackColor = true;
      this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
      // 
      // btnOpen
      // 
      this.btnOpen.Location = new System.Drawing.Point(21, 18);
      this.btnOpen.Name = "btnOpen";
      this.btnOpen.Size = new System.Drawing.Size(92, 23);
      this.btnOpen.TabIndex = 2;
      this.btnOpen.Text = "Open";
      this.btnOpen.UseVisualStyleBackColor = true;
      this.btnOpen.Click += new System.EventHandler(this.btnOpen_Click);
      // 
      // grbHost
      // 
      this.grbHost.Controls.Add(this.btnS8F1);
      this.grbHost.Controls.Add(this.btnS2F41);
      this.grbHost.Controls.Add(this.btnS3F17);
      this.grbHost.Controls.Add(this.btnS2F31);
      this.grbHost.Controls.Add(this.btnS1F17);
      this.grbHost.Controls.Add(this.btnS1F15);
      this.grbHost.Controls.Add(this.btnHS1F13);
      this.grbHost.Location = new System.Drawing.Point(2, 218);
      this.grbHost.Name = "grbHost";
      this.grbHost.Size = new System.Drawing.Size(139, 241);
      this.grbHost.TabIndex = 2;
      this.grbHost.TabStop = false;
      this.grbHost.Text = "ホストサイド送信";
      // 
      // btnS8F1
      // 
      this.btnS8F1.Location = new System.Drawing.Point(21, 192);
      this.btnS8F1.Name = "btnS8F1";
      this.btnS8F1.Size = new System.Drawing.Size(92, 23);
      this.btnS8F1.TabIndex = 8;
      this.btnS8F1.Text = "S8F1送信(test)";
      this.btnS8F1.UseVisualStyleBackColor = true;
      this.btnS8F1.Click += new System.EventHandler(this.btnS8F1_Click);
      // 
      // btnS2F41
      // 
      this.btnS2F41.Location = new System.Drawing.Point(21, 163);
      this.btnS2F41.Name = "btnS2F41";
      this.btnS2F41.Size = new System.Drawing.Size(92, 23);
      this.btnS2F41.TabIndex = 7;
      this.btnS2F41.Text = "S2F41送信";
      this.btnS2F41.UseVisualStyleBackColor = true;
      this.btnS2F41.Click += new System.EventHandler(this.btnS2F41_Click);
      // 
      // btnS3F17
      // 
      this.btnS3F17.Location = new System.Drawing.Point(21, 134);
      this.btnS3F17.Name = "btnS3F17";
      this.btnS3F17.Size = new System.Drawing.Size(92, 23);
      this.btnS3F17.TabIndex = 6;
      this.btnS3F17.Text = "S3F17送信";
      this.btnS3F17.UseVisualStyleBackColor = true;
      this.btnS3F17.Click += new System.EventHandler(this.btnS3F17_Click);
      // 
      // btnS2F31
      // 
      this.btnS2F31.Location = new System.Drawing.Point(21, 105);
      this.btnS2F31.Name = "btnS2F31";
      this.btnS2F31.Size = new System.Drawing.Size(92, 23);
      this.btnS2F31.TabIndex = 5;
      this.btnS2F31.Text = "S2F31送信";
      this.btnS2F31.UseVisualStyleBackColor = true;
      this.btnS2F31.Click += new System.EventHandler(this.btnS2F31_Click);
      // 
      // btnS1F17
      // 
      this.btnS1F17.Location = new System.Drawing.Point(21, 76);
      this.btnS1F17.Name = "btnS1F17";
      this.btnS1F17.Size = new System.Drawing.Size(92, 23);
      this.btnS1F17.TabIndex = 4;
      this.btnS1F17.Text = "S1F17送信";
      this.btnS1F17.UseVisualStyleBackColor = true;
      this.btnS1F17.Click += new System.EventHandler(this.btnS1F17_Click);
      // 
      // btnS1F15
      // 
      this.btnS1F15.Location = new System.Drawing.Point(21, 47);
      this.btnS1F15.Name = "btnS1F15";
      this.btnS1F15.Size = new System.Drawing.Size(92, 23);
      this.btnS1F15.TabIndex = 3;
      this.btnS1F15.Text = "S1F15送信";
      this.btnS1F15.UseVisualStyleBackColor = true;
      this.btnS1F15.Click += new System.EventHandler(this.btnS1F15_Click);
      // 
      // btnHS1F13
      // 
      this.btnHS1F13.Location = new System.Drawing.Point(21, 18);
      this.btnHS1F13.Name = "btnHS1F13";
      this.btnHS1F13.Size = new System.Drawing.Size(92, 23);
      this.btnHS1F13.TabIndex = 2;
      this.btnHS1F13.Text = "S1F13送信";
      this.btnHS1F13.UseVisualStyleBackColor = true;
      this.btnHS1F13.Click += new System.EventHandler(this.btnHS1F13_Click);
      // 
      // grbChSelect
      // 
      this.grbChSelect.Controls.Add(this.btnChStatus);
      this.grbChSelect.Controls.Add(this.cbChanel);
      this.grbChSelect.Controls.Add(this.btnStatus);
      this.grbChSelect.Location = new System.Drawing.Point(153, 109);
      this.grbChSelect.Name = "grbChSelect";
      this.grbChSelect.Size = new System.Drawing.Size(139, 90);
      this.grbChSelect.TabIndex = 3;
      this.grbChSelect.TabStop = false;
      this.grbChSelect.Text = "ﾁｬﾝﾈﾙ選択";
      // 
      // btnChStatus
      // 
      this.btnChStatus.BackColor = System.Drawing.SystemColors.ControlDarkDark;
      this.btnChStatus.Location = new System.Drawing.Point(74, 18);
      this.btnChStatus.Name = "btnChStatus";
      this.btnChStatus.Size = new System.Drawing.Size(59, 23);
      this.btnChStatus.TabIndex = 76;
      this.btnChStatus.Text = "selected";
      this.btnChStatus.UseVisualStyleBackColor = false;
      // 
      // cbChanel
      // 
      this.cbChanel.Font = new System.Drawing.Font("ＭＳ 明朝", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(128)));
      this.cbChanel.Items.AddRange(new object[] {
            "CH-1",
            "CH-2",
            "CH-3",
            "CH-4",
            "CH-5",
            "CH-6",
            "CH-7",
            "CH-8"});
      this.cbChanel.Location = new System.Drawing.Point(6, 20);
      this.cbChanel.Name = "cbChanel";
      this.cbChanel.Size = new System.Drawing.Size(56, 20);
      this.cbChanel.TabIndex = 75;
      // 
      // btnStatus
      // 
      this.btnStatus.Location = new System.Drawing.Point(6, 50);
      this.btnStatus.Name = "btnStatus";
      this.btnStatus.Size = new System.Drawing.Size(92, 23);
      this.btnStatus.TabIndex = 4;
      this.btnStatus.Text = "Ch 状態取得";
      this.btnStatus.UseVisualStyleBackColor = true;
      this.btnStatus.Click += new System.EventHandler(this.btnStatus_Click);
      // 
      // grbEquip
      // 
      this.grbEquip.Controls.Add(this.btnS6F11Stop);
      this.grbEquip.Controls.Add(this.btnS6F11Cont);
      this.grbEquip.Controls.Add(this.btnES1F13);
      this.grbEquip.Controls.Add(this.btnS6F11);
      this.grbEquip.Controls.Add(this.btnS5F1);
      this.grbEquip.Location = new System.Drawing.Point(153, 218);
      this.grbEquip.Name = "grbEquip";
      this.grbEquip.Size = new System.Drawing.Size(139, 241);
      this.grbEquip.TabIndex = 4;
      this.grbEquip.TabStop = false;
      this.grbEquip.Text = "装置サイド送信";
      // 
      // btnS6F11Stop
      // 
      this.btnS6F11Stop.Location = new System.Drawing.Point(21, 192);
      this.btnS6F11Stop.Name = "btnS6F11Stop";
      this.btnS6F11Stop.Size = new System.Drawing.Size(92, 23);
      this.btnS6F11Stop.TabIndex = 6;
      this.btnS6F11Stop.Text = "連続送信停止";
      this.btnS6F11Stop.UseVisualStyleBackColor = true;
      this.btnS6F11Stop.Click += new System.EventHandler(this.btnS6F11Stop_Click);
      // 
      // btnS6F11Cont
      // 
      this.btnS6F11Cont.Location = new System.Drawing.Point(21, 163);
      this.btnS6F11Cont.Name = "btnS6F11Cont";
      this.btnS6F11Cont.Size = new System.Drawing.Size(97, 23);
      this.btnS6F11Cont.TabIndex = 5;
      this.btnS6F11Cont.Text = "S6F11連続送信";
      this.btnS6F11Cont.UseVisualStyleBackColor = true;
      this.btnS6F11Cont.Click += new System.EventHandler(this.btnS6F11Cont_Click);
      // 
      // btnES1F13
      // 
      this.btnES1F13.Location = new System.Drawing.Point(21, 18);
      this.btnES1F13.Name = "btnES1F13";
      this.btnES1F13.Size = new System.Drawing.Size(92, 23);
      this.btnES1F13.TabIndex = 4;
      this.btnES1F13.Text = "S1F13送信";
      this.btnES1F13.UseVisualStyleBackColor = true;
      this.btnES1F13.Click += new System.EventHandler(this.btnES1F13_Click);
      // 
      // btnS6F11
      // 
      this.btnS6F11.Location = new System.Drawing.Point(21, 76);
      this.btnS6F11.Name = "btnS6F11";
      this.btnS6F11.Size = new System.Drawing.Size(92, 23);
      this.btnS6F11.TabIndex = 3;
      this.btnS6F11.Text = "S6F11送信";
      this.btnS6F11.UseVisualStyleBackColor = true;
      this.btnS6F11.Click += new System.EventHandler(this.btnS6F11_Click);
      // 
      // btnS5F1
      // 
      this.btnS5F1.Location = new System.Drawing.Point(21, 47);
      this.btnS5F1.Name = "btnS5F1";
      this.btnS5F1.Size = new System.Drawing.Size(92, 23);
      this.btnS5F1.TabIndex = 2;
      this.btnS5F1.Text = "S5F1送信";
      this.btnS5F1.UseVisualStyleBackColor = true;
      this.btnS5F1.Click += new System.EventHandler(this.btnS5F1_Click);
      // 
      // timer1
      // 
      this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
      // 
      // txtLog
      // 
      this.txtLog.Font = new System.Drawing.Font("ＭＳ 明朝", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(128)));
      this.txtLog.Location = new System.Drawing.Point(300, 0);
      this.txtLog.Multiline = true;
      this.txtLog.Name = "txtLog";
      this.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both;
      this.txtLog.Size = new System.Drawing.Size(492, 460);
      this.txtLog.TabIndex = 5;
      // 
      // btnErase
      // 
      this.btnErase.Location = new System.Drawing.Point(202, 12);
      this.btnErase.Name = "btnErase";
      this.btnErase.Size = new System.Drawing.Size(92, 23);
      this.btnErase.TabIndex = 6;
      this.btnErase.Text = "ﾛｸﾞ表示ｸﾘｱ";
      this.btnErase.UseVisualStyleBackColor = true;
      this.btnErase.Click += new System.EventHandler(this.btnErase_Click);
      // 
      // btnGetSN
      // 
      this.btnGetSN.Location = new System.Drawing.Point(202, 41);
      this.btnGetSN.Name = "btnGetSN";
      this.btnGetSN.Size = new System.Drawing.Size(92, 23);
      this.btnGetSN.TabIndex = 7;
      this.btnGetSN.Text = "製品情報取得";
      this.btnGetSN.UseVisualStyleBackColor = true;
      this.btnGetSN.Click += new System.EventHandler(this.btnGetSN_Click);
      // 
      // formMain
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.ClientSize = new System.Drawing.Size(792, 464);
      this.Controls.Add(this.btnGetSN);
      this.Controls.Add(this.btnErase);
      this.Controls.Add(this.txtLog);
      this.Controls.Add(this.grbEquip);
      this.Controls.Add(this.grbChSelect);
      this.Controls.Add(this.grbHost);
      this.Controls.Add(this.grbChanel);
      this.Controls.Add(this.grbDriver);
      this.Name = "formMain";
      this.Text = "SHDvr C# HSMS通信ドライバーサンプルプログラム";
      this.Load += new System.EventHandler(this.formMain_Load);
      this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.formMain_FormClosing);
      this.grbDriver.ResumeLayout(false);
      this.grbChanel.ResumeLayout(false);
      this.grbHost.ResumeLayout(false);
      this.grbChSelect.ResumeLayout(false);
      this.grbEquip.ResumeLayout(false);
      this.ResumeLayout(false);
      this.PerformLayout();

    }

    #endregion

    private GroupBox grbDriver;
    private Button btnTerminate;
    private Button btnStart;
    private GroupBox grbChanel;
    private Button btnClose;
    private Button btnOpen;
    private GroupBox grbHost;
    private Button btnS1F15;
    private Button btnHS1F13;
    private GroupBox grbChSelect;
    internal ComboBox cbChanel;
    private Button btnStatus;
    private GroupBox grbEquip;
    private Button btnS6F11;
    private Button btnS5F1;
    private Button btnS8F1;
    private Button btnS2F41;
    private Button btnS3F17;
    private Button btnS2F31;
    private Button btnS1F17;
    private Button btnES1F13;
    private Button btnS6F11Stop;
    private Button btnS6F11Cont;
    private Timer timer1;
    private Timer timer2;
    private TextBox txtLog;
    private Button btnErase;
    private Button btnGetSN;
    private Button btnChStatus;
  }

}
