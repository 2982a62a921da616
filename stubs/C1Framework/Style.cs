// Stand-in for the maker's shared UI framework (C1.Framework), not available here: written from the calls of part 003 only.
// This file: styles (Style, DynamicStyle, StyleSet, Theme), Thickness, Corners, IBrushProvider and the style enums.
using System;
using System.Drawing;
using System.Drawing.Text;
using System.Windows.Forms;

namespace C1.Framework
{
    /// <summary>Alignment of text or content in an element.</summary>
    public enum Alignment
    {
        Near,
        Center,
        Far,
        Spread,
        Left,
        Right
    }

    /// <summary>How an image is scaled into its rectangle.</summary>
    public enum ImageScaling
    {
        None,
        KeepAspectRatio,
        ResizeAlways,
        ResizeIfBigOnly,
        StretchToFill,
        Tile,
        ResizeAndFlipHorizontally,
        ResizeAndFlipVertically,
        ResizeAndFlipBoth
    }

    /// <summary>Where an image is placed in its rectangle.</summary>
    public enum ImageAlignment
    {
        TopLeft,
        TopCenter,
        TopRight,
        MiddleLeft,
        MiddleCenter,
        MiddleRight,
        BottomLeft,
        BottomCenter,
        BottomRight,
        Center = MiddleCenter
    }

    /// <summary>Direction of the gradient of a background brush.</summary>
    public enum GradientMode
    {
        None,
        Horizontal,
        Vertical
    }

    /// <summary>Which dimensions of the root element follow the client size of the view.</summary>
    public enum AutoSizeElement
    {
        None,
        Width,
        Height,
        Both
    }

    /// <summary>Supplies the background brush of a dynamic style.</summary>
    public interface IBrushProvider
    {
        bool DisposeBrushAfterUse { get; }
        Brush GetBrush(Rectangle brushRect);
        Color GetBrushColor();
    }

    /// <summary>Widths of the four sides of a margin, border or padding.</summary>
    public struct Thickness
    {
        public int Left;
        public int Top;
        public int Right;
        public int Bottom;

        public static readonly Thickness Empty = new Thickness(0);

        public Thickness(int all) : this(all, all, all, all) { }
        public Thickness(int leftRight, int topBottom) : this(leftRight, topBottom, leftRight, topBottom) { }
        public Thickness(int left, int top, int right, int bottom)
        {
            Left = left;
            Top = top;
            Right = right;
            Bottom = bottom;
        }

        /// <summary>Sum of the left and right sides.</summary>
        public int Width { get { return Left + Right; } }
        /// <summary>Sum of the top and bottom sides.</summary>
        public int Height { get { return Top + Bottom; } }

        public Rectangle Deflate(Rectangle r)
        {
            return new Rectangle(r.X + Left, r.Y + Top, Math.Max(0, r.Width - Width), Math.Max(0, r.Height - Height));
        }

        internal Rectangle InflateRect(Rectangle r)
        {
            return new Rectangle(r.X - Left, r.Y - Top, r.Width + Width, r.Height + Height);
        }

        /// <summary>A thickness with every side grown by n.</summary>
        public Thickness Inflate(int n)
        {
            return new Thickness(Left + n, Top + n, Right + n, Bottom + n);
        }

        internal static Thickness Add(Thickness a, Thickness b)
        {
            return new Thickness(a.Left + b.Left, a.Top + b.Top, a.Right + b.Right, a.Bottom + b.Bottom);
        }

        public static bool operator ==(Thickness a, Thickness b)
        {
            return a.Left == b.Left && a.Top == b.Top && a.Right == b.Right && a.Bottom == b.Bottom;
        }

        public static bool operator !=(Thickness a, Thickness b)
        {
            return !(a == b);
        }

        public override bool Equals(object obj)
        {
            return obj is Thickness && this == (Thickness)obj;
        }

        public override int GetHashCode()
        {
            return Left ^ (Top << 8) ^ (Right << 16) ^ (Bottom << 24);
        }
    }

    /// <summary>Radii of the four corners of a background or border.</summary>
    public struct Corners
    {
        public int TopLeft;
        public int TopRight;
        public int BottomLeft;
        public int BottomRight;

        public static readonly Corners Empty = new Corners(0);

        public Corners(int all)
        {
            TopLeft = TopRight = BottomLeft = BottomRight = all;
        }

        internal bool IsEmpty
        {
            get { return TopLeft == 0 && TopRight == 0 && BottomLeft == 0 && BottomRight == 0; }
        }
    }

    /// <summary>
    /// The look and the spacing of an element: background, text, border, padding and margins, with
    /// optional sub-styles for the hot, pressed, hot-pressed and disabled states.
    /// </summary>
    public class Style
    {
        Color _backColor = Color.Empty;
        Color _foreColor = Color.Empty;
        Brush _backBrush;
        Brush _foreBrush;
        Brush _borderBrush;

        public Style()
        {
            HorizontalAlignment = Alignment.Near;
            VerticalAlignment = Alignment.Center;
            HotkeyPrefix = HotkeyPrefix.None;
            ImageAlignment = ImageAlignment.MiddleCenter;
            ImageScaling = ImageScaling.None;
            BackImageAlignment = ImageAlignment.MiddleCenter;
            BackImageScaling = ImageScaling.None;
        }

        #region state sub-styles
        public Style Hot { get; set; }
        public Style Pressed { get; set; }
        public Style HotPressed { get; set; }
        public Style Disabled { get; set; }
        #endregion

