Imports System.Runtime.InteropServices
Imports Prilavel

''' <summary>
''' Runs a background loop that sends the same S6F11 message on one channel about once a second and
''' prints each request and any reply through msg_disp.
''' </summary>
Public Class send_s6f11

	Public chno As Integer = 1
    ''' <summary>
    ''' Polled at the top of each pass. stop sets it and joins, so stop returns only after the
    ''' current send, display and sleep have finished, and start must have been called first so that
    ''' t exists.
    ''' </summary>
    Dim stop_flag As Integer = 0
    Dim t As Threading.Thread


    Public Sub start(ByVal ch As Integer)

        chno = ch
        stop_flag = 0
        t = New Threading.Thread(AddressOf send_thread)
        t.Start()

    End Sub

    Public Sub [stop]()

        stop_flag = 1
        t.Join()

    End Sub

    Private Sub send_thread()

		Dim msgb As Shdvr.TMSG_DEF = New Shdvr.TMSG_DEF
		Dim len, rc As Integer
		Dim ui4 As UInt32
		Dim ui2 As UInt16
        Dim sybt(3) As Byte
        Dim strbtf, strbtf1 As String
        Dim recvmsg, sendmsg As IntPtr
		Dim rlen As Integer

		rlen = 0
        ' Both 1024-byte buffers are allocated once and reused on every pass, and they are freed
        ' only after the loop ends.
        recvmsg = Marshal.AllocCoTaskMem(1024)
        sendmsg = Marshal.AllocCoTaskMem(1024)

		While stop_flag = 0


			' set_msg_head rebuilds the message in sendmsg on each pass, so items do not pile up.
			' It is stream 6, function 11, with a W argument of 1.
			len = Shdvr.set_msg_head(msgb, sendmsg, 1024, 6, 11, 1, sybt)
			' Item order builds L[3]{U4 1122, U4 3456, L[2]{L[2]{U4 1200, L[2]{A "CAR0001", U2
			' 1}}, L[2]{U4 1201, L[2]{A "RCP001", A "PRJ001"}}}}.
			len = Shdvr.add_msg_item(msgb, Shdvr.I_L, 3, IntPtr.Zero)
			ui4 = 1122
			len = Shdvr.add_msg_item(msgb, Shdvr.I_U4, 1, ui4)

			ui4 = 3456
			len = Shdvr.add_msg_item(msgb, Shdvr.I_U4, 1, ui4)

			len = Shdvr.add_msg_item(msgb, Shdvr.I_L, 2, IntPtr.Zero) ' // L[ 2 ] Specified Message ID

			len = Shdvr.add_msg_item(msgb, Shdvr.I_L, 2, IntPtr.Zero) ' // L[ 2 ] Specified Message ID

			ui4 = 1200
			len = Shdvr.add_msg_item(msgb, Shdvr.I_U4, 1, ui4)
			len = Shdvr.add_msg_item(msgb, Shdvr.I_L, 2, IntPtr.Zero)

			strbtf = "CAR0001"

			len = Shdvr.add_msg_item(msgb, Shdvr.I_A, 16, strbtf)

			ui2 = 1
			len = Shdvr.add_msg_item(msgb, Shdvr.I_U2, 1, ui2)
			len = Shdvr.add_msg_item(msgb, Shdvr.I_L, 2, IntPtr.Zero) ' // L[ 2 ] Specified Message ID

			ui4 = 1201
			len = Shdvr.add_msg_item(msgb, Shdvr.I_U4, 1, ui4)
			len = Shdvr.add_msg_item(msgb, Shdvr.I_L, 2, IntPtr.Zero) ' // L[ 2 ] Specified Message ID

			strbtf = "RCP001"
			len = Shdvr.add_msg_item(msgb, Shdvr.I_A, 16, strbtf)


			strbtf1 = "PRJ001"


			len = Shdvr.add_msg_item(msgb, Shdvr.I_A, 16, strbtf1)


			' len from the last add_msg_item is used as the message length, and rlen receives the
			' reply's length. The request is printed whatever the result, the reply only when rc
			' is 0.
			rc = Shdvr.SendRecv(chno, msgb.text, len, recvmsg, 32, rlen, IntPtr.Zero)
			msg_disp.disp_msg_detail(sendmsg, len, 1)

			If rc = 0 Then
				msg_disp.disp_msg_detail(recvmsg, rlen, 2)
            End If
			Threading.Thread.Sleep(1000)

        End While

        Marshal.FreeCoTaskMem(sendmsg)
        Marshal.FreeCoTaskMem(recvmsg)
	End Sub
End Class
