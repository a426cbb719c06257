using System.Runtime.CompilerServices;
using System.Diagnostics;


namespace Fenmetia.Insight
{
	[global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
	public partial class DiagnosticsDialog : global::System.Windows.Forms.Form
	{
		//Form overrides dispose to clean up the component list.
		[DebuggerNonUserCode()]
		protected override void Dispose(bool disposing)
		{
			try
			{
				if ((disposing) && (components != null))
				{
					components.Dispose();
				}
			}
			finally
			{
				base.Dispose(disposing);
			}
		}

		//Required by the Windows Form Designer
		private System.ComponentModel.IContainer components;

        internal virtual global::Fenmetia.Insight.DiagnosticsExplorer DiagnosticsExplorer1 {
            get {
                return _DiagnosticsExplorer1;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set {
                _DiagnosticsExplorer1 = value;
            }
        }
        private global::Fenmetia.Insight.DiagnosticsExplorer _DiagnosticsExplorer1;

        //NOTE: The following procedure is required by the Windows Form Designer
		//It can be modified using the Windows Form Designer.  
		//Do not modify it using the code editor.
		[DebuggerStepThrough()]
		private void InitializeComponent()
		{
            this.DiagnosticsExplorer1 = new global::Fenmetia.Insight.DiagnosticsExplorer();
            this.SuspendLayout();
            // 
            // DiagnosticsExplorer1
            // 
            this.DiagnosticsExplorer1.Diagnostics = null;
            this.DiagnosticsExplorer1.Dock = global::System.Windows.Forms.DockStyle.Fill;
            this.DiagnosticsExplorer1.Location = new global::System.Drawing.Point(0, 0);
            this.DiagnosticsExplorer1.Name = "DiagnosticsExplorer1";
            this.DiagnosticsExplorer1.Size = new global::System.Drawing.Size(384, 211);
            this.DiagnosticsExplorer1.TabIndex = 0;
            this.DiagnosticsExplorer1.TaskPane = null;
            // 
            // DiagnosticsDialog
            // 
            this.AutoScaleDimensions = new global::System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = global::System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new global::System.Drawing.Size(384, 211);
            this.Controls.Add(this.DiagnosticsExplorer1);
            this.FormBorderStyle = global::System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "DiagnosticsDialog";
            this.StartPosition = global::System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Diagnostics";
            this.ResumeLayout(false);
        }
	}
}
