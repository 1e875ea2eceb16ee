using System;
using System.Windows.Forms;

namespace Library.PhotoFrameSynchronization
{
    /// <summary>
    /// The progress window: shows the name of the file being copied.
    /// </summary>
    public class SychronizeForm : Form
    {
        private Label FileLabel = new Label();

        public SychronizeForm()
        {
            Text = "Synchronizing";
            FileLabel.Dock = DockStyle.Fill;
            Controls.Add(FileLabel);
        }

        // The copy loop runs on this window's thread, so the window is repainted here.
        public void UpdateSynchronizeProgress(String name)
        {
            FileLabel.Text = name;
            Refresh();
        }
    }
}
