namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Names of the basic styles of the custom style set (XStyleSet).
	/// The value of each name is the key of its DynamicStyle in XStyleSet.
	/// </summary>
	internal static class XCoreStyles
	{
		internal const string ButtonArrow = "ButtonArrow";
		internal const string ButtonImage = "ButtonImage";
		internal const string SpreadContents = "SpreadContents";
		internal const string ImageCell = "ImageCell";
		internal const string NormalText = "NormalText";
		internal const string MenuText = "MenuText";
		internal const string TextCell = "TextCell";
		internal const string TopAlignedContents = "TopAlignedContents";
		internal const string BoxElement = "BoxElement";
		internal const string DropDownArrow = "DropDownArrow";
		internal const string MiddleAlignedContents = "MiddleAlignedContents";
		internal const string MenuHeaderText = "MenuHeaderText";
		internal const string HeaderText = "HeaderText";
		internal const string OuterText = "OuterText";
	}

	/// <summary>
	/// Names of the styles of the components' elements in the custom style set.
	/// The value of each name is the key of its DynamicStyle in XStyleSet.
	/// </summary>
	internal static class XElementStyles
	{
		internal const string CheckRadio = "Element.CheckRadio";
		internal const string CheckImage = "Element.CheckImage";
		internal const string CheckRadioLeft = "Element.CheckRadioLeft";
		internal const string CheckRadioRight = "Element.CheckRadioRight";
		internal const string CheckRadioTop = "Element.CheckRadioTop";
		internal const string ButtonInner = "Element.ButtonInner";
		internal const string ComboTextBox = "Element.ComboTextBox";
		internal const string ComboDropDown = "Element.ComboDropDown";
		internal const string MenuDockPanel = "Element.MenuDockPanel";
		internal const string MenuTextCell = "Element.MenuTextCell";
		internal const string MenuDropDownCell = "Element.MenuDropDownCell";
		internal const string TextBoxElement = "Element.TextBoxElement";
		internal const string NavigatorButton = "Element.NavigatorButton";
		internal const string DatePickerDropDown = "Element.DatePickerDropDown";
		internal const string GroupHeaderInner = "Element.GroupHeaderInner";
		internal const string HeaderTextCell = "Element.HeaderTextCell";
		internal const string GroupHeaderOuter = "Element.GroupHeaderOuter";
		internal const string CollapsingCell = "Element.CollapsingCell";
		internal const string CollapsingGlyph = "Element.CollapsingGlyph";
		internal const string InputImage = "Element.InputImage";
		internal const string ImageElement = "Element.ImageElement";
		internal const string SpinPanel = "Element.SpinPanel";
		internal const string SpinUpButton = "Element.SpinUpButton";
		internal const string SpinDownButton = "Element.SpinDownButton";
		internal const string SpinUpArrow = "Element.SpinUpArrow";
		internal const string SpinDownArrow = "Element.SpinDownArrow";
		internal const string UpDownTextBox = "Element.UpDownTextBox";
		internal const string OptionElement = "Element.OptionElement";
		internal const string OptionText = "Element.OptionText";
		internal const string InputPanel = "Element.InputPanel";
		internal const string InnerPanel = "Element.InnerPanel";
		internal const string ProgressBarOuter = "Element.ProgressBarOuter";
		internal const string ProgressBarInner = "Element.ProgressBarInner";
		internal const string ProgressBarProgress = "Element.ProgressBarProgress";
		internal const string RadioButtonImage = "Element.RadioButtonImage";
		internal const string RadioInnerImage = "Element.RadioInnerImage";
		internal const string InputSeparator = "Element.InputSeparator";
		internal const string SplitOuter = "Element.SplitOuter";
		internal const string SplitButton = "Element.SplitButton";
		internal const string SplitDropDown = "Element.SplitDropDown";
		internal const string MenuImageCell = "Element.MenuImageCell";
		internal const string TrackBarButton = "Element.TrackBarButton";
		internal const string TrackBarHorizontal = "Element.TrackBarHorizontal";
		internal const string TrackBarDockHorizontal = "Element.TrackBarDockHorizontal";
		internal const string TrackBarSliderHorizontal = "Element.TrackBarSliderHorizontal";
		internal const string TrackBarVertical = "Element.TrackBarVertical";
		internal const string TrackBarDockVertical = "Element.TrackBarDockVertical";
		internal const string TrackBarSliderVertical = "Element.TrackBarSliderVertical";
		internal const string TrackBarThumb = "Element.TrackBarThumb";
	}

	/// <summary>
	/// Names of the menu styles of the custom style set.
	/// The value of each name is the key of its DynamicStyle in XStyleSet.
	/// </summary>
	internal static class XMenuStyles
	{
		internal const string MenuItem = "Menu.MenuItem";
		internal const string MenuToggleImageCell = "Menu.MenuToggleImageCell";
		internal const string MenuLabelCell = "Menu.MenuLabelCell";
		internal const string SubmenuArrowCell = "Menu.SubmenuArrowCell";
		internal const string GroupHeader = "Menu.GroupHeader";
		internal const string GroupHeaderInner = "Menu.GroupHeaderInner";
		internal const string HeaderTextCell = "Menu.HeaderTextCell";
		internal const string GroupHeaderOuter = "Menu.GroupHeaderOuter";
		internal const string ScrollableStack = "Menu.ScrollableStack";
		internal const string StackScrollButton = "Menu.StackScrollButton";
		internal const string StackScrollArrowVPrev = "Menu.StackScrollArrowVPrev";
		internal const string StackScrollArrowVNext = "Menu.StackScrollArrowVNext";
		internal const string ItemSeparator = "Menu.ItemSeparator";
		internal const string MenuSplit = "Menu.MenuSplit";
		internal const string MenuSplitButton = "Menu.MenuSplitButton";
		internal const string MenuSplitDropDown = "Menu.MenuSplitDropDown";
		internal const string MenuImageCell = "Menu.MenuImageCell";
		internal const string SubmenuArrowElement = "Menu.SubmenuArrowElement";
	}

	/// <summary>
	/// Names of the drop-down pane and scroll bar styles of the custom style set.
	/// The value of each name is the key of its DynamicStyle in XStyleSet.
	/// </summary>
	internal static class XDropDownStyles
	{
		internal const string Panel = "DropDown.Panel";
		internal const string VScrollBar = "DropDown.VScrollBar";
		internal const string VScrollArrow = "DropDown.VScrollArrow";
		internal const string VScrollBarButton = "DropDown.VScrollBarButton";
		internal const string VScrollBarPage = "DropDown.VScrollBarPage";
		internal const string VScrollBarThumb = "DropDown.VScrollBarThumb";
		internal const string ComboGripTopPanel = "DropDown.ComboGripTopPanel";
		internal const string ComboGripPanel = "DropDown.ComboGripPanel";
		internal const string ComboGripHandle = "DropDown.ComboGripHandle";
		internal const string HScrollArrow = "DropDown.HScrollArrow";
		internal const string HScrollBarButton = "DropDown.HScrollBarButton";
		internal const string HScrollBarThumb = "DropDown.HScrollBarThumb";
		internal const string HScrollBarPage = "DropDown.HScrollBarPage";
		internal const string HScrollBar = "DropDown.HScrollBar";
	}

	/// <summary>
	/// Names of the calendar styles of the custom style set.
	/// The value of each name is the key of its DynamicStyle in XStyleSet.
	/// </summary>
	internal static class XCalendarStyles
	{
		internal const string PaneGrid = "Calendar.PaneGrid";
		internal const string Header = "Calendar.Header";
		internal const string HeaderText = "Calendar.HeaderText";
		internal const string DayHeader = "Calendar.DayHeader";
		internal const string DayTrail = "Calendar.DayTrail";
		internal const string DayToday = "Calendar.DayToday";
		internal const string Day = "Calendar.Day";
		internal const string DayCellFocused = "Calendar.DayCellFocused";
		internal const string DayCell = "Calendar.DayCell";
		internal const string BottomCell = "Calendar.BottomCell";
		internal const string PrevButton = "Calendar.PrevButton";
		internal const string NextButton = "Calendar.NextButton";
		internal const string PrevNextArrow = "Calendar.PrevNextArrow";
		internal const string TodayDemo = "Calendar.TodayDemo";
		internal const string TodayDemoText = "Calendar.TodayDemoText";
	}
}
