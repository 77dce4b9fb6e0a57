using System.Windows.Forms;

namespace OfficeLinkPPT
{
    /// <summary>
    /// The debug window. MyCSLib keeps one instance and shows it again on every run, so the user's
    /// close only hides it.
    /// </summary>
    public class FrmMessage : Form
    {
        private TextBox txtMessage;

        public FrmMessage()
        {
            txtMessage = new TextBox();
            txtMessage.Multiline = true;
            txtMessage.ReadOnly = true;
            txtMessage.ScrollBars = ScrollBars.Both;
            txtMessage.Dock = DockStyle.Fill;
            Controls.Add(txtMessage);
            Text = "OfficeLink Debug";
            Width = 480;
            Height = 360;
        }

        public void WriteLine(string str)
        {
            txtMessage.AppendText(str + "\r\n");
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                Hide();
            }
            base.OnFormClosing(e);
        }
    }
}
