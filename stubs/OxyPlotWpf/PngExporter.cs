// Stand-in for OxyPlot.Wpf.PngExporter (OxyPlot.Wpf is not served here).
// Renders a plot model with WpfRenderContext into a bitmap and writes it as PNG.
using System.IO;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace OxyPlot.Wpf
{
    public class PngExporter
    {
        public int Width { get; set; } = 600;
        public int Height { get; set; } = 400;
        public double Resolution { get; set; } = 96;
        public OxyColor Background { get; set; } = OxyColors.White;

        public void Export(IPlotModel model, Stream stream)
        {
            Export(model, stream, Width, Height, Background, Resolution);
        }

        public static void Export(IPlotModel model, Stream stream, int width, int height, OxyColor background, double resolution = 96)
        {
            var encoder = new PngBitmapEncoder();
            encoder.Frames.Add(BitmapFrame.Create(ExportToBitmap(model, width, height, background, resolution)));
            encoder.Save(stream);
        }

        public static BitmapSource ExportToBitmap(IPlotModel model, int width, int height, OxyColor background, double resolution = 96)
        {
            var visual = new DrawingVisual();
            using (var dc = visual.RenderOpen())
            {
                if (background.IsVisible())
                    dc.DrawRectangle(new SolidColorBrush(Color.FromArgb(background.A, background.R, background.G, background.B)), null, new Rect(0, 0, width, height));
                // The context keeps RendersToScreen true, whereas OxyPlot.Wpf's exporter sets it
                // to false when it renders into a bitmap.
                var rc = new WpfRenderContext(dc);
                model.Update(true);
                model.Render(rc, width, height);
                rc.ResetClip();
            }
            var scale = resolution / 96;
            var bmp = new RenderTargetBitmap((int)(width * scale), (int)(height * scale), resolution, resolution, PixelFormats.Pbgra32);
            bmp.Render(visual);
            bmp.Freeze();
            return bmp;
        }
    }
}
