using System;
using System.Drawing;
using System.Windows.Forms;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Menu button: the whole button is the drop-down element, which opens the menu pane. Hosted
	/// in another menu it becomes a submenu item that opens to the side.
	/// </summary>
	internal class XInputMenu : XInputDropDown, IImageHolder
	{
		#region Fields

		// The parts of the button; XInputSplitButton lays them out in its own way.
		protected DockPanel _dockPanel;
		protected RowPanel _imageCell;
		protected ButtonImageElement _imageElement;
		protected RowPanel _textCell;
		protected InputTextElement _textElement;
		protected Element _arrowElement;

		private Size _imageSize = InputUtil.NotSetSize;
		private InputImageAlignment _imageAlign = InputImageAlignment.MiddleCenter;
		private InputImageScaling _imageScaling = InputImageScaling.Scale;
		private int _imageIndex = -1;
		private string _imageKey = string.Empty;
		private Image _image;
		private int _maxDropDownItems = InputConst.Menu_DefaultMaxDropDownItems;

		#endregion

		#region Creation

		internal XInputMenu(InputDropDown menu)
			: base(menu)
		{
		}

		protected override void Initialize()
		{
			base.Initialize();
			AutoEllipsis = true;
			CreateButtons();
		}

		/// <summary>
		/// Builds the button: image on the left, arrow on the right and the text filling the rest,
		/// all inside the drop-down element so that a click anywhere opens the menu. Image and text
		/// cells show only once there is an image or a text.
		/// </summary>
		protected virtual void CreateButtons()
		{
			_dockPanel = new DockPanel();
			_imageCell = new RowPanel();
			_imageElement = new ButtonImageElement(this, false);
			_textCell = new RowPanel();
			_textElement = new InputTextElement(this);
			_textElement.Text = string.Empty;
			_arrowElement = new RowPanel();

			Children.Add(DropDownElement);
			DropDownElement.Children.Add(_dockPanel);
			_dockPanel.AddChild(_imageCell, DockStyle.Left);
			_dockPanel.AddChild(_arrowElement, DockStyle.Right);
			_dockPanel.AddChild(_textCell, DockStyle.Fill);
			_imageCell.Children.Add(_imageElement);
			_textCell.Children.Add(_textElement);
			_imageCell.Visible = false;
			_textCell.Visible = false;
		}

		internal override InputDropDownElement CreateDropDownElement()
		{
			return new InputMenuElement(this);
		}

		internal override XInputDropDownPane CreateDropDownPane()
		{
			return new XInputMenuPane(this);
		}

		internal override BasePopupForm CreatePopupForm()
		{
			return new MenuPopupForm(this);
		}

		#endregion

		#region IImageHolder

		// In a menu the image always fills the fixed 16x16 cell, so size, alignment and scaling
		// settings apply only to a menu on the panel.
		Size IImageHolder.ImageSize
		{
			get { return MenuItemMode ? InputUtil.NotSetSize : ImageSize; }
		}

		InputImageAlignment IImageHolder.ImageAlign
		{
			get { return MenuItemMode ? InputImageAlignment.MiddleCenter : ImageAlign; }
		}

		InputImageScaling IImageHolder.ImageScaling
		{
			get { return MenuItemMode ? InputImageScaling.Scale : ImageScaling; }
		}

		#endregion

		#region Properties

		internal InputMenu InputMenu
		{
			get { return (InputMenu)InputComponent; }
		}

		internal string Text
		{
			get { return _textElement.Text; }
			set
			{
				_textElement.Text = value;
				_textCell.Visible = value.Length > 0 || MenuItemMode;
			}
		}

		/// <summary>
		/// The image actually shown, resolved from Image, ImageIndex and ImageKey when styles are
		/// applied. A menu item keeps its image cell even without an image, so item texts line up.
		/// </summary>
		internal Image InnerImage
		{
			get { return _imageElement.Image; }
			set
			{
				_imageElement.Image = value;
				_imageCell.Visible = value != null || MenuItemMode;
			}
		}

		internal Image Image
		{
			get { return _image; }
			set
			{
				if (_image != value)
				{
					_image = value;
					ReapplyTheme();
				}
			}
		}

		internal int ImageIndex
		{
			get { return _imageIndex; }
			set
			{
				if (_imageIndex != value)
				{
					// Index and key exclude each other, as on the button.
					if (value >= 0)
						_imageKey = string.Empty;
					_imageIndex = value;
					ReapplyTheme();
				}
			}
		}

		internal string ImageKey
		{
			get { return _imageKey; }
			set
			{
				if (_imageKey != value)
				{
					if (value.Length > 0)
						_imageIndex = -1;
					_imageKey = value;
					ReapplyTheme();
				}
			}
		}

		internal Size ImageSize
		{
			get { return _imageSize; }
			set
			{
				if (_imageSize != value)
				{
					_imageSize = value;
					ReapplyTheme();
				}
			}
		}

		internal InputImageAlignment ImageAlign
		{
			get { return _imageAlign; }
			set
			{
				if (_imageAlign != value)
				{
					_imageAlign = value;
					ReapplyTheme();
				}
			}
		}

		internal InputImageScaling ImageScaling
		{
			get { return _imageScaling; }
			set
			{
				if (_imageScaling != value)
				{
					_imageScaling = value;
					ReapplyTheme();
				}
			}
		}

		/// <summary>
		/// The number of items the popup shows before it scrolls; 0 shows all that fit.
		/// </summary>
		internal int MaxDropDownItems
		{
			get { return _maxDropDownItems; }
			set { _maxDropDownItems = value; }
		}

		/// <summary>
		/// A submenu opens beside its item instead of below it.
		/// </summary>
		internal override bool StickPopupToSideBorder
		{
			get { return MenuItemMode; }
		}

		#endregion

		#region Styles

		protected override void SwitchToMenuItemMode()
		{
			if (!MenuItemMode)
			{
				MenuItemMode = true;
				// Items in a popup are reached with the arrow keys, not by focus.
				Focusable = false;
				_imageCell.Visible = true;
				_textCell.Visible = true;
			}
		}

		protected override bool UpdateStyle(DynamicStyle ds, Element te)
		{
			InputStyle inputStyle = ((XStyleSet)ds.Owner).InputStyle;
			StyleColorSet colorSet = inputStyle.ColorSet;
			InputDropDownElement dde = DropDownElement;
			switch (ds.Name)
			{
				case XElementStyles.MenuDockPanel:
					// The open state wins over hot, hot over the plain enabled look.
					ds.Border = new Thickness(1, 1, 1, 1);
					if (IsDroppedDown)
					{
						ds.BorderBrush = colorSet.GetBrush(StyleColor.ButtonPressedBorder);
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonPressed);
					}
					else if (dde.IsHot)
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
				case XCoreStyles.NormalText:
					if (IsDroppedDown)
						ds.ForeColor = InputComponent.Style.GetForeColor(colorSet[StyleColor.ButtonPressedText]);
					else if (dde.IsHot)
						ds.ForeColor = InputComponent.Style.GetForeColor(colorSet[StyleColor.ButtonHotText]);
					else if (IsEnabled)
						ds.ForeColor = InputComponent.Style.GetForeColor(colorSet[StyleColor.ButtonText]);
					else
						ds.ForeColor = colorSet[StyleColor.ButtonDisabledText];
					return true;
				case XCoreStyles.DropDownArrow:
					ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.SmallArrowDown,
						colorSet[IsDroppedDown ? StyleColor.ButtonArrow_Pressed :
						(!IsEnabled ? StyleColor.ButtonArrow_Disabled :
						(dde.IsHot ? StyleColor.ButtonArrow_Hot : StyleColor.ButtonArrow))], false);
					return true;
				case XMenuStyles.MenuItem:
					// An item stays lit while its submenu is open.
					if (dde.IsHot || IsDroppedDown)
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.MenuHot);
					return true;
				case XCoreStyles.MenuText:
					if (!IsEnabled)
						ds.ForeColor = colorSet[StyleColor.MenuDisabledText];
					else if (dde.IsHot || IsDroppedDown)
						ds.ForeColor = InputComponent.Style.GetForeColor(colorSet[StyleColor.MenuHotText]);
					else
						ds.ForeColor = InputComponent.Style.GetForeColor(colorSet[StyleColor.MenuText]);
					return true;
				case XMenuStyles.SubmenuArrowElement:
					StyleColor arrowColor;
					if (IsDroppedDown)
						arrowColor = StyleColor.PressedSubmenuArrow;
					else if (!IsEnabled)
						arrowColor = StyleColor.DisabledSubmenuArrow;
					else if (dde.IsHot)
						arrowColor = StyleColor.HotSubmenuArrow;
					else
						arrowColor = StyleColor.SubmenuArrow;
					ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.SubmenuArrow, colorSet[arrowColor], ds.RightToLeft);
					return true;
			}
			return false;
		}

		internal override void ApplyStyleSet(XStyleSet xss)
		{
			CustomMode = true;
			UpdateHW();
			InputStyle inputStyle = xss.InputStyle;
			CustomStyle customStyle = InputComponent.Style;
			InnerImage = GetInnerImage(Image, ImageIndex, ImageKey);
			if (IsHostedInMenu)
			{
				SwitchToMenuItemMode();
				InnerImage = InputUtil.ScaleImageTo16x16(InnerImage);
				Style = xss[XCoreStyles.SpreadContents];
				DropDownElement.Style = xss[XMenuStyles.MenuItem];
				_dockPanel.Style = xss[XCoreStyles.SpreadContents];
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
				DropDownElement.Style = xss[XCoreStyles.SpreadContents];
				_dockPanel.Style = xss[XElementStyles.MenuDockPanel];
				_imageCell.Style = xss[XElementStyles.MenuImageCell];
				_textCell.Style = xss[XElementStyles.MenuTextCell];
				_arrowElement.Style = xss[XCoreStyles.DropDownArrow];
				_arrowElement.Size = _arrowElement.Style.Inflate(xss.ZoomSize(inputStyle.GlyphSet.GetSize(StyleGlyph.SmallArrowDown)));
				_textElement.Style = customStyle.GetTextStyle(xss[XCoreStyles.NormalText], false);
			}
			_imageElement.ApplyStyleSet(xss);
		}

		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			CustomMode = false;
			UpdateHW();
			CustomStyle customStyle = InputComponent.Style;
			InnerImage = GetInnerImage(Image, ImageIndex, ImageKey);
			Style = customStyle.CustomizeStyle(tss[CoreStyles.OuterElement]);
			Style arrowStyle;
			if (IsHostedInMenu)
			{
				SwitchToMenuItemMode();
				InnerImage = InputUtil.ScaleImageTo16x16(InnerImage);
				DropDownElement.Style = tss[MenuStyles.ItemInner];
				_dockPanel.Style = tss[CoreStyles.OuterElement];
				Style imageCellStyle = tss[MenuStyles.ItemImageCell];
				_imageCell.Style = imageCellStyle;
				_imageCell.Size = tss.ZoomSize(imageCellStyle.BackImage.Size);
				_textCell.Style = tss[MenuStyles.ItemTextCell];
				_textElement.Style = customStyle.CustomizeStyle(tss[CoreStyles.InnerText]);
				arrowStyle = tss[MenuStyles.ArrowElement];
			}
			else
			{
				UpdatePadding();
				DropDownElement.Style = tss[MenuStyles.DropDownElement];
				_dockPanel.Style = tss[MenuStyles.DockPanel];
				_imageCell.Style = tss[MenuStyles.ImageCell];
				_textCell.Style = tss[MenuStyles.TextCell];
				_textElement.Style = customStyle.CustomizeStyle(tss[MenuStyles.TextElement]);
				arrowStyle = tss[MenuStyles.DropDownArrow];
			}
			_arrowElement.Style = arrowStyle;
			_arrowElement.Size = tss.ZoomSize(arrowStyle.BackImage.Size);
			_imageElement.ApplyTheme(tss);
		}

		internal override void DrawFocusRectangle(Graphics g, C1InputPanel panel)
		{
			// Menu items draw no focus rectangle.
			if (!MenuItemMode)
			{
				Rectangle rc = panel.GetBounds(DropDownElement);
				if (CustomMode)
					rc.Inflate(-1, -1);
				else
					rc.Inflate(-2, -2);
				ControlPaint.DrawFocusRectangle(g, rc, Color.Black, Color.White);
			}
		}

		#endregion

		#region Events

		internal override void OnHotChanged()
		{
			// A menu item takes its hot state from the drop-down element, which the popup sets when
			// the item is highlighted.
			if (MenuItemMode)
				IsHot = DropDownElement.IsHot;
		}

		public override void OnGotFocus(EventArgs e)
		{
			HighlightOnFocusMovement(true);
			base.OnGotFocus(e);
			C1InputPanel panel = HostControl as C1InputPanel;
			// While the panel has a focus change pending, the GotFocus event is not raised.
			if (panel == null || !panel.PendingFocus)
				InputComponent.RaiseGotFocus();
		}

		public override void OnLostFocus(EventArgs e)
		{
			HighlightOnFocusMovement(false);
			InputComponent.RaiseLostFocus();
		}

		/// <summary>
		/// A focused menu on the panel looks hot, like a focused button; losing focus clears that
		/// unless the pointer is still over it or the menu is open.
		/// </summary>
		protected virtual void HighlightOnFocusMovement(bool gotFocus)
		{
			if (!MenuItemMode && !IsDroppedDown)
				DropDownElement.IsHot = gotFocus || InputUtil.IsElementHot(DropDownElement);
		}

		public override bool IsInputKey(Keys keyData)
		{
			// Enter and Alt+Down open the menu, so they must reach OnKeyDown.
			if (keyData == Keys.Return || keyData == (Keys.Down | Keys.Alt))
				return true;
			return base.IsInputKey(keyData);
		}

		public override void OnKeyDown(KeyEventArgs e)
		{
			InputComponent.RaiseKeyDown(e);
			if (!e.Handled)
				ProcessKeyDown(e);
		}

		public override void OnKeyUp(KeyEventArgs e)
		{
			InputComponent.RaiseKeyUp(e);
			if (!e.Handled)
				ProcessKeyUp(e);
		}

		public override void OnKeyPress(KeyPressEventArgs e)
		{
			InputComponent.RaiseKeyPress(e);
		}

		/// <summary>
		/// Space, Enter, F4 and Alt+Down open the menu.
		/// </summary>
		protected virtual void ProcessKeyDown(KeyEventArgs e)
		{
			if (e.KeyData == Keys.Space || e.KeyData == Keys.Return || e.KeyData == Keys.F4 ||
				(e.KeyCode == Keys.Down && e.Modifiers == Keys.Alt))
			{
				DropDownElement.PerformClick();
				e.Handled = true;
			}
		}

		protected virtual void ProcessKeyUp(KeyEventArgs e)
		{
		}

		internal override bool WantsMnemonic(char charCode)
		{
			return IsVisible && IsEnabled && Control.IsMnemonic(charCode, Text);
		}

		internal override bool ProcessMnemonic(char charCode)
		{
			FocusIfAvailable(true);
			DropDownElement.PerformClick();
			return true;
		}

		#endregion
	}
}
