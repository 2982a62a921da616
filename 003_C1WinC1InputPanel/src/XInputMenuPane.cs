/*
 * Lays out a menu popup as a scrollable stack of item elements with previous and next scroll
 * buttons and an optional resize grip, styled from a custom style set or a theme.
 * MenuScrollablePanel extends the stack panel in two ways. When the scroll buttons first appear,
 * it shifts the scroll position so the hot item stays visible. After each layout it re-arms any
 * scroll button still under the pointer, so repeat scrolling continues.
 */
using System;
using C1.Framework;
using C1.Util.Localization;
using C1.Win.C1InputPanel.Localization;
using System.Windows.Forms;
using System.Drawing;
using C1.Win.C1InputPanel;
using System.Drawing.Drawing2D;

namespace C1.Win.C1InputPanel
{
	//----------------------------------------------------------------------------
	// Menu popup pane (vertical)
	internal class XInputMenuPane : XInputDropDownPane
	{
		MenuScrollablePanel _stackPanel;
		RowPanel _prevArrowPanel;
		RowPanel _nextArrowPanel;
		ColumnPanel _itemPanel;

		MenuGripPanel _gripPanel;
		RowPanel _gripHandle;

		int _minHeight;
		int _maxHeight;

		bool _gripOnTop;

		internal XInputMenuPane(XInputMenu ownerMenu)
			: base(ownerMenu)
		{
			// Scroll buttons are not forced and appear only when the items overflow; the step and
			// timing values configure the panel's repeat scrolling.
			_stackPanel = new MenuScrollablePanel(ownerMenu);
			_stackPanel.ForceScrollButtons = false;
			_stackPanel.ScrollStep = 5;
			_stackPanel.ScrollDelay = 200;
			_stackPanel.ScrollInterval = 50;
			_stackPanel.ScrollDelayHover = 200;

			_itemPanel = new ColumnPanel();

			_gripPanel = new MenuGripPanel(this);
			_gripHandle = new RowPanel();

			_prevArrowPanel = new RowPanel();
			_nextArrowPanel = new RowPanel();
			// The default button contents are replaced by arrow cells whose styles draw the
			// glyphs.
			_stackPanel.ButtonPrevious.Children.Clear();
			_stackPanel.ButtonPrevious.Children.Add(_prevArrowPanel);
			_stackPanel.ButtonNext.Children.Clear();
			_stackPanel.ButtonNext.Children.Add(_nextArrowPanel);

			// stack panel
			this.Children.Add(_stackPanel);
			_stackPanel.ContentElement = _itemPanel;

			// grip panel
			this.Children.Add(_gripPanel);
			_gripPanel.Children.Add(_gripHandle);
		}

		internal XInputMenu Menu
		{
			get { return (XInputMenu)OwnerDropDown; }
		}

		internal ElementList Items
		{
			get { return _itemPanel.Children; }
		}

		internal int MinHeight
		{
			get { return _minHeight; }
			set { _minHeight = value; }
		}

		internal int MaxHeight
		{
			get { return _maxHeight; }
			set { _maxHeight = value; }
		}

		internal MenuScrollablePanel StackPanel
		{
			get { return _stackPanel; }
		}

		internal ScrollablePanel ScrollablePanel
		{
			get { return _stackPanel.ScrollablePanel; }
		}

		internal ColumnPanel ItemPanel
		{
			get { return _itemPanel; }
		}

		internal MenuGripPanel GripPanel
		{
			get { return _gripPanel; }
		}

		internal bool GripOnTop
		{
			get { return _gripOnTop; }
			set
			{
				if (_gripOnTop != value)
				{
					// Children are reordered so the grip sits above or below the stack, then
					// restyled at once because top and bottom grips use different styles.
					this.Children.Clear();
					_gripOnTop = value;

					if (value)
					{
						this.Children.Add(_gripPanel);
						this.Children.Add(_stackPanel);
					}
					else
					{
						this.Children.Add(_stackPanel);
						this.Children.Add(_gripPanel);
					}

					ReapplyTheme();
				}
			}
		}

		internal override ElementList GetElements()
		{
			return this.Items;
		}

