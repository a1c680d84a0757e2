/*
 * Entry point that runs the main window's message loop until the window closes.
 */
using System;
using System.Windows.Forms;

namespace CsApp
{
    static class Program
    {
        /// <summary>
        /// The entry point.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.Run(new Form1());
        }
    }
}
