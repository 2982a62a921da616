/*
 * Builds and drives a check box inside the input panel: the owner element holds a clickable
 * content element, which holds a dock panel with an image cell and a text cell. A mouse press that
 * starts on the content, a Space key or a mnemonic leads to a click. The click toggles the state,
 * or cycles it in three-state mode. The state setter raises CheckedChanged on the component and
 * repaints the image. The check image has two styling paths: ApplyStyleSet installs a plain
 * element drawn with glyphs chosen in UpdateStyle, and ApplyTheme installs an element that picks a
 * themed bitmap; CustomMode records which one is currently in the image cell.
 */
using System;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;
using System.Drawing;
using System.ComponentModel;

namespace C1.Win.C1InputPanel
{
	internal class XInputCheckBox : XInputElement
	{
		#region Inner classes

		/// <summary>
		/// Clickable part of the check box; it owns the check state and tracks whether the current
		/// mouse press began on it.
		/// </summary>
		private class InputCheckBoxElement : InputBaseButtonElement
		{
			private XInputCheckBox _inputCheckBox;
			/// <summary>
			/// Set only by a left-button press that CanClick allows, so move and release events
			/// react only to presses that started here.
			/// </summary>
			private bool _clickedInside;
			/// <summary>
			/// Starts at the enum default, Unchecked.
			/// </summary>
			private CheckState _currentState;

			internal InputCheckBoxElement(XInputCheckBox owner) : base(owner.InputComponent)
			{
				_inputCheckBox = owner;
			}

			internal bool Checked
			{
				get
				{
					// Indeterminate reads as false, so only a fully checked state counts as
					// checked.
					return (_currentState == CheckState.Checked);
				}

				set
				{
					// Goes through CheckState so that toggling Checked takes the same notification
					// path as setting the state directly.
					CheckState = (value ? CheckState.Checked : CheckState.Unchecked);
				}
			}

			internal CheckState CheckState
			{
				get
				{
					return _currentState;
				}

				set
				{
					// Assigning the current value again does nothing, so no duplicate
					// CheckedChanged is raised.
					if (value != _currentState)
					{
						_currentState = value;
						// While the component is initializing, the value is stored silently, with
						// no event, hot reset or repaint.
						if (!((IInputComponent)_inputCheckBox.InputComponent).Initializing)
						{
							// Hot is cleared before the event and set back afterwards only if the
							// owner is focused or the pointer is over the element; otherwise the
							// image is repainted directly.
							IsHot = false;
							_inputCheckBox.InputCheckBox.RaiseCheckedChanged(EventArgs.Empty);
							if (_inputCheckBox.Focused || InputUtil.IsElementHot(this))
							{
								IsHot = true;
							}
							else
							{
								InvalidateInputCheckImage();
							}
						}
					}
				}
			}

			/// <summary>
			/// Returns null when the component is not placed on a panel; otherwise it asks the
			/// panel's current theme for the bitmap.
			/// </summary>
			internal Image GetCheckboxImage(CheckBoxState state)
			{
				C1InputPanel panel = _inputCheckBox.InputComponent.InputPanel;
				if (panel != null)
				{
					return panel.ThemeStyleSet.Theme.GetCheckBoxImage(state);
				}

				return null;
			}

			protected override void OnClick()
			{
				// Clicks are ignored when CanClick refuses them or the whole panel is read-only.
				if (CanClick() && !_inputCheckBox.ReadOnly)
				{
					// A tab-stop check box reacts only while focused; mouse-up and mnemonics call
					// FocusIfAvailable first, so their clicks pass this test.
					if (!_inputCheckBox.TabStop || _inputCheckBox.Focused)
					{
						if (!_inputCheckBox.ThreeState)
						{
							Checked = !Checked;
						}
						else
						{
							// Three-state cycle, for example Checked to Indeterminate to Unchecked
							// and back to Checked.
							switch (CheckState)
							{
								case CheckState.Checked:
									CheckState = CheckState.Indeterminate;
									break;
								case CheckState.Indeterminate:
									CheckState = CheckState.Unchecked;
									break;
								case CheckState.Unchecked:
									CheckState = CheckState.Checked;
									break;
							}
						}

						// Click is raised after the state change, so its handlers see the new
						// state.
						_inputCheckBox.InputCheckBox.RaiseClick(true);
					}
				}
			}

