// Stand-in for the maker's shared theme support (C1.Win.C1Themes.Shared), not available here: written from the calls of part 003 only.
// A theme is read from any IDictionary whose keys are the theme paths (e.g. "C1InputPanel\\VisualStyle")
// and whose values are typed objects or their string forms; a key mapped to null is hidden.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;
using System.Text;

namespace C1.Win.C1Themes.Shared
{
    /// <summary>Gradient modes of theme backgrounds.</summary>
    public enum GradientMode
    {
        None,
        Horizontal,
        Vertical,
        ForwardDiagonal,
        BackwardDiagonal,
        Radial
    }

    /// <summary>A control that follows themes.</summary>
    public interface IC1ThemeControl
    {
        void ThemeChanged(object newTheme);
    }

    /// <summary>Reads values of a theme by path.</summary>
    public class C1ThemeProxy
    {
        const string FormatVersionKey = "FormatVersion";
        readonly IDictionary _values;

        public C1ThemeProxy(object theme)
        {
            _values = theme as IDictionary;
        }

        object Get(string key)
        {
            return _values != null && _values.Contains(key) ? _values[key] : null;
        }

        public bool HasValue(string key)
        {
            return Get(key) != null;
        }

        /// <summary>The key is in the theme but has no value.</summary>
        public bool IsHidden(string key)
        {
            return _values != null && _values.Contains(key) && _values[key] == null;
        }

        /// <summary>The format version of the theme; the current control theme format when the theme names none.</summary>
        public Version FormatVersion
        {
            get
            {
                object v = Get(FormatVersionKey);
                Version version = v as Version;
                if (version == null && v is string)
                    Version.TryParse((string)v, out version);
                return version ?? new Version(ControlThemeVersion.Current.Split(' ')[0]);
            }
        }

        public Color GetColor(string key)
        {
            object v = Get(key);
            Color c;
            if (v is Color)
                return (Color)v;
            if (v is string && Utils.Utils.TryColorFromString((string)v, out c))
                return c;
            return Color.Empty;
        }

        public ColorBlend GetColorBlend(string key)
        {
            return GetColorBlend(key, null);
        }

        public ColorBlend GetColorBlend(string key, ColorBlend def)
        {
            object v = Get(key);
            ColorBlend b;
            if (v is ColorBlend)
                return (ColorBlend)v;
            if (v is string && Utils.Utils.TryColorBlendFromString((string)v, out b) && b != null)
                return b;
            return def;
        }

        public Blend GetBlend(string key, Blend def)
        {
            object v = Get(key);
            Blend b;
            if (v is Blend)
                return (Blend)v;
            if (v is string && Utils.Utils.TryBlendFromString((string)v, out b) && b != null)
                return b;
            return def;
        }

        public bool GetBool(string key)
        {
            return GetBool(key, false);
        }

        public bool GetBool(string key, bool def)
        {
            object v = Get(key);
            bool b;
            if (v is bool)
                return (bool)v;
            if (v is string && bool.TryParse((string)v, out b))
                return b;
            return def;
        }

        public int GetInt(string key)
        {
            object v = Get(key);
            int i;
            if (v is int)
                return (int)v;
            if (v is string && int.TryParse((string)v, NumberStyles.Integer, CultureInfo.InvariantCulture, out i))
                return i;
            return 0;
        }

        public Point GetPoint(string key, Point def)
        {
            object v = Get(key);
            Point p;
            if (v is Point)
                return (Point)v;
            if (v is string && Utils.Utils.TryPointFromString((string)v, out p))
                return p;
            return def;
        }

        public T GetEnum<T>(string key, T def) where T : struct
        {
            object v = Get(key);
            T t;
            if (v is T)
                return (T)v;
            if (v is string && Enum.TryParse((string)v, true, out t))
                return t;
            return def;
        }

        public Font GetFont(string key)
        {
            object v = Get(key);
            if (v is Font)
                return (Font)v;
            if (v is string)
                return (Font)new FontConverter().ConvertFromInvariantString((string)v);
            return null;
        }

        public Image GetImage(string key)
        {
            return Get(key) as Image;
        }

        /// <summary>A brush of the theme: a theme brush, or a solid brush of a color value.</summary>
        public ThemeBrushBase GetBrush(string key, ThemeBrushBase def)
        {
            object v = Get(key);
            if (v is ThemeBrushBase)
                return (ThemeBrushBase)v;
            if (v is Color || v is string)
            {
                Color c = GetColor(key);
                if (!c.IsEmpty)
                    return new ThemeSolidBrush() { Color = c };
            }
            return def;
        }
    }

    /// <summary>A brush description of a theme.</summary>
    public abstract class ThemeBrushBase
    {
        /// <summary>Creates the brush for a rectangle (null when it cannot be made).</summary>
        public abstract Brush GetBrush(Rectangle brushRect);

        /// <summary>Copies the settings of another brush; the base has none.</summary>
        public virtual void AssignFrom(ThemeBrushBase source)
        {
        }

        /// <summary>Whether the brush has to be made again for another rectangle.</summary>
        public virtual bool DependOnRect()
        {
            return false;
        }

