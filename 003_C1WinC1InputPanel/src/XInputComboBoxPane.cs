/*
 * Builds the combo box popup content: a vertically scrolling column of option elements plus an
 * optional resize grip, styled from a custom style set or a theme. XInputDropDownPane, the shared
 * base, forwards style application and disposal to every element that GetElements returns, and
 * ReapplyTheme picks the path from the panel's CustomStyle flag. ComboGripPanel resizes the popup
 * form, its XView and the scroll panel together while the grip is dragged. GripOnTop decides
 * whether the form grows upward or downward and in which order the pane's children are stacked.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using C1.Win.C1InputPanel;
using C1.Win.C1InputPanel.Localization;
using C1.Framework;
using C1.Util.Localization;

namespace C1.Win.C1InputPanel
{
	// Combo box popup
	internal class XInputComboBoxPane : XInputDropDownPane
	{
		/// <summary>
		/// Its content element is _itemPanel, whose children are the option and header elements.
		/// </summary>
		ScrollBarPanel _scrollBarPanel;
		ColumnPanel _itemPanel;

		ComboGripPanel _gripPanel;
		RowPanel _gripHandle;

		/// <summary>
		/// Lower bound on the popup height while the grip is dragged.
		/// </summary>
		int _minHeight;
		/// <summary>
		/// Set from outside; the next Layout clears it and scrolls the highlighted option into view
		/// once sizes are known.
		/// </summary>
		bool _firstLayout;
		bool _gripOnTop;

		/// <summary>
		/// Scaled copy of the theme's thumb gripper. This pane creates and disposes it; the
		/// unscaled theme image is never stored here.
		/// </summary>
		Image _origGripperNormal;

		ImageElement _elementArrowUp;
		ImageElement _elementArrowDown;

		internal XInputComboBoxPane(XInputComboBox comboBox)
			: base(comboBox)
		{
			_scrollBarPanel = new ScrollBarPanel();
			_elementArrowUp = new ImageElement();
			_elementArrowDown = new ImageElement();
			_itemPanel = new ColumnPanel();

			_gripPanel = new ComboGripPanel(this);
			_gripHandle = new RowPanel();

			_scrollBarPanel.ContentElement = _itemPanel;

			this.Children.Add(_scrollBarPanel);
			this.Children.Add(_gripPanel);
			_gripPanel.Children.Add(_gripHandle);

			ScrollBarElement scrollBar = _scrollBarPanel.ScrollBarVertical;
			scrollBar.LineUpButton.Children.Add(_elementArrowUp);
			scrollBar.LineDownButton.Children.Add(_elementArrowDown);

			// In theme mode the hot state of the scrollbar swaps its images; see
			// scrollBar_HotChanged.
			scrollBar.HotChanged += new EventHandler(scrollBar_HotChanged);
		}

		internal override void Dispose()
		{
			// The base disposes the items; the scaled gripper bitmap is released afterward.
			base.Dispose();

			if (_origGripperNormal != null)
			{
				_origGripperNormal.Dispose();
				_origGripperNormal = null;
			}
		}

		internal int MinHeight
		{
			get { return _minHeight; }
			set { _minHeight = value; }
		}

		internal bool GripOnTop
		{
			get { return _gripOnTop; }
			set
			{
				if (_gripOnTop != value)
				{
					// Children are re-added so the grip is first (above the list) or last (below
					// it). An open popup is restyled at once because the grip panel style depends
					// on its position.
					this.Children.Clear();
					_gripOnTop = value;

					if (value)
					{
						this.Children.Add(_gripPanel);
						this.Children.Add(_scrollBarPanel);
					}
					else
					{
						this.Children.Add(_scrollBarPanel);
						this.Children.Add(_gripPanel);
					}

					if (OwnerDropDown.IsDroppedDown)
					{
						OwnerDropDown.PopupForm.ApplyTheme();
					}
				}
			}
		}

		internal bool FirstLayout
		{
			get { return _firstLayout; }
			set { _firstLayout = value; }
		}

		internal override ElementList GetElements()
		{
			// The item list that XInputComboBox.RefreshOptions scans and the base pane styles and
			// disposes.
			return _itemPanel.Children;
		}

		internal ScrollBarPanel ScrollBarPanel
		{
			get { return _scrollBarPanel; }
		}

		internal ScrollablePanel ScrollablePanel
		{
			get { return _scrollBarPanel.ScrollablePanel; }
		}

		internal RowPanel GripPanel
		{
			get { return _gripPanel; }
		}

		// #47018 - extracted helper method so we can use the latest API
		protected override bool UpdateStyle(DynamicStyle ds, Element e)    
		{
			// Supplies custom-mode scrollbar and grip looks by style name. Disabled state has its
			// own colors; otherwise pressed wins over hot.
			InputStyle inputStyle = ((XStyleSet)ds.Owner).InputStyle;
			StyleColorSet colorSet = inputStyle.ColorSet;

			switch (ds.Name)
			{
				case "VScrollArrow":
					{
						// Both arrows share one style name, so the element's identity picks the up
						// or down glyph.
						StyleGlyph glyph = (e == _elementArrowUp ? StyleGlyph.ArrowUp : StyleGlyph.ArrowDown);
						if (e.IsEnabled)
							ds.BackImage = inputStyle.GlyphSet.GetColored(glyph, colorSet[StyleColor.ScrollBarArrow], ds.RightToLeft);
						else
							ds.BackImage = inputStyle.GlyphSet.GetColored(glyph, colorSet[StyleColor.ScrollBarArrowDisabled], ds.RightToLeft);
						return true;
					}

				case "VScrollBarButton":
					{
						StyleColor colorBorder;

						ds.Border = new Thickness(1);

						// update border color
						if (e.IsEnabled)
						{
							if (e.IsPressed)
							{
								colorBorder = StyleColor.ScrollBarButtonPressedBorder;
								ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ScrollBarButtonPressed);
							}
							else if (e.IsHot)
							{
								colorBorder = StyleColor.ScrollBarButtonHotBorder;
								ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ScrollBarButtonHot);
							}
							else
							{
								colorBorder = StyleColor.ScrollBarButtonBorder;
								ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ScrollBarButton);
							}
						}
						else
						{
							colorBorder = StyleColor.ScrollBarButtonDisabledBorder;
							ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ScrollBarButtonDisabled);
						}

						ds.BorderBrush = colorSet.GetBrush(colorBorder);
						return true;
					}

				case "VScrollBarThumb":
					{
						// A disabled thumb keeps its base style with no border or brush override.
						if (e.IsEnabled)
						{
							StyleColor colorBorder;

							ds.Border = new Thickness(1);

							// update border color
							if (e.IsPressed)
							{
								colorBorder = StyleColor.ScrollBarThumbPressedBorder;
								ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ScrollBarThumbPressed);
							}
							else if (e.IsHot)
							{
								colorBorder = StyleColor.ScrollBarThumbHotBorder;
								ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ScrollBarThumbHot);
							}
							else
							{
								colorBorder = StyleColor.ScrollBarThumbBorder;
								ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ScrollBarThumb);
							}

							ds.BorderBrush = colorSet.GetBrush(colorBorder);
						}
						return true;
					}

				case "VScrollBarPage":
					ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ScrollBarTrack);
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

			_scrollBarPanel.Style = xss[XDropDownStyles.Panel];
			_itemPanel.Style = xss[XDropDownStyles.Panel];

			ScrollBarElement scrollBar = _scrollBarPanel.ScrollBarVertical;
			// In custom mode the thumb is drawn by style brushes, so any gripper image is removed.
			scrollBar.ProportionalThumb = true;
			scrollBar.ZoomFactor = xss.FontZoomFactor;
			scrollBar.Style = xss[XDropDownStyles.VScrollBar];
			_elementArrowUp.Style = xss[XDropDownStyles.VScrollArrow];
			_elementArrowUp.Size = xss.ZoomSize(inputStyle.GlyphSet.GetSize(StyleGlyph.ArrowUp));
			_elementArrowDown.Style = xss[XDropDownStyles.VScrollArrow];
			_elementArrowDown.Size = xss.ZoomSize(inputStyle.GlyphSet.GetSize(StyleGlyph.ArrowDown));
			scrollBar.LineUpButton.Style = xss[XDropDownStyles.VScrollBarButton];
			scrollBar.LineDownButton.Style = xss[XDropDownStyles.VScrollBarButton];

			scrollBar.PageUpButton.Style = xss[XDropDownStyles.VScrollBarPage];
			scrollBar.PageDownButton.Style = xss[XDropDownStyles.VScrollBarPage];
			scrollBar.Thumb.Style = xss[XDropDownStyles.VScrollBarThumb];
			((ImageElement)scrollBar.Thumb).Image = null;

			// The base call styles every item after the scrollbar parts are set.
			base.ApplyStyleSet(xss);

			// A hidden grip skips the grip styling entirely.
			if (!ComboBox.GripHandleVisible)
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
			// The pane style is cloned so the panel's font can be set without changing the shared
			// theme style.
			Style s = tss[ComboBoxStyles.Pane].Clone();
			C1InputPanel ctl = tss.InputPanel;
			if (ctl != null)
				s.Font = ctl.Font;
			this.Style = s;

			_scrollBarPanel.Style = tss[ComboBoxStyles.Pane];
			_itemPanel.Style = tss[ComboBoxStyles.Pane];

			ScrollBarElement scrollBar = _scrollBarPanel.ScrollBarVertical;
			scrollBar.ProportionalThumb = true;
			scrollBar.ZoomFactor = tss.FontZoomFactor;
			_elementArrowUp.Style = tss[ScrollBarStyles.ArrowUp];
			_elementArrowUp.Size = tss.ZoomSize(_elementArrowUp.Style.BackImage.Size);
			_elementArrowDown.Style = tss[ScrollBarStyles.ArrowDown];
			_elementArrowDown.Size = _elementArrowDown.Style.Inflate(tss.ZoomSize(_elementArrowDown.Style.BackImage.Size));

			Style styleScrollButton = tss[ScrollBarStyles.VScrollButton];
			scrollBar.LineUpButton.Style = styleScrollButton.Clone(); // because highlight state can be different
			scrollBar.LineDownButton.Style = styleScrollButton.Clone(); // because highlight state can be different

			Style styleScrollPage = tss[ScrollBarStyles.VScrollPage];
			scrollBar.PageUpButton.Style = styleScrollPage;
			scrollBar.PageDownButton.Style = styleScrollPage;
			scrollBar.Thumb.Style = tss[ScrollBarStyles.VScrollThumb].Clone(); // because the style can be changed

			base.ApplyTheme(tss);

			if (!ComboBox.GripHandleVisible)
			{
				_gripPanel.Visible = false;
				return;
			}

			_gripPanel.Style = _gripOnTop ? tss[ComboBoxStyles.GripTopPanel] : tss[ComboBoxStyles.GripPanel];
			_gripPanel.Height = tss.Zoom(_gripPanel.Style.BackImage.Height);

			_gripHandle.Style = tss[ComboBoxStyles.GripHandle];
			_gripHandle.Size = tss.ZoomSize(_gripHandle.Style.BackImage.Size);
			_gripPanel.Visible = true;
		}

		/// <summary>
		/// After the base layout, a pending first layout scrolls the highlight into view. In theme
		/// mode the thumb shows a gripper only when it is at least 14 zoomed pixels tall.
		/// </summary>
		public override void Layout(Graphics g)
		{
			base.Layout(g);

			if (_firstLayout)
			{
				_firstLayout = false;
				XInputOption sel = ComboBox.HighlightedOption;
				if (sel != null)
					ComboBox.HighlightOption(sel, true);
			}

			if (!this.CustomStyle)
			{
				ScrollBarElement.ScrollBarThumb thumb = _scrollBarPanel.ScrollBarVertical.Thumb;

				C1InputPanel ip = OwnerDropDown.InputComponent.InputPanel;
				if (ip != null && thumb.Height >= ip.Zoom(14))
				{
					// Any earlier scaled copy is disposed before a new one is made, so at most one
					// is held.
					if (_origGripperNormal != null)
					{
						_origGripperNormal.Dispose();
						_origGripperNormal = null;
					}

					Image origGripperNormal = ip.ThemeStyleSet.Theme.VThumbGripperNormal;
					Size szGripper = ip.ZoomSize(origGripperNormal.Size);

					// At unchanged size the theme image is used directly; otherwise a resized
					// bitmap is created. Example: at 1.5 zoom an 8×8 gripper becomes a 12×12 copy.
					if (szGripper == origGripperNormal.Size)
					{
						thumb.Image = origGripperNormal;
					}
					else
					{
						_origGripperNormal = new Bitmap(origGripperNormal, szGripper);
						thumb.Image = _origGripperNormal;
					}
				}
				else
					thumb.Image = null;
			}
		}

		// Owner combobox
		internal XInputComboBox ComboBox
		{
			get { return (XInputComboBox)OwnerDropDown; }
		}

		void scrollBar_HotChanged(object sender, EventArgs e)
		{
			// Custom mode draws hot states in UpdateStyle, so this handler applies only to themes.
			if (this.CustomStyle)
				return;

			ScrollBarElement scrollBar = _scrollBarPanel.ScrollBarVertical;
			Style styleScrollUp = scrollBar.LineUpButton.Style;
			Style styleScrollDown = scrollBar.LineDownButton.Style;
			Style styleThumb = scrollBar.Thumb.Style;

			C1InputPanel ip = OwnerDropDown.InputComponent.InputPanel;
			if (ip == null || styleScrollUp == null || styleScrollDown == null || styleThumb == null)
				return;

			InputTheme theme = ip.ThemeStyleSet.Theme;

			// The button and thumb styles are clones made in ApplyTheme, so swapping their images
			// affects only this scrollbar.
			if (scrollBar.IsHot)
			{
				styleScrollUp.BackImage = theme.VScrollButtonScHot;
				styleScrollDown.BackImage = theme.VScrollButtonScHot;
				styleThumb.BackImage = theme.VScrollThumbScHot;
			}
			else
			{
				styleScrollUp.BackImage = theme.VScrollButtonNormal;
				styleScrollDown.BackImage = theme.VScrollButtonNormal;
				styleThumb.BackImage = theme.VScrollThumbNormal;
			}

			scrollBar.Invalidate();
		}
	}

	// Base class for all child XInput... dropdown panes
	internal abstract class XInputDropDownPane : ColumnPanel
	{
		/// <summary>
		/// The drop-down that owns this pane; InputStyle and CustomStyle are read from it.
		/// </summary>
		XInputDropDown _owner;

		internal abstract ElementList GetElements();

		internal XInputDropDownPane(XInputDropDown ownerDropDown)
		{
			_owner = ownerDropDown;
		}

		internal virtual void Dispose()
		{
			// Each element is cast to XInputElement, so the list GetElements returns must hold
			// only such elements.
			ElementList elements = GetElements();

			for (int i = 0; i < elements.Count; i++)
			{
				((XInputElement)elements[i]).Dispose();
			}
		}

		// Owner dropdown
		internal XInputDropDown OwnerDropDown
		{
			get { return _owner; }
		}

		internal InputStyle InputStyle
		{
			get { return _owner.InputStyle; }
		}

		internal bool CustomStyle
		{
			get { return _owner.CustomStyle; }
		}

		internal void ReapplyTheme()
		{
			// The panel's CustomStyle flag chooses between the style-set path and the theme path.
			C1InputPanel ip = _owner.InputComponent.InputPanel;

			if (ip.CustomStyle)
				ApplyStyleSet(ip.XStyleSet);
			else
				ApplyTheme(ip.ThemeStyleSet);
		}

		internal virtual void ApplyStyleSet(XStyleSet xss)
		{
			ElementList elements = GetElements();

			for (int i = 0; i < elements.Count; i++)
			{
				((XInputElement)elements[i]).ApplyStyleSet(xss);
			}
		}

		internal virtual void ApplyTheme(InputTheme.StyleSet tss)
		{
			ElementList elements = GetElements();

			for (int i = 0; i < elements.Count; i++)
			{
				((XInputElement)elements[i]).ApplyTheme(tss);
			}
		}
	}

	// Combobox popup's grip panel
	internal class ComboGripPanel : RowPanel
	{
		/// <summary>
		/// Distance captured at mouse-down between the pointer and the edge that moves. Example:
		/// bottom grip, view 200 high, press at y 195 gives 5; moving to y 245 makes the height
		/// 250, a change of 50.
		/// </summary>
		int _rel;
		XInputComboBoxPane _pane;
		bool _dragging;

		internal ComboGripPanel(XInputComboBoxPane pane)
		{
			_pane = pane;
			this.HitTestable = true;
		}

		public override void OnMouseDown(MouseEventArgs e)
		{
			base.OnMouseDown(e);

			if (e.Button == MouseButtons.Left)
			{
				Form form = _pane.OwnerDropDown.PopupForm;
				XView xv = _pane.HostControl as XView;

				if (form != null && xv != null)
				{
					// The form's clipping region is removed for the drag; CutOffCorners restores
					// the corner shape on mouse-up.
					form.Region = null;
					if (_pane.GripOnTop)
						_rel = e.Y;
					else
						_rel = xv.Height - e.Y;
					_dragging = true;
				}
			}
		}

		public override void OnMouseUp(MouseEventArgs e)
		{
			base.OnMouseUp(e);

			if (e.Button == MouseButtons.Left)
			{
				BasePopupForm form = _pane.OwnerDropDown.PopupForm;
				if (form != null)
					form.CutOffCorners();

				_dragging = false;
			}
		}

		public override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove(e);

			if (_dragging)
			{
				BasePopupForm form = _pane.OwnerDropDown.PopupForm;
				XView xv = _pane.HostControl as XView;

				if (form != null && xv != null)
				{
					int newHeight = 0;
					if (_pane.GripOnTop)
						newHeight = xv.Height + _rel - e.Y;
					else
						newHeight = e.Y + _rel;

					// The height is clamped from below by MinHeight; no upper limit is applied.
					if (newHeight < _pane.MinHeight)
						newHeight = _pane.MinHeight;

					int absDelta = newHeight - xv.Height;
					// The scroll panel, the view and the form all change by the same delta so they
					// stay in step.
					_pane.ScrollBarPanel.Height += absDelta;
					xv.Height += absDelta;

					// With the grip on top, the form moves up by the delta while growing, so its
					// bottom edge stays fixed.
					if (_pane.GripOnTop)
						form.SetBounds(0, form.Top - absDelta, 0, form.Height + absDelta, BoundsSpecified.Y | BoundsSpecified.Height);
					else
						form.Height += absDelta;
				}
			}
		}
	}
}
