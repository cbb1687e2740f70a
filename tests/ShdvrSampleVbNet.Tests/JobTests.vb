Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports Prilavel

''' <summary>The jobs of the form over two channels joined to each other, behind the licence check.</summary>
Public Class JobTests

    ''' <summary>
    ''' Clicks button on the selected channel: the request goes out, is answered with tree by the
    ''' other channel's poll thread, which logs both, and the reply has the request's system bytes.
    ''' </summary>
    Private Shared Sub SendsAndIsAnswered(ByVal rig As Rig, ByVal button As String, ByVal request As String, ByVal reply As String, ByVal tree As String)
        ' The click goes out on whatever channel Rig.Channel last selected, so the caller picks
        ' the side.
        rig.Click(button)
        ' The request header must be unique in the log. Its sybt is the eight characters after
        ' "sybt=", and the reply and its copies are matched on it.
        Dim sybt As String = Regex.Match(rig.Message("[S] " & request & " W=1"), "sybt=(\w{8})").Groups(1).Value
        ' A send on an open channel carries non-zero system bytes, unlike the unopened S8F1 send
        ' in FormTests, which logs 00000000.
        Assert.NotEqual("00000000", sybt)
        ' The reply must be received with W=0 and the same sybt, with its flattened items ending
        ' the line, e.g. " : <B[1] = 0>". For S8F0 the tree is empty, so the line just ends in " :
        ' ".
        Assert.EndsWith(" : " & tree, rig.Message("[R] " & reply & " W=0 sybt=" & sybt))
        ' The other side's send of the reply is logged by its poll thread, so it is awaited rather
        ' than read at once.
        Assert.True(Rig.WaitFor(Function() rig.Messages().Any(Function(m) m(0).StartsWith("[S] " & reply & " W=0 sybt=" & sybt))))
        ' Message asserts that exactly one received copy of the request with this sybt is in the
        ' log. Its value is not needed.
        rig.Message("[R] " & request & " W=1 sybt=" & sybt)
    End Sub

    ''' <summary>The event report that both S6F11 senders build: a data ID, an event ID and two reports.</summary>
    Const S6F11Tree As String = " : <L 3 <U4\[1\] = 1122> <U4\[1\] = 3456> <L 2 <L 2 <U4\[1\] = 1200> <L 2 <A\[16\] = ""CAR0001 *""> <U2\[1\] = 1> > > " _
        & "<L 2 <U4\[1\] = 1201> <L 2 <A\[16\] = ""RCP001 *""> <A\[16\] = ""PRJ001 *""> > > > >$"

    <Fact>
    Public Sub Open_BothEndsGetSelected_StatusAndIndicatorShowIt()
        Using rig As New Rig()
            rig.StartBehindLicence()
            ' Channel 2 opens before channel 1, so its open line comes first.
            rig.OpenBoth()
            Assert.Contains(" * CH-2 open result=0" & vbCrLf & " * CH-1 open result=0" & vbCrLf, rig.Log)
            ' poll_tab is indexed by channel number, and each open channel gets its own poll_msg.
            Assert.NotNull(rig.Field(Of formMain.poll_msg())("poll_tab")(1))
            Assert.NotNull(rig.Field(Of formMain.poll_msg())("poll_tab")(2))
            ' Channel 1 reports status 3, logged as selected. The indicator turns lime only when
            ' the timer runs, hence the wait.
            rig.Click("btnStatus")
            Assert.EndsWith(" * CH-1 status = 3" & vbCrLf & "    HSMS selected" & vbCrLf, rig.Log)
            Assert.True(Rig.WaitFor(Function() rig.Field(Of Button)("btnChStatus").BackColor = Color.Lime))

            ' Channel 3 is absent from comm.def and never opened, so it reports 0 and the
            ' indicator turns black.
            rig.Channel = 3
            rig.Click("btnStatus")
            Assert.EndsWith(" * CH-3 status = 0" & vbCrLf & "    HSMS not selected" & vbCrLf, rig.Log)
            Assert.True(Rig.WaitFor(Function() rig.Field(Of Button)("btnChStatus").BackColor = Color.Black))

            ' Channel 5, absent from comm.def, opens with result 2 rather than 0.
            rig.Channel = 5
            rig.Click("btnOpen")
            Assert.Contains(" * CH-5 open result=2" & vbCrLf, rig.Log)

            ' Opening a channel again ends the poll thread it had.
            rig.Channel = 1
            ' The first poll object is kept so the test can show that reopening stops its thread
            ' and replaces the slot.
            Dim first As formMain.poll_msg = rig.Field(Of formMain.poll_msg())("poll_tab")(1)
            rig.Click("btnOpen")
            Assert.Contains(" * CH-1 open result=6" & vbCrLf, rig.Log)
            Assert.False(first.t.IsAlive)
            Assert.NotSame(first, rig.Field(Of formMain.poll_msg())("poll_tab")(1))
        End Using
    End Sub

    <Fact>
    Public Sub HostSide_EveryRequestOnCh1_IsAnsweredByCh2()
        Using rig As New Rig()
            rig.StartBehindLicence()
            rig.OpenBoth()
            ' Host-side requests go out on channel 1. Each expected tree is what channel 2's poll
            ' thread answers, e.g. S1F13 gets byte 0 with MODEL1 and SOFTR1.
            SendsAndIsAnswered(rig, "btnHS1F13", "S1F13", "S1F14", "<L 2 <B[1] = 0> <L 2 <A[6] = ""MODEL1""> <A[6] = ""SOFTR1""> > >")
            SendsAndIsAnswered(rig, "btnS1F15", "S1F15", "S1F16", "<B[1] = 0>")
            SendsAndIsAnswered(rig, "btnS1F17", "S1F17", "S1F18", "<B[1] = 0>")
            SendsAndIsAnswered(rig, "btnS2F31", "S2F31", "S2F32", "<B[1] = 0>")
            SendsAndIsAnswered(rig, "btnS3F17", "S3F17", "S3F18", "<L 2 <U1[1] = 0> <L 0> >")
            SendsAndIsAnswered(rig, "btnS2F41", "S2F41", "S2F42", "<L 2 <B[1] = 0> <L 0> >")
            SendsAndIsAnswered(rig, "btnS8F1", "S8F1", "S8F0", "")
            ' Seven requests give exactly seven "-> send ei=0" lines.
            Assert.Equal(7, Regex.Matches(rig.Log, "          -> send ei=0" & vbCrLf).Count)
        End Using
    End Sub

    <Fact>
    Public Sub EquipmentSide_EveryRequestOnCh2_IsAnsweredByCh1()
        Using rig As New Rig()
            rig.StartBehindLicence()
            rig.OpenBoth()
            ' Channel 2 sends as the equipment side, and channel 1's poll thread answers.
            rig.Channel = 2
            ' The equipment-side S1F13 is answered with an empty list, unlike the host-side reply.
            SendsAndIsAnswered(rig, "btnES1F13", "S1F13", "S1F14", "<L 2 <B[1] = 0> <L 0> >")
            SendsAndIsAnswered(rig, "btnS5F1", "S5F1", "S5F2", "<B[1] = 0>")
            SendsAndIsAnswered(rig, "btnS6F11", "S6F11", "S6F12", "<B[1] = 0>")
            ' The sent tree is matched as a pattern because its A items are padded to 16
            ' characters.
            Assert.Matches(S6F11Tree, rig.Message("[S] S6F11"))
        End Using
    End Sub

    <Fact>
    Public Sub ContinuousS6F11_SendsAboutOnceASecond_UntilStopped()
        Using rig As New Rig()
            rig.StartBehindLicence()
            rig.OpenBoth()
            rig.Channel = 2
            Dim clock As Stopwatch = Stopwatch.StartNew()
            rig.Click("btnS6F11Cont")
            Assert.True(rig.Field(Of Button)("btnS6F11Stop").Enabled)
            ' Three replies about a second apart take roughly two seconds or more, hence the 1800
            ' ms floor. 5000 ms allows for slow runs.
            Assert.True(Rig.WaitFor(Function() rig.Messages().Where(Function(m) m(0).StartsWith("[R] S6F12 W=0")).Count() >= 3))
            Assert.InRange(clock.ElapsedMilliseconds, 1800, 5000)

            rig.Click("btnS6F11Stop")
            Assert.False(rig.Field(Of Button)("btnS6F11Stop").Enabled)
            Assert.True(rig.Field(Of Button)("btnS6F11Cont").Enabled)
            ' ToList fixes the set of sends before WaitFor runs more messages and the log grows.
            For Each m In rig.Messages().Where(Function(x) x(0).StartsWith("[S] S6F11 W=1")).ToList()
                ' Each send's reply is found by its sybt: "sybt=0000000A" gives "[R] S6F12 W=0
                ' sybt=0000000A".
                Dim reply As String = "[R] S6F12 W=0 " & Regex.Match(m(0), "sybt=\w{8}").Value
                Assert.True(Rig.WaitFor(Function() rig.Log.Contains(reply)))
                ' Message also asserts that exactly one reply exists for this send.
                rig.Message(reply)
                Assert.Matches(S6F11Tree, rig.Message(m(0)))
            Next

            ' On a channel not open every send fails at once, and still goes about once a second.
            rig.Click("btnErase")
            ' After erasing, Messages sees only the sends on the unopened channel.
            rig.Channel = 3
            rig.Click("btnS6F11Cont")
            ' A condition that never holds makes WaitFor just run the form's messages for 3000 ms.
            Rig.WaitFor(Function() False, 3000)
            rig.Click("btnS6F11Stop")
            ' Three seconds of failing sends still give only 2 to 5, so failures keep the
            ' one-second pace. Every message is a send, since nothing answers.
            Assert.True(Rig.WaitFor(Function() rig.Messages().Count >= 2))
            Assert.InRange(rig.Messages().Count, 2, 5)
            Assert.All(rig.Messages(), Sub(m) Assert.StartsWith("[S] S6F11 W=1", m(0)))
        End Using
    End Sub

    <Fact>
    Public Sub Close_EndsTheChannelsPollAndTheSender_AndTheOtherEndDropsOut()
        Using rig As New Rig()
            rig.StartBehindLicence()
            rig.OpenBoth()
            ' OpenBoth left channel 1 selected, so the sender and Close act on channel 1.
            rig.Click("btnS6F11Cont")
            rig.Click("btnClose")
            ' Close empties channel 1's poll slot and drops the S6F11 sender object.
            Assert.Contains(" * CH-1 close result=0" & vbCrLf, rig.Log)
            Assert.Null(rig.Field(Of formMain.poll_msg())("poll_tab")(1))
            Assert.Null(rig.Field(Of send_s6f11)("s6f11_class"))
            ' Stop still re-enables the continuous button after the sender is gone.
            rig.Click("btnS6F11Stop")
            Assert.True(rig.Field(Of Button)("btnS6F11Cont").Enabled)
            ' Channel 1 reads 0 at once. Channel 2 leaves status 3 only once it notices its peer
            ' is gone, hence the wait.
            Assert.Equal(0, Shdvr.GetStatus(1))
            Assert.True(Rig.WaitFor(Function() Shdvr.GetStatus(2) <> 3))
        End Using
    End Sub

    <Fact>
    Public Sub Terminate_EndsEveryPoll_AndClosingTheFormTerminatesToo()
        Using rig As New Rig()
            rig.StartBehindLicence()
            rig.OpenBoth()
            rig.Click("btnS6F11Cont")
            ' Terminate, even with a sender running, logs OK, empties every poll slot, blacks the
            ' indicator and re-enables Start.
            rig.Click("btnTerminate")
            Assert.EndsWith(" * Driver Termination OK" & vbCrLf, rig.Log)
            Assert.All(rig.Field(Of formMain.poll_msg())("poll_tab"), Sub(p) Assert.Null(p))
            Assert.Equal(Color.Black, rig.Field(Of Button)("btnChStatus").BackColor)
            Assert.True(rig.Field(Of Button)("btnStart").Enabled)
            Assert.Equal(0, Shdvr.GetStatus(2))

            ' The form can be started again after Terminate, with the sender button enabled.
            rig.StartBehindLicence()
            Assert.True(rig.Field(Of Button)("btnS6F11Cont").Enabled)
            rig.OpenBoth()
            ' Closing the form does the same teardown. Close also disposes the shown form, so
            ' Rig's Dispose then skips Terminate.
            rig.Form.Close()
            Assert.All(rig.Field(Of formMain.poll_msg())("poll_tab"), Sub(p) Assert.Null(p))
            Assert.Equal(0, Shdvr.GetStatus(2))
        End Using
    End Sub

    <Fact>
    Public Sub ProductInfo_NamesTheChannelsOfCommDef()
        Using rig As New Rig()
            ' Start fails for want of a licence, yet product info still works. The pattern ties
            ' the info block to the end of the log, followed by a blank line.
            rig.Click("btnStart")
            rig.Click("btnGetSN")
            Assert.Matches(vbCrLf & "\*----- 製品情報 -----" & vbCrLf & ".*comm.def, channels 1 2" & vbCrLf & vbCrLf & "$", rig.Log)
        End Using
    End Sub

    <Fact>
    Public Sub Log_PastItsLimit_DropsTheOldest500_AndKeepsTheNewestInTheTextBox()
        Using rig As New Rig()
            For i As Integer = 1 To 3001
                rig.Form.OutLog("line " & i)
            Next
            Dim lines As List(Of String) = formMain.LogList.Items.Cast(Of String)().ToList()
            Assert.Equal(2501, lines.Count)
            Assert.Equal("line 501" & vbCrLf, lines(0))
            ' The text box holds exactly the kept lines joined, so dropping trims the text too.
            Assert.Equal(String.Concat(lines), rig.Log)
            Assert.EndsWith("line 3001" & vbCrLf, rig.Log)
        End Using
    End Sub

    <Fact>
    Public Sub S1F13_WithABodyOtherThanAnEmptyListOrAListOfTwo_IsDenied()
        Using rig As New Rig()
            rig.StartBehindLicence()
            rig.OpenBoth()
            Dim msg As New Shdvr.TMSG_DEF
            ' 64-byte send and receive buffers, freed once SendRecv returns.
            Dim sbuf As IntPtr = Marshal.AllocCoTaskMem(64), rbuf As IntPtr = Marshal.AllocCoTaskMem(64)
            Dim rlen As Integer = 0
            ' add_msg_item returns the message length so far, so the last len is what is sent. The
            ' body is a one-item list holding "EQ1000".
            Shdvr.set_msg_head(msg, sbuf, 64, 1, 13, 1, New Byte(3) {})
            Dim len As Integer = Shdvr.add_msg_item(msg, Shdvr.I_L, 1, IntPtr.Zero)
            len = Shdvr.add_msg_item(msg, Shdvr.I_A, 6, "EQ1000")
            ' SendRecv returns 0 because the request is answered. The denial shows only in the
            ' reply's content.
            Assert.Equal(0, Shdvr.SendRecv(1, sbuf, len, rbuf, 64, rlen, IntPtr.Zero))
            Marshal.FreeCoTaskMem(sbuf)
            Marshal.FreeCoTaskMem(rbuf)
            ' The reply, logged by channel 2's poll thread, must carry B[1] = 1 with an empty
            ' list, against B[1] = 0 for the accepted bodies above.
            Assert.True(Rig.WaitFor(Function() rig.Log.Contains("[S] S1F14") AndAlso rig.Message("[S] S1F14").EndsWith(" : <L 2 <B[1] = 1> <L 0> >")))
        End Using
    End Sub

    <Fact>
    Public Sub Request_NobodyAnswers_EndsInT3Timeout()
        Using rig As New Rig()
            rig.StartBehindLicence()
            ' Channel 2 is opened through the driver, not the form, so no poll thread answers on
            ' it.
            Assert.Equal(0, Shdvr.Open(2))     ' no poll thread answers on this end
            rig.Click("btnOpen")
            Assert.True(Rig.WaitFor(Function() Shdvr.GetStatus(1) = 3))
            rig.Click("btnS1F15")
            ' The S1F15 send ends with ei=13, and no S1F16 is ever received.
            Assert.Contains(vbCrLf & "          -> send ei=13" & vbCrLf, rig.Log)
            Assert.DoesNotContain(rig.Messages(), Function(m) m(0).StartsWith("[R] S1F16"))
        End Using
    End Sub
End Class
