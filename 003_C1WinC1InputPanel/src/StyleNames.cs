/*
 * Groups string constants that name styles of the custom style set, split into five static classes
 * by area: core, element, menu, drop-down and calendar. Each value is spelled exactly like its
 * identifier. The string value, not the class it sits in, identifies the style. Some values appear
 * in more than one class (HeaderText, GroupHeaderInner, HeaderTextCell, GroupHeaderOuter,
 * MenuImageCell), so those constants are equal strings and name one key, not two.
 */
namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Names of the basic styles of the custom style set (XStyleSet).
	/// The value of each name is the key of its DynamicStyle in XStyleSet.
	/// </summary>
	internal static class XCoreStyles
	{
		/// <summary>
		/// These are const fields, so every use site compiles the string in directly. Editing a
		/// value here changes the key every caller looks up, so the value must stay equal to the
		/// key under which the style is stored.
		/// </summary>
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
		/// <summary>
		/// Same string as XCalendarStyles.HeaderText, so both constants select one style.
		/// </summary>
		internal const string HeaderText = "HeaderText";
		internal const string OuterText = "OuterText";
	}

	/// <summary>
	/// Names of the styles of the components' elements in the custom style set.
	/// The value of each name is the key of its DynamicStyle in XStyleSet.
	/// </summary>
	internal static class XElementStyles
	{
		/// <summary>
		/// The Left, Right and Top names are whole strings of their own, not built by appending a
		/// side to CheckRadio, so each needs its own entry in the style set.
		/// </summary>
		internal const string CheckRadio = "CheckRadio";
		internal const string CheckImage = "CheckImage";
		internal const string CheckRadioLeft = "CheckRadioLeft";
		internal const string CheckRadioRight = "CheckRadioRight";
		internal const string CheckRadioTop = "CheckRadioTop";
		internal const string ButtonInner = "ButtonInner";
		internal const string ComboTextBox = "ComboTextBox";
		internal const string ComboDropDown = "ComboDropDown";
		internal const string MenuDockPanel = "MenuDockPanel";
		internal const string MenuTextCell = "MenuTextCell";
		internal const string MenuDropDownCell = "MenuDropDownCell";
		internal const string TextBoxElement = "TextBoxElement";
		internal const string NavigatorButton = "NavigatorButton";
		internal const string DatePickerDropDown = "DatePickerDropDown";
		/// <summary>
		/// GroupHeaderInner, HeaderTextCell and GroupHeaderOuter hold the same strings as their
		/// namesakes in XMenuStyles, so either class can be used for the same key.
		/// </summary>
		internal const string GroupHeaderInner = "GroupHeaderInner";
		internal const string HeaderTextCell = "HeaderTextCell";
		internal const string GroupHeaderOuter = "GroupHeaderOuter";
		internal const string CollapsingCell = "CollapsingCell";
		internal const string CollapsingGlyph = "CollapsingGlyph";
		internal const string InputImage = "InputImage";
		internal const string ImageElement = "ImageElement";
		internal const string SpinPanel = "SpinPanel";
		internal const string SpinUpButton = "SpinUpButton";
		internal const string SpinDownButton = "SpinDownButton";
		internal const string SpinUpArrow = "SpinUpArrow";
		internal const string SpinDownArrow = "SpinDownArrow";
		internal const string UpDownTextBox = "UpDownTextBox";
		internal const string OptionElement = "OptionElement";
		internal const string OptionText = "OptionText";
		internal const string InputPanel = "InputPanel";
		internal const string InnerPanel = "InnerPanel";
		internal const string ProgressBarOuter = "ProgressBarOuter";
		internal const string ProgressBarInner = "ProgressBarInner";
		internal const string ProgressBarProgress = "ProgressBarProgress";
		internal const string RadioButtonImage = "RadioButtonImage";
		internal const string RadioInnerImage = "RadioInnerImage";
		internal const string InputSeparator = "InputSeparator";
		internal const string SplitOuter = "SplitOuter";
		internal const string SplitButton = "SplitButton";
		internal const string SplitDropDown = "SplitDropDown";
		/// <summary>
		/// Equal to XMenuStyles.MenuImageCell.
		/// </summary>
		internal const string MenuImageCell = "MenuImageCell";
		internal const string TrackBarButton = "TrackBarButton";
		/// <summary>
		/// Horizontal and vertical track bar names come in matching triples (plain, Dock, Slider),
		/// which keeps each orientation a separate key.
		/// </summary>
		internal const string TrackBarHorizontal = "TrackBarHorizontal";
		internal const string TrackBarDockHorizontal = "TrackBarDockHorizontal";
		internal const string TrackBarSliderHorizontal = "TrackBarSliderHorizontal";
		internal const string TrackBarVertical = "TrackBarVertical";
		internal const string TrackBarDockVertical = "TrackBarDockVertical";
		internal const string TrackBarSliderVertical = "TrackBarSliderVertical";
		/// <summary>
		/// TrackBarThumb has no Horizontal or Vertical variant, unlike the bar, dock and slider
		/// names above.
		/// </summary>
		internal const string TrackBarThumb = "TrackBarThumb";
	}

	/// <summary>
	/// Names of the menu styles of the custom style set.
	/// The value of each name is the key of its DynamicStyle in XStyleSet.
	/// </summary>
	internal static class XMenuStyles
	{
		internal const string MenuItem = "MenuItem";
		internal const string MenuToggleImageCell = "MenuToggleImageCell";
		internal const string MenuLabelCell = "MenuLabelCell";
		internal const string SubmenuArrowCell = "SubmenuArrowCell";
		internal const string GroupHeader = "GroupHeader";
		internal const string GroupHeaderInner = "GroupHeaderInner";
		internal const string HeaderTextCell = "HeaderTextCell";
		internal const string GroupHeaderOuter = "GroupHeaderOuter";
		internal const string ScrollableStack = "ScrollableStack";
		internal const string StackScrollButton = "StackScrollButton";
		/// <summary>
		/// Prev and Next differ only in suffix; they are two keys, so the two arrows can be styled
		/// apart.
		/// </summary>
		internal const string StackScrollArrowVPrev = "StackScrollArrowVPrev";
		internal const string StackScrollArrowVNext = "StackScrollArrowVNext";
		internal const string ItemSeparator = "ItemSeparator";
		/// <summary>
		/// MenuSplit, MenuSplitButton and MenuSplitDropDown are distinct from the element names
		/// SplitOuter, SplitButton and SplitDropDown, so menu split items use keys of their own.
		/// </summary>
		internal const string MenuSplit = "MenuSplit";
		internal const string MenuSplitButton = "MenuSplitButton";
		internal const string MenuSplitDropDown = "MenuSplitDropDown";
		internal const string MenuImageCell = "MenuImageCell";
		internal const string SubmenuArrowElement = "SubmenuArrowElement";
	}

	/// <summary>
	/// Names of the drop-down pane and scroll bar styles of the custom style set.
	/// The value of each name is the key of its DynamicStyle in XStyleSet.
	/// </summary>
	internal static class XDropDownStyles
	{
		internal const string Panel = "Panel";
		/// <summary>
		/// Vertical and horizontal scroll bars each have five names (bar, arrow, button, page,
		/// thumb) with matching parts; the strings differ only by the V or H prefix.
		/// </summary>
		internal const string VScrollBar = "VScrollBar";
		internal const string VScrollArrow = "VScrollArrow";
		internal const string VScrollBarButton = "VScrollBarButton";
		internal const string VScrollBarPage = "VScrollBarPage";
		internal const string VScrollBarThumb = "VScrollBarThumb";
		internal const string ComboGripTopPanel = "ComboGripTopPanel";
		internal const string ComboGripPanel = "ComboGripPanel";
		internal const string ComboGripHandle = "ComboGripHandle";
		internal const string HScrollArrow = "HScrollArrow";
		internal const string HScrollBarButton = "HScrollBarButton";
		internal const string HScrollBarThumb = "HScrollBarThumb";
		internal const string HScrollBarPage = "HScrollBarPage";
		internal const string HScrollBar = "HScrollBar";
	}

	/// <summary>
	/// Names of the calendar styles of the custom style set.
	/// The value of each name is the key of its DynamicStyle in XStyleSet.
	/// </summary>
	internal static class XCalendarStyles
	{
		internal const string PaneGrid = "PaneGrid";
		internal const string Header = "Header";
		internal const string HeaderText = "HeaderText";
		internal const string DayHeader = "DayHeader";
		/// <summary>
		/// Five day-related keys. Day and DayCell are different strings, as are DayToday and
		/// DayCellFocused, so each is looked up by its own name.
		/// </summary>
		internal const string DayTrail = "DayTrail";
		internal const string DayToday = "DayToday";
		internal const string Day = "Day";
		internal const string DayCellFocused = "DayCellFocused";
		internal const string DayCell = "DayCell";
		internal const string BottomCell = "BottomCell";
		/// <summary>
		/// PrevButton and NextButton are separate keys; PrevNextArrow is a single key, not split by
		/// direction.
		/// </summary>
		internal const string PrevButton = "PrevButton";
		internal const string NextButton = "NextButton";
		internal const string PrevNextArrow = "PrevNextArrow";
		internal const string TodayDemo = "TodayDemo";
		internal const string TodayDemoText = "TodayDemoText";
	}
}
