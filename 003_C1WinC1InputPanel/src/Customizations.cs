/*
 * CustomStyle keeps per-component overrides (font, font padding, fore color, horizontal and
 * vertical alignment) and lays them over theme Style objects; each Get and Customize method that
 * changes a style works on s.Clone() and returns it, rather than editing the style passed in. The
 * setters call OnChanged only when the value actually differs, and OnChanged re-themes the owning
 * element and marks its layout dirty, except on copies made by Clone. Custom fonts are scaled by
 * the owning panel's FontZoomFactor, and the last scaled font is cached for that factor.
 * InputConst collects timing, size and default-value constants used by the input elements.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using C1.Win.C1InputPanel.Localization;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
	#region CustomStyle

	internal class CustomStyle
	{
		/// <summary>
		/// Owner of these overrides: its InputPanel supplies the zoom factor and its XInputElement
		/// is re-themed when a value changes.
		/// </summary>
		private InputComponent component;

		private Font font = null;
		/// <summary>
		/// Cache for GetZoomedFont; 0 means nothing cached, so the next call rebuilds the scaled
		/// font.
		/// </summary>
		private float lastFontZoomFactor = 0f;
		private Font lastZoomedFont = null;
		private bool fontPadding = false;
		private Color foreColor = Color.Empty;
		private InputContentAlignment horzAlign = InputContentAlignment.Default;
		private InputContentAlignment vertAlign = InputContentAlignment.Default;
		/// <summary>
		/// True only on copies from Clone, where it stops OnChanged from touching the shared
		/// component.
		/// </summary>
		private bool counting = false;

		internal CustomStyle(InputComponent component)
		{
			this.component = component;
		}

		internal Font Font
		{
			get {
				return font;
			}
			set {
				if (value != Font)
				{
					font = value;
					// Resetting the cached factor forces GetZoomedFont to rescale the new font
					// instead of returning the old one.
					lastFontZoomFactor = 0f;
					OnChanged();
				}
			}
		}

		internal bool FontPadding
		{
			get {
				return fontPadding;
			}
			set {
				if (value != FontPadding)
				{
					fontPadding = value;
					OnChanged();
				}
			}
		}

		internal Color ForeColor
		{
			get {
				return foreColor;
			}
			set {
				if (value != ForeColor)
				{
					foreColor = value;
					OnChanged();
				}
			}
		}
		
		internal InputContentAlignment HorizontalAlign
		{
			get {
				return horzAlign;
			}
			set {
				if (value != HorizontalAlign)
				{
					horzAlign = value;
					OnChanged();
				}
			}
		}

		internal InputContentAlignment VerticalAlign
		{
			get {
				return vertAlign;
			}
			set {
				if (value != VerticalAlign)
				{
					vertAlign = value;
					OnChanged();
				}
			}
		}

		/// <summary>
		/// Padding is always copied from the component into a Thickness; alignments are copied only
		/// when not Default, and the cast maps InputContentAlignment to Alignment by underlying
		/// numeric value.
		/// </summary>
		internal Style GetElementStyle(XInputElement inputElement, Style s)
		{
			s = s.Clone();

			// assign padding
			Padding padding = inputElement.InputComponent.Padding;
			s.Padding = new C1.Framework.Thickness(padding.Left, padding.Top, padding.Right, padding.Bottom);

			// assign alignment, if it's set
			if (HorizontalAlign != InputContentAlignment.Default)
				s.HorizontalAlignment = (Alignment)HorizontalAlign;
			if (VerticalAlign != InputContentAlignment.Default)
				s.VerticalAlignment = (Alignment)VerticalAlign;

			return s;
		}

		/// <summary>
		/// Clones at most once: up front when forceClone is set, otherwise only when a font or
		/// FontPadding must be written; with forceClone false and no overrides, the same instance
		/// comes back. ForeColor is not applied here; callers use GetForeColor.
		/// </summary>
		internal Style GetTextStyle(Style s, bool forceClone)
		{
			bool forceCloned = false;
			if (forceClone)
			{
				s = s.Clone();
				forceCloned = true;
			}

			// assign font, if it's set
			Font f = Font;
			if (f != null)
			{
				if (!forceCloned)
				{
					s = s.Clone();
					forceCloned = true;
				}
				s.Font = GetZoomedFont();
			}

			// assign FontPadding, if it's set
			if (FontPadding)
			{
				if (!forceCloned)
				{
					s = s.Clone();
					forceCloned = true;
				}
				s.FontPadding = true;
			}

			return s;
		}

		/// <summary>
		/// Empty means no override, so with an Empty override and Red passed in the result is Red.
		/// </summary>
		internal Color GetForeColor(Color foreColor)
		{
			if (ForeColor.IsEmpty)
				return foreColor;
			else
				return ForeColor;
		}

		/// <summary>
		/// Applies the overrides to the clone and to its Hot, Pressed, HotPressed and Disabled
		/// states; states that are null are skipped inside CustomizeStyleState.
		/// </summary>
		internal Style CustomizeStyle(Style s)
		{
			s = s.Clone();
			CustomizeStyleState(s);
			CustomizeStyleState(s.Hot);
			CustomizeStyleState(s.Pressed);
			CustomizeStyleState(s.HotPressed);
			CustomizeStyleState(s.Disabled);
			return s;
		}

		private void CustomizeStyleState(Style s)
		{
			if (s != null)
			{
				// customize Font
				if (Font != null)
				{
					s.Font = GetZoomedFont();
				}

				// customize ForeColor
				if (!ForeColor.IsEmpty)
				{
					s.ForeColor = ForeColor;
				}

				// customize FontPadding
				if (FontPadding)
				{
					s.FontPadding = true;
				}

				// assign alignment, if it's set
				if (HorizontalAlign != InputContentAlignment.Default)
					s.HorizontalAlignment = (Alignment)HorizontalAlign;
				if (VerticalAlign != InputContentAlignment.Default)
					s.VerticalAlignment = (Alignment)VerticalAlign;
			}
		}

		/// <summary>
		/// Font and FontPadding go to both the base and Disabled states, but ForeColor only to the
		/// base. If no ForeColor override is set, the panel's ForeColor is used, and if that is
		/// also Empty the theme's color stays.
		/// </summary>
		internal Style CustomizeTextStyle(InputTheme.StyleSet tss, XInputElement element, bool outer)
		{
			Style s = (outer) ? tss[CoreStyles.OuterText] : tss[CoreStyles.InnerText];
			s = s.Clone();

			if (Font != null)
			{
				Font customFont = GetZoomedFont();
				s.Font = customFont;
				if (s.Disabled != null)
					s.Disabled.Font = customFont;
			}
			
			if (FontPadding)
			{
				s.FontPadding = true;
				if (s.Disabled != null)
					s.Disabled.FontPadding = true;
			}

			if (!ForeColor.IsEmpty)
			{
				s.ForeColor = ForeColor;
			}
			else
			{
				// The panel can be null, and then the theme color is kept.
				C1InputPanel panel = element.InputComponent.InputPanel;
				if (panel != null)
					if (!panel.ForeColor.IsEmpty)
						s.ForeColor = panel.ForeColor;
			}
			
			return s;
		}

		internal CustomStyle Clone()
		{
			// MemberwiseClone shares the component, the font and the cached zoomed font with the
			// original.
			CustomStyle cs = (CustomStyle)MemberwiseClone();
			cs.counting = true;
			return cs;
		}

		/// <summary>
		/// Only called when Font is non-null. With no panel, or a zoom within 0.00001 of 1, the
		/// unscaled font is returned and nothing is cached. Example: size 8.25 at factor 1.1 gives
		/// 9.075 after rounding to three decimals; a later call with factor 1.1 returns that cached
		/// font.
		/// </summary>
		private Font GetZoomedFont()
		{
			Font f = this.font;
			C1InputPanel panel = this.component.InputPanel;
			if (panel != null)
			{
				float zoomFactor = panel.FontZoomFactor;
				// A factor equal to the cached one reuses the stored font without creating a new
				// Font.
				if (this.lastFontZoomFactor == zoomFactor)
				{
					f = this.lastZoomedFont;
				}
				else if (Math.Abs(zoomFactor - 1.0f) > 0.00001f)
				{
					// calculate and store zoomed font
					float zoomedSize = (float)(Math.Round(f.Size * zoomFactor * 1000d) / 1000d);
					f = new Font(f.FontFamily, zoomedSize, f.Style, f.Unit, f.GdiCharSet, f.GdiVerticalFont);
					this.lastZoomedFont = f;
					this.lastFontZoomFactor = zoomFactor;
				}
			}
			return f;
		}

		private void OnChanged()
		{
			if (!counting)
			{
				// The theme is reapplied before the layout is marked dirty, so the next layout
				// pass measures with the new style.
				this.component.XInputElement.ReapplyTheme();

				// Mark element's layout as dirty
				((Element)this.component.XInputElement).SetDirty();
			}
		}
	}

	#endregion

	#region Constants

	internal static class InputConst
	{
		// Events' delays
		internal const long DropDown_CloseUpInterval = 2000000L;
		internal const int ScrollingTimer_Interval = 80; // milliseconds
		internal const int MenuTimer_Interval = 100; // milliseconds
		internal const long MenuItem_HoveringPause = 3200000;
		internal const long Option_MouseEnterPause = 1500000;
		internal const int ToolTip_DefaultAutoPopDelay = 5000; // milliseconds
		internal const int ToolTip_DefaultAutomaticDelay = 500; // milliseconds

		// General Constants
		internal static readonly Padding PanelDefaultPadding = new Padding(2, 2, 2, 2);
		internal const int ErrorFrame_DefaultThickness = 2;
		/// <summary>
		/// Static readonly strings are read from the localization resources once, when the type is
		/// initialized, and do not follow later culture changes.
		/// </summary>
		internal static readonly string DataNavigator_WrongPositionText = Strings.Misc.IncorrectPositionNumber;
		internal static readonly string PatternNotSetText = Strings.Misc.DefaultItem;
		internal const int ThumbElement_MinSize = 14;
		internal const int UpDown_MinWidth = 20;
		internal static readonly string NumericBox_OutOfRangeText = Strings.Misc.ValueOutOfBounds;

		// Element default sizes
		internal const int ComboBox_ItemListMinHeight = 40;
		internal const int DatePicker_DefaultWidth = 100;
		internal const int Group_DefaultIndent = 8;
		internal const int Menu_MinHeight = 72;
		internal const int MenuItem_Height = 24;
		internal const int MenuItem_ImageCellWidth = 25;
		internal const int Navigator_DefaultPositionWidth = 50;
		internal const int NumericBox_DefaultWidth = 100;
		internal const int ProgressBar_DefaultElementWidth = 100;
		internal const int ProgressBar_DefaultElementHeight = 15;
		internal const int ProgressBar_DefaultHeight = 21;
		internal const int ProgressBar_DefaultWidth = 100 + 6;
		internal const int Separator_DefaultElementHeight = 1;
		internal const int Separator_DefaultHeight = 7;
		internal const int Separator_DefaultWidth = 300;
		internal const int TextBox_DefaultWidth = 100;
		internal const int TrackBar_Thickness = 22;
		internal const int TrackBar_DefaultLength = 120;
		internal const int TrackBar_DefaultMaximum = 10;

		// Element default values
		internal const int DatePicker_DropDownButtonWidth = 30;
		internal const int DatePicker_MinimumYear = 2;
		internal const int DatePicker_MaximumYear = 9998;
		internal static readonly decimal NumericBox_DefaultIncrement = new decimal(1);
		internal static readonly decimal NumericBox_DefaultMaximum = new decimal(100);
		internal static readonly decimal NumericBox_DefaultMinimum = new decimal(0);
		/// <summary>
		/// Evaluates to 29.
		/// </summary>
		internal const int NumericBox_MaxDigitPlaces = 9 + 10 + 10;
		/// <summary>
		/// new decimal(-1, -1, -1, true, 0) sets all 96 mantissa bits with scale 0, which equals
		/// decimal.MinValue; the false form below equals decimal.MaxValue, so these bounds are
		/// about ±7.9228E+28.
		/// </summary>
		internal static readonly double NumericBoxD_MinValue = Convert.ToDouble(new decimal(-1, -1, -1, true, 0));
		internal static readonly double NumericBoxD_MaxValue = Convert.ToDouble(new decimal(-1, -1, -1, false, 0));
		internal static readonly float NumericBoxF_MinValue = Convert.ToSingle(new decimal(-1, -1, -1, true, 0));
		internal static readonly float NumericBoxF_MaxValue = Convert.ToSingle(new decimal(-1, -1, -1, false, 0));
		internal const int ProgressBar_DefaultMaximum = 100;
		internal const int ProgressBar_DefaultMinimum = 0;
		internal const int ProgressBar_DefaultStep = 10;
		internal const int ProgressBar_DefaultValue = 0;
		internal const int SpinButton_DefaultPressDelay = 500; // milliseconds
		internal const int SpinButton_DefaultPressInterval = 150; // milliseconds
		internal const int Menu_DefaultMaxDropDownItems = 0;
		internal const int ComboBox_DefaultMaxDropDownItems = 8;
		internal const int ComboBox_DropDownCellWidth = 16;
		internal static readonly string ComboBox_MismatchValueText = Strings.Misc.ValueOutOfScope;
		internal const int Navigator_DefaultPressDelay = 500; // milliseconds
		internal const int Navigator_DefaultPressInterval = 150; // milliseconds
		internal const int TextBox_DefaultMaxLength = 250;
		internal const int TrackBar_DefaultMinimum = 0;
		internal const int TrackBar_DefaultTickFrequency = 5;
		internal const int TrackBar_DefaultStepFrequency = 1;
		internal const int TrackBar_DefaultValue = 0;
		internal const int TrackBar_DefaultPressDelay = 500; // milliseconds
		internal const int TrackBar_DefaultPressInterval = 150; // milliseconds
	}

	#endregion
}