			/// <summary>
			/// Mirrors the pressed and hot bits onto the owner and notifies it only when a bit
			/// flips.
			/// </summary>
			protected override void OnStateChanged(ElementFlags oldFlags)
			{
				if (_inputCheckBox != null)
				{
					// The Pressed bit of the old flags holds the previous pressed state; the owner is
					// updated only when pressed actually flips, so repeated state changes raise no
					// duplicate notifications.
					if ((IsPressed && ((oldFlags & ElementFlags.Pressed) != ElementFlags.Pressed)) || (!IsPressed && ((oldFlags & ElementFlags.Pressed) == ElementFlags.Pressed)))
					{
						_inputCheckBox.IsPressed = this.IsPressed;
						_inputCheckBox.OnPressedChanged();
					}
					// The Hot bit of the old flags holds the previous hot state, compared the same way
					// as the pressed bit above.
					if ((IsHot && ((oldFlags & ElementFlags.Hot) != ElementFlags.Hot)) || (!IsHot && ((oldFlags & ElementFlags.Hot) == ElementFlags.Hot)))
					{
						_inputCheckBox.IsHot = this.IsHot;
						_inputCheckBox.OnHotChanged();
					}
					// The image is repainted on every state change, not only on pressed or hot
					// flips.
					InvalidateInputCheckImage();
				}
			}

			public override void OnMouseDown(MouseEventArgs e)
			{
				// Only the left button starts a press; the press is remembered so a release
				// elsewhere can be told apart.
				if (e.Button == MouseButtons.Left && CanClick())
				{
					_clickedInside = true;
					base.IsPressed = true;
				}
			}

			public override void OnMouseMove(MouseEventArgs e)
			{
				// If we click inside the check box, and then drag
				// the mouse outside, the button should be unpressed.
				// If we move the mouse back inside, the button should become
				// pressed again.
				if (_clickedInside)
				{
					base.IsPressed = InputUtil.IsElementHot(this);
				}
			}

			public override void OnMouseUp(MouseEventArgs e)
			{
				if (e.Button == MouseButtons.Left)
				{
					// A release counts only for a press that began here, and it clicks only if the
					// pointer is still over the element.
					if (_clickedInside)
					{
						_clickedInside = false;
						if (InputUtil.IsElementHot(this))
						{
							// Focus comes before OnClick so the focus check for tab-stop check
							// boxes succeeds.
							_inputCheckBox.FocusIfAvailable(true);
							OnClick();
						}
						// The pressed look is cleared whether or not a click happened.
						base.IsPressed = false;
					}
				}
			}

			public override void OnMouseLeave(EventArgs e)
			{
				// A focused check box keeps its hot look after the pointer leaves, matching
				// OnGotFocus.
				if (!_inputCheckBox.Focused)
				{
					IsHot = false;
				}
			}

			private void InvalidateInputCheckImage()
			{
				if (_inputCheckBox.CheckBoxImageElement != null)
				{
					_inputCheckBox.CheckBoxImageElement.Invalidate();
				}
			}
		}

		/// <summary>
		/// Image element used in theme mode; it computes its bitmap on each GetValue from the
		/// parent's enabled, pressed, hot and check state.
		/// </summary>
		private class InputCheckBoxImageElement : C1.Framework.ContentElement
		{
			public override object GetValue()
			{
				InputCheckBoxElement checkElement = (InputCheckBoxElement)GetParentOfType(typeof(InputCheckBoxElement));

				// Base index 1 to 4 for normal, hot, pressed and disabled, with disabled taking
				// precedence over pressed, and pressed over hot.
				int imageIndex = 1;
				if (!checkElement.IsEnabled)
				{
					imageIndex = 4;
				}
				else if (checkElement.IsPressed)
				{
					imageIndex = 3;
				}
				else if (checkElement.IsHot)
				{
					imageIndex = 2;
				}

				// Checked adds 4 and Indeterminate adds 8, which lines up with the VisualStyles
				// CheckBoxState ordering.
				if (checkElement.CheckState == CheckState.Checked)
				{
					imageIndex += 4;
				}
				else if (checkElement.CheckState == CheckState.Indeterminate)
				{
					imageIndex += 8;
				}

				// For example, enabled, hot and checked gives 2 + 4 = 6, CheckedHot; disabled and
				// indeterminate gives 4 + 8 = 12, MixedDisabled.
				return checkElement.GetCheckboxImage((CheckBoxState)imageIndex);
			}
		}
		#endregion

