/*
 * Renders a label that cannot take focus inside the input panel by wrapping a single text child
 * element and forwarding its size, text and style to it. Applying a theme or style set measures
 * first, then builds a text style that carries the word-wrap and hotkey-prefix settings; changing
 * either setting reapplies the theme so the new value reaches that style. When the child draws, it
 * shortens the text with a trailing ellipsis until it fits and keeps the full text as a tooltip. A
 * matching mnemonic moves focus to the next sibling that can take it, or failing that to the
 * previous one.
 */
namespace C1.Win.C1InputPanel
{
	using System;
	using System.Drawing;
	using System.Text;
	using System.Windows.Forms;
	using C1.Framework;
	using System.Drawing.Text;

	internal class XInputLabel : XInputElement
	{
		#region Initialization

		internal XInputLabel(InputLabel inputLabel)
			: base(inputLabel)
		{
		}

		protected override void Initialize()
		{
			base.Initialize();
			this.AutoEllipsis = true;
			this.Break = BreakType.None;
			this.Focusable = false;

			// The text element is the only child and is what ContentElement exposes; it starts
			// with empty text.
			_outerText = new InputLabelTextElement(this);
			_outerText.Text = string.Empty;
			this.Children.Add(_outerText);
		}

		#endregion

		#region Input Interface

		internal TextElement _outerText;

		#endregion

		#region I/O

		internal override int ElementHeight
		{
			get 
			{ 
				// A result of -1 reports that the text element sizes itself rather than having a
				// fixed height.
				return _outerText.AutoHeight ? -1 : _outerText.Height; 
			}
			set 
			{ 
				_outerText.Height = value; 
			}
		}

		internal override int ElementWidth
		{
			get 
			{ 
				return _outerText.AutoWidth ? -1 : _outerText.Width; 
			}
			set 
			{ 
				_outerText.Width = value; 
			}
		}

		#endregion

		#region Input Element Interface

		internal override Element ContentElement
		{
			get { return this._outerText; }
		}

		internal string Text
		{
			get { return this._outerText.Text; }
			set { _outerText.Text = value; }
		}

		private HotkeyPrefix _hotkeyPrefix = HotkeyPrefix.Show;
		internal HotkeyPrefix HotkeyPrefix
		{
			get { return this._hotkeyPrefix; }
			set
			{
				if (this._hotkeyPrefix != value)
				{
					this._hotkeyPrefix = value;
					// Only a real change triggers ReapplyTheme, which rebuilds the text style with
					// the new prefix mode.
					this.ReapplyTheme();
				}
			}
		}

		private bool _wordWrap = true;
		internal bool WordWrap
		{
			get { return this._wordWrap; }
			set
			{
				if (this._wordWrap != value)
				{
					this._wordWrap = value;
					this.ReapplyTheme();
				}
			}
		}
		#endregion

		#region Style Sheets

		#region Theme

		protected override bool UpdateStyle(DynamicStyle ds, Element te)
		{
			StyleColorSet ss = ((XStyleSet)ds.Owner).InputStyle.ColorSet;
			string name = ds.Name;
			switch (name)
			{
				case "OuterText":
					// Disabled labels always use the theme's disabled colour; enabled ones ask the
					// component's custom style, passing the theme text colour.
					if (!te.IsEnabled)
					{
						ds.ForeColor = ss[StyleColor.DisabledText];
					}
					else
					{
						ds.ForeColor = this.InputComponent.Style.GetForeColor(ss[StyleColor.Text]);
					}

					return true;
			}
			// Any other style name is not handled here, signalled by false.
			return false;
		}

		internal override void ApplyStyleSet(XStyleSet xss)
		{
			UpdateHW(); // Measure

			CustomStyle cs = this.InputComponent.Style;

			// Custom Feel
			this.Style = cs.GetElementStyle(this, xss[XCoreStyles.SpreadContents]);
			Style ts = cs.GetTextStyle(xss[XCoreStyles.OuterText], true);
			// Both settings are copied onto the newly obtained style on every call, so they
			// survive style-set changes.
			ts.WordWrap = _wordWrap;
			ts.HotkeyPrefix = _hotkeyPrefix;
			_outerText.Style = ts;
		}

		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			UpdateHW(); // Measure

			CustomStyle cs = this.InputComponent.Style;
			this.Style = cs.CustomizeStyle(tss[CoreStyles.InputLabel]);
			UpdatePadding();

