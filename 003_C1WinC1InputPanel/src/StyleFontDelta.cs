/*
 * Applies optional overrides to a caller's base font in GetFont: family, size, size factor and
 * delta, minimum and maximum size, and individual style bits. A single SpecificFont can instead
 * replace the base font outright. A bit in _useFlags marks each override that has been set, and
 * only marked overrides are applied. Every setter that makes a change clears the computed-font
 * cache and calls NotifyStyleChanged on the owning InputStyle. GetFont caches its first result in
 * _baseFont/_resultFont and results for further base fonts in _fontMap, until the cache is
 * cleared.
 */
#region Using directives

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Text;
using C1.Win.C1InputPanel.Localization;

#endregion

namespace C1.Win.C1InputPanel
{
    #region StyleFontDelta

    /// <summary>
    /// Represents a set of font overloads that calculate resultant font character based on the specified font.
    /// </summary>
    public class StyleFontDelta
    {
        #region Construction

        /// <summary>
        /// static constructor
        /// </summary>
        static StyleFontDelta()
        {
            // The installed families are copied into a static array once, when the type is first
            // used, and the collection is then disposed; fonts installed afterwards are not found
            // by _InstalledFands.
            var installedFonts = new InstalledFontCollection();
            _installedFamilies = installedFonts.Families;
            installedFonts.Dispose();
        }

        internal StyleFontDelta(InputStyle inputStyle)
        {
            _inputStyle = inputStyle;
        }
         
        #endregion

        #region Internal state

        /// <summary>
        /// One bit per override; a set bit means GetFont applies the matching field, whether or not
        /// its value equals the field's initial value.
        /// </summary>
        [Flags]
        private enum UseFlags
        {
            None = 0,
            SpecificFont = 0x01,
            FamilyName = 0x02,
            Size = 0x04,
            SizeFactor = 0x08,
            SizeDelta = 0x10,
            MaxSize = 0x20,
            MinSize = 0x40,
            Bold = 0x80,
            Italic = 0x100,
            Strikeout = 0x200,
            Underline = 0x400,            
        }