		/// <summary>
		/// Root content element; the owner forwards Checked, CheckState, sizing and pressed or hot
		/// queries to it.
		/// </summary>
		private InputCheckBoxElement _content;
		/// <summary>
		/// Docks the image cell beside or above the text cell according to CheckAlign.
		/// </summary>
		private C1.Framework.DockPanel _panel;
		private C1.Framework.RowPanel _imageCell;
		private C1.Framework.RowPanel _crCell;
		/// <summary>
		/// Replaced when switching between style-set and theme mode, so code must read it through
		/// CheckBoxImageElement rather than keep a copy.
		/// </summary>
		private C1.Framework.Element _img;
		private C1.Framework.TextElement _txt;
		private HorizontalAlignment _checkAlign = HorizontalAlignment.Left;
		/// <summary>
		/// Affects only how clicks cycle; CheckState can still be set to Indeterminate directly
		/// when this is false.
		/// </summary>
		private bool _threeState;

		internal XInputCheckBox(InputCheckBox inputCheckBox) : base(inputCheckBox)
		{
		}

		/// <summary>
		/// Builds owner, then _content, then _panel, which holds _imageCell with _img docked left
		/// and _crCell with _txt filling the rest. Setting CustomMode true marks _img as the plain
		/// element, so ApplyStyleSet keeps it and ApplyTheme swaps it out.
		/// </summary>
		protected override void Initialize()
		{
			base.Initialize();
			this.AutoEllipsis = true;

			_content = new InputCheckBoxElement(this);
			_panel = new C1.Framework.DockPanel();
			_imageCell = new C1.Framework.RowPanel();
			_img = new C1.Framework.Element();
			_crCell = new C1.Framework.RowPanel();
			_txt = new InputTextElement(this);

			_txt.Text = String.Empty;

			_imageCell.Children.Add(_img);
			_crCell.Children.Add(_txt);
			_panel.AddChild(_imageCell, DockStyle.Left);
			_panel.AddChild(_crCell, DockStyle.Fill);
			_content.Children.Add(_panel);
			this.Children.Add(_content);
			CustomMode = true;
		}

		internal InputCheckBox InputCheckBox
		{
			get
			{
				return ((InputCheckBox)InputComponent);
			}
		}

		/// <summary>
		/// False when the component is not on a panel.
		/// </summary>
		internal bool ReadOnly
		{
			get
			{
				C1InputPanel panel = InputComponent.InputPanel;
				return (panel != null ? panel.ReadOnly : false);
			}
		}

		internal bool ThreeState
		{
			get { return _threeState; }
			set { _threeState = value; }
		}

		internal bool Checked
		{
			get { return _content.Checked; }
			set	{ _content.Checked = value;	}
		}

		internal CheckState CheckState
		{
			get { return _content.CheckState; }
			set { _content.CheckState = value; }
		}

		internal string Text
		{
			get { return _txt.Text;	}
			set { _txt.Text = value; }
		}

		internal C1.Framework.Element CheckBoxImageElement
		{
			get { return _img; }
		}

		/// <summary>
		/// Only an actual change calls ReapplyTheme.
		/// </summary>
		internal HorizontalAlignment CheckAlign
		{
			get { return _checkAlign;	}
			set
			{
				if (value != _checkAlign)
				{
					_checkAlign = value;
					ReapplyTheme();
				}
			}
		}

		/// <summary>
		/// Returns -1 when the content sizes itself automatically, and otherwise the fixed height.
		/// </summary>
		internal override int ElementHeight
		{
			get
			{
				return (!_content.AutoHeight ? _content.Height : -1);
			}

			set
			{
				_content.Height = value;
			}
		}

		internal override int ElementWidth
		{
			get
			{
				return (!_content.AutoWidth ? _content.Width : -1);
			}

			set
			{
				_content.Width = value;
			}
		}

		/// <summary>
		/// Returns the check image, while tooltips attach to the whole clickable content.
		/// </summary>
		internal override C1.Framework.Element ContentElement
		{
			get { return _img; }
		}

		internal override C1.Framework.Element ToolTippedElement
		{
			get { return _content; }
		}

