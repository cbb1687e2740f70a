''' <summary>
''' Holds the window message number under which msg_disp.OutText sends log text.
''' </summary>
Public Class wm_class

	Public Const WM_log As Integer = 3000

End Class
