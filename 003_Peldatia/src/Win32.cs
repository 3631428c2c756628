/*
 * Declares the constants, native structs and user32/gdi32 imports needed to draw a window through
 * UpdateLayeredWindow with per-pixel alpha; it holds no logic of its own.
 */
using System;
using System.Runtime.InteropServices;

namespace Peldatia
{
    /// <summary>
    /// The GDI and layered-window calls of PerPixelAlphaForm.
    /// </summary>
    internal class Win32
    {
        public const byte AC_SRC_OVER = 0;
        /// <summary>
        /// In BLENDFUNCTION.AlphaFormat this says the source bitmap carries its own per-pixel
        /// alpha, which GDI expects premultiplied.
        /// </summary>
        public const byte AC_SRC_ALPHA = 1;
        /// <summary>
        /// With this flag UpdateLayeredWindow blends through pblend, not through the crKey colour
        /// key.
        /// </summary>
        public const int ULW_ALPHA = 2;

        [StructLayout(LayoutKind.Sequential)]
        public struct Size
        {
            public int cx, cy;
            public Size(int cx, int cy) { this.cx = cx; this.cy = cy; }
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct Point
        {
            public int x, y;
            public Point(int x, int y) { this.x = x; this.y = y; }
        }

        /// <summary>
        /// Pack = 1 keeps the four bytes contiguous, four bytes in all, as the native struct is
        /// laid out.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct BLENDFUNCTION
        {
            public byte BlendOp, BlendFlags, SourceConstantAlpha, AlphaFormat;
        }

        [DllImport("user32")] public static extern IntPtr GetDC(IntPtr hWnd);
        [DllImport("user32")] public static extern int ReleaseDC(IntPtr hWnd, IntPtr hDC);
        [DllImport("user32")] public static extern int UpdateLayeredWindow(IntPtr hwnd, IntPtr hdcDst, ref Point pptDst, ref Size psize, IntPtr hdcSrc, ref Point pprSrc, int crKey, ref BLENDFUNCTION pblend, int dwFlags);
        [DllImport("gdi32")] public static extern IntPtr CreateCompatibleDC(IntPtr hDC);
        [DllImport("gdi32")] public static extern int DeleteDC(IntPtr hdc);
        /// <summary>
        /// Returns the object that was selected before; selecting it back before DeleteDC lets the
        /// new object be deleted.
        /// </summary>
        [DllImport("gdi32")] public static extern IntPtr SelectObject(IntPtr hDC, IntPtr hObject);
        [DllImport("gdi32")] public static extern int DeleteObject(IntPtr hObject);
    }
}
