using System.Drawing;
using System.Drawing.Drawing2D;

namespace C1.Win.C1Themes.Shared
{
    /// <summary>
    /// Base class for radial brushes.
    /// </summary>
    internal abstract class ThemeRadialBrush : ThemeBrushBase
    {
        #region ** brush center properties

        /// <summary>
        /// Center is in percent of the rectangle; (50,50) is the middle.
        /// </summary>
        private Point _center = _defaultCenter;
        static readonly Point _defaultCenter = new Point(50, 50);

        #endregion

        #region ** ctor

        protected ThemeRadialBrush()
        {
        }

        #endregion

        #region ** protected methods

        // Creates a radial brush with default parameters.
        protected PathGradientBrush CreateBrush(Rectangle brushRect)
        {
            PathGradientBrush brush;

            using (GraphicsPath gp = new GraphicsPath())
            {
                // The rectangle grows by a quarter each side so the ellipse covers the corners:
                // 100x40 becomes 150x60 at offset (-25,-10).
                brushRect.Inflate(brushRect.Width / 4, brushRect.Height / 4);
                gp.AddEllipse(brushRect);
                brush = new PathGradientBrush(gp);
            }

            // Center is mapped onto the enlarged rectangle: (50,50) on 150x60 at (-25,-10) gives
            // (50,20), the original middle.
            brush.CenterPoint 
                = new Point(
                    brushRect.Left + (int)(Center.X * brushRect.Width / 100f), 
                    brushRect.Top + (int)(Center.Y * brushRect.Height / 100f));

            return brush;
        }

        #endregion

        #region ** overrides

        /// <summary>
        /// Stores the brush properties into <see cref="Utils.ValuesStore"/> object.
        /// </summary>
        /// <param name="store">The <see cref="Utils.ValuesStore"/> to store brush properties to.</param>
        protected override void EncodeValues(Utils.ValuesStore store)
        {
            store.Add(Utils.Utils.PointToString(Center));
        }

        /// <summary>
        /// Loads the brush properties from the <see cref="Utils.ValuesStore"/> object.
        /// </summary>
        /// <param name="store">The <see cref="Utils.ValuesStore"/> to obtain brush properties from.</param>
        /// <returns><b>True</b> if the brush properties are successfully loaded,
        /// <b>False</b> otherwise.</returns>
        protected override bool DecodeValues(Utils.ValuesStore store)
        {
            if (!store.Next() || !Utils.Utils.TryPointFromString(store.Value, out _center))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Copies the state of another ThemeBrushBase.
        /// </summary>
        /// <param name="source">ThemeBrushBase to copy from.</param>
        public override void AssignFrom(ThemeBrushBase source)
        {
            // Only the center is copied; a source of another type leaves it unchanged.
            ThemeRadialBrush other = source as ThemeRadialBrush;

            if (other != null)
            {
                _center = other._center;
            }
        }
        #endregion

        #region ** public methods and fields
        /// <summary>
        /// Checks if this brush requires a bounding rectangle.
        /// </summary>
        /// <returns>True if a bounding rectangle is important, False otherwise.</returns>
        public override bool DependOnRect()
        {
            // Radial brushes are rebuilt whenever the target rectangle changes.
            return true;
        }

        /// <summary>
        /// Accesses the property for Center value.
        /// </summary>
		public Point Center
        {
            get
            {
                return _center;
            }
            set
            {
                _center = value;
            }
        }
        #endregion
    }
}
