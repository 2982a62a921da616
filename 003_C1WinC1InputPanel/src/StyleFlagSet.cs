#region Using directives

using System;
using System.Collections;

#endregion

namespace C1.Win.C1InputPanel
{
    #region StyleFlagSet

    /// <summary>
    /// Contains a set of flags. 
    /// </summary>
    public class StyleFlagSet
    {
        #region Static

        /// <summary>
        /// static constructor
        /// </summary>
        static StyleFlagSet()
        {
            // One bit per StyleFlag enum member; bit 0 can be read but never set through the
            // indexer.
            _names = Enum.GetNames(typeof(StyleFlag));
            _length = _names.Length;
        }

        /// <summary>
        /// Parses a string and returns an index of flag in flags array.
        /// Returns true if string contains a valid flag type name; otherwise returns false.
        /// </summary>
        private static bool _StyleFlagFromName(string name, out int index)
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

        internal StyleFlagSet(InputStyle inputStyle)
        {
            _inputStyle = inputStyle;
            _values = new BitArray(_length, false);
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Sets (or gets) a flag at particular index.
        /// </summary>
        public bool this[StyleFlag styleFlag]
        {
            get
            {
                return _values[(int)styleFlag];
            }

            set
            {
                int index = (int)styleFlag;
                // Writes to index 0 are dropped, and only an actual change notifies the style.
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
            // Every bit is cleared without notifying.
            _values.SetAll(false);
        }
        #endregion

        #region Private stuff

        private InputStyle _inputStyle;
        private BitArray _values;

        #endregion
    }

    #endregion
}
