/*
 * Stand-in for the OxyPlot.Wpf PngExporter, which no package registry serves. It exports a plot model
 * as a blank bitmap of the requested size and background: nothing of the plot is drawn.
 */
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace OxyPlot.Wpf
{
    /// <summary>
    /// Exports plot models to bitmaps; the bitmaps are blank.
    /// </summary>
    public class PngExporter
    {
        /// <summary>
        /// Width of the bitmap in pixels.
        /// </summary>
        public int Width { get; set; } = 700;

        /// <summary>
        /// Height of the bitmap in pixels.
        /// </summary>
        public int Height { get; set; } = 400;

        /// <summary>
        /// Background colour of the bitmap.
        /// </summary>
        public OxyColor Background { get; set; } = OxyColors.White;

        /// <summary>
        /// Exports a plot model to a bitmap filled with the background colour.
        /// </summary>
        /// <param name="model">The plot model to export.</param>
        /// <returns>A blank bitmap of <see cref="Width"/> by <see cref="Height"/> pixels.</returns>
        public BitmapSource ExportToBitmap(IPlotModel model)
        {
            var visual = new DrawingVisual();
            using (DrawingContext context = visual.RenderOpen())
            {
                var colour = Color.FromArgb(Background.A, Background.R, Background.G, Background.B);
                context.DrawRectangle(new SolidColorBrush(colour), null, new Rect(0, 0, Width, Height));
            }
            var bitmap = new RenderTargetBitmap(Width, Height, 96, 96, PixelFormats.Pbgra32);
            bitmap.Render(visual);
            return bitmap;
        }
    }
}
