/*
 * Declares one custom window message number and user32 SendMessage overloads that differ only in
 * whether wParam and lParam are ints or pointers.
 */
using System;
using System.Runtime.InteropServices;
namespace PrinoRix
{
    public class wm_class
    {
        /// <summary>
        /// 3000 lies above WM_USER (0x400, which is 1024), so it does not collide with system
        /// message numbers.
        /// </summary>
        public const int WM_log  = 3000 + 0;
    }

    public class WinAPI
    {

        [DllImport("USER32.dll")]
        public static extern IntPtr SendMessage(IntPtr hWnd, int msg, int wp, int lp);
        
        [DllImport("USER32.dll")]
        public static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wp, int lp);
        
        [DllImport("USER32.dll")]
        public static extern IntPtr SendMessage(IntPtr hWnd, int msg, int wp, IntPtr lp);
        
        [DllImport("USER32.dll")]
        public static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wp, IntPtr lp);
    }
}
