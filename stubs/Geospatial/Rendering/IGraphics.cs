// Stand-in for the outside Geospatial library: Geospatial.Rendering.IGraphics, a thin drawing surface over
// System.Drawing.Graphics, written from its callers.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Runtime.CompilerServices;

namespace Geospatial.Rendering
{
    /// <summary>A drawing surface. Every call is passed to the wrapped System.Drawing.Graphics.</summary>
    public class IGraphics : IDisposable
    {
        private static readonly ConditionalWeakTable<Image, List<WeakReference<IGraphics>>> _byImage =
            new ConditionalWeakTable<Image, List<WeakReference<IGraphics>>>();

        public Graphics Graphics { get; }

        public IGraphics(Graphics g)
        {
            Graphics = g ?? throw new ArgumentNullException(nameof(g));
        }

        public static IGraphics ConvertGraphics(Graphics g) => g == null ? null : new IGraphics(g);

        public static IGraphics FromImage(Image image)
        {
            var g = new IGraphics(Graphics.FromImage(image));
            var list = _byImage.GetOrCreateValue(image);
            lock (list) list.Add(new WeakReference<IGraphics>(g));
            return g;
        }

        /// <summary>Called after a bitmap's pixels were changed directly: pending drawing on it is flushed first.</summary>
        public static void BitmapChanged(Image image)
        {
            if (image == null || !_byImage.TryGetValue(image, out var list)) return;
            lock (list)
            {
                list.RemoveAll(w => !w.TryGetTarget(out var g) || g._disposed);
                foreach (var w in list)
                    if (w.TryGetTarget(out var g)) g.Graphics.Flush();
            }
        }

        public static implicit operator Graphics(IGraphics g) => g?.Graphics;
        public static implicit operator IGraphics(Graphics g) => ConvertGraphics(g);

        private bool _disposed;
        public void Dispose()
        {
            if (_disposed) return;
            _disposed = true;
            Graphics.Dispose();
        }

        public RectangleF VisibleClipBounds => Graphics.VisibleClipBounds;
        public void Clear(Color color) => Graphics.Clear(color);

        // Transforms
        public void TranslateTransform(float dx, float dy) => Graphics.TranslateTransform(dx, dy);
        public void RotateTransform(float angle) => Graphics.RotateTransform(angle);
        public void ResetTransform() => Graphics.ResetTransform();

        // Outlines
        public void DrawLine(Pen pen, float x1, float y1, float x2, float y2) => Graphics.DrawLine(pen, x1, y1, x2, y2);
        public void DrawLine(Pen pen, int x1, int y1, int x2, int y2) => Graphics.DrawLine(pen, x1, y1, x2, y2);
        public void DrawLine(Pen pen, Point p1, Point p2) => Graphics.DrawLine(pen, p1, p2);
        public void DrawLine(Pen pen, PointF p1, PointF p2) => Graphics.DrawLine(pen, p1, p2);
        public void DrawRectangle(Pen pen, Rectangle rect) => Graphics.DrawRectangle(pen, rect);
        public void DrawRectangle(Pen pen, int x, int y, int w, int h) => Graphics.DrawRectangle(pen, x, y, w, h);
        public void DrawRectangle(Pen pen, float x, float y, float w, float h) => Graphics.DrawRectangle(pen, x, y, w, h);
        public void DrawPolygon(Pen pen, Point[] points) => Graphics.DrawPolygon(pen, points);
        public void DrawPolygon(Pen pen, PointF[] points) => Graphics.DrawPolygon(pen, points);
        public void DrawEllipse(Pen pen, Rectangle rect) => Graphics.DrawEllipse(pen, rect);
        public void DrawEllipse(Pen pen, RectangleF rect) => Graphics.DrawEllipse(pen, rect);
        public void DrawEllipse(Pen pen, int x, int y, int w, int h) => Graphics.DrawEllipse(pen, x, y, w, h);
        public void DrawEllipse(Pen pen, float x, float y, float w, float h) => Graphics.DrawEllipse(pen, x, y, w, h);
        public void DrawArc(Pen pen, Rectangle rect, float start, float sweep) => Graphics.DrawArc(pen, rect, start, sweep);
        public void DrawArc(Pen pen, RectangleF rect, float start, float sweep) => Graphics.DrawArc(pen, rect, start, sweep);
        public void DrawArc(Pen pen, int x, int y, int w, int h, int start, int sweep) => Graphics.DrawArc(pen, x, y, w, h, start, sweep);
        public void DrawArc(Pen pen, float x, float y, float w, float h, float start, float sweep) => Graphics.DrawArc(pen, x, y, w, h, start, sweep);
        public void DrawPath(Pen pen, GraphicsPath path) => Graphics.DrawPath(pen, path);