		// #47018 - extracted helper method so we can use the latest API
		protected override bool UpdateStyle(DynamicStyle ds, Element e)
		{
			InputStyle inputStyle = ((XStyleSet)ds.Owner).InputStyle;
			StyleColorSet colorSet = inputStyle.ColorSet;

			switch (ds.Name)
			{
				// Hot scroll buttons get a hot border and background; idle ones get only the plain
				// border.
				case "StackScrollButton":
					ds.Border = new Thickness(1, 1, 1, 1);

					if (e.IsHot)
					{
						ds.BorderBrush = colorSet.GetBrush(StyleColor.ButtonBoxHotBorder);
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonHot);
					}
					else
					{
						ds.BorderBrush = colorSet.GetBrush(StyleColor.ButtonBoxBorder);
					}

					return true;

				case "StackScrollArrowVPrev":
					// Each arrow glyph takes the selected menu color while its own button is hot.
					ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.SmallArrowUp,
						colorSet[(_stackPanel.ButtonPrevious.IsHot ? StyleColor.MenuFontSelected : StyleColor.MenuFont)], false);
					return true;

				case "StackScrollArrowVNext":
					ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.SmallArrowDown,
						colorSet[(_stackPanel.ButtonNext.IsHot ? StyleColor.MenuFontSelected : StyleColor.MenuFont)], false);
					return true;

