// Stand-in for the maker's shared UI framework (C1.Framework), not available here: written from the calls of part 003 only.
// This file: the element tree (Element, ElementList, ElementFlags) with state, style resolution,
// a plain layout protocol, hit testing and simple drawing.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace C1.Framework
{
    /// <summary>The children of an element; adding a child makes the owner its parent.</summary>
    public class ElementList : List<Element>
    {
        readonly Element _owner;

        public ElementList(Element owner)
        {
            _owner = owner;
        }

        public new Element this[int index]
        {
            get { return base[index]; }
            set
            {
                Element old = base[index];
                if (old == value)
                    return;
                Attach(value);
                base[index] = value;
                Detach(old);
                Changed();
            }
        }

        public new void Add(Element e)
        {
            Attach(e);
            base.Add(e);
            Changed();
        }

        public new void Insert(int index, Element e)
        {
            Attach(e);
            base.Insert(index, e);
            Changed();
        }

        public new bool Remove(Element e)
        {
            bool removed = base.Remove(e);
            if (removed)
            {
                Detach(e);
                Changed();
            }
            return removed;
        }

        public new void RemoveAt(int index)
        {
            Element e = this[index];
            base.RemoveAt(index);
            Detach(e);
            Changed();
        }

        public new void Clear()
        {
            foreach (Element e in this)
                Detach(e);
            base.Clear();
            Changed();
        }

        void Attach(Element e)
        {
            if (e == null)
                throw new ArgumentNullException("e");
            if (e.Parent != null && e.Parent != _owner)
                e.Parent.Children.Remove(e);
            e.SetParent(_owner);
        }

        void Detach(Element e)
        {
            if (e != null && e.Parent == _owner)
                e.SetParent(null);
        }

        void Changed()
        {
            if (_owner != null)
                _owner.SetDirty();
        }
    }

    /// <summary>
    /// A node of the element tree that an <see cref="XView"/> lays out, draws and feeds with input.
    /// Bounds are in the coordinates of the parent; -1 as Width or Height means "measure it".
    /// </summary>
    public class Element
    {
        /// <summary>State and layout bits of an element.</summary>
        [Flags]
        public enum ElementFlags
        {
            None = 0,
            /// <summary>The mouse is over the element.</summary>
            Hot = 0x200,
            IsHot = Hot,
            Pressed = 0x400,
            /// <summary>Set while the element itself is disabled.</summary>
            Disabled = 0x4,
            /// <summary>Set while the element itself is enabled.</summary>
            IsEnabled = 0x8,
            /// <summary>Set while the element itself is visible.</summary>
            IsVisible = 0x10,
            Focused = 0x20,
            Focusable = 0x40,
            HitTestable = 0x80,
            Dirty = 0x100,
            /// <summary>The size is to be measured again on the next layout.</summary>
            DirtyMeasure = 0x1,
            /// <summary>The width is measured from the content.</summary>
            AutoWidth = 0x2,
            PreferredWidth = AutoWidth,
            /// <summary>The height is measured from the content.</summary>
            AutoHeight = 0x800,
            PreferredHeight = AutoHeight,
            ShowFocusRectangle = 0x1000,
            Validated = 0x2000,
            // bits kept for the users of the framework; the stand-in gives them no meaning of its own
            Defer = 0x10000,
            HasCustomStyle = 0x20000,
            SuppressCustomMode = 0x40000,
            HorizontalLayout = 0x80000,
            VerticalLayout = 0x100000,
            TabLocked = 0x200000
        }

        const ElementFlags StateFlags = ElementFlags.Hot | ElementFlags.Pressed | ElementFlags.Disabled |
            ElementFlags.IsEnabled | ElementFlags.IsVisible | ElementFlags.Focused;

        static readonly Style s_emptyStyle = new Style() { Locked = true };

        Element _parent;
        ElementList _children;
        Style _style;
        ElementFlags _flags = ElementFlags.IsEnabled | ElementFlags.IsVisible | ElementFlags.Dirty |
            ElementFlags.AutoWidth | ElementFlags.AutoHeight;
        Point _location;
        Size _size;
        bool? _rightToLeft;
        Control _host;

        public Element()
        {
        }

        #region tree

        public Element Parent
        {
            get { return _parent; }
        }

        internal void SetParent(Element parent)
        {
            _parent = parent;
        }

        public ElementList Children
        {
            get
            {
                if (_children == null)
                    _children = new ElementList(this);
                return _children;
            }
        }

        /// <summary>The control the element tree is shown in (the view of the root element).</summary>
        public Control HostControl
        {
            get
            {
                Element e = this;
                while (e._parent != null)
                    e = e._parent;
                return e._host;
            }
        }

        internal void SetHost(Control host)
        {
            _host = host;
        }

        /// <summary>The element itself or its nearest ancestor of the given type.</summary>
        public Element GetParentOfType(Type t)
        {
            for (Element e = this; e != null; e = e._parent)
            {
                if (t.IsInstanceOfType(e))
                    return e;
            }
            return null;
        }

        /// <summary>The element's own WinForms control, if it hosts one.</summary>
        protected virtual Control HostedControl
        {
            get { return null; }
        }

        internal Control GetHostedControl()
        {
            return HostedControl;
        }

        #endregion

        #region flags and state

        public bool GetFlags(ElementFlags flags)
        {
            return (_flags & flags) == flags;
        }

        public bool SetFlags(ElementFlags flags, bool value)
        {
            return SetFlags(flags, value, true);
        }

        /// <summary>Sets or clears bits; returns whether anything changed. State changes call OnStateChanged when notify is set.</summary>
        public bool SetFlags(ElementFlags flags, bool value, bool notify)
        {
            ElementFlags newFlags = value ? (_flags | flags) : (_flags & ~flags);
            return ChangeFlags(newFlags, notify);
        }

        bool ChangeFlags(ElementFlags newFlags, bool notify)
        {
            ElementFlags oldFlags = _flags;
            if (newFlags == oldFlags)
                return false;
            _flags = newFlags;
            if (notify && ((oldFlags ^ newFlags) & StateFlags) != 0)
                OnStateChanged(oldFlags);
            return true;
        }

        /// <summary>Called after a state bit changed; the base repaints the element.</summary>
        protected virtual void OnStateChanged(ElementFlags oldFlags)
        {
            Invalidate();
        }

        public bool IsHot
        {
            get { return GetFlags(ElementFlags.Hot); }
            set { SetFlags(ElementFlags.Hot, value); }
        }

        public bool IsPressed
        {
            get { return GetFlags(ElementFlags.Pressed); }
            set { SetFlags(ElementFlags.Pressed, value); }
        }

        /// <summary>The element's own enabled setting.</summary>
        public bool Enabled
        {
            get { return !GetFlags(ElementFlags.Disabled); }
            set
            {
                ElementFlags f = value ? ((_flags & ~ElementFlags.Disabled) | ElementFlags.IsEnabled)
                                       : ((_flags | ElementFlags.Disabled) & ~ElementFlags.IsEnabled);
                ChangeFlags(f, true);
            }
        }

        /// <summary>Enabled, and so are all the ancestors.</summary>
        public bool IsEnabled
        {
            get { return Enabled && (_parent == null || _parent.IsEnabled); }
        }

        /// <summary>The element's own visibility setting.</summary>
        public bool Visible
        {
            get { return GetFlags(ElementFlags.IsVisible); }
            set
            {
                if (SetFlags(ElementFlags.IsVisible, value))
                {
                    if (_parent != null)
                        _parent.SetDirty();
                    else
                        SetDirty();
                }
            }
        }

        /// <summary>Visible, and so are all the ancestors.</summary>
        public virtual bool IsVisible
        {
            get { return Visible && (_parent == null || _parent.IsVisible); }
        }

        public bool Focusable
        {
            get { return GetFlags(ElementFlags.Focusable); }
            set { SetFlags(ElementFlags.Focusable, value); }
        }

        public bool HitTestable
        {
            get { return GetFlags(ElementFlags.HitTestable); }
            set { SetFlags(ElementFlags.HitTestable, value); }
        }

        public bool ShowFocusRectangle
        {
            get { return GetFlags(ElementFlags.ShowFocusRectangle); }
            set { SetFlags(ElementFlags.ShowFocusRectangle, value); }
        }

        /// <summary>Whether the element's value has passed validation since it last changed.</summary>
        public bool Validated
        {
            get { return GetFlags(ElementFlags.Validated); }
            set { SetFlags(ElementFlags.Validated, value); }
        }

        /// <summary>Whether this element has the focus of its view.</summary>
        public bool Focused
        {
            get { return GetFlags(ElementFlags.Focused); }
        }

        internal void SetFocused(bool value)
        {
            SetFlags(ElementFlags.Focused, value);
        }

        /// <summary>The focus is on this element, one of its descendants or its hosted control.</summary>
        public bool ContainsFocus
        {
            get
            {
                XView view = HostControl as XView;
                if (view != null)
                {
                    for (Element e = view.FocusedElement; e != null; e = e._parent)
                    {
                        if (e == this)
                            return true;
                    }
                }
                Control c = HostedControl;
                return c != null && c.ContainsFocus;
            }
        }

        /// <summary>Right-to-left layout; taken from the parent unless set.</summary>
        public bool RightToLeft
        {
            get
            {
                if (_rightToLeft.HasValue)
                    return _rightToLeft.Value;
                return _parent != null && _parent.RightToLeft;
            }
            set
            {
                if (_rightToLeft != value)
                {
                    _rightToLeft = value;
                    SetDirty();
                }
            }
        }

        /// <summary>Gives the focus of the view to this element.</summary>
        public bool Focus()
        {
            XView view = HostControl as XView;
            return view != null && view.Focus(this);
        }

        #endregion

        #region style

        public Style Style
        {
            get { return _style; }
            set
            {
                if (_style != value)
                {
                    _style = value;
                    SetDirty();
                }
            }
        }

        /// <summary>
        /// The style the element is drawn with: the sub-style of its state, and for a dynamic style
        /// a copy updated by UpdateStyle of the element and its ancestors.
        /// </summary>
        public Style RenderStyle
        {
            get
            {
                Style s = _style ?? s_emptyStyle;
                Style state = null;
                if (!IsEnabled)
                    state = s.Disabled;
                else if (IsPressed && IsHot && s.HotPressed != null)
                    state = s.HotPressed;
                else if (IsPressed)
                    state = s.Pressed;
                else if (IsHot)
                    state = s.Hot;
                if (state != null)
                    s = state;

                DynamicStyle ds = s as DynamicStyle;
                if (ds != null)
                {
                    ds = (DynamicStyle)ds.Clone();
                    ds.RightToLeft = RightToLeft;
                    for (Element e = this; e != null; e = e._parent)
                    {
                        if (e.UpdateStyle(ds, this))
                            break;
                    }
                    s = ds;
                }
                return s;
            }
        }

        /// <summary>Lets the element adjust a dynamic style used to draw itself or a descendant; true ends the search.</summary>
        protected virtual bool UpdateStyle(DynamicStyle ds, Element e)
        {
            return false;
        }

        /// <summary>The fore color e is drawn with: its own, else an ancestor's, else the view's.</summary>
        public Color GetForeColor(Element e)
        {
            for (Element x = e; x != null; x = x._parent)
            {
                Color c = x.RenderStyle.ForeColor;
                if (!c.IsEmpty)
                    return c;
            }
            Control host = e.HostControl;
            return host != null ? host.ForeColor : SystemColors.ControlText;
        }

        /// <summary>The back color e is drawn on: its own, else an ancestor's, else the view's.</summary>
        public Color GetBackColor(Element e)
        {
            for (Element x = e; x != null; x = x._parent)
            {
                Style s = x.RenderStyle;
                DynamicStyle ds = s as DynamicStyle;
                if (ds != null && ds.BackBrushProvider != null)
                {
                    Color bc = ds.BackBrushProvider.GetBrushColor();
                    if (!bc.IsEmpty)
                        return bc;
                }
                if (!s.BackColor.IsEmpty)
                    return s.BackColor;
            }
            Control host = e.HostControl;
            return host != null ? host.BackColor : SystemColors.Window;
        }

        /// <summary>The font e is drawn with: its own, else an ancestor's, else the view's.</summary>
        public Font GetFont(Element e)
        {
            for (Element x = e; x != null; x = x._parent)
            {
                Font f = x.RenderStyle.Font;
                if (f != null)
                    return f;
            }
            Control host = e.HostControl;
            return host != null ? host.Font : Control.DefaultFont;
        }

        #endregion

        #region size and position

        public Point Location
        {
            get { return _location; }
            set { _location = value; }
        }

        public int Left
        {
            get { return _location.X; }
            set { _location.X = value; }
        }

        public int Top
        {
            get { return _location.Y; }
            set { _location.Y = value; }
        }

        /// <summary>The laid-out width; setting -1 makes it measured from the content.</summary>
        public int Width
        {
            get { return _size.Width; }
            set
            {
                bool auto = value < 0;
                if (auto != AutoWidth || (!auto && value != _size.Width))
                {
                    SetFlags(ElementFlags.AutoWidth, auto);
                    if (!auto)
                        _size.Width = value;
                    SetDirty();
                }
            }
        }

        /// <summary>The laid-out height; setting -1 makes it measured from the content.</summary>
        public int Height
        {
            get { return _size.Height; }
            set
            {
                bool auto = value < 0;
                if (auto != AutoHeight || (!auto && value != _size.Height))
                {
                    SetFlags(ElementFlags.AutoHeight, auto);
                    if (!auto)
                        _size.Height = value;
                    SetDirty();
                }
            }
        }

        public Size Size
        {
            get { return _size; }
            set
            {
                Width = value.Width;
                Height = value.Height;
            }
        }

        public bool AutoWidth
        {
            get { return GetFlags(ElementFlags.AutoWidth); }
        }

        public bool AutoHeight
        {
            get { return GetFlags(ElementFlags.AutoHeight); }
        }

        /// <summary>Either dimension is measured from the content.</summary>
        public bool AutoSize
        {
            get { return AutoWidth || AutoHeight; }
        }

        /// <summary>Sets the laid-out size without changing whether it is measured.</summary>
        protected void SetSize(Size s)
        {
            _size = s;
        }

        internal void SetLayoutSize(Size s)
        {
            _size = s;
        }

        /// <summary>Position and size in the coordinates of the parent.</summary>
        public Rectangle Bounds
        {
            get { return new Rectangle(_location, _size); }
        }

        /// <summary>The area inside margins, border and padding, in the element's own coordinates (those of its children).</summary>
        public Rectangle ContentBounds
        {
            get { return RenderStyle.Deflate(new Rectangle(Point.Empty, _size)); }
        }

        /// <summary>The origin of the element's children in the coordinates of the view.</summary>
        internal Point GetClientOrigin()
        {
            Point p = _location;
            for (Element e = _parent; e != null; e = e._parent)
                p.Offset(e._location);
            return p;
        }

        /// <summary>The bounds relative to another element (its children's coordinates), or to the view when null.</summary>
        public Rectangle GetBounds(Element relativeTo)
        {
            Point p = _parent != null ? _parent.GetClientOrigin() : Point.Empty;
            Rectangle r = new Rectangle(p.X + _location.X, p.Y + _location.Y, _size.Width, _size.Height);
            if (relativeTo != null)
            {
                Point o = relativeTo.GetClientOrigin();
                r.Offset(-o.X, -o.Y);
            }
            return r;
        }

        #endregion

        #region layout

        public bool IsDirty
        {
            get { return (_flags & (ElementFlags.Dirty | ElementFlags.DirtyMeasure)) != 0; }
        }

        /// <summary>Marks the element and its ancestors for layout and lets the view repaint.</summary>
        public void SetDirty()
        {
            SetDirty(true, true);
        }

        protected void SetDirty(bool dirty)
        {
            SetDirty(dirty, false);
        }

        /// <summary>Sets or clears the layout mark; with ancestors set, also marks the ancestors and repaints the view.</summary>
        public void SetDirty(bool dirty, bool ancestors)
        {
            if (dirty)
                _flags |= ElementFlags.Dirty;
            else
                _flags &= ~(ElementFlags.Dirty | ElementFlags.DirtyMeasure);
            if (dirty && ancestors)
            {
                for (Element e = _parent; e != null; e = e._parent)
                    e._flags |= ElementFlags.Dirty;
                Control host = HostControl;
                if (host != null && !host.IsDisposed)
                    host.Invalidate();
            }
        }

        /// <summary>Lays out the element with a graphics of its view.</summary>
        public void Layout()
        {
            Control host = HostControl;
            if (host != null && host.IsHandleCreated)
            {
                using (Graphics g = host.CreateGraphics())
                    Layout(g);
            }
            else
            {
                using (Bitmap b = new Bitmap(1, 1))
                using (Graphics g = Graphics.FromImage(b))
                    Layout(g);
            }
        }

        /// <summary>Measures the element and places its children when it is dirty.</summary>
        public virtual void Layout(Graphics g)
        {
            if (IsDirty)
            {
                LayoutChildren(g);
                SetDirty(false);
            }
        }

        /// <summary>Lays out the children, sizes the element to its content and places the children.</summary>
        protected virtual void LayoutChildren(Graphics g)
        {
            foreach (Element child in Children)
            {
                if (child.Visible)
                {
                    child.SetDirty(true, false);
                    child.Layout(g);
                }
            }
            SizeToContent(g, false);
            ArrangeChildren(g);
        }

        /// <summary>Places the laid-out children inside the content bounds (base: at the content origin).</summary>
        internal virtual void ArrangeChildren(Graphics g)
        {
            Rectangle cb = ContentBounds;
            foreach (Element child in Children)
                child.Location = cb.Location;
        }

        /// <summary>Sizes an auto-sized element to its measured content.</summary>
        protected virtual void SizeToContent(Graphics g, bool updateChildren)
        {
            if (AutoSize)
                SizeToContent(g, updateChildren, MeasureContent(g));
        }

        /// <summary>Sizes the auto-sized dimensions to a content size plus margins, border and padding.</summary>
        protected void SizeToContent(Graphics g, bool updateChildren, Size newSize)
        {
            Size full = RenderStyle.Inflate(newSize);
            Size s = _size;
            if (AutoWidth)
                s.Width = full.Width;
            if (AutoHeight)
                s.Height = full.Height;
            _size = s;
            if (updateChildren)
            {
                foreach (Element child in Children)
                    child.SetDirty(true, false);
                ArrangeChildren(g);
            }
        }

        /// <summary>The size of the content (base: the extent of the visible children).</summary>
        internal virtual Size MeasureContent(Graphics g)
        {
            Size s = Size.Empty;
            foreach (Element child in Children)
            {
                if (child.Visible)
                {
                    s.Width = Math.Max(s.Width, child.Width);
                    s.Height = Math.Max(s.Height, child.Height);
                }
            }
            return s;
        }

        /// <summary>Measures text in a style, wrapped to width when width is positive.</summary>
        protected Size Measure(Style s, Graphics g, string text, int width)
        {
            if (string.IsNullOrEmpty(text))
                text = " ";
            Font font = s.Font ?? GetFont(this);
            TextFormatFlags flags = GetTextFormatFlags(s);
            Size proposed = new Size(width > 0 ? width : int.MaxValue, int.MaxValue);
            if (width <= 0)
                flags |= TextFormatFlags.SingleLine;
            return TextRenderer.MeasureText(g, text, font, proposed, flags);
        }

        internal static TextFormatFlags GetTextFormatFlags(Style s)
        {
            TextFormatFlags flags = TextFormatFlags.Default;
            if (!s.FontPadding)
                flags |= TextFormatFlags.NoPadding;
            if (s.WordWrap)
                flags |= TextFormatFlags.WordBreak;
            if (s.HotkeyPrefix == System.Drawing.Text.HotkeyPrefix.None)
                flags |= TextFormatFlags.NoPrefix;
            else if (s.HotkeyPrefix == System.Drawing.Text.HotkeyPrefix.Hide)
                flags |= TextFormatFlags.HidePrefix;
            switch (s.HorizontalAlignment)
            {
                case Alignment.Center: flags |= TextFormatFlags.HorizontalCenter; break;
                case Alignment.Far:
                case Alignment.Right: flags |= TextFormatFlags.Right; break;
            }
            switch (s.VerticalAlignment)
            {
                case Alignment.Center:
                case Alignment.Spread: flags |= TextFormatFlags.VerticalCenter; break;
                case Alignment.Far:
                case Alignment.Right: flags |= TextFormatFlags.Bottom; break;
            }
            return flags;
        }

        #endregion

        #region drawing

        /// <summary>Repaints the element's area of its view.</summary>
        public void Invalidate()
        {
            Control host = HostControl;
            if (host == null || host.IsDisposed)
                return;
            XView view = host as XView;
            if (view != null)
                view.Invalidate(this);
            else
                host.Invalidate();
        }

        /// <summary>Draws the element at r (its bounds in the view): background and content, border, then the children.</summary>
        public virtual void Render(Graphics g, Rectangle r)
        {
            Style s = RenderStyle;
            Rectangle box = s.Margins.Deflate(r);
            RenderContent(g, box);
            DrawBorder(s, g, box);
            foreach (Element child in Children)
            {
                if (child.Visible && child.Width > 0 && child.Height > 0)
                {
                    Rectangle cr = child.GetBounds(null);
                    if (cr.IntersectsWith(Rectangle.Ceiling(g.ClipBounds)))
                        child.Render(g, cr);
                }
            }
        }

        /// <summary>Draws the background of box and the element's own content.</summary>
        public virtual void RenderContent(Graphics g, Rectangle r)
        {
            RenderContent(RenderStyle, g, GetContentText(), r);
        }

        /// <summary>The text the element shows (none for a plain element).</summary>
        internal virtual string GetContentText()
        {
            return null;
        }

        /// <summary>Draws r with an explicit style: its background, then the text (if any) inside border and padding.</summary>
        public void RenderContent(Style s, Graphics g, string text, Rectangle r)
        {
            DrawBackground(s, g, r);
            if (!string.IsNullOrEmpty(text))
            {
                Rectangle tr = Thickness.Add(s.Border, s.Padding).Deflate(r);
                Font font = s.Font ?? GetFont(this);
                Color fore = s.ForeColor.IsEmpty ? GetForeColor(this) : s.ForeColor;
                TextFormatFlags flags = GetTextFormatFlags(s) | TextFormatFlags.EndEllipsis;
                if (RightToLeft)
                    flags |= TextFormatFlags.RightToLeft;
                TextRenderer.DrawText(g, text, font, tr, fore, flags);
            }
        }

        internal void DrawBackground(Style s, Graphics g, Rectangle r)
        {
            if (r.Width <= 0 || r.Height <= 0)
                return;
            Brush brush = null;
            bool dispose = false;
            DynamicStyle ds = s as DynamicStyle;
            if (ds != null && ds.BackBrushProvider != null)
            {
                brush = ds.BackBrushProvider.GetBrush(r);
                dispose = ds.BackBrushProvider.DisposeBrushAfterUse;
            }
            if (brush == null)
                brush = s.BackBrush;
            if (brush == null && !s.BackColor.IsEmpty)
            {
                brush = new SolidBrush(s.BackColor);
                dispose = true;
            }
            if (brush != null)
            {
                g.FillRectangle(brush, r);
                if (dispose)
                    brush.Dispose();
            }
            if (s.BackImage != null)
                DrawImage(g, s.BackImage, s.BackImagePadding.Deflate(r), s.BackImageAlignment, s.BackImageScaling);
        }

        internal static void DrawBorder(Style s, Graphics g, Rectangle r)
        {
            Thickness b = s.Border;
            if (s.BorderBrush == null || b == Thickness.Empty)
                return;
            g.FillRectangle(s.BorderBrush, r.X, r.Y, r.Width, b.Top);
            g.FillRectangle(s.BorderBrush, r.X, r.Bottom - b.Bottom, r.Width, b.Bottom);
            g.FillRectangle(s.BorderBrush, r.X, r.Y, b.Left, r.Height);
            g.FillRectangle(s.BorderBrush, r.Right - b.Right, r.Y, b.Right, r.Height);
        }

        /// <summary>Draws an image into r with the given alignment and scaling.</summary>
        internal static void DrawImage(Graphics g, Image image, Rectangle r, ImageAlignment align, ImageScaling scaling)
        {
            if (r.Width <= 0 || r.Height <= 0)
                return;
            if (scaling == ImageScaling.Tile)
            {
                using (TextureBrush tb = new TextureBrush(image))
                {
                    tb.TranslateTransform(r.X, r.Y);
                    g.FillRectangle(tb, r);
                }
                return;
            }
            Size size = image.Size;
            switch (scaling)
            {
                case ImageScaling.StretchToFill:
                case ImageScaling.ResizeAlways:
                case ImageScaling.ResizeAndFlipHorizontally:
                case ImageScaling.ResizeAndFlipVertically:
                case ImageScaling.ResizeAndFlipBoth:
                    size = r.Size;
                    break;
                case ImageScaling.KeepAspectRatio:
                    size = Fit(size, r.Size);
                    break;
                case ImageScaling.ResizeIfBigOnly:
                    if (size.Width > r.Width || size.Height > r.Height)
                        size = Fit(size, r.Size);
                    break;
            }
            int col = (int)align % 3, row = (int)align / 3;
            int x = r.X + (col == 0 ? 0 : col == 1 ? (r.Width - size.Width) / 2 : r.Width - size.Width);
            int y = r.Y + (row == 0 ? 0 : row == 1 ? (r.Height - size.Height) / 2 : r.Height - size.Height);
            g.DrawImage(image, new Rectangle(x, y, size.Width, size.Height));
        }

        static Size Fit(Size s, Size box)
        {
            if (s.Width <= 0 || s.Height <= 0)
                return s;
            float f = Math.Min((float)box.Width / s.Width, (float)box.Height / s.Height);
            return new Size((int)(s.Width * f), (int)(s.Height * f));
        }

        #endregion

        #region hit testing and input

        /// <summary>The deepest visible, hit-testable element at pt (in the coordinates of the parent).</summary>
        public virtual Element HitTest(Point pt)
        {
            if (!Visible || !Bounds.Contains(pt))
                return null;
            Point local = new Point(pt.X - _location.X, pt.Y - _location.Y);
            for (int i = Children.Count - 1; i >= 0; i--)
            {
                Element hit = Children[i].HitTest(local);
                if (hit != null)
                    return hit;
            }
            return HitTestable ? this : null;
        }

        public virtual bool IsInputKey(Keys keyData)
        {
            return false;
        }

        public virtual void OnGotFocus(EventArgs e) { Invalidate(); }
        public virtual void OnLostFocus(EventArgs e) { Invalidate(); }
        public virtual void OnMouseDown(MouseEventArgs e) { }
        public virtual void OnMouseUp(MouseEventArgs e) { }
        public virtual void OnMouseMove(MouseEventArgs e) { }
        /// <summary>Returns true when the element used the wheel.</summary>
        public virtual bool OnMouseWheel(MouseEventArgs e) { return false; }
        public virtual void OnMouseEnter(EventArgs e) { }
        public virtual void OnMouseLeave(EventArgs e) { }
        /// <summary>The mouse came over the element: hot tracking.</summary>
        public virtual void OnMouseEnterHover(EventArgs e) { IsHot = true; }
        /// <summary>The mouse left the element: hot tracking.</summary>
        public virtual void OnMouseLeaveHover(EventArgs e) { IsHot = false; }
        public virtual void OnClick(EventArgs e) { }
        public virtual void OnDoubleClick(EventArgs e) { }
        public virtual void OnKeyDown(KeyEventArgs e) { }
        public virtual void OnKeyUp(KeyEventArgs e) { }
        public virtual void OnKeyPress(KeyPressEventArgs e) { }
        public virtual void OnValidating(CancelEventArgs e) { }
        public virtual void OnValidated(EventArgs e) { }

        #endregion
    }

    /// <summary>An element showing a single value (text, image or other) given by GetValue.</summary>
    public class ContentElement : Element
    {
        /// <summary>The value shown: an Image is drawn, anything else as text.</summary>
        public virtual object GetValue()
        {
            return null;
        }

        internal override string GetContentText()
        {
            object v = GetValue();
            return v == null || v is Image ? null : v.ToString();
        }

        internal override Size MeasureContent(Graphics g)
        {
            object v = GetValue();
            Image img = v as Image;
            if (img != null)
                return img.Size;
            if (v != null)
                return Measure(RenderStyle, g, v.ToString(), -1);
            return base.MeasureContent(g);
        }

        public override void RenderContent(Graphics g, Rectangle r)
        {
            base.RenderContent(g, r);
            Image img = GetValue() as Image;
            if (img != null)
            {
                Style s = RenderStyle;
                DrawImage(g, img, Thickness.Add(s.Border, s.Padding).Deflate(r), s.ImageAlignment, s.ImageScaling);
            }
        }
    }

    /// <summary>An element showing text.</summary>
    public class TextElement : ContentElement
    {
        string _text = string.Empty;

        public TextElement()
        {
        }

        public string Text
        {
            get { return _text; }
            set
            {
                if (value == null)
                    value = string.Empty;
                if (_text != value)
                {
                    _text = value;
                    SetDirty();
                }
            }
        }

        public override object GetValue()
        {
            return _text;
        }
    }

    /// <summary>An element showing an image.</summary>
    public class ImageElement : ContentElement
    {
        Image _image;

        public ImageElement()
        {
        }

        public Image Image
        {
            get { return _image; }
            set
            {
                if (_image != value)
                {
                    _image = value;
                    SetDirty();
                }
            }
        }

        public override object GetValue()
        {
            return _image;
        }
    }

    /// <summary>An element showing a value as text.</summary>
    public class ValueElement : ContentElement
    {
        object _value;

        public object Value
        {
            get { return _value; }
            set
            {
                if (!Equals(_value, value))
                {
                    _value = value;
                    SetDirty();
                }
            }
        }

        public override object GetValue()
        {
            return _value;
        }
    }

    /// <summary>A progress bar: the part Value/(Maximum-Minimum) is drawn with ProgressStyle.</summary>
    public class ProgressBarElement : Element
    {
        int _minimum;
        int _maximum = 100;
        int _value;
        Style _progressStyle;

        public int Minimum
        {
            get { return _minimum; }
            set
            {
                _minimum = value;
                if (_maximum < value) _maximum = value;
                if (_value < value) _value = value;
                Invalidate();
            }
        }

        public int Maximum
        {
            get { return _maximum; }
            set
            {
                _maximum = value;
                if (_minimum > value) _minimum = value;
                if (_value > value) _value = value;
                Invalidate();
            }
        }

        public int Value
        {
            get { return _value; }
            set
            {
                value = Math.Max(_minimum, Math.Min(_maximum, value));
                if (_value != value)
                {
                    _value = value;
                    Invalidate();
                }
            }
        }

        public Style ProgressStyle
        {
            get { return _progressStyle; }
            set
            {
                _progressStyle = value;
                Invalidate();
            }
        }

        public override void RenderContent(Graphics g, Rectangle r)
        {
            base.RenderContent(g, r);
            Style s = RenderStyle;
            Rectangle inner = Thickness.Add(s.Border, s.Padding).Deflate(r);
            int range = _maximum - _minimum;
            if (_progressStyle != null && range > 0 && inner.Width > 0)
            {
                Rectangle bar = inner;
                bar.Width = (int)((long)inner.Width * (_value - _minimum) / range);
                if (RightToLeft)
                    bar.X = inner.Right - bar.Width;
                if (bar.Width > 0)
                {
                    DrawBackground(_progressStyle, g, bar);
                    DrawBorder(_progressStyle, g, bar);
                }
            }
        }
    }

    /// <summary>An element that shows a tooltip.</summary>
    public interface IToolTipElement
    {
        string ToolTipText { get; }
    }
}