        /// <summary>
        /// True when no override bit is set; a SpecificFont counts as one, while a FamilyName that
        /// matched no installed family does not.
        /// </summary>
        internal bool IsEmpty()
        {
            return _useFlags == UseFlags.None;
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Sets or gets the specific font.
        /// If the specific font is defined, it overrides any other settings ((FamilyName, Size, Bold, Italic, Strikeout, Underline, SizeFactor, SizeDelta, MinSize, MaxSize).
        /// </summary>
        public Font SpecificFont
        {
            get
            {
                return _specificFont;
            }

            set
            {
                // A change is either null to a font or a font to anything Font.Equals rejects.
                // Assigning null clears the SpecificFont bit, sending GetFont back to the
                // individual overrides.
                var oldFont = _specificFont;
                if ((oldFont == null && value != null) || (oldFont != null && !oldFont.Equals(value)))
                {
                    _specificFont = value;
                    _UpdateUseFlags(UseFlags.SpecificFont, value != null);

                    _NotifyFontChanged();
                }
            }
        }

        /// <summary>
        /// Sets or gets the name of font family to be used if the SpecificFont is not defined.
        /// </summary>
        public string FamilyName
        {
            get
            {
                return _familyName;
            }

            set
            {
                // null is stored as an empty string. The comparison ignores case, so a value
                // differing only in case keeps the old spelling and sends no notification. The
                // FamilyName bit is set only when the name matches an installed family; otherwise
                // the name is kept but GetFont uses the base font's family.
                if (value == null)
                {
                    value = string.Empty;
                }

                if (!_familyName.Equals(value, StringComparison.OrdinalIgnoreCase))
                {
                    _familyName = value;
                    _UpdateUseFlags(UseFlags.FamilyName, _InstalledFands(value) != null);

                    _NotifyFontChanged();
                }
            }
        }

        /// <summary>
        /// Sets or gets a system font bold (light vs. normal) style to be wused if the SpecificFont is not defined.
        /// </summary>
        public bool Bold
        {
            get
            {
                return _fontStyle.HasFlag(FontStyle.Bold);
            }

            set
            {
                // The first assignment always records the bit, even when the value equals the
                // current one, so explicitly setting false removes bold from a bold base font.
                // Once set, the bit stays until Reset; Italic, Strikeout and Underline follow the
                // same pattern.
                if (!_FlagUsed(UseFlags.Bold) || Bold != value)
                {
                    if (value)
                    {
                        _fontStyle |= FontStyle.Bold;
                    }
                    else
                    {
                        _fontStyle &= ~FontStyle.Bold;
                    }
                    _UpdateUseFlags(UseFlags.Bold, true);

                    _NotifyFontChanged();
                }
            }
        }

        /// <summary>
        /// Sets or gets a system font italic style to be wused if the SpecificFont is not defined.
        /// </summary>
        public bool Italic
        {
            get
            {
                return _fontStyle.HasFlag(FontStyle.Italic);
            }

            set
            {
                if (!_FlagUsed(UseFlags.Italic) || Italic != value)
                {
                    if (value)
                    {
                        _fontStyle |= FontStyle.Italic;
                    }
                    else
                    {
                        _fontStyle &= ~FontStyle.Italic;
                    }
                    _UpdateUseFlags(UseFlags.Italic, true);

                    _NotifyFontChanged();
                }
            }
        }

        /// <summary>
        /// Sets or gets a system font strikeout (a horizontal line through the font) style to be wused if the SpecificFont is not defined.
        /// </summary>
        public bool Strikeout
        {
            get
            {
                return _fontStyle.HasFlag(FontStyle.Strikeout);
            }

            set
            {
                if (!_FlagUsed(UseFlags.Strikeout) || Strikeout != value)
                {
                    if (value)
                    {
                        _fontStyle |= FontStyle.Strikeout;
                    }
                    else
                    {
                        _fontStyle &= ~FontStyle.Strikeout;
                    }
                    _UpdateUseFlags(UseFlags.Strikeout, true);

                    _NotifyFontChanged();
                }
            }
        }

        /// <summary>
        /// Sets or gets a system font underline (a line under the text) style to be wused if the SpecificFont is not defined.
        /// </summary>
        public bool Underline
        {
            get
            {
                return _fontStyle.HasFlag(FontStyle.Underline);
            }

            set
            {
                if (!_FlagUsed(UseFlags.Underline) || Underline != value)
                {
                    if (value)
                    {
                        _fontStyle |= FontStyle.Underline;
                    }
                    else
                    {
                        _fontStyle &= ~FontStyle.Underline;
                    }
                    _UpdateUseFlags(UseFlags.Underline, true);

                    _NotifyFontChanged();
                }
            }
        }

        /// <summary>
        /// Sets or gets the size of the font to be used if the SpecificFont is not defined.
        /// </summary>
        public float Size
        {
            get
            {
                return _fontSize;
            }

            set
            {
                // Values outside 0.1..1000, NaN and infinities are dropped silently, leaving the
                // old size and flag as they were. A set Size replaces the base size in GetFont and
                // bypasses SizeFactor, SizeDelta, MinSize and MaxSize.
                if (value < 0.1f || value > 1000f || float.IsInfinity(value) || float.IsNaN(value))
                {
                    return;
                }

                if (!_FlagUsed(UseFlags.Size) || _fontSize != value)
                {
                    _fontSize = value;
                    _UpdateUseFlags(UseFlags.Size, true);

                    _NotifyFontChanged();
                }
            }
        }

        /// <summary>
        /// Sets or gets the minimum size of the font to be used if the SpecificFont is not defined.
        /// </summary>
        public float MinSize
        {
            get
            {
                return _minSize;
            }

            set
            {
                // Same range check as Size. The NaN initial value never reaches GetFont, because
                // the flag, not the value, decides whether a bound is used.
                if (float.IsNaN(value) || value < 0.1f || value > 1000f || float.IsInfinity(value))
                {
                    return;
                }

                if (!_FlagUsed(UseFlags.MinSize) || _minSize != value)
                {
                    _minSize = value;
                    _UpdateUseFlags(UseFlags.MinSize, true);

                    _NotifyFontChanged();
                }
            }
        }

        /// <summary>
        /// Sets or gets the maximum size of the font to be used if the SpecificFont is not defined.
        /// </summary>
        public float MaxSize
        {
            get
            {
                return _maxSize;
            }

            set
            {
                if (float.IsNaN(value) || value < 0.1f || value > 1000f || float.IsInfinity(value))
                {
                    return;
                }

                if (!_FlagUsed(UseFlags.MaxSize) || _maxSize != value)
                {
                    _maxSize = value;
                    _UpdateUseFlags(UseFlags.MaxSize, true);

                    _NotifyFontChanged();
                }
            }
        }

        /// <summary>
        /// Sets or gets the resulting font size multiplier if the SpecificFont is not defined.
        /// </summary>
        public float SizeFactor
        {
            get
            {
                return _sizeFactor;
            }

            set
            {
                // No range check here; GetFont clamps the scaled size afterwards, to
                // MinSize/MaxSize when those are set, otherwise to 0.1..1000.
                if (!_FlagUsed(UseFlags.SizeFactor) || _sizeFactor != value)
                {
                    _sizeFactor = value;
                    _UpdateUseFlags(UseFlags.SizeFactor, true);

                    _NotifyFontChanged();
                }
            }
        }

        /// <summary>
        /// Sets or gets the resulting font size increment if the SpecificFont is not defined.
        /// </summary>
        public float SizeDelta
        {
            get
            {
                return _sizeDelta;
            }

            set
            {
                // Negative deltas are accepted; the summed size is clamped in GetFont the same way
                // as SizeFactor's product.
                if (!_FlagUsed(UseFlags.SizeDelta) || _sizeDelta != value)
                {
                    _sizeDelta = value;
                    _UpdateUseFlags(UseFlags.SizeDelta, true);

                    _NotifyFontChanged();
                }
            }
        }

        /// <summary>
        /// Returns a resultant font object based on the specified font and current delta settings.
        /// </summary>
        public Font GetFont(Font baseFont, float fontZoomFactor = 1.0f)
        {
            Font result;

            // A SpecificFont takes precedence over every other setting and over baseFont. The
            // first result is cached in _resultFont and returned by later calls; it is rebuilt at
            // the zoomed size when the factor differs from 1 by more than 1e-5.
            if (_specificFont != null)
            {
                if (_resultFont != null)
                {
                    return _resultFont;
                }

                result = _specificFont;

                if (Math.Abs(fontZoomFactor - 1.0f) > 1e-5f)
                {
                    result = new Font(result.FontFamily, _ZoomedSize(result.Size, fontZoomFactor), result.Style, result.Unit, result.GdiCharSet, result.GdiVerticalFont);
                }

                _resultFont = result;
                return result;
            }

            // With no overrides and a zoom of exactly 1, the base font itself is returned and no
            // Font is created; a null base font is also passed straight through.
            if (baseFont == null || (_useFlags == UseFlags.None && fontZoomFactor == 1.0f))
            {
                return baseFont;
            }

            // Single-slot cache for the first base font seen; like _fontMap, it is keyed by the
            // base font alone.
            if (baseFont.Equals(_baseFont))
            {
                return _resultFont;
            }

            // The dictionary is created only when a second distinct base font arrives, and its
            // lookup is skipped on that call because it is still empty.
            if (_baseFont != null)
            {
                if (_fontMap == null)
                {
                    _fontMap = new Dictionary<Font, Font>();
                }
                else
                {
                    if (_fontMap.TryGetValue(baseFont, out result))
                    {
                        return result;
                    }
                }
            }

            FontFamily fontFamily;
            if (_FlagUsed(UseFlags.FamilyName))
            {
                fontFamily = _InstalledFands(_familyName);
            }
            else
            {
                fontFamily = baseFont.FontFamily;
            }

            float fontSize;
            FontStyle fontStyle;

            // With Size set, e.g. 9 at zoom 1.5, the size is 13.5. Otherwise the base size in
            // points is scaled, shifted and clamped. E.g. base 10pt, SizeFactor 1.5, SizeDelta 2,
            // MaxSize 16, zoom 1.25 gives 10*1.5=15, then +2.5 gives 17.5, and the zoomed max is
            // 20, so 17.5 stays. The factor applies to the unzoomed base size, while the delta and
            // bounds are zoomed.
            if (_FlagUsed(UseFlags.Size))
            {
                fontSize = _ZoomedSize(_fontSize, fontZoomFactor);
            }
            else
            {
                fontSize = baseFont.SizeInPoints;

                if (_FlagUsed(UseFlags.SizeFactor))
                {
                    fontSize *= _sizeFactor;
                }

                if (_FlagUsed(UseFlags.SizeDelta))
                {
                    fontSize += _ZoomedSize(_sizeDelta, fontZoomFactor);
                }

                if (_FlagUsed(UseFlags.MinSize))
                {
                    float minSize = _ZoomedSize(_minSize, fontZoomFactor);
                    if (fontSize < minSize)
                    {
                        fontSize = minSize;
                    }
                }
                else if (fontSize < 0.1f)
                {
                    fontSize = 0.1f;
                }

                if (_FlagUsed(UseFlags.MaxSize))
                {
                    float maxSize = _ZoomedSize(_maxSize, fontZoomFactor);
                    if (fontSize > maxSize)
                    {
                        fontSize = maxSize;
                    }
                }
                else if (fontSize > 1000f)
                {
                    fontSize = 1000f;
                }
            }

            // Each style bit whose flag is set is cleared and then copied from _fontStyle, so only
            // overridden bits differ from the base font's style.
            fontStyle = baseFont.Style;

            if (_FlagUsed(UseFlags.Bold))
            {
                fontStyle &= ~FontStyle.Bold;
                fontStyle |= _fontStyle & FontStyle.Bold;
            }

            if (_FlagUsed(UseFlags.Italic))
            {
                fontStyle &= ~FontStyle.Italic;
                fontStyle |= _fontStyle & FontStyle.Italic;
            }

            if (_FlagUsed(UseFlags.Strikeout))
            {
                fontStyle &= ~FontStyle.Strikeout;
                fontStyle |= _fontStyle & FontStyle.Strikeout;
            }

            if (_FlagUsed(UseFlags.Underline))
            {
                fontStyle &= ~FontStyle.Underline;
                fontStyle |= _fontStyle & FontStyle.Underline;
            }

            // The Font constructor throws ArgumentException for a style the family does not
            // support, so an unavailable combination is replaced with the nearest one first.
            if (!fontFamily.IsStyleAvailable(fontStyle))
            {
                fontStyle = _GetClosestFontStyle(fontFamily, fontStyle);
            }

            // This Font constructor measures size in points, matching the SizeInPoints value used
            // above.
            result = new Font(fontFamily, fontSize, fontStyle);

            // The first computed result fills the single slot. Later ones go into _fontMap, which
            // exists by then because it is created whenever _baseFont is already set.
            if (_baseFont != null)
            {
                _fontMap.Add(baseFont, result);
            }
            else
            {
                _baseFont = baseFont;
                _resultFont = result;
            }

            return result;
        }

        /// <summary>
        /// Clears the calculated font cache.
        /// </summary>
        public void ClearFontCache()
        {
            // Drops references to every cached result; the next GetFont call recomputes from the
            // current settings.
            if (_fontMap != null)
            {
                _fontMap.Clear();
            }
            _baseFont = null;
            _resultFont = null;
        }

        /// <summary>
        /// Clears all settings.
        /// </summary>
        public void Reset()
        {
            ClearFontCache();

            // Does nothing and sends no notification when no override bit is set; otherwise every
            // field returns to its initial value and _fontMap is released.
            if (_useFlags != UseFlags.None)
            {
                _fontMap = null;
                _useFlags = UseFlags.None;
                _specificFont = null;
                _familyName = string.Empty;
                _fontStyle = FontStyle.Regular;
                _fontSize = 9;
                _minSize = float.NaN;
                _maxSize = float.NaN;
                _sizeFactor = 1;
                _sizeDelta = 0;
                _inputStyle.NotifyStyleChanged();
            }
        }

        #endregion

        #region Private stuff

        private static FontFamily[] _installedFamilies;

        private InputStyle _inputStyle;
        private Dictionary<Font, Font> _fontMap;
        private Font _baseFont;
        private Font _resultFont;
        private Font _specificFont;
        private string _familyName = string.Empty;
        private FontStyle _fontStyle;
        private float _fontSize = 9f;
        private float _minSize = float.NaN;
        private float _maxSize = float.NaN;
        private float _sizeFactor = 1f;
        private float _sizeDelta;

        UseFlags _useFlags;

        private void _UpdateUseFlags(UseFlags flags, bool value)
        {
            if (value)
            {
                _useFlags |= flags;
            }
            else
            {
                _useFlags &= ~flags;
            }
        }

        private bool _FlagUsed(UseFlags flags)
        {
            // True only when every bit of the mask is set; each caller passes a single bit.
            return (_useFlags & flags) == flags;
        }

        private void _NotifyFontChanged()
        {
            // The cache is cleared before notifying, so a GetFont call made in response to the
            // notification already sees the new settings.
            ClearFontCache();
            _inputStyle.NotifyStyleChanged();
        }

        private static float _ZoomedSize(float size, float zoom)
        {
            // Rounds the product to three decimals, e.g. 11 * 1.1234 = 12.3574 becomes 12.357.
            return (float)(Math.Round(size * zoom * 1000d) / 1000d);
        }

        private static FontStyle _GetClosestFontStyle(FontFamily fontFamily, FontStyle fontStyle)
        {
            // Keeps Underline and Strikeout and tries, in order: neither bold nor italic, italic,
            // bold, bold italic. It then drops them and tries Regular, Italic, Bold, and finally
            // returns Bold|Italic without checking it. E.g. Bold|Underline on a family without
            // bold first tries plain Underline.
            fontStyle &= ~(FontStyle.Bold | FontStyle.Italic);

            if (!fontFamily.IsStyleAvailable(fontStyle))
            {
                fontStyle |= FontStyle.Italic;
                if (!fontFamily.IsStyleAvailable(fontStyle))
                {
                    fontStyle &= ~FontStyle.Italic;
                    fontStyle |= FontStyle.Bold;
                    if (!fontFamily.IsStyleAvailable(fontStyle))
                    {
                        fontStyle |= FontStyle.Italic;
                        if (!fontFamily.IsStyleAvailable(fontStyle))
                        {
                            fontStyle = FontStyle.Regular;
                            if (!fontFamily.IsStyleAvailable(fontStyle))
                            {
                                fontStyle = FontStyle.Italic;
                                if (!fontFamily.IsStyleAvailable(fontStyle))
                                {
                                    fontStyle = FontStyle.Bold;
                                    if (!fontFamily.IsStyleAvailable(fontStyle))
                                    {
                                        fontStyle |= FontStyle.Italic;
                                    }
                                }
                            }
                        }
                    }
                }
            }

            return fontStyle;
        }

        private static FontFamily _InstalledFands(string familyName)
        {
            // An empty name returns null without a search. Matching uses each family's name in the
            // neutral language (GetName(0)), ignores case, and the first match wins.
            if (familyName.Length > 0)
            {
                for (int i = 0; i < _installedFamilies.Length; i++)
                {
                    if (familyName.Equals(_installedFamilies[i].GetName(0), StringComparison.OrdinalIgnoreCase))
                    {
                        return _installedFamilies[i];
                    }
                }
            }

            return null;
        }

        #endregion
    }

    #endregion
}
