// Stand-in for OxyPlot.Wpf.PlotView (OxyPlot.Wpf is not served here).
// Draws its Model with WpfRenderContext at the control's size; redraws on InvalidatePlot, on a
// new Model and on resize.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

[assembly: System.Windows.Markup.XmlnsDefinition("http://oxyplot.org/wpf", "OxyPlot.Wpf")]

namespace OxyPlot.Wpf
{
    public class PlotView : Control
    {
        /// <summary>
        /// A new Model only causes a redraw. Unlike OxyPlot.Wpf, the model is not attached to the
        /// view, so two views sharing one model raise no error.
        /// </summary>
        public static readonly DependencyProperty ModelProperty = DependencyProperty.Register(
            "Model", typeof(PlotModel), typeof(PlotView), new PropertyMetadata(null, (d, e) => ((PlotView)d).InvalidatePlot()));

        private bool updateData = true;

        public PlotView()
        {
            SizeChanged += (s, e) => InvalidateVisual();
        }

        public PlotModel Model
        {
            get { return (PlotModel)GetValue(ModelProperty); }
            set { SetValue(ModelProperty, value); }
        }

        public void InvalidatePlot(bool updateData = true)
        {
            this.updateData |= updateData;
            InvalidateVisual();
        }

        protected override void OnRender(DrawingContext dc)
        {
            base.OnRender(dc);
            var model = (IPlotModel)Model;
            if (model == null || ActualWidth <= 0 || ActualHeight <= 0) return;
            var rc = new WpfRenderContext(dc);
            model.Update(updateData);
            updateData = false;
            model.Render(rc, ActualWidth, ActualHeight);
            rc.ResetClip();
        }
    }
}
