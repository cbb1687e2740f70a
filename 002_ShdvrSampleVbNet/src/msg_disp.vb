Imports System.Runtime.InteropServices
Imports Prilavel

''' <summary>
''' Shared helpers that print a SECS-II style message to the main window's log as indented text, one
''' line per item, with nested lists closed by " &gt;" lines.
''' </summary>
Public Class msg_disp

    ''' <summary>
    ''' Window handle that every log fragment is sent to. It stays IntPtr.Zero until init_msg_disp
    ''' runs, so init_msg_disp must be called before any output.
    ''' </summary>
    Private Shared h_main As IntPtr

    ''' <summary>
    ''' Lock held for the whole of disp_msg_detail, so the header and item lines of one message stay
    ''' together even when several threads print at once, such as the send loop printing its request
    ''' and then its reply.
    ''' </summary>
    Public Shared syncObjectLog As New Object()


	''' <summary>
	''' Caches the main form's handle once, so later calls can reach the window without touching the
	''' form object.
	''' </summary>
	Public Shared Sub init_msg_disp()
        h_main = formMain.fm.Handle
    End Sub


	''' <summary>
	''' OutText fragments build up on one line and OutLog ends the line. For example, OutText("[S]
	''' ") followed by OutLog("") gives one finished line.
	''' </summary>
	Public Shared Sub OutLog(ByVal str As String)
        str = str + vbCrLf
        OutText(str)
    End Sub


	''' <summary>
	''' The text is copied into COM task memory as ANSI, using the system code page. SendMessage is
	''' synchronous and returns only after the window has handled WM_log, which is why the buffer
	''' can be freed on the next line. Posting the message instead would leave the receiver reading
	''' freed memory.
	''' </summary>
	Public Shared Sub OutText(ByVal str As String)
        Dim ptr As IntPtr = Marshal.StringToCoTaskMemAnsi(str)

        Call WinAPI.SendMessage(h_main, wm_class.WM_log, ptr, IntPtr.Zero)
        Marshal.FreeCoTaskMem(ptr)

    End Sub

	''' <summary>
	''' Six spaces plus two per nesting level. For example, n = 2 gives ten spaces, and zero or a
	''' negative n gives the base six.
	''' </summary>
	Private Shared Function make_indent(ByVal n As Integer) As String
        Dim str As String = "      "


        While n > 0
            str += "  "
            n -= 1
        End While

        Return str
    End Function

	''' <summary>
	''' L_n(level) holds how many items are still expected in the list open at depth level. Each
	''' finished item decrements it. At zero the list is closed: level drops by one (ByRef, so the
	''' caller's depth changes too) and " &gt;" is printed at the parent's indent. The recursion
	''' then counts the closed list as one item of its parent. Trace: L[2]{L[1]{U4}, U4}. After the
	''' first U4, L_n(2) goes 1→0, which closes the inner list at indent 1, and the recursion takes
	''' L_n(1) from 2 to 1. The second U4 then takes L_n(1) to 0 and closes the outer list at indent
	''' 0. Depth 0 is outside any list, so nothing is counted there.
	''' </summary>
	Public Shared Sub ck_level(ByRef level As Integer, ByVal L_n() As Integer)
        Dim indent As String

        If level <= 0 Then Return
        L_n(level) -= 1
        If L_n(level) <> 0 Then Return
        level -= 1

        indent = make_indent(level)
        OutText(indent)
        OutLog(" >")

        If level >= 1 Then
            ck_level(level, L_n)
        End If

    End Sub

	''' <summary>
	''' Prints one whole message. It reads the header, writes the direction and header line, then
	''' walks the items in order, sending each to its disp_ routine and tracking list depth in
	''' level_ctl and level_n until the items run out or an unknown code appears.
	''' </summary>
	Public Shared Sub disp_msg_detail(ByVal rmsg As IntPtr, ByVal msg_len As Integer, ByVal rs_flag As Integer)
        Dim i, rc, n, level_ctl, item_code, size, err As Integer
        ' Index k holds the remaining item count of the list open at depth k. It starts with 64
        ' slots and grows on demand when lists are nested deeper.
        Dim level_n(63) As Integer

        Dim msg_s As Integer = 0
        Dim msg_f As Integer = 0
        Dim sybt() As Byte = New Byte(3) {}
        Dim msg_w As Integer = 0


		Dim def As Shdvr.TMSG_DEF = New Shdvr.TMSG_DEF


		' get_msg_init has to come first, binding def to rmsg and its msg_len bytes. def is then
		' passed to every later Shdvr call on this message. The return codes are kept in rc but
		' not examined.
		rc = Shdvr.get_msg_init(def, rmsg, msg_len)
        rc = Shdvr.get_msg_head(def, msg_s, msg_f, msg_w, sybt)

		SyncLock syncObjectLog

			OutLog("")

			' 1 marks a sent message and any other value a received one. send_s6f11 passes 1 for
			' its request and 2 for the reply.
			If rs_flag = 1 Then
				OutText("[S] ")
			Else
				OutText("[R] ")
			End If

            ' For example, "S6F11 W=1 sybt=" followed by the four system bytes as two hex digits
            ' each with no separator, then the total length.
            OutText("S" + msg_s.ToString + "F" + msg_f.ToString + " W=" + msg_w.ToString + " sybt=")

            For i = 0 To 3
                OutText(sybt(i).ToString("X2"))
            Next

            OutText("  length=" + msg_len.ToString)
            OutLog("")


            err = 0
            level_ctl = 0
            item_code = 0
            size = 0

            ' Ends on EI_NO_MORE_ITEM or on an unrecognised item code.
            While err = 0

                ' Only the code of the next item is used here. The item's data is read afterwards
                ' by the matching disp_ routine.
                item_code = Shdvr.get_item_code_size(def, item_code, size, IntPtr.Zero)

				If item_code = Shdvr.EI_NO_MORE_ITEM Then
					If level_n(0) <> 0 Then OutLog(">")
					Exit While
				End If

				Select Case (item_code)

                    ' A list header is printed at the current depth. A non-empty list opens a new
                    ' depth whose count is its length, and it is only counted against its parent
                    ' when ck_level later closes it.
                    Case Shdvr.I_L
                        n = disp_L(def, level_ctl)
                        ' The array is doubled before index level_ctl + 1 is written. For example,
                        ' length 64 with level_ctl = 63 becomes length 128.
                        If level_ctl + 1 >= level_n.Length Then
                            ReDim Preserve level_n(level_n.Length * 2 - 1)
                        End If
                        If n > 0 Then
                            level_ctl += 1
                            level_n(level_ctl) = n
                        ElseIf n = 0 Then
                            If level_ctl <> 0 Then
                                level_n(level_ctl + 1) = n
                                ck_level(level_ctl, level_n)
                            End If
                        End If

                    ' Each scalar item counts as one item of the enclosing list. The ck_level call
                    ' may close that list and, through recursion, several outer ones.
                    Case Shdvr.I_B
                        disp_B(def, level_ctl)
                        ck_level(level_ctl, level_n)

                    Case Shdvr.I_A
                        disp_A(def, level_ctl)
                        ck_level(level_ctl, level_n)

                    Case Shdvr.I_J
                        disp_J(def, level_ctl)
                        ck_level(level_ctl, level_n)

                    Case Shdvr.I_BOOL
                        disp_BOOL(def, level_ctl)
                        ck_level(level_ctl, level_n)

                    Case Shdvr.I_I1
                        disp_I1(def, level_ctl)
                        ck_level(level_ctl, level_n)

                    Case Shdvr.I_I2
                        disp_I2(def, level_ctl)
                        ck_level(level_ctl, level_n)

                    Case Shdvr.I_I4
                        disp_I4(def, level_ctl)
                        ck_level(level_ctl, level_n)

                    Case Shdvr.I_I8
                        disp_I8(def, level_ctl)
                        ck_level(level_ctl, level_n)

                    Case Shdvr.I_U1
                        disp_U1(def, level_ctl)
                        ck_level(level_ctl, level_n)

                    Case Shdvr.I_U2
                        disp_U2(def, level_ctl)
                        ck_level(level_ctl, level_n)

                    Case Shdvr.I_U4
                        disp_U4(def, level_ctl)
                        ck_level(level_ctl, level_n)

                    Case Shdvr.I_U8
                        disp_U8(def, level_ctl)
                        ck_level(level_ctl, level_n)

                    Case Shdvr.I_F
                        disp_F4(def, level_ctl)
                        ck_level(level_ctl, level_n)

                    Case Shdvr.I_D
                        disp_F8(def, level_ctl)
                        ck_level(level_ctl, level_n)

                    ' Parsing stops at the first unknown format code, and the rest of the message
                    ' is not printed.
                    Case Else
                        OutLog(" ItemError " + item_code.ToString)
                        err = 1

                End Select
			End While

		End SyncLock

    End Sub

	''' <summary>
	''' Reads the element count of an L item; no data buffer is needed. An empty list is printed and
	''' closed on one line as " &lt;L 0&gt;". A non-empty list is left open for ck_level to close.
	''' </summary>
	Public Shared Function disp_L(ByRef mdef As Shdvr.TMSG_DEF, ByVal level As Integer) As Integer

		Dim n As Integer

		n = Shdvr.get_data_item(mdef, Shdvr.I_L, 1, IntPtr.Zero)

        OutText(make_indent(level))

        If n = 0 Then
            OutText(" <L " + n.ToString)
            OutLog(">")
        Else
            OutLog(" <L " + n.ToString)
        End If

        Return n

    End Function

	''' <summary>
	''' b(31) gives 32 byte slots, matching the 32 passed as the capacity. The return value n is the
	''' element count, printed in decimal with commas. For example, n = 3 with bytes 1, 2, 255 gives
	''' " &lt;B[3] = 1,2,255&gt;".
	''' </summary>
	Public Shared Sub disp_B(ByRef mdef As Shdvr.TMSG_DEF, ByVal level As Integer)

		Dim b(31) As Byte
		Dim n, i, m As Integer
		Dim str As String

		n = Shdvr.get_data_item(mdef, Shdvr.I_B, 32, b(0))

        OutText(make_indent(level))
        If n = 0 Then
            OutLog(" <B[0]>")
        ElseIf n > 0 Then
            str = " <B[" + n.ToString + "] = "
            m = n - 1
            For i = 0 To m
                If i > 0 Then
                    str += ","
                End If
                str += b(i).ToString
            Next
            OutLog(str + ">")
        Else
            OutLog("ITEM_B get error")
        End If

    End Sub

	''' <summary>
	''' Same pattern as disp_B, with each boolean printed as its byte value in decimal.
	''' </summary>
	Public Shared Sub disp_BOOL(ByRef mdef As Shdvr.TMSG_DEF, ByVal level As Integer)

		Dim b(31) As Byte
		Dim n, i, m As Integer
		Dim str As String

		n = Shdvr.get_data_item(mdef, Shdvr.I_BOOL, 32, b(0))

        OutText(make_indent(level))
        If n = 0 Then
            OutLog(" <BOOL[0]>")
        ElseIf n > 0 Then
            str = " <BOOL[" + n.ToString + "] = "
            m = n - 1
            For i = 0 To m
                If i > 0 Then
                    str += ","
                End If
                str += b(i).ToString
            Next
            OutLog(str + ">")
        Else
            OutLog("ITEM_BOOL get error")
        End If
    End Sub

	''' <summary>
	''' 1025 bytes are allocated, but only 1024 are offered to get_data_item. The spare byte leaves
	''' room for the terminator written at offset n, which PtrToStringAnsi needs. An embedded zero
	''' byte ends the string early, so it is padded with spaces back to n characters. For example,
	''' bytes A, B, 0, C with n = 4 print as "AB  ".
	''' </summary>
	Public Shared Sub disp_A(ByRef mdef As Shdvr.TMSG_DEF, ByVal level As Integer)
        Dim n As Integer
        Dim str As String
        Dim p As IntPtr = Marshal.AllocCoTaskMem(1024 + 1)


        n = Shdvr.get_data_item(mdef, Shdvr.I_A, 1024, p)

        OutText(make_indent(level))
        If n = 0 Then
            OutLog(" <A[0]>")
        ElseIf n > 0 Then
            Marshal.WriteByte(p, n, 0)
            str = Marshal.PtrToStringAnsi(p)
            While str.Length < n
                str += " "
            End While

            OutLog(" <A[" + n.ToString + "] = """ + str + """>")
        Else
            OutLog(" ITEM_A get error")
        End If
        Marshal.FreeCoTaskMem(p)

    End Sub

	''' <summary>
	''' Same buffer, terminator and padding handling as disp_A, applied to a J item.
	''' </summary>
	Public Shared Sub disp_J(ByRef mdef As Shdvr.TMSG_DEF, ByVal level As Integer)

		Dim n As Integer
		Dim str As String
		Dim p As IntPtr = Marshal.AllocCoTaskMem(1024 + 1)


		n = Shdvr.get_data_item(mdef, Shdvr.I_J, 1024, p)

        OutText(make_indent(level))
        If n = 0 Then
            OutLog(" <J[0]>")
        ElseIf n > 0 Then
            Marshal.WriteByte(p, n, 0)
            str = Marshal.PtrToStringAnsi(p)
            While str.Length < n
                str += " "
            End While
            OutLog(" <J[" + n.ToString + "] = """ + str + """>")
        Else
            OutLog(" ITEM_A get error")
        End If
        Marshal.FreeCoTaskMem(p)

    End Sub

	''' <summary>
	''' Each format gets a 32-element buffer of its own element width, and its values are printed
	''' with that type's ToString.
	''' </summary>
	Public Shared Sub disp_I1(ByRef mdef As Shdvr.TMSG_DEF, ByVal level As Integer)

		Dim b(31) As Byte
		Dim n, m, i As Integer
		Dim str As String

		n = Shdvr.get_data_item(mdef, Shdvr.I_I1, 32, b(0))

        OutText(make_indent(level))
        If n = 0 Then
            OutLog(" <I1[0]>")
        ElseIf n > 0 Then
            str = " <I1[" + n.ToString + "] = "
            m = n - 1
            For i = 0 To m
                If i > 0 Then
                    str += ","
                End If
                str += b(i).ToString
            Next
            OutLog(str + ">")
        Else
            OutLog("ITEM_I1 get error")
        End If

    End Sub


	''' <summary>
	''' A Short buffer, so each I2 element fills one slot.
	''' </summary>
	Public Shared Sub disp_I2(ByRef mdef As Shdvr.TMSG_DEF, ByVal Level As Integer)

		Dim b(31) As Short
		Dim n, m, i As Integer
		Dim str As String

		n = Shdvr.get_data_item(mdef, Shdvr.I_I2, 32, b(0))

        OutText(make_indent(Level))
        If n = 0 Then
            OutLog(" <I2[0]>")
        ElseIf n > 0 Then
            str = " <I2[" + n.ToString + "] = "
            m = n - 1
            For i = 0 To m
                If i > 0 Then
                    str += ","
                End If
                str += b(i).ToString
            Next
            OutLog(str + ">")
        Else
            OutLog("ITEM_I2 get error")
        End If

    End Sub


	''' <summary>
	''' Integer slots hold the four-byte I4 elements.
	''' </summary>
	Public Shared Sub disp_I4(ByRef mdef As Shdvr.TMSG_DEF, ByVal level As Integer)

		Dim b(31) As Integer
		Dim n, i, m As Integer
		Dim str As String

		n = Shdvr.get_data_item(mdef, Shdvr.I_I4, 32, b(0))

        OutText(make_indent(level))
        If n = 0 Then
            OutLog(" <I4[0]>")
        ElseIf n > 0 Then
            str = " <I4[" + n.ToString + "] = "
            m = n - 1
            For i = 0 To m
                If i > 0 Then
                    str += ","
                End If
                str += b(i).ToString
            Next
            OutLog(str + ">")
        Else
            OutLog("ITEM_I4 get error")
        End If

    End Sub


	''' <summary>
	''' Long slots hold the eight-byte I8 elements.
	''' </summary>
	Public Shared Sub disp_I8(ByRef mdef As Shdvr.TMSG_DEF, ByVal level As Integer)

		Dim b(31) As Long
		Dim n, i, m As Integer
		Dim str As String

		n = Shdvr.get_data_item(mdef, Shdvr.I_I8, 32, b(0))

        OutText(make_indent(level))
        If n = 0 Then
            OutLog(" <I8[0]>")
        ElseIf n > 0 Then
            str = " <I8[" + n.ToString + "] = "
            m = n - 1
            For i = 0 To m
                If i > 0 Then
                    str += ","
                End If
                str += b(i).ToString
            Next
            OutLog(str + ">")
        Else
            OutLog("ITEM_I8 get error")
        End If

    End Sub

	''' <summary>
	''' A Byte buffer like disp_B's, printed the same way.
	''' </summary>
	Public Shared Sub disp_U1(ByRef mdef As Shdvr.TMSG_DEF, ByVal level As Integer)

		Dim b(31) As Byte
		Dim n, i, m As Integer
		Dim str As String

		n = Shdvr.get_data_item(mdef, Shdvr.I_U1, 32, b(0))

        OutText(make_indent(level))
        If n = 0 Then
            OutLog(" <U1[0]>")
        ElseIf n > 0 Then
            str = " <U1[" + n.ToString + "] = "
            m = n - 1
            For i = 0 To m
                If i > 0 Then
                    str += ","
                End If
                str += b(i).ToString
            Next
            OutLog(str + ">")
        Else
            OutLog("ITEM_I1 get error")
        End If

    End Sub

	''' <summary>
	''' A UShort buffer for the two-byte unsigned elements.
	''' </summary>
	Public Shared Sub disp_U2(ByRef mdef As Shdvr.TMSG_DEF, ByVal level As Integer)

		Dim b(31) As UShort
        Dim n, i, m As Integer
        Dim str As String

        n = Shdvr.get_data_item(mdef, Shdvr.I_U2, 32, b(0))

        OutText(make_indent(level))
        If n = 0 Then
            OutLog(" <U2[0]>")
        ElseIf n > 0 Then
            str = " <U2[" + n.ToString + "] = "
            m = n - 1
            For i = 0 To m
                If i > 0 Then
                    str += ","
                End If
                str += b(i).ToString
            Next
            OutLog(str + ">")
        Else
            OutLog("ITEM_U2 get error")
        End If

    End Sub

	''' <summary>
	''' A UInt32 buffer for the four-byte unsigned elements.
	''' </summary>
	Public Shared Sub disp_U4(ByRef mdef As Shdvr.TMSG_DEF, ByVal level As Integer)
		Dim b(31) As UInt32

		Dim n, i, m As Integer
		Dim str As String

		n = Shdvr.get_data_item(mdef, Shdvr.I_U4, 32, b(0))

        OutText(make_indent(level))
        If n = 0 Then
            OutLog(" <U4[0]>")
        ElseIf n > 0 Then
            str = " <U4[" + n.ToString + "] = "
            m = n - 1
            For i = 0 To m
                If i > 0 Then
                    str += ","
                End If
                str += b(i).ToString
            Next
            OutLog(str + ">")
        Else
            OutLog("ITEM_U4 get error")
        End If

    End Sub

	''' <summary>
	''' A ULong buffer for the eight-byte unsigned elements.
	''' </summary>
	Public Shared Sub disp_U8(ByRef mdef As Shdvr.TMSG_DEF, ByVal level As Integer)

		Dim b(31) As ULong
        Dim n, i, m As Integer
        Dim str As String

        n = Shdvr.get_data_item(mdef, Shdvr.I_U8, 32, b(0))

        OutText(make_indent(level))
        If n = 0 Then
            OutLog(" <U8[0]>")
        ElseIf n > 0 Then
            str = " <U8[" + n.ToString + "] = "
            m = n - 1
            For i = 0 To m
                If i > 0 Then
                    str += ","
                End If
                str += b(i).ToString
            Next
            OutLog(str + ">")
        Else
            OutLog("ITEM_U8 get error")
        End If

    End Sub


    ''' <summary>
    ''' A Single buffer. Values are formatted with the current culture's ToString.
    ''' </summary>
    Public Shared Sub disp_F4(ByRef mdef As Shdvr.TMSG_DEF, ByVal level As Integer)

        Dim b(31) As Single
        Dim n, i, m As Integer
        Dim str As String

        n = Shdvr.get_data_item(mdef, Shdvr.I_F, 32, b(0))

        OutText(make_indent(level))
        If n = 0 Then
            OutLog(" <F4[0]>")
        ElseIf n > 0 Then
            str = " <F4[" + n.ToString + "] = "
            m = n - 1
            For i = 0 To m
                If i > 0 Then
                    str += ","
                End If
                str += b(i).ToString
            Next
            OutLog(str + ">")
        Else
            OutLog("ITEM_F4 get error")
        End If

    End Sub

    ''' <summary>
    ''' A Double buffer, formatted the same way as disp_F4.
    ''' </summary>
    Public Shared Sub disp_F8(ByRef mdef As Shdvr.TMSG_DEF, ByVal level As Integer)

        Dim b(31) As Double
        Dim n, i, m As Integer
        Dim str As String

        n = Shdvr.get_data_item(mdef, Shdvr.I_D, 32, b(0))

        OutText(make_indent(level))
        If n = 0 Then
            OutLog(" <F8[0]>")
        ElseIf n > 0 Then
            str = " <F8[" + n.ToString + "] = "
            m = n - 1
            For i = 0 To m
                If i > 0 Then
                    str += ","
                End If
                str += b(i).ToString
            Next
            OutLog(str + ">")
        Else
            OutLog("ITEM_F8 get error")
        End If

    End Sub


End Class