		/// <summary>
		/// Handles only the CheckImage and NormalText dynamic styles and returns false for any
		/// other name. For the image, the order is disabled, then pressed, then hot, then normal,
		/// each with its own border, brush and glyph color; Unchecked assigns no glyph.
		/// </summary>
		protected override bool UpdateStyle(C1.Framework.DynamicStyle ds, C1.Framework.Element te)
		{
			InputStyle inputStyle = ((XStyleSet)ds.Owner).InputStyle;
			StyleColorSet colorSet = inputStyle.ColorSet;
			string name = ds.Name;

			switch (name)
			{
				case "CheckImage":
					ds.Border = new C1.Framework.Thickness(1, 1, 1, 1);
					if (_content.IsEnabled)
					{
						if (_content.IsPressed)
						{
							ds.BorderBrush = colorSet.GetBrush(StyleColor.ButtonPressedBorder);
							ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonPressed);

							switch (_content.CheckState)
							{
								case CheckState.Checked:
									ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.CheckMark, colorSet[StyleColor.CheckMarkPressed], false);
									break;
								case CheckState.Indeterminate:
									ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.IndeterminateMark, colorSet[StyleColor.CheckMarkPressed], false);
									break;
							}
						}
						else if (_content.IsHot)
						{
							ds.BorderBrush = colorSet.GetBrush(StyleColor.ButtonHotBorder);
							ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonHot);

