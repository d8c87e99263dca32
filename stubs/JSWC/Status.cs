// Plain stand-in for JSWC.Status, the small window that tells the user what a long task is doing
// (New with the first text, DisplayText, Show, Hide, Unload). It opens only when the program has an
// open window, on that window's thread; in a service or a test there is none and the calls do
// nothing, so the task runs without it.
using System.Drawing;
using System.Windows.Forms;

namespace JSWC
{
    public class Status
    {
        private Form mForm;
        private Label mLabel;

        public Status(string text)
        {
            if (Application.OpenForms.Count == 0) return;
            Form main = Application.OpenForms[0];
            main.Invoke((MethodInvoker)delegate
            {
                mLabel = new Label { Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter, Text = text };
                mForm = new Form { FormBorderStyle = FormBorderStyle.FixedToolWindow, StartPosition = FormStartPosition.CenterScreen, Size = new Size(320, 90) };
                mForm.Controls.Add(mLabel);
                mForm.Show(main);
            });
        }

        private void OnForm(MethodInvoker action)
        {
            if (mForm != null && !mForm.IsDisposed) mForm.Invoke(action);
        }

        public void DisplayText(string text) { OnForm(delegate { mLabel.Text = text; }); }
        public void Show() { OnForm(delegate { mForm.Show(); }); }
        public void Hide() { OnForm(delegate { mForm.Hide(); }); }
        public void Unload() { OnForm(delegate { mForm.Close(); }); }
    }
}
