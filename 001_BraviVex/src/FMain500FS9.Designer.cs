namespace BraviVex
{
    using System.Diagnostics;
    using System.Runtime.CompilerServices;
    using System.Windows.Forms;
    using Microsoft.VisualBasic.CompilerServices;

    public partial class FMain500FS9 : Form
    {
        //Form remplace la méthode Dispose pour nettoyer la liste des composants.
        [DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        //REMARQUE*: la procédure suivante est requise par le Concepteur Windows Forms
        //Elle peut être modifiée en utilisant le Concepteur Windows Forms.  
        //Ne la modifiez pas en utilisant l'éditeur de code.
        [DebuggerStepThrough()]
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FMain500FS9));
            this.StatusStrip1 = new System.Windows.Forms.StatusStrip();
            this.LabelFSUIPC = new System.Windows.Forms.ToolStripStatusLabel();
            this.LabelPRIVARAGps = new System.Windows.Forms.ToolStripStatusLabel();
            this.Label1 = new System.Windows.Forms.Label();
            this.StatusStrip1.SuspendLayout();
            SuspendLayout();
            // 
            // StatusStrip1
            // 
            this.StatusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.LabelFSUIPC,
            this.LabelPRIVARAGps
        });
            this.StatusStrip1.Location = new System.Drawing.Point(0, 213);
            this.StatusStrip1.Name = "StatusStrip1";
            this.StatusStrip1.Padding = new System.Windows.Forms.Padding(1, 0, 16, 0);
            this.StatusStrip1.Size = new System.Drawing.Size(316, 23);
            this.StatusStrip1.TabIndex = 0;
            this.StatusStrip1.Text = "StatusStrip1";
            // 
            // LabelFSUIPC
            // 
            this.LabelFSUIPC.BorderSides = ((System.Windows.Forms.ToolStripStatusLabelBorderSides)((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left | System.Windows.Forms.ToolStripStatusLabelBorderSides.Top)
                    | System.Windows.Forms.ToolStripStatusLabelBorderSides.Right)
                    | System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom)));
            this.LabelFSUIPC.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter;
            this.LabelFSUIPC.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.LabelFSUIPC.Name = "LabelFSUIPC";
            this.LabelFSUIPC.Size = new System.Drawing.Size(125, 18);
            this.LabelFSUIPC.Text = "FS9 : not connected";
            // 
            // LabelPRIVARAGps
            // 
            this.LabelPRIVARAGps.BorderSides = ((System.Windows.Forms.ToolStripStatusLabelBorderSides)((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left | System.Windows.Forms.ToolStripStatusLabelBorderSides.Top)
                    | System.Windows.Forms.ToolStripStatusLabelBorderSides.Right)
                    | System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom)));
            this.LabelPRIVARAGps.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter;
            this.LabelPRIVARAGps.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.LabelPRIVARAGps.Name = "LabelPRIVARAGps";
            this.LabelPRIVARAGps.Size = new System.Drawing.Size(148, 18);
            this.LabelPRIVARAGps.Text = "PRIVARA500 : not connected";
            // 
            // Label1
            // 
            this.Label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.Label1.Location = new System.Drawing.Point(21, 19);
            this.Label1.Name = "Label1";
            this.Label1.Size = new System.Drawing.Size(278, 172);
            this.Label1.TabIndex = 3;
            this.Label1.Text = "USBFSUIPCTRC500\r\n\r\nConnecting PRIVARA GPS 500 \r\nto FSUIPC For\r\nMicrosoft Flight Simula" +
                    "tor 2002/2004\r\n\r\nVersion 1.0\r\n\r\nCopyright 2007\r\nPRIVARA Development b.v.\r\nThe Netherl" +
                    "ands\r\n";
            this.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // FMain500FS9
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 14F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(316, 236);
            this.Controls.Add(this.Label1);
            this.Controls.Add(this.StatusStrip1);
            this.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.Name = "FMain500FS9";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "USBFSUIPCTRC500 1.0";
            this.WindowState = System.Windows.Forms.FormWindowState.Minimized;
            this.StatusStrip1.ResumeLayout(false);
            this.StatusStrip1.PerformLayout();
            ResumeLayout(false);
            PerformLayout();
        }

        internal virtual StatusStrip StatusStrip1
        {
            [DebuggerNonUserCode()]
            get
            {
                return _StatusStrip1;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                _StatusStrip1 = value;
            }
        }
        internal virtual ToolStripStatusLabel LabelFSUIPC
        {
            [DebuggerNonUserCode()]
            get
            {
                return _LabelFSUIPC;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                _LabelFSUIPC = value;
            }
        }
        internal virtual ToolStripStatusLabel LabelPRIVARAGps
        {
            [DebuggerNonUserCode()]
            get
            {
                return _LabelPRIVARAGps;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                _LabelPRIVARAGps = value;
            }
        }
        internal virtual Label Label1
        {
            [DebuggerNonUserCode()]
            get
            {
                return _Label1;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                _Label1 = value;
            }
        }
    }
}
