/*
 * Shows a 32-bit ARGB bitmap as a borderless, topmost window whose own pixels set its
 * transparency. CreateParams gives the window the layered style, which SetBitmap needs in order to
 * push the image through UpdateLayeredWindow at the form's current Left and Top. The form starts
 * hidden and disabled, and it hides itself again whenever it takes focus.
 */
using System;
using System.Windows.Forms;
using System.Drawing.Imaging;
using System.Drawing;

namespace Peldatia
{
    public class PerPixelAlphaForm : Form
    {
        public PerPixelAlphaForm()
        {

            // The form stays hidden until something sets Visible, and it is disabled so it takes
            // no user input.
            Visible = false;
            Enabled = false;

            FormBorderStyle = FormBorderStyle.None;
            ShowInTaskbar = false;
            TopMost = true;
        }

        /// <summary>
        /// Select the bitmap with per-pixel alpha into the layered window.
        /// The bitmap must be 32bpp with alpha-channel.
        /// </summary>
        public void SetBitmap(Bitmap bitmap)
        {
            SetBitmap(bitmap, 255);
        }
        /// <summary>
        /// Select the bitmap with per-pixel alpha into the layered window.
        /// The bitmap must be 32bpp with alpha-channel.
        /// </summary>
        public void SetBitmap(Bitmap bitmap, byte opacity)
        {
            // Other formats are rejected before any device context is created.
            if (bitmap.PixelFormat != PixelFormat.Format32bppArgb) throw new ApplicationException("The bitmap must be 32ppp with alpha-channel.");

            IntPtr screenDc = Win32.GetDC(IntPtr.Zero);
            IntPtr memDc = Win32.CreateCompatibleDC(screenDc);
            IntPtr hBitmap = IntPtr.Zero;
            IntPtr hOldBitmap = IntPtr.Zero;

            try
            {
                // The GDI bitmap created here is owned by this method and is freed in the finally
                // block.
                hBitmap = bitmap.GetHbitmap(Color.FromArgb(0));
                hOldBitmap = Win32.SelectObject(memDc, hBitmap);

                Win32.Size size = new Win32.Size(bitmap.Width, bitmap.Height);
                Win32.Point pointSource = new Win32.Point(0, 0);
                Win32.Point topPos = new Win32.Point(Left, Top);

                Win32.BLENDFUNCTION blend = new Win32.BLENDFUNCTION();
                blend.BlendOp = Win32.AC_SRC_OVER;
                blend.BlendFlags = 0;
                // Scales every pixel's alpha: 255 leaves it unchanged, while 128 turns a pixel
                // alpha of 200 into about 100.
                blend.SourceConstantAlpha = opacity;
                blend.AlphaFormat = Win32.AC_SRC_ALPHA;

                Win32.UpdateLayeredWindow(Handle, screenDc, ref topPos, ref size, memDc, ref pointSource, 0, ref blend, Win32.ULW_ALPHA);
            }
            finally
            {
                Win32.ReleaseDC(IntPtr.Zero, screenDc);
                if (hBitmap != IntPtr.Zero)
                {
                    // The old bitmap is selected back first, since a bitmap still selected into a
                    // DC cannot be deleted.
                    Win32.SelectObject(memDc, hOldBitmap);
                    Win32.DeleteObject(hBitmap);
                }
                Win32.DeleteDC(memDc);
            }
        }

        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams cp = base.CreateParams;
                cp.ExStyle |= 0x80000; // This form has to have the WS_EX_LAYERED extended style
                return cp;
            }
        }

        protected override void OnGotFocus(EventArgs e)
        {
            // Hides the form as soon as it becomes the focused window.
            Visible = false;
            base.OnGotFocus(e);
        }
    }
}
