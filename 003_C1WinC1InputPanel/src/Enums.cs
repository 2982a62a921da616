using System;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Colors of the custom InputStyle; slot 0 (None) is reserved and never assigned.
	/// </summary>
	public enum StyleColor
	{
		None,
		DropDownBackground,
		DropDownBorder,
		ButtonPressedBorder,
		CheckMarkPressed,
		ButtonHotBorder,
		CheckMarkHot,
		ButtonBorder,
		CheckMark,
		ButtonDisabledBorder,
		CheckMarkDisabled,
		Text,
		DisabledText,
		TooltipBackground,
		TooltipText,
		TooltipBorder,
		HeaderText,
		HeaderGlyph,
		HeaderDisabledText,
		HeaderGlyphDisabled,
		ButtonText,
		DropDownArrow,
		ButtonDisabledText,
		DropDownArrowDisabled,
		ButtonHotText,
		DropDownArrowHot,
		ButtonPressedText,
		DropDownArrowPressed,
		ButtonToggledText,
		BoxBackground,
		BoxText,
		BoxBorder,
		BoxDisabledBackground,
		BoxDisabledText,
		BoxDisabledBorder,
		BoxHotBorder,
		ProgressBarBorder,
		ProgressBarDisabledBorder,
		TrackBarSlider,
		TrackBarGlyph,
		TrackBarSliderDisabled,
		TrackBarGlyphDisabled,
		TrackBarGlyphHot,
		TrackBarGlyphPressed,
		ItemSeparator,
		MenuHeaderText,
		MenuText,
		MenuDisabledText,
		MenuHotText,
		MenuPressedText,
		MenuCheckBoxBorder,
		MenuCheckMark,
		SubmenuArrow,
		DisabledSubmenuArrow,
		HotSubmenuArrow,
		PressedSubmenuArrow,
		ButtonBoxBorder,
		StackScrollArrow,
		ButtonBoxHotBorder,
		StackScrollHotArrow,
		CalendarHeaderText,
		CalendarArrowGlyph,
		CalendarArrowGlyphHot,
		CalendarArrowGlyphPressed,
		CalendarText,
		CalendarTextInactive,
		CalendarHotToggledBorder,
		DayTodayBorder,
		MenuSeparator,
		MenuResizeGripper,
		ScrollBarButtonBorder,
		ScrollBarArrow,
		ScrollBarButtonHotBorder,
		ScrollBarButtonPressedBorder,
		ScrollBarButtonDisabledBorder,
		ScrollBarArrowDisabled,
		ScrollBarThumbBorder,
		ScrollBarThumbHotBorder,
		ScrollBarThumbPressedBorder,
		ButtonToggledBorder,
		ButtonPressedArrow,
		ButtonHotArrow,
		ButtonArrow,
		ButtonDisabledArrow,
		BoxNormalBorder,
		ButtonPressedGlyph,
		ButtonDisabledGlyph,
		ButtonHotGlyph,
		ButtonGlyph,
		Background,
		DisabledBackground,
		MenuFontSelected,
		MenuFont,
		ButtonPressed,
		ButtonHot,
		ButtonArrow_Pressed,
		ButtonArrow_Disabled,
		ButtonArrow_Hot,
		BoxFocusedBorder,
		ButtonDisabled,
		ButtonNormal,
		TrackBarTick,
		TrackBarTickDisabled
	}

	/// <summary>
	/// Brushes of the custom InputStyle; slot 0 (None) is reserved and never assigned.
	/// </summary>
	public enum StyleBrush
	{
		None,
		ButtonPressed,
		ButtonHot,
		CheckBox,
		CheckBoxDisabled,
		Panel,
		GroupHeader,
		Button,
		ButtonDisabled,
		ButtonToggled,
		ProgressBar,
		ProgressBarDisabled,
		MenuHeader,
		MenuHot,
		MenuPressed,
		MenuCheckBox,
		CalendarHeader,
		CalendarHotDay,
		CalendarPressedDay,
		CalendarToggledDay,
		ScrollBarTrack,
		ScrollBarButton,
		ScrollBarButtonHot,
		ScrollBarButtonPressed,
		ScrollBarButtonDisabled,
		ScrollBarThumb,
		ScrollBarThumbHot,
		ScrollBarThumbPressed,
		MenuSelector,
		AlternateHeader
	}

	/// <summary>
	/// Glyph images of the custom InputStyle; slot 0 (None) is reserved and never assigned.
	/// </summary>
	public enum StyleGlyph
	{
		None,
		CheckMark,
		IndeterminateMark,
		CollapseGroup,
		ExpandGroup,
		MinusButton,
		PlusButton,
		SmallArrowUp,
		SmallArrowDown,
		MenuCheckMark,
		SubmenuArrow,
		PrevMonthArrow,
		NextMonthArrow,
		PrevYearArrow,
		NextYearArrow,
		CalendarDropDown,
		PopupResizeGripper,
		ArrowUp,
		ArrowDown,
		ArrowLeft,
		ArrowRight,
		CollapsedFull,
		ExpandedFull
	}

	/// <summary>
	/// Integer constants (sizes, paddings) of the custom InputStyle; slot 0 (None) is reserved.
	/// </summary>
	public enum StyleConst
	{
		None,
		CheckBoxSize,
		TooltipGradient,
		ProgressBarPadding,
		TrackBarThumbWidth,
		TrackBarThumbHeight,
		TrackBarTickWidth,
		TrackBarTickHeight,
		NavigatorSeparatorWidth,
		RadioBoxSize,
		RadioMarkSize,
		StackScrollButtonHeight,
		MenuSeparatorLeftPadding,
		GripPanelHeight
	}

	/// <summary>
	/// Boolean settings of the custom InputStyle; slot 0 (None) is reserved.
	/// </summary>
	public enum StyleFlag
	{
		None,
		TooltipBorder,
		TooltipShadow,
		TooltipRoundedCorners,
		TooltipUseFading,
		HeaderTextFontPadding,
		TextFontPadding,
		MenuHeaderFontPadding
	}

	/// <summary>
	/// Fonts of the custom InputStyle; slot 0 (None) is reserved.
	/// </summary>
	public enum StyleFont
	{
		None,
		Tooltip,
		HeaderText,
		Text,
		MenuHeader
	}

	/// <summary>
	/// Style names of the themed style set; values index InputTheme.StyleSet's arrays.
	/// </summary>
	internal enum CoreStyles
	{
		ButtonArrow,
		ButtonImage,
		CheckRadio,
		OuterElement,
		ImageCell,
		CheckRadioImage,
		CheckRadioLeft,
		CheckRadioRight,
		CheckRadioTop,
		OuterText,
		InputPanel,
		InnerText,
		ButtonImageCell,
		ButtonInner,
		ButtonTextCell,
		DropDownDateArrow,
		DropDownDateElement,
		ImageElement,
		ImageElementFlip,
		InnerPanel,
		InputImage,
		InputLabel,
		InputSeparator,
		TopAlignedElement,
		CenterAlignedElement,
		ProgressBar,
		ProgressBarElement,
		ProgressBarProgress,
		SpinUpArrow,
		SpinDownArrow,
		SpinUpButton,
		SpinDownButton,
		TextBoxElement,
		UpDownTextBoxElement,
		UpDownTextBoxElementNoUpDown,
		UpDownTextBox
	}

	/// <summary>
	/// Style names of the themed style set; values index InputTheme.StyleSet's arrays.
	/// </summary>
	internal enum ComboBoxStyles
	{
		TextArea,
		TextCell,
		DockPanel,
		DropDownArrow,
		DropDownCell,
		DropDownEditable,
		DropDownNotEditable,
		OptionElement,
		OptionTextCell,
		OptionText,
		OptionOuter,
		GripHandle,
		GripPanel,
		GripTopPanel,
		Pane
	}

	/// <summary>
	/// Style names of the themed style set; values index InputTheme.StyleSet's arrays.
	/// </summary>
	internal enum GroupStyles
	{
		CollapseElement,
		CollapseCell,
		GroupHeader,
		ImageCell,
		ImageCellCollapsible,
		MenuGroupHeader,
		TextCell
	}

	/// <summary>
	/// Style names of the themed style set; values index InputTheme.StyleSet's arrays.
	/// </summary>
	internal enum MenuStyles
	{
		ImageCell,
		TextElement,
		TextCell,
		DropDownArrow,
		DropDownElement,
		DockPanel,
		ItemInner,
		ItemImageCell,
		ToggleButtonImageCell,
		ToggleButtonNoImageCell,
		ToggleButtonRtlNoImageCell,
		ItemImage,
		ItemTextCell,
		ItemArrowCell,
		ArrowElement,
		ItemSeparator,
		SplitDockPanel,
		SplitButton,
		SplitDropDown,
		SplitOuter,
		ItemSplitButton,
		ItemSplitDropDown,
		ItemSplitOuter,
		Pane,
		ScrollableStackV,
		StackScrollButton,
		StackScrollArrowVPrev,
		StackScrollArrowVNext,
		MenuGripPanel,
		MenuGripTopPanel,
		MenuGripHandle
	}

	/// <summary>
	/// Style names of the themed style set; values index InputTheme.StyleSet's arrays.
	/// </summary>
	internal enum NavigatorStyles
	{
		Button,
		ButtonCenter,
		ButtonLeft,
		ButtonRight,
		Navigator,
		CenterPanel
	}

	/// <summary>
	/// Style names of the themed style set; values index InputTheme.StyleSet's arrays.
	/// </summary>
	internal enum ScrollBarStyles
	{
		ArrowLeft,
		ArrowRight,
		ArrowUp,
		ArrowDown,
		HScrollButton,
		VScrollButton,
		HScrollPage,
		VScrollPage,
		HScrollThumb,
		VScrollThumb
	}

	/// <summary>
	/// Style names of the themed style set; values index InputTheme.StyleSet's arrays.
	/// </summary>
	internal enum CalendarStyles
	{
		Day,
		DayTrail,
		DayToday,
		DayCell,
		DayCellFocused,
		DayCellSelected,
		Header,
		DayHeader,
		MonthCaption,
		PrevMonth,
		NextMonth,
		PrevYear,
		NextYear,
		BottomCell,
		TodayDemo,
		PaneGrid
	}

	/// <summary>
	/// Style names of the themed style set; values index InputTheme.StyleSet's arrays.
	/// </summary>
	internal enum TrackBarStyles
	{
		MinusButton,
		PlusButton,
		HorizontalBar,
		HorizontalDockPanel,
		HorizontalSlider,
		HorizontalThumb,
		VerticalBar,
		VerticalDockPanel,
		VerticalSlider,
		VerticalThumb
	}

	/// <summary>
	/// The kinds of items the collection editors can add.
	/// </summary>
	public enum NewItemType
	{
		InputGroupHeader,
		InputButton,
		InputCheckBox,
		InputComboBox,
		InputDataNavigator,
		InputDatePicker,
		InputImage,
		InputLabel,
		InputHtmlLabel,
		InputMaskedTextBox,
		InputMenu,
		InputNumericBox,
		InputProgressBar,
		InputRadioButton,
		InputSeparator,
		InputSplitButton,
		InputTextBox,
		InputTimePicker,
		InputTrackBar,
		InputControlHost,
		InputOption
	}

	/// <summary>
	/// Brushes of the themed styles; values index InputTheme's brush array.
	/// </summary>
	internal enum InputThemeBrush
	{
		DefaultInner,
		DefaultOuter,
		ComboBoxOption,
		Disabled,
		GroupHeader,
		MenuGroupHeader,
		InputPanel,
		InputSeparator,
		TextArea,
		TextAreaDisabled,
		TextAreaHot
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum ImageCellStyle
	{
		Normal,
		PressedImage,
		PressedHotImage,
		PressedDisabledImage,
		PressedNoImage,
		PressedHotNoImage,
		PressedDisabledNoImage,
		PressedRtlNoImage,
		PressedRtlHotNoImage,
		PressedRtlDisabledNoImage
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum GripPanelStyle
	{
		Bottom,
		Top
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum TextAreaState
	{
		Normal,
		Disabled,
		Active
	}

	/// <summary>
	/// The visual style of the panel; values run 0..N-1 and index the per-theme caches.
	/// </summary>
	public enum VisualStyle
	{
		System,
		Office2007Black,
		Office2010Black,
		Windows7,
		Office2007Blue,
		Office2010Blue,
		Office2007Silver,
		Office2010Silver,
		Custom
	}

	/// <summary>
	/// The buttons of the data navigator.
	/// </summary>
	public enum InputNavigatorButton
	{
		MoveFirst,
		MovePrevious,
		MoveNext,
		MoveLast,
		AddNew,
		Delete,
		Edit,
		Apply,
		Cancel,
		Save,
		Reload
	}

	/// <summary>
	/// Standard formats of the numeric box.
	/// </summary>
	public enum InputNumberFormat
	{
		General,
		Currency,
		Decimal,
		Scientific,
		FixedPoint,
		Number,
		Percent,
		Hexadecimal,
		Custom
	}

	/// <summary>
	/// Standard formats of the date picker.
	/// </summary>
	public enum InputDateFormat
	{
		ShortDate,
		LongDate,
		MonthDay,
		YearMonth,
		Custom
	}

	/// <summary>
	/// Standard formats of the time picker.
	/// </summary>
	public enum InputTimeFormat
	{
		ShortTime,
		LongTime,
		Custom
	}

	/// <summary>
	/// Alignment of a component's content; Near..Spread share the values of C1.Framework.Alignment.
	/// </summary>
	public enum InputContentAlignment
	{
		Default = -1,
		NotSet = Default,
		Near = (int)C1.Framework.Alignment.Near,
		Center = (int)C1.Framework.Alignment.Center,
		Far = (int)C1.Framework.Alignment.Far,
		Spread = (int)C1.Framework.Alignment.Spread
	}

	/// <summary>
	/// Alignment of an image; shares the values of C1.Framework.ImageAlignment.
	/// </summary>
	public enum InputImageAlignment
	{
		MiddleCenter = (int)C1.Framework.ImageAlignment.MiddleCenter
	}

	/// <summary>
	/// Scaling of an image; shares the values of C1.Framework.ImageScaling.
	/// </summary>
	public enum InputImageScaling
	{
		Scale = (int)C1.Framework.ImageScaling.KeepAspectRatio
	}

	/// <summary>
	/// Layout of the tooltip background image.
	/// </summary>
	public enum InputImageLayout
	{
		TileStretch
	}

	/// <summary>
	/// How the combo box completes typed text.
	/// </summary>
	public enum InputAutoCompleteMode
	{
		Append,
		Suggest
	}

	/// <summary>
	/// Whether the combo box text is editable.
	/// </summary>
	public enum InputComboBoxStyle
	{
		DropDownList,
		DropDown
	}

	/// <summary>
	/// The part of a component whose bounds are asked for.
	/// </summary>
	public enum InputElementType
	{
		ContentElement,
		ToolTippedElement
	}

	/// <summary>
	/// Result of a key press in a date or time field.
	/// </summary>
	internal enum DateTimeKeyPressResult
	{
		Handled,
		NextField,
		Unhandled
	}

	/// <summary>
	/// What changed when the date/time text is rebuilt.
	/// </summary>
	internal enum DateTimeTextChangeMode
	{
		ValueUpdated,
		Unknown,
		TextUpdated
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum ComboBoxDropDownState
	{
		Normal,
		Disabled,
		EditorHot,
		Hot,
		Pressed
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum DatePickerDropDownArrowState
	{
		Disabled,
		Normal,
		HotPressed
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum DayCellState
	{
		Focused,
		Hot,
		HotSelected,
		Selected,
		Today
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum DropDownArrowState
	{
		Normal,
		Disabled,
		HotPressed,
		ComboBoxHotPressed
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum GroupCollapsedState
	{
		Plus,
		Minus
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum MonthYearButtonState
	{
		Prev,
		PrevHot,
		Next,
		NextHot
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum ProgressBarProgressState
	{
		Disabled,
		Normal
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum ScrollBarArrowState
	{
		UpLeftDisabled,
		UpLeftNormal,
		DownRightDisabled,
		DownRightNormal
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum ScrollBarButtonState
	{
		Normal,
		ScrollBarHot,
		Hot,
		Pressed,
		Disabled
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum ScrollBarGripperState
	{
		Normal
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum ScrollBarThumbState
	{
		Normal,
		ScrollBarHot,
		Hot,
		Pressed,
		Disabled
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum ScrollBarTrackState
	{
		Pressed,
		Normal
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum SliderButtonState
	{
		PrevNormal,
		PrevDisabled,
		PrevHot,
		PrevPressed,
		NextNormal,
		NextDisabled,
		NextHot,
		NextPressed
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum SliderThumbState
	{
		BottomRightNormal,
		BottomRightHot,
		BottomRightPressed
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum SpinUpDownArrowState
	{
		UpHot,
		UpNormal,
		UpDisabled,
		DownHot,
		DownNormal,
		DownDisabled
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum SpinUpDownButtonState
	{
		UpHot,
		UpEditorHot,
		UpPressed,
		DownHot,
		DownEditorHot,
		DownPressed
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum SplitButtonState
	{
		LightHot,
		Hot,
		Pressed
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum SplitDropDownState
	{
		Hot,
		Pressed
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum SplitOuterState
	{
		LightHot,
		Disabled,
		Normal,
		HotMenu
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum StackScrollArrowState
	{
		NearNormal,
		FarNormal
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum StackScrollButtonState
	{
		Normal,
		Hot
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum SubMenuArrowState
	{
		Disabled,
		Normal
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum ToggleButtonState
	{
		Normal,
		Disabled,
		Hot,
		Pressed
	}

	/// <summary>
	/// Frames of a theme image strip: the member count is the frame count, the order is the frame order.
	/// </summary>
	internal enum ToolBarButtonState
	{
		SingleHot,
		SinglePressed,
		SingleDisabled,
		SingleNormal,
		MiddleNormal,
		MiddleDisabled,
		MiddleHot,
		MiddlePressed,
		FirstNormal,
		FirstDisabled,
		FirstHot,
		FirstPressed,
		LastNormal,
		LastDisabled,
		LastHot,
		LastPressed
	}

	/// <summary>
	/// Flags of the common properties that a component loads, saves or resets itself.
	/// </summary>
	[Flags]
	internal enum ExcludedProperties
	{
		None = 0,
		Data = 0x1,
		Text = 0x2,
		Font = 0x4,
		TabStop = 0x8,
		Break = 0x10,
		Height = 0x20,
		Reset = 0x40,
		Width = 0x80,
		Padding = 0x100,
		Name = 0x200
	}

	/// <summary>
	/// Flags of the items shown by the data navigator.
	/// </summary>
	[Flags]
	public enum InputNavigatorItems
	{
		MoveFirstButton = 0x1,
		MovePreviousButton = 0x2,
		PositionInputBox = 0x4,
		CountLabel = 0x8,
		MoveNextButton = 0x10,
		MoveLastButton = 0x20,
		AddNewButton = 0x40,
		DeleteButton = 0x80,
		ApplyButton = 0x100,
		CancelButton = 0x200,
		All = MoveFirstButton | MovePreviousButton | PositionInputBox | CountLabel | MoveNextButton | MoveLastButton | AddNewButton | DeleteButton | ApplyButton | CancelButton
	}

	/// <summary>
	/// Keys of per-element property values.
	/// </summary>
	internal enum ElementPropertyValue
	{

	}

	/// <summary>
	/// Where the layout starts a new row, column or group after a component.
	/// </summary>
	public enum BreakType
	{
		None,
		Row,
		Column,
		Group
	}

	/// <summary>
	/// Whether a component is shown, hidden but keeping its place, or collapsed.
	/// </summary>
	public enum Visibility
	{
		Visible,
		Hidden,
		Collapsed
	}

	/// <summary>
	/// Base color of the InputStyle palette.
	/// </summary>
	public enum ThemeColor
	{
		Blue
	}

	/// <summary>
	/// Lightness of the InputStyle palette.
	/// </summary>
	public enum ThemeLightness
	{
		LightGray
	}
}
