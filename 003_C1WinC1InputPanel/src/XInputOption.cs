/*
 * Builds one row of a combo box drop-down list: a clickable InputOptionElement that wraps a row
 * cell holding the option's text. Styling comes either from an XStyleSet (custom mode) or from a
 * theme style set. In theme mode the text's fore brush follows the hot state of the outer element.
 * Mouse input lands on the InputOptionElement, which forwards clicks to the option and copies its
 * hot and pressed flags onto the owning XInputOption, which then reformats itself.
 */
using System;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
	internal class XInputOption : XInputElement
	{
		private InputOptionElement _rightPadding;
		private RowPanel _textCell;
		private TextElement _textElement;

		internal XInputOption(InputOption inputOption) : base(inputOption) { }

		/// <summary>
		/// Builds the element chain padding element → row cell → text element and adds it as the
		/// only child created here; the text starts empty so the Text getter never returns a null
		/// set here.
		/// </summary>
		protected override void Initialize()
		{
			base.Initialize();

			Focusable = false;

			_rightPadding = new InputOptionElement(this);
			_textCell = new RowPanel();
			_textElement = new TextElement();
			_textElement.Text = String.Empty;
            _rightPadding.Children.Add(_textCell);
            _textCell.Children.Add(_textElement);
            Children.Add(_rightPadding);
		}

		internal string Text
		{
			get
			{
				return _textElement.Text;
			}
			set
			{
				_textElement.Text = value;
			}
		}

		/// <summary>
		/// Returns null when the component's owner is not an InputComboBox, so callers other than
		/// OnClick check the result before use.
		/// </summary>
		internal XInputComboBox XInputComboBox
		{
			get
			{
                var owner = InputComponent.Owner as InputComboBox;
				if (owner == null)
					return null;
				return owner.XInputComboBox;
			}
		}

		/// <summary>
		/// Fills only the two option style names and returns true for them; any other name returns
		/// false and leaves the dynamic style untouched here.
		/// </summary>
		protected override bool UpdateStyle(DynamicStyle ds, Element te)
		{
			var xss = (XStyleSet)ds.Owner;
			var iss = xss.InputStyle;
			var cs = iss.ColorSet;
			switch (ds.Name)
			{
				case XElementStyles.OptionElement:
					if (_rightPadding.IsHot)
						ds.BackBrushProvider = iss.BrushSet.GetBrushProvider(StyleBrush.MenuHot);
					break;
				case XElementStyles.OptionText:
					ds.ForeColor = IsEnabled ?
						InputComponent.Style.GetForeColor(cs[StyleColor.MenuText]) :
						cs[StyleColor.MenuDisabledText];
					break;
				default:
					return false;
			}
			return true;
		}

		/// <summary>
		/// Custom path: CustomMode is raised first, which makes UpdateFormat a no-op, so the text
		/// colour comes only from the OptionText dynamic style filled in UpdateStyle.
		/// </summary>
		internal override void ApplyStyleSet(XStyleSet xss)
		{
			if (!CustomMode)
				CustomMode = true;
			UpdateHW();
			var cs = InputComponent.Style;
			Style = xss[XCoreStyles.SpreadContents];
			_rightPadding.Style = xss[XElementStyles.OptionElement];
			_textCell.Style = xss[XCoreStyles.TextCell];
			_textElement.Style = cs.GetTextStyle(xss[XElementStyles.OptionText], false);
		}

		/// <summary>
		/// Theme path: UpdateFormat runs last, after the styles are replaced, so the text brush
		/// matches the current hot state at once instead of waiting for the next hot change.
		/// </summary>
		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			if (CustomMode)
				CustomMode = false;
			UpdateHW();
			var cs = InputComponent.Style;
			Style = cs.CustomizeStyle(tss[ComboBoxStyles.OptionOuter]);
			_rightPadding.Style = tss[ComboBoxStyles.OptionElement];
			_textCell.Style = tss[ComboBoxStyles.OptionTextCell];
			_textElement.Style = cs.CustomizeStyle(tss[ComboBoxStyles.OptionText]); 
			UpdateFormat();
		}

		internal override void OnHotChanged()
		{
			base.OnHotChanged();
			UpdateFormat();
		}

		/// <summary>
		/// On a read-only combo box the base click behaviour is skipped, but RaiseClick(true) is
		/// still raised either way.
		/// </summary>
		internal override void OnClick()
		{
			if (!XInputComboBox.ReadOnly)
				base.OnClick();
			InputOption.RaiseClick(true);
		}

		private InputOption InputOption
		{
			get
			{
				return (InputOption)InputComponent;
			}
		}

		/// <summary>
		/// Sets the hot state on the inner element, whose OnStateChanged copies it back to this
		/// option. The popup form's InternalHotChange is raised for the duration and then restored
		/// to its earlier value, so nested calls keep the outer value. Removing the highlight also
		/// clears the pressed state.
		/// </summary>
		internal void SetHighlighted(bool highlight)
		{
			bool old = false;
			if (HostPopupForm != null)
			{
				old = HostPopupForm.InternalHotChange;
				HostPopupForm.InternalHotChange = true;
			}
			if (highlight)
			{
				_rightPadding.IsHot = true;
			}
			else
			{
				_rightPadding.IsPressed = false;
				_rightPadding.IsHot = false;
			}
			if (HostPopupForm != null)
				HostPopupForm.InternalHotChange = old;
		}


		/// <summary>
		/// Acts only in theme mode and only when the outer element's hot style has a fore brush
		/// different from its normal one. In that case the text takes the hot brush while IsHot is
		/// true and the normal brush otherwise. The brush is written straight into the text
		/// element's current style.
		/// </summary>
		private void UpdateFormat()
		{
			if (!CustomMode)
			{
                var pads = _rightPadding.Style;
				if (pads != null &&
					pads.Hot != null &&
					pads.ForeBrush != pads.Hot.ForeBrush)
				{
					_textElement.Style.ForeBrush = IsHot ?
						pads.Hot.ForeBrush :
						pads.ForeBrush;
				}
			}
		}
	}


	/// <summary>
	/// Clickable part of an option row: gates clicks through CanClick, filters early mouse-enter
	/// events and mirrors its state onto the owning option.
	/// </summary>
	internal class InputOptionElement : InputBaseButtonElement
	{
		private XInputOption _owner;

		internal InputOptionElement(XInputOption owner)
			: base(owner.InputComponent)
		{
			_owner = owner;
		}

		internal XInputOption Owner
		{
			get
			{
				return _owner;
			}
		}

		protected override void OnClick()
		{
			if (CanClick())
				_owner.OnClick();
		}

        /// <summary>
        /// Only the left button clicks; pressed is cleared after the click so the option does not
        /// stay drawn as pressed.
        /// </summary>
        public override void OnMouseUp(System.Windows.Forms.MouseEventArgs e)
		{
            if (e.Button == System.Windows.Forms.MouseButtons.Left)
			{
				OnClick();
				IsPressed = false;
			}
		}
        public override void OnMouseEnter(EventArgs e)
		{
            XInputComboBox xicb = _owner.XInputComboBox;
			if (xicb != null)
			{
				// DateTime ticks are 100 ns each, so 1,500,000 ticks is 0.15 s. A MouseEnter
				// arriving less than 0.15 s after the combo box's DeadMouseEnterTime is dropped.
				if ((DateTime.UtcNow.Ticks - xicb.DeadMouseEnterTime) < 1500000L)
				{
					// popup form just became displayed and
					// we got MouseEnter just because the mouse pointer was placed above it -
					// thus ignore that
					return;
				}
			}
			base.OnMouseEnter(e);
		}
		/// <summary>
		/// Each XOR is true only when a flag actually flipped against oldFlags. For example, with
		/// Hot set in oldFlags and IsHot now false, true ^ false is true, so the owner gets IsHot =
		/// false and OnHotChanged, which runs UpdateFormat. Unchanged flags leave the owner alone.
		/// </summary>
		protected override void OnStateChanged(Element.ElementFlags oldFlags)
		{
			if (_owner != null)
			{
				if (IsPressed ^ ((oldFlags & Element.ElementFlags.Pressed) == Element.ElementFlags.Pressed))
				{
					_owner.IsPressed = IsPressed;
					_owner.OnPressedChanged();
				}
				if (IsHot ^ ((oldFlags & Element.ElementFlags.Hot) == Element.ElementFlags.Hot))
				{
					_owner.IsHot = IsHot;
					_owner.OnHotChanged();
				}
			}
		}
	}
}
