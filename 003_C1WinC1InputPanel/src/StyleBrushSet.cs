/*
 * Holds, for each StyleBrush value, one of three brush sources: a plain color, a caller-supplied
 * brush or a theme brush. They sit in parallel arrays indexed by the enum's integer value, next to
 * a cache of built brushes. Assigning any source clears the other two for that slot, disposes the
 * cached brush and calls NotifyStyleChanged on the owning InputStyle. Drawing code reaches a slot
 * through BrushProvider, which resolves it lazily in the order cached brush, color, theme brush.
 * It fills the cache whenever the result does not depend on the painted rectangle.
 */
#region Using directives

using System;
using System.Drawing;
using C1.Framework;
using C1.Win.C1Themes.Shared;

#endregion

namespace C1.Win.C1InputPanel
{
    #region StyleBrushSet

    /// <summary>
    /// Contains user-defined brushes or control colors.
    /// </summary>
    public class StyleBrushSet
    {
        #region Static

        /// <summary>
        /// static constructor
        /// </summary>
        static StyleBrushSet()
        {
            // The instance arrays are sized from the enum's name count, so a StyleBrush member
            // cast to int must fall within 0..n-1 to index them.
            _names = Enum.GetNames(typeof(StyleBrush));
            _length = _names.Length;
        }

