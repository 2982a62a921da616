// Stand-in for the maker's shared UI framework (C1.Framework), not available here: written from the calls of part 003 only.
// This file: panels (stack, row, column, dock, grid, scrollable, scroll bars) and buttons, with a plain layout.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace C1.Framework
{
    /// <summary>Base of the elements that arrange children.</summary>
    public class BasePanel : Element
    {
        internal static int Align(int space, int size, Alignment a)
        {
            switch (a)
            {
                case Alignment.Center: return (space - size) / 2;
                case Alignment.Far:
                case Alignment.Right: return space - size;
                default: return 0;
            }
        }
    }

    /// <summary>Places the visible children one after the other, horizontally or vertically.</summary>
    public class StackPanel : BasePanel
    {
        Orientation _orientation = Orientation.Horizontal;

        public Orientation Orientation
        {
            get { return _orientation; }
            set
            {
                if (_orientation != value)
                {
                    _orientation = value;
                    SetDirty();
                }
            }
        }

        internal override Size MeasureContent(Graphics g)
        {
            Size spacing = RenderStyle.ChildSpacing;
            bool horz = _orientation == Orientation.Horizontal;
            Size s = Size.Empty;
            int n = 0;
            foreach (Element child in Children)
            {
                if (!child.Visible)
                    continue;
                if (horz)
                {
                    s.Width += child.Width + (n > 0 ? spacing.Width : 0);
                    s.Height = Math.Max(s.Height, child.Height);
                }
                else
                {
                    s.Height += child.Height + (n > 0 ? spacing.Height : 0);
                    s.Width = Math.Max(s.Width, child.Width);
                }
                n++;
            }
            return s;
        }

        internal override void ArrangeChildren(Graphics g)
        {
            Style style = RenderStyle;
            Rectangle cb = ContentBounds;
            bool horz = _orientation == Orientation.Horizontal;
            int pos = horz ? cb.X : cb.Y;
            foreach (Element child in Children)
            {
                if (!child.Visible)
                    continue;
                Size cs = child.Size;
                if (horz)
                {
                    if (style.VerticalAlignment == Alignment.Spread && child.AutoHeight)
                        child.SetLayoutSize(cs = new Size(cs.Width, cb.Height));
                    int x = RightToLeft ? cb.Right - (pos - cb.X) - cs.Width : pos;
                    child.Location = new Point(x, cb.Y + Align(cb.Height, cs.Height, style.VerticalAlignment));
                    pos += cs.Width + style.ChildSpacing.Width;
                }
                else
                {
                    if (style.HorizontalAlignment == Alignment.Spread && child.AutoWidth)
                        child.SetLayoutSize(cs = new Size(cb.Width, cs.Height));
                    int x = cb.X + Align(cb.Width, cs.Width, style.HorizontalAlignment);
                    if (RightToLeft)
                        x = cb.Right - (x - cb.X) - cs.Width;
                    child.Location = new Point(x, pos);
                    pos += cs.Height + style.ChildSpacing.Height;
                }
            }
        }
    }

    /// <summary>A horizontal stack panel.</summary>
    public class RowPanel : StackPanel
    {
        public RowPanel()
        {
            Orientation = Orientation.Horizontal;
        }
    }

    /// <summary>A vertical stack panel.</summary>
    public class ColumnPanel : StackPanel
    {
        public ColumnPanel()
        {
            Orientation = Orientation.Vertical;
        }
    }

    /// <summary>Docks the children to its sides in order; Fill (or None) children take the rest.</summary>
    public class DockPanel : BasePanel
    {
        readonly Dictionary<Element, DockStyle> _docks = new Dictionary<Element, DockStyle>();

        public void AddChild(Element e, DockStyle d)
        {
            _docks[e] = d;
            Children.Add(e);
        }

        public void SetDock(Element e, DockStyle d)
        {
            _docks[e] = d;
            SetDirty();
        }

        public DockStyle GetDock(Element e)
        {
            DockStyle d;
            return _docks.TryGetValue(e, out d) ? d : DockStyle.None;
        }

        internal override Size MeasureContent(Graphics g)
        {
            Size s = Size.Empty;
            for (int i = Children.Count - 1; i >= 0; i--)
            {
                Element child = Children[i];
                if (!child.Visible)
                    continue;
                switch (GetDock(child))
                {
                    case DockStyle.Left:
                    case DockStyle.Right:
                        s = new Size(s.Width + child.Width, Math.Max(s.Height, child.Height));
                        break;
                    case DockStyle.Top:
                    case DockStyle.Bottom:
                        s = new Size(Math.Max(s.Width, child.Width), s.Height + child.Height);
                        break;
                    default:
                        s = new Size(Math.Max(s.Width, child.Width), Math.Max(s.Height, child.Height));
                        break;
                }
            }
            return s;
        }

        internal override void ArrangeChildren(Graphics g)
        {
            Rectangle r = ContentBounds;
            bool rtl = RightToLeft;
            foreach (Element child in Children)
            {
                if (!child.Visible)
                    continue;
                DockStyle d = GetDock(child);
                if (rtl && d == DockStyle.Left) d = DockStyle.Right;
                else if (rtl && d == DockStyle.Right) d = DockStyle.Left;
                Size cs = child.Size;
                switch (d)
                {
                    case DockStyle.Left:
                        Place(child, new Rectangle(r.X, r.Y, cs.Width, r.Height), false, true);
                        r.X += cs.Width; r.Width -= cs.Width;
                        break;
                    case DockStyle.Right:
                        Place(child, new Rectangle(r.Right - cs.Width, r.Y, cs.Width, r.Height), false, true);
                        r.Width -= cs.Width;
                        break;
                    case DockStyle.Top:
                        Place(child, new Rectangle(r.X, r.Y, r.Width, cs.Height), true, false);
                        r.Y += cs.Height; r.Height -= cs.Height;
                        break;
                    case DockStyle.Bottom:
                        Place(child, new Rectangle(r.X, r.Bottom - cs.Height, r.Width, cs.Height), true, false);
                        r.Height -= cs.Height;
                        break;
                    default:
                        Place(child, r, true, true);
                        break;
                }
            }
        }

        /// <summary>Puts a child into its dock rectangle, stretching its auto-sized dimensions.</summary>
        static void Place(Element child, Rectangle r, bool stretchWidth, bool stretchHeight)
        {
            Size s = child.Size;
            if (stretchWidth && child.AutoWidth) s.Width = Math.Max(0, r.Width);
            if (stretchHeight && child.AutoHeight) s.Height = Math.Max(0, r.Height);
            child.SetLayoutSize(s);
            child.Location = new Point(r.X + (r.Width - s.Width) / 2, r.Y + (r.Height - s.Height) / 2);
        }
    }

    /// <summary>A table of cells; a cell holds one element and may span columns.</summary>
    public class GridPanel : BasePanel
    {
        /// <summary>One cell of the grid.</summary>
        public class Cell
        {
            readonly GridPanel _owner;
            Element _element;
            int _colSpan = 1;

            internal Cell(GridPanel owner)
            {
                _owner = owner;
            }

            public Element Element
            {
                get { return _element; }
                set
                {
                    if (_element == value)
                        return;
                    if (_element != null)
                        _owner.Children.Remove(_element);
                    _element = value;
                    if (value != null)
                        _owner.Children.Add(value);
                }
            }

            public int ColSpan
            {
                get { return _colSpan; }
                set
                {
                    _colSpan = Math.Max(1, value);
                    _owner.SetDirty();
                }
            }
        }

        /// <summary>One column of the grid.</summary>
        public class Column
        {
            /// <summary>The column is as wide as its widest cell.</summary>
            public bool AutoWidth { get; set; }
        }

        readonly Cell[,] _cells;
        readonly List<Column> _columns = new List<Column>();
        int[] _colWidths;
        int[] _rowHeights;

        public GridPanel(int rows, int cols)
        {
            _cells = new Cell[rows, cols];
            for (int r = 0; r < rows; r++)
                for (int c = 0; c < cols; c++)
                    _cells[r, c] = new Cell(this);
            for (int c = 0; c < cols; c++)
                _columns.Add(new Column());
        }

        public Cell this[int row, int col]
        {
            get { return _cells[row, col]; }
        }

        public List<Column> Columns
        {
            get { return _columns; }
        }

        /// <summary>All columns get the width of the widest one.</summary>
        public bool UniformColumnWidths { get; set; }

        internal override Size MeasureContent(Graphics g)
        {
            int rows = _cells.GetLength(0), cols = _cells.GetLength(1);
            _colWidths = new int[cols];
            _rowHeights = new int[rows];
            for (int r = 0; r < rows; r++)
            {
                for (int c = 0; c < cols; c++)
                {
                    Element e = _cells[r, c].Element;
                    if (e == null || !e.Visible)
                        continue;
                    _rowHeights[r] = Math.Max(_rowHeights[r], e.Height);
                    if (_cells[r, c].ColSpan == 1)
                        _colWidths[c] = Math.Max(_colWidths[c], e.Width);
                }
            }
            if (UniformColumnWidths)
            {
                int max = 0;
                foreach (int w in _colWidths) max = Math.Max(max, w);
                for (int c = 0; c < cols; c++) _colWidths[c] = max;
            }
            Size s = Size.Empty;
            foreach (int w in _colWidths) s.Width += w;
            foreach (int h in _rowHeights) s.Height += h;
            return s;
        }

        internal override void ArrangeChildren(Graphics g)
        {
            if (_colWidths == null)
                MeasureContent(g);
            Rectangle cb = ContentBounds;
            int rows = _cells.GetLength(0), cols = _cells.GetLength(1);
            int y = cb.Y;
            for (int r = 0; r < rows; r++)
            {
                int x = cb.X;
                for (int c = 0; c < cols; c++)
                {
                    Cell cell = _cells[r, c];
                    int w = 0;
                    for (int k = c; k < Math.Min(cols, c + cell.ColSpan); k++)
                        w += _colWidths[k];
                    Element e = cell.Element;
                    if (e != null && e.Visible)
                    {
                        Size s = e.Size;
                        if (e.AutoWidth) s.Width = w;
                        if (e.AutoHeight) s.Height = _rowHeights[r];
                        e.SetLayoutSize(s);
                        int ex = RightToLeft ? cb.Right - (x - cb.X) - w : x;
                        e.Location = new Point(ex, y);
                    }
                    x += _colWidths[c];
                }
                y += _rowHeights[r];
            }
        }
    }

    /// <summary>A button: pressed by the left mouse button, clicked when released over it.</summary>
    public class ButtonElement : StackPanel, IToolTipElement
    {
        string _toolTipText = string.Empty;

        public ButtonElement()
        {
            HitTestable = true;
        }

        public event EventHandler Click;

        public string ToolTipText
        {
            get { return _toolTipText; }
            set { _toolTipText = value ?? string.Empty; }
        }

        /// <summary>Raises Click.</summary>
        protected virtual void OnClick()
        {
            EventHandler h = Click;
            if (h != null)
                h(this, EventArgs.Empty);
        }

        internal void PerformButtonClick()
        {
            OnClick();
        }

        public override void OnMouseDown(MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left && IsEnabled)
                IsPressed = true;
        }

        public override void OnMouseUp(MouseEventArgs e)
        {
            if (IsPressed)
            {
                IsPressed = false;
                if (IsHot && IsEnabled)
                    OnClick();
            }
        }
    }

    /// <summary>A button that clicks when pressed and then repeatedly while it stays pressed.</summary>
    public class RepeatButtonElement : ButtonElement
    {
        Timer _timer;
        int _delay = 400;
        int _interval = 50;

        /// <summary>Milliseconds before the first repeat.</summary>
        public int Delay
        {
            get { return _delay; }
            set { _delay = Math.Max(1, value); }
        }

        /// <summary>Milliseconds between repeats.</summary>
        public int Interval
        {
            get { return _interval; }
            set { _interval = Math.Max(1, value); }
        }

        public override void OnMouseDown(MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left && IsEnabled)
            {
                IsPressed = true;
                OnClick();
                StartRepeat(_delay);
            }
        }

        public override void OnMouseUp(MouseEventArgs e)
        {
            StopRepeat();
            IsPressed = false;
        }

        internal void StartRepeat(int delay)
        {
            if (_timer == null)
            {
                _timer = new Timer();
                _timer.Tick += Timer_Tick;
            }
            _timer.Interval = delay;
            _timer.Start();
        }

        internal void StopRepeat()
        {
            if (_timer != null)
                _timer.Stop();
        }

        /// <summary>Whether the next tick repeats (base: while pressed and enabled).</summary>
        internal virtual bool KeepRepeating
        {
            get { return IsPressed && IsEnabled && HostControl != null; }
        }

        void Timer_Tick(object sender, EventArgs e)
        {
            if (!KeepRepeating)
            {
                StopRepeat();
                return;
            }
            _timer.Interval = _interval;
            OnClick();
        }
    }

    /// <summary>A viewport that shows its children moved by ScrollPosition and clipped to its content bounds.</summary>
    public class ScrollablePanel : BasePanel
    {
        Point _scrollPosition;

        internal event EventHandler ScrollPositionChanged;

        /// <summary>Scrolling with animation; the stand-in scrolls at once either way.</summary>
        public bool SmoothScrolling { get; set; }

        /// <summary>The offset of the content: zero or negative.</summary>
        public Point ScrollPosition
        {
            get { return _scrollPosition; }
            set
            {
                Point p = Clamp(value);
                if (p != _scrollPosition)
                {
                    _scrollPosition = p;
                    ArrangeChildren(null);
                    Invalidate();
                    EventHandler h = ScrollPositionChanged;
                    if (h != null)
                        h(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>The part of the content bounds the content is shown in.</summary>
        internal virtual Rectangle Viewport
        {
            get { return ContentBounds; }
        }

        /// <summary>The size of the scrolled content.</summary>
        internal virtual Size ContentExtent
        {
            get { return base.MeasureContent(null); }
        }

        /// <summary>How far the content can be scrolled in each direction.</summary>
        internal Size ScrollRange
        {
            get
            {
                Size ext = ContentExtent;
                Rectangle vp = Viewport;
                return new Size(Math.Max(0, ext.Width - vp.Width), Math.Max(0, ext.Height - vp.Height));
            }
        }

        Point Clamp(Point p)
        {
            Size range = ScrollRange;
            return new Point(Math.Max(-range.Width, Math.Min(0, p.X)), Math.Max(-range.Height, Math.Min(0, p.Y)));
        }

        internal override Size MeasureContent(Graphics g)
        {
            return ContentExtent;
        }

        internal override void ArrangeChildren(Graphics g)
        {
            _scrollPosition = Clamp(_scrollPosition);
            Rectangle vp = Viewport;
            foreach (Element child in ScrolledChildren)
                child.Location = new Point(vp.X + _scrollPosition.X, vp.Y + _scrollPosition.Y);
        }

        internal virtual IEnumerable<Element> ScrolledChildren
        {
            get { return Children; }
        }

        /// <summary>Scrolls so that the element is shown.</summary>
        public void ScrollIntoView(Element e)
        {
            ScrollIntoView(e.GetBounds(this));
        }

        /// <summary>Scrolls so that r (in the coordinates of the children) is shown.</summary>
        public void ScrollIntoView(Rectangle r)
        {
            Rectangle vp = Viewport;
            Point p = _scrollPosition;
            if (r.Right > vp.Right) p.X -= r.Right - vp.Right;
            if (r.Left + (p.X - _scrollPosition.X) < vp.Left) p.X += vp.Left - (r.Left + (p.X - _scrollPosition.X));
            if (r.Bottom > vp.Bottom) p.Y -= r.Bottom - vp.Bottom;
            if (r.Top + (p.Y - _scrollPosition.Y) < vp.Top) p.Y += vp.Top - (r.Top + (p.Y - _scrollPosition.Y));
            ScrollPosition = p;
        }

        public override void Render(Graphics g, Rectangle r)
        {
            System.Drawing.Drawing2D.GraphicsState state = g.Save();
            g.SetClip(r, System.Drawing.Drawing2D.CombineMode.Intersect);
            base.Render(g, r);
            g.Restore(state);
        }
    }

    /// <summary>
    /// A vertical scroller with a previous and a next button that appear when the content is
    /// higher than the panel; the panel itself is the scrolled viewport.
    /// </summary>
    public class ScrollableStackPanel : ScrollablePanel
    {
        readonly StackScrollButton _buttonPrevious;
        readonly StackScrollButton _buttonNext;
        Element _content;
        int _buttonSize = 12;

        public ScrollableStackPanel()
        {
            _buttonPrevious = new StackScrollButton(this, -1);
            _buttonNext = new StackScrollButton(this, 1);
            _buttonPrevious.Visible = false;
            _buttonNext.Visible = false;
            Children.Add(_buttonPrevious);
            Children.Add(_buttonNext);
            ScrollStep = 5;
            ScrollDelay = 200;
            ScrollInterval = 50;
            ScrollDelayHover = 200;
        }

        public RepeatButtonElement ButtonPrevious { get { return _buttonPrevious; } }
        public RepeatButtonElement ButtonNext { get { return _buttonNext; } }

        /// <summary>The height of each scroll button.</summary>
        public int ButtonSize
        {
            get { return _buttonSize; }
            set
            {
                _buttonSize = value;
                SetDirty();
            }
        }

        /// <summary>The scrolled element.</summary>
        public Element ContentElement
        {
            get { return _content; }
            set
            {
                if (_content != null)
                    Children.Remove(_content);
                _content = value;
                if (value != null)
                    Children.Insert(0, value);
            }
        }

        /// <summary>Show the scroll buttons even when the content fits.</summary>
        public bool ForceScrollButtons { get; set; }
        /// <summary>Pixels scrolled per button repeat.</summary>
        public int ScrollStep { get; set; }

        public int ScrollDelay
        {
            get { return _buttonPrevious.Delay; }
            set { _buttonPrevious.Delay = _buttonNext.Delay = value; }
        }

        public int ScrollInterval
        {
            get { return _buttonPrevious.Interval; }
            set { _buttonPrevious.Interval = _buttonNext.Interval = value; }
        }

        /// <summary>Milliseconds the mouse rests over a button before it starts scrolling.</summary>
        public int ScrollDelayHover { get; set; }

        /// <summary>The scrolling panel: the stack panel itself.</summary>
        public ScrollablePanel ScrollablePanel
        {
            get { return this; }
        }

        internal override Size ContentExtent
        {
            get { return _content != null && _content.Visible ? _content.Size : Size.Empty; }
        }

        internal override IEnumerable<Element> ScrolledChildren
        {
            get
            {
                if (_content != null)
                    yield return _content;
            }
        }

        internal override Rectangle Viewport
        {
            get
            {
                Rectangle cb = ContentBounds;
                if (_buttonPrevious.Visible)
                {
                    cb.Y += _buttonSize;
                    cb.Height = Math.Max(0, cb.Height - 2 * _buttonSize);
                }
                return cb;
            }
        }

        internal override void ArrangeChildren(Graphics g)
        {
            Rectangle cb = ContentBounds;
            bool show = ForceScrollButtons || (_content != null && _content.Height > cb.Height);
            _buttonPrevious.SetFlags(ElementFlags.IsVisible, show, false);
            _buttonNext.SetFlags(ElementFlags.IsVisible, show, false);
            if (show)
            {
                _buttonPrevious.SetLayoutSize(new Size(cb.Width, _buttonSize));
                _buttonPrevious.Location = cb.Location;
                _buttonNext.SetLayoutSize(new Size(cb.Width, _buttonSize));
                _buttonNext.Location = new Point(cb.X, cb.Bottom - _buttonSize);
                foreach (Element child in _buttonPrevious.Children) child.Location = Point.Empty;
            }
            base.ArrangeChildren(g);
        }

        sealed class StackScrollButton : RepeatButtonElement
        {
            readonly ScrollableStackPanel _owner;
            readonly int _direction;

            internal StackScrollButton(ScrollableStackPanel owner, int direction)
            {
                _owner = owner;
                _direction = direction;
            }

            protected override void OnClick()
            {
                Point p = _owner.ScrollPosition;
                p.Y -= _direction * _owner.ScrollStep;
                _owner.ScrollPosition = p;
                base.OnClick();
            }

            public override void OnMouseEnterHover(EventArgs e)
            {
                base.OnMouseEnterHover(e);
                StartRepeat(Math.Max(1, _owner.ScrollDelayHover));
            }

            public override void OnMouseLeaveHover(EventArgs e)
            {
                base.OnMouseLeaveHover(e);
                if (!IsPressed)
                    StopRepeat();
            }

            internal override bool KeepRepeating
            {
                get { return (IsPressed || IsHot) && IsEnabled && HostControl != null; }
            }
        }
    }

    /// <summary>A scroll bar: line buttons at the ends, page buttons around a thumb.</summary>
    public class ScrollBarElement : StackPanel
    {
        /// <summary>The draggable part of the scroll bar.</summary>
        public class ScrollBarThumb : ImageElement
        {
            readonly ScrollBarElement _owner;
            Point _dragStart;
            int _dragValue;

            internal ScrollBarThumb(ScrollBarElement owner)
            {
                _owner = owner;
                HitTestable = true;
            }

            protected override void OnStateChanged(ElementFlags oldFlags)
            {
                base.OnStateChanged(oldFlags);
                _owner.PartStateChanged(oldFlags, this);
            }

            public override void OnMouseDown(MouseEventArgs e)
            {
                if (e.Button == MouseButtons.Left && IsEnabled)
                {
                    IsPressed = true;
                    _dragStart = e.Location;
                    _dragValue = _owner.Value;
                }
            }

            public override void OnMouseMove(MouseEventArgs e)
            {
                if (IsPressed)
                {
                    bool vert = _owner.Orientation == Orientation.Vertical;
                    int moved = vert ? e.Y - _dragStart.Y : e.X - _dragStart.X;
                    int track = _owner.TrackLength - (vert ? Height : Width);
                    if (track > 0)
                        _owner.Value = _dragValue + (int)((long)moved * _owner.Maximum / track);
                }
            }

            public override void OnMouseUp(MouseEventArgs e)
            {
                IsPressed = false;
            }
        }

        sealed class ScrollButton : RepeatButtonElement
        {
            readonly ScrollBarElement _owner;
            readonly int _step;

            internal ScrollButton(ScrollBarElement owner, int step)
            {
                _owner = owner;
                _step = step;
            }

            protected override void OnClick()
            {
                int change = Math.Abs(_step) == 1 ? _owner.SmallChange : Math.Max(1, _owner.LargeChange);
                _owner.Value += Math.Sign(_step) * change;
                base.OnClick();
            }

            protected override void OnStateChanged(ElementFlags oldFlags)
            {
                base.OnStateChanged(oldFlags);
                _owner.PartStateChanged(oldFlags, this);
            }
        }

        readonly ScrollButton _lineUp;
        readonly ScrollButton _lineDown;
        readonly ScrollButton _pageUp;
        readonly ScrollButton _pageDown;
        readonly ScrollBarThumb _thumb;
        int _maximum;
        int _value;
        float _zoomFactor = 1f;

        public ScrollBarElement(Orientation orientation)
        {
            Orientation = orientation;
            HitTestable = true;
            _lineUp = new ScrollButton(this, -1);
            _pageUp = new ScrollButton(this, -2);
            _thumb = new ScrollBarThumb(this);
            _pageDown = new ScrollButton(this, 2);
            _lineDown = new ScrollButton(this, 1);
            Children.Add(_lineUp);
            Children.Add(_pageUp);
            Children.Add(_thumb);
            Children.Add(_pageDown);
            Children.Add(_lineDown);
            SmallChange = 20;
            ProportionalThumb = true;
        }

        /// <summary>Raised when the hot state of the bar or one of its parts changes.</summary>
        public event EventHandler HotChanged;
        internal event EventHandler ValueChanged;

        public RepeatButtonElement LineUpButton { get { return _lineUp; } }
        public RepeatButtonElement LineDownButton { get { return _lineDown; } }
        public RepeatButtonElement PageUpButton { get { return _pageUp; } }
        public RepeatButtonElement PageDownButton { get { return _pageDown; } }
        public ScrollBarThumb Thumb { get { return _thumb; } }

        /// <summary>The thumb length follows the part of the content that is shown.</summary>
        public bool ProportionalThumb { get; set; }

        /// <summary>Scale of the bar thickness.</summary>
        public float ZoomFactor
        {
            get { return _zoomFactor; }
            set
            {
                _zoomFactor = value > 0 ? value : 1f;
                SetDirty();
            }
        }

        /// <summary>The largest scroll value (0 when everything is shown).</summary>
        public int Maximum
        {
            get { return _maximum; }
            set
            {
                _maximum = Math.Max(0, value);
                if (_value > _maximum)
                    _value = _maximum;
                Enabled = _maximum > 0;
            }
        }

        internal int Value
        {
            get { return _value; }
            set
            {
                int v = Math.Max(0, Math.Min(_maximum, value));
                if (v != _value)
                {
                    _value = v;
                    ArrangeChildren(null);
                    Invalidate();
                    EventHandler h = ValueChanged;
                    if (h != null)
                        h(this, EventArgs.Empty);
                }
            }
        }

        internal void SetValue(int value)
        {
            _value = Math.Max(0, Math.Min(_maximum, value));
        }

        internal int SmallChange { get; set; }
        /// <summary>The length of the shown part (one page).</summary>
        internal int LargeChange { get; set; }

        /// <summary>The thickness of the bar.</summary>
        internal int Thickness
        {
            get
            {
                int t = Orientation == Orientation.Vertical ? SystemInformation.VerticalScrollBarWidth : SystemInformation.HorizontalScrollBarHeight;
                return (int)(t * _zoomFactor);
            }
        }

        internal int TrackLength
        {
            get
            {
                Rectangle cb = ContentBounds;
                int len = Orientation == Orientation.Vertical ? cb.Height : cb.Width;
                return Math.Max(0, len - 2 * Thickness);
            }
        }

        void PartStateChanged(ElementFlags oldFlags, Element part)
        {
            if (((oldFlags & ElementFlags.Hot) != 0) != part.IsHot)
            {
                EventHandler h = HotChanged;
                if (h != null)
                    h(this, EventArgs.Empty);
            }
        }

        protected override void OnStateChanged(ElementFlags oldFlags)
        {
            base.OnStateChanged(oldFlags);
            PartStateChanged(oldFlags, this);
        }

        protected override void LayoutChildren(Graphics g)
        {
            foreach (Element child in Children)
                child.Layout(g);
            ArrangeChildren(g);
        }

        internal override void ArrangeChildren(Graphics g)
        {
            Rectangle cb = ContentBounds;
            bool vert = Orientation == Orientation.Vertical;
            int t = Thickness;
            int track = TrackLength;
            int thumb = t;
            if (ProportionalThumb && LargeChange > 0)
                thumb = (int)((long)track * LargeChange / (LargeChange + _maximum));
            thumb = Math.Min(track, Math.Max(t / 2, thumb));
            int thumbPos = _maximum > 0 ? (int)((long)(track - thumb) * _value / _maximum) : 0;
            int[] lengths = { t, thumbPos, thumb, track - thumb - thumbPos, t };
            Element[] parts = { _lineUp, _pageUp, _thumb, _pageDown, _lineDown };
            int pos = vert ? cb.Y : cb.X;
            for (int i = 0; i < parts.Length; i++)
            {
                Element p = parts[i];
                int len = Math.Max(0, lengths[i]);
                if (vert)
                {
                    p.SetLayoutSize(new Size(cb.Width, len));
                    p.Location = new Point(cb.X, pos);
                }
                else
                {
                    p.SetLayoutSize(new Size(len, cb.Height));
                    p.Location = new Point(RightToLeft ? cb.Right - (pos - cb.X) - len : pos, cb.Y);
                }
                foreach (Element c in p.Children)
                {
                    c.Layout(g ?? CreateMeasureGraphics());
                    c.Location = new Point((p.Width - c.Width) / 2, (p.Height - c.Height) / 2);
                }
                pos += len;
            }
        }

        static Graphics s_measure;

        static Graphics CreateMeasureGraphics()
        {
            if (s_measure == null)
                s_measure = Graphics.FromImage(new Bitmap(1, 1));
            return s_measure;
        }
    }

    /// <summary>
    /// Shows ContentElement in a scrollable viewport with a vertical and a horizontal scroll bar
    /// that appear as ScrollBars allows and the content needs (or always, with ForceScrollBars).
    /// </summary>
    public class ScrollBarPanel : BasePanel
    {
        readonly ScrollablePanel _scrollable;
        readonly ScrollBarElement _vbar;
        readonly ScrollBarElement _hbar;
        ScrollBars _scrollBars = ScrollBars.Both;
        bool _forceScrollBars;

        public ScrollBarPanel()
        {
            _scrollable = new ScrollablePanel();
            _vbar = new ScrollBarElement(Orientation.Vertical);
            _hbar = new ScrollBarElement(Orientation.Horizontal);
            _vbar.Visible = false;
            _hbar.Visible = false;
            Children.Add(_scrollable);
            Children.Add(_vbar);
            Children.Add(_hbar);
            _vbar.ValueChanged += delegate { _scrollable.ScrollPosition = new Point(_scrollable.ScrollPosition.X, -_vbar.Value); };
            _hbar.ValueChanged += delegate { _scrollable.ScrollPosition = new Point(-_hbar.Value, _scrollable.ScrollPosition.Y); };
            _scrollable.ScrollPositionChanged += delegate
            {
                _vbar.Value = -_scrollable.ScrollPosition.Y;
                _hbar.Value = -_scrollable.ScrollPosition.X;
            };
        }

        public ScrollablePanel ScrollablePanel { get { return _scrollable; } }
        public ScrollBarElement ScrollBarVertical { get { return _vbar; } }
        public ScrollBarElement ScrollBarHorizontal { get { return _hbar; } }

        /// <summary>The scrolled element.</summary>
        public Element ContentElement
        {
            get { return _scrollable.Children.Count > 0 ? _scrollable.Children[0] : null; }
            set
            {
                _scrollable.Children.Clear();
                if (value != null)
                    _scrollable.Children.Add(value);
            }
        }

        /// <summary>Which scroll bars may appear.</summary>
        public ScrollBars ScrollBars
        {
            get { return _scrollBars; }
            set
            {
                if (_scrollBars != value)
                {
                    _scrollBars = value;
                    SetDirty();
                }
            }
        }

        /// <summary>The allowed scroll bars are shown even when the content fits.</summary>
        public bool ForceScrollBars
        {
            get { return _forceScrollBars; }
            set
            {
                if (_forceScrollBars != value)
                {
                    _forceScrollBars = value;
                    SetDirty();
                }
            }
        }

        public override bool OnMouseWheel(MouseEventArgs e)
        {
            if (!_vbar.Visible || !_vbar.IsEnabled)
                return false;
            _vbar.Value -= Math.Sign(e.Delta) * _vbar.SmallChange * SystemInformation.MouseWheelScrollLines;
            return true;
        }

        protected override void LayoutChildren(Graphics g)
        {
            Element content = ContentElement;
            if (content != null && content.Visible)
                content.Layout(g);
            Size ext = content != null && content.Visible ? content.Size : Size.Empty;
            bool allowV = _scrollBars == ScrollBars.Vertical || _scrollBars == ScrollBars.Both;
            bool allowH = _scrollBars == ScrollBars.Horizontal || _scrollBars == ScrollBars.Both;
            int vw = _vbar.Thickness, hh = _hbar.Thickness;

            SizeToContent(g, false, new Size(ext.Width + (allowV && _forceScrollBars ? vw : 0),
                                             ext.Height + (allowH && _forceScrollBars ? hh : 0)));
            Rectangle cb = ContentBounds;
            bool showV = allowV && (_forceScrollBars || ext.Height > cb.Height);
            bool showH = allowH && (_forceScrollBars || ext.Width > cb.Width - (showV ? vw : 0));
            if (!showV && allowV && showH && ext.Height > cb.Height - hh)
                showV = true;
            _vbar.SetFlags(ElementFlags.IsVisible, showV, false);
            _hbar.SetFlags(ElementFlags.IsVisible, showH, false);

            Rectangle vp = new Rectangle(cb.X, cb.Y, Math.Max(0, cb.Width - (showV ? vw : 0)), Math.Max(0, cb.Height - (showH ? hh : 0)));
            if (showV && RightToLeft)
                vp.X += vw;
            _scrollable.Location = vp.Location;
            _scrollable.SetLayoutSize(vp.Size);
            _scrollable.SetDirty(false, false);

            _vbar.LargeChange = vp.Height;
            _vbar.Maximum = Math.Max(0, ext.Height - vp.Height);
            _hbar.LargeChange = vp.Width;
            _hbar.Maximum = Math.Max(0, ext.Width - vp.Width);
            if (showV)
            {
                _vbar.Location = new Point(RightToLeft ? cb.X : vp.Right, cb.Y);
                _vbar.SetLayoutSize(new Size(vw, vp.Height));
                _vbar.SetDirty(true, false);
                _vbar.Layout(g);
            }
            if (showH)
            {
                _hbar.Location = new Point(vp.X, vp.Bottom);
                _hbar.SetLayoutSize(new Size(vp.Width, hh));
                _hbar.SetDirty(true, false);
                _hbar.Layout(g);
            }
            _scrollable.ArrangeChildren(g);
            _vbar.SetValue(-_scrollable.ScrollPosition.Y);
            _hbar.SetValue(-_scrollable.ScrollPosition.X);
            _vbar.ArrangeChildren(g);
            _hbar.ArrangeChildren(g);
        }
    }
}
