// Stand-in for the outside Geospatial library, written from its callers: Convolution blurs a bitmap with a box
// filter computed from summed-area tables, then scales and offsets the result (a frosted overlay).
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

namespace Geospatial.GDALAssist
{
    public static class Convolution
    {
        /// <summary>
        /// Each output pixel is the mean colour of the (2 radius + 1)² box around it, times scale, plus offset
        /// (clamped to 0..255), fully opaque. The box is clipped to the image less an inset of edgeInset pixels on
        /// every side, so a margin around the image does not bleed in.
        /// </summary>
        public static Bitmap ConvolveBoxSAT(Bitmap source, int radius, float scale, int offset, int edgeInset)
        {
            int w = source.Width, h = source.Height;
            var src = new int[w * h];
            var rect = new Rectangle(0, 0, w, h);
            BitmapData sd = source.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);
            try
            {
                for (int y = 0; y < h; y++) Marshal.Copy(sd.Scan0 + y * sd.Stride, src, y * w, w);
            }
            finally { source.UnlockBits(sd); }

            // Summed-area tables, one per colour channel, with a zero row and column in front.
            int W = w + 1;
            var sat = new long[3][];
            for (int ch = 0; ch < 3; ch++) sat[ch] = new long[W * (h + 1)];
            for (int y = 0; y < h; y++)
            {
                long r = 0, g = 0, b = 0;
                for (int x = 0; x < w; x++)
                {
                    int p = src[y * w + x];
                    r += (p >> 16) & 0xFF; g += (p >> 8) & 0xFF; b += p & 0xFF;
                    int i = (y + 1) * W + x + 1;
                    sat[0][i] = sat[0][i - W] + r;
                    sat[1][i] = sat[1][i - W] + g;
                    sat[2][i] = sat[2][i - W] + b;
                }
            }

            int lo = Math.Max(0, edgeInset);
            int xMax = Math.Max(lo, w - 1 - lo), yMax = Math.Max(lo, h - 1 - lo);
            var dst = new int[w * h];
            for (int y = 0; y < h; y++)
            {
                int y0 = Math.Max(lo, Math.Min(yMax, y - radius)), y1 = Math.Max(lo, Math.Min(yMax, y + radius));
                for (int x = 0; x < w; x++)
                {
                    int x0 = Math.Max(lo, Math.Min(xMax, x - radius)), x1 = Math.Max(lo, Math.Min(xMax, x + radius));
                    long area = (long)(x1 - x0 + 1) * (y1 - y0 + 1);
                    int a = y0 * W + x0, bIdx = y0 * W + x1 + 1, c = (y1 + 1) * W + x0, d = (y1 + 1) * W + x1 + 1;
                    int argb = unchecked((int)0xFF000000);
                    for (int ch = 0; ch < 3; ch++)
                    {
                        long sum = sat[ch][d] - sat[ch][bIdx] - sat[ch][c] + sat[ch][a];
                        int v = (int)Math.Round(sum / (double)area * scale + offset);
                        v = Math.Max(0, Math.Min(255, v));
                        argb |= v << (16 - 8 * ch);
                    }
                    dst[y * w + x] = argb;
                }
            }

            var result = new Bitmap(w, h, PixelFormat.Format32bppArgb);
            BitmapData dd = result.LockBits(rect, ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb);
            try
            {
                for (int y = 0; y < h; y++) Marshal.Copy(dst, y * w, dd.Scan0 + y * dd.Stride, w);
            }
            finally { result.UnlockBits(dd); }
            return result;
        }
    }
}
