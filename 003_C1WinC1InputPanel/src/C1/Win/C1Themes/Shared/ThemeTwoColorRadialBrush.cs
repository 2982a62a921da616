using System.Drawing;
using System.Drawing.Drawing2D;

namespace C1.Win.C1Themes.Shared
{
    /// <summary>
    /// Implements a 2-color radial brush for ThemeBrushHelper class.
    /// </summary>
    internal class ThemeTwoColorRadialBrush : ThemeRadialBrush
    {
        /// <summary>
        /// Both colors default to transparent, so a brush made without colors paints nothing
        /// visible.
        /// </summary>
        static readonly Color _defaultCenterColor = Color.Transparent;
        static readonly Color _defaultSurroundColor = Color.Transparent;

        private Color _centerColor = _defaultCenterColor;
        private Color _surroundColor = _defaultSurroundColor;
        private Blend _blend;

        #region ** overrides

        /// <summary>
        /// Stores the brush properties into <see cref="Utils.ValuesStore"/> object.
        /// </summary>
        /// <param name="store">The <see cref="Utils.ValuesStore"/> to store brush properties to.</param>
        protected override void EncodeValues(Utils.ValuesStore store)
        {
            // The base writes the center first, so the store order is center, center color,
            // surround color, blend; DecodeValues must read in that same order.
            base.EncodeValues(store);

            store.Add(Utils.Utils.ColorToString(CenterColor));
            store.Add(Utils.Utils.ColorToString(SurroundColor));
            store.Add(Utils.Utils.BlendToString(Blend));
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

            // Decoding stops at the first missing or unparsable value and reports failure; fields
            // already read keep their new values.
            if (!store.Next() || !Utils.Utils.TryColorFromString(store.Value, out _centerColor)) return false;
            if (!store.Next() || !Utils.Utils.TryColorFromString(store.Value, out _surroundColor)) return false;

            if (!store.Next() || !Utils.Utils.TryBlendFromString(store.Value, out _blend)) return false;

            return true;
        }

        /// <summary>
        /// Copies the state of another ThemeBrushBase.
        /// </summary>
        /// <param name="source">ThemeBrushBase to copy from.</param>
        public override void AssignFrom(ThemeBrushBase source)
        {
            base.AssignFrom(source);

            ThemeTwoColorRadialBrush other = source as ThemeTwoColorRadialBrush;

            if (other != null)
            {
                _centerColor = other._centerColor;
                _surroundColor = other._surroundColor;
                // Reference copy: both brushes share one Blend object afterward.
                _blend = other._blend;
            }
        }
        #endregion

        #region ** brush wrapper for C1ThemeProxy object

        /// <summary>
        /// Creates the brush instance.
        /// </summary>
        /// <param name="brushRect">Rectangle to be filled with the brush.</param>
        /// <returns>The created brush instance, or null if an error occurs.</returns>
        public override Brush GetBrush(Rectangle brushRect)
        {
            // Zero width or height returns null, so callers must handle having no brush.
            if (brushRect.Width == 0 || brushRect.Height == 0)
            {
                return null;
            }

            PathGradientBrush brush = CreateBrush(brushRect);

            brush.CenterColor = CenterColor;
            // One surround color is applied to the whole ellipse edge.
            brush.SurroundColors = new Color[] { SurroundColor };

            if (_blend != null)
            {
                brush.Blend = _blend;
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
            ThemeTwoColorRadialBrush o = other as ThemeTwoColorRadialBrush;

            // Colors are compared by ARGB value, so a named color equals the same unnamed color.
            return o != null &&
                this.Center == o.Center &&
                this.CenterColor.ToArgb() == o.CenterColor.ToArgb() &&
                this.SurroundColor.ToArgb() == o.SurroundColor.ToArgb() &&
                Utils.Utils.IsBlendEqual(Blend, o.Blend);
        }

        /// <summary>
        /// Gets the hash code for this brush.
        /// </summary>
        /// <returns>Hash code for this brush.</returns>
        public override int GetHashCode()
        {
            return
                Center.X ^
                Center.Y ^
                CenterColor.GetHashCode() ^
                SurroundColor.GetHashCode() ^
                (Blend == null ? 0 : Blend.GetHashCode());
        }
        #endregion

        #region ** useful properties

        /// <summary>
        /// The color at the center of the gradient.
        /// </summary>
        public Color CenterColor
        {
          
            get { return _centerColor; }
            set { _centerColor = value;  }
        }

        /// <summary>
        /// The color at the edge of the gradient.
        /// </summary>
        public Color SurroundColor
        {
            get { return _surroundColor; }
            set { _surroundColor = value; }
        }

        /// <summary>
        /// Blend for the gradient.
        /// </summary>
        public Blend Blend
        {
            get { return _blend; }
            set { _blend = value; }
        }
        #endregion
    }
}