				case "ComboGripHandle":
					ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.PopupResizeGripper,
						inputStyle.ColorSet[StyleColor.MenuResizeGripper], ds.RightToLeft);
					return true;

				default:
					return false;
			}
		}

		internal override void ApplyStyleSet(XStyleSet xss)
		{
			InputStyle inputStyle = xss.InputStyle;

			this.Style = xss[XDropDownStyles.Panel];

			_stackPanel.Style = xss[XMenuStyles.ScrollableStack];
			_itemPanel.Style = xss[XDropDownStyles.Panel];
			// Items are restyled here, not in the base; children that are not XInputElement are
			// skipped.
			foreach (Element item in this.Items)
			{
				XInputElement xe = item as XInputElement;
				if (xe != null)
					xe.ApplyStyleSet(xss);
			}

			Style xssStackScrollButton = xss[XMenuStyles.StackScrollButton];
			_stackPanel.ButtonPrevious.Style = xssStackScrollButton;
			_stackPanel.ButtonNext.Style = xssStackScrollButton;
			_stackPanel.ButtonSize = xss.Zoom(inputStyle.ConstSet[StyleConst.StackScrollButtonHeight]);

			_prevArrowPanel.Style = xss[XMenuStyles.StackScrollArrowVPrev];
			_prevArrowPanel.Size = _prevArrowPanel.Style.Inflate(xss.ZoomSize(inputStyle.GlyphSet.GetSize(StyleGlyph.SmallArrowUp)));
			_nextArrowPanel.Style = xss[XMenuStyles.StackScrollArrowVNext];
			_nextArrowPanel.Size = _nextArrowPanel.Style.Inflate(xss.ZoomSize(inputStyle.GlyphSet.GetSize(StyleGlyph.SmallArrowDown)));

			if (!this.OwnerDropDown.GripHandleVisible)
			{
				_gripPanel.Visible = false;
				return;
			}

			_gripPanel.Style = _gripOnTop ? xss[XDropDownStyles.ComboGripTopPanel] : xss[XDropDownStyles.ComboGripPanel];
			_gripPanel.Height = xss.Zoom(inputStyle.ConstSet[StyleConst.GripPanelHeight]);
			_gripHandle.Style = xss[XDropDownStyles.ComboGripHandle];
			_gripHandle.Size = xss.ZoomSize(inputStyle.GlyphSet.GetSize(StyleGlyph.PopupResizeGripper));
			_gripPanel.Visible = true;
		}

		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			Style s = tss[MenuStyles.Pane].Clone();
			C1InputPanel ctl = tss.InputPanel;
			if (ctl != null)
				s.Font = ctl.Font;
			this.Style = s;

			_stackPanel.Style = tss[MenuStyles.ScrollableStackV];
			_itemPanel.Style = tss[MenuStyles.Pane];
			foreach (Element item in this.Items)
			{
				XInputElement xe = item as XInputElement;
				if (xe != null)
					xe.ApplyTheme(tss);
			}

			Style stackScrollButton = tss[MenuStyles.StackScrollButton];
			_stackPanel.ButtonPrevious.Style = stackScrollButton;
			_stackPanel.ButtonNext.Style = stackScrollButton;
			// The scroll button size is a fixed 12 zoomed pixels in theme mode.
			_stackPanel.ButtonSize = tss.Zoom(12);

			Style stackScrollArrowVPrev = tss[MenuStyles.StackScrollArrowVPrev];
			_prevArrowPanel.Style = stackScrollArrowVPrev;
			_prevArrowPanel.Size = stackScrollArrowVPrev.Inflate(tss.ZoomSize(stackScrollArrowVPrev.BackImage.Size));

			Style stackScrollArrowVNext = tss[MenuStyles.StackScrollArrowVNext];
			_nextArrowPanel.Style = stackScrollArrowVNext;
			_nextArrowPanel.Size = stackScrollArrowVNext.Inflate(tss.ZoomSize(stackScrollArrowVNext.BackImage.Size));

			if (!this.OwnerDropDown.GripHandleVisible)
			{
				_gripPanel.Visible = false;
				return;
			}

			_gripPanel.Style = _gripOnTop ? tss[MenuStyles.MenuGripTopPanel] : tss[MenuStyles.MenuGripPanel];
			_gripPanel.Height = tss.Zoom(_gripPanel.Style.BackImage.Height);
			_gripHandle.Style = tss[MenuStyles.MenuGripHandle];
			_gripHandle.Size = tss.ZoomSize(_gripHandle.Style.BackImage.Size);
			_gripPanel.Visible = true;
		}
	}

	//----------------------------------------------------------------------------
	// Menu popup's stack panel
	internal class MenuScrollablePanel : ScrollableStackPanel
	{
		XInputMenu _owner;
		/// <summary>
		/// Element to keep visible. SetHotElement sets it and the next Layout uses it once, then
		/// clears it.
		/// </summary>
		Element _hotElement;

		internal MenuScrollablePanel(XInputMenu owner)
		{
			_owner = owner;
		}

		internal void SetHotElement(Element hotElement)
		{
			_hotElement = hotElement;
		}

		public override void Layout(Graphics g)
		{
			XView xv = null;
			if (_owner.PopupForm != null)
				xv = _owner.PopupForm.XView;

			// Button visibility and hot state are captured before the base layout so their changes
			// can be detected afterward.
			bool oldForceScroll = this.ButtonPrevious.Visible;
			bool wasHot = (this.ButtonPrevious.IsHot || this.ButtonNext.IsHot);

			base.Layout(g);

			if (_hotElement != null && xv != null)
			{
				// Buttons that have just appeared cover ButtonSize of content at the top. If the
				// hot element fits between the two buttons, the scroll position moves back by
				// ButtonSize. Example: panel 200 high with 12 px buttons leaves 176, so a 20 px
				// item triggers the shift.
				if (!oldForceScroll && this.ButtonPrevious.Visible && this.ButtonNext.Visible)
				{
					int hotElementHeight = _hotElement.Height;
					int panelHeight = this.Height - this.ButtonSize * 2;
					if (hotElementHeight <= panelHeight)
					{
						Point pt = this.ScrollablePanel.ScrollPosition;
						pt.Y -= this.ButtonSize;
						this.ScrollablePanel.ScrollPosition = pt;
					}
				}
				_hotElement = null;
			}

			// Layout can reset button states, so any visible button still under the cursor is
			// marked hot and pressed again.
			if (wasHot && xv != null)
			{
				Point ptCursor = xv.PointToClient(Control.MousePosition);

				CheckRepeatButton(xv, this.ButtonPrevious, ptCursor);
				CheckRepeatButton(xv, this.ButtonNext, ptCursor);
			}
		}

		static void CheckRepeatButton(XView xv, RepeatButtonElement b, Point ptCursor)
		{
			if (b.Visible)
			{
				Rectangle rc = xv.GetBounds(b);
				if (rc.Contains(ptCursor))
				{
					b.IsHot = true;
					b.IsPressed = true;
				}
			}
		}
	}
}
