using System;
using System.Windows.Forms;

namespace SynoLin
{
    /// <summary>
    /// The dialog behind the α312 search button: returns the chosen reader's IP address.
    /// </summary>
    public class A312Search : Form
    {
        private TextBox textBoxIP;
        private Button buttonOK;
        private Button buttonCancel;

        /// <summary>
        /// The address chosen when the dialog closed with OK.
        /// </summary>
        public string IPAddress { get; private set; }

        public A312Search()
        {
            this.Text = "α312";
            this.FormBorderStyle = FormBorderStyle.FixedToolWindow;
            this.StartPosition = FormStartPosition.Manual;
            this.ShowInTaskbar = false;
            this.ClientSize = new System.Drawing.Size(260, 70);
            this.textBoxIP = new TextBox { Name = "textBoxIP", Location = new System.Drawing.Point(10, 10), Width = 240 };
            this.buttonOK = new Button { Name = "buttonOK", Text = "OK", Location = new System.Drawing.Point(94, 38) };
            this.buttonCancel = new Button { Name = "buttonCancel", Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new System.Drawing.Point(175, 38) };
            this.buttonOK.Click += buttonOK_Click;
            this.Controls.AddRange(new Control[] { this.textBoxIP, this.buttonOK, this.buttonCancel });
            this.AcceptButton = this.buttonOK;
            this.CancelButton = this.buttonCancel;
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            // Only a valid address closes the dialog with OK.
            System.Net.IPAddress ip;
            if (System.Net.IPAddress.TryParse(textBoxIP.Text.Trim(), out ip) == false)
            {
                textBoxIP.Focus();
                return;
            }
            this.IPAddress = ip.ToString();
            this.DialogResult = DialogResult.OK;
        }
    }
}
