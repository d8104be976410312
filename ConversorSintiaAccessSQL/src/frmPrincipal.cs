/*
 * Lets the user choose two database paths and an Access format, then hands them to the shared
 * Sistema instance's PasarTablas, personal path before internos path. The duplicate-skipping
 * button first sets OMITIRMENSAJE.
 */
using System;
using System.Windows.Forms;

namespace ConversorSintiaAccessSQL
{
    public partial class frmPrincipal
    {
        private void Button2_Click(System.Object sender, System.EventArgs e)
        {
            // Cleared first so that a cancelled dialog leaves FileName empty and blanks the text
            // box instead of keeping an earlier path.
            OpenFileDialog1.FileName = "";
            OpenFileDialog1.ShowDialog();
            txtRutaInternos.Text = OpenFileDialog1.FileName;
        }

        private void Button3_Click(System.Object sender, System.EventArgs e)
        {
            OpenFileDialog1.FileName = "";
            OpenFileDialog1.ShowDialog();
            txtRutaPersonal.Text = OpenFileDialog1.FileName;
        }

        private void btnCargar_Click(System.Object sender, System.EventArgs e)
        {
            // Index 0 is "Access 2003" and passes false; any other index, including -1, passes
            // true.
            if (cmbAccess.SelectedIndex == 0)
            {
                Sistema.getInstancia.PasarTablas(txtRutaPersonal.Text, txtRutaInternos.Text, false);
            }
            else
            {
                Sistema.getInstancia.PasarTablas(txtRutaPersonal.Text, txtRutaInternos.Text, true);
            }
        }

        private void frmPrincipal_Load(System.Object sender, System.EventArgs e)
        {
            cmbAccess.SelectedIndex = 0;
        }

        private void btnCargarYOMITEDUPLICADOS_Click(System.Object sender, System.EventArgs e)
        {
            // Never set back to false here, so it stays true for later clicks of btnCargar.
            Sistema.getInstancia.OMITIRMENSAJE = true;
            if (cmbAccess.SelectedIndex == 0)
            {
                Sistema.getInstancia.PasarTablas(txtRutaPersonal.Text, txtRutaInternos.Text, false);
            }
            else
            {
                Sistema.getInstancia.PasarTablas(txtRutaPersonal.Text, txtRutaInternos.Text, true);
            }
        }

        public frmPrincipal()
        {
            // Wired here because the designer code hooks up only the button Click events, through
            // its property setters.
            Load += frmPrincipal_Load;
            InitializeComponent();
        }
    }
}
