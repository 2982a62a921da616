// Stand-in for the maker's rich tooltip component (C1.Win.C1SuperTooltip), not available here: written from the calls of part 003 only.
// It wraps System.Windows.Forms.ToolTip: the text is shown without its markup; links, images,
// gradients, shadow and fading are kept as settings only.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using C1.Win.C1InputPanel;

namespace C1.Win.C1SuperTooltip
{
    /// <summary>Background gradients of the tooltip.</summary>
    public enum ToolTipGradient
    {
        None,
        Vista,
        Blue,
        Silver
    }

    /// <summary>An image the tooltip markup refers to by key.</summary>
    public class ImageEntry
    {
        public ImageEntry()
        {
        }

        public ImageEntry(string key, Image image)
        {
            Key = key;
            Image = image;
        }

        public string Key { get; set; }
        public Image Image { get; set; }
    }

    /// <summary>The images of a tooltip.</summary>
    public class ImageCollection : Collection<ImageEntry>
    {
    }

    /// <summary>Data of a clicked link in a tooltip.</summary>
    public class C1SuperLabelLinkClickedEventArgs : EventArgs
    {
        public C1SuperLabelLinkClickedEventArgs(MouseButtons button, string hRef, string target)
        {
            Button = button;
            HRef = hRef;
            Target = target;
        }

        public MouseButtons Button { get; set; }
        public string HRef { get; set; }
        public string Target { get; set; }
    }

    public delegate void C1SuperLabelLinkClickedEventHandler(object sender, C1SuperLabelLinkClickedEventArgs e);

    /// <summary>A tooltip component; shows plain text through a WinForms ToolTip.</summary>
    public class C1SuperTooltipBase : Component
    {
        readonly ToolTip _tip = new ToolTip();
        readonly ImageCollection _images = new ImageCollection();
        IWin32Window _shownOn;

        public C1SuperTooltipBase()
        {
            BackColor = SystemColors.Info;
            ForeColor = SystemColors.InfoText;
            BorderColor = SystemColors.WindowFrame;
            Font = SystemFonts.StatusFont;
            BackgroundImageLayout = InputImageLayout.TileStretch;
            Border = true;
            Opacity = 1.0;
            MaximumWidth = 500;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
                _tip.Dispose();
            base.Dispose(disposing);
        }

        /// <summary>Raised when a link of the tooltip is clicked (the plain-text stand-in shows no links).</summary>
        public event C1SuperLabelLinkClickedEventHandler LinkClicked;

        #region timing and behaviour (forwarded to the ToolTip)
        public bool Active { get { return _tip.Active; } set { _tip.Active = value; } }
        public int AutomaticDelay { get { return _tip.AutomaticDelay; } set { _tip.AutomaticDelay = value; } }
        public int AutoPopDelay { get { return _tip.AutoPopDelay; } set { _tip.AutoPopDelay = value; } }
        public int InitialDelay { get { return _tip.InitialDelay; } set { _tip.InitialDelay = value; } }
        public int ReshowDelay { get { return _tip.ReshowDelay; } set { _tip.ReshowDelay = value; } }
        public bool ShowAlways { get { return _tip.ShowAlways; } set { _tip.ShowAlways = value; } }
        public bool IsBalloon { get { return _tip.IsBalloon; } set { _tip.IsBalloon = value; } }
        public bool UseFading { get { return _tip.UseFading; } set { _tip.UseFading = value; } }
        public Color BackColor { get { return _tip.BackColor; } set { _tip.BackColor = value; } }
        public Color ForeColor { get { return _tip.ForeColor; } set { _tip.ForeColor = value; } }
        #endregion

        #region look (kept as settings)
        public Color BorderColor { get; set; }
        public Font Font { get; set; }
        public ToolTipGradient BackgroundGradient { get; set; }
        public Image BackgroundImage { get; set; }
        public InputImageLayout BackgroundImageLayout { get; set; }
        public bool Border { get; set; }
        public bool Shadow { get; set; }
        public bool RoundedCorners { get; set; }
        public bool StripAmpersands { get; set; }
        public bool HitTestVisible { get; set; }
        public int MaximumWidth { get; set; }
        public double Opacity { get; set; }
        public ImageCollection Images { get { return _images; } }
        /// <summary>The tip follows the mouse pointer.</summary>
        public bool TrackingMode { get; set; }
        #endregion

        /// <summary>Whether c is a window of this tooltip; the stand-in shows its tips in a native window, never in a Control.</summary>
        public bool IsTooltipWindow(Control c)
        {
            return false;
        }

        string PlainText(string text)
        {
            string plain = C1.Framework.Html.HtmlElement.ToPlainText(text);
            return StripAmpersands ? plain.Replace("&", string.Empty) : plain;
        }

        public void Show(string text, IWin32Window window, Point p)
        {
            _shownOn = window;
            _tip.Show(PlainText(text), window, p);
        }

        public void Show(string text, IWin32Window window, Point p, int duration)
        {
            if (duration < 0)
                Show(text, window, p);
            else
            {
                _shownOn = window;
                _tip.Show(PlainText(text), window, p, duration);
            }
        }

        public void Show(string text, IWin32Window window, int x, int y)
        {
            Show(text, window, new Point(x, y));
        }

        public void Show(string text, IWin32Window window, int x, int y, int duration)
        {
            Show(text, window, new Point(x, y), duration);
        }

        /// <summary>Hides the tip shown by Show.</summary>
        public void Hide()
        {
            if (_shownOn != null)
            {
                _tip.Hide(_shownOn);
                _shownOn = null;
            }
        }

        internal void SetToolTip(Control c, string text)
        {
            _tip.SetToolTip(c, string.IsNullOrEmpty(text) ? null : PlainText(text));
        }
    }
}
