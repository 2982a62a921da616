/*
 * Builds and styles a button element for an input panel and switches it to a menu-item layout when
 * it is hosted in a menu. Initialize nests an image cell and a text cell inside a button element.
 * The first ApplyStyleSet or ApplyTheme call that finds the button hosted in a menu rebuilds those
 * cells into a dock panel with an arrow cell and sets MenuItemMode. The image, index, key, size,
 * alignment and scaling setters reapply the theme, and that step resolves InnerImage. UpdateStyle
 * picks brushes and colors per style name from the pressed, toggled, hot and enabled state. The
 * key, mnemonic and focus handlers drive the pressed state and clicks, and forward events to the
 * owning component.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel.Design.Serialization;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
	#region ** IImageHolder

	/// <summary>
	/// Image layout settings read by the image element; XInputButton reports fixed defaults for
	/// them in menu mode.
	/// </summary>
	internal interface IImageHolder
	{
		Size ImageSize { get;}
		InputImageAlignment ImageAlign { get;}
		InputImageScaling ImageScaling { get;}
	}

	#endregion

	/// <summary>
	/// Represents XInputButton.
	/// </summary>
	[CLSCompliant(false)]
	internal class XInputButton : XInputElement, IImageHolder
	{
		#region ** fields

		/// <summary>
		/// Holds the pressed, hot and check-on-click state and serves as ContentElement; its
		/// children are replaced when menu mode starts.
		/// </summary>
		private InputButtonElement ieButton;

		private RowPanel cellImage;
		private ButtonImageElement teImage;
		private TextElement teText;
		private RowPanel cellText;

		// for menu items
		private DockPanel panelMenuItem;
		/// <summary>
		/// Stays null, like panelMenuItem, until CreateMenuChildren runs, so it is only used in
		/// menu mode.
		/// </summary>
		private RowPanel cellArrow;

		private Size size = InputUtil.NotSetSize;
		private InputImageAlignment imageAlign = InputImageAlignment.MiddleCenter;
		private InputImageScaling imageScaling = InputImageScaling.Scale;
		/// <summary>
		/// The image index and image key are exclusive: a non-negative index clears the key, and a
		/// non-empty key resets the index to -1.
		/// </summary>
		private int imageIndex = -1;
		private string imageKey = string.Empty;
		private Image image = null;

		#endregion
		
		#region ** ctor

		internal XInputButton(InputButton inputButton) : base(inputButton)
		{		}

		/// <summary>
		/// Builds the tree ieButton → cellImage → teImage and ieButton → cellText → teText, then
		/// adds ieButton to this element.
		/// </summary>
		protected override void Initialize()
		{
			base.Initialize();

			AutoEllipsis = true;

			// create children

			this.ieButton = new InputButtonElement(this);

			this.cellImage   = new RowPanel();

			this.teImage = new ButtonImageElement(this, false);

			this.cellText = new RowPanel();

			this.teText = new InputTextElement(this);
			this.teText.Text = String.Empty;

			this.ieButton.Children.Add(this.cellImage);
			this.ieButton.Children.Add(this.cellText);

			this.cellImage.Children.Add(this.teImage);
			this.cellText.Children.Add(this.teText);

			this.Children.Add(this.ieButton);
		}

		/// <summary>
		/// Replaces the two direct cells of ieButton with a dock panel that puts the image on the
		/// left, the arrow on the right and the text in the middle.
		/// </summary>
		private void CreateMenuChildren()
		{
			// create children for menu item

			panelMenuItem   = new DockPanel();
			cellArrow       = new RowPanel();

			this.ieButton.Children.Clear();
			this.ieButton.Children.Add(panelMenuItem);
			panelMenuItem.AddChild(cellImage, DockStyle.Left);
			panelMenuItem.AddChild(cellArrow, DockStyle.Right);
			panelMenuItem.AddChild(cellText,  DockStyle.Fill);

			// A checked toggle moves its pressed look onto the image cell, so the whole item is
			// not drawn pushed and only the check box shows the state.
			if (this.ieButton.CheckOnClick && this.ieButton.Pressed)
				this.cellImage.IsPressed = true;
			
			this.ieButton.IsPressed = false;
			this.Focusable = false;
		}

		#endregion	
		
		#region ** IImageHolder

		/// <summary>
		/// In menu mode the image holder reports an unset size, centered alignment and Scale
		/// scaling, whatever the properties say.
		/// </summary>
		Size IImageHolder.ImageSize
		{
			get { return this.MenuItemMode ? InputUtil.NotSetSize : this.ImageSize;}
		}

		InputImageAlignment IImageHolder.ImageAlign
		{
			get { return this.MenuItemMode ? InputImageAlignment.MiddleCenter : this.ImageAlign;}
		}
		
		InputImageScaling IImageHolder.ImageScaling
		{
			get { return this.MenuItemMode ? InputImageScaling.Scale : this.ImageScaling;}
		}

		#endregion
		
		#region ** data properties

		internal InputButton InputButton
		{
			get { return (InputButton)this.InputComponent;}
		}

		internal InputButtonElement ButtonElement
		{
			get { return this.ieButton;}
		}

		internal RowPanel ImageCell
		{
			get { return this.cellImage; }
		}

		internal String Text
		{
			get { return this.teText.Text; }
			set { this.teText.Text = value; }
		}

		internal Image InnerImage
		{
			get { return this.teImage.Image; }
			set { this.teImage.Image = value; }
		}

		/// <summary>
		/// Gets or sets the image from ImageList.
		/// </summary>
		internal Image Image
		{
			get	{ return this.image;}
			set
			{
				// Only a change of reference reapplies the theme; assigning the same image does
				// nothing.
				if (this.image != value)
				{
					this.image = value;
					this.ReapplyTheme();
				}
			}
		}

		/// <summary>
		/// Gets or sets the image index from ImageList.
		/// </summary>
		internal Int32 ImageIndex
		{
			get	{ return this.imageIndex;}
			set
			{
				if (value != this.imageIndex)
				{	
					// Example: setting ImageIndex to 3 while the key is set clears the key;
					// setting -1 leaves the key unchanged.
					if ( value >= 0 )
						this.imageKey = String.Empty;

					this.imageIndex = value;
					this.ReapplyTheme();
				}
			}
		}
		
		/// <summary>
		/// Gets or sets the image key from ImageList.
		/// </summary>
		internal String ImageKey
		{
			get	{ return this.imageKey;}
			set
			{
				if (value != this.imageKey )
				{
					if ( value.Length > 0 )
						this.imageIndex = -1;
					
					this.imageKey = value;
					this.ReapplyTheme();
				}
			}
		}

		/// <summary>
		/// Gets or sets the image size.
		/// </summary>
		internal Size ImageSize
		{
			get { return this.size; }
			set
			{
				// Width and height are compared separately, so a change in either one reapplies
				// the theme.
				if ((this.size.Width != value.Width) || (this.size.Height != value.Height))
				{
					this.size = value;
					this.ReapplyTheme();
				}
			}
		}

		/// <summary>
		/// Gets or sets the image alignment.
		/// </summary>
		internal InputImageAlignment ImageAlign
		{
			get { return this.imageAlign; }	set
			{
				if (this.imageAlign != value)
				{
					this.imageAlign = value;
					this.ReapplyTheme();
				}
			}
		}

		/// <summary>
		/// Gets or sets the image scaling.
		/// </summary>
		internal InputImageScaling ImageScaling
		{
			get { return this.imageScaling; }
			set
			{
				if (this.imageScaling != value)
				{
					this.imageScaling = value;
					this.ReapplyTheme();
				}
			}
		}

		internal bool CheckOnClick
		{
			get { return this.ieButton.CheckOnClick; }
			set	{ this.ieButton.CheckOnClick = value;}
		}

		internal bool Pressed
		{
			get { return this.ieButton.Pressed; }
			set	{ this.ieButton.Pressed = value;}
		}

		internal override Int32 ElementHeight
		{
			// -1 signals that the height is automatic rather than fixed; ElementWidth uses the
			// same convention.
			get { return this.ieButton.AutoHeight ? -1 : this.ieButton.Height;}
			set { this.ieButton.Height = value;}
		}

		internal override Int32 ElementWidth
		{
			get { return this.ieButton.AutoWidth ? -1 : this.ieButton.Width;}
			set { this.ieButton.Width = value;}
		}

		internal override C1.Framework.Element ContentElement
		{
			get { return this.ieButton;}
		}

		#endregion
		
		#region ** overides

		/// <summary>
		/// Returns true when the style name is one this button handles and false otherwise. The
		/// checks run in priority order: a transient press beats a checked toggle, which beats hot,
		/// which beats the plain enabled or disabled look.
		/// </summary>
		protected override bool UpdateStyle(DynamicStyle ds, C1.Framework.Element te)
		{
			InputButtonElement iel = this.ieButton;
			InputStyle s = ((XStyleSet)ds.Owner).InputStyle;
			StyleColorSet c = s.ColorSet;
			switch (ds.Name)
			{
				case "ButtonInner":
				{
					ds.Border = new C1.Framework.Thickness(1, 1, 1, 1);

					if (iel.IsPressed)
					{
						ds.BorderBrush = c.GetBrush(StyleColor.ButtonPressedBorder);
						ds.BackBrushProvider = s.BrushSet.GetBrushProvider(StyleBrush.ButtonPressed);
					}
					else if (iel.CheckOnClick && iel.Pressed)
					{
						// A checked toggle under the mouse shows the pressed look instead of the
						// toggled one.
						if (iel.IsHot)
						{
							ds.BorderBrush = c.GetBrush(StyleColor.ButtonPressedBorder);
							ds.BackBrushProvider = s.BrushSet.GetBrushProvider(StyleBrush.ButtonPressed);
						}
						else
						{
							// A disabled checked toggle keeps the toggled background but gets the
							// disabled border.
							ds.BorderBrush = c.GetBrush(this.IsEnabled ? StyleColor.ButtonToggledBorder : StyleColor.ButtonDisabledBorder);
							ds.BackBrushProvider = s.BrushSet.GetBrushProvider(StyleBrush.ButtonToggled);
						}
					}
					else if (iel.IsHot)
					{
						ds.BorderBrush = c.GetBrush(StyleColor.ButtonHotBorder);
						ds.BackBrushProvider = s.BrushSet.GetBrushProvider(StyleBrush.ButtonHot);
					}
					else
					{
						if (this.IsEnabled)
						{
							ds.BorderBrush = c.GetBrush(StyleColor.ButtonBorder);
							ds.BackBrushProvider = s.BrushSet.GetBrushProvider(StyleBrush.Button);
						}
						else
						{
							ds.BorderBrush = c.GetBrush(StyleColor.ButtonDisabledBorder);
							ds.BackBrushProvider = s.BrushSet.GetBrushProvider(StyleBrush.ButtonDisabled);
						}
					}

					break;
				}
				case "MenuItem":
				{
					if (iel.IsHot)
						ds.BackBrushProvider = s.BrushSet.GetBrushProvider(StyleBrush.MenuHot);

					break;
				}
				case "NormalText":
				{
					if (iel.IsPressed)
						ds.ForeColor = this.InputComponent.Style.GetForeColor(c[StyleColor.ButtonPressedText]);
					else if (iel.CheckOnClick && iel.Pressed)
					{
						if (iel.IsHot)
							ds.ForeColor = this.InputComponent.Style.GetForeColor(c[StyleColor.ButtonPressedText]);
						else if (this.IsEnabled)
							ds.ForeColor = this.InputComponent.Style.GetForeColor(c[StyleColor.ButtonToggledText]);
						else
							ds.ForeColor = c[StyleColor.ButtonDisabledText];
					}
					else if (iel.IsHot)
						ds.ForeColor = this.InputComponent.Style.GetForeColor(c[StyleColor.ButtonHotText]);
					else
					{
						if (this.IsEnabled)
							ds.ForeColor = this.InputComponent.Style.GetForeColor(c[StyleColor.ButtonText]);
						else
							ds.ForeColor = c[StyleColor.ButtonDisabledText];
					}

					break;
				}
				case "MenuText":
				{
					if (!this.IsEnabled)
						ds.ForeColor = c[StyleColor.MenuDisabledText];
					else if (iel.IsHot)
						ds.ForeColor = this.InputComponent.Style.GetForeColor(c[StyleColor.MenuHotText]);
					else
						ds.ForeColor = this.InputComponent.Style.GetForeColor(c[StyleColor.MenuText]);
					
					break;
				}
				case "MenuToggleImageCell":
				{
					// Applies while the item is checked or being pressed. The check-mark glyph is
					// drawn only when there is no image; otherwise the image stays visible inside
					// the bordered check box.
					if (iel.CheckOnClick && (iel.Pressed || iel.IsPressed))
					{
						if (this.InnerImage == null)
							ds.BackImage = s.GlyphSet.GetColored(StyleGlyph.MenuCheckMark, c[StyleColor.MenuCheckMark], false);
						
						ds.Border = new Thickness(1);
						ds.BorderBrush = c.GetBrush(StyleColor.MenuCheckBoxBorder);
						ds.BackBrushProvider = s.BrushSet.GetBrushProvider(StyleBrush.MenuCheckBox);
					}

					break;
				}
				default: return false;
			}

			return true;
		}

		internal override void ApplyStyleSet(XStyleSet xss)
		{
			// Entering custom mode once clears any transient press carried over from theme mode.
			if (!CustomMode)
			{
				CustomMode = true;
				this.ieButton.IsPressed = false;
			}

			UpdateHW();
			
			InputStyle s = xss.InputStyle;
			// Resolves the displayed image from Image, ImageIndex and ImageKey before any layout
			// that depends on it.
			this.InnerImage = this.GetInnerImage(this.Image, this.ImageIndex, this.ImageKey);
			CustomStyle cs = this.InputComponent.Style;

			if (this.IsHostedInMenu)
			{
				// Menu children must be created before styles are assigned, because panelMenuItem
				// and cellArrow do not exist until then.
				if (!this.MenuItemMode)
				{
					this.CreateMenuChildren();
					this.MenuItemMode = true;
				}
				
				this.InnerImage = InputUtil.ScaleImageTo16x16(this.InnerImage);

				this.Style = xss[XCoreStyles.SpreadContents];
				this.ieButton.Style = xss[XMenuStyles.MenuItem];
				this.panelMenuItem.Style = xss[XCoreStyles.SpreadContents];

				this.cellImage.Style = xss[XMenuStyles.MenuToggleImageCell];
				// The image cell is the zoomed 16×16 area grown by its style, so it matches the
				// scaled image.
				this.cellImage.Size = this.cellImage.Style.Inflate(xss.ZoomSize(16, 16));

				this.cellText.Style  = xss[XMenuStyles.MenuLabelCell];
				this.cellArrow.Style = xss[XMenuStyles.SubmenuArrowCell];
				this.cellArrow.Size = this.cellArrow.Style.Inflate(xss.ZoomSize(s.GlyphSet.GetSize(StyleGlyph.SubmenuArrow)));

				this.teText.Style = cs.GetTextStyle(xss[XCoreStyles.MenuText], false);
			}
			else
			{
				this.Style = cs.GetElementStyle(this, xss[XCoreStyles.SpreadContents]);
				this.ieButton.Style = xss[XElementStyles.ButtonInner];
				this.cellImage.Style = xss[XCoreStyles.ImageCell];
				this.cellText.Style = xss[XCoreStyles.TextCell];
				this.teText.Style = cs.GetTextStyle(xss[XCoreStyles.NormalText], false);
			}

			this.teImage.ApplyStyleSet(xss);
		}

		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			if (CustomMode)
			{
				CustomMode = false;
				// Leaving custom mode restores the pressed look from the toggled state, except in
				// menus, where the image cell shows the check.
				this.ieButton.IsPressed = this.ieButton.Pressed && !this.IsHostedInMenu;
			}

			UpdateHW();
			
			this.InnerImage = this.GetInnerImage(this.Image, this.ImageIndex, this.ImageKey);
			CustomStyle cs = this.InputComponent.Style;

			this.Style = cs.CustomizeStyle(tss[CoreStyles.OuterElement]);

			if (this.IsHostedInMenu)
			{
				if (!this.MenuItemMode)
				{
					this.CreateMenuChildren();
					this.MenuItemMode = true;
				}

				this.ieButton.Style = tss[MenuStyles.ItemInner];
				this.panelMenuItem.Style = tss[CoreStyles.OuterElement];

				Style s = tss[MenuStyles.ItemImageCell];

				// A toggle item picks its image-cell style from whether it has an image and,
				// without one, from its reading direction.
				if (this.CheckOnClick)
				{
					if (this.InnerImage != null)
						s = tss[MenuStyles.ToggleButtonImageCell];
					else if (!this.RightToLeft)
						s = tss[MenuStyles.ToggleButtonNoImageCell];
					else	
						s = tss[MenuStyles.ToggleButtonRtlNoImageCell];
				}

				// The cell is sized from the chosen style's back image, zoomed.
				this.cellImage.Size = tss.ZoomSize(s.BackImage.Size);
				this.cellImage.Style = s;
				
				this.cellText.Style = tss[MenuStyles.ItemTextCell];
				this.teText.Style = cs.CustomizeStyle(tss[CoreStyles.InnerText]);
				
				// The arrow cell width comes from the style's padding, and its height is a zoomed
				// 24.
				this.cellArrow.Size = new Size(tss[MenuStyles.ItemArrowCell].Padding.Width, tss.Zoom(24));
				this.InnerImage = InputUtil.ScaleImageTo16x16(this.InnerImage);
			}
			else
			{
				UpdatePadding();

				this.ieButton.Style = tss[CoreStyles.ButtonInner];
				this.cellImage.Style = tss[CoreStyles.ButtonImageCell];
				this.cellText.Style = tss[CoreStyles.ButtonTextCell];
				this.teText.Style = cs.CustomizeTextStyle(tss, this, false);
			}
			
			this.teImage.ApplyTheme(tss);
		}

		internal override void DrawFocusRectangle(Graphics g, C1InputPanel panel)
		{
			if (!this.MenuItemMode)
			{
				Rectangle rc = panel.GetBounds(this.ieButton);
				// Draws 2 pixels inside the button bounds; menu items get no focus rectangle.
				rc.Inflate(-2, -2);
				ControlPaint.DrawFocusRectangle(g, rc, Color.Black, Color.White);
			}
		}

		internal override void OnHotChanged()
		{
			if (this.MenuItemMode)
				this.IsHot = this.ieButton.IsHot;
		}

		protected override void OnStateChanged(Element.ElementFlags oldFlags)
		{
			if (this.MenuItemMode && !this.InputComponent.Initializing)
			{
				// XOR is true only when the Hot flag differs between the old and current flags, so
				// the image cell is updated only on a real change.
				if (this.IsHot ^ ((oldFlags & Element.ElementFlags.Hot) == Element.ElementFlags.Hot))
				{
					this.cellImage.SetFlags(Element.ElementFlags.Hot, this.IsHot, false);
				}
			}
		}

		#endregion

		#region ** events

		internal override void OnClick()
		{
			InputButton btn = this.InputButton;

			if (!this.MenuItemMode)
			{
				// Outside menus, a button whose DialogResult is set passes it to the hosting form
				// before the click event is raised.
				if ((btn.DialogResult != DialogResult.None) && (btn.InputPanel != null))
				{
					Form f = btn.InputPanel.FindForm();
					if (f != null)
						f.DialogResult = btn.DialogResult;
				}
			}

			base.OnClick();
			btn.RaiseClick(true);
		}

		public override void OnGotFocus(EventArgs e)
		{
			// Outside menus, keyboard focus shows the hot look.
			if (!this.MenuItemMode)
				this.ieButton.IsHot = true;

			base.OnGotFocus(e);

			C1InputPanel panel = this.HostControl as C1InputPanel;
			// GotFocus is not raised while the host panel reports PendingFocus.
			if (panel == null || !panel.PendingFocus)
				this.InputComponent.RaiseGotFocus();
		}

		public override void OnLostFocus(EventArgs e)
		{
			if (!this.MenuItemMode)
			{
				this.ieButton.IsHot = false;

				// Outside custom mode, a toggle keeps IsPressed because it mirrors its checked
				// state; other buttons release the press on focus loss.
				if (!this.CheckOnClick || this.CustomMode)
					this.ieButton.IsPressed = false;
			}

			this.InputComponent.RaiseLostFocus();
		}

		public override bool IsInputKey(Keys keyData)
		{
			switch (keyData)
			{
				// return to OnKeyDown
				case Keys.Return:
					return true;
				case Keys.Escape:
				case (Keys.Shift | Keys.Escape):
				{
					if (!this.MenuItemMode && this.ieButton.IsPressed)
						return true;
					break;
				}
			}

			return base.IsInputKey(keyData);
		}

		public override void OnKeyDown(KeyEventArgs e)
		{
			this.InputComponent.RaiseKeyDown(e);

			if (!e.Handled)
			{
				// Return clicks at once. Space with no modifier or with Shift clicks a menu item
				// at once, but only presses a normal button and waits for the key-up.
				if (e.KeyData == Keys.Return)
				{
					this.ieButton.PerformClick();
					e.Handled = true;
					return;
				}
				else if (e.KeyCode == Keys.Space)
				{
					if ((e.Modifiers == Keys.None) || (e.Modifiers == Keys.Shift))
					{
						if (this.MenuItemMode)
							this.ieButton.PerformClick();
						else
							this.ieButton.IsPressed = true;

						e.Handled = true;
					}
				}
			}
		}

		public override void OnKeyUp(KeyEventArgs e)
		{
			this.InputComponent.RaiseKeyUp(e);

			if (!e.Handled && !this.MenuItemMode && this.ieButton.IsPressed)
			{
				if ((e.Modifiers == Keys.None) || (e.Modifiers == Keys.Shift))
				{
					// Releasing Space finishes the press with a click; Escape cancels it without
					// clicking.
					if (e.KeyCode == Keys.Space)
					{
						this.ieButton.PerformClick();

						// In custom mode the press is cleared by hand after the click.
						if (this.CustomMode)
							this.ieButton.IsPressed = false;

						e.Handled = true;
						return;
					}
					else if (e.KeyCode == Keys.Escape)
					{
						this.ieButton.IsPressed = false;
						e.Handled = true;
						return;
					}
				}
			}
		}

		public override void OnKeyPress(KeyPressEventArgs e)
		{
			this.InputComponent.RaiseKeyPress(e);
		}

		internal override bool WantsMnemonic(char charCode)
		{
			// True only when the button is visible and enabled and its text marks charCode as its
			// mnemonic character.
			return base.IsVisible && this.IsEnabled && System.Windows.Forms.Control.IsMnemonic(charCode, this.Text);
		}

		internal override bool ProcessMnemonic(char charCode)
		{
			// Moves focus to the button before clicking and always reports the mnemonic as
			// handled.
			this.FocusIfAvailable(true);
			this.ieButton.PerformClick();
			return true;
		}

		#endregion
	}
}
