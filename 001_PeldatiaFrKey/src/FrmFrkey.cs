using System;
using System.Drawing;
using System.Windows.Forms;

namespace Peldatia.FrKey
{
    /// <summary>
    /// The screen key bar: a small top-most strip with a drag handle and one button per accented
    /// letter. A click types the letter into the window that has the focus, by its three-digit
    /// Alt code (code page 437).
    /// </summary>
    public class FrmFrkey : Form
    {
        private const int WS_EX_TOOLWINDOW = 0x80;
        private const int WS_EX_NOACTIVATE = 0x8000000;

        /// <summary>Each letter with its Alt code.</summary>
        private static readonly string[,] Letters =
        {
            { "é", "130" }, { "è", "138" }, { "ê", "136" }, { "ë", "137" }, { "à", "133" }, { "â", "131" },
            { "ä", "132" }, { "ç", "135" }, { "î", "140" }, { "ï", "139" }, { "ô", "147" }, { "ö", "148" },
            { "ù", "151" }, { "û", "150" }, { "ü", "129" }, { "ß", "225" },
            { "É", "144" }, { "Ä", "142" }, { "Ç", "128" }, { "Ö", "153" }, { "Ü", "154" }
        };

        public FrmFrkey()
        {
            Text = FrResource.GetText("Frkey.Title");
            FormBorderStyle = FormBorderStyle.None;
            TopMost = true;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;

            FlowLayoutPanel panel = new FlowLayoutPanel { AutoSize = true, WrapContents = false, Margin = Padding.Empty };
            PictureBox handle = new PictureBox { Image = FrResource.GetImage("Frkey.Handler.png"), Size = new Size(12, 24), Cursor = Cursors.SizeAll };
            handle.MouseDown += Handle_MouseDown;
            panel.Controls.Add(handle);
            for (int i = 0; i < Letters.GetLength(0); i++)
            {
                Button key = new Button { Text = Letters[i, 0], Tag = Letters[i, 1], Size = new Size(24, 24), Margin = Padding.Empty, TabStop = false };
                key.Click += Key_Click;
                panel.Controls.Add(key);
            }
            Button close = new Button { Text = "×", Size = new Size(24, 24), Margin = Padding.Empty, TabStop = false };
            close.Click += (s, e) => Close();
            panel.Controls.Add(close);
            Controls.Add(panel);
            ClientSize = panel.PreferredSize;
        }

        /// <summary>
        /// The bar never takes the focus, so the letters go to the window that has it.
        /// </summary>
        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams cp = base.CreateParams;
                cp.ExStyle |= WS_EX_TOOLWINDOW | WS_EX_NOACTIVATE;
                return cp;
            }
        }

        protected override bool ShowWithoutActivation
        {
            get { return true; }
        }

        private void Key_Click(object sender, EventArgs e)
        {
            SystemCtrl.SendKey((string)((Button)sender).Tag, false);
        }

        private void Handle_MouseDown(object sender, MouseEventArgs e)
        {
            // As in the Reciter: WM_NCLBUTTONDOWN on the caption lets the system move the bar.
            SystemCtrl.ReleaseCapture();
            SystemCtrl.SendMessage(Handle.ToInt32(), 0xA1, 2, 0);
        }
    }
}
