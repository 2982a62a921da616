using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace C1.Win.C1Themes.Shared
{
    /// <summary>
    /// Helper class to load and manipulate brushes from <see cref="C1ThemeProxy" />.
    /// </summary>
    /// <remarks>
    /// This helper class is especially useful when you change brushes often and when a change of a particular bursh
    /// in one place likely does not affect any other brush. This is often the case for a state of a single control,
    /// so each time a brush is needed ThemeBrushHelper can just recreate a brush instance lazily, and discard it
    /// once it is no longer needed or when a new brush is created.
    /// </remarks>
    internal class ThemeBrushHelper : IDisposable
    {
        #region Property names in CustomTheme

        private const string BackColorXml = "BackColor";
        private const string GradientModeXml = "GradientMode";
        private const string BackColor2Xml = "BackColor2";
        private const string BlendXml = "Blend";
        private const string InterpolationXml = "InterpolationColors";
        private const string GradientCenterXml = "GradientCenter";
        private const string GammaCorrectionXml = "GammaCorrection";

        private const string BackImageXml = "BackImage";
        private const string BackImageAlignmentXml = "BackImageAlignment";
        private const string BackImageScalingXml = "BackImageScaling";

        #endregion

        private ThemeBrushBase _brush;
        private Rectangle _brushRect;
        private Brush _innerBrush;
        private bool _valid;
        private bool _isForeignBrush;

        /// <summary>
        /// The finalizer disposes the cached brush when Dispose was never called.
        /// </summary>
        ~ThemeBrushHelper()
        {
            ReleaseInnerBrush();
        }

        // Disposes the cached brush unless it was supplied from outside.
        private void ReleaseInnerBrush()
        {
            if (_innerBrush != null)
            {
                // A foreign brush belongs to the caller and is dropped, not disposed.
                if (!_isForeignBrush)
                {
                    _innerBrush.Dispose();
                }
                else
                {
                    _isForeignBrush = false;
                }
                _innerBrush = null;
            }
        }

        /// <summary>
        /// Releases the cached brush.
        /// </summary>
        public void Dispose()
        {
            ReleaseInnerBrush();
        }

        /// <summary>
        /// Fills the specified rectangle with the brush.
        /// </summary>
        /// <param name="brushRect">The rectangle that needs to be filled with the brush.</param>
        /// <returns>The brush instance.</returns>
        /// <remarks>
        /// The method honors caching of brushes, so for example, if the brush is just a solid brush,
        /// the same instance is always returned. On the other hand if the brush is a linear or a radial one,
        /// this method will recreate the brush when the brushRect is different from the old one,
        /// and return the same instance otherwise. By making this change you can say that your
        /// brush makes use of bounding rectangle, given you in the parameter, or dependent on it.
        /// The return value of this method can be safely used in the ControlRenderer's brush-related methods.
        /// The returned brush must not be disposed by the caller, as it may or may not be used again later.
        /// </remarks>
        public Brush GetBrush(Rectangle brushRect)
        {
            if (_valid)
            {
                // A cached brush is reused when there is no theme brush, the brush ignores bounds,
                // or the rectangle is unchanged; solid brushes are built once.
                if (_brush == null || (!_brush.DependOnRect() || _brushRect == brushRect))
                {
                    return _innerBrush;
                }
            }

            ReleaseInnerBrush();

            if (_brush == null)
            {
                _innerBrush = null;
            }
            else
            {
                // This may return null, for example for an empty rectangle with radial brushes;
                // the null is then cached like any other result.
                _innerBrush = _brush.GetBrush(brushRect);
            }

            _brushRect = brushRect;

            _valid = true; // Do not check _brush for null by calling IsValid method: _brush can be null if there are no brush properties in theme properties at all.
            return _innerBrush;
        }

        /// <summary>
        /// Fills the specified rectangle with the brush.
        /// </summary>
        /// <param name="x">X corrdinate of the rectangle that needs to be filled with the brush.</param>
        /// <param name="y">Y corrdinate of the rectangle that needs to be filled with the brush.</param>
        /// <param name="width">Width of the rectangle that needs to be filled with the brush.</param>
        /// <param name="height">Height of the rectangle that needs to be filled with the brush.</param>
        /// <returns>The brush instance.</returns>
        /// <remarks>
        /// The method honors caching of brushes, so for example, if the brush is just a solid brush,
        /// the same instance is always returned. On the other hand if the brush is a linear or a radial one,
        /// this method will recreate the brush when the brushRect is different from the old one,
        /// and return the same instance otherwise. By making this change you can say that your
        /// brush makes use of bounding rectangle, given you in the parameter, or dependent on it.
        /// The return value of this method can be safely used in the ControlRenderer's brush-related methods.
        /// The returned brush must not be disposed by the caller, as it may or may not be used again later.
        /// </remarks>
        public Brush GetBrush(int x, int y, int width, int height)
        {
            return GetBrush(new Rectangle(x, y, width, height));
        }

        /// <summary>
        /// Accesses a ThemeBrushHelper object corresponding to the brush.
        /// </summary>
        public ThemeBrushBase ThemeBrush
        {
            get
            {
                return _brush;
            }
            set
            {
                // Setting an equal brush keeps the cached instance instead of rebuilding it.
                if (ThemeBrushBase.IsBrushesEqual(_brush, value))
                {
                    return;
                }

                ReleaseInnerBrush();
                _brush = value;
                // A null brush counts as valid at once so GetBrush returns null without work; a
                // non-null one is built on next use.
                _valid = _brush == null;
                _isForeignBrush = false;
            }
        }

        /// <summary>
        /// Gets or sets a value that directly overrides the brush returned by the <see cref="M:GetBrush"/>
        /// method, allowing you use UI element's brushes instead of theme's.
        /// </summary>
        /// <remarks>
        /// By setting the value of this property to a valid instance of type other than null, you override
        /// all brush objects loaded from the theme/themeproxy for getv/GetBrush methods.
        /// This allows one to use Button controls’ own background colors instead of the theme ones.
        /// You may also pass a null value in order to get the normal behavior.
        /// </remarks>
        public Brush ForeignBrush
        {
            get
            {
                if (_isForeignBrush)
                    return _innerBrush;
                else
                    return null;
            }
            set
            {
                if (value == null)
                    throw new ArgumentNullException("Foreign brush cannot be null");

                // Clearing ThemeBrush releases the owned cached brush first, so the foreign brush
                // is not confused with one to dispose.
                ThemeBrush = null; // Clean cached brush.

                _innerBrush = value;
                _isForeignBrush = true;
                _valid = true;
            }
        }

        #region ** static
        /// <summary>
        /// Uses BackColor, or else the first interpolation color; returns null if neither gives a
        /// color.
        /// </summary>
        private static ThemeBrushBase CreateSolidBrush(C1ThemeProxy proxy, string path)
        {
            if (proxy.HasValue(path + BackColorXml))
            {
                return new ThemeSolidBrush() { Color = proxy.GetColor(path + BackColorXml) };
            }
            else if (proxy.HasValue(path + InterpolationXml))
            {
                ColorBlend blend = proxy.GetColorBlend(path + InterpolationXml);
                if (blend != null && blend.Colors.Length > 0)
                {
                    return new ThemeSolidBrush() { Color = blend.Colors[0] };
                }
            }
            return null; // Has no value.
        }

        // Original version of method for themes with formatVersion < "1.1"
        private static ThemeBrushBase CreateBrushOldWay(C1ThemeProxy proxy, string path)
        {
            // Old-format keys are read as children of the path, so a trailing backslash is
            // required.
            if (!path.EndsWith("\\"))
            {
                path += "\\";
            }

            // A hidden or absent gradient mode yields a solid brush.
            if (proxy.IsHidden(path + GradientModeXml) == true)
            {
                return CreateSolidBrush(proxy, path);
            }
            GradientMode mode = proxy.GetEnum(path + GradientModeXml, GradientMode.None);
            if (mode == GradientMode.None)
            {
                return CreateSolidBrush(proxy, path);
            }

            ColorBlend blend = proxy.GetColorBlend(path + InterpolationXml, (ColorBlend)null);
            Color backColorStart;
            Color backColorEnd;

            if (mode == GradientMode.Radial)
            {
                // NOTE: 'path' is a path to the key.
                Point point;
                if (blend != null && !proxy.IsHidden(path + InterpolationXml))
                {
                    // A visible interpolation blend wins over two back colors; the default center
                    // (50,50) is the middle in percent.
                    point = proxy.GetPoint(path + GradientCenterXml, new Point(50, 50));
                    return new ThemeMultiColorRadialBrush()
                    {
                        InterpolationColors = blend,
                        Center = point
                    };
                }
                else if (proxy.HasValue(path + BackColorXml) && proxy.HasValue(path + BackColor2Xml))
                {
                    backColorStart = proxy.GetColor(path + BackColorXml); 
                    backColorEnd = proxy.GetColor(path + BackColor2Xml);
                }
                else
                {
                    if (blend == null)
                    {
                        return null;
                    }
                    // Without both back colors, the first and last interpolation colors become the
                    // two gradient ends.
                    backColorStart = blend.Colors[0];
                    backColorEnd = blend.Colors[blend.Colors.Length - 1];
                }

                Blend rblend = proxy.GetBlend(path + BlendXml, (Blend)null);
                point = proxy.GetPoint(path + GradientCenterXml, new Point(50, 50));

                ThemeTwoColorRadialBrush prbrush = new ThemeTwoColorRadialBrush();
                prbrush.CenterColor = backColorStart; prbrush.SurroundColor = backColorEnd;
                prbrush.Center = point;
                prbrush.Blend = rblend;

                return prbrush;
            }

            // A visible interpolation blend wins over two back colors; gamma correction defaults
            // to on.
            if (blend != null && !proxy.IsHidden(path + InterpolationXml))
            {
                float angle = Utils.Utils.GradientModeToAngle(mode);
                bool gammaCorrection = proxy.GetBool(path + GammaCorrectionXml, true);
                return new ThemeMultiColorLinearBrush() { Angle = angle, GammaCorrection = gammaCorrection, InterpolationColors = blend };

            }
            else if (proxy.HasValue(path + BackColorXml) && proxy.HasValue(path + BackColor2Xml))
            {
                backColorStart = proxy.GetColor(path + BackColorXml);
                backColorEnd = proxy.GetColor(path + BackColor2Xml);
            }
            else
            {
                if (blend == null)
                {
                    return null;
                }

                backColorStart = blend.Colors[0];
                backColorEnd = blend.Colors[blend.Colors.Length - 1];
            }

            Blend lblend = proxy.GetBlend(path + BlendXml, (Blend)null);
            float lAngle = Utils.Utils.GradientModeToAngle(mode);
            bool lGammaCorrection = proxy.GetBool(path + GammaCorrectionXml, true);
            return new ThemeTwoColorLinearBrush()
            {
                Angle = lAngle,
                Blend = lblend,
                StartColor = backColorStart,
                EndColor = backColorEnd,
                GammaCorrection = lGammaCorrection
            };
        }

        // New styles for themes with formatVersion >= "1.1"
        private static ThemeBrushBase CreateBrushNewWay(C1ThemeProxy proxy, string path)
        {
            // New-format paths name the brush itself, so a trailing backslash is removed.
            if (path.EndsWith("\\"))
            {
                path = path.Substring(0, path.Length - 1);
            }
            return proxy.GetBrush(path, null);
        }

        /// <summary>
        /// Creates the brush for the specific theme and brush path in the theme file.
        /// </summary>
        /// <param name="themeProxy">The proxy to load theme resources from.</param>
        /// <param name="path">
        /// The path of the brush in the theme.
        /// Path must not end with '\' character to be used with new themes (fromatVersion &gt;= 1.1).
        /// Otherwise the '\' character is added to correctly locate the path.
        /// </param>
        /// <returns>A brush object which corresponds to the theme file descriptors. If nothing is found, null is returned.</returns>
        /// <seealso cref="CreateThemeBrush(C1ThemeProxy,string,ThemeBrushBase)"/>
        public static ThemeBrushBase CreateThemeBrush(C1ThemeProxy themeProxy, string path)
        {
            // Themes below format 1.1 use the per-property layout; 1.1 and later store whole
            // brushes.
            if (themeProxy.FormatVersion < ThemeVersions.NewBackgroundsFormatVersion)
            {
                return CreateBrushOldWay(themeProxy, path);
            }
            else
            {
                return CreateBrushNewWay(themeProxy, path);
            }
        }

        /// <summary>
        /// Creates the brush for the specific theme and brush path in the theme file.
        /// </summary>
        /// <param name="themeProxy">The proxy to load theme resources from.</param>
        /// <param name="path">
        /// The path of the brush in the theme.
        /// Path must not end with '\' character to be used with new themes (fromatVersion &gt;= 1.1).
        /// Otherwise the '\' character is added to correctly locate the path.
        /// </param>
        /// <param name="defaultValue">The value that should be returned when the loaded value is null.</param>
        /// <returns>A brush object which corresponds to the theme file descriptors, or <paramref name="defaultValue"/> if nothing is found.</returns>
        public static ThemeBrushBase CreateThemeBrush(C1ThemeProxy themeProxy, string path, ThemeBrushBase defaultValue)
        {
            ThemeBrushBase brush = CreateThemeBrush(themeProxy, path);
            if (brush != null)
            {
                return brush;
            }
            else
            {
                return defaultValue;
            }
        }

        /// <summary>
        /// Creates the brush for the specific theme and brush path in the theme file, and verifies that
        /// the brush is not transparent or empty.
        /// </summary>
        /// <param name="themeProxy">The proxy to load theme resources from.</param>
        /// <param name="path">
        /// The path of the brush in the theme.
        /// Path must not end with '\' character to be used with new themes (fromatVersion &gt;= 1.1).
        /// Otherwise the '\' character is added to correctly locate the path.
        /// </param>
        /// <param name="defaultValue">The value that should be returned when the loaded value is null or transparent or empty.</param>
        /// <returns>A brush object which corresponds to the theme file descriptors, or <paramref name="defaultValue"/> if nothing is found, or the solid brush is transparent or empty.</returns>
        // panels: we must not overwrite theme brush with transparent (empty) color, because ElementBase handles transparent colors, too.
        public static ThemeBrushBase CreateThemeBrushNoTransparentOrEmpty(C1ThemeProxy themeProxy, string path, ThemeBrushBase defaultValue)
        {
            ThemeBrushBase brush = CreateThemeBrush(themeProxy, path);
            if (brush == null)
            {
                return defaultValue;
            }

            // NOTE: CreateThemeBrush doesn't return a Brush instance here.
            ThemeSolidBrush solidBrush = brush as ThemeSolidBrush;
            // Only solid brushes are checked; a gradient with transparent colors is returned as
            // is.
            if (solidBrush != null &&
                (solidBrush.Color == Color.Transparent || solidBrush.Color.IsEmpty))
            {
                return defaultValue;
            }
            else
            {
                return brush;
            }
        }
        #endregion
    }
}