							switch (_content.CheckState)
							{
								case CheckState.Checked:
									ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.CheckMark, colorSet[StyleColor.CheckMarkHot], false);
									break;
								case CheckState.Indeterminate:
									ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.IndeterminateMark, colorSet[StyleColor.CheckMarkHot], false);
									break;
							}
						}
						else
						{
							ds.BorderBrush = colorSet.GetBrush(StyleColor.ButtonBorder);
							ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.CheckBox);

							switch (_content.CheckState)
							{
								case CheckState.Checked:
									ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.CheckMark, colorSet[StyleColor.CheckMark], false);
									break;
								case CheckState.Indeterminate:
									ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.IndeterminateMark, colorSet[StyleColor.CheckMark], false);
									break;
							}
						}
					}
					else
					{
						ds.BorderBrush = colorSet.GetBrush(StyleColor.ButtonDisabledBorder);
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.CheckBoxDisabled);

						switch (_content.CheckState)
						{
							case CheckState.Checked:
								ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.CheckMark, colorSet[StyleColor.CheckMarkDisabled], false);
								break;
							case CheckState.Indeterminate:
								ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.IndeterminateMark, colorSet[StyleColor.CheckMarkDisabled], false);
								break;
						}
					}
					break;

				case "NormalText":
					if (IsEnabled)
						ds.ForeColor = this.InputComponent.Style.GetForeColor(colorSet[StyleColor.Text]);				
					else
						ds.ForeColor = colorSet[StyleColor.DisabledText];
					break;

				default:
					return false;
			}

			return true;
		}

		/// <summary>
		/// Style-set path: if a theme image element is installed, it is replaced by a plain element
		/// before styling.
		/// </summary>
		internal override void ApplyStyleSet(XStyleSet xss)
		{
			if (!CustomMode)
			{
				_img = new C1.Framework.Element();
				_imageCell.Children.Clear();
				_imageCell.Children.Add(_img);
				CustomMode = true;
			}

			UpdateHW();

			InputStyle inputStyle = xss.InputStyle;
			CustomStyle customStyle = this.InputComponent.Style;
			this.Style = customStyle.GetElementStyle(this, (C1.Framework.Style)xss[XElementStyles.CheckRadio]);
			_content.Style = (C1.Framework.Style)xss[XCoreStyles.SpreadContents];
			_panel.Style = (C1.Framework.Style)xss[XCoreStyles.SpreadContents];
			_imageCell.Style = (C1.Framework.Style)xss[XCoreStyles.ImageCell];
			C1.Framework.Style s = (C1.Framework.Style)xss[XElementStyles.CheckImage];
			_img.Style = s;
			// The box size from the style constants is zoomed, and the style margins are added on
			// each axis.
			_img.Width = xss.Zoom(inputStyle.ConstSet[StyleConst.CheckBoxSize]) + s.Margins.Width;
			_img.Height = xss.Zoom(inputStyle.ConstSet[StyleConst.CheckBoxSize]) + s.Margins.Height;

			C1InputPanel panel = InputComponent.InputPanel;
			Size padding = xss.ZoomSize(panel.ChildSpacing);

			// Left and Right dock the image on that side and pad the text by the zoomed
			// ChildSpacing width on the adjoining side; Center docks it on top and pads the text
			// by the height instead. The style is cloned so that setting Padding does not alter
			// the shared style-set entry.
			switch (_checkAlign)
			{
				case HorizontalAlignment.Left:
					_crCell.Style = ((C1.Framework.Style)xss[XElementStyles.CheckRadioLeft]).Clone();
					_crCell.Style.Padding = new C1.Framework.Thickness(padding.Width, 0, 0, 0);
					if (_panel.GetDock(_imageCell) != DockStyle.Left)
					{
						_panel.SetDock(_imageCell, DockStyle.Left);
					}
					break;
				case HorizontalAlignment.Right:
					_crCell.Style = ((C1.Framework.Style)xss[XElementStyles.CheckRadioRight]).Clone();
					_crCell.Style.Padding = new C1.Framework.Thickness(0, 0, padding.Width, 0);
					if (_panel.GetDock(_imageCell) != DockStyle.Right)
					{
						_panel.SetDock(_imageCell, DockStyle.Right);
					}
					break;
				case HorizontalAlignment.Center:
					_crCell.Style = ((C1.Framework.Style)xss[XElementStyles.CheckRadioTop]).Clone();
					_crCell.Style.Padding = new C1.Framework.Thickness(0, padding.Height, 0, 0);
					if (_panel.GetDock(_imageCell) != DockStyle.Top)
					{
						_panel.SetDock(_imageCell, DockStyle.Top);
					}
					break;
			}

			_txt.Style = customStyle.GetTextStyle(xss[XCoreStyles.NormalText], false);
		}

		/// <summary>
		/// Theme path: installs the state-driven image element if needed and gives it a fixed 13 by
		/// 13 size, scaled by zoom.
		/// </summary>
		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			if (CustomMode)
			{
				_img = new InputCheckBoxImageElement();
				_imageCell.Children.Clear();
				_imageCell.Children.Add(_img);
				CustomMode = false;
			}

			UpdateHW();

			CustomStyle customStyle = this.InputComponent.Style;
			this.Style = customStyle.CustomizeStyle(tss[CoreStyles.CheckRadio]);
			UpdatePadding();
			_content.Style = tss[CoreStyles.OuterElement];
			_panel.Style = tss[CoreStyles.OuterElement];
			_imageCell.Style = tss[CoreStyles.ImageCell];
			_img.Size = tss.ZoomSize(13, 13);
			_img.Style = tss[CoreStyles.CheckRadioImage];

			C1InputPanel panel = InputComponent.InputPanel;
			Size padding = tss.ZoomSize(panel.ChildSpacing);

			// Same alignment handling as ApplyStyleSet, using the theme's styles.
			switch (_checkAlign)
			{
				case HorizontalAlignment.Left:
					_crCell.Style = ((C1.Framework.Style)tss[CoreStyles.CheckRadioLeft]).Clone();
					_crCell.Style.Padding = new C1.Framework.Thickness(padding.Width, 0, 0, 0);
					if (_panel.GetDock(_imageCell) != DockStyle.Left)
					{
						_panel.SetDock(_imageCell, DockStyle.Left);
					}
					break;
				case HorizontalAlignment.Right:
					_crCell.Style = ((C1.Framework.Style)tss[CoreStyles.CheckRadioRight]).Clone();
					_crCell.Style.Padding = new C1.Framework.Thickness(0, 0, padding.Width, 0);
					if (_panel.GetDock(_imageCell) != DockStyle.Right)
					{
						_panel.SetDock(_imageCell, DockStyle.Right);
					}
					break;
				case HorizontalAlignment.Center:
					_crCell.Style = ((C1.Framework.Style)tss[CoreStyles.CheckRadioTop]).Clone();
					_crCell.Style.Padding = new C1.Framework.Thickness(0, padding.Height, 0, 0);
					if (_panel.GetDock(_imageCell) != DockStyle.Top)
					{
						_panel.SetDock(_imageCell, DockStyle.Top);
					}
					break;
			}

			_txt.Style = customStyle.CustomizeTextStyle(tss, this, true);
		}

		/// <summary>
		/// Takes colors from the custom style or the theme, depending on the panel mode, and draws
		/// around the text only, 2 pixels wider on each side and 1 pixel taller.
		/// </summary>
		internal override void DrawFocusRectangle(Graphics g, C1InputPanel panel)
		{
			Color foreColor;
			Color backColor;

			if (panel.CustomStyle)
			{
				InputStyle style = panel.InputStyle;
				foreColor = style.ColorSet[StyleColor.Text];
				backColor = style.BrushSet.GetBrushProvider(StyleBrush.Panel).GetBrushColor();
			}
			else
			{
				InputTheme.StyleSet tss = panel.ThemeStyleSet;
				foreColor = tss[CoreStyles.OuterText].ForeColor;
				backColor = tss[CoreStyles.InputPanel].BackColor;
			}

			Rectangle r = panel.GetBounds(_txt);
			r.Inflate(2, 0);
			r.Height += 1;
			ControlPaint.DrawFocusRectangle(g, r, foreColor, backColor);
		}

		/// <summary>
		/// Hot marks focus visually; GotFocus is not raised while the host panel reports
		/// PendingFocus.
		/// </summary>
		public override void OnGotFocus(EventArgs e)
		{
			_content.IsHot = true;
			base.OnGotFocus(e);
			C1InputPanel panel = this.HostControl as C1InputPanel;
			if (panel == null || !panel.PendingFocus)
			{
				this.InputComponent.RaiseGotFocus();
			}
		}

		/// <summary>
		/// Invalidates an area slightly larger than the focus rectangle so that it is fully erased.
		/// </summary>
		public override void OnLostFocus(EventArgs e)
		{
			_content.IsHot = false;
			C1InputPanel panel = this.InputComponent.InputPanel;
			if (panel != null)
			{
				Rectangle r = panel.GetBounds(_txt);
				r.Inflate(2, 1);
				r.Height += 1;
				panel.Invalidate(r);
			}
			this.InputComponent.RaiseLostFocus();
		}

		/// <summary>
		/// Escape is claimed as an input key only during a press, so OnKeyUp can cancel it.
		/// </summary>
		public override bool IsInputKey(Keys keyData)
		{
			if (keyData == Keys.Escape || keyData == (Keys.Shift | Keys.Escape))
			{
				if (_content.IsPressed)
				{
					return true;
				}
			}

			return base.IsInputKey (keyData);
		}

		/// <summary>
		/// Component handlers run first and can set Handled to stop Space from pressing the box;
		/// Space with Ctrl or Alt is ignored.
		/// </summary>
		public override void OnKeyDown(KeyEventArgs e)
		{
			this.InputComponent.RaiseKeyDown(e);
			if (!e.Handled && e.KeyCode == Keys.Space)
			{
				if (e.Modifiers == Keys.None || e.Modifiers == Keys.Shift)
				{
					_content.IsPressed = true;
					e.Handled = true;
				}
			}
		}

		/// <summary>
		/// Space released while pressed performs a click, while Escape releases the press without
		/// clicking.
		/// </summary>
		public override void OnKeyUp(KeyEventArgs e)
		{
			this.InputComponent.RaiseKeyUp(e);
			if (!e.Handled && _content.IsPressed)
			{
				if (e.Modifiers == Keys.None || e.Modifiers == Keys.Shift)
				{
					if (e.KeyCode == Keys.Space)
					{
						_content.IsPressed = false;
						_content.PerformClick();
						e.Handled = true;
					}
					else if (e.KeyCode == Keys.Escape)
					{
						_content.IsPressed = false;
						e.Handled = true;
					}
				}
			}
		}

		public override void OnKeyPress(KeyPressEventArgs e)
		{
			this.InputComponent.RaiseKeyPress(e);
		}

		/// <summary>
		/// Visible, enabled check boxes match a character through the ampersand prefix in Text.
		/// </summary>
		internal override bool WantsMnemonic(Char charCode)
		{
			return IsVisible && IsEnabled ? Control.IsMnemonic(charCode, this.Text) : false;
		}

		/// <summary>
		/// Focuses before clicking, in the same order as a mouse release, so the tab-stop focus
		/// check passes.
		/// </summary>
		internal override bool ProcessMnemonic(Char charCode)
		{
			FocusIfAvailable(true);
			_content.PerformClick();
			return true;
		}
	}
}
