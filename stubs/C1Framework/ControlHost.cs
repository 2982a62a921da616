// Stand-in for the maker's shared UI framework (C1.Framework), not available here: written from the calls of part 003 only.
// This file: elements that host a real WinForms control (ControlHostElement, TextBoxElement) and TextBoxWithTabHandling.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace C1.Framework
{
    /// <summary>
    /// An element that shows a WinForms control over its content bounds. The control is put on the
    /// view directly, or into the HostPanel container when a derived class provides one.
    /// </summary>
    public class ControlHostElement : Element
    {
        Control _control;

        public ControlHostElement()
        {
        }

        /// <summary>The hosted control.</summary>
        public Control Control
        {
            get { return _control; }
            set
            {
                if (_control == value)
                    return;
                if (_control != null)
                {
                    Control container = HostPanel;
                    if (container != null && _control.Parent == container)
                        container.Controls.Remove(_control);
                    else if (_control.Parent != null && _control.Parent == HostControl)
                        _control.Parent.Controls.Remove(_control);
                }
                _control = value;
                SetDirty();
            }
        }

        protected override Control HostedControl
        {
            get { return _control; }
        }

        /// <summary>A state change (enabled, hot, ...) is pushed to the control.</summary>
        protected override void OnStateChanged(ElementFlags oldFlags)
        {
            base.OnStateChanged(oldFlags);
            ApplyStyle();
        }

        /// <summary>A container control the hosted control is put in; none in the base.</summary>
        protected virtual Control HostPanel
        {
            get { return null; }
        }

        /// <summary>Pushes the element's enabled state and font to the control.</summary>
        public virtual void ApplyStyle()
        {
            if (_control != null)
            {
                _control.Enabled = IsEnabled;
                _control.Font = GetFont(this);
            }
        }

        /// <summary>Puts the control (or its container) on the view over the content bounds, or hides it when the element is hidden.</summary>
        public virtual void UpdateControlBounds()
        {
            if (_control == null)
                return;
            Control view = HostControl;
            Control container = HostPanel;
            Control outer = container ?? _control;
            if (view == null || !IsVisible)
            {
                if (outer.Parent != null)
                    outer.Visible = false;
                return;
            }
            Rectangle r = ContentBounds;
            Point o = GetClientOrigin();
            r.Offset(o);
            if (container != null)
            {
                if (_control.Parent != container)
                    container.Controls.Add(_control);
                _control.Bounds = new Rectangle(Point.Empty, r.Size);
            }
            if (outer.Parent != view)
                view.Controls.Add(outer);
            outer.Bounds = r;
            outer.Visible = true;
        }

        internal override Size MeasureContent(Graphics g)
        {
            return _control != null ? _control.Size : Size.Empty;
        }
    }

    /// <summary>An element hosting a TextBox whose Tag is the element.</summary>
    public class TextBoxElement : ControlHostElement
    {
        readonly TextBox _textBox;

        public TextBoxElement()
        {
            _textBox = CreateTextBoxControl();
            _textBox.BorderStyle = BorderStyle.None;
            _textBox.Tag = this;
            Control = _textBox;
        }

        /// <summary>Creates the hosted text box.</summary>
        protected virtual TextBox CreateTextBoxControl()
        {
            return new TextBoxWithTabHandling();
        }

        public TextBox TextBox
        {
            get { return _textBox; }
        }

        public string Text
        {
            get { return _textBox.Text; }
            set { _textBox.Text = value; }
        }

        /// <summary>Set while the font is being given to the text box.</summary>
        protected bool SettingFont { get; set; }

        /// <summary>Sets the text box alignment from the horizontal alignment of the style.</summary>
        protected void UpdateAlignment()
        {
            switch (RenderStyle.HorizontalAlignment)
            {
                case Alignment.Center:
                    _textBox.TextAlign = HorizontalAlignment.Center;
                    break;
                case Alignment.Far:
                case Alignment.Right:
                    _textBox.TextAlign = HorizontalAlignment.Right;
                    break;
                default:
                    _textBox.TextAlign = HorizontalAlignment.Left;
                    break;
            }
        }

        public override void ApplyStyle()
        {
            base.ApplyStyle();
            _textBox.ForeColor = Color.FromArgb(255, GetForeColor(this));
            _textBox.BackColor = Color.FromArgb(255, GetBackColor(this));
            UpdateAlignment();
        }

        internal override Size MeasureContent(Graphics g)
        {
            return new Size(_textBox.Width, _textBox.PreferredHeight);
        }
    }

    /// <summary>A TextBox whose Tab and Shift+Tab move the focus between the elements of its view.</summary>
    public class TextBoxWithTabHandling : TextBox
    {
        protected override bool ProcessDialogKey(Keys keyData)
        {
            if ((keyData & ~Keys.Shift) == Keys.Tab)
            {
                for (Control c = Parent; c != null; c = c.Parent)
                {
                    XView view = c as XView;
                    if (view != null)
                    {
                        if (view.SelectNextElement((keyData & Keys.Shift) == 0))
                            return true;
                        break;
                    }
                }
            }
            return base.ProcessDialogKey(keyData);
        }
    }
}
