/*
 * Runs the VelviRo window: turns on visual styles, then runs Form1 until it closes.
 */
using System;
using System.Windows.Forms;

namespace VelviRo
{
    internal static class Program
    {
        [STAThread]
        private static void Main()
        {
            Application.EnableVisualStyles();
            Application.Run(new CsWinFormsBlackApp.Form1());
        }
    }
}