        /// <summary>A locked style is shared and is not to be edited by its users.</summary>
        public bool Locked { get; set; }

        #region appearance
        public Color BackColor
        {
            get
            {
                if (_backColor.IsEmpty && _backBrush is SolidBrush)
                    return ((SolidBrush)_backBrush).Color;
                return _backColor;
            }
            set { _backColor = value; }
        }

        public Brush BackBrush
        {
            get { return _backBrush; }
            set { _backBrush = value; }
        }

        public Color ForeColor
        {
            get
            {
                if (_foreColor.IsEmpty && _foreBrush is SolidBrush)
                    return ((SolidBrush)_foreBrush).Color;
                return _foreColor;
            }
            set { _foreColor = value; }
        }

        public Brush ForeBrush
        {
            get { return _foreBrush; }
            set { _foreBrush = value; }
        }

        public Image BackImage { get; set; }
        public ImageAlignment BackImageAlignment { get; set; }
        public ImageScaling BackImageScaling { get; set; }
        public bool BackImageAllowFlip { get; set; }
        public Thickness BackImagePadding { get; set; }

        public Thickness Border { get; set; }

        public Brush BorderBrush
        {
            get { return _borderBrush; }
            set { _borderBrush = value; }
        }

        public Color BorderColor
        {
            get { return _borderBrush is SolidBrush ? ((SolidBrush)_borderBrush).Color : Color.Empty; }
            set { _borderBrush = value.IsEmpty ? null : new SolidBrush(value); }
        }

        public Corners Corners { get; set; }
        public GradientMode GradientMode { get; set; }
        public Font Font { get; set; }
        /// <summary>Whether text is measured and drawn with the font's own side padding.</summary>
        public bool FontPadding { get; set; }
        public Cursor Cursor { get; set; }
        #endregion

        #region text
        public Alignment HorizontalAlignment { get; set; }
        public Alignment VerticalAlignment { get; set; }
        public bool WordWrap { get; set; }
        public HotkeyPrefix HotkeyPrefix { get; set; }
        #endregion

        #region layout
        public Thickness Padding { get; set; }
        public Thickness Margins { get; set; }
        public Size ChildSpacing { get; set; }
        public ImageAlignment ImageAlignment { get; set; }
        public ImageScaling ImageScaling { get; set; }
        public bool ImageAllowFlip { get; set; }
        #endregion

        /// <summary>Margins, border and padding together: what lies between the bounds and the content.</summary>
        internal Thickness Frame
        {
            get { return Thickness.Add(Thickness.Add(Margins, Border), Padding); }
        }

        /// <summary>Adds margins, border and padding to a content size.</summary>
        public Size Inflate(Size s)
        {
            Thickness t = Frame;
            return new Size(s.Width + t.Width, s.Height + t.Height);
        }

        /// <summary>Adds margins, border and padding around a content rectangle.</summary>
        public Rectangle Inflate(Rectangle r)
        {
            return Frame.InflateRect(r);
        }

        /// <summary>Removes margins, border and padding from a rectangle.</summary>
        public Rectangle Deflate(Rectangle r)
        {
            return Frame.Deflate(r);
        }

        /// <summary>The content height left inside a total height h.</summary>
        public int DeflateHeight(int h)
        {
            return h - Frame.Height;
        }

        /// <summary>A copy of the style with copies of its state sub-styles; a copy is never locked.</summary>
        public virtual Style Clone()
        {
            Style s = (Style)MemberwiseClone();
            s.Locked = false;
            if (Hot != null) s.Hot = Hot.Clone();
            if (Pressed != null) s.Pressed = Pressed.Clone();
            if (HotPressed != null) s.HotPressed = HotPressed.Clone();
            if (Disabled != null) s.Disabled = Disabled.Clone();
            return s;
        }
    }

    /// <summary>
    /// A named style of a <see cref="StyleSet"/>. While an element with a dynamic style is drawn,
    /// a copy of the style is handed to UpdateStyle of the element and its ancestors.
    /// </summary>
    public class DynamicStyle : Style
    {
        readonly string _name;
        readonly StyleSet _owner;

        public DynamicStyle(StyleSet owner, string name)
        {
            _owner = owner;
            _name = name;
        }

        public string Name { get { return _name; } }
        public StyleSet Owner { get { return _owner; } }
        public IBrushProvider BackBrushProvider { get; set; }

        /// <summary>Whether the element being drawn lays out right to left.</summary>
        public bool RightToLeft { get; internal set; }
    }

    /// <summary>A set of named dynamic styles.</summary>
    public class StyleSet
    {
        readonly System.Collections.Generic.Dictionary<string, DynamicStyle> _styles =
            new System.Collections.Generic.Dictionary<string, DynamicStyle>();

        /// <summary>The style of the given name, created on first use.</summary>
        public DynamicStyle this[string name]
        {
            get
            {
                DynamicStyle ds;
                if (!_styles.TryGetValue(name, out ds))
                {
                    ds = new DynamicStyle(this, name);
                    _styles[name] = ds;
                }
                return ds;
            }
        }
    }

    /// <summary>A named theme of a component type.</summary>
    public abstract class Theme
    {
        readonly string _name;

        protected Theme(string name)
        {
            _name = name;
        }

        public string Name { get { return _name; } }

        protected abstract string ComponentType { get; }
    }
}
