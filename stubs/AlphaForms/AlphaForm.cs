// Stand-in for AlphaForms.AlphaForm, a form drawn from a per-pixel-alpha image through a Windows
// layered window. Here it is a plain Form that paints that image over its background.
using System.Drawing;
using System.Windows.Forms;

namespace AlphaForms
{
    public class AlphaForm : Form
    {
        private Bitmap _blendedBackground;

        /// <summary>The image the form shows in place of its background; Nothing shows none.</summary>
        public Bitmap BlendedBackground
        {
            get { return _blendedBackground; }
            set { _blendedBackground = value; Invalidate(); }
        }

        /// <summary>Opacity of the whole window, 0 (clear) to 1 (solid).</summary>
        public void SetOpacity(double opacity)
        {
            Opacity = opacity;
        }

        protected override void OnPaintBackground(PaintEventArgs e)
        {
            base.OnPaintBackground(e);
            if (_blendedBackground != null) e.Graphics.DrawImage(_blendedBackground, 0, 0);
        }
    }
}
