namespace NORTEZA.Progress
{
    using System;
    using System.Drawing;
    using System.Threading;
    using System.Windows.Forms;

    /// <summary>
    /// Progress dialog for work that runs on another thread. The worker reports through
    /// IProgressCallback; each call is marshalled to the dialog's thread, and the first waits until
    /// the dialog is shown. Cancel or closing the window sets IsAborting; End ends the window's ShowDialog.
    /// </summary>
    public class ProgressWindow : Form, IProgressCallback
    {
        private readonly Label label = new Label();
        private readonly ProgressBar progressBar = new ProgressBar();
        private readonly Button cancelButton = new Button();
        private readonly ManualResetEvent initEvent = new ManualResetEvent(false);
        private readonly ManualResetEvent abortEvent = new ManualResetEvent(false);
        private bool requiresClose = true;

        public ProgressWindow()
        {
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.ControlBox = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.ClientSize = new Size(360, 110);
            this.label.SetBounds(12, 12, 336, 20);
            this.progressBar.SetBounds(12, 40, 336, 20);
            this.cancelButton.SetBounds(273, 72, 75, 25);
            this.cancelButton.Text = "キャンセル";
            this.cancelButton.Click += (sender, e) => this.Close();
            this.Controls.AddRange(new Control[] { this.label, this.progressBar, this.cancelButton });
        }

        public bool IsAborting
        {
            get { return this.abortEvent.WaitOne(0, false); }
        }

        public void Begin(int minimum, int maximum)
        {
            this.initEvent.WaitOne();
            this.Invoke((MethodInvoker)delegate
            {
                this.progressBar.Minimum = minimum;
                this.progressBar.Maximum = maximum;
                this.progressBar.Value = minimum;
            });
        }

        public void Begin()
        {
            this.initEvent.WaitOne();
        }

        public void SetRange(int minimum, int maximum)
        {
            this.Invoke((MethodInvoker)delegate
            {
                this.progressBar.Minimum = minimum;
                this.progressBar.Maximum = maximum;
            });
        }

        public void SetText(string text)
        {
            this.Invoke((MethodInvoker)delegate { this.label.Text = text; });
        }

        public void StepTo(int val)
        {
            this.Invoke((MethodInvoker)delegate
            {
                this.progressBar.Value = Math.Max(this.progressBar.Minimum, Math.Min(val, this.progressBar.Maximum));
            });
        }

        public void Increment(int val)
        {
            this.Invoke((MethodInvoker)delegate
            {
                this.progressBar.Value = Math.Min(this.progressBar.Value + val, this.progressBar.Maximum);
            });
        }

        public void End()
        {
            if (this.requiresClose)
            {
                this.initEvent.WaitOne();
                // A message box shown over this window (the search's found box) disables it, and
                // Mono then drops Close; a dialog result ends ShowDialog once the box is answered.
                this.Invoke((MethodInvoker)delegate { this.requiresClose = false; this.DialogResult = DialogResult.OK; });
            }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            this.initEvent.Set();
        }

        /// <summary>
        /// Closing by the user asks the worker to abort; the window stays until the worker ends.
        /// </summary>
        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            if (this.requiresClose)
            {
                this.abortEvent.Set();
                e.Cancel = true;
                this.cancelButton.Enabled = false;
            }
            base.OnClosing(e);
        }
    }
}
