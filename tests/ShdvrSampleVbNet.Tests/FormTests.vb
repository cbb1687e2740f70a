Imports System.IO
Imports System.Threading

Public Class FormTests

    <Fact>
    Public Sub FormOpens_LogsLines_AndEraseEmptiesTheLog()
        Using rig As New Rig()
            ' A new form stores itself in the shared fm field. It starts with Start enabled and
            ' the host group disabled.
            Assert.Same(rig.Form, formMain.fm)
            Assert.True(rig.Field(Of Button)("btnStart").Enabled)
            Assert.False(rig.Field(Of GroupBox)("grbHost").Enabled)
            rig.Form.OutLog("first")
            rig.Form.OutLog("second")
            ' Each OutLog call appends its text plus CRLF, so two calls give "first", CRLF,
            ' "second", CRLF.
            Assert.Equal("first" & vbCrLf & "second" & vbCrLf, rig.Log)

            ' Erase empties both the text box and the shared LogList that holds the same lines.
            rig.Click("btnErase")
            Assert.Equal("", rig.Log)
            Assert.Empty(formMain.LogList.Items)
        End Using
    End Sub

    <Fact>
    Public Sub MsgDispOutLog_FromAWorkerThread_ReachesTheLogOnTheWindowsThreadOnly_AfterTheLineBefore()
        Using rig As New Rig()
            Dim writers As New List(Of Thread)
            ' Records the thread behind every change of the log text box, so the last assertion
            ' can show which thread wrote each line.
            AddHandler rig.Field(Of TextBox)("txtLog").TextChanged, Sub(s, e) writers.Add(Thread.CurrentThread)
            msg_disp.OutLog("from the test")
            ' The worker's line shows up only after WaitFor runs the form's messages, because the
            ' text box must change on the test thread alone.
            Dim worker As New Thread(Sub() msg_disp.OutLog("from a worker"))
            worker.Start()
            worker.Join()
            Assert.True(Rig.WaitFor(Function() rig.Log = "from the test" & vbCrLf & "from a worker" & vbCrLf))
            ' Distinct over the recorded threads must be just the test thread, for the direct line
            ' and for the worker's.
            Assert.Equal({Thread.CurrentThread}, writers.Distinct())
        End Using
    End Sub

    <Fact>
    Public Sub Start_WithoutCommDef_IsAnError_WithTheShippedOne_IsRefusedForWantOfALicence()
        ' commDef:=False leaves the working folder without comm.def, so the first Start logs " !
        ' Start error".
        Using rig As New Rig(commDef:=False)
            rig.Click("btnStart")
            Assert.Equal(" ! Start error" & vbCrLf, rig.Log)

            ' Copies the comm.def shipped beside the test assembly into the working folder. Start
            ' still fails, now for want of a licence, and leaves Start enabled.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "comm.def"), "comm.def")
            rig.Click("btnStart")
            Assert.Equal(" ! Start error" & vbCrLf & " ! Start error" & vbCrLf, rig.Log)
            Assert.True(rig.Field(Of Button)("btnStart").Enabled)
            ' Product info still reads the copied comm.def and names channels 1 and 2.
            rig.Click("btnGetSN")
            Assert.Contains("comm.def, channels 1 2", rig.Log)
        End Using
    End Sub

    <Fact>
    Public Sub S8F1_OnAChannelNotOpen_LogsEi2_AndTheSentTreeOfEveryFormat()
        Using rig As New Rig()
            ' The channel is never opened, so the send fails with ei=2, but the sent tree is still
            ' logged.
            rig.StartBehindLicence()
            rig.Click("btnS8F1")
            Assert.Contains(vbCrLf & "          -> send ei=2" & vbCrLf, rig.Log)
            ' The cut A and J texts are left unasserted.
            Assert.Matches("^\[S\] S8F1 W=1 sybt=00000000  length=\d+ : <L 6 <L 2 <A\[32\] = "".*""> <J\[32\] = "".*""> > " _
                & "<L 4 <B\[4\] = 1,2,3,4> <BOOL\[4\] = 1,0,1,0> <I1\[4\] = 1,2,3,4> <U1\[4\] = 4,5,6,7> > " _
                & "<L 2 <I2\[4\] = 1,2,3,4> <U2\[4\] = 4,5,6,7> > <L 2 <I4\[4\] = 1,2,3,4> <U4\[4\] = 4,5,6,7> > " _
                & "<L 2 <I8\[4\] = 1,2,3,4> <U8\[4\] = 4,5,6,7> > <L 2 <F4\[4\] = 1.1,2.2,3.3,4.4> <F8\[4\] = 4.4,5.5,6.6,7.7> > >$",
                rig.Message("[S] S8F1"))

            ' Every list is closed at the depth it was opened at.
            Dim opened As New Stack(Of Integer)
            ' Skip(1) drops the header line. Each remaining line's leading spaces give its depth.
            For Each line As String In rig.Messages().Single().Skip(1)
                Dim indent As Integer = line.Length - line.TrimStart().Length
                ' A list that does not close on its own line pushes its depth, and a lone ">" must
                ' pop the same depth. For example, an "<L 2" at 6 spaces is closed by a ">" at 6
                ' spaces.
                If line.Trim().StartsWith("<L ") AndAlso Not line.EndsWith(">") Then
                    opened.Push(indent)
                ElseIf line.Trim() = ">" Then
                    Assert.Equal(opened.Pop(), indent)
                End If
            Next
            ' An empty stack at the end means no list was left open.
            Assert.Empty(opened)
        End Using
    End Sub
End Class
