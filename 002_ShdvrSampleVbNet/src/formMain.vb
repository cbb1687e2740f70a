' Windows Forms test panel that drives a communication driver and exchanges SECS-II messages over
' HSMS channels. Start loads "comm.def" and switches on a 100 ms status timer. Open starts a poll
' thread for the channel. Each send button builds one message in unmanaged memory, sends it with
' SendRecv on the selected channel and displays the request and any reply. Every message is a
' set_msg_head call followed by add_msg_item calls that append items in order, with each list item
' declaring how many items follow it. The nested poll_msg class answers incoming primary messages.
' Terminate, also run on closing, stops the continuous S6F11 sender and the poll threads of
' channels 1 to 8 before the driver is shut down.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Threading

''' <summary>
''' The form publishes itself through the Shared fm on load and owns the driver lifetime, the
''' per-channel poll threads and the log.
''' </summary>
Public Class formMain

''' <summary>
''' Set in formMain_Load. Because it is Shared, code can reach the running form without holding an
''' instance reference.
''' </summary>
Public Shared fm As formMain
''' <summary>
''' Holds the continuous S6F11 sender while it runs and is Nothing otherwise. Terminate, Close and
''' the Stop button each call stop() on it and then clear it.
''' </summary>
Private s6f11_class As send_s6f11

'クラス定数呼び出し
Const MAX_LOG_LINE As Integer = 3000
''' <summary>
''' When the log passes MAX_LOG_LINE entries, LOG_MARGINE of the oldest entries are dropped in one
''' batch rather than one per append. For example, the 3001st entry cuts the log to 2501.
''' </summary>
Const LOG_MARGINE As Integer = 500

