/*
 * Draws and drives a split button inside an input panel: a dock panel holds a main button part
 * that fills the space and a drop-down part docked on the right, and each part has its own hover
 * and press state. The main part is an InputSplitButtonElement that passes its pressed and hot
 * changes on to the owning XInputSplitButton, which then restyles itself and recomputes its own
 * hot flag. ApplyStyleSet turns custom mode on and styles from a style set, while ApplyTheme turns
 * it off and styles from theme styles; both switch layout when the button sits in a menu.
 * UpdateStyle then chooses brushes, borders and colors for each named dynamic style from the
 * dropped-down, hot, pressed and enabled states. Key and mnemonic handling sends each action
 * either to the main part or to the drop-down part.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using C1.Framework;


namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Split button view: its main part raises the click, and the inherited DropDownElement is the
	/// drop-down part.
	/// </summary>
	internal class XInputSplitButton : XInputMenu
	{
		#region Members

		/// <summary>
		/// Main clickable part. It is created in CreateButtons, so it is null until that runs.
		/// </summary>
		private InputSplitButtonElement _buttonElement;

		#endregion
		#region Creation

		internal XInputSplitButton(InputSplitButton inputSplitButton)
			: base(inputSplitButton)
		{
		}

		/// <summary>
		/// Builds the element tree: the dock panel holds the drop-down part and the main part, the
		/// main part holds the image and text cells, and the drop-down part holds the arrow.
		/// </summary>
		protected override void CreateButtons()
		{
			_dockPanel = new C1.Framework.DockPanel();
			_buttonElement = new InputSplitButtonElement(this);
			_imageCell = new C1.Framework.RowPanel();
			_imageElement = new ButtonImageElement(this, false);
			_textCell = new C1.Framework.RowPanel();
			_textElement = new InputTextElement(this);
			_textElement.Text = string.Empty;
			_arrowElement = new C1.Framework.RowPanel();

			Children.Add(_dockPanel);
			_dockPanel.AddChild(DropDownElement, DockStyle.Right);
			_dockPanel.AddChild(_buttonElement, DockStyle.Fill);
			_buttonElement.Children.Add(_imageCell);
			_buttonElement.Children.Add(_textCell);
			_imageCell.Children.Add(_imageElement);
			_textCell.Children.Add(_textElement);
			DropDownElement.Children.Add(_arrowElement);
			// Both cells start hidden and the text starts empty, so they show nothing until other
			// code makes them visible.
			_imageCell.Visible = false;
			_textCell.Visible = false;
		}

		#endregion
		#region Properties

		internal InputSplitButtonElement ButtonElement
		{
			get
			{
				return _buttonElement;
			}
		}
		
		/// <summary>
		/// Returns -1 while the dock panel sizes its height itself, and its fixed height otherwise.
		/// </summary>
		internal override int ElementHeight
		{
			get
			{
				if (!_dockPanel.AutoHeight)
					return _dockPanel.Height;
				return -1;
			}
			set
			{
				_dockPanel.Height = value;
			}
		}

		internal override int ElementWidth
		{
			get
			{
				if (!_dockPanel.AutoWidth)
					return _dockPanel.Width;
				return -1;
			}
			set
			{
				_dockPanel.Width = value;
			}
		}

		/// <summary>
		/// Content is measured through the inner dock panel, not through this element.
		/// </summary>
		internal override Element ContentElement
		{
			get
			{
				return _dockPanel;
			}
		}

		#endregion
		#region Styles

		/// <summary>
		/// Returns true for each name it handles, even when no branch changed ds, and false for any
		/// other name. In most cases the precedence is dropped-down, then hot, then enabled, then
		/// disabled.
		/// </summary>
		protected override bool UpdateStyle(DynamicStyle ds, Element te)
		{
			InputStyle inputStyle = ((XStyleSet)ds.Owner).InputStyle;
			StyleColorSet colorSet = inputStyle.ColorSet;
			string seName = ds.Name;
			switch (seName)
			{
				// Hovering either part gives the whole frame the hot look. An open drop-down keeps
				// the pressed look even while the pointer is elsewhere.
				case "SplitOuter":
					ds.Border = new C1.Framework.Thickness(1, 1, 1, 1);
					if (IsDroppedDown)
					{
						ds.BorderBrush = colorSet.GetBrush(StyleColor.ButtonPressedBorder);
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonPressed);
					}
					else if (_buttonElement.IsHot || DropDownElement.IsHot)
					{
						ds.BorderBrush = colorSet.GetBrush(StyleColor.ButtonHotBorder);
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonHot);
					}
					else if (IsEnabled)
					{
						ds.BorderBrush = colorSet.GetBrush(StyleColor.ButtonBorder);
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.Button);
					}
					else
					{
						ds.BorderBrush = colorSet.GetBrush(StyleColor.ButtonDisabledBorder);
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonDisabled);
					}
					return true;
				// Changes the background only while closed and enabled. Example: with the pointer
				// on the arrow part, the main part gets the plain Button brush and the arrow part
				// gets ButtonHot. With no part hot or pressed, ds is left unchanged.
				case "SplitButton":
					if (!IsDroppedDown && IsEnabled)
					{
						if (_buttonElement.IsPressed)
						{
							ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonPressed);
						}
						else if (_buttonElement.IsHot)
						{
							ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonHot);
						}
						else if (DropDownElement.IsHot)
						{
							ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.Button);
						}
					}
					return true;
				case "SplitDropDown":
					if (!IsDroppedDown && IsEnabled)
					{
						if (DropDownElement.IsHot)
						{
							// Only the first of the four border widths is 1, which draws a single
							// dividing edge between the two parts.
							ds.Border = new C1.Framework.Thickness(1, 0, 0, 0);
							ds.BorderBrush = colorSet.GetBrush(StyleColor.ButtonHotBorder);
							ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonHot);
						}
						else if (_buttonElement.IsHot)
						{
							ds.Border = new C1.Framework.Thickness(1, 0, 0, 0);
							ds.BorderBrush = colorSet.GetBrush(StyleColor.ButtonHotBorder);
							ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.Button);
						}
					}
					return true;
				// Only the main part's hover counts here, so hovering the arrow leaves the text
				// color at normal. The disabled color skips GetForeColor.
				case "NormalText":
					if (IsDroppedDown)
					{
						ds.ForeColor = InputComponent.Style.GetForeColor(colorSet[StyleColor.ButtonPressedText]);
					}
					else if (_buttonElement.IsHot)
					{
						ds.ForeColor = InputComponent.Style.GetForeColor(colorSet[StyleColor.ButtonHotText]);
					}
					else if (IsEnabled)
					{
						ds.ForeColor = InputComponent.Style.GetForeColor(colorSet[StyleColor.ButtonText]);
					}
					else
					{
						ds.ForeColor = colorSet[StyleColor.ButtonDisabledText];
					}
					return true;
				// Uses the control's own IsHot. In menu mode UpdateIsHot sets it when either part
				// is hot.
				case "MenuText":
					if (IsDroppedDown)
					{
						ds.ForeColor = InputComponent.Style.GetForeColor(colorSet[StyleColor.MenuPressedText]);
					}
					else if (IsHot)
					{
						ds.ForeColor = InputComponent.Style.GetForeColor(colorSet[StyleColor.MenuHotText]);
					}
					else if (IsEnabled)
					{
						ds.ForeColor = InputComponent.Style.GetForeColor(colorSet[StyleColor.MenuText]);
					}
					else
					{
						ds.ForeColor = colorSet[StyleColor.MenuDisabledText];
					}
					return true;
				// Arrow color precedence: pressed, then disabled, then drop-down hot, then normal.
				case "DropDownArrow":
					ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.SmallArrowDown,
						colorSet[IsDroppedDown ? StyleColor.ButtonArrow_Pressed :
						(!IsEnabled ? StyleColor.ButtonArrow_Disabled :
						(DropDownElement.IsHot ? StyleColor.ButtonArrow_Hot : StyleColor.ButtonArrow)
						)], false);
					return true;
				case "MenuSplit":
					if (IsDroppedDown)
					{
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.MenuPressed);
					}
					else if (IsHot)
					{
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.MenuHot);
					}
					return true;
				// While closed and enabled, the first border width is 0 and the other three are 1,
				// and the background is the hot menu brush or the drop-down background.
				case "MenuSplitDropDown":
					if (!IsDroppedDown && IsEnabled)
					{
						ds.Border = new C1.Framework.Thickness(0, 1, 1, 1);
						if (DropDownElement.IsHot)
						{
							ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.MenuHot);
						}
						else
						{
							ds.BackBrushProvider = colorSet.GetBrushProvider(StyleColor.DropDownBackground);
						}
					}
					return true;
				case "SubmenuArrowElement":
					StyleColor arrowColor;
					if (IsDroppedDown)
					{
						arrowColor = StyleColor.PressedSubmenuArrow;
					}
					else if (!IsEnabled)
					{
						arrowColor = StyleColor.DisabledSubmenuArrow;
					}
					else if (DropDownElement.IsHot)
					{
						arrowColor = StyleColor.HotSubmenuArrow;
					}
					else
					{
						arrowColor = StyleColor.SubmenuArrow;
					}
					ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.SubmenuArrow,
						colorSet[arrowColor], ds.RightToLeft);
					return true;
			}
			return false;
		}

		/// <summary>
		/// Custom mode. The inner image is resolved from Image, ImageIndex and ImageKey before any
		/// scaling. In a menu it is scaled to 16x16, and the image cell is sized to the zoomed
		/// 16x16 grown by the cell style's own insets.
		/// </summary>
		internal override void ApplyStyleSet(XStyleSet xss)
		{
			CustomMode = true;
			UpdateHW();
			InputStyle inputStyle = xss.InputStyle;
			InnerImage = GetInnerImage(Image, ImageIndex, ImageKey);
			CustomStyle customStyle = InputComponent.Style;
			if (IsHostedInMenu)
			{
				SwitchToMenuItemMode();
				InnerImage = InputUtil.ScaleImageTo16x16(InnerImage);
				Style = xss[XCoreStyles.SpreadContents];
				_dockPanel.Style = xss[XMenuStyles.MenuSplit];
				_buttonElement.Style = xss[XMenuStyles.MenuSplitButton];
				DropDownElement.Style = xss[XMenuStyles.MenuSplitDropDown];
				_imageCell.Style = xss[XMenuStyles.MenuImageCell];
				_imageCell.Size = _imageCell.Style.Inflate(xss.ZoomSize(16, 16));
				_textCell.Style = xss[XMenuStyles.MenuLabelCell];
				_arrowElement.Style = xss[XMenuStyles.SubmenuArrowElement];
				_arrowElement.Size = xss.ZoomSize(inputStyle.GlyphSet.GetSize(StyleGlyph.SubmenuArrow));
				_textElement.Style = customStyle.GetTextStyle(xss[XCoreStyles.MenuText], false);
			}
			else
			{
				Style = customStyle.GetElementStyle(this, xss[XCoreStyles.SpreadContents]);
				_dockPanel.Style = xss[XElementStyles.SplitOuter];
				
				_buttonElement.Style = xss[XElementStyles.SplitButton];
				DropDownElement.Style = xss[XElementStyles.SplitDropDown];
				
				_imageCell.Style = xss[XElementStyles.MenuImageCell];
				_textCell.Style = xss[XElementStyles.MenuTextCell];
				
				_arrowElement.Style = xss[XCoreStyles.DropDownArrow];
				_arrowElement.Size = _arrowElement.Style.Inflate(xss.ZoomSize(inputStyle.GlyphSet.GetSize(StyleGlyph.SmallArrowDown)));
				_textElement.Style = customStyle.GetTextStyle(xss[XCoreStyles.NormalText], false);
			}
			_imageElement.ApplyStyleSet(xss);
		}

		/// <summary>
		/// Theme mode. _SetButtonStyles runs first and switches to menu-item mode when the button
		/// is hosted in a menu, so the MenuItemMode test below already sees that switch.
		/// </summary>
		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			CustomMode = false;
			UpdateHW();
			InnerImage = GetInnerImage(Image, ImageIndex, ImageKey);
			_SetButtonStyles(tss);
			CustomStyle customStyle = InputComponent.Style;
			if (MenuItemMode)
			{
				Style = customStyle.CustomizeStyle(tss[MenuStyles.ItemSplitOuter]);
				_dockPanel.Style = tss[CoreStyles.OuterElement];
				_imageCell.Style = tss[MenuStyles.ItemImageCell];
				_imageCell.Size = tss.ZoomSize(25, 24);
				_textCell.Style = tss[MenuStyles.ItemTextCell];
				_textElement.Style = customStyle.CustomizeStyle(tss[CoreStyles.InnerText]);
				Style arrowStyle = tss[MenuStyles.ArrowElement];
				_arrowElement.Style = arrowStyle;
				// The theme's arrow style must carry a BackImage, because its size sets the arrow
				// size.
				_arrowElement.Size = tss.ZoomSize(arrowStyle.BackImage.Size);
				InnerImage = InputUtil.ScaleImageTo16x16(InnerImage);
			}
			else
			{
				Style = customStyle.CustomizeStyle(tss[MenuStyles.SplitOuter]);
				UpdatePadding();
			
				_dockPanel.Style = tss[MenuStyles.SplitDockPanel];
			
				_imageCell.Style = tss[MenuStyles.ImageCell];
				_textCell.Style = tss[MenuStyles.TextCell];
			
				_textElement.Style = customStyle.CustomizeTextStyle(tss, this, false);

				Style arrowStyle = tss[MenuStyles.DropDownArrow];
				_arrowElement.Style = arrowStyle;
				_arrowElement.Size = tss.ZoomSize(arrowStyle.BackImage.Size);
			}
			_imageElement.ApplyTheme(tss);
		}

		/// <summary>
		/// Does something only in theme mode and only when the component has a panel. In custom
		/// mode, state changes are drawn through the dynamic styles in UpdateStyle.
		/// </summary>
		internal void UpdateStyles()
		{
			if (!CustomMode)
			{
				C1InputPanel inputPanel = InputComponent.InputPanel;
				if (inputPanel != null)
				{
					_SetButtonStyles(inputPanel.ThemeStyleSet);
				}
			}
		}

		/// <summary>
		/// Picks the main and drop-down styles for menu or non-menu layout.
		/// </summary>
		private void _SetButtonStyles(InputTheme.StyleSet tss)
		{
			if (IsHostedInMenu)
				SwitchToMenuItemMode();
			
			Style buttonStyle = null;
			Style ddStyle = null;

			if (!MenuItemMode)
			{
				buttonStyle = tss[MenuStyles.SplitButton];
				ddStyle = tss[MenuStyles.SplitDropDown];
			}
			else
			{
				buttonStyle = tss[MenuStyles.ItemSplitButton];
				ddStyle = tss[MenuStyles.ItemSplitDropDown];
			}
			// While the drop-down part is hot or pressed, the main part shows the theme's
			// SplitButtonLightHot image. Cloning first means the style held by the style set is
			// not changed.
			bool ddHot = DropDownElement.IsHot || DropDownElement.IsPressed;
			if (ddHot)
			{
				buttonStyle = buttonStyle.Clone();
				buttonStyle.BackImage = tss.Theme.SplitButtonLightHot;
			}
			ButtonElement.Style = buttonStyle;
			DropDownElement.Style = ddStyle;
		}

		#endregion
		#region Focus

		/// <summary>
		/// Drawn only outside menu mode, and only around the main part. It is inset 2 pixels in
		/// theme mode and 1 in custom mode: an 80x24 bounds becomes 76x20 in theme mode.
		/// </summary>
		internal override void DrawFocusRectangle(System.Drawing.Graphics g, C1InputPanel panel)
		{
			if (!MenuItemMode)
			{
				Rectangle refRectF = panel.GetBounds(_buttonElement);
				if (!CustomMode)
					refRectF.Inflate(-2, -2);
				else
					refRectF.Inflate(-1, -1);
				ControlPaint.DrawFocusRectangle(g, refRectF,
					Color.Black, Color.White);
			}
		}

		#endregion
		#region Events

		internal override void OnClick()
		{
			base.OnClick();
			InputSplitButton.RaiseClick(true);
		}

		/// <summary>
		/// Refreshes the main part's hot flag from the pointer position before calling the base.
		/// UpdateIsHot(true) then keeps the whole control hot in menu mode while the menu is open.
		/// </summary>
		internal override void OnDroppedDown()
		{
			_buttonElement.IsHot = InputUtil.IsElementHot(_buttonElement);
			base.OnDroppedDown();
			UpdateStyles();
			UpdateIsHot(true);
		}

		/// <summary>
		/// With StayHotOnCloseUp, hover moves to the main part and the hovered element is cleared.
		/// </summary>
		internal override void OnCloseUp()
		{
			// this is called when the dropdown part closes
			base.OnCloseUp();
			if (StayHotOnCloseUp)
			{
				DropDownElement.IsHot = false;
				_buttonElement.IsHot = true;			
				XInputElement.UpdateHoveredElement(null);
			}
			UpdateStyles();
			UpdateIsHot(false);
		}

		internal override void OnHotChanged()
		{
			base.OnHotChanged();
			UpdateStyles();
			UpdateIsHot(IsDroppedDown);
		}

		/// <summary>
		/// Acts only in menu mode: the control is hot if value is true or either part is hot.
		/// Outside menu mode it does nothing.
		/// </summary>
		internal void UpdateIsHot(bool value)
		{
			if (MenuItemMode)
				IsHot = value || _buttonElement.IsHot || DropDownElement.IsHot;
		}

		#endregion
		#region Input

		/// <summary>
		/// The part under the pointer gets the highlight. Otherwise the main part is hot only when
		/// focus was gained. Each branch leaves at most one part hot.
		/// </summary>
		protected override void HighlightOnFocusMovement(bool gotFocus)
		{
			if (InputUtil.IsElementHot(_buttonElement))
			{
				DropDownElement.IsHot = false;
				_buttonElement.IsHot = true;
			}
			else if (InputUtil.IsElementHot(DropDownElement))
			{
				_buttonElement.IsHot = false;
				DropDownElement.IsHot = true;
			}
			else
			{
				DropDownElement.IsHot = false;
				_buttonElement.IsHot = gotFocus;
			}
		}

		/// <summary>
		/// Shift+Escape is claimed only while the main part is held pressed outside menu mode, so
		/// ProcessKeyUp can receive it and cancel the press.
		/// </summary>
		public override bool IsInputKey(Keys keyData)
		{
			if (keyData == (Keys.Escape | Keys.Shift) &&
				!MenuItemMode && _buttonElement.IsPressed)
				return true;
			return base.IsInputKey(keyData);
		}

		/// <summary>
		/// KeyData equals Keys.Space only with no modifier, so Shift+Space skips the first branch.
		/// Space, F4 and Alt+Down open the drop-down, and Enter clicks the main part.
		/// </summary>
		protected override void ProcessKeyDown(KeyEventArgs e)
		{
			if (e.KeyData == Keys.Space || e.KeyData == Keys.F4 ||
				e.KeyCode == Keys.Down && e.Modifiers == Keys.Alt)
			{
				DropDownElement.PerformClick();
				e.Handled = true;
				return;
			}
			else if (e.KeyCode == Keys.Space && e.Modifiers == Keys.Shift)
			{
				// In a menu Shift+Space clicks at once. Elsewhere it only presses, and the click
				// waits for key-up.
				if (MenuItemMode)
					ButtonElement.PerformClick();
				else
					_buttonElement.IsPressed = true;
				e.Handled = true;
				return;
			}
			else if (e.KeyData == Keys.Return)
			{
				ButtonElement.PerformClick();
				e.Handled = true;
			}
		}

		/// <summary>
		/// Both actions need Shift still held at key-up: releasing Space clicks, and Escape cancels
		/// the press.
		/// </summary>
		protected override void ProcessKeyUp(KeyEventArgs e)
		{
			if (!MenuItemMode && _buttonElement.IsPressed && e.Modifiers == Keys.Shift)
			{
				if (e.KeyCode == Keys.Space)
				{
					ButtonElement.PerformClick();
					e.Handled = true;
					return;
				}
				else if (e.KeyCode == Keys.Escape)
				{
					_buttonElement.IsPressed = false;
					e.Handled = true;
				}
			}
		}

		internal override bool WantsMnemonic(char charCode)
		{
			return IsVisible && IsEnabled && Control.IsMnemonic(charCode, Text);
		}

		/// <summary>
		/// A mnemonic opens the drop-down rather than clicking the main part.
		/// </summary>
		internal override bool ProcessMnemonic(char charCode)
		{
			DropDownElement.PerformClick();
			return true;
		}

		#endregion
		#region Helpers

		/// <summary>
		/// The cast throws if the component is not an InputSplitButton.
		/// </summary>
		internal InputSplitButton InputSplitButton
		{
			get
			{
				return (InputSplitButton)InputComponent;
			}
		}

		#endregion
	}
	#region InputSplitButton

	/// <summary>
	/// Main part of the split button. It tracks a press that started on itself and reports its
	/// state to the owner.
	/// </summary>
	internal class InputSplitButtonElement : InputBaseButtonElement
	{
		#region Members

		private XInputSplitButton _xIsb;
		/// <summary>
		/// Set by a left press that CanClick allows and cleared on left release, so moves and the
		/// release know the press began here.
		/// </summary>
		private bool _wasPressed;

		#endregion
		#region Construction

		internal InputSplitButtonElement(XInputSplitButton owner) : base(owner.InputComponent)
		{
			_xIsb = owner;
		}

		#endregion
		#region Methods

		internal XInputSplitButton Owner
		{
			get
			{
				return _xIsb;
			}
		}

		#endregion
		#region Events

		/// <summary>
		/// The hot state survives leaving while the owner has focus, so the keyboard highlight
		/// stays.
		/// </summary>
		public override void OnMouseLeave(EventArgs e)
		{
			if (!_xIsb.Focused)
			{
				IsHot = false;
				_xIsb.UpdateIsHot(_xIsb.IsDroppedDown);
			}
		}

		public override void OnMouseDown(MouseEventArgs e)
		{
			if (e.Button == MouseButtons.Left && CanClick())
			{
				_wasPressed = true;
				IsPressed = true;
			}
		}

		/// <summary>
		/// While a press is held, the pressed look follows the pointer: dragging off shows
		/// unpressed, and dragging back shows pressed.
		/// </summary>
		public override void OnMouseMove(MouseEventArgs e)
		{
			if (_wasPressed)
			{
				IsPressed = InputUtil.IsElementHot(this);
			}
		}

		/// <summary>
		/// Clicks only if the pointer is still over the part on release. The owner is focused first
		/// so that the focus test in OnClick can pass.
		/// </summary>
		public override void OnMouseUp(MouseEventArgs e)
		{
			if (e.Button == MouseButtons.Left && _wasPressed)
			{
				_wasPressed = false;
				if (InputUtil.IsElementHot(this))
				{
					_xIsb.FocusIfAvailable(true);
					OnClick();
				}
				IsPressed = false;
			}
		}

		/// <summary>
		/// Outside menu mode a tab-stop button must already have focus to click. Hot is cleared
		/// before the owner's click and restored afterwards only if the component was not disposed
		/// during the click.
		/// </summary>
		protected override void OnClick()
		{
			if (CanClick())
			{
				if (_xIsb.MenuItemMode ||
					!_xIsb.TabStop || _xIsb.Focused)
				{
					IsPressed = false;
					if (!_xIsb.MenuItemMode)
						IsHot = false;
					_xIsb.OnClick();
					if (!_xIsb.MenuItemMode && !_xIsb.InputComponent.IsDisposed)
						IsHot = _xIsb.Focused || InputUtil.IsElementHot(this);
				}
			}
		}

		/// <summary>
		/// Mirrors only the flags that actually changed. Setting the owner's IsHot and calling
		/// OnHotChanged goes on to UpdateStyles and UpdateIsHot. The null check covers state
		/// changes made before the constructor body assigns _xIsb.
		/// </summary>
		protected override void OnStateChanged(ElementFlags oldFlags)
		{
			if (_xIsb != null)
			{
				if (IsPressed != ((oldFlags & ElementFlags.Pressed) == ElementFlags.Pressed))
				{
					_xIsb.IsPressed = IsPressed;
					_xIsb.OnPressedChanged();
				}
				if (IsHot != ((oldFlags & ElementFlags.Hot) == ElementFlags.Hot))
				{
					_xIsb.IsHot = IsHot;
					_xIsb.OnHotChanged();
				}
			}
		}
		#endregion
	}
	#endregion
}