        // Fills
        public void FillRectangle(Brush brush, Rectangle rect) => Graphics.FillRectangle(brush, rect);
        public void FillRectangle(Brush brush, RectangleF rect) => Graphics.FillRectangle(brush, rect);
        public void FillRectangle(Brush brush, int x, int y, int w, int h) => Graphics.FillRectangle(brush, x, y, w, h);
        public void FillRectangle(Brush brush, float x, float y, float w, float h) => Graphics.FillRectangle(brush, x, y, w, h);
        public void FillPolygon(Brush brush, Point[] points) => Graphics.FillPolygon(brush, points);
        public void FillPolygon(Brush brush, PointF[] points) => Graphics.FillPolygon(brush, points);
        public void FillEllipse(Brush brush, Rectangle rect) => Graphics.FillEllipse(brush, rect);
        public void FillEllipse(Brush brush, RectangleF rect) => Graphics.FillEllipse(brush, rect);
        public void FillEllipse(Brush brush, int x, int y, int w, int h) => Graphics.FillEllipse(brush, x, y, w, h);
        public void FillEllipse(Brush brush, float x, float y, float w, float h) => Graphics.FillEllipse(brush, x, y, w, h);
        public void FillPie(Brush brush, Rectangle rect, float start, float sweep) => Graphics.FillPie(brush, rect, start, sweep);
        public void FillPie(Brush brush, int x, int y, int w, int h, int start, int sweep) => Graphics.FillPie(brush, x, y, w, h, start, sweep);
        public void FillPie(Brush brush, float x, float y, float w, float h, float start, float sweep) => Graphics.FillPie(brush, x, y, w, h, start, sweep);
        public void FillPath(Brush brush, GraphicsPath path) => Graphics.FillPath(brush, path);

        // Text
        public void DrawString(string s, Font font, Brush brush, float x, float y) => Graphics.DrawString(s, font, brush, x, y);
        public void DrawString(string s, Font font, Brush brush, float x, float y, StringFormat format) => Graphics.DrawString(s, font, brush, x, y, format);
        public void DrawString(string s, Font font, Brush brush, PointF point) => Graphics.DrawString(s, font, brush, point);
        public void DrawString(string s, Font font, Brush brush, PointF point, StringFormat format) => Graphics.DrawString(s, font, brush, point, format);
        public void DrawString(string s, Font font, Brush brush, RectangleF rect) => Graphics.DrawString(s, font, brush, rect);
        public void DrawString(string s, Font font, Brush brush, RectangleF rect, StringFormat format) => Graphics.DrawString(s, font, brush, rect, format);
        public SizeF MeasureString(string s, Font font) => Graphics.MeasureString(s, font);
        public SizeF MeasureString(string s, Font font, int width) => Graphics.MeasureString(s, font, width);
        public SizeF MeasureString(string s, Font font, SizeF area) => Graphics.MeasureString(s, font, area);
        public SizeF MeasureString(string s, Font font, int width, StringFormat format) => Graphics.MeasureString(s, font, width, format);

        // Images
        public void DrawImage(Image image, Point point) => Graphics.DrawImage(image, point);
        public void DrawImage(Image image, int x, int y) => Graphics.DrawImage(image, x, y);
        public void DrawImage(Image image, float x, float y) => Graphics.DrawImage(image, x, y);
        public void DrawImage(Image image, Rectangle rect) => Graphics.DrawImage(image, rect);
        public void DrawImage(Image image, int x, int y, int w, int h) => Graphics.DrawImage(image, x, y, w, h);
        public void DrawImage(Image image, Rectangle dest, Rectangle src, GraphicsUnit unit) => Graphics.DrawImage(image, dest, src, unit);
        public void DrawImageUnscaled(Image image, Point point) => Graphics.DrawImageUnscaled(image, point);
        public void DrawImageUnscaled(Image image, int x, int y) => Graphics.DrawImageUnscaled(image, x, y);
        public void DrawImageUnscaled(Image image, Rectangle rect) => Graphics.DrawImageUnscaled(image, rect);
    }
}