        /// <summary>
        /// Parses a string and returns an index in style brush array.
        /// Returns true if string contains a valid brush type name; otherwise returns false.
        /// </summary>
        private static bool _StyleBrushFromName(string name, out int index)
        {
            if (!string.IsNullOrEmpty(name))
            {
                // Matching starts at position 1, so the name at position 0 is never accepted; the
                // comparison ignores case, and a null, empty or unknown name yields index 0 and
                // false.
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

        internal StyleBrushSet(InputStyle inputStyle)
        {
            _inputStyle = inputStyle;
            _colors = new Color[_length];
            _themeBrushes = new ThemeBrushBase[_length];
            _cachedBrushes = new Brush[_length];
        }

        #endregion

        #region Public methods

        /// <summary>
        /// The provider keeps only a reference to this set and the slot, so each GetBrush call sees
        /// the set's contents at that moment rather than a snapshot.
        /// </summary>
        internal IBrushProvider GetBrushProvider(StyleBrush styleBrush)
        {
            return new BrushProvider(this, styleBrush);
        }

        internal IBrushProvider GetBrushProvider(StyleBrush styleBrush, Rectangle fixedBrushRect)
        {
            return new BrushProvider(this, styleBrush, fixedBrushRect);
        }

        /// <summary>
        /// Assigns a color to this brush.
        /// </summary>
        public void SetColor(StyleBrush styleBrush, Color color)
        {
            // Slot 0 and an unchanged color are ignored without notification. Otherwise the theme
            // brush is dropped and the cached brush disposed, including one handed out earlier, so
            // the next GetBrush builds a SolidBrush from the new color.
            int index = (int)styleBrush;

            if (_colors[index] != color && index > 0)
            {
                _colors[index] = color;
                _themeBrushes[index] = null;

                var brush = _cachedBrushes[index];
                if (brush != null)
                {
                    _cachedBrushes[index] = null;
                    brush.Dispose();
                }

                _inputStyle.NotifyStyleChanged();
            }
        }

        /// <summary>
        /// Assigns a brush to this brush.
        /// </summary>
        public void SetBrush(StyleBrush styleBrush, Brush brush)
        {
            // Comparison is by reference, so passing the same brush object again does nothing. The
            // passed brush becomes the slot's cached brush and is disposed by this set when later
            // replaced or cleared. Its color is recorded only for a SolidBrush, so any other brush
            // type leaves the stored color as Color.Empty.
            int index = (int)styleBrush;

            var oldBrush = _cachedBrushes[index];
            if (!object.ReferenceEquals(oldBrush, brush) && index > 0)
            {
                var solidBrush = brush as SolidBrush;
                _colors[index] = solidBrush != null ? solidBrush.Color : Color.Empty;
                _themeBrushes[index] = null;
                _cachedBrushes[index] = brush;

                if (oldBrush != null)
                {
                    oldBrush.Dispose();
                }

                _inputStyle.NotifyStyleChanged();
            }
        }

        #endregion

        #region Internal stuff

        internal void SetThemeBrush(StyleBrush styleBrush, ThemeBrushBase themeBrush)
        {
            // There is no slot-0 guard here; ThemeBrushBase.IsBrushesEqual decides whether
            // anything changed, and only then is the color cleared, the cached brush disposed and
            // the InputStyle notified.
            int index = (int)styleBrush;

            if (!ThemeBrushBase.IsBrushesEqual(_themeBrushes[index], themeBrush))
            {
                _colors[index] = Color.Empty;

                var brush = _cachedBrushes[index];
                if (brush != null)
                {
                    _cachedBrushes[index] = null;
                    brush.Dispose();
                }

                _themeBrushes[index] = themeBrush;

                _inputStyle.NotifyStyleChanged();
            }
        }

        internal Color GetColor(int index)
        {
            return _colors[index];
        }

        internal ThemeBrushBase GetThemeBrush(int index)
        {
            return _themeBrushes[index];
        }

        internal Brush GetCachedBrush(int index)
        {
            return _cachedBrushes[index];
        }

        /// <summary>
        /// Stores without disposing any previous entry; BrushProvider calls it only after finding
        /// the slot's cache empty.
        /// </summary>
        internal void SetCachedBrush(int index, Brush brush)
        {
            _cachedBrushes[index] = brush;
        }

        internal void Clear()
        {
            // Starts at 1 like the setters, returns every slot to no color, no theme brush and no
            // cached brush, disposes cached brushes and sends no notification.
            for (int index = 1; index < _length; index++)
            {
                _colors[index] = Color.Empty;
                _themeBrushes[index] = null;

                var brush = _cachedBrushes[index];
                if (brush != null)
                {
                    _cachedBrushes[index] = null;
                    brush.Dispose();
                }
            }
        }

        #endregion

        #region Private stuff

        private InputStyle _inputStyle;
        private Color[] _colors;
        private ThemeBrushBase[] _themeBrushes;
        private Brush[] _cachedBrushes;

        private class BrushProvider : IBrushProvider
        {
            internal BrushProvider(StyleBrushSet brushSet, StyleBrush styleBrush)
            {
                _brushSet = brushSet;
                _styleBrush = (int)styleBrush;
            }

            internal BrushProvider(StyleBrushSet brushSet, StyleBrush styleBrush, Rectangle fixedBrushRect)
            {
                _brushSet = brushSet;
                _styleBrush = (int)styleBrush;
                _fixedBrushRect = fixedBrushRect;
            }

            /// <summary>
            /// True only for a rectangle-dependent theme brush, the one case where GetBrush returns
            /// a fresh brush that is never stored in the cache, so the caller has to dispose it;
            /// every other brush stays owned by the set.
            /// </summary>
            public bool DisposeBrushAfterUse
            {
                get
                {
                    var themeBrush = _brushSet.GetThemeBrush(_styleBrush);
                    return themeBrush != null && themeBrush.DependOnRect();
                }
            }

            /// <summary>
            /// Resolution order is cache, then color, then theme brush, else null. A color or a
            /// rectangle-independent theme brush is built once and cached, so later calls return
            /// the same object.
            /// </summary>
            public Brush GetBrush(Rectangle brushRect)
            {
                var brush = _brushSet.GetCachedBrush(_styleBrush);
                if (brush != null)
                {
                    return brush;
                }

                var color = _brushSet.GetColor(_styleBrush);
                if (!color.IsEmpty)
                {
                    brush = new SolidBrush(color);
                    _brushSet.SetCachedBrush(_styleBrush, brush);
                    return brush;
                }

                var themeBrush = _brushSet.GetThemeBrush(_styleBrush);
                if (themeBrush != null)
                {
                    if (!themeBrush.DependOnRect())
                    {
                        brush = themeBrush.GetBrush(Rectangle.Empty);
                        _brushSet.SetCachedBrush(_styleBrush, brush);
                        return brush;
                    }
                    else
                    {
                        // A fixed rectangle with positive width overrides the painted one; the
                        // result is then grown by one pixel on each side, e.g. (10,10,100,20)
                        // becomes (9,9,102,22).
                        if (_fixedBrushRect.Width > 0)
                        {
                            brushRect = _fixedBrushRect;
                        }
                        brushRect.Inflate(1, 1);
                        return themeBrush.GetBrush(brushRect);
                    }
                }

                return null;
            }

            /// <summary>
            /// Returns the stored color, set by SetColor or taken from a SolidBrush passed to
            /// SetBrush. Failing that, it returns the color of a ThemeSolidBrush; any other theme
            /// brush gives Color.Empty.
            /// </summary>
            public Color GetBrushColor()
            {
                var color = _brushSet.GetColor(_styleBrush);
                if (!color.IsEmpty)
                {
                    return color;
                }

                var themeBrush = _brushSet.GetThemeBrush(_styleBrush) as ThemeSolidBrush;
                if (themeBrush != null)
                {
                    return themeBrush.Color;
                }

                return Color.Empty;
            }

            readonly StyleBrushSet _brushSet;
            readonly int _styleBrush;
            readonly Rectangle _fixedBrushRect;
        }
        #endregion
    }

    #endregion
}