''' <summary>
''' Holds one item per OutText call, so txtLog can be rebuilt from it after trimming. It and its
''' lock are Shared, so every form instance uses the same pair.
''' </summary>
Public Shared LogList As New ListBox
''' <summary>
''' OutText locks this object so that txtLog and LogList are changed together.
''' </summary>
Public Shared syncObjectLog As New Object

Dim stop_flag(8) As Integer
''' <summary>
''' Holds one poll thread object per channel number, indexed directly by channels 1 to 8. Nothing in
''' a slot means that channel has no thread.
''' </summary>
Dim poll_tab(8) As poll_msg

'****************************************************
'   初期設定

Private Sub formMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ' fm is set before anything else so that code run during the rest of the load already finds
    ' the form.
    fm = Me

	Top = 0
    Left = 0

    ' The form opens in the stopped state, where only Start is usable.
    btnControl (False)
    msg_disp.init_msg_disp()

    ' Index 0 selects channel 1, because get_chno adds one.
    cbChanel.SelectedIndex = 0
    ' The log is emptied through the Erase handler so that txtLog and LogList start out matching.
    btnErase_Click(sender, e)

	' The timer is configured to tick every 100 ms but stays off until the driver starts
	' successfully.
	timer1.Interval = 100
	timer1.Enabled = False

End Sub


'****************************************************
'   ボタン使用可不可制御

Private Sub btnControl(ByVal f As Boolean)
	' f is True while the driver is running. Start and Terminate are always set to opposite
	' states.
	btnStart.Enabled = Not f
	btnTerminate.Enabled = f

	grbChanel.Enabled = f
	grbHost.Enabled = f
	grbEquip.Enabled = f
	grbChSelect.Enabled = f

	' The stop button is disabled and the continuous start button enabled on every state change.
	' Only starting continuous S6F11 sending enables the stop button.
	btnS6F11Stop.Enabled = False
	btnS6F11Cont.Enabled = True
End Sub

'****************************************************
'   ドライバーを開始する（必須）

Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
    Dim ei As Integer

    ' A return of 0 means success. Any other value leaves the buttons in the stopped state and the
    ' timer off.
    ei = Prilavel.Shdvr.Start("comm.def")
    If (ei = 0) Then
        btnControl(True)
        OutLog(" * Driver Start OK")

        ' The timer is enabled only after a successful start, so timer1_Tick never queries status
        ' before the driver is up.
        timer1.Enabled = True
    Else
        OutLog(" ! Start error")
    End If
End Sub
'****************************************************
'   ドライバーを終了する

Private Sub btnTerminate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTerminate.Click
	Dim chno As Integer


	' The timer is stopped first, so no tick queries status while the channels are being torn
	' down.
	timer1.Enabled = False


	If (s6f11_class Is Nothing = False) Then
		s6f11_class.stop()
		s6f11_class = Nothing
	End If

    ' stop_poll joins each thread, so Terminate runs only after every poll loop has exited. Empty
    ' slots are skipped, so channels that were never opened are harmless here.
    For chno = 1 To 8
        stop_poll(chno)
    Next

    Prilavel.Shdvr.Terminate()
	OutLog(" * Driver Termination OK")

	btnControl(False)
	' The status lamp is forced to black because the stopped timer will no longer update it.
	btnChStatus.BackColor = Color.Black

End Sub


''' <summary>
''' Maps the combo position to a channel number. For example, the third entry, index 2, gives
''' channel 3.
''' </summary>
Private Function get_chno() As Integer

    get_chno = cbChanel.SelectedIndex + 1

End Function

'****************************************************
'   チャンネルをOpenする

Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
    Dim ei As Integer
    Dim chno As Integer


    chno = get_chno()
    ' The result is only logged. Whatever it is, the poll thread is restarted below.
    ei = Prilavel.Shdvr.Open(chno)
    OutLog(" * CH-" & chno.ToString() & " open result=" & ei.ToString())


	' The poll thread starts whatever Open returned, after the one the channel had is stopped.
	start_poll(chno)

End Sub

'****************************************************
'   チャンネルをCloseする

Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
    Dim ei As Integer
    Dim chno As Integer
	Dim defc As Cursor


	' The cursor is saved so it can be restored after Close returns. The AppStarting cursor is
	' shown while Close runs.
	defc = Cursor

	' The sender is stopped whatever channel it was started on, because the form tracks only one.
	If (s6f11_class Is Nothing = False) Then
		s6f11_class.stop()
		s6f11_class = Nothing
	End If

	Cursor = Cursors.AppStarting
    chno = get_chno()
    ei = Prilavel.Shdvr.Close(chno)
	Cursor = defc
    OutLog(" * CH-" & chno.ToString() & " close result=" & ei.ToString())

	' The poll thread is stopped after Close returns, and stop_poll waits for it to exit.
	stop_poll(chno)
End Sub


'****************************************************
'   メッセージ送信

Private Sub btnHS1F13_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnHS1F13.Click
    Dim ei As Integer
    Dim msg As Prilavel.Shdvr.TMSG_DEF
    Dim hp As IntPtr

    ' rhps sizes both buffers. It is also passed to set_msg_head and to SendRecv as their
    ' capacity.
    Dim rhp As IntPtr : Dim rhpl As Integer : Const rhps As Integer = 64

    ' Both buffers are unmanaged and are freed at the end of the handler, after they have been
    ' displayed.
    hp = AllocCoTaskMem(rhps) 
    rhp = AllocCoTaskMem(rhps)

    ' This array goes in the set_msg_head slot where poll_thread passes in_sybt, the value read
    ' from the received header.
    Dim a(4) As Byte
    Dim msglen, mlen As Integer

    rhpl = 0
	' Stream 1, function 13. The argument after the function is 1 here and 0 in the replies that
	' poll_thread builds. The header length in mlen is not used, because each add_msg_item call
	' returns the running total.
	mlen = Prilavel.Shdvr.set_msg_head(msg, hp, rhps, 1, 13, 1, a)
    ' I_L is a list whose count is its element count, so I_L, 0 appends an empty list.
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 0, IntPtr.Zero)

	' SendRecv sends msglen bytes from msg.text and takes the reply into rhp, with its length in
	' rhpl. rhpl is reset to 0 beforehand, and the reply is shown only when ei is 0.
	ei = Prilavel.Shdvr.SendRecv(get_chno(), msg.text, msglen, rhp, rhps, rhpl, 0)
	' Mode 1 displays a sent message and mode 2 a received one. poll_thread uses the same
	' convention.
	msg_disp.disp_msg_detail(hp, msglen, 1)
    OutLog("          -> send ei=" & ei.ToString())
    If ei = 0 Then
		msg_disp.disp_msg_detail(rhp, rhpl, 2)
	End If

    FreeCoTaskMem(hp)
    FreeCoTaskMem(rhp)
End Sub

Private Sub btnS1F15_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnS1F15.Click
    Dim ei As Integer
    Dim msg As Prilavel.Shdvr.TMSG_DEF
    Dim hp As IntPtr

    Dim rhp As IntPtr : Dim rhpl As Integer : Const rhps As Integer = 32

    hp = AllocCoTaskMem(rhps)
    rhp = AllocCoTaskMem(rhps)

    Dim a(4) As Byte
    Dim msglen As Integer

    rhpl = 0
    ' S1F15 has no items, so the length from set_msg_head is the whole message.
    msglen = Prilavel.Shdvr.set_msg_head(msg, hp, rhps, 1, 15, 1, a)

    ei = Prilavel.Shdvr.SendRecv(get_chno(), msg.text, msglen, rhp, rhps, rhpl, 0)
    msg_disp.disp_msg_detail(hp, msglen, 1)
    OutLog("          -> send ei=" & ei.ToString())
    If ei = 0 Then
        msg_disp.disp_msg_detail(rhp, rhpl, 2)
    End If

    FreeCoTaskMem(hp)
    FreeCoTaskMem(rhp)
End Sub


Private Sub btnS1F17_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnS1F17.Click
    Dim ei As Integer
    Dim msg As Prilavel.Shdvr.TMSG_DEF
    Dim hp As IntPtr

    Dim rhp As IntPtr : Dim rhpl As Integer : Const rhps As Integer = 32

    hp = AllocCoTaskMem(rhps)
    rhp = AllocCoTaskMem(rhps)

    Dim a(3) As Byte
    Dim msglen As Integer

    rhpl = 0
    ' S1F17 also sends a header only, sized from set_msg_head.
    msglen = Prilavel.Shdvr.set_msg_head(msg, hp, rhps, 1, 17, 1, a)

    ei = Prilavel.Shdvr.SendRecv(get_chno(), msg.text, msglen, rhp, rhps, rhpl, 0)
    msg_disp.disp_msg_detail(hp, msglen, 1)
    OutLog("          -> send ei=" & ei.ToString())
    If ei = 0 Then
        msg_disp.disp_msg_detail(rhp, rhpl, 2)
    End If

    FreeCoTaskMem(hp)
    FreeCoTaskMem(rhp)
End Sub


Private Sub btnS2F31_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnS2F31.Click
    Dim ms, str As String
    Dim dt As Date = Date.Now

    ' The milliseconds become hundredths of a second as two digits. For example, 237 ms gives 23
    ' and 5 ms gives "00".
    ms = (dt.Millisecond \ 10).ToString("d2")
    ' The two digits are appended to the pattern and pass through as literal text, because digits
    ' are not DateTime format specifiers. The result is 16 characters, 14 from the date and time
    ' plus two.
    str = dt.ToString(("yyyyMMddHHmmss" & ms))

    Dim ei As Integer
    Dim msg As Prilavel.Shdvr.TMSG_DEF
    Dim hp As IntPtr

    Dim rhp As IntPtr : Dim rhpl As Integer : Const rhps As Integer = 32

    hp = AllocCoTaskMem(rhps)
    rhp = AllocCoTaskMem(rhps)

    Dim a(3) As Byte
    Dim msglen, mlen As Integer

    rhpl = 0
    mlen = Prilavel.Shdvr.set_msg_head(msg, hp, rhps, 2, 31, 1, a)
    ' The declared length of 16 matches the 16-character timestamp built above.
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_A, 16, str)          

    ei = Prilavel.Shdvr.SendRecv(get_chno(), msg.text, msglen, rhp, rhps, rhpl, 0)
    msg_disp.disp_msg_detail(hp, msglen, 1)
    OutLog("          -> send ei=" & ei.ToString())
    If ei = 0 Then
        msg_disp.disp_msg_detail(rhp, rhpl, 2)
    End If

    FreeCoTaskMem(hp)
    FreeCoTaskMem(rhp)
End Sub

Private Sub btnS3F17_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnS3F17.Click
    Dim str As String
    Dim str2 As String
    Dim port As UInt16
    Dim car As UInt32

    Dim ei As Integer
    Dim msg As Prilavel.Shdvr.TMSG_DEF
    Dim hp As IntPtr

    Dim rhp As IntPtr : Dim rhpl As Integer : Const rhps As Integer = 32

    ' The buffers here are 1024 bytes, and the header is sized against 1024 to match.
    hp = AllocCoTaskMem(1024)
    rhp = AllocCoTaskMem(1024)

    Dim a(4) As Byte
    Dim msglen, mlen As Integer

    rhpl = 0
    mlen = Prilavel.Shdvr.set_msg_head(msg, hp, 1024, 3, 17, 1, a)
    ' The outer list counts its six items: the U4 1122, two A items, the U2 port, the U4 value 1
    ' and a trailing empty list.
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 6, IntPtr.Zero)

    car = 1122
    ' I_U4 is paired with UInt32 values and I_U2 with UInt16 values throughout this file. Keep the
    ' variable type matching the code.
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_U4, 1, car)

    str = "ProceedWithCarrier"
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_A, 30, str)
    str2 = "CAR0001"
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_A, 16, str2)

    port = 1
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_U2, 1, port)
    car = 1
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_U4, 1, car)

    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 0, IntPtr.Zero)

    ei = Prilavel.Shdvr.SendRecv(get_chno(), msg.text, msglen, rhp, rhps, rhpl, 0)
    msg_disp.disp_msg_detail(hp, msglen, 1)
    OutLog("          -> send ei=" & ei.ToString())
    If ei = 0 Then
        msg_disp.disp_msg_detail(rhp, rhpl, 2)
    End If

    FreeCoTaskMem(hp)
    FreeCoTaskMem(rhp)
End Sub

Private Sub btnS2F41_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnS2F41.Click

    Dim item1 As String
    Dim item2 As UInt16

    Dim ei As Integer
    Dim msg As Prilavel.Shdvr.TMSG_DEF
    Dim hp As IntPtr
    Dim rhp As IntPtr : Dim rhpl As Integer

    hp = AllocCoTaskMem(1024)
    rhp = AllocCoTaskMem(1024)

    Dim a(3) As Byte
    Dim msglen, mlen As Integer

    rhpl = 0
    mlen = Prilavel.Shdvr.set_msg_head(msg, hp, 1024, 2, 41, 1, a)
    ' Traced structure: L2 { A "PP-select", L2 { L2 { "CarrierID", "CAR0001" }, L2 { "PORTID", U2
    ' 2 } } }. Each list line below opens one of these levels.
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)
    item1 = "PP-select"
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_A, 16, item1) 

    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)

    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_A, 16, "CarrierID")

    item1 = "CAR0001"
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_A, 16, item1)

    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_A, 16, "PORTID")

    item2 = 2
    ' item2 is UInt16 to match the U2 format code.
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_U2, 1, item2)


    '***** send and receive *****
    ei = Prilavel.Shdvr.SendRecv(get_chno(), msg.text, msglen, rhp, 1024, rhpl, 0)
    ' The request is displayed after the exchange, together with the reply when ei is 0.
    msg_disp.disp_msg_detail(hp, msglen, 1)
    OutLog("          -> send ei=" & ei.ToString())
    If ei = 0 Then
        msg_disp.disp_msg_detail(rhp, rhpl, 2)
    End If

    FreeCoTaskMem(hp)
    FreeCoTaskMem(rhp)
End Sub
Private Sub btnS8F1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnS8F1.Click
    Dim strl As String
    ' Each array's element type matches the format code it is sent with: Short for I2, UInt16 for
    ' U2, Integer for I4, UInt32 for U4, Long for I8, UInt64 for U8, Single for F and Double for
    ' D.
    Dim int1(15) As Short
    Dim uin1(15) As UInt16
    Dim lo1(15) As Integer
    Dim uint1(15) As UInt32
    Dim in64(15) As Long      
    Dim ulng1(15) As UInt64  
    Dim flo4(15) As Single
    Dim flo8(15) As Double
    Dim byt1(63) As Byte

    Dim ei As Integer
    Dim msg As Prilavel.Shdvr.TMSG_DEF
    Dim hp As IntPtr
    Dim rhp As IntPtr : Dim rhpl As Integer

    hp = AllocCoTaskMem(1024)
    rhp = AllocCoTaskMem(1024)

    Dim a(3) As Byte
    Dim msglen, mlen As Integer
    rhpl = 0

    mlen = Prilavel.Shdvr.set_msg_head(msg, hp, 1024, 8, 1, 1, a)


    '★Items
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 6, IntPtr.Zero)     'List-L06
    ' The outer L6 holds six lists: text (A and J), one-byte formats (B, BOOL, I1, U1), then the
    ' 2-, 4- and 8-byte integer pairs and the float pair.
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)     'List-L02

    strl = "これは全Formatのテストです。"
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_A, 32, strl)        'A32
    strl = "これはformat I_Jのテストです。"
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_J, 32, strl)        'J32

    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 4, IntPtr.Zero)    'List-L04

    byt1(0) = 1 : byt1(1) = 2 : byt1(2) = 3 : byt1(3) = 4                 'Byte1
    ' Each array is passed by its first element with a count of 4, so the four slots filled just
    ' before are the item's values.
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_B, 4, byt1(0))
    ' byt1 is reused: slots 0 to 3 are overwritten before each one-byte item is added.
    byt1(0) = 1 : byt1(1) = 0 : byt1(2) = 1 : byt1(3) = 0
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_BOOL, 4, byt1(0))         'Byte2
    byt1(0) = 1 : byt1(1) = 2 : byt1(2) = 3 : byt1(3) = 4       'I1, one byte each
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_I1, 4, byt1(0))        'A4

    byt1(0) = 4 : byt1(1) = 5 : byt1(2) = 6 : byt1(3) = 7
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_U1, 4, byt1(0))        '(Boolean)Disp4

    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)    'List-L02

    int1(0) = 1 : int1(1) = 2 : int1(2) = 3 : int1(3) = 4              'Int16-1
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_I2, 4, int1(0))
    uin1(0) = 4 : uin1(1) = 5 : uin1(2) = 6 : uin1(3) = 7               'UInt16-1
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_U2, 4, uin1(0))            

    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)    'List-L02

    lo1(0) = 1 : lo1(1) = 2 : lo1(2) = 3 : lo1(3) = 4               'Int32-1
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_I4, 4, lo1(0))
    uint1(0) = 4 : uint1(1) = 5 : uint1(2) = 6 : uint1(3) = 7      'UInt32-1
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_U4, 4, uint1(0))

    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)    'List-L02

    in64(0) = 1 : in64(1) = 2 : in64(2) = 3 : in64(3) = 4    'Int64-1
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_I8, 4, in64(0))
    ulng1(0) = 4 : ulng1(1) = 5 : ulng1(2) = 6 : ulng1(3) = 7            'UInt64-1
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_U8, 4, ulng1(0))

    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)    'List-L02

    ' Single and Double values are sent at the precision of their own type.
    flo4(0) = 1.1 : flo4(1) = 2.2 : flo4(2) = 3.3 : flo4(3) = 4.4       'Float4
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_F, 4, flo4(0))
    flo8(0) = 4.4 : flo8(1) = 5.5 : flo8(2) = 6.6 : flo8(3) = 7.7   'Flost8
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_D, 4, flo8(0))

    '***** send and receive *****
    ei = Prilavel.Shdvr.SendRecv(get_chno(), msg.text, msglen, rhp, 1024, rhpl, 0)
    msg_disp.disp_msg_detail(hp, msglen, 1)
    OutLog("          -> send ei=" & ei.ToString())
    If ei = 0 Then
        msg_disp.disp_msg_detail(rhp, rhpl, 2)
    End If

    FreeCoTaskMem(hp)
    FreeCoTaskMem(rhp)
End Sub

Private Sub btnES1F13_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnES1F13.Click
    Dim ei As Integer
    Dim msg As Prilavel.Shdvr.TMSG_DEF
    Dim hp As IntPtr

    Dim rhp As IntPtr : Dim rhpl As Integer : Const rhps As Integer = 64

    hp = AllocCoTaskMem(rhps)
    rhp = AllocCoTaskMem(rhps)

    Dim a(3) As Byte
    Dim msglen, mlen As Integer

    Dim str As String
    rhpl = 0
	mlen = Prilavel.Shdvr.set_msg_head(msg, hp, rhps, 1, 13, 1, a)
	' Traced structure: L2 { A6 "EQ1000", A6 "REV-10" }. Both strings are exactly six characters,
	' matching the declared lengths.
	msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)
	str = "EQ1000"
	msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_A, 6, str)
	str = "REV-10"
	msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_A, 6, str)

	ei = Prilavel.Shdvr.SendRecv(get_chno(), msg.text, msglen, rhp, rhps, rhpl, 0)
	msg_disp.disp_msg_detail(hp, msglen, 1)
    OutLog("          -> send ei=" & ei.ToString())
    If ei = 0 Then
		msg_disp.disp_msg_detail(rhp, rhpl, 2)
	End If

    FreeCoTaskMem(hp)
    FreeCoTaskMem(rhp)
End Sub


Private Sub btnS5F1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnS5F1.Click
    Dim ei As Integer
    Dim msg As Prilavel.Shdvr.TMSG_DEF
    Dim hp As IntPtr

    Dim rhp As IntPtr : Dim rhpl As Integer : Const rhps As Integer = 64

    hp = AllocCoTaskMem(rhps)
    rhp = AllocCoTaskMem(rhps)

    Dim a(3) As Byte
    Dim msglen, mlen As Integer

	Dim str As String
	Dim pri As Byte
    Dim id As UInteger

    rhpl = 0
	mlen = Prilavel.Shdvr.set_msg_head(msg, hp, rhps, 5, 1, 1, a)
	' Traced structure: L3 { B one byte, U4 1234, A40 text }. The text is exactly 40 characters
	' long.
	msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 3, IntPtr.Zero)

	' pri is a Byte, so the value must stay within 0 to 255.
	pri = 146
	msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_B, 1, pri)

	id = 1234
	msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_U4, 1, id)

	str = "ALARM-1234123456789012345678901234567890"
	msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_A, 40, str)

	ei = Prilavel.Shdvr.SendRecv(get_chno(), msg.text, msglen, rhp, rhps, rhpl, 0)
	msg_disp.disp_msg_detail(hp, msglen, 1)
    OutLog("          -> send ei=" & ei.ToString())
    If ei = 0 Then
		msg_disp.disp_msg_detail(rhp, rhpl, 2)
	End If

    FreeCoTaskMem(hp)
    FreeCoTaskMem(rhp)
End Sub

Private Sub btnS6F11_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnS6F11.Click
    Dim ei As Integer
    Dim msg As Prilavel.Shdvr.TMSG_DEF
    Dim hp As IntPtr

    Dim rhp As IntPtr : Dim rhpl As Integer

    hp = AllocCoTaskMem(1024)
    rhp = AllocCoTaskMem(1024)

    Dim a(3) As Byte
    Dim msglen, mlen As Integer

	Dim str1, str2, str3 As String
    Dim port As UInt16
    Dim cid, rid As UInt32

    rhpl = 0
    mlen = Prilavel.Shdvr.set_msg_head(msg, hp, 1024, 6, 11, 1, a)
    msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 3, IntPtr.Zero)   '; List L03
    cid = 1122 : msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_U4, 1, cid) '; Data id
	rid = 3456 : msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_U4, 1, rid)  '; Report id

	' Traced structure of the third element: L2 { L2 { U4 1200, L2 { A "CAR0001", U2 1 } }, L2 {
	' U4 1201, L2 { A "RCP001", A "PRJ001" } } }.
	msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)   '; List L02
	msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)   '; List L02
	rid = 1200 : msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_U4, 1, rid)  '; Report id
	msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)   '; List L02

	str1 = "CAR0001" : msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_A, 16, str1)
	port = 1 : msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_U2, 1, port)
	msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)   '; List L02
	rid = 1201 : msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_U4, 1, rid)   '; Report id
	msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)   '; List L02
	str2 = "RCP001" : msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_A, 16, str2)
	str3 = "PRJ001" : msglen = Prilavel.Shdvr.add_msg_item(msg, Prilavel.Shdvr.I_A, 16, str3)

    '***** send and receive *****
    ei = Prilavel.Shdvr.SendRecv(get_chno(), msg.text, msglen, rhp, 32, rhpl, 0)
    ' The request is displayed after SendRecv, as in the other handlers.
    msg_disp.disp_msg_detail(hp, msglen, 1)
    OutLog("          -> send ei=" & ei.ToString())
    If ei = 0 Then
        msg_disp.disp_msg_detail(rhp, rhpl, 2)
    End If

    FreeCoTaskMem(hp)
    FreeCoTaskMem(rhp)
End Sub


Private Sub btnS6F11Cont_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS6F11Cont.Click
	' A new sender is created on each click. It keeps the channel selected at this moment, even if
	' the combo changes later.
	s6f11_class = New send_s6f11
	s6f11_class.start(get_chno())
	' Disabling this button while the sender runs allows only one running sender at a time through
	' this button.
	btnS6F11Cont.Enabled = False
	btnS6F11Stop.Enabled = True
End Sub

Private Sub btnS6F11Stop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnS6F11Stop.Click
	' Close may have stopped the sender already.
	If (s6f11_class Is Nothing = False) Then s6f11_class.stop()
	' The button states are reset even when Close has already cleared the sender.
	btnS6F11Cont.Enabled = True
	btnS6F11Stop.Enabled = False
	s6f11_class = Nothing
End Sub


''' <summary>
''' Appends a line break. Text already carrying its own breaks goes straight to OutText.
''' </summary>
Public Sub OutLog(ByVal str As String)
    OutText(str & vbCrLf)
