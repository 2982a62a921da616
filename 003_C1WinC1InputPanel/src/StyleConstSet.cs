#region Using directives

using System;

#endregion

namespace C1.Win.C1InputPanel
{
    #region StyleConstSet

    /// <summary>
    /// Contains a set of constants.
    /// </summary>
    public class StyleConstSet
    {
        #region Static

        /// <summary>
        /// static constructor
        /// </summary>
        static StyleConstSet()
        {
            // One value slot per StyleConst enum member; slot 0 is read-only through the indexer.
            _names = Enum.GetNames(typeof(StyleConst));
            _length = _names.Length;
        }

        /// <summary>
        /// Parses a string and returns an index of flag in values array.
        /// Returns true if string contains a valid constant type name; otherwise returns false.
        /// </summary>
        private static bool _StyleConstFromName(string name, out int index)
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

        internal StyleConstSet(InputStyle inputStyle)
        {
            _inputStyle = inputStyle;
            _values = new int[_length];
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Sets (or gets) a constant at particular index.
        /// </summary>
        public int this[StyleConst styleConst]
        {
            get
            {
                return _values[(int)styleConst];
            }

            set
            {
                int index = (int)styleConst;
                // Negative values are clamped to 0, so every stored constant is non-negative.
                if (value < 0)
                {
                    value = 0;
                }

                // Slot 0 and unchanged values are ignored, and only a real change notifies the
                // style.
                if (_values[index] != value && index > 0)
                {
                    _values[index] = value;

                    _inputStyle.NotifyStyleChanged();
                }
            }
        }

        #endregion

        #region Internal stuff

        internal void Clear()
        {
            // Every slot, including 0, is reset to zero without notifying.
            Array.Clear(_values, 0, _length);
        }
        #endregion

        #region Private stuff

        private InputStyle _inputStyle;
        private int[] _values;

        #endregion
    }

    #endregion
}
