Imports System.Runtime.InteropServices


''' <summary>
''' Four overloads of the USER32 SendMessage export. They differ only in whether wParam and lParam
''' are declared as Integer or IntPtr, so callers can pass a pointer in either slot.
''' </summary>
Public Class WinAPI
    Declare Function SendMessage Lib "USER32.dll" Alias "SendMessage" _
             (ByVal hWnd As IntPtr, ByVal msg As Integer, _
             ByVal wp As Integer, ByVal lp As Integer) As IntPtr

    Declare Function SendMessage Lib "USER32.dll" Alias "SendMessage" _
             (ByVal hWnd As IntPtr, ByVal msg As Integer, _
             ByVal wp As IntPtr, ByVal lp As Integer) As IntPtr


    Declare Function SendMessage Lib "USER32.dll" Alias "SendMessage" _
    (ByVal hWnd As IntPtr, ByVal msg As Integer, _
    ByVal wp As Integer, ByVal lp As IntPtr) As IntPtr

    ''' <summary>
    ''' msg_disp.OutText uses this form, with the string pointer in wParam and IntPtr.Zero in
    ''' lParam.
    ''' </summary>
    Declare Function SendMessage Lib "USER32.dll" Alias "SendMessage" _
    (ByVal hWnd As IntPtr, ByVal msg As Integer, _
    ByVal wp As IntPtr, ByVal lp As IntPtr) As IntPtr

End Class
