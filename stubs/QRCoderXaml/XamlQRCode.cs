// Stand-in for QRCoder.Xaml's XamlQRCode: a QR code's modules (from QRCoder) as a WPF DrawingImage.
using System.Windows;
using System.Windows.Media;

namespace QRCoder.Xaml
{
    public class XamlQRCode
    {
        private readonly QRCodeData _data;

        public XamlQRCode(QRCodeData data)
        {
            _data = data;
        }

        public DrawingImage GetGraphic(Size viewBox) => GetGraphic(viewBox, true);

        /// <summary>
        /// One black square a dark module on a white square of the given size; without the quiet
        /// zone, QRCoder's four-module border is left out.
        /// </summary>
        public DrawingImage GetGraphic(Size viewBox, bool drawQuietZones)
        {
            var matrix = _data.ModuleMatrix;
            int border = drawQuietZones ? 0 : 4;
            int count = matrix.Count - 2 * border;
            double unit = System.Math.Min(viewBox.Width, viewBox.Height) / count;
            var dark = new GeometryGroup();
            for (int y = 0; y < count; y++)
                for (int x = 0; x < count; x++)
                    if (matrix[y + border][x + border])
                        dark.Children.Add(new RectangleGeometry(new Rect(x * unit, y * unit, unit, unit)));
            var drawing = new DrawingGroup();
            drawing.Children.Add(new GeometryDrawing(Brushes.White, null, new RectangleGeometry(new Rect(0, 0, count * unit, count * unit))));
            drawing.Children.Add(new GeometryDrawing(Brushes.Black, null, dark));
            return new DrawingImage(drawing);
        }
    }
}
