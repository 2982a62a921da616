/*
 * XStyleSet fills the named dynamic styles of its set with layout values taken from a
 * C1InputPanel. UpdateStyles reads the panel's InputStyle, base font and font zoom factor, and
 * resolves three fonts from them. It then calls Set once or more per style name. Set overwrites
 * alignment, padding, font, hotkey prefix and word wrap, and returns the style so callers can add
 * spacing, padding or image scaling. The zoom helpers pass pixel values to the panel, so padding
 * and spacing follow the panel's zoom.
 */
using System;
using System.Drawing;
using System.Drawing.Text;
using System.Windows.Forms;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// The named styles of the VisualStyle.Custom mode (the counterpart of InputTheme.StyleSet of
	/// the themed modes). Each name of the X*Styles classes is a DynamicStyle of this set that
	/// holds the layout part of the style (alignment, padding, spacing, font); colors, brushes,
	/// borders and glyphs come from the InputStyle when an element is drawn, through the
	/// UpdateStyle overrides of the elements.
	/// </summary>
	internal class XStyleSet : StyleSet
	{
		#region fields

		/// <summary>
		/// The source of the font, zoom and InputStyle. Nothing is cached here, so a later
		/// UpdateStyles call sees the panel's current values.
		/// </summary>
		private readonly C1InputPanel _inputPanel;

		#endregion

		#region construction

		internal XStyleSet(C1InputPanel inputPanel)
		{
			_inputPanel = inputPanel;
		}

		#endregion

		#region properties

		internal C1InputPanel InputPanel
		{
			get { return _inputPanel; }
		}

		/// <summary>
		/// The style the panel draws with (its own, or the shared one).
		/// </summary>
		internal InputStyle InputStyle
		{
			// Read from the panel on each access, so it follows whichever style the panel
			// currently uses.
			get { return _inputPanel.InputStyle; }
		}

		internal float FontZoomFactor
		{
			get { return _inputPanel.FontZoomFactor; }
		}

		#endregion

		#region zoom

		internal int Zoom(int n)
		{
			return _inputPanel.Zoom(n);
		}

		internal Size ZoomSize(int width, int height)
		{
			return _inputPanel.ZoomSize(width, height);
		}

		internal Size ZoomSize(Size size)
		{
			return _inputPanel.ZoomSize(size);
		}

		internal Thickness ZoomThick(int width)
		{
			return _inputPanel.ZoomThick(width);
		}

		internal Thickness ZoomThick(Padding padding)
		{
			// Maps the four sides of a WinForms Padding onto the panel's four-side overload, in
			// left, top, right, bottom order.
			return _inputPanel.ZoomThick(padding.Left, padding.Top, padding.Right, padding.Bottom);
		}

		#endregion

		#region styles

		/// <summary>
		/// Sets the layout part of every named style from the panel's font, zoom and InputStyle.
		/// </summary>
		internal void UpdateStyles()
		{
			InputStyle iss = InputStyle;
			Font baseFont = _inputPanel.Font;
			// Each font role is resolved once from the panel font and the zoom factor, and the
			// same Font object is then shared by every style of that role.
			Font textFont = iss.FontSet[StyleFont.Text].GetFont(baseFont, FontZoomFactor);
			Font headerFont = iss.FontSet[StyleFont.HeaderText].GetFont(baseFont, FontZoomFactor);
			Font menuHeaderFont = iss.FontSet[StyleFont.MenuHeader].GetFont(baseFont, FontZoomFactor);
			// Read once for the ordinary text styles; the header and menu header groups below read
			// their own flags.
			bool textPadding = iss.FlagSet[StyleFlag.TextFontPadding];

			// Containers: the content fills the element.
			foreach (string name in new[]
			{
				XCoreStyles.SpreadContents, XElementStyles.CheckRadio, XElementStyles.GroupHeaderOuter,
				XMenuStyles.GroupHeaderOuter, XElementStyles.ProgressBarOuter, XElementStyles.SplitOuter,
				XMenuStyles.MenuSplit, XElementStyles.MenuDockPanel, XElementStyles.TrackBarHorizontal,
				XElementStyles.TrackBarVertical, XElementStyles.TrackBarDockHorizontal, XElementStyles.TrackBarDockVertical,
				XDropDownStyles.Panel, XDropDownStyles.VScrollBar, XDropDownStyles.HScrollBar,
				XMenuStyles.ScrollableStack, XCalendarStyles.PaneGrid, XElementStyles.InputImage,
				XElementStyles.InputSeparator, XMenuStyles.ItemSeparator, XElementStyles.ProgressBarInner,
				XDropDownStyles.ComboGripPanel, XDropDownStyles.ComboGripTopPanel, XMenuStyles.MenuItem,
			})
				Set(name, Alignment.Spread, Alignment.Spread, 0, null);
			// Top and middle aligned contents differ from the spread containers only in vertical
			// alignment.
			Set(XCoreStyles.TopAlignedContents, Alignment.Spread, Alignment.Near, 0, null);
			Set(XCoreStyles.MiddleAlignedContents, Alignment.Spread, Alignment.Center, 0, null);
			// Set has just written a zero padding, so extra settings must follow the Set call; a
			// Set issued later for the same name would overwrite them again.
			Set(XElementStyles.InputPanel, Alignment.Spread, Alignment.Spread, 0, null).Padding = ZoomThick(InputConst.PanelDefaultPadding);
			Set(XElementStyles.InnerPanel, Alignment.Near, Alignment.Near, 0, null).ChildSpacing = ZoomSize(4, 2);
			// InputImage and CheckRadio already got zero padding in the container loop. The later
			// call wins because Set overwrites every value, giving them a zoomed padding of 2.
			Set(XElementStyles.InputImage, Alignment.Spread, Alignment.Spread, 2, null);
			Set(XElementStyles.CheckRadio, Alignment.Spread, Alignment.Spread, 2, null);
			// The padding comes from the style's constant set; a value of zero or less leaves the
			// bar with no padding, as Set shows.
			Set(XElementStyles.ProgressBarInner, Alignment.Spread, Alignment.Spread, iss.ConstSet[StyleConst.ProgressBarPadding], null);

			// Text: near and vertically centered, with the mnemonic underlined.
			foreach (string name in new[]
			{
				XCoreStyles.NormalText, XCoreStyles.MenuText, XCoreStyles.TextCell, XCoreStyles.OuterText,
				XElementStyles.OptionText, XMenuStyles.MenuLabelCell, XElementStyles.MenuTextCell,
			})
				Set(name, Alignment.Near, Alignment.Center, 0, textFont).FontPadding = textPadding;
			// Header styles use the header font and their own font padding flag.
			foreach (string name in new[] { XCoreStyles.HeaderText, XElementStyles.HeaderTextCell, XElementStyles.GroupHeaderInner })
				Set(name, Alignment.Near, Alignment.Center, 0, headerFont).FontPadding = iss.FlagSet[StyleFlag.HeaderTextFontPadding];
			foreach (string name in new[] { XCoreStyles.MenuHeaderText, XMenuStyles.HeaderTextCell, XMenuStyles.GroupHeaderInner, XMenuStyles.GroupHeader })
				Set(name, Alignment.Near, Alignment.Center, 0, menuHeaderFont).FontPadding = iss.FlagSet[StyleFlag.MenuHeaderFontPadding];
			Set(XElementStyles.OptionElement, Alignment.Spread, Alignment.Center, 2, textFont);

			// Check boxes and radio buttons: the box beside the text.
			Set(XElementStyles.CheckRadioLeft, Alignment.Near, Alignment.Center, 0, textFont).Padding = ZoomThick4(4, 0, 0, 0);
			// This mirrors CheckRadioLeft: the box is far-aligned with a zoomed gap of 4 on its
			// right side, while CheckRadioTop puts a gap of 2 above.
			Set(XElementStyles.CheckRadioRight, Alignment.Far, Alignment.Center, 0, textFont).Padding = ZoomThick4(0, 0, 4, 0);
			Set(XElementStyles.CheckRadioTop, Alignment.Center, Alignment.Near, 0, textFont).Padding = ZoomThick4(0, 2, 0, 0);
			foreach (string name in new[] { XElementStyles.CheckImage, XElementStyles.RadioButtonImage, XElementStyles.RadioInnerImage })
				Set(name, Alignment.Center, Alignment.Center, 0, null).ImageScaling = ImageScaling.ResizeAlways;

			// Buttons.
			Style button = Set(XElementStyles.ButtonInner, Alignment.Center, Alignment.Center, 4, textFont);
			// Set leaves ChildSpacing alone, so the gap between a button's image and text is
			// assigned here after Set.
			button.ChildSpacing = ZoomSize(4, 4);
			foreach (string name in new[]
			{
				XElementStyles.NavigatorButton, XElementStyles.SplitButton, XMenuStyles.MenuSplitButton,
				XElementStyles.SpinUpButton, XElementStyles.SpinDownButton, XElementStyles.TrackBarButton,
				XDropDownStyles.VScrollBarButton, XDropDownStyles.HScrollBarButton, XMenuStyles.StackScrollButton,
				XCalendarStyles.PrevButton, XCalendarStyles.NextButton, XCalendarStyles.TodayDemo,
			})
				Set(name, Alignment.Center, Alignment.Center, 2, textFont);
			// Glyphs, arrows, thumbs and image cells are centered with no padding. A null font
			// keeps whatever font these styles already hold.
			foreach (string name in new[]
			{
				XCoreStyles.ButtonImage, XCoreStyles.ButtonArrow, XCoreStyles.ImageCell, XCoreStyles.DropDownArrow,
				XElementStyles.ImageElement, XElementStyles.SplitDropDown, XMenuStyles.MenuSplitDropDown,
				XElementStyles.MenuImageCell, XMenuStyles.MenuImageCell, XMenuStyles.MenuToggleImageCell,
				XMenuStyles.SubmenuArrowCell, XMenuStyles.SubmenuArrowElement, XElementStyles.CollapsingCell,
				XElementStyles.CollapsingGlyph, XElementStyles.SpinPanel, XElementStyles.SpinUpArrow,
				XElementStyles.SpinDownArrow, XElementStyles.ComboDropDown, XElementStyles.DatePickerDropDown,
				XElementStyles.MenuDropDownCell, XElementStyles.ProgressBarProgress, XElementStyles.TrackBarThumb,
				XElementStyles.TrackBarSliderHorizontal, XElementStyles.TrackBarSliderVertical,
				XMenuStyles.StackScrollArrowVPrev, XMenuStyles.StackScrollArrowVNext, XDropDownStyles.VScrollArrow,
				XDropDownStyles.HScrollArrow, XDropDownStyles.VScrollBarThumb, XDropDownStyles.HScrollBarThumb,
				XDropDownStyles.VScrollBarPage, XDropDownStyles.HScrollBarPage, XDropDownStyles.ComboGripHandle,
				XCalendarStyles.PrevNextArrow,
			})
				Set(name, Alignment.Center, Alignment.Center, 0, null);
			// ImageElement is also in the list above. This call reapplies the same values and adds
			// KeepAspectRatio, whereas the check and radio images use ResizeAlways.
			Set(XElementStyles.ImageElement, Alignment.Center, Alignment.Center, 0, null).ImageScaling = ImageScaling.KeepAspectRatio;

			// Edit boxes: a one pixel frame (drawn by UpdateStyle) around a padded text.
			foreach (string name in new[] { XCoreStyles.BoxElement, XElementStyles.TextBoxElement, XElementStyles.ComboTextBox, XElementStyles.UpDownTextBox })
				Set(name, Alignment.Spread, Alignment.Center, 2, textFont);

			// Calendar.
			foreach (string name in new[]
			{
				XCalendarStyles.Day, XCalendarStyles.DayTrail, XCalendarStyles.DayToday, XCalendarStyles.DayCell,
				XCalendarStyles.DayCellFocused, XCalendarStyles.DayHeader, XCalendarStyles.TodayDemoText,
			})
				Set(name, Alignment.Center, Alignment.Center, 1, textFont);
			// The calendar header spreads across its width, and its text is centered inside it.
			Set(XCalendarStyles.Header, Alignment.Spread, Alignment.Center, 2, headerFont);
			Set(XCalendarStyles.HeaderText, Alignment.Center, Alignment.Center, 0, headerFont);
			Set(XCalendarStyles.BottomCell, Alignment.Center, Alignment.Center, 2, textFont);
		}

		/// <summary>
		/// Sets the alignment, uniform padding and font of the named style, keeps the mnemonic
		/// underline and single-line text, and returns the style for further settings.
		/// </summary>
		private Style Set(string name, Alignment horizontal, Alignment vertical, int padding, Font font)
		{
			// The set's indexer supplies the dynamic style for the name; every call overwrites all
			// of the values below.
			DynamicStyle s = this[name];
			s.HorizontalAlignment = horizontal;
			s.VerticalAlignment = vertical;
			// A positive padding is zoomed on all four sides, e.g. 2 becomes ZoomThick(2); zero or
			// a negative value gives an empty Thickness instead of a zoomed one.
			s.Padding = padding > 0 ? ZoomThick(padding) : new Thickness(0);
			s.HotkeyPrefix = HotkeyPrefix.Show;
			s.WordWrap = false;
			// Only a non-null font is assigned, so a call without a font never clears a font set
			// earlier.
			if (font != null)
				s.Font = font;
			return s;
		}

		/// <summary>
		/// This has a separate name from ZoomThick(int), which takes one width for all sides; here
		/// each side is given and passed to the panel in left, top, right, bottom order.
		/// </summary>
		private Thickness ZoomThick4(int left, int top, int right, int bottom)
		{
			return _inputPanel.ZoomThick(left, top, right, bottom);
		}

		#endregion
	}
}