End Sub


''' <summary>
''' Appends to txtLog and LogList together under the lock. The cap counts calls, not lines, so text
''' without a line break still uses one entry.
''' </summary>
Public Sub OutText(ByVal str As String)
    SyncLock (syncObjectLog)
        txtLog.AppendText(str)

        LogList.Items.Add(str)
        ' Example: the 3001st entry removes the 500 oldest entries, leaving 2501, and txtLog is
        ' then rebuilt from LogList.
        If LogList.Items.Count > MAX_LOG_LINE Then
            For i As Integer = 0 To LOG_MARGINE - 1
                LogList.Items.RemoveAt(0)
            Next
            txtLog.Clear()

            ' txtLog is hidden while it is rebuilt, which avoids redrawing after each of the
            ' roughly 2500 appends.
            txtLog.Visible = False
            For i As Integer = 0 To LogList.Items.Count - 1
                txtLog.AppendText(LogList.Items(i).ToString())
            Next
            txtLog.Visible = True
        End If
    End SyncLock

End Sub


Private Sub btnErase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnErase.Click
    ' Both stores are cleared together so a later trim rebuilds only entries logged after the
    ' erase.
    txtLog.Clear()
    LogList.Items.Clear()
End Sub

'****************************************************
'   チャンネルの状態を取得する

