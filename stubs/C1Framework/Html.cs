// Stand-in for the maker's shared UI framework (C1.Framework.Html), not available here: written from the calls of part 003 only.
// This file: HtmlElement, a plain subset: the markup is turned into lines of text (tags dropped,
// line breaks at <br>, <p>, <div> and <li>, the common entities decoded), one text element per line.
using System;
using System.Drawing;
using System.Text;
using System.Text.RegularExpressions;

namespace C1.Framework.Html
{
    /// <summary>An element showing HTML text, built as one child text element per line.</summary>
    public class HtmlElement : ContentElement
    {
        static readonly Regex s_breaks = new Regex(@"<\s*(br|/?p|/?div|li)\b[^>]*>", RegexOptions.IgnoreCase);
        static readonly Regex s_tags = new Regex(@"<[^>]*>");

        string _html = string.Empty;
        bool _showHotKeys;

        /// <param name="style">The style of the element.</param>
        /// <param name="rightToLeft">Lay the text out right to left.</param>
        public HtmlElement(Style style, bool rightToLeft)
        {
            Style = style;
            if (rightToLeft)
                RightToLeft = true;
        }

        /// <summary>The markup shown; setting it builds the child elements again.</summary>
        public string Html
        {
            get { return _html; }
            set
            {
                _html = value ?? string.Empty;
                BuildChildren();
            }
        }

        /// <summary>Whether an ampersand marks (underlines) the next character as a hot key.</summary>
        public bool ShowHotKeys
        {
            get { return _showHotKeys; }
            set
            {
                _showHotKeys = value;
                BuildChildren();
            }
        }

        /// <summary>The text of the markup without tags, lines separated by new lines.</summary>
        public override object GetValue()
        {
            return ToPlainText(_html);
        }

        internal override string GetContentText()
        {
            return null;
        }

        internal override Size MeasureContent(Graphics g)
        {
            Size s = Size.Empty;
            foreach (Element child in Children)
            {
                s.Width = Math.Max(s.Width, child.Width);
                s.Height += child.Height;
            }
            return s;
        }

        internal override void ArrangeChildren(Graphics g)
        {
            Rectangle cb = ContentBounds;
            int y = cb.Y;
            foreach (Element child in Children)
            {
                child.Location = new Point(RightToLeft ? cb.Right - child.Width : cb.X, y);
                y += child.Height;
            }
        }

        void BuildChildren()
        {
            Children.Clear();
            if (_html.Length == 0)
                return;
            foreach (string line in ToPlainText(_html).Split('\n'))
            {
                TextElement te = new TextElement();
                Style s = new Style();
                s.HotkeyPrefix = _showHotKeys ? System.Drawing.Text.HotkeyPrefix.Show : System.Drawing.Text.HotkeyPrefix.None;
                te.Style = s;
                te.Text = line;
                Children.Add(te);
            }
        }

        /// <summary>Drops the tags of a markup and decodes the common entities.</summary>
        internal static string ToPlainText(string html)
        {
            if (string.IsNullOrEmpty(html))
                return string.Empty;
            string text = s_breaks.Replace(html, "\n");
            text = s_tags.Replace(text, string.Empty);
            StringBuilder sb = new StringBuilder(text);
            sb.Replace("&nbsp;", "\u00a0").Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", "\"").Replace("&amp;", "&");
            return sb.ToString().Trim('\n');
        }
    }
}
