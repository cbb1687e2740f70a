Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' The main form, open in a working folder of its own whose comm.def joins channel 1 (active) to
''' channel 2 (passive) on this project's port; Dispose terminates the driver as the Terminate
''' button does, which ends every poll and sender thread.
''' </summary>
Public NotInheritable Class Rig
    Implements IDisposable

    Const Members As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    Public ReadOnly Form As formMain
    ReadOnly home As String = Environment.CurrentDirectory
    ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "shdvrvb-" & Guid.NewGuid().ToString("N"))

    Public Sub New(Optional ByVal commDef As Boolean = True)
        Directory.CreateDirectory(dir)
        If commDef Then
            File.WriteAllText(Path.Combine(dir, "comm.def"),
                "# test channels" & vbLf & "1 active 127.0.0.1 15201 3" & vbLf & "2 passive 127.0.0.1 15201 3" & vbLf)
        End If
        Environment.CurrentDirectory = dir
        Form = New formMain()
        Form.Show()
    End Sub

    Public Function Invoke(ByVal method As String, ByVal ParamArray args() As Object) As Object
        Return GetType(formMain).GetMethod(method, Members).Invoke(Form, args)
    End Function

    ''' <summary>Runs a button's Click handler, as a click would.</summary>
    Public Sub Click(ByVal button As String)
        Invoke(button & "_Click", Form, EventArgs.Empty)
    End Sub

    ''' <summary>A member of the form: the controls (WithEvents) are properties, the rest fields.</summary>
    Public Function Field(Of T)(ByVal name As String) As T
        Dim p As PropertyInfo = GetType(formMain).GetProperty(name, Members)
        If p IsNot Nothing Then Return DirectCast(p.GetValue(Form), T)
        Return DirectCast(GetType(formMain).GetField(name, Members).GetValue(Form), T)
    End Function

    Public ReadOnly Property Log As String
        Get
            Return Field(Of TextBox)("txtLog").Text
        End Get
    End Property

    Public WriteOnly Property Channel As Integer
        Set(ByVal value As Integer)
            Field(Of ComboBox)("cbChanel").SelectedIndex = value - 1
        End Set
    End Property

    ''' <summary>
    ''' Start is refused (the driver stand-in holds no licence); this puts the form where a
    ''' successful Start leaves it.
    ''' </summary>
    Public Sub StartBehindLicence()
        Click("btnStart")
        Invoke("btnControl", True)
        Field(Of System.Windows.Forms.Timer)("timer1").Enabled = True
    End Sub

    Public Sub OpenBoth()
        Channel = 2
        Click("btnOpen")
        Channel = 1
        Click("btnOpen")
        Assert.True(WaitFor(Function() Prilavel.Shdvr.GetStatus(1) = 3 AndAlso Prilavel.Shdvr.GetStatus(2) = 3))
    End Sub

    ''' <summary>
    ''' Waits until cond holds or the time is up, running the form's messages meanwhile as a live
    ''' window does: its timer, and the log text that other threads send it, taken between two
    ''' messages that msg_disp shows, so that the log holds whole messages.
    ''' </summary>
    Public Shared Function WaitFor(ByVal cond As Func(Of Boolean), Optional ByVal ms As Integer = 10000) As Boolean
        Dim clock As Stopwatch = Stopwatch.StartNew()
        While Not cond()
            If clock.ElapsedMilliseconds > ms Then Return False
            SyncLock msg_disp.syncObjectLog
                Application.DoEvents()
            End SyncLock
            Thread.Sleep(20)
        End While
        Return True
    End Function

    ''' <summary>
    ''' The messages in the log, each as its header line and its item lines. A handler's "-> send"
    ''' line, indented as an item is, is left out.
    ''' </summary>
    Public Function Messages() As List(Of List(Of String))
        Dim list As New List(Of List(Of String))
        Dim open As List(Of String) = Nothing
        Dim text As String = Regex.Replace(Log, "          -> send ei=-?\d+" & vbCrLf, "")
        For Each line As String In text.Split({vbCrLf}, StringSplitOptions.None)
            If line.StartsWith("[S] ") OrElse line.StartsWith("[R] ") Then
                open = New List(Of String) From {line}
                list.Add(open)
            ElseIf open IsNot Nothing AndAlso line.StartsWith("      ") Then
                open.Add(line)
            Else
                open = Nothing
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' The one message whose header starts with head, as its header, " : " and its items one after
    ''' another: "[R] S1F14 W=0 sybt=00000001  length=13 : &lt;B[1] = 0&gt;".
    ''' </summary>
    Public Function Message(ByVal head As String) As String
        Dim lines As List(Of String) = Assert.Single(Messages(), Function(m) m(0).StartsWith(head))
        Return lines(0) & " : " & String.Join(" ", lines.Skip(1).Select(Function(l) l.Trim()))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Form.IsDisposed Then Click("btnTerminate")
        Form.Close()
        Form.Dispose()
        Environment.CurrentDirectory = home
        Directory.Delete(dir, True)
    End Sub
End Class