        /// <summary>Writes the settings into a store; the base has none.</summary>
        protected virtual void EncodeValues(Utils.ValuesStore store)
        {
        }

        /// <summary>Reads the settings from a store; the base has none to read.</summary>
        protected virtual bool DecodeValues(Utils.ValuesStore store)
        {
            return true;
        }

        public static bool IsBrushesEqual(ThemeBrushBase a, ThemeBrushBase b)
        {
            if (ReferenceEquals(a, b))
                return true;
            if (a == null || b == null)
                return false;
            return a.Equals(b);
        }
    }

    /// <summary>A single-color brush.</summary>
    public class ThemeSolidBrush : ThemeBrushBase
    {
        public Color Color { get; set; }

        public override Brush GetBrush(Rectangle brushRect)
        {
            return new SolidBrush(Color);
        }

        public override void AssignFrom(ThemeBrushBase source)
        {
            ThemeSolidBrush other = source as ThemeSolidBrush;
            if (other != null)
                Color = other.Color;
        }

        public override bool Equals(object obj)
        {
            ThemeSolidBrush o = obj as ThemeSolidBrush;
            return o != null && o.Color.ToArgb() == Color.ToArgb();
        }

        public override int GetHashCode()
        {
            return Color.ToArgb();
        }
    }

    /// <summary>A linear gradient between two colors.</summary>
    public class ThemeTwoColorLinearBrush : ThemeBrushBase
    {
        public float Angle { get; set; }
        public Blend Blend { get; set; }
        public Color StartColor { get; set; }
        public Color EndColor { get; set; }
        public bool GammaCorrection { get; set; }

        public override Brush GetBrush(Rectangle brushRect)
        {
            if (brushRect.Width == 0 || brushRect.Height == 0)
                return null;
            LinearGradientBrush brush = new LinearGradientBrush(brushRect, StartColor, EndColor, Angle);
            brush.GammaCorrection = GammaCorrection;
            if (Blend != null)
                brush.Blend = Blend;
            return brush;
        }

        public override bool DependOnRect()
        {
            return true;
        }

        public override bool Equals(object obj)
        {
            ThemeTwoColorLinearBrush o = obj as ThemeTwoColorLinearBrush;
            return o != null && o.Angle == Angle && o.GammaCorrection == GammaCorrection &&
                o.StartColor.ToArgb() == StartColor.ToArgb() && o.EndColor.ToArgb() == EndColor.ToArgb() &&
                Utils.Utils.IsBlendEqual(o.Blend, Blend);
        }

        public override int GetHashCode()
        {
            return StartColor.ToArgb() ^ EndColor.ToArgb() ^ Angle.GetHashCode();
        }
    }

    /// <summary>A linear gradient through several colors.</summary>
    public class ThemeMultiColorLinearBrush : ThemeBrushBase
    {
        public float Angle { get; set; }
        public bool GammaCorrection { get; set; }
        public ColorBlend InterpolationColors { get; set; }

        public override Brush GetBrush(Rectangle brushRect)
        {
            if (brushRect.Width == 0 || brushRect.Height == 0 || InterpolationColors == null || InterpolationColors.Colors.Length < 2)
                return null;
            ColorBlend cb = InterpolationColors;
            LinearGradientBrush brush = new LinearGradientBrush(brushRect, cb.Colors[0], cb.Colors[cb.Colors.Length - 1], Angle);
            brush.GammaCorrection = GammaCorrection;
            brush.InterpolationColors = cb;
            return brush;
        }

        public override bool DependOnRect()
        {
            return true;
        }

        public override bool Equals(object obj)
        {
            ThemeMultiColorLinearBrush o = obj as ThemeMultiColorLinearBrush;
            return o != null && o.Angle == Angle && o.GammaCorrection == GammaCorrection &&
                Utils.Utils.IsColorBlendEqual(o.InterpolationColors, InterpolationColors);
        }

        public override int GetHashCode()
        {
            return Angle.GetHashCode();
        }
    }
}

namespace C1.Win.C1Themes.Shared.Utils
{
    /// <summary>A sequence of string values: written with Add, read back with Next and Value.</summary>
    public class ValuesStore
    {
        readonly List<string> _values = new List<string>();
        int _index = -1;

        public void Add(string value)
        {
            _values.Add(value);
        }

        /// <summary>Moves to the next value; false when there is none.</summary>
        public bool Next()
        {
            if (_index + 1 >= _values.Count)
                return false;
            _index++;
            return true;
        }

        public string Value
        {
            get { return _index >= 0 && _index < _values.Count ? _values[_index] : null; }
        }
    }

    /// <summary>String forms of colors, points and blends used by theme brushes.</summary>
    public static class Utils
    {
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        /// <summary>"#AARRGGBB".</summary>
        public static string ColorToString(Color c)
        {
            return "#" + c.ToArgb().ToString("X8", Inv);
        }

