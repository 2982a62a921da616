/*
 * Supplies themed bitmaps for the input panel's drawing code, with one lazily created cache object
 * per VisualStyle. GetInstance hands out the shared object for a style. Each accessor maps a
 * PanelItem to its name and loads the PNG resource, prefixed by the style name, through GetImage,
 * which keeps it in a dictionary so later calls reuse it. Accessors for stateful parts pass that
 * image, the state's integer value and the member count of the state's enum to
 * InputUtil.ExtractImageH or ExtractImageV. Stateless parts return the loaded image itself.
 * Nothing in the class ever removes an instance or a cached image.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// The constructor is private, so objects are created only through GetInstance, and each style
	/// has at most one cache.
	/// </summary>
	internal class ThemeImages
	{
		#region members

		/// <summary>
		/// Indexed by (int)VisualStyle and sized by the number of VisualStyle names, which assumes
		/// the style values run 0, 1, 2 and so on without gaps. A value at or past the name count
		/// would throw IndexOutOfRangeException.
		/// </summary>
		static ThemeImages[] _instances = new ThemeImages[Enum.GetNames(typeof(VisualStyle)).Length];
		/// <summary>
		/// Enum.GetNames returns names ordered by value, and PanelItem uses default values starting
		/// at 0, so _names[(int)item] is that member's own name. For example, PanelItem.DayCell is
		/// 7 and _names[7] is "DayCell".
		/// </summary>
		static string[] _names = Enum.GetNames(typeof(PanelItem));	
		/// <summary>
		/// Each count is the number of names in a state or style enum, computed once when the type
		/// initializes and passed to the extract helpers with the state's value. Adding or removing
		/// a member in one of these enums changes the count that every accessor using it passes.
		/// </summary>
		static int _countVisualStyles_CheckBoxState = Enum.GetNames(typeof(System.Windows.Forms.VisualStyles.CheckBoxState)).Length;
		static int _countVisualStyles_ComboBoxDropDownState = Enum.GetNames(typeof(ComboBoxDropDownState)).Length;
		static int _countVisualStyles_DatePickerDropDownArrowState = Enum.GetNames(typeof(DatePickerDropDownArrowState)).Length;
		static int _countVisualStyles_DayCellState = Enum.GetNames(typeof(DayCellState)).Length;
		static int _countVisualStyles_DropDownArrowState = Enum.GetNames(typeof(DropDownArrowState)).Length;
		static int _countVisualStyles_GripPanelStyle = Enum.GetNames(typeof(GripPanelStyle)).Length;
		static int _countVisualStyles_GroupCollapsedState = Enum.GetNames(typeof(GroupCollapsedState)).Length;
		static int _countVisualStyles_ImageCellStyle = Enum.GetNames(typeof(ImageCellStyle)).Length;
		static int _countVisualStyles_MonthYearButtonState = Enum.GetNames(typeof(MonthYearButtonState)).Length;
		static int _countVisualStyles_ProgressBarProgressState = Enum.GetNames(typeof(ProgressBarProgressState)).Length;
		static int _countVisualStyles_RadioButtonState = Enum.GetNames(typeof(System.Windows.Forms.VisualStyles.RadioButtonState)).Length;
		static int _countVisualStyles_ScrollBarArrowState = Enum.GetNames(typeof(ScrollBarArrowState)).Length;
		static int _countVisualStyles_ScrollBarButtonState = Enum.GetNames(typeof(ScrollBarButtonState)).Length;
		static int _countVisualStyles_ScrollBarGripperState = Enum.GetNames(typeof(ScrollBarGripperState)).Length;
		static int _countVisualStyles_ScrollBarThumbState = Enum.GetNames(typeof(ScrollBarThumbState)).Length;
		static int _countVisualStyles_ScrollBarTrackState = Enum.GetNames(typeof(ScrollBarTrackState)).Length;
		static int _countVisualStyles_SliderButtonState = Enum.GetNames(typeof(SliderButtonState)).Length;
		static int _countVisualStyles_SliderThumbState = Enum.GetNames(typeof(SliderThumbState)).Length;
		static int _countVisualStyles_SpinUpDownArrowState = Enum.GetNames(typeof(SpinUpDownArrowState)).Length;
		static int _countVisualStyles_SpinUpDownButtonState = Enum.GetNames(typeof(SpinUpDownButtonState)).Length;
		static int _countVisualStyles_SplitButtonState = Enum.GetNames(typeof(SplitButtonState)).Length;
		static int _countVisualStyles_SplitDropDownState = Enum.GetNames(typeof(SplitDropDownState)).Length;
		static int _countVisualStyles_SplitOuterState = Enum.GetNames(typeof(SplitOuterState)).Length;
		static int _countVisualStyles_StackScrollArrowState = Enum.GetNames(typeof(StackScrollArrowState)).Length;
		static int _countVisualStyles_StackScrollButtonState = Enum.GetNames(typeof(StackScrollButtonState)).Length;
		static int _countVisualStyles_SubMenuArrowState = Enum.GetNames(typeof(SubMenuArrowState)).Length;
		static int _countVisualStyles_TextAreaState = Enum.GetNames(typeof(TextAreaState)).Length;
		static int _countVisualStyles_ToggleButtonState = Enum.GetNames(typeof(ToggleButtonState)).Length;
		static int _countVisualStyles_ToolBarButtonState = Enum.GetNames(typeof(ToolBarButtonState)).Length;

		/// <summary>
		/// Keyed by the bare PanelItem name, with no prefix or extension. It holds every whole
		/// image loaded for this style, including the full images the extract helpers receive.
		/// </summary>
		Dictionary<string, Image> _imagesPreloader;
		VisualStyle _visualStyle;
		/// <summary>
		/// The style name plus a dot, prepended to each resource name so each style reads its own
		/// set of images.
		/// </summary>
		string _resourcePrefix;

		#endregion // members

		#region static instance

		/// <summary>
		/// Creates the instance on first request and stores it in the slot for that style. Later
		/// calls return the same object, so all callers share its cache and the images in it.
		/// </summary>
		internal static ThemeImages GetInstance(VisualStyle visualStyle)
		{
			ThemeImages instance = _instances[(int)visualStyle];
			if (instance == null)
			{
				instance = new ThemeImages(visualStyle);
				_instances[(int)visualStyle] = instance;
			}
			return instance;
		}

		private ThemeImages(VisualStyle panelStyle)
		{
			_visualStyle = panelStyle;
			// For a style whose ToString() gives S, the prefix is "S." and the DayCell item loads
			// "S.DayCell.png".
			_resourcePrefix = panelStyle.ToString() + ".";
			_imagesPreloader = new Dictionary<string, Image>();
		}
	
		#endregion // static instance

		#region internals

		/// <summary>
		/// Checks the cache first. On a miss it loads the resource, stores whatever value comes
		/// back and returns it, so each name is loaded at most once per instance. If loading
		/// throws, Add is never reached and the next call tries again. The images returned here are
		/// shared by every caller of this style, so callers must not dispose them.
		/// </summary>
		private Image GetImage(string name)
		{
			Image retVal = null;
			if (!_imagesPreloader.TryGetValue(name, out retVal))
			{
				retVal = InputUtil.GetImageFromResource(_resourcePrefix + name + ".png");
				_imagesPreloader.Add(name, retVal);
			}
			return retVal;
		}

		/// <summary>
		/// Converts the item to its name through _names, which relies on the value-to-name ordering
		/// described there.
		/// </summary>
		private Image GetImage(PanelItem panelItem)
		{
			return GetImage(_names[(int)panelItem]);
		}

		#endregion // internals

		#region public

		#region calendar day
		/// <summary>
		/// Hands ExtractImageV the whole DayCell image, the state's integer value and the
		/// DayCellState name count. The stateful accessors below follow the same pattern, each with
		/// its own item, helper and count.
		/// </summary>
		internal Image GetDayCell(DayCellState state)
		{
			return InputUtil.ExtractImageV(GetImage(PanelItem.DayCell), (int)state, _countVisualStyles_DayCellState);
		}
		#endregion

		#region calendar header
		/// <summary>
		/// Stateless parts return the cached image itself rather than a piece of it.
		/// </summary>
		internal Image GetCalendarHeader()
		{
			return GetImage(PanelItem.CalendarHeader);
		}

		/// <summary>
		/// The month and year buttons read separate images, but both take their index and count
		/// from MonthYearButtonState.
		/// </summary>
		internal Image GetMonthButton(MonthYearButtonState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.MonthButton), (int)state, _countVisualStyles_MonthYearButtonState);
		}

		internal Image GetYearButton(MonthYearButtonState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.YearButton), (int)state, _countVisualStyles_MonthYearButtonState);
		}
		#endregion

		#region group header
		internal Image GetGroupHeader()
		{
			return GetImage(PanelItem.GroupHeader);
		}

		/// <summary>
		/// Passed to ExtractImageV with the GroupCollapsedState count.
		/// </summary>
		internal Image GetGroupCollapsed(GroupCollapsedState state)
		{
			return InputUtil.ExtractImageV(GetImage(PanelItem.GroupCollapsed), (int)state, _countVisualStyles_GroupCollapsedState);
		}
		#endregion

		#region control items
		internal Image GetDropDownArrow(DropDownArrowState state)
		{
			return InputUtil.ExtractImageV(GetImage(PanelItem.DropDownArrow), (int)state, _countVisualStyles_DropDownArrowState);
		}

		/// <summary>
		/// Indexed by ImageCellStyle rather than by a state enum.
		/// </summary>
		internal Image GetImageCell(ImageCellStyle style)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.ImageCell), (int)style, _countVisualStyles_ImageCellStyle);
		}
		#endregion

		#region scroll bar
		/// <summary>
		/// The horizontal arrow goes through ExtractImageH, while the vertical arrow further down
		/// goes through ExtractImageV; both use the ScrollBarArrowState count.
		/// </summary>
		internal Image GetScrollBarHArrow(ScrollBarArrowState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.ScrollBarHArrow), (int)state, _countVisualStyles_ScrollBarArrowState);
		}

		internal Image GetScrollBarHButton(ScrollBarButtonState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.ScrollBarHButton), (int)state, _countVisualStyles_ScrollBarButtonState);
		}

		internal Image GetScrollBarHGripper(ScrollBarGripperState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.ScrollBarHGripper), (int)state, _countVisualStyles_ScrollBarGripperState);
		}

		/// <summary>
		/// Among the horizontal scroll bar parts, only the thumb is passed to ExtractImageV.
		/// </summary>
		internal Image GetScrollBarHThumb(ScrollBarThumbState state)
		{
			return InputUtil.ExtractImageV(GetImage(PanelItem.ScrollBarHThumb), (int)state, _countVisualStyles_ScrollBarThumbState);
		}

		internal Image GetScrollBarHTrack(ScrollBarTrackState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.ScrollBarHTrack), (int)state, _countVisualStyles_ScrollBarTrackState);
		}
		#endregion scroll bar
		internal Image GetScrollBarVArrow(ScrollBarArrowState state)
		{
			return InputUtil.ExtractImageV(GetImage(PanelItem.ScrollBarVArrow), (int)state, _countVisualStyles_ScrollBarArrowState);
		}

		internal Image GetScrollBarVButton(ScrollBarButtonState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.ScrollBarVButton), (int)state, _countVisualStyles_ScrollBarButtonState);
		}

		internal Image GetScrollBarVGripper(ScrollBarGripperState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.ScrollBarVGripper), (int)state, _countVisualStyles_ScrollBarGripperState);
		}

		/// <summary>
		/// The vertical thumb goes through ExtractImageH. It shares the ScrollBarThumbState count
		/// with the horizontal thumb.
		/// </summary>
		internal Image GetScrollBarVThumb(ScrollBarThumbState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.ScrollBarVThumb), (int)state, _countVisualStyles_ScrollBarThumbState);
		}

		internal Image GetScrollBarVTrack(ScrollBarTrackState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.ScrollBarVTrack), (int)state, _countVisualStyles_ScrollBarTrackState);
		}

		#region splitter
		/// <summary>
		/// All three split parts use ExtractImageH, each with the count of its own state enum.
		/// </summary>
		internal Image GetSplitButton(SplitButtonState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.SplitButton), (int)state, _countVisualStyles_SplitButtonState);
		}

		internal Image GetSplitDropDown(SplitDropDownState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.SplitDropDown), (int)state, _countVisualStyles_SplitDropDownState);
		}

		internal Image GetSplitOuter(SplitOuterState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.SplitOuter), (int)state, _countVisualStyles_SplitOuterState);
		}
		#endregion

		#region spin up down
		/// <summary>
		/// Both spin parts go through ExtractImageV.
		/// </summary>
		internal Image GetSpinUpDownArrow(SpinUpDownArrowState state)
		{
			return InputUtil.ExtractImageV(GetImage(PanelItem.SpinUpDownArrow), (int)state, _countVisualStyles_SpinUpDownArrowState);
		}

		internal Image GetSpinUpDownButton(SpinUpDownButtonState state)
		{
			return InputUtil.ExtractImageV(GetImage(PanelItem.SpinUpDownButton), (int)state, _countVisualStyles_SpinUpDownButtonState);
		}
		#endregion

		#region stack scroll
		internal Image GetStackScrollArrowV(StackScrollArrowState state)
		{
			return InputUtil.ExtractImageV(GetImage(PanelItem.StackScrollArrowV), (int)state, _countVisualStyles_StackScrollArrowState);
		}

		/// <summary>
		/// The arrow above uses ExtractImageV, while this button uses ExtractImageH.
		/// </summary>
		internal Image GetStackScrollButton(StackScrollButtonState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.StackScrollButton), (int)state, _countVisualStyles_StackScrollButtonState);
		}
		#endregion

		#region sub menu arrow
		internal Image GetSubMenuArrow(SubMenuArrowState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.SubMenuArrow), (int)state, _countVisualStyles_SubMenuArrowState);
		}
		#endregion

		#region text box
		/// <summary>
		/// Shares TextAreaState and its count with GetComboBoxTextArea but reads the
		/// TextBoxTextArea image.
		/// </summary>
		internal Image GetTextBoxTextArea(TextAreaState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.TextBoxTextArea), (int)state, _countVisualStyles_TextAreaState);
		}
		#endregion

		#region toggle button
		internal Image GetToggleButton(ToggleButtonState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.ToggleButton), (int)state, _countVisualStyles_ToggleButtonState);
		}
		#endregion

		#region tool bar button
		internal Image GetToolBarButton(ToolBarButtonState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.ToolBarButton), (int)state, _countVisualStyles_ToolBarButtonState);
		}
		#endregion toolbar button

		#region menu
		internal Image GetMenuGroupHeader()
		{
			return GetImage(PanelItem.MenuGroupHeader);
		}

		internal Image GetMenuPopupBackground()
		{
			return GetImage(PanelItem.MenuPopupBackground);
		}

		internal Image GetMenuSeparator()
		{
			return GetImage(PanelItem.MenuSeparator);
		}
		#endregion menu

		#region popup form
		/// <summary>
		/// Indexed by GripPanelStyle and passed to ExtractImageV, while the resize gripper below is
		/// returned whole.
		/// </summary>
		internal Image GetPopupGripPanel(GripPanelStyle style)
		{
			return InputUtil.ExtractImageV(GetImage(PanelItem.PopupGripPanel), (int)style, _countVisualStyles_GripPanelStyle);
		}

		internal Image GetPopupResizeGripper()
		{
			return GetImage(PanelItem.PopupResizeGripper);
		}
		#endregion popup form

		#region progress bar
		internal Image GetProgressBar()
		{
			return GetImage(PanelItem.ProgressBar);
		}

		/// <summary>
		/// The progress bar background is returned whole, and only the progress fill is indexed by
		/// state, through ExtractImageV.
		/// </summary>
		internal Image GetProgressBarProgress(ProgressBarProgressState state)
		{
			return InputUtil.ExtractImageV(GetImage(PanelItem.ProgressBarProgress), (int)state, _countVisualStyles_ProgressBarProgressState);
		}
		#endregion progress bar

		#region slider
		internal Image GetSliderButton(SliderButtonState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.SliderButton), (int)state, _countVisualStyles_SliderButtonState);
		}

		/// <summary>
		/// The horizontal and vertical thumbs share SliderThumbState, going through ExtractImageH
		/// and ExtractImageV respectively. The ticks and tracks are returned whole.
		/// </summary>
		internal Image GetSliderHThumb(SliderThumbState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.SliderHThumb), (int)state, _countVisualStyles_SliderThumbState);
		}

		internal Image GetSliderHTick()
		{
			return GetImage(PanelItem.SliderHTick);
		}

		internal Image GetSliderHTrack()
		{
			return GetImage(PanelItem.SliderHTrack);
		}

		internal Image GetSliderVThumb(SliderThumbState state)
		{
			return InputUtil.ExtractImageV(GetImage(PanelItem.SliderVThumb), (int)state, _countVisualStyles_SliderThumbState);
		}

		internal Image GetSliderVTick()
		{
			return GetImage(PanelItem.SliderVTick);
		}

		internal Image GetSliderVTrack()
		{
			return GetImage(PanelItem.SliderVTrack);
		}
		#endregion slider

		#region combo box
		internal Image GetComboBoxItemSelection()
		{
			return GetImage(PanelItem.ComboBoxItemSelection);
		}

		internal Image GetComboBoxPopupBackground()
		{
			return GetImage(PanelItem.ComboBoxPopupBackground);
		}

		/// <summary>
		/// Only the drop-down part and the text area are indexed by state; the selection and popup
		/// background images are returned whole.
		/// </summary>
		internal Image GetComboBoxDropDown(ComboBoxDropDownState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.ComboBoxDropDown), (int)state, _countVisualStyles_ComboBoxDropDownState);
		}

		internal Image GetComboBoxTextArea(TextAreaState state)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.ComboBoxTextArea), (int)state, _countVisualStyles_TextAreaState);
		}
		#endregion combo box

		#region check box
		/// <summary>
		/// Takes a raw int instead of an enum, so stateIndex is not range-checked here. The count
		/// is the number of names in System.Windows.Forms.VisualStyles.CheckBoxState, which is
		/// twelve.
		/// </summary>
		internal Image GetCheckBox(int stateIndex)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.CheckBox), stateIndex, _countVisualStyles_CheckBoxState);
		}
		#endregion

		#region radio button
		/// <summary>
		/// Also takes a raw index. The count comes from
		/// System.Windows.Forms.VisualStyles.RadioButtonState, which has eight names.
		/// </summary>
		internal Image GetRadioButton(int stateIndex)
		{
			return InputUtil.ExtractImageH(GetImage(PanelItem.RadioButton), stateIndex, _countVisualStyles_RadioButtonState);
		}
		#endregion radio button

		#region datepicker
		/// <summary>
		/// Passed to ExtractImageV with the DatePickerDropDownArrowState count.
		/// </summary>
		internal Image GetDatePickerDropDownArrow(DatePickerDropDownArrowState state)
		{
			return InputUtil.ExtractImageV(GetImage(PanelItem.DatePickerDropDownArrow), (int)state, _countVisualStyles_DatePickerDropDownArrowState);
		}
		#endregion

		#endregion public

		#region PanelItem
		/// <summary>
		/// Each member's name, with the style prefix in front and ".png" after it, is the resource
		/// GetImage loads, so renaming a member changes which resource it expects. Members must
		/// keep default sequential values for the _names lookup to return the right name.
		/// </summary>
		enum PanelItem 
		{
			CalendarHeader,
			CheckBox,
			ComboBoxDropDown,
			ComboBoxItemSelection,
			ComboBoxPopupBackground,
			ComboBoxTextArea,
			DatePickerDropDownArrow,
			DayCell,
			DropDownArrow,
			GroupCollapsed,
			GroupHeader,
			ImageCell,
			MenuGroupHeader,
			MenuPopupBackground,
			MenuSeparator,
			MonthButton,
			PopupGripPanel,
			PopupResizeGripper,
			ProgressBar,
			ProgressBarProgress,
			RadioButton,
			ScrollBarHArrow,
			ScrollBarHButton,
			ScrollBarHGripper,
			ScrollBarHThumb,
			ScrollBarHTrack,
			ScrollBarVArrow,
			ScrollBarVButton,
			ScrollBarVGripper,
			ScrollBarVThumb,
			ScrollBarVTrack,
			SliderButton,
			SliderHThumb,
			SliderHTick,
			SliderHTrack,
			SliderVThumb,
			SliderVTick,
			SliderVTrack,
			SpinUpDownArrow,
			SpinUpDownButton,
			SplitButton,
			SplitDropDown,
			SplitOuter,
			StackScrollArrowV,
			StackScrollButton,
			SubMenuArrow,
			TextBoxTextArea,
			ToggleButton,
			ToolBarButton,
			YearButton
		}
		#endregion // PanelItem
	}
}
