// Stands in for the window of Excel's Application.InputBox: a prompt, an edit box and OK/Cancel.
using System;
using System.Windows.Forms;

namespace Excel
{
    public class InputBoxForm : Form
    {
        private readonly Label _prompt = new Label { Name = "PromptLabel", AutoSize = false, Left = 8, Top = 8, Width = 300, Height = 40 };
        public readonly TextBox EditBox = new TextBox { Name = "EditBox", Left = 8, Top = 52, Width = 300 };
        public readonly Button OKButton = new Button { Name = "OKButton", Text = "OK", Left = 152, Top = 84 };
        public readonly Button CancelButtonControl = new Button { Name = "CancelButton", Text = "Cancel", Left = 233, Top = 84, DialogResult = DialogResult.Cancel };

        /// <summary>Whether an answer is taken; a refused one keeps the box open, as Excel does with a reference that is not valid.</summary>
        internal Func<string, bool> Accept = t => true;

        internal InputBoxForm(string prompt, string title, string text)
        {
            Name = "InputBox";
            Text = title;
            ClientSize = new System.Drawing.Size(316, 116);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            _prompt.Text = prompt;
            EditBox.Text = text;
            Controls.AddRange(new Control[] { _prompt, EditBox, OKButton, CancelButtonControl });
            AcceptButton = OKButton;
            CancelButton = CancelButtonControl;
            OKButton.Click += (s, e) =>
            {
                if (Accept(EditBox.Text)) { DialogResult = DialogResult.OK; return; }
                _prompt.Text = "The reference that you typed is not valid. " + prompt;
                EditBox.SelectAll();
            };
        }

        public string Answer => EditBox.Text;
    }
}
