using System.Drawing;
using System.Windows.Forms;

namespace Agent_Service
{
    /// <summary>
    /// Shows the fingerprint scanner's frames while the holder's finger is verified. It is shown on
    /// the request's thread, which runs no message loop, so each frame is painted at once.
    /// </summary>
    public class FrmPreviewFP : Form
    {
        private readonly PictureBox pictureBox = new PictureBox { Dock = DockStyle.Fill, SizeMode = PictureBoxSizeMode.Zoom };

        public FrmPreviewFP()
        {
            Text = "Fingerprint";
            ClientSize = new Size(240, 300);
            StartPosition = FormStartPosition.CenterScreen;
            TopMost = true;
            ShowInTaskbar = false;
            Controls.Add(pictureBox);
        }

        public void previewFP(Image image)
        {
            Image previous = pictureBox.Image;
            pictureBox.Image = image;
            previous?.Dispose();
            pictureBox.Refresh();
            Application.DoEvents();
        }
    }
}
