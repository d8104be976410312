using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace ConversorSintiaAccessSQL
{
    [global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    public partial class frmPrincipal : Form
    {
        private System.ComponentModel.IContainer components;

        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        // Required by the Windows Form Designer
        private System.Windows.Forms.Label _Label1;
        private System.Windows.Forms.Label _Label2;
        private System.Windows.Forms.TextBox _txtRutaInternos;
        private System.Windows.Forms.TextBox _txtRutaPersonal;
        private System.Windows.Forms.Button _btnCargar;
        private System.Windows.Forms.Button _Button2;
        private System.Windows.Forms.Button _Button3;
        private System.Windows.Forms.OpenFileDialog _OpenFileDialog1;
        private System.Windows.Forms.ComboBox _cmbAccess;
        private System.Windows.Forms.Button _btnCargarYOMITEDUPLICADOS;
        // NOTE: The following procedure is required by the Windows Form Designer
        // It can be modified using the Windows Form Designer.  
        // Do not modify it using the code editor.
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.Label1 = new System.Windows.Forms.Label();
            this.Label2 = new System.Windows.Forms.Label();
            this.txtRutaInternos = new System.Windows.Forms.TextBox();
            this.txtRutaPersonal = new System.Windows.Forms.TextBox();
            this.btnCargar = new System.Windows.Forms.Button();
            this.Button2 = new System.Windows.Forms.Button();
            this.Button3 = new System.Windows.Forms.Button();
            this.OpenFileDialog1 = new System.Windows.Forms.OpenFileDialog();
            this.cmbAccess = new System.Windows.Forms.ComboBox();
            this.btnCargarYOMITEDUPLICADOS = new System.Windows.Forms.Button();
            this.SuspendLayout();
            //
            //Label1
            //
            this.Label1.AutoSize = true;
            this.Label1.Location = new System.Drawing.Point(9, 30);
            this.Label1.Name = "Label1";
            this.Label1.Size = new System.Drawing.Size(94, 13);
            this.Label1.TabIndex = 0;
            this.Label1.Text = "Ruta Internos.mdb";
            //
            //Label2
            //
            this.Label2.AutoSize = true;
            this.Label2.Location = new System.Drawing.Point(9, 96);
            this.Label2.Name = "Label2";
            this.Label2.Size = new System.Drawing.Size(97, 13);
            this.Label2.TabIndex = 1;
            this.Label2.Text = "Ruta Personal.mdb";
            //
            //txtRutaInternos
            //
            this.txtRutaInternos.Location = new System.Drawing.Point(12, 46);
            this.txtRutaInternos.Name = "txtRutaInternos";
            this.txtRutaInternos.Size = new System.Drawing.Size(582, 20);
            this.txtRutaInternos.TabIndex = 2;
            //
            //txtRutaPersonal
            //
            this.txtRutaPersonal.Location = new System.Drawing.Point(12, 112);
            this.txtRutaPersonal.Name = "txtRutaPersonal";
            this.txtRutaPersonal.Size = new System.Drawing.Size(582, 20);
            this.txtRutaPersonal.TabIndex = 3;
            //
            //btnCargar
            //
            this.btnCargar.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, 0);
            this.btnCargar.Location = new System.Drawing.Point(255, 165);
            this.btnCargar.Name = "btnCargar";
            this.btnCargar.Size = new System.Drawing.Size(143, 29);
            this.btnCargar.TabIndex = 4;
            this.btnCargar.Text = "Cargar";
            this.btnCargar.UseVisualStyleBackColor = true;
            //
            //Button2
            //
            this.Button2.Location = new System.Drawing.Point(596, 44);
            this.Button2.Name = "Button2";
            this.Button2.Size = new System.Drawing.Size(28, 23);
            this.Button2.TabIndex = 5;
            this.Button2.Text = "...";
            this.Button2.UseVisualStyleBackColor = true;
            //
            //Button3
            //
            this.Button3.Location = new System.Drawing.Point(596, 110);
            this.Button3.Name = "Button3";
            this.Button3.Size = new System.Drawing.Size(28, 23);
            this.Button3.TabIndex = 6;
            this.Button3.Text = "...";
            this.Button3.UseVisualStyleBackColor = true;
            //
            //OpenFileDialog1
            //
            this.OpenFileDialog1.FileName = "OpenFileDialog1";
            //
            //cmbAccess
            //
            this.cmbAccess.FormattingEnabled = true;
            this.cmbAccess.Items.AddRange(new object[] {
                "Access 2003",
                "Access 2007 - 2010"
            });
            this.cmbAccess.Location = new System.Drawing.Point(255, 138);
            this.cmbAccess.Name = "cmbAccess";
            this.cmbAccess.Size = new System.Drawing.Size(143, 21);
            this.cmbAccess.TabIndex = 7;
            //
            //btnCargarYOMITEDUPLICADOS
            //
            this.btnCargarYOMITEDUPLICADOS.Location = new System.Drawing.Point(460, 171);
            this.btnCargarYOMITEDUPLICADOS.Name = "btnCargarYOMITEDUPLICADOS";
            this.btnCargarYOMITEDUPLICADOS.Size = new System.Drawing.Size(175, 23);
            this.btnCargarYOMITEDUPLICADOS.TabIndex = 8;
            this.btnCargarYOMITEDUPLICADOS.Text = "Cargar y OMITE DUPLICADOS";
            this.btnCargarYOMITEDUPLICADOS.UseVisualStyleBackColor = true;
            //
            //frmPrincipal
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(636, 206);
            this.Controls.Add(this.btnCargarYOMITEDUPLICADOS);
            this.Controls.Add(this.cmbAccess);
            this.Controls.Add(this.Button3);
            this.Controls.Add(this.Button2);
            this.Controls.Add(this.btnCargar);
            this.Controls.Add(this.txtRutaPersonal);
            this.Controls.Add(this.txtRutaInternos);
            this.Controls.Add(this.Label2);
            this.Controls.Add(this.Label1);
            this.Name = "frmPrincipal";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Conversor Sintia Access - SQL v 04-2015";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        internal virtual System.Windows.Forms.Label Label1
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get { return _Label1; }
            [System.Diagnostics.DebuggerNonUserCode(), System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _Label1 = value; }
        }

        internal virtual System.Windows.Forms.Label Label2
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get { return _Label2; }
            [System.Diagnostics.DebuggerNonUserCode(), System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _Label2 = value; }
        }

        internal virtual System.Windows.Forms.TextBox txtRutaInternos
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get { return _txtRutaInternos; }
            [System.Diagnostics.DebuggerNonUserCode(), System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _txtRutaInternos = value; }
        }

        internal virtual System.Windows.Forms.TextBox txtRutaPersonal
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get { return _txtRutaPersonal; }
            [System.Diagnostics.DebuggerNonUserCode(), System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _txtRutaPersonal = value; }
        }

        internal virtual System.Windows.Forms.Button btnCargar
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get { return _btnCargar; }
            [System.Diagnostics.DebuggerNonUserCode(), System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (this._btnCargar != null)
                {
                    this._btnCargar.Click -= btnCargar_Click;
                }
                this._btnCargar = value;
                if (this._btnCargar != null)
                {
                    this._btnCargar.Click += btnCargar_Click;
                }
            }
        }

        internal virtual System.Windows.Forms.Button Button2
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get { return _Button2; }
            [System.Diagnostics.DebuggerNonUserCode(), System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (this._Button2 != null)
                {
                    this._Button2.Click -= Button2_Click;
                }
                this._Button2 = value;
                if (this._Button2 != null)
                {
                    this._Button2.Click += Button2_Click;
                }
            }
        }

        internal virtual System.Windows.Forms.Button Button3
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get { return _Button3; }
            [System.Diagnostics.DebuggerNonUserCode(), System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (this._Button3 != null)
                {
                    this._Button3.Click -= Button3_Click;
                }
                this._Button3 = value;
                if (this._Button3 != null)
                {
                    this._Button3.Click += Button3_Click;
                }
            }
        }

        internal virtual System.Windows.Forms.OpenFileDialog OpenFileDialog1
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get { return _OpenFileDialog1; }
            [System.Diagnostics.DebuggerNonUserCode(), System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _OpenFileDialog1 = value; }
        }

        internal virtual System.Windows.Forms.ComboBox cmbAccess
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get { return _cmbAccess; }
            [System.Diagnostics.DebuggerNonUserCode(), System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _cmbAccess = value; }
        }

        private System.Windows.Forms.Button btnCargarYOMITEDUPLICADOS
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get { return _btnCargarYOMITEDUPLICADOS; }
            [System.Diagnostics.DebuggerNonUserCode(), System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (this._btnCargarYOMITEDUPLICADOS != null)
                {
                    this._btnCargarYOMITEDUPLICADOS.Click -= btnCargarYOMITEDUPLICADOS_Click;
                }
                this._btnCargarYOMITEDUPLICADOS = value;
                if (this._btnCargarYOMITEDUPLICADOS != null)
                {
                    this._btnCargarYOMITEDUPLICADOS.Click += btnCargarYOMITEDUPLICADOS_Click;
                }
            }
        }
    }
}
