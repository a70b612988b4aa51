// Stand-in for OxyPlot.Wpf (not served here): draws an OxyPlot.Core plot model on a WPF
// DrawingContext. PlotView and PngExporter render through it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace OxyPlot.Wpf
{
    public class WpfRenderContext : RenderContextBase
    {
        private readonly DrawingContext dc;
        private int clips;

        public WpfRenderContext(DrawingContext dc)
        {
            this.dc = dc;
            RendersToScreen = true;
        }

        private static Brush ToBrush(OxyColor c)
        {
            if (!c.IsVisible()) return null;
            var b = new SolidColorBrush(Color.FromArgb(c.A, c.R, c.G, c.B));
            b.Freeze();
            return b;
        }

        private static Pen ToPen(OxyColor c, double thickness, double[] dashArray = null, LineJoin join = LineJoin.Miter)
        {
            if (!c.IsVisible() || thickness <= 0) return null;
            var p = new Pen(ToBrush(c), thickness);
            if (dashArray != null && dashArray.Length > 0) p.DashStyle = new DashStyle(dashArray.Select(d => d / thickness), 0);
            p.LineJoin = join == LineJoin.Round ? PenLineJoin.Round : join == LineJoin.Bevel ? PenLineJoin.Bevel : PenLineJoin.Miter;
            p.Freeze();
            return p;
        }

        private static StreamGeometry Figure(IList<ScreenPoint> points, bool closed)
        {
            var g = new StreamGeometry();
            using (var ctx = g.Open())
            {
                ctx.BeginFigure(new Point(points[0].X, points[0].Y), closed, closed);
                ctx.PolyLineTo(points.Skip(1).Select(p => new Point(p.X, p.Y)).ToList(), true, true);
            }
            g.Freeze();
            return g;
        }

        /// <summary>
        /// The aliased argument is ignored, so lines are always antialiased. OxyPlot.Wpf's render
        /// context switches shapes to aliased edges when it is set.
        /// </summary>
        public override void DrawLine(IList<ScreenPoint> points, OxyColor stroke, double thickness, double[] dashArray, LineJoin lineJoin, bool aliased)
        {
            if (points == null || points.Count < 2) return;
            var pen = ToPen(stroke, thickness, dashArray, lineJoin);
            if (pen != null) dc.DrawGeometry(null, pen, Figure(points, false));
        }

        public override void DrawPolygon(IList<ScreenPoint> points, OxyColor fill, OxyColor stroke, double thickness, double[] dashArray, LineJoin lineJoin, bool aliased)
        {
            if (points == null || points.Count < 2) return;
            dc.DrawGeometry(ToBrush(fill), ToPen(stroke, thickness, dashArray, lineJoin), Figure(points, true));
        }

        public override void DrawRectangle(OxyRect rect, OxyColor fill, OxyColor stroke, double thickness)
        {
            dc.DrawRectangle(ToBrush(fill), ToPen(stroke, thickness), new Rect(rect.Left, rect.Top, rect.Width, rect.Height));
        }

        public override void DrawEllipse(OxyRect rect, OxyColor fill, OxyColor stroke, double thickness)
        {
            dc.DrawEllipse(ToBrush(fill), ToPen(stroke, thickness), new Point(rect.Center.X, rect.Center.Y), rect.Width / 2, rect.Height / 2);
        }

        private static FormattedText Format(string text, string fontFamily, double fontSize, double fontWeight, Brush brush)
        {
            var face = new Typeface(new FontFamily(string.IsNullOrEmpty(fontFamily) ? "Segoe UI" : fontFamily), FontStyles.Normal,
                FontWeight.FromOpenTypeWeight((int)Math.Max(1, Math.Min(999, fontWeight))), FontStretches.Normal);
            return new FormattedText(text ?? string.Empty, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, face, fontSize > 0 ? fontSize : 12, brush ?? Brushes.Black);
        }

        public override void DrawText(ScreenPoint p, string text, OxyColor fill, string fontFamily, double fontSize, double fontWeight, double rotate,
            HorizontalAlignment halign, VerticalAlignment valign, OxySize? maxSize)
        {
            if (string.IsNullOrEmpty(text)) return;
            var ft = Format(text, fontFamily, fontSize, fontWeight, ToBrush(fill));
            if (maxSize.HasValue)
            {
                ft.MaxTextWidth = Math.Max(1, maxSize.Value.Width);
                ft.MaxTextHeight = Math.Max(1, maxSize.Value.Height);
            }
            double dx = halign == HorizontalAlignment.Center ? -ft.Width / 2 : halign == HorizontalAlignment.Right ? -ft.Width : 0;
            double dy = valign == VerticalAlignment.Middle ? -ft.Height / 2 : valign == VerticalAlignment.Bottom ? -ft.Height : 0;
            dc.PushTransform(new TranslateTransform(p.X, p.Y));
            if (Math.Abs(rotate) > 0) dc.PushTransform(new RotateTransform(rotate));
            dc.DrawText(ft, new Point(dx, dy));
            if (Math.Abs(rotate) > 0) dc.Pop();
            dc.Pop();
        }

        public override OxySize MeasureText(string text, string fontFamily, double fontSize, double fontWeight)
        {
            if (string.IsNullOrEmpty(text)) return OxySize.Empty;
            var ft = Format(text, fontFamily, fontSize, fontWeight, null);
            return new OxySize(ft.Width, ft.Height);
        }

        public override bool SetClip(OxyRect clippingRect)
        {
            dc.PushClip(new RectangleGeometry(new Rect(clippingRect.Left, clippingRect.Top, clippingRect.Width, clippingRect.Height)));
            clips++;
            return true;
        }

        public override void ResetClip()
        {
            while (clips > 0)
            {
                dc.Pop();
                clips--;
            }
        }
    }
}
