/*
 * Holds every drawing value of the panel's custom look in six sets, each built with a reference
 * back to this style, and turns value changes into a single StyleChanged event. NotifyStyleChanged
 * either raises the event at once or, while BeginUpdate calls are open, only records that
 * something changed so the outermost EndUpdate raises it once. Refresh uses that batching to clear
 * the sets and fill them with the built-in palette, and the constructor calls it so a new style is
 * complete before it is used. Dispose raises the update count with no matching EndUpdate, empties
 * the sets and drops all handlers. Glyphs are drawn here as black polygons on transparent bitmaps.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// The colors, brushes, sizes, flags, fonts and glyphs that the panel draws with in the
	/// VisualStyle.Custom mode. Changes raise StyleChanged; between BeginUpdate and EndUpdate they
	/// are collected and raised once.
	/// </summary>
	public class InputStyle : IDisposable
	{
		#region static

		/// <summary>
		/// Created on the first read of Instance and then kept; nothing in this class disposes it.
		/// </summary>
		private static InputStyle _instance;

		/// <summary>
		/// The shared style of the panels that have no style of their own.
		/// </summary>
		internal static InputStyle Instance
		{
			get
			{
				// Only the first call builds a style; every later call returns that same object.
				if (_instance == null)
					_instance = new InputStyle();
				return _instance;
			}
		}

		/// <summary>
		/// The palette color a new style starts with.
		/// </summary>
		public static ThemeColor DefaultThemeColor
		{
			// The constructor passes this to Refresh.
			get { return ThemeColor.Blue; }
		}

		/// <summary>
		/// The palette lightness a new style starts with.
		/// </summary>
		public static ThemeLightness DefaultThemeLightness
		{
			get { return ThemeLightness.LightGray; }
		}

		#endregion

		#region fields

		/// <summary>
		/// All six sets are readonly and created in the constructor, so they live exactly as long
		/// as the style.
		/// </summary>
		private readonly StyleBrushSet _brushSet;
		private readonly StyleColorSet _colorSet;
		private readonly StyleConstSet _constSet;
		private readonly StyleFlagSet _flagSet;
		private readonly StyleFontSet _fontSet;
		private readonly StyleGlyphSet _glyphSet;
		/// <summary>
		/// Depth of open BeginUpdate calls; while it is above zero, change reports are held back.
		/// </summary>
		private int _updateCount;
		/// <summary>
		/// Set by NotifyStyleChanged while updates are open, then read and reset by the outermost
		/// EndUpdate.
		/// </summary>
		private bool _changedWhileUpdating;
		/// <summary>
		/// Makes a second Dispose call return at once.
		/// </summary>
		private bool _disposed;

		#endregion

		#region construction

		/// <summary>
		/// Creates a style with the default palette.
		/// </summary>
		public InputStyle()
		{
			// The sets must exist before Refresh, which clears and fills them.
			_brushSet = new StyleBrushSet(this);
			_colorSet = new StyleColorSet(this);
			_constSet = new StyleConstSet(this);
			_flagSet = new StyleFlagSet(this);
			_fontSet = new StyleFontSet(this);
			_glyphSet = new StyleGlyphSet(this);
			// keepFonts is false, so the font set also gets its defaults. Refresh batches its
			// changes, so construction raises StyleChanged at most once, and no handler can be
			// attached yet.
			Refresh(DefaultThemeColor, DefaultThemeLightness, false);
		}

		/// <summary>
		/// Releases the brushes and glyph images of the style.
		/// </summary>
		public void Dispose()
		{
			if (_disposed)
				return;
			_disposed = true;
			// The count is raised before anything is cleared and never lowered here, so any change
			// reported from this point only sets _changedWhileUpdating and no StyleChanged
			// follows.
			_updateCount++;
			_brushSet.Clear();
			_colorSet.Clear();
			// Visits glyph indexes 1 up to the number of StyleGlyph names minus one, casting each
			// index to StyleGlyph, so it depends on the enum values running in step with the order
			// of its names; index 0 is not visited.
			for (int i = 1; i < _glyphNames.Length; i++)
				_glyphSet.Update((StyleGlyph)i, null, false);
			_glyphSet.Clear();
			_fontSet.ClearCache();
			// Removes every subscriber, so the style no longer holds references to them.
			StyleChanged = null;
		}

		#endregion

		#region sets

		/// <summary>Background brushes.</summary>
		public StyleBrushSet BrushSet { get { return _brushSet; } }

		/// <summary>Colors of text, borders and glyphs.</summary>
		public StyleColorSet ColorSet { get { return _colorSet; } }

		/// <summary>Sizes and other numbers.</summary>
		public StyleConstSet ConstSet { get { return _constSet; } }

		/// <summary>On/off settings.</summary>
		public StyleFlagSet FlagSet { get { return _flagSet; } }

		/// <summary>Font changes relative to the panel font.</summary>
		public StyleFontSet FontSet { get { return _fontSet; } }

		/// <summary>Glyph images (alpha masks colored when drawn).</summary>
		public StyleGlyphSet GlyphSet { get { return _glyphSet; } }

		#endregion

		#region change notification

		/// <summary>
		/// Raised when a value of the style changes.
		/// </summary>
		public event EventHandler StyleChanged;

		/// <summary>
		/// Holds StyleChanged back until the matching EndUpdate.
		/// </summary>
		public void BeginUpdate()
		{
			// Calls may nest; each one needs a matching EndUpdate before StyleChanged can fire
			// again.
			_updateCount++;
		}

		/// <summary>
		/// Ends an update; the last one raises StyleChanged once if anything changed.
		/// </summary>
		public void EndUpdate()
		{
			// An EndUpdate at count zero is ignored rather than going negative. Example: Begin,
			// Begin, a change, End leaves the count at 1 and raises nothing; the next End reaches
			// 0 and raises once. With no change in between, the final End raises nothing.
			if (_updateCount > 0 && --_updateCount == 0 && _changedWhileUpdating)
			{
				_changedWhileUpdating = false;
				OnStyleChanged();
			}
		}

		internal void NotifyStyleChanged()
		{
			if (_updateCount > 0)
				_changedWhileUpdating = true;
			else
				OnStyleChanged();
		}

		private void OnStyleChanged()
		{
			// The font cache is cleared before handlers run, so no handler reads a cached font
			// built from older settings.
			_fontSet.ClearCache();
			// Copies the delegate to a local so the null check and the call use the same handler
			// list.
			EventHandler handler = StyleChanged;
			if (handler != null)
				handler(this, EventArgs.Empty);
		}

		#endregion

		#region palette

		/// <summary>
		/// Resets every value to the palette of the color and lightness. Custom font settings are
		/// kept only with keepFonts.
		/// </summary>
		public void Refresh(ThemeColor themeColor, ThemeLightness themeLightness, bool keepFonts)
		{
			// EndUpdate sits in finally so that an exception thrown while filling the sets still
			// lowers the count; otherwise StyleChanged would stay held back for good.
			BeginUpdate();
			try
			{
				// Clearing first means no value from an earlier palette or a user change survives
				// unless the palette sets it again.
				_brushSet.Clear();
				_colorSet.Clear();
				_constSet.Clear();
				_flagSet.Clear();
				// With keepFonts the font set is neither cleared here nor refilled below.
				if (!keepFonts)
					_fontSet.Clear();
				// Inside the update this only marks the style changed, so Refresh always ends with
				// one StyleChanged, raised at its own EndUpdate or at an outer one if the caller
				// opened an update.
				NotifyStyleChanged();

				// ThemeColor.Blue with ThemeLightness.LightGray is the only palette of the enums.
				SetColors(_colorSet);
				SetBrushes(_brushSet);
				SetConsts(_constSet);
				SetFlags(_flagSet);
				if (!keepFonts)
					SetFonts(_fontSet);
				// The glyph set is not cleared first; SetGlyphs replaces each glyph it lists.
				SetGlyphs(_glyphSet);
			}
			finally
			{
				EndUpdate();
			}
		}

		private static void SetColors(StyleColorSet cs)
		{
			// Several roles share one value: for example ButtonBorder, BoxBorder, DropDownBorder
			// and ScrollBarButtonBorder all get 0xA0, 0xB8, 0xD8.
			cs[StyleColor.DropDownBackground] = Color.White;
			cs[StyleColor.DropDownBorder] = Color.FromArgb(0xA0, 0xB8, 0xD8);
			cs[StyleColor.ButtonPressedBorder] = Color.FromArgb(0x3C, 0x7F, 0xB1);
			cs[StyleColor.CheckMarkPressed] = Color.FromArgb(0x10, 0x3C, 0x70);
			cs[StyleColor.ButtonHotBorder] = Color.FromArgb(0x5B, 0x9B, 0xD5);
			cs[StyleColor.CheckMarkHot] = Color.FromArgb(0x40, 0x40, 0x40);
			cs[StyleColor.ButtonBorder] = Color.FromArgb(0xA0, 0xB8, 0xD8);
			cs[StyleColor.CheckMark] = Color.FromArgb(0x40, 0x40, 0x40);
			cs[StyleColor.ButtonDisabledBorder] = Color.FromArgb(0xC0, 0xC0, 0xC0);
			cs[StyleColor.CheckMarkDisabled] = Color.FromArgb(0xA0, 0xA0, 0xA0);
			cs[StyleColor.Text] = Color.FromArgb(0x1E, 0x1E, 0x1E);
			cs[StyleColor.DisabledText] = Color.FromArgb(0xA0, 0xA0, 0xA0);
			cs[StyleColor.TooltipBackground] = Color.FromArgb(0xFF, 0xFF, 0xE1);
			cs[StyleColor.TooltipText] = Color.FromArgb(0x1E, 0x1E, 0x1E);
			cs[StyleColor.TooltipBorder] = Color.FromArgb(0x76, 0x76, 0x76);
			cs[StyleColor.HeaderText] = Color.FromArgb(0x15, 0x42, 0x8B);
			cs[StyleColor.HeaderGlyph] = Color.FromArgb(0x15, 0x42, 0x8B);
			cs[StyleColor.HeaderDisabledText] = Color.FromArgb(0xA0, 0xA0, 0xA0);
			cs[StyleColor.HeaderGlyphDisabled] = Color.FromArgb(0xA0, 0xA0, 0xA0);
			cs[StyleColor.ButtonText] = Color.FromArgb(0x1E, 0x1E, 0x1E);
			cs[StyleColor.DropDownArrow] = Color.FromArgb(0x40, 0x40, 0x40);
			cs[StyleColor.ButtonDisabledText] = Color.FromArgb(0xA0, 0xA0, 0xA0);
			cs[StyleColor.DropDownArrowDisabled] = Color.FromArgb(0xA0, 0xA0, 0xA0);
			cs[StyleColor.ButtonHotText] = Color.FromArgb(0x1E, 0x1E, 0x1E);
			cs[StyleColor.DropDownArrowHot] = Color.FromArgb(0x1F, 0x5F, 0xA8);
			cs[StyleColor.ButtonPressedText] = Color.FromArgb(0x10, 0x3C, 0x70);
			cs[StyleColor.DropDownArrowPressed] = Color.FromArgb(0x10, 0x3C, 0x70);
			cs[StyleColor.ButtonToggledText] = Color.FromArgb(0x1E, 0x1E, 0x1E);
			cs[StyleColor.BoxBackground] = Color.White;
			cs[StyleColor.BoxText] = Color.FromArgb(0x1E, 0x1E, 0x1E);
			cs[StyleColor.BoxBorder] = Color.FromArgb(0xA0, 0xB8, 0xD8);
			cs[StyleColor.BoxDisabledBackground] = Color.FromArgb(0xF0, 0xF0, 0xF0);
			cs[StyleColor.BoxDisabledText] = Color.FromArgb(0xA0, 0xA0, 0xA0);
			cs[StyleColor.BoxDisabledBorder] = Color.FromArgb(0xC0, 0xC0, 0xC0);
			cs[StyleColor.BoxHotBorder] = Color.FromArgb(0x5B, 0x9B, 0xD5);
			cs[StyleColor.ProgressBarBorder] = Color.FromArgb(0xA0, 0xB8, 0xD8);
			cs[StyleColor.ProgressBarDisabledBorder] = Color.FromArgb(0xC0, 0xC0, 0xC0);
			cs[StyleColor.TrackBarSlider] = Color.FromArgb(0xB0, 0xC4, 0xDE);
			cs[StyleColor.TrackBarGlyph] = Color.FromArgb(0x40, 0x40, 0x40);
			cs[StyleColor.TrackBarSliderDisabled] = Color.FromArgb(0xA0, 0xA0, 0xA0);
			cs[StyleColor.TrackBarGlyphDisabled] = Color.FromArgb(0xA0, 0xA0, 0xA0);
			cs[StyleColor.TrackBarGlyphHot] = Color.FromArgb(0x1F, 0x5F, 0xA8);
			cs[StyleColor.TrackBarGlyphPressed] = Color.FromArgb(0x10, 0x3C, 0x70);
			cs[StyleColor.ItemSeparator] = Color.FromArgb(0xC5, 0xC5, 0xC5);
			cs[StyleColor.MenuHeaderText] = Color.FromArgb(0x15, 0x42, 0x8B);
			cs[StyleColor.MenuText] = Color.FromArgb(0x1E, 0x1E, 0x1E);
			cs[StyleColor.MenuDisabledText] = Color.FromArgb(0xA0, 0xA0, 0xA0);
			cs[StyleColor.MenuHotText] = Color.FromArgb(0x1E, 0x1E, 0x1E);
			cs[StyleColor.MenuPressedText] = Color.FromArgb(0x10, 0x3C, 0x70);
			cs[StyleColor.MenuCheckBoxBorder] = Color.FromArgb(0xA0, 0xB8, 0xD8);
			cs[StyleColor.MenuCheckMark] = Color.FromArgb(0x40, 0x40, 0x40);
			cs[StyleColor.SubmenuArrow] = Color.FromArgb(0x40, 0x40, 0x40);
			cs[StyleColor.DisabledSubmenuArrow] = Color.FromArgb(0xA0, 0xA0, 0xA0);
			cs[StyleColor.HotSubmenuArrow] = Color.FromArgb(0x1F, 0x5F, 0xA8);
			cs[StyleColor.PressedSubmenuArrow] = Color.FromArgb(0x10, 0x3C, 0x70);
			cs[StyleColor.ButtonBoxBorder] = Color.FromArgb(0xA0, 0xB8, 0xD8);
			cs[StyleColor.StackScrollArrow] = Color.FromArgb(0x40, 0x40, 0x40);
			cs[StyleColor.ButtonBoxHotBorder] = Color.FromArgb(0x5B, 0x9B, 0xD5);
			cs[StyleColor.StackScrollHotArrow] = Color.FromArgb(0x1F, 0x5F, 0xA8);
			cs[StyleColor.CalendarHeaderText] = Color.FromArgb(0x15, 0x42, 0x8B);
			cs[StyleColor.CalendarArrowGlyph] = Color.FromArgb(0x40, 0x40, 0x40);
			cs[StyleColor.CalendarArrowGlyphHot] = Color.FromArgb(0x1F, 0x5F, 0xA8);
			cs[StyleColor.CalendarArrowGlyphPressed] = Color.FromArgb(0x10, 0x3C, 0x70);
			cs[StyleColor.CalendarText] = Color.FromArgb(0x1E, 0x1E, 0x1E);
			cs[StyleColor.CalendarTextInactive] = Color.FromArgb(0x90, 0x90, 0x90);
			cs[StyleColor.CalendarHotToggledBorder] = Color.FromArgb(0x5B, 0x9B, 0xD5);
			cs[StyleColor.DayTodayBorder] = Color.FromArgb(0xE0, 0x60, 0x20);
			cs[StyleColor.MenuSeparator] = Color.FromArgb(0xC5, 0xC5, 0xC5);
			cs[StyleColor.MenuResizeGripper] = Color.FromArgb(0xC5, 0xC5, 0xC5);
			cs[StyleColor.ScrollBarButtonBorder] = Color.FromArgb(0xA0, 0xB8, 0xD8);
			cs[StyleColor.ScrollBarArrow] = Color.FromArgb(0x40, 0x40, 0x40);
			cs[StyleColor.ScrollBarButtonHotBorder] = Color.FromArgb(0x5B, 0x9B, 0xD5);
			cs[StyleColor.ScrollBarButtonPressedBorder] = Color.FromArgb(0x3C, 0x7F, 0xB1);
			cs[StyleColor.ScrollBarButtonDisabledBorder] = Color.FromArgb(0xC0, 0xC0, 0xC0);
			cs[StyleColor.ScrollBarArrowDisabled] = Color.FromArgb(0xA0, 0xA0, 0xA0);
			cs[StyleColor.ScrollBarThumbBorder] = Color.FromArgb(0xA0, 0xB8, 0xD8);
			cs[StyleColor.ScrollBarThumbHotBorder] = Color.FromArgb(0x5B, 0x9B, 0xD5);
			cs[StyleColor.ScrollBarThumbPressedBorder] = Color.FromArgb(0x3C, 0x7F, 0xB1);
			cs[StyleColor.ButtonToggledBorder] = Color.FromArgb(0x3C, 0x7F, 0xB1);
			cs[StyleColor.ButtonPressedArrow] = Color.FromArgb(0x10, 0x3C, 0x70);
			cs[StyleColor.ButtonHotArrow] = Color.FromArgb(0x1F, 0x5F, 0xA8);
			cs[StyleColor.ButtonArrow] = Color.FromArgb(0x40, 0x40, 0x40);
			cs[StyleColor.ButtonDisabledArrow] = Color.FromArgb(0xA0, 0xA0, 0xA0);
			cs[StyleColor.BoxNormalBorder] = Color.FromArgb(0xA0, 0xB8, 0xD8);
			cs[StyleColor.ButtonPressedGlyph] = Color.FromArgb(0x10, 0x3C, 0x70);
			cs[StyleColor.ButtonDisabledGlyph] = Color.FromArgb(0xA0, 0xA0, 0xA0);
			cs[StyleColor.ButtonHotGlyph] = Color.FromArgb(0x1F, 0x5F, 0xA8);
			cs[StyleColor.ButtonGlyph] = Color.FromArgb(0x40, 0x40, 0x40);
			cs[StyleColor.Background] = Color.White;
			cs[StyleColor.DisabledBackground] = Color.FromArgb(0xF0, 0xF0, 0xF0);
			cs[StyleColor.MenuFontSelected] = Color.FromArgb(0x1E, 0x1E, 0x1E);
			cs[StyleColor.MenuFont] = Color.FromArgb(0x1E, 0x1E, 0x1E);
			// These three colors match the ButtonPressed, ButtonHot and Button brushes set in
			// SetBrushes.
			cs[StyleColor.ButtonPressed] = Color.FromArgb(0xC4, 0xDD, 0xF5);
			cs[StyleColor.ButtonHot] = Color.FromArgb(0xE3, 0xEF, 0xFB);
			cs[StyleColor.ButtonArrow_Pressed] = Color.FromArgb(0x10, 0x3C, 0x70);
			cs[StyleColor.ButtonArrow_Disabled] = Color.FromArgb(0xA0, 0xA0, 0xA0);
			cs[StyleColor.ButtonArrow_Hot] = Color.FromArgb(0x1F, 0x5F, 0xA8);
			cs[StyleColor.BoxFocusedBorder] = Color.FromArgb(0x5B, 0x9B, 0xD5);
			cs[StyleColor.ButtonDisabled] = Color.FromArgb(0xA0, 0xA0, 0xA0);
			cs[StyleColor.ButtonNormal] = Color.FromArgb(0xEE, 0xF3, 0xFA);
			cs[StyleColor.TrackBarTick] = Color.FromArgb(0xC5, 0xC5, 0xC5);
			cs[StyleColor.TrackBarTickDisabled] = Color.FromArgb(0xA0, 0xA0, 0xA0);
		}

		private static void SetBrushes(StyleBrushSet bs)
		{
			// Each brush is described by one solid color; SetColor is handed only the color, not a
			// brush object.
			bs.SetColor(StyleBrush.ButtonPressed, Color.FromArgb(0xC4, 0xDD, 0xF5));
			bs.SetColor(StyleBrush.ButtonHot, Color.FromArgb(0xE3, 0xEF, 0xFB));
			bs.SetColor(StyleBrush.CheckBox, Color.White);
			bs.SetColor(StyleBrush.CheckBoxDisabled, Color.FromArgb(0xF0, 0xF0, 0xF0));
			bs.SetColor(StyleBrush.Panel, Color.FromArgb(0xFA, 0xFB, 0xFD));
			bs.SetColor(StyleBrush.GroupHeader, Color.FromArgb(0xDB, 0xE6, 0xF4));
			bs.SetColor(StyleBrush.Button, Color.FromArgb(0xEE, 0xF3, 0xFA));
			bs.SetColor(StyleBrush.ButtonDisabled, Color.FromArgb(0xF0, 0xF0, 0xF0));
			bs.SetColor(StyleBrush.ButtonToggled, Color.FromArgb(0xC4, 0xDD, 0xF5));
			bs.SetColor(StyleBrush.ProgressBar, Color.FromArgb(0x4A, 0x9B, 0xE6));
			bs.SetColor(StyleBrush.ProgressBarDisabled, Color.FromArgb(0xF0, 0xF0, 0xF0));
			bs.SetColor(StyleBrush.MenuHeader, Color.FromArgb(0xDB, 0xE6, 0xF4));
			bs.SetColor(StyleBrush.MenuHot, Color.FromArgb(0xE3, 0xEF, 0xFB));
			bs.SetColor(StyleBrush.MenuPressed, Color.FromArgb(0xC4, 0xDD, 0xF5));
			bs.SetColor(StyleBrush.MenuCheckBox, Color.White);
			bs.SetColor(StyleBrush.CalendarHeader, Color.FromArgb(0xDB, 0xE6, 0xF4));
			bs.SetColor(StyleBrush.CalendarHotDay, Color.FromArgb(0xE3, 0xEF, 0xFB));
			bs.SetColor(StyleBrush.CalendarPressedDay, Color.FromArgb(0xC4, 0xDD, 0xF5));
			bs.SetColor(StyleBrush.CalendarToggledDay, Color.FromArgb(0xC4, 0xDD, 0xF5));
			bs.SetColor(StyleBrush.ScrollBarTrack, Color.FromArgb(0xF0, 0xF0, 0xF0));
			bs.SetColor(StyleBrush.ScrollBarButton, Color.FromArgb(0xEE, 0xF3, 0xFA));
			bs.SetColor(StyleBrush.ScrollBarButtonHot, Color.FromArgb(0xE3, 0xEF, 0xFB));
			bs.SetColor(StyleBrush.ScrollBarButtonPressed, Color.FromArgb(0xC4, 0xDD, 0xF5));
			bs.SetColor(StyleBrush.ScrollBarButtonDisabled, Color.FromArgb(0xF0, 0xF0, 0xF0));
			bs.SetColor(StyleBrush.ScrollBarThumb, Color.FromArgb(0xCD, 0xD7, 0xE4));
			bs.SetColor(StyleBrush.ScrollBarThumbHot, Color.FromArgb(0xE3, 0xEF, 0xFB));
			bs.SetColor(StyleBrush.ScrollBarThumbPressed, Color.FromArgb(0xC4, 0xDD, 0xF5));
			bs.SetColor(StyleBrush.MenuSelector, Color.FromArgb(0xE3, 0xEF, 0xFB));
			bs.SetColor(StyleBrush.AlternateHeader, Color.FromArgb(0xDB, 0xE6, 0xF4));
		}

		private static void SetConsts(StyleConstSet c)
		{
			// The check box and the radio box share the same size, 13.
			c[StyleConst.CheckBoxSize] = 13;
			c[StyleConst.RadioBoxSize] = 13;
			c[StyleConst.RadioMarkSize] = 5;
			c[StyleConst.TooltipGradient] = 0;
			c[StyleConst.ProgressBarPadding] = 1;
			c[StyleConst.TrackBarThumbWidth] = 11;
			c[StyleConst.TrackBarThumbHeight] = 19;
			c[StyleConst.TrackBarTickWidth] = 1;
			c[StyleConst.TrackBarTickHeight] = 4;
			c[StyleConst.NavigatorSeparatorWidth] = 7;
			c[StyleConst.StackScrollButtonHeight] = 12;
			c[StyleConst.MenuSeparatorLeftPadding] = 25;
			c[StyleConst.GripPanelHeight] = 9;
		}

		private static void SetFlags(StyleFlagSet f)
		{
			f[StyleFlag.TooltipBorder] = true;
			f[StyleFlag.TooltipShadow] = true;
			f[StyleFlag.TooltipRoundedCorners] = false;
			f[StyleFlag.TooltipUseFading] = true;
			f[StyleFlag.TextFontPadding] = false;
			f[StyleFlag.HeaderTextFontPadding] = false;
			f[StyleFlag.MenuHeaderFontPadding] = false;
		}

		private static void SetFonts(StyleFontSet fs)
		{
			// The indexer returns an entry whose Bold is changed in place; its other settings keep
			// whatever Clear left.
			fs[StyleFont.HeaderText].Bold = true;
			fs[StyleFont.MenuHeader].Bold = true;
		}

		#endregion

		#region glyphs

		/// <summary>
		/// Read once; its length bounds the glyph loop in Dispose.
		/// </summary>
		private static readonly string[] _glyphNames = Enum.GetNames(typeof(StyleGlyph));

		/// <summary>
		/// Each glyph as a polygon in a w x h box (x, y pairs); the glyph art is drawn here since
		/// no image resources ship with this build.
		/// </summary>
		private static void SetGlyphs(StyleGlyphSet gs)
		{
			// Arguments are width, height, then x, y pairs. ArrowUp: a 7 by 4 bitmap filled by the
			// triangle (0,4), (3,0), (7,4), whose apex is at x 3 while ArrowDown uses 3.5.
			Update(gs, StyleGlyph.ArrowUp, 7, 4, 0, 4, 3, 0, 7, 4);
			Update(gs, StyleGlyph.ArrowDown, 7, 4, 0, 0, 7, 0, 3.5f, 4);
			Update(gs, StyleGlyph.ArrowLeft, 4, 7, 4, 0, 4, 7, 0, 3.5f);
			Update(gs, StyleGlyph.ArrowRight, 4, 7, 0, 0, 4, 3.5f, 0, 7);
			Update(gs, StyleGlyph.SmallArrowUp, 5, 3, 0, 3, 2.5f, 0, 5, 3);
			Update(gs, StyleGlyph.SmallArrowDown, 5, 3, 0, 0, 5, 0, 2.5f, 3);
			Update(gs, StyleGlyph.CalendarDropDown, 7, 4, 0, 0, 7, 0, 3.5f, 4);
			Update(gs, StyleGlyph.SubmenuArrow, 4, 7, 0, 0, 4, 3.5f, 0, 7);
			Update(gs, StyleGlyph.PrevMonthArrow, 4, 7, 4, 0, 4, 7, 0, 3.5f);
			Update(gs, StyleGlyph.NextMonthArrow, 4, 7, 0, 0, 4, 3.5f, 0, 7);
			// One polygon of eight points outlining two left-pointing arrows side by side in an 8
			// by 7 box, joined along the middle row at y 3.5.
			Update(gs, StyleGlyph.PrevYearArrow, 8, 7, 4, 0, 4, 3.5f, 8, 0, 8, 7, 4, 3.5f, 4, 7, 0, 3.5f);
			Update(gs, StyleGlyph.NextYearArrow, 8, 7, 0, 0, 4, 3.5f, 4, 0, 8, 3.5f, 4, 7, 4, 3.5f, 0, 7);
			Update(gs, StyleGlyph.CollapsedFull, 7, 7, 1, 0, 5, 3.5f, 1, 7);
			Update(gs, StyleGlyph.ExpandedFull, 7, 7, 0, 1, 7, 1, 3.5f, 5);
			Update(gs, StyleGlyph.CollapseGroup, 9, 9, 0, 6, 4.5f, 1.5f, 9, 6, 7.5f, 7.5f, 4.5f, 4.5f, 1.5f, 7.5f);
			Update(gs, StyleGlyph.ExpandGroup, 9, 9, 0, 3, 1.5f, 1.5f, 4.5f, 4.5f, 7.5f, 1.5f, 9, 3, 4.5f, 7.5f);
			// A bar across the whole 9 pixel width, from y 3.5 to 5.5.
			Update(gs, StyleGlyph.MinusButton, 9, 9, 0, 3.5f, 9, 3.5f, 9, 5.5f, 0, 5.5f);
			// Twelve points tracing the outline of a cross whose arms span 3.5 to 5.5 in both
			// directions.
			Update(gs, StyleGlyph.PlusButton, 9, 9, 3.5f, 0, 5.5f, 0, 5.5f, 3.5f, 9, 3.5f, 9, 5.5f, 5.5f, 5.5f, 5.5f, 9, 3.5f, 9, 3.5f, 5.5f, 0, 5.5f, 0, 3.5f, 3.5f, 3.5f);
			Update(gs, StyleGlyph.CheckMark, 9, 9, 0, 4, 2, 2.5f, 3.5f, 4.5f, 7.5f, 0, 9, 1.5f, 3.5f, 7.5f);
			Update(gs, StyleGlyph.MenuCheckMark, 9, 9, 0, 4, 2, 2.5f, 3.5f, 4.5f, 7.5f, 0, 9, 1.5f, 3.5f, 7.5f);
			// The four corners of the box, so the whole 7 by 7 bitmap is filled.
			Update(gs, StyleGlyph.IndeterminateMark, 7, 7, 0, 0, 7, 0, 7, 7, 0, 7);
			// Three rows of dots growing towards the bottom right corner.
			Update(gs, StyleGlyph.PopupResizeGripper, 8, 8, 6, 0, 8, 0, 8, 8, 0, 8, 0, 6, 6, 6);
		}

		/// <summary>
		/// Draws one glyph and hands it to the set. An odd-length xy loses its last value, because
		/// the point count is xy.Length / 2 in integer division.
		/// </summary>
		private static void Update(StyleGlyphSet gs, StyleGlyph glyph, int width, int height, params float[] xy)
		{
			// The bitmap is not disposed here; it is passed to the glyph set.
			Bitmap bmp = new Bitmap(width, height, PixelFormat.Format32bppArgb);
			using (Graphics g = Graphics.FromImage(bmp))
			{
				// The background stays fully transparent, so only the polygon carries alpha; the
				// black fill is the mask that is colored when drawn.
				g.Clear(Color.Transparent);
				// Anti-aliasing gives the half-pixel edges, such as x 3.5, partial alpha rather
				// than a hard step.
				g.SmoothingMode = SmoothingMode.AntiAlias;
				PointF[] pts = new PointF[xy.Length / 2];
				for (int i = 0; i < pts.Length; i++)
					pts[i] = new PointF(xy[2 * i], xy[2 * i + 1]);
				// The brush is disposed by the using block once the fill is done.
				using (Brush b = new SolidBrush(Color.Black))
					g.FillPolygon(b, pts);
			}
			// Replaces this glyph's image with the new bitmap, passing true.
			gs.Update(glyph, bmp, true);
		}

		#endregion
	}
}