Private Sub btnStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStatus.Click
    Dim ei As Integer
    Dim chno As Integer

    ' Computes the same channel number as get_chno.
    chno = cbChanel.SelectedIndex + 1
    ei = Prilavel.Shdvr.GetStatus(chno)
    OutLog(" * CH-" & chno.ToString() & " status = " & ei.ToString())
    ' CHST_SELECTED is reported as selected, and timer1_Tick tests the same value.
    If (ei = Prilavel.Shdvr.CHST_SELECTED) Then
        OutLog("    HSMS selected")
    Else
        OutLog("    HSMS not selected")
    End If
End Sub

Private Sub btnGetSN_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGetSN.Click
	Dim pinfo As IntPtr
    Dim str As String

	' The driver fills this 256-byte buffer. PtrToStringAnsi reads the text up to its first null
	' byte.
	pinfo = AllocCoTaskMem(256)
	Prilavel.Shdvr.GetSerialNo(pinfo)
	str = PtrToStringAnsi(pinfo)
	OutLog("*----- 製品情報 -----")
	OutLog(str)
    OutLog("")
	FreeCoTaskMem(pinfo)

End Sub


'****************************************************
'   Pollリクエスト暫定対応

Private Sub start_poll(ByVal chno As Integer)
	' Any existing thread is stopped first, so each channel has at most one poll thread. Reopening
	' a channel replaces its thread.
	stop_poll(chno)
	poll_tab(chno) = New poll_msg(chno)
