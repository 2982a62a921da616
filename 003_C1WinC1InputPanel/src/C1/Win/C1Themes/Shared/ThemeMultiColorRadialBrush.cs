using System.Drawing;
using System.Drawing.Drawing2D;

namespace C1.Win.C1Themes.Shared
{
    /// <summary>
    /// Implements a multi-color radial brush for ThemeBrushHelper class.
    /// </summary>
    internal class ThemeMultiColorRadialBrush : ThemeRadialBrush
    {
        /// <summary>
        /// Null until set or decoded; GetBrush then leaves the gradient brush's blend unset.
        /// </summary>
        private ColorBlend _interpolationColors;

        #region ** overrides

        /// <summary>
        /// Stores the brush properties into <see cref="Utils.ValuesStore"/> object.
        /// </summary>
        /// <param name="store">The <see cref="Utils.ValuesStore"/> to store brush properties to.</param>
        protected override void EncodeValues(Utils.ValuesStore store)
        {
            base.EncodeValues(store);

            // Stored after the center written by the base, and DecodeValues reads in that order.
            store.Add(Utils.Utils.ColorBlendToString(InterpolationColors));
        }

        /// <summary>
        /// Loads the brush properties from the <see cref="Utils.ValuesStore"/> object.
        /// </summary>
        /// <param name="store">The <see cref="Utils.ValuesStore"/> to obtain brush properties from.</param>
        /// <returns><b>True</b> if the brush properties are successfully loaded,
        /// <b>False</b> otherwise.</returns>
        protected override bool DecodeValues(Utils.ValuesStore store)
        {
            if (!base.DecodeValues(store)) return false;

            if (!store.Next() || !Utils.Utils.TryColorBlendFromString(store.Value, out _interpolationColors)) return false;

            return true;
        }

        /// <summary>
        /// Copies the state of another ThemeBrushBase.
        /// </summary>
        /// <param name="source">ThemeBrushBase to copy from.</param>
        public override void AssignFrom(ThemeBrushBase source)
        {
            base.AssignFrom(source);

            ThemeMultiColorRadialBrush other = source as ThemeMultiColorRadialBrush;

            if (other != null)
            {
                // Reference copy: both brushes share one ColorBlend object.
                _interpolationColors = other._interpolationColors;
            }
        }
        #endregion

        #region ** brush wrapper for C1ThemeProxy object

        /// <summary>
        /// Creates the brush instance.
        /// </summary>
        /// <param name="brushRect">Rectangle to be filled with the brush.</param>
        /// <returns>The created brush instance, or null if the rectangle is empty.</returns>
        public override Brush GetBrush(Rectangle brushRect)
        {
            if (brushRect.Width == 0 || brushRect.Height == 0)
            {
                return null;
            }

            PathGradientBrush brush = CreateBrush(brushRect);
            if (_interpolationColors != null)
            {
                brush.InterpolationColors = _interpolationColors;
            }

            return brush;
        }

        /// <summary>
        /// Compares two brushes for equality.
        /// </summary>
        /// <param name="other">Another brush to compare with.</param>
        /// <returns><b>True</b> if the brushes are equal, <b>False</b> otherwise.</returns>
        public override bool Equals(object other)
        {
            ThemeMultiColorRadialBrush o = other as ThemeMultiColorRadialBrush;

            // Equality uses center and interpolation colors, so two brushes differing in nothing
            // else are equal.
            return o != null &&
                this.Center == o.Center &&
                Utils.Utils.IsColorBlendEqual(InterpolationColors, o.InterpolationColors);
        }

        /// <summary>
        /// Gets the hash code for this brush.
        /// </summary>
        /// <returns>Hash code for this brush.</returns>
        public override int GetHashCode()
        {
            // Uses the ColorBlend's own hash, which may not match the value comparison used by
            // Equals.
            return
                Center.X ^
                Center.Y ^
                (InterpolationColors == null ? 0 : InterpolationColors.GetHashCode());
        }
        #endregion

        #region ** useful properties

        /// <summary>
        /// Colors and positions of the gradient.
        /// </summary>
        public ColorBlend InterpolationColors
        {
            get { return _interpolationColors; }
            set { _interpolationColors = value; }
        }
        #endregion
    }
}