        /// <summary>Reads "#AARRGGBB", "#RRGGBB" or a color name.</summary>
        public static bool TryColorFromString(string s, out Color c)
        {
            c = Color.Empty;
            if (string.IsNullOrEmpty(s))
                return false;
            s = s.Trim();
            if (s.StartsWith("#"))
            {
                uint argb;
                string hex = s.Substring(1);
                if ((hex.Length != 8 && hex.Length != 6) || !uint.TryParse(hex, NumberStyles.HexNumber, Inv, out argb))
                    return false;
                if (hex.Length == 6)
                    argb |= 0xFF000000;
                c = Color.FromArgb(unchecked((int)argb));
                return true;
            }
            Color named = Color.FromName(s);
            if (!named.IsKnownColor)
                return false;
            c = named;
            return true;
        }

        /// <summary>"x,y".</summary>
        public static string PointToString(Point p)
        {
            return p.X.ToString(Inv) + "," + p.Y.ToString(Inv);
        }

        public static bool TryPointFromString(string s, out Point p)
        {
            p = Point.Empty;
            if (string.IsNullOrEmpty(s))
                return false;
            string[] parts = s.Split(',');
            int x, y;
            if (parts.Length != 2 || !int.TryParse(parts[0].Trim(), NumberStyles.Integer, Inv, out x) ||
                !int.TryParse(parts[1].Trim(), NumberStyles.Integer, Inv, out y))
                return false;
            p = new Point(x, y);
            return true;
        }

        /// <summary>"factor@position;factor@position..."; empty for no blend.</summary>
        public static string BlendToString(Blend b)
        {
            if (b == null)
                return string.Empty;
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < b.Factors.Length; i++)
            {
                if (i > 0) sb.Append(';');
                sb.Append(b.Factors[i].ToString("R", Inv)).Append('@').Append(b.Positions[i].ToString("R", Inv));
            }
            return sb.ToString();
        }

        /// <summary>Reads BlendToString's form; an empty string is no blend.</summary>
        public static bool TryBlendFromString(string s, out Blend b)
        {
            b = null;
            if (s == null)
                return false;
            if (s.Length == 0)
                return true;
            string[] items = s.Split(';');
            float[] factors = new float[items.Length], positions = new float[items.Length];
            for (int i = 0; i < items.Length; i++)
            {
                string[] fp = items[i].Split('@');
                if (fp.Length != 2 || !float.TryParse(fp[0], NumberStyles.Float, Inv, out factors[i]) ||
                    !float.TryParse(fp[1], NumberStyles.Float, Inv, out positions[i]))
                    return false;
            }
            b = new Blend(items.Length) { Factors = factors, Positions = positions };
            return true;
        }

        /// <summary>"#AARRGGBB@position;..."; empty for no blend.</summary>
        public static string ColorBlendToString(ColorBlend b)
        {
            if (b == null)
                return string.Empty;
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < b.Colors.Length; i++)
            {
                if (i > 0) sb.Append(';');
                sb.Append(ColorToString(b.Colors[i])).Append('@').Append(b.Positions[i].ToString("R", Inv));
            }
            return sb.ToString();
        }

        /// <summary>Reads ColorBlendToString's form; an empty string is no blend.</summary>
        public static bool TryColorBlendFromString(string s, out ColorBlend b)
        {
            b = null;
            if (s == null)
                return false;
            if (s.Length == 0)
                return true;
            string[] items = s.Split(';');
            Color[] colors = new Color[items.Length];
            float[] positions = new float[items.Length];
            for (int i = 0; i < items.Length; i++)
            {
                string[] cp = items[i].Split('@');
                if (cp.Length != 2 || !TryColorFromString(cp[0], out colors[i]) ||
                    !float.TryParse(cp[1], NumberStyles.Float, Inv, out positions[i]))
                    return false;
            }
            b = new ColorBlend(items.Length) { Colors = colors, Positions = positions };
            return true;
        }

        public static bool IsBlendEqual(Blend a, Blend b)
        {
            if (ReferenceEquals(a, b))
                return true;
            if (a == null || b == null || a.Factors.Length != b.Factors.Length || a.Positions.Length != b.Positions.Length)
                return false;
            for (int i = 0; i < a.Factors.Length; i++)
                if (a.Factors[i] != b.Factors[i]) return false;
            for (int i = 0; i < a.Positions.Length; i++)
                if (a.Positions[i] != b.Positions[i]) return false;
            return true;
        }

        public static bool IsColorBlendEqual(ColorBlend a, ColorBlend b)
        {
            if (ReferenceEquals(a, b))
                return true;
            if (a == null || b == null || a.Colors.Length != b.Colors.Length || a.Positions.Length != b.Positions.Length)
                return false;
            for (int i = 0; i < a.Colors.Length; i++)
                if (a.Colors[i].ToArgb() != b.Colors[i].ToArgb()) return false;
            for (int i = 0; i < a.Positions.Length; i++)
                if (a.Positions[i] != b.Positions[i]) return false;
            return true;
        }

        /// <summary>The angle of a linear gradient mode in degrees.</summary>
        public static float GradientModeToAngle(GradientMode m)
        {
            switch (m)
            {
                case GradientMode.Vertical: return 90f;
                case GradientMode.ForwardDiagonal: return 45f;
                case GradientMode.BackwardDiagonal: return 135f;
                default: return 0f;
            }
        }
    }
}
