#region Using directives

using System;

#endregion

namespace C1.Win.C1InputPanel
{
    #region StyleFontSet

    /// <summary>
    /// Contains a set of fonts.
    /// </summary>
    public class StyleFontSet
    {
        #region Static

        /// <summary>
        /// static constructor
        /// </summary>
        static StyleFontSet()
        {
            // One StyleFontDelta per StyleFont enum member, including slot 0.
            _names = Enum.GetNames(typeof(StyleFont));
            _length = _names.Length;
        }

        /// <summary>
        /// Parses a string and returns an index of font in fonts array.
        /// Returns true if string contains a valid font type name; otherwise returns false.
        /// </summary>
        private static bool _StyleFontFromName(string name, out int index)
        {
            if (!string.IsNullOrEmpty(name))
            {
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

        /// <summary>
        /// All slots are filled eagerly, so the indexer never returns null, even for slot 0.
        /// </summary>
        internal StyleFontSet(InputStyle inputStyle)
        {
            _values = new StyleFontDelta[_length];

            for (int i = 0; i < _length; i++)
            {
                _values[i] = new StyleFontDelta(inputStyle);
            }
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Returns the font delta corresponding to the specified font type.
        /// </summary>
        public StyleFontDelta this[StyleFont styleFont]
        {
            get
            {
                return _values[(int)styleFont];
            }
        }

        #endregion

        #region Internal stuff

        /// <summary>
        /// Clears the culculated font cache of all types.
        /// </summary>
        internal void ClearCache()
        {
            // Only the derived fonts are dropped; the settings stay as they are.
            for (int i = 0; i < _length; i++)
            {
                _values[i].ClearFontCache();
            }
        }

        internal void Clear()
        {
            for (int i = 0; i < _length; i++)
            {
                // Reset notifies the style only for deltas that had settings, so this can raise
                // several notifications.
                _values[i].Reset();
            }
        }

        #endregion

        #region Private stuff

        private StyleFontDelta[] _values;

        #endregion
    }

    #endregion
}
