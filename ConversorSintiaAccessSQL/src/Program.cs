/*
 * Starts the Windows Forms message loop with frmPrincipal as the main form.
 */
using System;
using System.Windows.Forms;

namespace ConversorSintiaAccessSQL
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.Run(new frmPrincipal());
        }
    }
}
