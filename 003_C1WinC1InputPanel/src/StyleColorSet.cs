/*
 * Keeps one Color per StyleColor value, indexed by the enum's integer value, with a lazily built
 * SolidBrush cached beside each color. Changing a color through the indexer disposes that slot's
 * cached brush and calls NotifyStyleChanged on the owning InputStyle. GetBrush rebuilds the brush
 * on next use. BrushProvider wraps a slot for drawing code and hands out the cached brush, which
 * stays owned by the set.
 */
#region Using directives

using System;
using System.Drawing;
using C1.Framework;


#endregion

namespace C1.Win.C1InputPanel
{
    #region StyleColorSet

    /// <summary>
    /// And an array of colors that are used in the <see cref="InputStyle"/>.
    /// </summary>
    public class StyleColorSet
    {
        #region Static

        /// <summary>
        /// static constructor
        /// </summary>
        static StyleColorSet()
        {
            // Array lengths come from the enum's name count, so each StyleColor member cast to int
            // must lie in 0..n-1 to index them.
            _names = Enum.GetNames(typeof(StyleColor));
            _length = _names.Length;
        }

        /// <summary>
        /// Parses a string and returns an index in style color array.
        /// Returns true if string contains a valid color type name; otherwise returns false.
        /// </summary>
        private static bool _StyleColorFromName(string name, out int index)
        {
            if (!string.IsNullOrEmpty(name))
            {
                // Position 0 is skipped and case is ignored; a null, empty or unknown name gives
                // index 0 and false.
                for (int i = 1; i < _length; i++)
                {
                    if (name.Equals(_names[i], StringComparison.OrdinalIgnoreCase))
                    {
                        index = i;
                        return true;
                    }
                }
            }

            index = 0;
            return false;
        }

        private static string[] _names;
        private static int _length;

        #endregion

        #region Construction

        internal StyleColorSet(InputStyle inputStyle)
        {
            _inputStyle = inputStyle;
            _colors = new Color[_length];
            _brushes = new Brush[_length];
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Sets (or gets) a color at particular index.
        /// </summary>
        public Color this[StyleColor styleColor]
        {
            get
            {
                return _colors[(int)styleColor];
            }

            set
            {
                int index = (int)styleColor;

                // Slot 0 and an unchanged value are ignored. On a change, a brush returned earlier
                // by GetBrush is disposed here, so a caller still holding it would be holding a
                // disposed brush.
                if (_colors[index] != value && index > 0)
                {
                    _colors[index] = value;

                    var brush = _brushes[index];
                    if (brush != null)
                    {
                        _brushes[index] = null;
                        brush.Dispose();
                    }

                    _inputStyle.NotifyStyleChanged();
                }
            }
        }

        /// <summary>
        /// Returns the brush corresponding to the specified color type.
        /// </summary>
        public Brush GetBrush(StyleColor styleColor)
        {
            // Returns null while the color is Color.Empty. Otherwise the first call creates and
            // caches a SolidBrush, and later calls return that same object until the color changes
            // or Clear runs.
            int index = (int)styleColor;

            var brush = _brushes[index];
            if (brush == null)
            {
                var color = _colors[index];

                if (!color.IsEmpty)
                {
                    brush = new SolidBrush(color);
                    _brushes[index] = brush;
                }
            }

            return brush;
        }
       
        #endregion

        #region Internal stuff

        internal IBrushProvider GetBrushProvider(StyleColor styleColor)
        {
            return new BrushProvider(this, styleColor);
        }

        internal void Clear()
        {
            // Skips slot 0, empties every other color and disposes cached brushes, without
            // notifying the InputStyle.
            for (int index = 1; index < _length; index++)
            {
                _colors[index] = Color.Empty;

                var brush = _brushes[index];
                if (brush != null)
                {
                    _brushes[index] = null;
                    brush.Dispose();
                }
            }
        }

        #endregion

        #region Private stuff   

        private InputStyle _inputStyle;
        private Color[] _colors;
        private Brush[] _brushes;

        private class BrushProvider : IBrushProvider
        {
            internal BrushProvider(StyleColorSet colorSet, StyleColor styleColor)
            {
                _colorSet = colorSet;
                _styleColor = styleColor;
            }

            /// <summary>
            /// Always false because GetBrush returns the set's cached brush; disposing it would
            /// leave a disposed brush in the cache for the next caller.
            /// </summary>
            public bool DisposeBrushAfterUse
            {
                get {
                    return false;
                }
            }

            /// <summary>
            /// The rectangle is ignored since a solid color brush is the same for any painted area.
            /// </summary>
            public Brush GetBrush(Rectangle brushRect)
            {
                return _colorSet.GetBrush(_styleColor);
            }

            public Color GetBrushColor()
            {
                return _colorSet[_styleColor];
            }

            readonly StyleColorSet _colorSet;
            readonly StyleColor _styleColor;
        }
        #endregion
    }

    #endregion
}