End Sub


Private Sub stop_poll(ByVal chno As Integer)
	If poll_tab(chno) Is Nothing = False Then
		' The loop checks the flag once per pass, after its 10 ms sleep. Join blocks the calling
		' UI thread until the loop exits, including any driver call still in progress.
		poll_tab(chno).stop_flag = 1
		poll_tab(chno).t.Join()
		' Clearing the slot makes a second stop for the same channel a no-op.
		poll_tab(chno) = Nothing
	End If
End Sub


'****************************************************
'   接続状態をチェックする

Private Sub timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timer1.Tick
	Dim st As Integer

	' The lamp follows whichever channel is currently selected, so changing the combo changes what
	' it reports.
	st = Prilavel.Shdvr.GetStatus(get_chno())
	If (st = Prilavel.Shdvr.CHST_SELECTED) Then
		btnChStatus.BackColor = Color.Lime
	Else
		btnChStatus.BackColor = Color.Black
	End If

End Sub

''' <summary>
''' A WM_log message carries a pointer to ANSI text in WParam. The text is logged through OutText
''' with no line break added, so the sender supplies its own. The memory is not freed here.
''' </summary>
<Security.Permissions.PermissionSet(Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
	Dim ap As IntPtr
	Dim dt As String

	Select Case m.Msg
		Case wm_class.WM_log        'ユーザが使用出来るメッセージID
			ap = m.WParam
			dt = PtrToStringAnsi(ap)
			OutText(dt)
		Case Else
	End Select

	' The base handler still runs for every message, including WM_log.
	MyBase.WndProc(m)

End Sub


Private Sub formMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
	' A disabled Start button means the driver was started, so Terminate runs only in that case:
	' through the Terminate button's handler, which also stops the sender and the poll threads that
	' would otherwise keep the process running.
	If btnStart.Enabled = False Then
		btnTerminate_Click(sender, e)
	End If
End Sub

'****************************************************
'   ポールメッセージクラス定義

Public Class poll_msg
	''' <summary>
	''' Fixed at construction and used by every driver call the thread makes.
	''' </summary>
	Public chno As Integer
	''' <summary>
	''' Starts at 0. stop_poll sets it to 1, and the loop ends at the next check.
	''' </summary>
	Public stop_flag As Integer
	''' <summary>
	''' The running thread, which stop_poll joins.
	''' </summary>
	Public t As Thread

	''' <summary>
	''' The thread starts before the constructor returns, so polling begins as soon as the object
	''' exists.
	''' </summary>
	Public Sub New(ByVal ch As Integer)
		stop_flag = 0
		chno = ch
		t = New Thread(AddressOf poll_thread)
		t.Start()
	End Sub

	''' <summary>
	''' Each pass: RecvCk checks for a waiting message. If one is present, Recv reads it, it is
	''' displayed and its header is parsed, a reply header is built, items are added according to
	''' the stream and function, the reply is sent and displayed, and the loop then sleeps 10 ms.
	''' </summary>
	Private Sub poll_thread()
		Dim r As Integer
		Dim in_f As Integer
		Dim in_w As Integer : Dim in_sybt(3) As Byte
		Dim r_opt As Integer = 0
		Dim r_items As Integer

		'受信バッファ
		Dim r_buf As IntPtr : Const r_bufs As Integer = 4096
		Dim r_msg As Prilavel.Shdvr.TMSG_DEF
		Dim in_s, r_len As Integer

		'送信バッファ
		Dim s_buf As IntPtr : Const s_bufs As Integer = 4096
		Dim s_msg As Prilavel.Shdvr.TMSG_DEF
		Dim s_len, s_hl As Integer
		Dim li As Byte

		' Both 4096-byte buffers are allocated once per thread and are freed in Finally however
		' the loop exits.
		r_buf = AllocCoTaskMem(r_bufs)
		s_buf = AllocCoTaskMem(s_bufs)

		in_s = 0
		in_f = 0
		in_w = 0
		s_len = 0

		Try
			While (stop_flag = 0)
				' r_len is reset before each check so that a stale length from the previous pass
				' is not reused.
				r_len = 0
				r = Prilavel.Shdvr.RecvCk(chno, r_len)
				' Only a result of 1 leads to a read. Any other result goes straight to the sleep.
				If (r = 1) Then
					r = Prilavel.Shdvr.Recv(chno, r_buf, r_bufs, r_len, r_opt)
					If (r = 0) Then
						msg_disp.disp_msg_detail(r_buf, r_len, 2)

						Prilavel.Shdvr.get_msg_init(r_msg, r_buf, r_len)
						' The stream in in_s and the function in in_f together form the
						' dispatch key below. in_sybt is passed on into the reply header.
						Prilavel.Shdvr.get_msg_head(r_msg, in_s, in_f, in_w, in_sybt)
						' The reply header takes the request's stream and in_sybt, with function
						' set to the request's function plus one. It is built before dispatch, so
						' each case only appends items. It is sized with r_bufs, which matches
						' s_buf only while r_bufs and s_bufs are both 4096.
						s_hl = Prilavel.Shdvr.set_msg_head(s_msg, s_buf, r_bufs, r_msg.s, r_msg.f + 1, 0, in_sybt)

						' The dispatch key is in_s * 256 + in_f, so each label packs
						' a stream and a function. For example, 1 and 13 give &H10D, and 6 and 11
						' give &H60B.
						Select Case (in_s * 256 + in_f)
							Case &H10D      'S1F13
								' Reads the element count of the list at the start of the body
								' into r_items. That count picks one of the three replies below.
								r_items = Prilavel.Shdvr.get_data_item(r_msg, Prilavel.Shdvr.I_L, 1, IntPtr.Zero)
								Select Case r_items
									' An empty request gets L2 { B 0, L2 { A "MODEL1", A "SOFTR1"
									' } }.
									Case 0    'No data
										s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)
										li = 0 : s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_B, 1, li)
										s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)
										s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_A, 6, "MODEL1")
										s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_A, 6, "SOFTR1")
									' A request whose list has two items gets L2 { B 0, empty L }.
									Case 2
										s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)
										li = 0 : s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_B, 1, li)
										s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_L, 0, IntPtr.Zero)
									' Any other item count gets B 1 in place of 0, followed by an
									' empty list.
									Case Else
										s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)
										li = 1 : s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_B, 1, li)
										s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_L, 0, IntPtr.Zero)
								End Select

								r = Prilavel.Shdvr.Send(chno, s_buf, s_hl, s_len)

							' Both messages get a single B item of 0 with no list.
							Case &H10F, &H111 'S1F15, S1F17
								li = 0
								s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_B, 1, li)
								r = Prilavel.Shdvr.Send(chno, s_buf, s_hl, s_len)

							Case &H21F      'S2F31
								li = 0
								s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_B, 1, li)
								r = Prilavel.Shdvr.Send(chno, s_buf, s_hl, s_len)
								Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_L, 0, IntPtr.Zero)

							' The reply is L2 { B 0, empty L }.
							Case &H229      'S2F41
								li = 0
								s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)
								s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_B, 1, li)
								s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_L, 0, IntPtr.Zero)
								r = Prilavel.Shdvr.Send(chno, s_buf, s_hl, s_len)

							' Same layout as the S2F41 reply, but the first item is U1 0 instead
							' of B.
							Case &H311      'S3F17
								li = 0
								s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_L, 2, IntPtr.Zero)
								s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_U1, 1, li)
								s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_L, 0, IntPtr.Zero)
								r = Prilavel.Shdvr.Send(chno, s_buf, s_hl, s_len)

							' Both messages get a single B item of 0.
							Case &H501, &H60B 'S5F1 or S6F11
								li = 0
								s_hl = Prilavel.Shdvr.add_msg_item(s_msg, Prilavel.Shdvr.I_B, 1, li)
								r = Prilavel.Shdvr.Send(chno, s_buf, s_hl, s_len)

							Case Else
								' Stream 9 messages get no reply here. Other unmatched messages
								' get a reply header with function 0 and no items, rebuilt over
								' the header already in s_buf.
								If (in_s <> 9) Then
									s_hl = Prilavel.Shdvr.set_msg_head(s_msg, s_buf, s_bufs, r_msg.s, 0, 0, in_sybt)
									r = Prilavel.Shdvr.Send(chno, s_buf, s_hl, s_len)
								End If
						End Select

						' The reply is displayed as sent with mode 1, after the dispatch.
						msg_disp.disp_msg_detail(s_buf, s_hl, 1)
					End If
				End If
				' The 10 ms sleep paces the loop. It also sets how soon stop_flag is seen after a
				' pass with no message.
				Thread.Sleep(10)
			End While
		Catch ex As ThreadAbortException
		Finally
			' The unmanaged buffers are released on both normal exit and abort.
			FreeCoTaskMem(r_buf)
			FreeCoTaskMem(s_buf)
		End Try
	End Sub

End Class

End Class