			Style ts = cs.CustomizeTextStyle(tss, this, true);
			_outerText.Style = ts;
			ts.WordWrap = _wordWrap;
			ts.HotkeyPrefix = _hotkeyPrefix;
			// The disabled sub-style is set separately; without this a disabled label could wrap
			// or show prefixes differently from an enabled one.
			if (ts.Disabled != null)
			{
				ts.Disabled.WordWrap = _wordWrap;
				ts.Disabled.HotkeyPrefix = _hotkeyPrefix;
			}
		}
		#endregion

		#endregion
		#region Input Element

		#region Properties

		private InputLabel InputLabel
		{
			get { return (InputLabel)this.InputComponent; }
		}
		#endregion

		#region Operations

		private class InputLabelTextElement : TextElement
		{
			private XInputLabel _owner;

			internal InputLabelTextElement(XInputLabel owner)
			{
				this._owner = owner;
				// Hit testing is on so clicks reach OnClick, which raises the component's Click.
				HitTestable = true;
			}

			public override void OnClick(EventArgs e)
			{
				_owner.InputComponent.RaiseClick(true);
			}

			public override void RenderContent(Graphics g, Rectangle r)
			{
				string text = Text;
				Style style = RenderStyle;
				bool reduced = false;

				if (_owner.AutoEllipsis)
				{
					StringBuilder sb = new StringBuilder(text);
					int len = text.Length;
					// With word wrap the text is measured against the content width so it wraps;
					// -1 measures it on one unbounded line.
					int textWidth = _owner.WordWrap ? (ContentBounds.Width) : -1;
					// Each pass measures the current text and stops once it fits: height must
					// always fit, width only when not wrapping.
					while (len > 1)	// Always show at least one character
					{
						Rectangle bounds = Rectangle.Empty;
						bounds.Size = this.Measure(style, g, text, textWidth);
						bounds = style.Inflate(bounds);
						if (bounds.Height <= Height && (_owner.WordWrap || bounds.Width <= Width))
						{
							break;
						}

						if (!reduced)
						{
							// The tooltip gets the full original text, set once on the first
							// shortening.
							_owner.EllipsisToolTip = InputUtil.StringToToolTip(text);
							reduced = true;
						}

						// Example: "Name" that does not fit gives len 3, keeps "Na" and puts the
						// ellipsis in the last slot, giving "Na…".
						len--;
						bool evenAmpersands = true;
						// Counts the run of '&' ending at the last kept character; an odd run
						// means a lone prefix '&' would apply to the ellipsis. Example: "A&&B"
						// gives len 3, the run at index 1 is odd, len drops to 2 and the result is
						// "A…".
						int i = len - 2;
						while (i >= 0 && sb[i] == '&')
						{
							i--;
							evenAmpersands = !evenAmpersands;
						}

						if (!evenAmpersands)
						{
							len--;	// Work with pairs of ampersands
						}

						sb.Length = len;
						sb[len - 1] = '…';
						text = sb.ToString();
					}
				}

				// Clearing here removes a tooltip left from an earlier render in which the text
				// did not fit.
				if (!reduced)
				{
					_owner.EllipsisToolTip = string.Empty;
				}

				base.RenderContent(style, g, text, r);
			}
		}

		internal override bool WantsMnemonic(char charCode)
		{
			// Control.IsMnemonic tests whether charCode follows an '&' in the label text.
			return this.IsEnabled && this.IsVisible && Control.IsMnemonic(charCode, Text);
		}

		internal override bool ProcessMnemonic(char charCode)
		{
			// The label takes no focus itself, so the mnemonic tries the following sibling first
			// and then the preceding one.
			ElementList siblings = Parent.Children;
			int i = siblings.IndexOf(this);
			// If the label is not among its parent's children, i is -1 and nothing is focused.
			if (i > -1)
			{
				XInputElement sibling;
				if (i < siblings.Count - 1)
				{
					sibling = siblings[i + 1] as XInputElement;
					if (sibling != null && sibling.FocusIfAvailable(false))
					{
						return true;
					}
				}

				if (i > 0)
				{
					sibling = siblings[i - 1] as XInputElement;
					if (sibling != null && sibling.FocusIfAvailable(false))
					{
						return true;
					}
				}
			}
			return false;
		}
		#endregion	// Operations

		#endregion	// Input Element
	}
}
