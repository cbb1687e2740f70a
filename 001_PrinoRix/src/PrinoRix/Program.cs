/*
 * Starts the Windows Forms application on an STA thread with visual styles and runs formMain until
 * that window closes.
 */
using System;
using System.Windows.Forms;

namespace PrinoRix
{
    static class Program
    {
        /// <summary>
        /// アプリケーションのメイン エントリ ポイントです。
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new formMain());
        }
    }
}
