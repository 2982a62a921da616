/*
 * Label that renders HTML text with hotkey underlines inside a single RowPanel. After text or
 * style changes, font padding is pushed down through the generated HTML element tree, and the
 * panel width is recomputed when it sizes itself. Both style paths, ApplyStyleSet and ApplyTheme,
 * reset the HTML so direction and styles are applied again. A mnemonic moves focus to the next
 * sibling, or else the previous one.
 */
using System.Windows.Forms;

using C1.Framework;
using C1.Framework.Html;

namespace C1.Win.C1InputPanel
{
	using HtmlElement = C1.Framework.Html.HtmlElement;
	#region XInputHtmlLabel

	internal class XInputHtmlLabel : XInputElement
	{
		#region Implementation

		#region Fields

		private HtmlElement _labelText;
		private RowPanel _panel;

		#endregion
		#region Init / Dispose

		internal XInputHtmlLabel(InputHtmlLabel inputLabel) : base(inputLabel)
		{
		}

		protected override void Initialize()
		{
			base.Initialize();
			Focusable = false;

			// Break is set to BreakType.None here.
			this.Break = BreakType.None;

			_labelText = new HtmlElement(new Framework.Style(), false);
			_labelText.ShowHotKeys = true;
			_labelText.Html = string.Empty;
			_panel = new RowPanel();	_panel.Children.Add(_labelText);
			Children.Add(_panel);			
		}

		#endregion
		#region Public

		#region InputHtmlLabel

		internal string Text
		{
			get { return _labelText.Html; }
			set
			{
				// The style is saved before assigning Html and restored after it, so new text
				// keeps the current style.
				Framework.Style s = _labelText.Style;
				_labelText.Html = value;
				_labelText.Style = s;

				CustomStyle inputStyle = InputComponent.Style;
				// Html content builds child elements; padding is applied to them only when there
				// are any.
				if (_labelText.Children != null)
					SetFontPadding(_labelText, inputStyle.FontPadding);
				UpdatePanelWidth();
			}
		}

		internal void UpdatePanelWidth()
		{
			// AutoWidth controls should be relayed out after changing text content
			if (!InputComponent.Initializing && _panel.AutoWidth)
			{
				// The width is re-measured when the label itself sizes automatically or the
				// component is not spread horizontally; otherwise the layout sets the width.
				if (AutoWidth || InputComponent.EffectiveHorizontalAlign != InputContentAlignment.Spread)
				{
					// Going through 10000 makes the final -1 assignment differ from the prior
					// value even when the panel was already at -1 (auto).
					_panel.Width = 10000;
					_panel.Width = -1;
				}
			}
		}

		#endregion
		#region XInputElement Overrides

		internal override int ElementHeight
		{
			get { return _panel.AutoHeight ? -1 : _panel.Height; }
			set
			{
				// Same step as UpdatePanelWidth: with -1, the height passes through 10000 first so
				// the auto-size value is applied anew.
				if (value == -1)
					_panel.Height = 10000;
				_panel.Height = value;
			}
		}

		internal override int ElementWidth
		{
			get { return _panel.AutoWidth ? -1 : _panel.Width; }
			set
			{
				if (value == -1)
					_panel.Width = 10000;
				_panel.Width = value;
			}
		}

		internal override Framework.Element ContentElement
		{
			get { return _panel; }
		}

		#endregion
		#region Styles

		protected override bool UpdateStyle(DynamicStyle ds, Framework.Element te)
		{
			StyleColorSet cs = ((XStyleSet) ds.Owner).InputStyle.ColorSet;
			string name = ds.Name;
			switch (name)
			{
				case "OuterText":
					if (!te.IsEnabled)
						ds.ForeColor = cs[StyleColor.DisabledText];
					else
						ds.ForeColor = InputComponent.Style.GetForeColor(cs[StyleColor.Text]);
					return true;
			}
			return false;
		}

		internal override void ApplyStyleSet(XStyleSet xss)
		{
			UpdateHW();
			UpdatePanelWidth();

			CustomStyle inputStyle = InputComponent.Style;
			base.Style = inputStyle.GetElementStyle(this, xss[XCoreStyles.SpreadContents]);
			_panel.Style = xss[XCoreStyles.SpreadContents];

			// set html to "" to reset direction, update style and restore direction
			string text = _labelText.Html;
			_labelText.Html = string.Empty;
			_labelText.Html = text;
			_labelText.Style = inputStyle.GetTextStyle(xss[XCoreStyles.OuterText], false);

			// SetFontPadding walks all descendants but skips locked styles, which keep their own
			// FontPadding.
			if (_labelText.Children != null)
				SetFontPadding(_labelText, inputStyle.FontPadding);
		}

		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			UpdateHW();
			UpdatePanelWidth();
			CustomStyle inputStyle = InputComponent.Style;
			base.Style = inputStyle.CustomizeStyle(tss[CoreStyles.InputLabel]);
			UpdatePadding();
			_panel.Style = tss[CoreStyles.OuterElement];

			// set html to "" to reset direction, update style and restore direction
			string text = _labelText.Html;
			_labelText.Html = string.Empty;
			_labelText.Html = text;
			_labelText.Style = inputStyle.CustomizeTextStyle(tss, this, true);
			if (_labelText.Children != null)
				SetFontPadding(_labelText, inputStyle.FontPadding);
		}

		private static void SetFontPadding(Framework.Element element, bool fontPadding)
		{
			ElementList children = element.Children;
			for (int i = 0; i < children.Count; i++)
			{
				Framework.Element item = children[i];
				if (item.Style != null && !item.Style.Locked)
					item.Style.FontPadding = fontPadding;
				if (item.Children != null)
					SetFontPadding(item, fontPadding);
			}
		}

		#endregion
		#region Mouse Events

		public override void OnClick(System.EventArgs e)
		{
			InputComponent.RaiseClick(true);
		}

		#endregion
		#region Mnemonic Processing

		internal override bool WantsMnemonic(char charCode)
		{
			if (!IsEnabled || !IsVisible)
				return false;
			return Control.IsMnemonic(charCode, Text);
		}

		/// <summary>
		/// Tries the next sibling first, then the previous one. For example, a label placed after
		/// its input still focuses that input. It returns false if neither accepts focus.
		/// </summary>
		internal override bool ProcessMnemonic(char charCode)
		{
			ElementList children = Parent.Children;
			int index = children.IndexOf(this);
			if (index > -1)
			{
				XInputElement e;
				if (index < children.Count - 1)
				{
					e = children[index + 1] as XInputElement;
					if (e != null && e.FocusIfAvailable(false))
						return true;
				}
				if (index > 0)
				{
					e = children[index - 1] as XInputElement;
					if (e != null && e.FocusIfAvailable(false))
						return true;
				}
			}
			return false;
		}

		#endregion
		#endregion
 
		#endregion
	}

	#endregion
}
