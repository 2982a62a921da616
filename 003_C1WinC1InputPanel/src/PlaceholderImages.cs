using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms.VisualStyles;

namespace C1.Win.C1InputPanel.Util
{
	/// <summary>
	/// Blank placeholder images standing in for the theme art, which does not ship with this
	/// build. A theme strip gets the frame count and direction that ThemeImages slices it by, so
	/// every state finds its (blank) frame.
	/// </summary>
	internal static class PlaceholderImages
	{
		/// <summary>Size of one frame of a placeholder strip.</summary>
		internal const int FrameSize = 16;

		/// <summary>
		/// Item name (the middle part of "VisualStyle.Item.png") → enum whose member count is the
		/// frame count, and whether the frames are stacked (true) or side by side (false).
		/// Items not listed are single images.
		/// </summary>
		private static readonly Dictionary<string, KeyValuePair<Type, bool>> _strips = new Dictionary<string, KeyValuePair<Type, bool>>
		{
			{ "CheckBox", Strip(typeof(CheckBoxState), false) },
			{ "ComboBoxDropDown", Strip(typeof(ComboBoxDropDownState), false) },
			{ "ComboBoxTextArea", Strip(typeof(TextAreaState), false) },
			{ "DatePickerDropDownArrow", Strip(typeof(DatePickerDropDownArrowState), true) },
			{ "DayCell", Strip(typeof(DayCellState), true) },
			{ "DropDownArrow", Strip(typeof(DropDownArrowState), true) },
			{ "GroupCollapsed", Strip(typeof(GroupCollapsedState), true) },
			{ "ImageCell", Strip(typeof(ImageCellStyle), false) },
			{ "MonthButton", Strip(typeof(MonthYearButtonState), false) },
			{ "PopupGripPanel", Strip(typeof(GripPanelStyle), true) },
			{ "ProgressBarProgress", Strip(typeof(ProgressBarProgressState), true) },
			{ "RadioButton", Strip(typeof(RadioButtonState), false) },
			{ "ScrollBarHArrow", Strip(typeof(ScrollBarArrowState), false) },
			{ "ScrollBarHButton", Strip(typeof(ScrollBarButtonState), false) },
			{ "ScrollBarHGripper", Strip(typeof(ScrollBarGripperState), false) },
			{ "ScrollBarHThumb", Strip(typeof(ScrollBarThumbState), true) },
			{ "ScrollBarHTrack", Strip(typeof(ScrollBarTrackState), false) },
			{ "ScrollBarVArrow", Strip(typeof(ScrollBarArrowState), true) },
			{ "ScrollBarVButton", Strip(typeof(ScrollBarButtonState), false) },
			{ "ScrollBarVGripper", Strip(typeof(ScrollBarGripperState), false) },
			{ "ScrollBarVThumb", Strip(typeof(ScrollBarThumbState), false) },
			{ "ScrollBarVTrack", Strip(typeof(ScrollBarTrackState), false) },
			{ "SliderButton", Strip(typeof(SliderButtonState), false) },
			{ "SliderHThumb", Strip(typeof(SliderThumbState), false) },
			{ "SliderVThumb", Strip(typeof(SliderThumbState), true) },
			{ "SpinUpDownArrow", Strip(typeof(SpinUpDownArrowState), true) },
			{ "SpinUpDownButton", Strip(typeof(SpinUpDownButtonState), true) },
			{ "SplitButton", Strip(typeof(SplitButtonState), false) },
			{ "SplitDropDown", Strip(typeof(SplitDropDownState), false) },
			{ "SplitOuter", Strip(typeof(SplitOuterState), false) },
			{ "StackScrollArrowV", Strip(typeof(StackScrollArrowState), true) },
			{ "StackScrollButton", Strip(typeof(StackScrollButtonState), false) },
			{ "SubMenuArrow", Strip(typeof(SubMenuArrowState), false) },
			{ "TextBoxTextArea", Strip(typeof(TextAreaState), false) },
			{ "ToggleButton", Strip(typeof(ToggleButtonState), false) },
			{ "ToolBarButton", Strip(typeof(ToolBarButtonState), false) },
			{ "YearButton", Strip(typeof(MonthYearButtonState), false) },
		};

		private static KeyValuePair<Type, bool> Strip(Type states, bool vertical)
		{
			return new KeyValuePair<Type, bool>(states, vertical);
		}

		/// <summary>
		/// A blank strip for a theme resource name "VisualStyle.Item.png".
		/// </summary>
		internal static Image CreateThemeStrip(string resourceName)
		{
			string[] parts = resourceName.Split('.');
			string item = parts.Length >= 2 ? parts[parts.Length - 2] : resourceName;
			KeyValuePair<Type, bool> strip;
			if (!_strips.TryGetValue(item, out strip))
				return CreateBlank(FrameSize, FrameSize);
			int frames = Enum.GetNames(strip.Key).Length;
			return strip.Value
				? CreateBlank(FrameSize, FrameSize * frames)
				: CreateBlank(FrameSize * frames, FrameSize);
		}

		/// <summary>
		/// A fully transparent bitmap.
		/// </summary>
		internal static Image CreateBlank(int width, int height)
		{
			Bitmap bmp = new Bitmap(width, height, PixelFormat.Format32bppArgb);
			using (Graphics g = Graphics.FromImage(bmp))
				g.Clear(Color.Transparent);
			return bmp;
		}
	}
}
