using System;
using System.Drawing;
using System.Runtime.CompilerServices;


namespace Fenmetia.Insight
{
    [global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    partial class RefreshWorkbookDialog : System.Windows.Forms.Form
    {

        // Required by the Windows Form Designer
        private System.ComponentModel.IContainer components;

        // NOTE: The following procedure is required by the Windows Form Designer
        // It can be modified using the Windows Form Designer.  
        // Do not modify it using the code editor.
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

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            var resources = new System.ComponentModel.ComponentResourceManager(typeof(RefreshWorkbookDialog));
            TableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            Cancel_Button = new System.Windows.Forms.Button();
            OK_Button = new System.Windows.Forms.Button();
            DialogLabel = new System.Windows.Forms.Label();
            PictureBox1 = new System.Windows.Forms.PictureBox();
            ListsAndTablesCheckBox = new System.Windows.Forms.CheckBox();
            TableLayoutPanel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)PictureBox1).BeginInit();
            SuspendLayout();
            // 
            // TableLayoutPanel1
            // 
            resources.ApplyResources(TableLayoutPanel1, "TableLayoutPanel1");
            TableLayoutPanel1.Controls.Add(Cancel_Button, 1, 0);
            TableLayoutPanel1.Controls.Add(OK_Button, 0, 0);
            TableLayoutPanel1.Name = "TableLayoutPanel1";
            // 
            // Cancel_Button
            // 
            resources.ApplyResources(Cancel_Button, "Cancel_Button");
            Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            Cancel_Button.Name = "Cancel_Button";
            // 
            // OK_Button
            // 
            resources.ApplyResources(OK_Button, "OK_Button");
            OK_Button.Name = "OK_Button";
            // 
            // DialogLabel
            // 
            resources.ApplyResources(DialogLabel, "DialogLabel");
            DialogLabel.Name = "DialogLabel";
            // 
            // PictureBox1
            // 
            PictureBox1.Image = My.Resources.Resources.help;
            resources.ApplyResources(PictureBox1, "PictureBox1");
            PictureBox1.Name = "PictureBox1";
            PictureBox1.TabStop = false;
            // 
            // ListsAndTablesCheckBox
            // 
            resources.ApplyResources(ListsAndTablesCheckBox, "ListsAndTablesCheckBox");
            ListsAndTablesCheckBox.Name = "ListsAndTablesCheckBox";
            ListsAndTablesCheckBox.UseVisualStyleBackColor = true;
            // 
            // RefreshWorkbookDialog
            // 
            AcceptButton = OK_Button;
            resources.ApplyResources(this, "$this");
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            CancelButton = Cancel_Button;
            Controls.Add(ListsAndTablesCheckBox);
            Controls.Add(PictureBox1);
            Controls.Add(DialogLabel);
            Controls.Add(TableLayoutPanel1);
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "RefreshWorkbookDialog";
            ShowInTaskbar = false;
            TableLayoutPanel1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)PictureBox1).EndInit();
            ResumeLayout(false);
            PerformLayout();

        }

        internal virtual System.Windows.Forms.TableLayoutPanel TableLayoutPanel1
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get
            {
                return _TableLayoutPanel1;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [System.Diagnostics.DebuggerNonUserCode()]
            set
            {
                _TableLayoutPanel1 = value;
            }
        }

        private System.Windows.Forms.TableLayoutPanel _TableLayoutPanel1;

        internal virtual System.Windows.Forms.Button OK_Button
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get
            {
                return _OK_Button;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [System.Diagnostics.DebuggerNonUserCode()]
            set
            {
                EventHandler eventHandler = OK_button_Click;
                if (_OK_Button != null)
                {
                    _OK_Button.Click -= eventHandler;
                }

                _OK_Button = value;
                if (_OK_Button != null)
                {
                    _OK_Button.Click += eventHandler;
                }
            }
        }

        private System.Windows.Forms.Button _OK_Button;

        internal virtual System.Windows.Forms.Button Cancel_Button
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get
            {
                return _Cancel_Button;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [System.Diagnostics.DebuggerNonUserCode()]
            set
            {
                EventHandler eventHandler = Cancel_button_Click;
                if (_Cancel_Button != null)
                {
                    _Cancel_Button.Click -= eventHandler;
                }

                _Cancel_Button = value;
                if (_Cancel_Button != null)
                {
                    _Cancel_Button.Click += eventHandler;
                }
            }
        }

        private System.Windows.Forms.Button _Cancel_Button;

        internal virtual System.Windows.Forms.Label DialogLabel
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get
            {
                return _DialogLabel;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [System.Diagnostics.DebuggerNonUserCode()]
            set
            {
                _DialogLabel = value;
            }
        }

        private System.Windows.Forms.Label _DialogLabel;

        internal virtual System.Windows.Forms.PictureBox PictureBox1
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get
            {
                return _PictureBox1;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [System.Diagnostics.DebuggerNonUserCode()]
            set
            {
                _PictureBox1 = value;
            }
        }

        private System.Windows.Forms.PictureBox _PictureBox1;

        internal virtual System.Windows.Forms.CheckBox ListsAndTablesCheckBox
        {
            [System.Diagnostics.DebuggerNonUserCode()]
            get
            {
                return _ListsAndTablesCheckBox;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [System.Diagnostics.DebuggerNonUserCode()]
            set
            {
                _ListsAndTablesCheckBox = value;
            }
        }

        private System.Windows.Forms.CheckBox _ListsAndTablesCheckBox;
    }
}
