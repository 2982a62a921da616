/*
 * Supplies the drawing resources of an input panel for each VisualStyle value and turns them into
 * per-panel styles. InputTheme loads the state images for one style from ThemeImages in its
 * constructor and builds a brush table for that style. GetTheme keeps one instance per style and
 * returns it on every later request. StyleSet is created for a panel together with a theme; its
 * UpdateStyles builds Style objects from that theme's brushes and images and stores them in eight
 * arrays, one per style enum, reached through typed indexers. Sizes pass through the panel's Zoom
 * helpers at the moment UpdateStyles runs, so the stored styles only follow a new zoom after
 * another call. A StyleSet owns only its scaled copy of the menu separator image, which Dispose
 * releases; a theme from GetTheme is shared by every caller asking for that style.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Globalization;
using C1.Framework;

namespace C1.Win.C1InputPanel {
    /// <summary>
    /// Holds every image and brush for one VisualStyle. Nothing is loaded lazily: the constructor
    /// fetches everything at once, so when GetTheme caches the instance, that cost is paid only
    /// once per style.
    /// </summary>
    internal class InputTheme : Theme {
        #region Constants

        internal static readonly Color BorderDefaultColor = Color.FromArgb(139, 139, 139);
        internal static readonly Color ErrorFrameDefaultColor = Color.Red;

        #endregion

        #region Static

        /// <summary>
        /// Has one slot per name in VisualStyle, filled on demand by GetTheme. Indexing by the
        /// enum's numeric value assumes the values run from 0 to count-1; a value at or beyond the
        /// array length makes GetTheme throw IndexOutOfRangeException.
        /// </summary>
        private static InputTheme[] _themes = new InputTheme[Enum.GetNames(typeof(VisualStyle)).Length];

        /// <summary>
        /// Foreground brushes for the hot state of calendar days: _HotBrush serves the Day and
        /// DayToday styles, _TrailHotBrush the DayTrail style. They are static, so every theme and
        /// every StyleSet uses these same two instances.
        /// </summary>
        static Brush _HotBrush = new SolidBrush(Color.FromArgb(0, 102, 204));
        static Brush _TrailHotBrush = new SolidBrush(Color.FromArgb(177, 197, 252));

        /// <summary>
        /// These are the sizes of the eight style arrays that every StyleSet allocates, with one
        /// slot per enum name. The StyleSet indexers cast the enum to int, so any value used must
        /// lie below the matching count.
        /// </summary>
        static int coreStylesCount = Enum.GetNames(typeof(CoreStyles)).Length;
        static int comboBoxStylesCount = Enum.GetNames(typeof(ComboBoxStyles)).Length;
        static int groupStylesCount = Enum.GetNames(typeof(GroupStyles)).Length;
        static int menuStylesCount = Enum.GetNames(typeof(MenuStyles)).Length;
        static int navigatorStylesCount = Enum.GetNames(typeof(NavigatorStyles)).Length;
        static int scrollBarStylesCount = Enum.GetNames(typeof(ScrollBarStyles)).Length;
        static int calendarStylesCount = Enum.GetNames(typeof(CalendarStyles)).Length;
        static int trackBarStylesCount = Enum.GetNames(typeof(TrackBarStyles)).Length;

        /// <summary>
        /// Returns the theme for a style and creates it on the first request. Example: the first
        /// call with Office2010Blue finds a null slot, runs the full constructor (brush setup plus
        /// every image lookup) and stores the result. Every later call with Office2010Blue returns
        /// that same object, so its brushes and images are common to all panels using the style and
        /// must not be disposed or altered by one of them.
        /// </summary>
        public static InputTheme GetTheme(VisualStyle visualStyle) {
            int key = (int)visualStyle;
            InputTheme theme = _themes[key];
            if (theme == null) {
                theme = new InputTheme(visualStyle);
                _themes[key] = theme;
            }
            return theme;
        }

        #endregion

        #region Fields

        private VisualStyle _visualStyle;
        private ThemeImages _themeImages;
        /// <summary>
        /// Indexed by the int value of InputThemeBrush and sized by its name count.
        /// InitializeBrushes fills it and GetBrush reads it. A slot that the active style's case
        /// does not set remains null.
        /// </summary>
        private Brush[] _brushes;
        private Image[] _checkBoxImages;
        private Image[] _radioButtonImages;
        /// <summary>
        /// Each image field below holds the result of one ThemeImages lookup made in the
        /// constructor. They are read through the properties further down or by
        /// StyleSet.UpdateStyles through its theme reference.
        /// </summary>
        private Image _menuPopupBackground;
        private Image _comboBoxPopupBackground;
        private Image _splitButtonLightHot;
        private Image _scrollButtonHNormal;
        private Image _scrollButtonHScHot;
        private Image _scrollThumbHNormal;
        private Image _scrollThumbHScHot;
        private Image _thumbHGripperNormal;
        private Image _scrollButtonVNormal;
        private Image _scrollButtonVScHot;
        private Image _scrollThumbVNormal;
        private Image _scrollThumbVScHot;
        private Image _thumbVGripperNormal;
        private Image _comboBoxItemSelection;
        private Image _comboBoxDropDown;
        private Image _comboBoxDropDownDisabled;
        private Image _comboBoxDropDownEditorHot;
        private Image _comboBoxDropDownHot;
        private Image _comboBoxDropDownPressed;
        private Image _comboBoxTextArea;
        private Image _comboBoxTextAreaDisabled;
        private Image _comboBoxTextAreaHot;
        private Image _textBoxTextArea;
        private Image _textBoxTextAreaDisabled;
        private Image _textBoxTextAreaHot;
        private Image _splitButtonHot;
        private Image _spinUpButtonHot;
        private Image _spinUpButtonLightHot;
        private Image _spinUpButtonPressed;
        private Image _spinDownButtonHot;
        private Image _spinDownButtonLightHot;
        private Image _spinDownButtonPressed;
        private Image _groupCollapsed;
        private Image _groupExpanded;
        private Image _sliderHTick;
        private Image _sliderVTick;
        private Image _toggleButtonNormal;
        private Image _toggleButtonDisabled;
        private Image _toggleButtonHot;
        private Image _toggleButtonPressed;
        private Image _imageCell;
        private Image _dropDownArrowNormal;
        private Image _dropDownArrowDisabled;
        private Image _dropDownArrowHotPressed;
        private Image _splitDropDownHot;
        private Image _datePickerDropDownArrowDisabled;
        private Image _datePickerDropDownArrowNormal;
        private Image _datePickerDropDownArrowHotPressed;
        private Image _progressBar;
        private Image _progressbarProgressDisabled;
        private Image _progressbarProgress;
        private Image _spinUpArrowHot;
        private Image _spinUpArrowNormal;
        private Image _spinUpArrowDisabled;
        private Image _spinDownArrowHot;
        private Image _spinDownArrowNormal;
        private Image _spinDownArrowDisabled;
        private Image _textBoxTextArea2;
        private Image _textBoxTextAreaDisabled2;
        private Image _textBoxTextAreaHot2;
        private Image _comboBoxDropDownHotPressed;
        private Image _comboBoxItemSelection2;
        private Image _gripHandle;
        private Image _gripPanelBottom;
        private Image _gripPanelTop;
        private Image _groupHeader;
        private Image _menuGroupHeader;
        private Image _imageCellPressedImage;
        private Image _imageCellPressedHotImage;
        private Image _imageCellPressedDisabledImage;
        private Image _imageCellPressedNoImage;
        private Image _imageCellPressedHotNoImage;
        private Image _imageCellPressedDisabledNoImage;
        private Image _imageCellPressedRtlNoImage;
        private Image _imageCellPressedRtlHotNoImage;
        private Image _imageCellPressedRtlDisabledNoImage;
        private Image _subMenuArrowDisabled;
        private Image _subMenuArrowNormal;
        private Image _menuSeparator;
        private Image _splitButtonPressed;
        private Image _splitDropDownPressed;
        private Image _splitOuterHot;
        private Image _splitOuterDisabled;
        private Image _splitOuterNormal;
        private Image _splitOuterHotMenu;
        private Image _stackScrollButtonNormal;
        private Image _stackScrollButtonHot;
        private Image _scrollArrowVNear;
        private Image _scrollArrowVFar;
        private Image _toolBarButtonSingleHot;
        private Image _toolBarButtonSinglePressed;
        private Image _toolBarButtonSingleDisabled;
        private Image _toolBarButtonSingleNormal;
        private Image _toolBarButtonMiddleNormal;
        private Image _toolBarButtonMiddleDisabled;
        private Image _toolBarButtonMiddleHot;
        private Image _toolBarButtonMiddlePressed;
        private Image _toolBarButtonFirstNormal;
        private Image _toolBarButtonFirstDisabled;
        private Image _toolBarButtonFirstHot;
        private Image _toolBarButtonFirstPressed;
        private Image _toolBarButtonLastNormal;
        private Image _toolBarButtonLastDisabled;
        private Image _toolBarButtonLastHot;
        private Image _toolBarButtonLastPressed;
        private Image _scrollArrowHUpLeftDisabled;
        private Image _scrollArrowHUpLeftNormal;
        private Image _scrollArrowHDownRightDisabled;
        private Image _scrollArrowHDownRightNormal;
        private Image _scrollArrowVUpLeftDisabled;
        private Image _scrollArrowVUpLeftNormal;
        private Image _scrollArrowVDownRightDisabled;
        private Image _scrollArrowVDownRightNormal;
        private Image _hScrollButtonHot;
        private Image _hScrollButtonPressed;
        private Image _hScrollButtonDisabled;
        private Image _vScrollButtonHot;
        private Image _vScrollButtonPressed;
        private Image _vScrollButtonDisabled;
        private Image _hScrollPagePressed;
        private Image _hScrollPageNormal;
        private Image _vScrollPagePressed;
        private Image _vScrollPageNormal;
        private Image _hScrollThumbHot;
        private Image _hScrollThumbPressed;
        private Image _hScrollThumbDisabled;
        private Image _vScrollThumbHot;
        private Image _vScrollThumbPressed;
        private Image _vScrollThumbDisabled;
        private Image _dayCellFocused;
        private Image _dayCellHot;
        private Image _dayCellHotSelected;
        private Image _dayCellSelected;
        private Image _dayCellToday;
        private Image _calendarHeader;
        private Image _monthButtonPrev;
        private Image _monthButtonPrevHot;
        private Image _monthButtonNext;
        private Image _monthButtonNextHot;
        private Image _yearButtonPrev;
        private Image _yearButtonPrevHot;
        private Image _yearButtonNext;
        private Image _yearButtonNextHot;
        private Image _sliderButtonPrevNormal;
        private Image _sliderButtonPrevDisabled;
        private Image _sliderButtonPrevHot;
        private Image _sliderButtonPrevPressed;
        private Image _sliderButtonNextNormal;
        private Image _sliderButtonNextDisabled;
        private Image _sliderButtonNextHot;
        private Image _sliderButtonNextPressed;
        private Image _sliderHTrack;
        private Image _sliderVTrack;
        private Image _sliderHThumbBottomRightNormal;
        private Image _sliderHThumbBottomRightHot;
        private Image _sliderHThumbBottomRightPressed;
        private Image _sliderVThumbBottomRightNormal;
        private Image _sliderVThumbBottomRightHot;
        private Image _sliderVThumbBottomRightPressed;

        #endregion

        #region Constructor / Initialize

        /// <summary>
        /// Stays white except in the default branch of InitializeBrushes when the system window
        /// colour is not opaque white. In that case the window colour is stored here and also used
        /// for the InputPanel brush.
        /// </summary>
        internal Color PopupBackColor = Color.White;

        /// <summary>
        /// Loads everything for the style in a fixed order. The base Theme gets the style's name as
        /// a string, then the brushes are built, then every image is fetched, so later reads are
        /// plain field loads. The ThemeImages instance is kept in _themeImages as well as used
        /// through the local variable.
        /// </summary>
        public InputTheme(VisualStyle visualStyle) : base(visualStyle.ToString()) {
            _visualStyle = visualStyle;
            ThemeImages themeImages = ThemeImages.GetInstance(visualStyle);
            _themeImages = themeImages;

            // InitializeBrushes switches on _visualStyle, so this call has to come after the
            // assignment above. It does not use any of the images loaded below.
            InitializeBrushes();

            // CheckBoxImages
            _checkBoxImages = new Image[13];
            // CheckBoxState in System.Windows.Forms.VisualStyles numbers its twelve states from 1
            // to 12, so each image is stored one slot higher than its index: GetCheckBox(0) lands
            // in slot 1 and GetCheckBox(11) in slot 12. GetCheckBoxImage can then index with the
            // enum value unchanged. Slot 0 stays null.
            _checkBoxImages[1] = themeImages.GetCheckBox(0);
            _checkBoxImages[2] = themeImages.GetCheckBox(1);
            _checkBoxImages[3] = themeImages.GetCheckBox(2);
            _checkBoxImages[4] = themeImages.GetCheckBox(3);
            _checkBoxImages[5] = themeImages.GetCheckBox(4);
            _checkBoxImages[6] = themeImages.GetCheckBox(5);
            _checkBoxImages[7] = themeImages.GetCheckBox(6);
            _checkBoxImages[8] = themeImages.GetCheckBox(7);
            _checkBoxImages[9] = themeImages.GetCheckBox(8);
            _checkBoxImages[10] = themeImages.GetCheckBox(9);
            _checkBoxImages[11] = themeImages.GetCheckBox(10);
            _checkBoxImages[12] = themeImages.GetCheckBox(11);

            // RadioButtonImages
            _radioButtonImages = new Image[9];
            // This uses the same shift as the check box array: RadioButtonState runs from 1 to 8,
            // so GetRadioButton(0) fills slot 1 and GetRadioButton(7) fills slot 8, and slot 0 is
            // left null.
            _radioButtonImages[1] = themeImages.GetRadioButton(0);
            _radioButtonImages[2] = themeImages.GetRadioButton(1);
            _radioButtonImages[3] = themeImages.GetRadioButton(2);
            _radioButtonImages[4] = themeImages.GetRadioButton(3);
            _radioButtonImages[5] = themeImages.GetRadioButton(4);
            _radioButtonImages[6] = themeImages.GetRadioButton(5);
            _radioButtonImages[7] = themeImages.GetRadioButton(6);
            _radioButtonImages[8] = themeImages.GetRadioButton(7);

            // Background for Menu Popup
            _menuPopupBackground = themeImages.GetMenuPopupBackground();

            // Background for Combo Popup
            _comboBoxPopupBackground = themeImages.GetComboBoxPopupBackground();

            // Button Image
            _splitButtonLightHot = themeImages.GetSplitButton(SplitButtonState.LightHot);

            // Scroll Buttons
            _scrollButtonHNormal = themeImages.GetScrollBarHButton(ScrollBarButtonState.Normal);
            // The ScrollBarHot images pair with the Normal ones and are exposed only through the
            // *ScHot properties. The Hot, Pressed and Disabled images of the same parts are
            // fetched in a later block, and UpdateStyles combines those with the Normal images
            // here.
            _scrollButtonHScHot = themeImages.GetScrollBarHButton(ScrollBarButtonState.ScrollBarHot);
            _scrollThumbHNormal = themeImages.GetScrollBarHThumb(ScrollBarThumbState.Normal);
            _scrollThumbHScHot = themeImages.GetScrollBarHThumb(ScrollBarThumbState.ScrollBarHot);
            _thumbHGripperNormal = themeImages.GetScrollBarHGripper(ScrollBarGripperState.Normal);
            _scrollButtonVNormal = themeImages.GetScrollBarVButton(ScrollBarButtonState.Normal);
            _scrollButtonVScHot = themeImages.GetScrollBarVButton(ScrollBarButtonState.ScrollBarHot);
            _scrollThumbVNormal = themeImages.GetScrollBarVThumb(ScrollBarThumbState.Normal);
            _scrollThumbVScHot = themeImages.GetScrollBarVThumb(ScrollBarThumbState.ScrollBarHot);
            _thumbVGripperNormal = themeImages.GetScrollBarVGripper(ScrollBarGripperState.Normal);

            // ComboBox
            _comboBoxItemSelection = themeImages.GetComboBoxItemSelection();
            // These combo box drop-down states are exposed only through the ComboBoxDropDown*
            // properties. The combo box arrow style built in UpdateStyles takes its images from
            // the _dropDownArrow* fields and _comboBoxDropDownHotPressed instead.
            _comboBoxDropDown = themeImages.GetComboBoxDropDown(ComboBoxDropDownState.Normal);
            _comboBoxDropDownDisabled = themeImages.GetComboBoxDropDown(ComboBoxDropDownState.Disabled);
            _comboBoxDropDownEditorHot = themeImages.GetComboBoxDropDown(ComboBoxDropDownState.EditorHot);
            _comboBoxDropDownHot = themeImages.GetComboBoxDropDown(ComboBoxDropDownState.Hot);
            _comboBoxDropDownPressed = themeImages.GetComboBoxDropDown(ComboBoxDropDownState.Pressed);
            // The Active text-area state is what the *Hot fields and properties carry.
            _comboBoxTextArea = themeImages.GetComboBoxTextArea(TextAreaState.Normal);
            _comboBoxTextAreaDisabled = themeImages.GetComboBoxTextArea(TextAreaState.Disabled);
            _comboBoxTextAreaHot = themeImages.GetComboBoxTextArea(TextAreaState.Active);

            // TextBox
            _textBoxTextArea = themeImages.GetTextBoxTextArea(TextAreaState.Normal);
            _textBoxTextAreaDisabled = themeImages.GetTextBoxTextArea(TextAreaState.Disabled);
            _textBoxTextAreaHot = themeImages.GetTextBoxTextArea(TextAreaState.Active);

            // SpinButton
            _spinUpButtonHot = themeImages.GetSpinUpDownButton(SpinUpDownButtonState.UpHot);
            // The EditorHot spin states are stored under the LightHot names and exposed as
            // SpinUpLightHot and SpinDownLightHot.
            _spinUpButtonLightHot = themeImages.GetSpinUpDownButton(SpinUpDownButtonState.UpEditorHot);
            _spinUpButtonPressed = themeImages.GetSpinUpDownButton(SpinUpDownButtonState.UpPressed);
            _spinDownButtonHot = themeImages.GetSpinUpDownButton(SpinUpDownButtonState.DownHot);
            _spinDownButtonLightHot = themeImages.GetSpinUpDownButton(SpinUpDownButtonState.DownEditorHot);
            _spinDownButtonPressed = themeImages.GetSpinUpDownButton(SpinUpDownButtonState.DownPressed);

            // Group
            _groupCollapsed = themeImages.GetGroupCollapsed(GroupCollapsedState.Plus);
            // The Plus glyph serves as the collapsed image and the Minus glyph as the expanded
            // one.
            _groupExpanded = themeImages.GetGroupCollapsed(GroupCollapsedState.Minus);

            // TrackBar
            _sliderHTick = themeImages.GetSliderHTick();
            // These tick images are read only through the SliderHorizontalTick and
            // SliderVerticalTick properties; the track bar styles in UpdateStyles do not use them.
            _sliderVTick = themeImages.GetSliderVTick();

            // Images Button
            _toggleButtonNormal = themeImages.GetToggleButton(ToggleButtonState.Normal);
            // The four toggle button states are the backgrounds of ButtonInner, the non-editable
            // combo box drop-down and the menu drop-down element. ItemInner uses only the Hot
            // image.
            _toggleButtonDisabled = themeImages.GetToggleButton(ToggleButtonState.Disabled);
            _toggleButtonHot = themeImages.GetToggleButton(ToggleButtonState.Hot);
            _toggleButtonPressed = themeImages.GetToggleButton(ToggleButtonState.Pressed);
            // _imageCell is the normal background of menu item image cells and of the three
            // toggle-button image-cell styles. Their pressed variants come from the ImageCellStyle
            // lookups further down.
            _imageCell = themeImages.GetImageCell(ImageCellStyle.Normal);

            // Dropdown
            _dropDownArrowNormal = themeImages.GetDropDownArrow(DropDownArrowState.Normal);
            // In UpdateStyles, the Normal and Disabled arrows serve both the combo box and the
            // menu drop-down arrow. HotPressed is used only by the menu arrow.
            _dropDownArrowDisabled = themeImages.GetDropDownArrow(DropDownArrowState.Disabled);
            _dropDownArrowHotPressed = themeImages.GetDropDownArrow(DropDownArrowState.HotPressed);

            // Gives the hot background of the menu split button and the menu-item split button
            // styles.
            _splitButtonHot = themeImages.GetSplitButton(SplitButtonState.Hot);

            _splitDropDownHot = themeImages.GetSplitDropDown(SplitDropDownState.Hot);
            _datePickerDropDownArrowDisabled = themeImages.GetDatePickerDropDownArrow(DatePickerDropDownArrowState.Disabled);
            _datePickerDropDownArrowNormal = themeImages.GetDatePickerDropDownArrow(DatePickerDropDownArrowState.Normal);
            _datePickerDropDownArrowHotPressed = themeImages.GetDatePickerDropDownArrow(DatePickerDropDownArrowState.HotPressed);

            _progressBar = themeImages.GetProgressBar();
            _progressbarProgressDisabled = themeImages.GetProgressBarProgress(ProgressBarProgressState.Disabled);
            _progressbarProgress = themeImages.GetProgressBarProgress(ProgressBarProgressState.Normal);
            _spinUpArrowHot = themeImages.GetSpinUpDownArrow(SpinUpDownArrowState.UpHot);
            _spinUpArrowNormal = themeImages.GetSpinUpDownArrow(SpinUpDownArrowState.UpNormal);
            _spinUpArrowDisabled = themeImages.GetSpinUpDownArrow(SpinUpDownArrowState.UpDisabled);
            _spinDownArrowHot = themeImages.GetSpinUpDownArrow(SpinUpDownArrowState.DownHot);
            _spinDownArrowNormal = themeImages.GetSpinUpDownArrow(SpinUpDownArrowState.DownNormal);
            _spinDownArrowDisabled = themeImages.GetSpinUpDownArrow(SpinUpDownArrowState.DownDisabled);
            // These three lookups repeat the TextBoxTextArea calls made above with the same
            // arguments. UpdateStyles puts the *2 fields on the TextBoxElement and UpDownTextBox
            // styles, while the unsuffixed fields back the TextBoxArea properties.
            _textBoxTextArea2 = themeImages.GetTextBoxTextArea(TextAreaState.Normal);
            _textBoxTextAreaDisabled2 = themeImages.GetTextBoxTextArea(TextAreaState.Disabled);
            _textBoxTextAreaHot2 = themeImages.GetTextBoxTextArea(TextAreaState.Active);
            // Fetched through GetDropDownArrow with the ComboBoxHotPressed state, not through
            // GetComboBoxDropDown. UpdateStyles uses it as both the hot and the pressed image of
            // the combo box drop-down arrow.
            _comboBoxDropDownHotPressed = themeImages.GetDropDownArrow(DropDownArrowState.ComboBoxHotPressed);
            // This is the same lookup as _comboBoxItemSelection. This copy is the hot and pressed
            // background of combo box options, while the other one backs the ComboBoxItemHot
            // property.
            _comboBoxItemSelection2 = themeImages.GetComboBoxItemSelection();
            // The resize gripper serves both the combo box and menu grip handles. The bottom and
            // top grip panels are the backgrounds of the matching grip panel styles.
            _gripHandle = themeImages.GetPopupResizeGripper();
            _gripPanelBottom = themeImages.GetPopupGripPanel(GripPanelStyle.Bottom);
            _gripPanelTop = themeImages.GetPopupGripPanel(GripPanelStyle.Top);
            _groupHeader = themeImages.GetGroupHeader();
            _menuGroupHeader = themeImages.GetMenuGroupHeader();

            // Pressed image-cell backgrounds come in three families: with an image, without an
            // image, and right-to-left without an image. Each family has a pressed, a pressed-hot
            // and a pressed-disabled variant, and each family feeds one toggle-button cell style
            // in UpdateStyles.
            _imageCellPressedImage = themeImages.GetImageCell(ImageCellStyle.PressedImage);
            _imageCellPressedHotImage = themeImages.GetImageCell(ImageCellStyle.PressedHotImage);
            _imageCellPressedDisabledImage = themeImages.GetImageCell(ImageCellStyle.PressedDisabledImage);
            _imageCellPressedNoImage = themeImages.GetImageCell(ImageCellStyle.PressedNoImage);
            _imageCellPressedHotNoImage = themeImages.GetImageCell(ImageCellStyle.PressedHotNoImage);
            _imageCellPressedDisabledNoImage = themeImages.GetImageCell(ImageCellStyle.PressedDisabledNoImage);
            _imageCellPressedRtlNoImage = themeImages.GetImageCell(ImageCellStyle.PressedRtlNoImage);
            _imageCellPressedRtlHotNoImage = themeImages.GetImageCell(ImageCellStyle.PressedRtlHotNoImage);
            _imageCellPressedRtlDisabledNoImage = themeImages.GetImageCell(ImageCellStyle.PressedRtlDisabledNoImage);

            // Disabled and Normal submenu arrows are the two states of the menu ArrowElement
            // style.
            _subMenuArrowDisabled = themeImages.GetSubMenuArrow(SubMenuArrowState.Disabled);
            _subMenuArrowNormal = themeImages.GetSubMenuArrow(SubMenuArrowState.Normal);
            _menuSeparator = themeImages.GetMenuSeparator();

            // Pressed split images only appear on the menu SplitButton and SplitDropDown styles.
            // The menu-item split variants have no pressed state.
            _splitButtonPressed = themeImages.GetSplitButton(SplitButtonState.Pressed);
            _splitDropDownPressed = themeImages.GetSplitDropDown(SplitDropDownState.Pressed);
            // SplitOuterState.LightHot is stored as _splitOuterHot and HotMenu as
            // _splitOuterHotMenu. The first is the hot background of the menu SplitOuter style,
            // the second that of the ItemSplitOuter style.
            _splitOuterHot = themeImages.GetSplitOuter(SplitOuterState.LightHot);
            _splitOuterDisabled = themeImages.GetSplitOuter(SplitOuterState.Disabled);
            _splitOuterNormal = themeImages.GetSplitOuter(SplitOuterState.Normal);
            _splitOuterHotMenu = themeImages.GetSplitOuter(SplitOuterState.HotMenu);

            // These are for the scroll buttons and arrows of a vertical scrollable stack. The
            // pressed state in UpdateStyles reuses the hot image.
            _stackScrollButtonNormal = themeImages.GetStackScrollButton(StackScrollButtonState.Normal);
            _stackScrollButtonHot = themeImages.GetStackScrollButton(StackScrollButtonState.Hot);
            _scrollArrowVNear = themeImages.GetStackScrollArrowV(StackScrollArrowState.NearNormal);
            _scrollArrowVFar = themeImages.GetStackScrollArrowV(StackScrollArrowState.FarNormal);

            // There are four positions (Single, First, Middle, Last), each in four states.
            // UpdateStyles assigns them to the navigator Button, ButtonLeft, ButtonCenter and
            // ButtonRight styles respectively.
            _toolBarButtonSingleHot = themeImages.GetToolBarButton(ToolBarButtonState.SingleHot);
            _toolBarButtonSinglePressed = themeImages.GetToolBarButton(ToolBarButtonState.SinglePressed);
            _toolBarButtonSingleDisabled = themeImages.GetToolBarButton(ToolBarButtonState.SingleDisabled);
            _toolBarButtonSingleNormal = themeImages.GetToolBarButton(ToolBarButtonState.SingleNormal);
            _toolBarButtonMiddleNormal = themeImages.GetToolBarButton(ToolBarButtonState.MiddleNormal);
            _toolBarButtonMiddleDisabled = themeImages.GetToolBarButton(ToolBarButtonState.MiddleDisabled);
            _toolBarButtonMiddleHot = themeImages.GetToolBarButton(ToolBarButtonState.MiddleHot);
            _toolBarButtonMiddlePressed = themeImages.GetToolBarButton(ToolBarButtonState.MiddlePressed);
            _toolBarButtonFirstNormal = themeImages.GetToolBarButton(ToolBarButtonState.FirstNormal);
            _toolBarButtonFirstDisabled = themeImages.GetToolBarButton(ToolBarButtonState.FirstDisabled);
            _toolBarButtonFirstHot = themeImages.GetToolBarButton(ToolBarButtonState.FirstHot);
            _toolBarButtonFirstPressed = themeImages.GetToolBarButton(ToolBarButtonState.FirstPressed);
            _toolBarButtonLastNormal = themeImages.GetToolBarButton(ToolBarButtonState.LastNormal);
            _toolBarButtonLastDisabled = themeImages.GetToolBarButton(ToolBarButtonState.LastDisabled);
            _toolBarButtonLastHot = themeImages.GetToolBarButton(ToolBarButtonState.LastHot);
            _toolBarButtonLastPressed = themeImages.GetToolBarButton(ToolBarButtonState.LastPressed);
            // Both orientations ask for the same ScrollBarArrowState values; the horizontal or
            // vertical lookup method decides which image comes back. Only Normal and Disabled
            // arrow states are loaded.
            _scrollArrowHUpLeftDisabled = themeImages.GetScrollBarHArrow(ScrollBarArrowState.UpLeftDisabled);
            _scrollArrowHUpLeftNormal = themeImages.GetScrollBarHArrow(ScrollBarArrowState.UpLeftNormal);
            _scrollArrowHDownRightDisabled = themeImages.GetScrollBarHArrow(ScrollBarArrowState.DownRightDisabled);
            _scrollArrowHDownRightNormal = themeImages.GetScrollBarHArrow(ScrollBarArrowState.DownRightNormal);
            _scrollArrowVUpLeftDisabled = themeImages.GetScrollBarVArrow(ScrollBarArrowState.UpLeftDisabled);
            _scrollArrowVUpLeftNormal = themeImages.GetScrollBarVArrow(ScrollBarArrowState.UpLeftNormal);
            _scrollArrowVDownRightDisabled = themeImages.GetScrollBarVArrow(ScrollBarArrowState.DownRightDisabled);
            _scrollArrowVDownRightNormal = themeImages.GetScrollBarVArrow(ScrollBarArrowState.DownRightNormal);
            // These are the Hot, Pressed and Disabled scroll button images. The Normal ones were
            // fetched earlier into _scrollButtonHNormal and _scrollButtonVNormal.
            _hScrollButtonHot = themeImages.GetScrollBarHButton(ScrollBarButtonState.Hot);
            _hScrollButtonPressed = themeImages.GetScrollBarHButton(ScrollBarButtonState.Pressed);
            _hScrollButtonDisabled = themeImages.GetScrollBarHButton(ScrollBarButtonState.Disabled);
            _vScrollButtonHot = themeImages.GetScrollBarVButton(ScrollBarButtonState.Hot);
            _vScrollButtonPressed = themeImages.GetScrollBarVButton(ScrollBarButtonState.Pressed);
            _vScrollButtonDisabled = themeImages.GetScrollBarVButton(ScrollBarButtonState.Disabled);
            // The ScrollBarTrack images are stored under page names and become the backgrounds of
            // the HScrollPage and VScrollPage styles, in Normal and Pressed states only.
            _hScrollPagePressed = themeImages.GetScrollBarHTrack(ScrollBarTrackState.Pressed);
            _hScrollPageNormal = themeImages.GetScrollBarHTrack(ScrollBarTrackState.Normal);
            _vScrollPagePressed = themeImages.GetScrollBarVTrack(ScrollBarTrackState.Pressed);
            _vScrollPageNormal = themeImages.GetScrollBarVTrack(ScrollBarTrackState.Normal);
            // These are the thumb images for the Hot, Pressed and Disabled states. The normal
            // thumb comes from the earlier _scrollThumbHNormal and _scrollThumbVNormal lookups.
            _hScrollThumbHot = themeImages.GetScrollBarHThumb(ScrollBarThumbState.Hot);
            _hScrollThumbPressed = themeImages.GetScrollBarHThumb(ScrollBarThumbState.Pressed);
            _hScrollThumbDisabled = themeImages.GetScrollBarHThumb(ScrollBarThumbState.Disabled);
            _vScrollThumbHot = themeImages.GetScrollBarVThumb(ScrollBarThumbState.Hot);
            _vScrollThumbPressed = themeImages.GetScrollBarVThumb(ScrollBarThumbState.Pressed);
            _vScrollThumbDisabled = themeImages.GetScrollBarVThumb(ScrollBarThumbState.Disabled);
            // These day cell backgrounds are shared by the calendar styles. Today's image sits on
            // DayToday, Focused on DayCellFocused, Selected on DayCellSelected, and HotSelected is
            // the hot image of both of the latter two.
            _dayCellFocused = themeImages.GetDayCell(DayCellState.Focused);
            _dayCellHot = themeImages.GetDayCell(DayCellState.Hot);
            _dayCellHotSelected = themeImages.GetDayCell(DayCellState.HotSelected);
            _dayCellSelected = themeImages.GetDayCell(DayCellState.Selected);
            _dayCellToday = themeImages.GetDayCell(DayCellState.Today);
            // The calendar header image is drawn with horizontal flipping allowed by the Header
            // style in UpdateStyles.
            _calendarHeader = themeImages.GetCalendarHeader();
            // The month and year navigation buttons each have a plain and a hot image per
            // direction, and these become the normal and Hot states of PrevMonth, NextMonth,
            // PrevYear and NextYear.
            _monthButtonPrev = themeImages.GetMonthButton(MonthYearButtonState.Prev);
            _monthButtonPrevHot = themeImages.GetMonthButton(MonthYearButtonState.PrevHot);
            _monthButtonNext = themeImages.GetMonthButton(MonthYearButtonState.Next);
            _monthButtonNextHot = themeImages.GetMonthButton(MonthYearButtonState.NextHot);
            _yearButtonPrev = themeImages.GetYearButton(MonthYearButtonState.Prev);
            _yearButtonPrevHot = themeImages.GetYearButton(MonthYearButtonState.PrevHot);
            _yearButtonNext = themeImages.GetYearButton(MonthYearButtonState.Next);
            _yearButtonNextHot = themeImages.GetYearButton(MonthYearButtonState.NextHot);
            // The Prev slider buttons feed the track bar MinusButton style and the Next ones feed
            // PlusButton, each in four states.
            _sliderButtonPrevNormal = themeImages.GetSliderButton(SliderButtonState.PrevNormal);
            _sliderButtonPrevDisabled = themeImages.GetSliderButton(SliderButtonState.PrevDisabled);
            _sliderButtonPrevHot = themeImages.GetSliderButton(SliderButtonState.PrevHot);
            _sliderButtonPrevPressed = themeImages.GetSliderButton(SliderButtonState.PrevPressed);
            _sliderButtonNextNormal = themeImages.GetSliderButton(SliderButtonState.NextNormal);
            _sliderButtonNextDisabled = themeImages.GetSliderButton(SliderButtonState.NextDisabled);
            _sliderButtonNextHot = themeImages.GetSliderButton(SliderButtonState.NextHot);
            _sliderButtonNextPressed = themeImages.GetSliderButton(SliderButtonState.NextPressed);
            _sliderHTrack = themeImages.GetSliderHTrack();
            _sliderVTrack = themeImages.GetSliderVTrack();
            // Only the BottomRight thumb shape is loaded, in Normal, Hot and Pressed states. No
            // disabled thumb image is fetched.
            _sliderHThumbBottomRightNormal = themeImages.GetSliderHThumb(SliderThumbState.BottomRightNormal);
            _sliderHThumbBottomRightHot = themeImages.GetSliderHThumb(SliderThumbState.BottomRightHot);
            _sliderHThumbBottomRightPressed = themeImages.GetSliderHThumb(SliderThumbState.BottomRightPressed);
            _sliderVThumbBottomRightNormal = themeImages.GetSliderVThumb(SliderThumbState.BottomRightNormal);
            _sliderVThumbBottomRightHot = themeImages.GetSliderVThumb(SliderThumbState.BottomRightHot);
            _sliderVThumbBottomRightPressed = themeImages.GetSliderVThumb(SliderThumbState.BottomRightPressed);
        }

        #endregion

        #region Public

        internal VisualStyle VisualStyle {
            get {
                return _visualStyle;
            }
        }

        /// <summary>
        /// True for every VisualStyle except System and Windows7, so both Office2007 and Office2010
        /// variants count. UpdateStyles reads it to pick the calendar header margins and the grid
        /// text colour.
        /// </summary>
        internal bool IsOfficeStyle {
            get {
                return ((VisualStyle != VisualStyle.System) && (VisualStyle != VisualStyle.Windows7));
            }
        }

        /// <summary>
        /// This test is narrower than IsOfficeStyle and matches only the three Office2010 colour
        /// variants.
        /// </summary>
        internal bool IsOffice2010 {
            get {
                return (VisualStyle == VisualStyle.Office2010Black) || 
                    (VisualStyle == VisualStyle.Office2010Blue) || 
                    (VisualStyle == VisualStyle.Office2010Silver);
            }
        }

        /// <summary>
        /// Casts the state straight to an index into the array that the constructor shifted by one.
        /// The value 0 returns the empty slot (null), and anything above 12 throws
        /// IndexOutOfRangeException.
        /// </summary>
        internal Image GetCheckBoxImage(System.Windows.Forms.VisualStyles.CheckBoxState state) {
            return _checkBoxImages[(int)state];
        }

        /// <summary>
        /// Works the same way over the nine-slot radio array: slot 0 is null, and values above 8
        /// throw.
        /// </summary>
        internal Image GetRadioButtonImage(System.Windows.Forms.VisualStyles.RadioButtonState state) {
            return _radioButtonImages[(int)state];
        }

        /// <summary>
        /// Background for Menu Popup
        /// </summary>
        internal Image MenuPopupBackground {
            get {
                return _menuPopupBackground;
            }
        }

        /// <summary>
        /// Background for Combo Popup
        /// </summary>
        internal Image ComboBoxPopupBackground {
            get {
                return _comboBoxPopupBackground;
            }
        }

        /// <summary>
        /// Button Image
        /// </summary>
        internal Image SplitButtonLightHot {
            get {
                return _splitButtonLightHot;
            }
        }

        /// <summary>
        /// Scroll Buttons
        /// </summary>
        internal Image HScrollButtonNormal {
            get {
                return _scrollButtonHNormal;
            }
        }

        internal Image HScrollButtonScHot {
            get {
                return _scrollButtonHScHot;
            }
        }

        internal Image HScrollThumbNormal {
            get {
                return _scrollThumbHNormal;
            }
        }

        internal Image HScrollThumbScHot {
            get {
                return _scrollThumbHScHot;
            }
        }

        internal Image HThumbGripperNormal {
            get {
                return _thumbHGripperNormal;
            }
        }

        internal Image VScrollButtonNormal {
            get {
                return _scrollButtonVNormal;
            }
        }

        internal Image VScrollButtonScHot {
            get {
                return _scrollButtonVScHot;
            }
        }

        internal Image VScrollThumbNormal {
            get {
                return _scrollThumbVNormal;
            }
        }

        internal Image VScrollThumbScHot {
            get {
                return _scrollThumbVScHot;
            }
        }

        internal Image VThumbGripperNormal {
            get {
                return _thumbVGripperNormal;
            }
        }

        /// <summary>
        /// ComboBox
        /// </summary>
        internal Image ComboBoxItemHot {
            get {
                return _comboBoxItemSelection;
            }
        }

        internal Image ComboBoxDropDown {
            get {
                return _comboBoxDropDown;
            }
        }

        internal Image ComboBoxDropDownDisabled {
            get {
                return _comboBoxDropDownDisabled;
            }
        }

        internal Image ComboBoxDropDownEditorHot {
            get {
                return _comboBoxDropDownEditorHot;
            }
        }

        internal Image ComboBoxDropDownHot {
            get {
                return _comboBoxDropDownHot;
            }
        }

        internal Image ComboBoxDropDownPressed {
            get {
                return _comboBoxDropDownPressed;
            }
        }

        internal Image ComboBoxTextArea {
            get {
                return _comboBoxTextArea;
            }
        }

        internal Image ComboBoxTextAreaDisabled {
            get {
                return _comboBoxTextAreaDisabled;
            }
        }

        internal Image ComboBoxTextAreaHot {
            get {
                return _comboBoxTextAreaHot;
            }
        }

        /// <summary>
        /// TextBox
        /// </summary>
        internal Image TextBoxArea {
            get {
                return _textBoxTextArea;
            }
        }

        internal Image TextBoxAreaDisabled {
            get {
                return _textBoxTextAreaDisabled;
            }
        }

        internal Image TextBoxAreaHot {
            get {
                return _textBoxTextAreaHot;
            }
        }

        /// <summary>
        /// SpinButton
        /// </summary>
        internal Image SpinUpHot {
            get {
                return _spinUpButtonHot;
            }
        }

        internal Image SpinUpLightHot {
            get {
                return _spinUpButtonLightHot;
            }
        }

        internal Image SpinUpPressed {
            get {
                return _spinUpButtonPressed;
            }
        }

        internal Image SpinDownHot {
            get {
                return _spinDownButtonHot;
            }
        }

        internal Image SpinDownLightHot {
            get {
                return _spinDownButtonLightHot;
            }
        }

        internal Image SpinDownPressed {
            get {
                return _spinDownButtonPressed;
            }
        }

        /// <summary>
        /// Group
        /// </summary>
        internal Image GroupCollapsed {
            get {
                return _groupCollapsed;
            }
        }

        internal Image GroupExpanded {
            get {
                return _groupExpanded;
            }
        }

        /// <summary>
        /// TrackBar
        /// </summary>
        internal Image SliderHorizontalTick {
            get {
                return _sliderHTick;
            }
        }

        internal Image SliderVerticalTick {
            get {
                return _sliderVTick;
            }
        }

        #endregion

        #region Private

        /// <summary>
        /// Allocates one slot per InputThemeBrush name, then fills them from the case that matches
        /// the theme's style. Within a case, a brush that copies another (ComboBoxOption, and
        /// DefaultOuter in most cases) is set after its source, because GetBrush returns whatever
        /// the slot holds at that moment and would hand back null if called earlier. Copies share
        /// one object: in Office2007Blue, for example, DefaultInner, DefaultOuter and
        /// ComboBoxOption all refer to the same SolidBrush.
        /// </summary>
        private void InitializeBrushes() {
            string[] names = Enum.GetNames(typeof(InputThemeBrush));
            _brushes = new Brush[names.Length];

            switch (_visualStyle) {
                case VisualStyle.Office2007Black:
                    // Unlike most cases, Office2007Black gives DefaultOuter its own white brush
                    // instead of sharing DefaultInner. As a result, OuterText is white here while
                    // inner text is dark gray.
                    SetBrush(InputThemeBrush.DefaultInner, new SolidBrush(Color.FromArgb(70, 70, 70)));
                    SetBrush(InputThemeBrush.DefaultOuter, Brushes.White);
                    SetBrush(InputThemeBrush.ComboBoxOption, GetBrush(InputThemeBrush.DefaultInner));
                    SetBrush(InputThemeBrush.Disabled, new SolidBrush(Color.FromArgb(167, 167, 167)));
                    SetBrush(InputThemeBrush.GroupHeader, new SolidBrush(Color.FromArgb(235, 235, 235)));
                    SetBrush(InputThemeBrush.MenuGroupHeader, new SolidBrush(Color.FromArgb(235, 235, 235)));
                    // The four-argument FromArgb calls give alpha 255 explicitly, which yields the
                    // same opaque colour as the three-argument form.
                    SetBrush(InputThemeBrush.InputPanel, new SolidBrush(Color.FromArgb(255, 70, 70, 70)));
                    SetBrush(InputThemeBrush.InputSeparator, new SolidBrush(Color.FromArgb(197, 197, 197)));
                    SetBrush(InputThemeBrush.TextArea, new SolidBrush(Color.FromArgb(232, 232, 232)));
                    SetBrush(InputThemeBrush.TextAreaDisabled, new SolidBrush(Color.FromArgb(239, 239, 239)));
                    SetBrush(InputThemeBrush.TextAreaHot, Brushes.White);
                    break;
                case VisualStyle.Office2007Blue:
                    SetBrush(InputThemeBrush.DefaultInner, new SolidBrush(Color.FromArgb(21, 66, 139)));
                    SetBrush(InputThemeBrush.DefaultOuter, GetBrush(InputThemeBrush.DefaultInner));
                    SetBrush(InputThemeBrush.ComboBoxOption, GetBrush(InputThemeBrush.DefaultInner));
                    SetBrush(InputThemeBrush.Disabled, new SolidBrush(Color.FromArgb(167, 167, 167)));
                    SetBrush(InputThemeBrush.GroupHeader, new SolidBrush(Color.FromArgb(221, 231, 238)));
                    SetBrush(InputThemeBrush.MenuGroupHeader, new SolidBrush(Color.FromArgb(221, 231, 238)));
                    SetBrush(InputThemeBrush.InputPanel, new SolidBrush(Color.FromArgb(255, 164, 195, 235)));
                    SetBrush(InputThemeBrush.InputSeparator, new SolidBrush(Color.FromArgb(119, 147, 185)));
                    SetBrush(InputThemeBrush.TextArea, new SolidBrush(Color.FromArgb(234, 242, 251)));
                    SetBrush(InputThemeBrush.TextAreaDisabled, new SolidBrush(Color.FromArgb(239, 239, 239)));
                    SetBrush(InputThemeBrush.TextAreaHot, Brushes.White);
                    break;
                case VisualStyle.Office2007Silver:
                    SetBrush(InputThemeBrush.DefaultInner, new SolidBrush(Color.FromArgb(76, 83, 92)));
                    SetBrush(InputThemeBrush.DefaultOuter, GetBrush(InputThemeBrush.DefaultInner));
                    SetBrush(InputThemeBrush.ComboBoxOption, GetBrush(InputThemeBrush.DefaultInner));
                    SetBrush(InputThemeBrush.Disabled, new SolidBrush(Color.FromArgb(167, 167, 167)));
                    SetBrush(InputThemeBrush.GroupHeader, new SolidBrush(Color.FromArgb(235, 235, 235)));
                    SetBrush(InputThemeBrush.MenuGroupHeader, new SolidBrush(Color.FromArgb(235, 235, 235)));
                    SetBrush(InputThemeBrush.InputPanel, new SolidBrush(Color.FromArgb(255, 170, 174, 181)));
                    SetBrush(InputThemeBrush.InputSeparator, new SolidBrush(Color.FromArgb(235, 235, 235)));
                    SetBrush(InputThemeBrush.TextArea, new SolidBrush(Color.FromArgb(232, 234, 236)));
                    SetBrush(InputThemeBrush.TextAreaDisabled, Brushes.White);
                    SetBrush(InputThemeBrush.TextAreaHot, Brushes.White);
                    break;

                // Office2010Black also separates DefaultOuter from DefaultInner, with light gray
                // outer text over near-black inner text.
                case VisualStyle.Office2010Black:
                    SetBrush(InputThemeBrush.DefaultInner, new SolidBrush(Color.FromArgb(30, 30, 30)));
                    SetBrush(InputThemeBrush.DefaultOuter, new SolidBrush(Color.FromArgb(226, 226, 226)));
                    SetBrush(InputThemeBrush.ComboBoxOption, GetBrush(InputThemeBrush.DefaultInner));
                    SetBrush(InputThemeBrush.Disabled, new SolidBrush(Color.FromArgb(94, 94, 94)));
                    SetBrush(InputThemeBrush.GroupHeader, new SolidBrush(Color.FromArgb(180, 180, 180)));
                    SetBrush(InputThemeBrush.MenuGroupHeader, new SolidBrush(Color.FromArgb(180, 180, 180)));
                    SetBrush(InputThemeBrush.InputPanel, new SolidBrush(Color.FromArgb(255, 139, 139, 139)));
                    SetBrush(InputThemeBrush.InputSeparator, new SolidBrush(Color.FromArgb(82, 82, 82)));
                    SetBrush(InputThemeBrush.TextArea, new SolidBrush(Color.FromArgb(204, 204, 204)));
                    SetBrush(InputThemeBrush.TextAreaDisabled, new SolidBrush(Color.FromArgb(176, 176, 176)));
                    SetBrush(InputThemeBrush.TextAreaHot, Brushes.White);
                    break;
                case VisualStyle.Office2010Blue:
                    SetBrush(InputThemeBrush.DefaultInner, new SolidBrush(Color.FromArgb(30, 57, 91)));
                    SetBrush(InputThemeBrush.DefaultOuter, GetBrush(InputThemeBrush.DefaultInner));
                    SetBrush(InputThemeBrush.ComboBoxOption, GetBrush(InputThemeBrush.DefaultInner));
                    SetBrush(InputThemeBrush.Disabled, new SolidBrush(Color.FromArgb(135, 146, 159)));
                    SetBrush(InputThemeBrush.GroupHeader, new SolidBrush(Color.FromArgb(240, 245, 250)));
                    SetBrush(InputThemeBrush.MenuGroupHeader, new SolidBrush(Color.FromArgb(240, 245, 250)));
                    SetBrush(InputThemeBrush.InputPanel, new SolidBrush(Color.FromArgb(255, 207, 221, 238)));
                    SetBrush(InputThemeBrush.InputSeparator, new SolidBrush(Color.FromArgb(145, 166, 194)));
                    SetBrush(InputThemeBrush.TextArea, new SolidBrush(Color.FromArgb(237, 245, 253)));
                    SetBrush(InputThemeBrush.TextAreaDisabled, new SolidBrush(Color.FromArgb(237, 245, 253)));
                    SetBrush(InputThemeBrush.TextAreaHot, Brushes.White);
                    break;
                case VisualStyle.Office2010Silver:
                    SetBrush(InputThemeBrush.DefaultInner, new SolidBrush(Color.FromArgb(59, 59, 59)));
                    SetBrush(InputThemeBrush.DefaultOuter, GetBrush(InputThemeBrush.DefaultInner));
                    SetBrush(InputThemeBrush.ComboBoxOption, GetBrush(InputThemeBrush.DefaultInner));
                    SetBrush(InputThemeBrush.Disabled, new SolidBrush(Color.FromArgb(152, 152, 152)));
                    SetBrush(InputThemeBrush.GroupHeader, new SolidBrush(Color.FromArgb(206, 211, 216)));
                    SetBrush(InputThemeBrush.MenuGroupHeader, new SolidBrush(Color.FromArgb(206, 211, 216)));
                    SetBrush(InputThemeBrush.InputPanel, new SolidBrush(Color.FromArgb(255, 233, 237, 241)));
                    SetBrush(InputThemeBrush.InputSeparator, new SolidBrush(Color.FromArgb(191, 195, 199)));
                    SetBrush(InputThemeBrush.TextArea, new SolidBrush(Color.FromArgb(254, 254, 254)));
                    SetBrush(InputThemeBrush.TextAreaDisabled, new SolidBrush(Color.FromArgb(250, 250, 250)));
                    SetBrush(InputThemeBrush.TextAreaHot, Brushes.White);
                    break;
                case VisualStyle.Windows7:
                    // Windows7 uses the same DefaultInner colour as Office2010Blue; the other
                    // brushes in this case have their own values.
                    SetBrush(InputThemeBrush.DefaultInner, new SolidBrush(Color.FromArgb(30, 57, 91)));
                    SetBrush(InputThemeBrush.DefaultOuter, GetBrush(InputThemeBrush.DefaultInner));
                    SetBrush(InputThemeBrush.ComboBoxOption, GetBrush(InputThemeBrush.DefaultInner));
                    SetBrush(InputThemeBrush.Disabled, new SolidBrush(Color.FromArgb(141, 141, 141)));
                    SetBrush(InputThemeBrush.GroupHeader, new SolidBrush(Color.FromArgb(225, 232, 237)));
                    SetBrush(InputThemeBrush.MenuGroupHeader, new SolidBrush(Color.FromArgb(225, 232, 237)));
                    SetBrush(InputThemeBrush.InputPanel, new SolidBrush(Color.FromArgb(255, 197, 207, 223)));
                    SetBrush(InputThemeBrush.InputSeparator, new SolidBrush(Color.FromArgb(138, 156, 184)));
                    SetBrush(InputThemeBrush.TextArea, new SolidBrush(Color.FromArgb(243, 247, 252)));
                    SetBrush(InputThemeBrush.TextAreaDisabled, new SolidBrush(Color.FromArgb(250, 250, 250)));
                    SetBrush(InputThemeBrush.TextAreaHot, Brushes.White);
                    break;
                // This branch handles System and any style without its own case. System colours
                // are copied through ToArgb into plain ARGB colours, so the brushes keep the
                // values in effect when this theme was built. A theme kept by GetTheme does not
                // follow later system colour changes.
                default:
                    // Colors.System
                    SetBrush(InputThemeBrush.DefaultOuter, new SolidBrush(Color.FromArgb(SystemColors.ControlText.ToArgb())));
                    SetBrush(InputThemeBrush.ComboBoxOption, GetBrush(InputThemeBrush.DefaultOuter));
                    SetBrush(InputThemeBrush.Disabled, new SolidBrush(Color.FromArgb(SystemColors.GrayText.ToArgb())));
                    SetBrush(InputThemeBrush.GroupHeader, new SolidBrush(Color.FromArgb(215, 227, 240)));
                    SetBrush(InputThemeBrush.MenuGroupHeader, new SolidBrush(Color.FromArgb(238, 240, 246)));
                    SetBrush(InputThemeBrush.InputSeparator, new SolidBrush(Color.FromArgb(160, 160, 180)));
                    // SystemColors.Window.ToArgb() equals -1 exactly when the window colour is
                    // opaque white, since 0xFFFFFFFF read as a signed int is -1. On white, inner
                    // text reuses the ControlText brush and the panel gets a light gray. Otherwise
                    // the window colour becomes the popup and panel background, and inner text is
                    // drawn with the shared black brush.
                    int argb = SystemColors.Window.ToArgb();
                    if (argb == -1) {   // ARGB.White
                        SetBrush(InputThemeBrush.DefaultInner, GetBrush(InputThemeBrush.DefaultOuter));
                        SetBrush(InputThemeBrush.InputPanel, new SolidBrush(Color.FromArgb(255, 240, 240, 240)));
                    }
                    else {
                        PopupBackColor = Color.FromArgb(argb);
                        SetBrush(InputThemeBrush.InputPanel, new SolidBrush(PopupBackColor));
                        SetBrush(InputThemeBrush.DefaultInner, Brushes.Black);
                    }
                    // The text area brushes are white in both branches, whatever the window
                    // colour.
                    SetBrush(InputThemeBrush.TextArea, Brushes.White);
                    SetBrush(InputThemeBrush.TextAreaDisabled, Brushes.White);
                    SetBrush(InputThemeBrush.TextAreaHot, Brushes.White);
                    break;
            }
        }

        /// <summary>
        /// Returns the slot for the value, which is null if the active case did not set it. A value
        /// at or beyond the name count throws IndexOutOfRangeException.
        /// </summary>
        internal Brush GetBrush(InputThemeBrush themeBrush) {
            return _brushes[(int)themeBrush];
        }

        /// <summary>
        /// Overwrites the slot without disposing its previous occupant. Within InitializeBrushes
        /// each slot is written at most once per case.
        /// </summary>
        private void SetBrush(InputThemeBrush brushIndex, Brush brush) {
            _brushes[(int)brushIndex] = brush;
        }

        #endregion

        #region Theme Component

        /// <summary>
        /// Supplies the base Theme with one fixed component type name for every style, while the
        /// name passed to the base constructor changes with the style.
        /// </summary>
        protected override string ComponentType {
            get {
                return "C1InputPanel";
            }
        }

        #endregion

        #region StyleSet class

        /// <summary>
        /// Per-panel table of Style objects built from one InputTheme. The constructor only
        /// allocates the eight arrays with every entry null. UpdateStyles fills them, and the
        /// indexers read or replace single entries.
        /// </summary>
        internal class StyleSet {
            private C1InputPanel _inputPanel;
            private InputTheme _theme;

            private Style[] _coreStyles;
            private Style[] _comboBoxStyles;
            private Style[] _groupStyles;
            private Style[] _menuStyles;
            private Style[] _navigatorStyles;
            private Style[] _scrollBarStyles;
            private Style[] _calendarStyles;
            private Style[] _trackBarStyles;

            /// <summary>
            /// This is the menu separator bitmap, widened through Zoom when the panel's design
            /// scale factor differs from 1. It is owned by this StyleSet and released by
            /// DisposeScaledBoxImage.
            /// </summary>
            private Image _scaledBoxImage;
            /// <summary>
            /// Records the scale factor for which _scaledBoxImage was built. It starts at 0, so the
            /// first UpdateStyles always enters the rescale check. DisposeScaledBoxImage resets it
            /// to 1 when it releases an image.
            /// </summary>
            private float _scaleFactorFromPrevUpdate;

            internal StyleSet(C1InputPanel inputPanel, InputTheme theme) {
                _inputPanel = inputPanel;
                _theme = theme;
                _coreStyles = new Style[coreStylesCount];
                _comboBoxStyles = new Style[comboBoxStylesCount];
                _groupStyles = new Style[groupStylesCount];
                _menuStyles = new Style[menuStylesCount];
                _navigatorStyles = new Style[navigatorStylesCount];
                _scrollBarStyles = new Style[scrollBarStylesCount];
                _calendarStyles = new Style[calendarStylesCount];
                _trackBarStyles = new Style[trackBarStylesCount];
            }

            /// <summary>
            /// Releases only the scaled separator bitmap. The styles, brushes and theme images are
            /// left untouched, since they belong to the theme. A second call is harmless because
            /// the null check skips it.
            /// </summary>
            internal void Dispose() {
                DisposeScaledBoxImage();
            }

            /// <summary>
            /// Resets the factor to 1 only when an image existed. With no image, the stored factor
            /// is left as it was.
            /// </summary>
            private void DisposeScaledBoxImage() {
                if (_scaledBoxImage != null) {
                    _scaledBoxImage.Dispose();
                    _scaledBoxImage = null;
                    _scaleFactorFromPrevUpdate = 1f;
                }
            }

            public C1InputPanel InputPanel {
                get {
                    return _inputPanel;
                }
            }

            public InputTheme Theme {
                get {
                    return _theme;
                }
            }

            /// <summary>
            /// Each indexer casts its enum to an int slot in its own array, so the same numeric
            /// value in two different enums addresses two different arrays. An entry is null until
            /// UpdateStyles assigns it, and setting one replaces it for every later reader.
            /// </summary>
            internal Style this[CoreStyles styleElement] {
                get {
                    return _coreStyles[(int)styleElement];
                }
                set {
                    _coreStyles[(int)styleElement] = value;
                }
            }

            internal Style this[ComboBoxStyles styleElement] {
                get {
                    return _comboBoxStyles[(int)styleElement];
                }
                set {
                    _comboBoxStyles[(int)styleElement] = value;
                }
            }

            internal Style this[GroupStyles styleElement] {
                get {
                    return _groupStyles[(int)styleElement];
                }
                set {
                    _groupStyles[(int)styleElement] = value;
                }
            }

            internal Style this[MenuStyles styleElement] {
                get {
                    return _menuStyles[(int)styleElement];
                }
                set {
                    _menuStyles[(int)styleElement] = value;
                }
            }

            internal Style this[NavigatorStyles styleElement] {
                get {
                    return _navigatorStyles[(int)styleElement];
                }
                set {
                    _navigatorStyles[(int)styleElement] = value;
                }
            }

            internal Style this[ScrollBarStyles styleElement] {
                get {
                    return _scrollBarStyles[(int)styleElement];
                }
                set {
                    _scrollBarStyles[(int)styleElement] = value;
                }
            }

            internal Style this[CalendarStyles styleElement] {
                get {
                    return _calendarStyles[(int)styleElement];
                }
                set {
                    _calendarStyles[(int)styleElement] = value;
                }
            }

            internal Style this[TrackBarStyles styleElement] {
                get {
                    return _trackBarStyles[(int)styleElement];
                }
                set {
                    _trackBarStyles[(int)styleElement] = value;
                }
            }

            /// <summary>
            /// This and the Zoom helpers below forward to the panel, so the scaling rules live in
            /// C1InputPanel rather than here.
            /// </summary>
            internal float FontZoomFactor {
                get {
                    return _inputPanel.FontZoomFactor;
                }
            }

            internal int Zoom(int n) {
                return _inputPanel.Zoom(n);
            }

            internal Size ZoomSize(int width, int height) {
                return _inputPanel.ZoomSize(width, height);
            }

            internal Size ZoomSize(Size size) {
                return _inputPanel.ZoomSize(size);
            }

            internal Thickness ZoomThick(int width) {
                return _inputPanel.ZoomThick(width);
            }

            internal Thickness ZoomThick(int leftRight, int topBottom) {
                return _inputPanel.ZoomThick(leftRight, topBottom);
            }

            internal Thickness ZoomThick(int left, int top, int right, int bottom) {
                return _inputPanel.ZoomThick(left, top, right, bottom);
            }

            /// <summary>
            /// Unpacks a WinForms Padding into the four-sided overload, keeping the left, top,
            /// right, bottom order.
            /// </summary>
            internal Thickness ZoomThick(Padding padding) {
                return _inputPanel.ZoomThick(padding.Left, padding.Top, padding.Right, padding.Bottom);
            }

            /// <summary>
            /// Rebuilds the style entries from the theme's brushes and images, creating new Style
            /// objects on every call instead of editing the old ones. The usual pattern is: create
            /// a base style, store it, clone it for Hot, Pressed or Disabled, and only then give
            /// each state its own BackImage or ForeBrush. Style is a reference type (its state
            /// properties are assigned through), so changes made after storing still show in the
            /// array. Where the base gets its image before the clone, the state inherits that image
            /// until it is overwritten.
            /// </summary>
            internal void UpdateStyles() {
                InputTheme theme = _theme;
                Style style, styleHot, stylePressed;
                // These three brushes are read once up front. They come from the theme, so the
                // same brush objects end up on many styles and across every StyleSet built on this
                // theme.
                Brush defaultInner = theme.GetBrush(InputThemeBrush.DefaultInner);
                Brush defaultOuter = theme.GetBrush(InputThemeBrush.DefaultOuter);
                Brush disabledBrush = theme.GetBrush(InputThemeBrush.Disabled);
                float scaleFactor = _inputPanel.DesignScaleFactor;
                // Example: the first call at factor 1.0 compares against the initial 0, finds no
                // image to dispose and builds none, because 1.0 is within 0.00001 of 1. The stored
                // factor stays 0, so later calls at 1.0 take this same cheap path. At 1.5, any old
                // image is disposed, a new one is made and 1.5 is stored, so a second call at 1.5
                // reuses the image. Going back to 1.0 disposes it, and DisposeScaledBoxImage
                // records 1.
                if (scaleFactor != _scaleFactorFromPrevUpdate) {
                    DisposeScaledBoxImage();
                    if (Math.Abs(scaleFactor - 1.0f) > 0.00001) {
                        // Only the width goes through Zoom; the height stays at the source image's
                        // height. Bitmap(Image, Size) draws the separator resized into a new
                        // bitmap, and this StyleSet then owns it.
                        Size imageSize = theme._menuSeparator.Size;
                        imageSize.Width = Zoom(imageSize.Width);
                        _scaledBoxImage = new Bitmap(theme._menuSeparator, imageSize);
                        _scaleFactorFromPrevUpdate = scaleFactor;
                    }
                }


                // Core
                Style basicButtonElement = new Style {
                    HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.Show, WordWrap = false }; // In Native buttons Mnemonic ~ show underlined letter
                // basicButtonElement, declared just above, is the template for elements that show
                // text. It shows mnemonic underlines and turns word wrap off, and every clone of
                // it starts with those two settings. ButtonImageCell itself gets a plain empty
                // style.
                style = new Style();
                this[CoreStyles.ButtonImageCell] = style;
                // - ButtonInner
                style = basicButtonElement.Clone();
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Center;
                // ZoomThick with one argument puts the same zoomed 4 on all four sides.
                style.Padding = ZoomThick(4);
                style.ChildSpacing = ZoomSize(4, 4);
                this[CoreStyles.ButtonInner] = style;

                // Hot, Pressed and Disabled are cloned before the base gets its BackImage, so each
                // state starts without the normal toggle image and then receives its own. The base
                // keeps _toggleButtonNormal, and Disabled also gets the disabled text brush.
                styleHot = style.Clone();
                stylePressed = style.Clone();
                style.Disabled = style.Clone();
                style.BackImage = theme._toggleButtonNormal;
                style.Disabled.ForeBrush = disabledBrush;
                style.Disabled.BackImage = theme._toggleButtonDisabled;
                styleHot.BackImage = theme._toggleButtonHot;
                stylePressed.BackImage = theme._toggleButtonPressed;
                style.Hot = styleHot;
                style.Pressed = stylePressed;

                // - ButtonTextCell
                style = new Style();
                // Only the bottom edge gets a zoomed 1 of padding; the other three sides stay at
                // 0.
                style.Padding = ZoomThick(0, 0, 0, 1);
                this[CoreStyles.ButtonTextCell] = style;

                // CheckRadio
                style = new Style();
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Spread;
                style.Padding = ZoomThick(2);
                this[CoreStyles.CheckRadio] = style;
                // CheckRadioImage
                style = new Style();
                style.ImageAlignment = ImageAlignment.MiddleCenter;
                style.ImageScaling = ImageScaling.ResizeAlways;
                this[CoreStyles.CheckRadioImage] = style;

                // CheckRadioLeft
                style = basicButtonElement.Clone();
                // The Left, Right and Top variants differ only in alignment and which side gets
                // the gap: 4 on the left, 4 on the right, or 2 on top.
                style.HorizontalAlignment = Alignment.Near;
                style.VerticalAlignment = Alignment.Center;
                style.Padding = ZoomThick(4, 0, 0, 0);
                this[CoreStyles.CheckRadioLeft] = style;
                // CheckRadioRight
                style = basicButtonElement.Clone();
                style.HorizontalAlignment = Alignment.Far;
                style.VerticalAlignment = Alignment.Center;
                style.Padding = ZoomThick(0, 0, 4, 0);
                this[CoreStyles.CheckRadioRight] = style;
                // CheckRadioTop
                style = basicButtonElement.Clone();
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Near;
                style.Padding = ZoomThick(0, 2, 0, 0);
                this[CoreStyles.CheckRadioTop] = style;

                // DropDownDateArrow
                style = new Style();
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[CoreStyles.DropDownDateArrow] = style;
                // Hot is cloned before any image is set and is then used for both Hot and Pressed,
                // so pressing shows the same HotPressed arrow as hovering. Disabled is cloned
                // earlier than the normal image, so it shows only the disabled arrow.
                styleHot = style.Clone();
                style.Disabled = style.Clone();
                style.Disabled.BackImage = theme._datePickerDropDownArrowDisabled;
                style.BackImage = theme._datePickerDropDownArrowNormal;
                styleHot.BackImage = theme._datePickerDropDownArrowHotPressed;
                style.Hot = styleHot;
                style.Pressed = styleHot;
                // DropDownDateElement
                style = new Style();
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Center;
                style.ChildSpacing = ZoomSize(0, 0);
                this[CoreStyles.DropDownDateElement] = style;
                // Hot, Pressed and Disabled are unchanged copies, so every state lays out and
                // paints like the base. The same holds for SpinUpButton and SpinDownButton below.
                styleHot = style.Clone();
                stylePressed = style.Clone();
                style.Disabled = style.Clone();
                style.Hot = styleHot;
                style.Pressed = stylePressed;

                // ImageElement
                style = new Style();
                this[CoreStyles.ImageElement] = style;
                // ImageElementFlip
                style = new Style();
                // This differs from ImageElement only by allowing the image to flip.
                style.ImageAllowFlip = true;
                this[CoreStyles.ImageElementFlip] = style;

                // ImageCell
                style = new Style();
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Center;
                this[CoreStyles.ImageCell] = style;

                // InnerText
                style = basicButtonElement.Clone();
                // InnerText is stored before Disabled is cloned. The clone copies defaultInner and
                // then replaces it with the disabled brush, which leaves the normal entry with
                // defaultInner.
                style.ForeBrush = defaultInner;
                this[CoreStyles.InnerText] = style;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;

                // InnerPanel
                style = basicButtonElement.Clone();
                style.ChildSpacing = ZoomSize(4, 2);
                this[CoreStyles.InnerPanel] = style;

                // InputImage
                style = new Style();
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Spread;
                style.Padding = ZoomThick(2);
                this[CoreStyles.InputImage] = style;
                // The disabled state changes only the fore brush; padding and alignment are copied
                // from the base.
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;

                // InputLabel
                style = basicButtonElement.Clone();
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Spread;
                this[CoreStyles.InputLabel] = style;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;

                // InputPanel
                style = new Style();
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Spread;
                // Uses the InputPanel brush. For the default branch on a non-white window, this is
                // the window colour that was also copied to PopupBackColor.
                style.Padding = ZoomThick(InputConst.PanelDefaultPadding);
                style.BackBrush = theme.GetBrush(InputThemeBrush.InputPanel);
                this[CoreStyles.InputPanel] = style;

                // InputSeparator
                style = new Style();
                // A separator has only a fill brush, taken from the theme's InputSeparator slot;
                // it has no image.
                style.BackBrush = theme.GetBrush(InputThemeBrush.InputSeparator);
                this[CoreStyles.InputSeparator] = style;

                // OuterElement
                style = new Style();
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Spread;
                this[CoreStyles.OuterElement] = style;

                // TopAlignedElement
                style = new Style();
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Near;
                this[CoreStyles.TopAlignedElement] = style;
                // CenterAlignedElement
                style = new Style();
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Center;
                this[CoreStyles.CenterAlignedElement] = style;

                // OuterText
                style = basicButtonElement.Clone();
                // defaultOuter is the same brush as defaultInner except for Office2007Black,
                // Office2010Black, and the default branch when the window is not white.
                style.ForeBrush = defaultOuter;
                this[CoreStyles.OuterText] = style;

                // ProgressBar
                style = new Style();
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Center;
                style.Padding = ZoomThick(2);
                this[CoreStyles.ProgressBar] = style;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;

                // ProgressbarElement
                style = new Style();
                // The track image sits on the element, while the fill image is on
                // ProgressBarProgress below.
                style.BackImage = theme._progressBar;
                style.Padding = ZoomThick(2);
                this[CoreStyles.ProgressBarElement] = style;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;

                // ProgressBarProgress
                style = new Style();
                // Disabled is cloned before the normal fill image is set, so it carries only the
                // disabled progress image and brush.
                style.BackImageScaling = ImageScaling.ResizeAndFlipHorizontally;
                this[CoreStyles.ProgressBarProgress] = style;
                style.Disabled = style.Clone();
                style.Disabled.BackImage = theme._progressbarProgressDisabled;
                style.Disabled.ForeBrush = disabledBrush;
                style.BackImage = theme._progressbarProgress;

                // SpinUpArrow
                style = new Style();
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[CoreStyles.SpinUpArrow] = style;
                // These arrows get Hot and Disabled states only; no Pressed is assigned. The Hot
                // clone is taken before the normal image is set, so each state ends up with just
                // its own arrow.
                styleHot = style.Clone();
                style.Disabled = style.Clone();
                styleHot.BackImage = theme._spinUpArrowHot;
                style.BackImage = theme._spinUpArrowNormal;
                style.Disabled.BackImage = theme._spinUpArrowDisabled;
                style.Hot = styleHot;

                // SpinDownArrow
                style = new Style();
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[CoreStyles.SpinDownArrow] = style;
                styleHot = style.Clone();
                style.Disabled = style.Clone();
                styleHot.BackImage = theme._spinDownArrowHot;
                style.BackImage = theme._spinDownArrowNormal;
                style.Disabled.BackImage = theme._spinDownArrowDisabled;
                style.Hot = styleHot;

                // SpinUpButton
                style = new Style();
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Center;
                this[CoreStyles.SpinUpButton] = style;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                style.Disabled = style.Clone();
                style.Hot = styleHot;
                style.Pressed = stylePressed;

                // SpinDownButton
                style = new Style();
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Center;
                this[CoreStyles.SpinDownButton] = style;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                style.Disabled = style.Clone();
                style.Hot = styleHot;
                style.Pressed = stylePressed;

                // TextBoxElement
                style = basicButtonElement.Clone();
                // After zooming, the padding is 4, 4, 3, 5 in left, top, right, bottom order. Hot
                // is cloned once the normal image and the TextArea brush are set, and then gets
                // its own image and brush. Disabled is cloned afterwards from the same base, not
                // from Hot.
                style.Padding = ZoomThick(4, 4, 3, 5);
                style.BackImageScaling = ImageScaling.ResizeAndFlipHorizontally;
                style.BackImage = theme._textBoxTextArea2;
                style.ForeBrush = defaultInner;
                style.BackBrush = theme.GetBrush(InputThemeBrush.TextArea);
                this[CoreStyles.TextBoxElement] = style;
                styleHot = style.Clone();
                styleHot.BackImage = theme._textBoxTextAreaHot2;
                styleHot.BackBrush = theme.GetBrush(InputThemeBrush.TextAreaHot);
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;
                style.Disabled.BackImage = theme._textBoxTextAreaDisabled2;
                style.Disabled.BackBrush = theme.GetBrush(InputThemeBrush.TextAreaDisabled);
                style.Hot = styleHot;

                // UpDownTextBoxElement
                style = basicButtonElement.Clone();
                // Unlike TextBoxElement, this inner element has no back image. Its states differ
                // only in brushes: TextAreaHot on hover, and TextAreaDisabled plus the disabled
                // text brush when disabled.
                style.ForeBrush = defaultInner;
                style.Padding = ZoomThick(2, 2, 1, 2);
                style.BackBrush = theme.GetBrush(InputThemeBrush.TextArea);
                this[CoreStyles.UpDownTextBoxElement] = style;
                styleHot = style.Clone();
                styleHot.BackBrush = theme.GetBrush(InputThemeBrush.TextAreaHot);
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;
                style.Disabled.BackBrush = theme.GetBrush(InputThemeBrush.TextAreaDisabled);
                style.Hot = styleHot;

                // UpDownTextBoxElementNoUpDown
                style = style.Clone();
                // Cloned from UpDownTextBoxElement together with its state styles, with the bottom
                // padding raised from 2 to 3. Hot and Disabled are reached through the clone, so
                // their padding is set on whatever state styles Clone gave it.
                this[CoreStyles.UpDownTextBoxElementNoUpDown] = style;
                style.Padding = ZoomThick(2, 2, 1, 3);
                style.Hot.Padding = style.Padding;
                style.Disabled.Padding = style.Padding;

                // UpDownTextBox
                style = basicButtonElement.Clone();
                // This is the outer frame of the up-down box. It carries the text box images and
                // brushes, while the inner element above supplies text colour and tighter padding.
                style.Padding = ZoomThick(2);
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Spread;
                style.BackImageScaling = ImageScaling.ResizeAndFlipHorizontally;
                style.BackImage = theme._textBoxTextArea2;
                style.BackBrush = theme.GetBrush(InputThemeBrush.TextArea);
                this[CoreStyles.UpDownTextBox] = style;
                styleHot = style.Clone();
                styleHot.BackImage = theme._textBoxTextAreaHot2;
                styleHot.BackBrush = theme.GetBrush(InputThemeBrush.TextAreaHot);
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;
                style.Disabled.BackImage = theme._textBoxTextAreaDisabled2;
                style.Disabled.BackBrush = theme.GetBrush(InputThemeBrush.TextAreaDisabled);
                style.Hot = styleHot;

                // ComboBox
                // - ComboBoxArea
                style = basicButtonElement.Clone();
                // Unlike TextBoxElement, this style and its states get brushes but no back image.
                // The padding is 4, 4, 2, 5 after zooming.
                style.Padding = ZoomThick(4, 4, 2, 5);
                style.BackImageScaling = ImageScaling.ResizeAndFlipHorizontally;
                style.ForeBrush = defaultInner;
                style.BackBrush = theme.GetBrush(InputThemeBrush.TextArea);
                this[ComboBoxStyles.TextArea] = style;
                styleHot = style.Clone();
                styleHot.BackBrush = theme.GetBrush(InputThemeBrush.TextAreaHot);
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;
                style.Disabled.BackBrush = theme.GetBrush(InputThemeBrush.TextAreaDisabled);
                style.Hot = styleHot;

                // ComboBoxTextCell
                style = basicButtonElement.Clone();
                // Disabled changes only the text brush. Near-zero vertical padding and centering
                // keep the text in the middle of the area.
                style.VerticalAlignment = Alignment.Center;
                style.HorizontalAlignment = Alignment.Spread;
                style.Padding = ZoomThick(4, 0, 1, 0);
                this[ComboBoxStyles.TextCell] = style;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;

                // ComboBoxDockPanel1
                style = new Style();
                // ZoomSize(0, 0) leaves no gap between docked children, so the text area and the
                // drop-down button sit flush.
                style.VerticalAlignment = Alignment.Spread;
                style.Padding = ZoomThick(1, 4, 0, 4);
                style.ChildSpacing = ZoomSize(0, 0);
                this[ComboBoxStyles.DockPanel] = style;

                // ComboBoxDropDownArrow
                style = new Style();
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[ComboBoxStyles.DropDownArrow] = style;
                // Hot doubles as Pressed, and both use the combo box specific hot-pressed arrow.
                // Disabled is cloned before the normal image is set.
                styleHot = style.Clone();
                style.Disabled = style.Clone();
                style.Disabled.BackImage = theme._dropDownArrowDisabled;
                style.BackImage = theme._dropDownArrowNormal;
                styleHot.BackImage = theme._comboBoxDropDownHotPressed;
                style.Hot = styleHot;
                style.Pressed = styleHot;
                // ComboBoxDropDownButton
                style = new Style();
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Center;
                this[ComboBoxStyles.DropDownCell] = style;
                // ComboBoxDropDownEditable
                style = new Style();
                // The editable drop-down has unchanged state copies and no images, while the
                // non-editable one below gets the full set of toggle button backgrounds.
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Spread;
                style.ChildSpacing = ZoomSize(0, 0);
                this[ComboBoxStyles.DropDownEditable] = style;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                style.Disabled = style.Clone();
                style.Hot = styleHot;
                style.Pressed = stylePressed;
                // ComboBoxDropDownNotEditable
                style = new Style();
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Spread;
                style.ChildSpacing = ZoomSize(0, 0);
                this[ComboBoxStyles.DropDownNotEditable] = style;
                // Each state is cloned and given its image in turn, and the normal image is set
                // last. This way none of the clones inherits _toggleButtonNormal.
                styleHot = style.Clone();
                styleHot.BackImage = theme._toggleButtonHot;
                stylePressed = style.Clone();
                stylePressed.BackImage = theme._toggleButtonPressed;
                style.Disabled = style.Clone();
                style.Disabled.BackImage = theme._toggleButtonDisabled;
                style.BackImage = theme._toggleButtonNormal;
                style.Hot = styleHot;
                style.Pressed = stylePressed;

                // OptionElement
                style = basicButtonElement.Clone();
                style.ForeBrush = defaultInner;
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Spread;
                style.Padding = ZoomThick(0, 0, 2, 0);
                this[ComboBoxStyles.OptionElement] = style;
                // Hot is cloned while ForeBrush is still defaultInner, and Disabled then swaps in
                // the disabled brush. Only after both clones does the base take the ComboBoxOption
                // brush. For every style with its own case, that is the same brush as
                // defaultInner. In the default branch it is the ControlText copy, so on a
                // non-white window a normal option uses ControlText while the hot one uses black.
                styleHot = style.Clone();
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;
                styleHot.BackImage = theme._comboBoxItemSelection2;

                style.Hot = styleHot;
                style.Pressed = styleHot;
                style.ForeBrush = theme.GetBrush(InputThemeBrush.ComboBoxOption);

                // OptionTextCell
                style = basicButtonElement.Clone();
                // The padding is 5, 3, 4, 4 after zooming, with text anchored top-left inside the
                // option.
                style.HorizontalAlignment = Alignment.Near;
                style.VerticalAlignment = Alignment.Near;
                style.Padding = ZoomThick(5, 3, 4, 4);
                this[ComboBoxStyles.OptionTextCell] = style;

                // OptionTextElement
                style = new Style();
                // Option text turns off mnemonic processing, unlike basicButtonElement, so an
                // ampersand in an item shows as itself.
                style.WordWrap = false;
                style.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.None;
                this[ComboBoxStyles.OptionText] = style;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;

                // - OptionOuter
                style = new Style();
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Spread;
                this[ComboBoxStyles.OptionOuter] = style;

                // ComboBoxGripHandle
                style = new Style();
                // The handle has only an image. The menu grip handle below adds ResizeAlways
                // scaling to the same image.
                style.BackImage = theme._gripHandle;
                this[ComboBoxStyles.GripHandle] = style;

                // ComboBoxGripPanel
                style = new Style();
                // Both grip panels show the SizeNS cursor. They differ in image and top padding: 4
                // for the bottom panel, 2 for the top one.
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Near;
                style.Padding = ZoomThick(0, 4, 0, 0);
                style.BackImage = theme._gripPanelBottom;
                style.Cursor = Cursors.SizeNS;
                this[ComboBoxStyles.GripPanel] = style;

                // ComboBoxGriptopPanel
                style = new Style();
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Near;
                style.Padding = ZoomThick(0, 2, 0, 0);
                style.BackImage = theme._gripPanelTop;
                style.Cursor = Cursors.SizeNS;
                this[ComboBoxStyles.GripTopPanel] = style;

                // ComboBoxPane
                style = new Style();
                style.HorizontalAlignment = Alignment.Spread;
                this[ComboBoxStyles.Pane] = style;

                // Style: Collapse
                style = new Style();
                // The disabled state changes only the fore brush, and images are resized to fit
                // the element.
                style.ImageScaling = ImageScaling.ResizeAlways;
                this[GroupStyles.CollapseElement] = style;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;

                // Style: CollapseCell
                style = new Style();
                style.VerticalAlignment = Alignment.Center;
                this[GroupStyles.CollapseCell] = style;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;

                // Style: GroupHeader
                style = new Style();
                // Takes the theme's GroupHeader brush along with the header image. MenuGroupHeader
                // below repeats this setup with the menu image, the menu brush, and 4 instead of 5
                // horizontal padding.
                style.BackImage = theme._groupHeader;
                style.BackImageScaling = ImageScaling.ResizeAndFlipHorizontally;
                style.Padding = ZoomThick(5, 0, 5, 1);
                style.HorizontalAlignment = Alignment.Near;
                style.VerticalAlignment = Alignment.Center;
                style.BackBrush = theme.GetBrush(InputThemeBrush.GroupHeader);
                this[GroupStyles.GroupHeader] = style;

                // Style: ImageCell
                style = new Style();
                // The two-argument form sets 0 on the left and right and 2 on the top and bottom.
                style.Padding = ZoomThick(0, 2);
                this[GroupStyles.ImageCell] = style;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;

                // Style: ImageCellCollapsible
                style = new Style();
                // The collapsible variant adds 5 on the left, and the top and bottom padding stay
                // at 2 as in ImageCell.
                style.Padding = ZoomThick(5, 2, 0, 2);
                this[GroupStyles.ImageCellCollapsible] = style;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;

                // Style: GroupHeaderMenu
                style = new Style();
                style.BackImage = theme._menuGroupHeader;
                style.BackImageScaling = ImageScaling.ResizeAndFlipHorizontally;
                style.Padding = ZoomThick(4, 0, 4, 1);
                style.HorizontalAlignment = Alignment.Near;
                style.VerticalAlignment = Alignment.Center;
                style.BackBrush = theme.GetBrush(InputThemeBrush.MenuGroupHeader);
                this[GroupStyles.MenuGroupHeader] = style;

                // Style: TextCell
                style = basicButtonElement.Clone();
                // Group text keeps mnemonics through basicButtonElement, with padding of 5, 2, 5,
                // 3.
                style.VerticalAlignment = Alignment.Center;
                style.HorizontalAlignment = Alignment.Near;
                style.Padding = ZoomThick(5, 2, 5, 3);
                this[GroupStyles.TextCell] = style;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;

                // Style: MenuImageCell
                style = new Style();
                style.VerticalAlignment = Alignment.Center;
                style.Padding = ZoomThick(3, 0, 1, 0);
                this[MenuStyles.ImageCell] = style;

                // Style: MenuTextElement
                style = new Style();
                // Menu text elements turn off mnemonic processing and word wrap. MenuTextCell and
                // ItemTextCell, which hold them, keep HotkeyPrefix.Show.
                style.ForeBrush = defaultInner;
                style.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.None;
                style.WordWrap = false;
                this[MenuStyles.TextElement] = style;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;

                // Style: MenuTextCell
                style = basicButtonElement.Clone();
                style.VerticalAlignment = Alignment.Center;
                style.Padding = ZoomThick(3, 0, 1, 1);
                this[MenuStyles.TextCell] = style;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;

                // Style: MenuDropDownArrow
                style = new Style();
                // Follows the same pattern as the combo box arrow, except that Hot and Pressed use
                // _dropDownArrowHotPressed rather than the combo box variant.
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[MenuStyles.DropDownArrow] = style;
                styleHot = style.Clone();
                style.Disabled = style.Clone();
                style.Disabled.BackImage = theme._dropDownArrowDisabled;
                style.BackImage = theme._dropDownArrowNormal;
                styleHot.BackImage = theme._dropDownArrowHotPressed;
                style.Hot = styleHot;
                style.Pressed = styleHot;
                // MenuDropDownButton
                style = new Style();
                // This is built like the non-editable combo box drop-down: each state is cloned
                // before the normal toggle image is assigned.
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Spread;
                this[MenuStyles.DropDownElement] = style;
                styleHot = style.Clone();
                styleHot.BackImage = theme._toggleButtonHot;
                stylePressed = style.Clone();
                stylePressed.BackImage = theme._toggleButtonPressed;
                style.Disabled = style.Clone();
                style.Disabled.BackImage = theme._toggleButtonDisabled;
                style.BackImage = theme._toggleButtonNormal;
                style.Hot = styleHot;
                style.Pressed = stylePressed;

                // Style: MenuDockPanel
                style = new Style();
                style.VerticalAlignment = Alignment.Spread;
                style.Padding = ZoomThick(1, 4, 0, 4);
                style.ChildSpacing = ZoomSize(0, 0);
                this[MenuStyles.DockPanel] = style;

                // Style: ItemInner
                // - MenuInner
                style = basicButtonElement.Clone();
                // Only the Hot state is given a toggle background. The normal state has no image
                // and there is no Pressed state.
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Spread;
                this[MenuStyles.ItemInner] = style;
                styleHot = style.Clone();
                styleHot.BackImage = theme._toggleButtonHot;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;
                style.Hot = styleHot;

                // Style: MenuItemImageCell
                style = new Style();
                // Hot and Pressed are cloned before _imageCell is set, so they have no background.
                // Disabled is cloned afterwards and keeps _imageCell, so only the normal and
                // disabled states show it.
                style.Padding = ZoomThick(4, 4, 3, 4);
                style.ImageAlignment = ImageAlignment.MiddleCenter;
                style.BackImageAlignment = ImageAlignment.MiddleCenter;
                style.BackImageScaling = ImageScaling.ResizeIfBigOnly;
                this[MenuStyles.ItemImageCell] = style;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                style.BackImage = theme._imageCell;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;
                style.Hot = styleHot;
                style.Pressed = stylePressed;

                // Style: ToggleButtonImageCell
                style = new Style();
                // Adds a fourth state, HotPressed, for a pressed toggle under the pointer. Hot,
                // Pressed, HotPressed and Disabled are all cloned before the base image is set, so
                // Hot has no background and Disabled shows the pressed-disabled image rather than
                // _imageCell.
                style.Padding = ZoomThick(4, 4, 3, 4);
                style.ImageAlignment = ImageAlignment.MiddleCenter;
                style.BackImageAlignment = ImageAlignment.MiddleCenter;
                style.BackImageScaling = ImageScaling.ResizeIfBigOnly;
                this[MenuStyles.ToggleButtonImageCell] = style;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                Style styleHotPressed = style.Clone();
                stylePressed.BackImage = theme._imageCellPressedImage;
                styleHotPressed.BackImage = theme._imageCellPressedHotImage;
                style.Disabled = style.Clone();
                style.BackImage = theme._imageCell;
                style.Disabled.BackImage = theme._imageCellPressedDisabledImage;
                style.Disabled.ForeBrush = disabledBrush;
                style.Hot = styleHot;
                style.Pressed = stylePressed;
                style.HotPressed = styleHotPressed;

                // Style: ToggleButtonNoImageCell
                style = new Style();
                // This is the same layout as ToggleButtonImageCell, but with the no-image pressed
                // backgrounds.
                style.Padding = ZoomThick(4, 4, 3, 4);
                style.ImageAlignment = ImageAlignment.MiddleCenter;
                style.BackImageAlignment = ImageAlignment.MiddleCenter;
                style.BackImageScaling = ImageScaling.ResizeIfBigOnly;
                this[MenuStyles.ToggleButtonNoImageCell] = style;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                styleHotPressed = style.Clone();
                stylePressed.BackImage = theme._imageCellPressedNoImage;
                styleHotPressed.BackImage = theme._imageCellPressedHotNoImage;
                style.Disabled = style.Clone();
                style.BackImage = theme._imageCell;
                style.Disabled.BackImage = theme._imageCellPressedDisabledNoImage;
                style.Disabled.ForeBrush = disabledBrush;
                style.Hot = styleHot;
                style.Pressed = stylePressed;
                style.HotPressed = styleHotPressed;

                // Style: ToggleButtonRtlNoImageCell
                style = new Style();
                // This repeats the no-image cell with the right-to-left pressed backgrounds. The
                // normal state still uses _imageCell.
                style.Padding = ZoomThick(4, 4, 3, 4);
                style.ImageAlignment = ImageAlignment.MiddleCenter;
                style.BackImageAlignment = ImageAlignment.MiddleCenter;
                style.BackImageScaling = ImageScaling.ResizeIfBigOnly;
                this[MenuStyles.ToggleButtonRtlNoImageCell] = style;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                styleHotPressed = style.Clone();
                stylePressed.BackImage = theme._imageCellPressedRtlNoImage;
                styleHotPressed.BackImage = theme._imageCellPressedRtlHotNoImage;
                style.Disabled = style.Clone();
                style.BackImage = theme._imageCell;
                style.Disabled.BackImage = theme._imageCellPressedRtlDisabledNoImage;
                style.Disabled.ForeBrush = disabledBrush;
                style.Hot = styleHot;
                style.Pressed = stylePressed;
                style.HotPressed = styleHotPressed;

                // Style: MenuImage
                style = new Style();
                style.ImageAlignment = ImageAlignment.MiddleCenter;
                this[MenuStyles.ItemImage] = style;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;

                // Style: MenuItemTextCell
                style = new Style();
                // The two-argument form gives 8 on the left and right and 0 on the top and bottom.
                // Mnemonics are turned on explicitly because this style is not cloned from
                // basicButtonElement.
                style.HorizontalAlignment = Alignment.Near;
                style.VerticalAlignment = Alignment.Center;
                style.Padding = ZoomThick(8, 0);
                style.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.Show;
                style.WordWrap = false;
                this[MenuStyles.ItemTextCell] = style;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;

                // Style: MenuItemArrowCell
                style = new Style();
                style.HorizontalAlignment = Alignment.Near;
                style.VerticalAlignment = Alignment.Center;
                style.Padding = ZoomThick(4, 0, 8, 0);
                this[MenuStyles.ItemArrowCell] = style;

                // Style: MenuArrowElement
                style = new Style();
                // Disabled is cloned before the normal arrow is set, so it shows only the disabled
                // submenu arrow.
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[MenuStyles.ArrowElement] = style;
                style.Disabled = style.Clone();
                style.Disabled.BackImage = theme._subMenuArrowDisabled;
                style.BackImage = theme._subMenuArrowNormal;

                // Style: MenuSeparator
                style = new Style();
                // Uses the scaled bitmap built at the top of this method when the scale factor is
                // not 1. Otherwise it falls back to the theme's shared image at its original size.
                style.BackImage = _scaledBoxImage ?? theme._menuSeparator;
                this[MenuStyles.ItemSeparator] = style;

                // Style: MenuSplitDockPanel
                style = new Style();
                style.VerticalAlignment = Alignment.Spread;
                style.ChildSpacing = ZoomSize(0, 0);
                this[MenuStyles.SplitDockPanel] = style;

                // Style: MenuSplitButtonForVS2007
                style = basicButtonElement.Clone();
                // The normal state has no image, and only Hot and Pressed show the split button
                // backgrounds. Disabled changes just the text brush.
                style.HorizontalAlignment = Alignment.Near;
                style.VerticalAlignment = Alignment.Spread;
                style.Padding = ZoomThick(1, 4, 2, 4);
                this[MenuStyles.SplitButton] = style;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;
                styleHot.BackImage = theme._splitButtonHot;
                stylePressed.BackImage = theme._splitButtonPressed;
                style.Hot = styleHot;
                style.Pressed = stylePressed;

                // Style: MenuSplitDropDownForVS2007
                style = new Style();
                // Same state layout as the split button, with the split drop-down images and a
                // padding of 3, 4, 5, 4.
                style.HorizontalAlignment = Alignment.Near;
                style.VerticalAlignment = Alignment.Center;
                style.Padding = ZoomThick(3, 4, 5, 4);
                this[MenuStyles.SplitDropDown] = style;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;
                styleHot.BackImage = theme._splitDropDownHot;
                stylePressed.BackImage = theme._splitDropDownPressed;
                style.Hot = styleHot;
                style.Pressed = stylePressed;

                // Style: MenuSplitOuterForVS2007
                style = new Style();
                // The hot background is the LightHot outer image. Disabled is cloned before the
                // normal outer image is set.
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Spread;
                this[MenuStyles.SplitOuter] = style;
                styleHot = style.Clone();
                styleHot.BackImage = theme._splitOuterHot;
                style.Disabled = style.Clone();
                style.Disabled.BackImage = theme._splitOuterDisabled;
                style.BackImage = theme._splitOuterNormal;
                style.Hot = styleHot;

                // Style: ItemMenuSplitButtonForVS2007
                style = basicButtonElement.Clone();
                // The menu-item split variants have only a Hot state with an image, and no Pressed
                // state.
                style.HorizontalAlignment = Alignment.Near;
                style.VerticalAlignment = Alignment.Spread;
                this[MenuStyles.ItemSplitButton] = style;
                styleHot = style.Clone();
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;
                styleHot.BackImage = theme._splitButtonHot;
                style.Hot = styleHot;

                // Style: ItemMenuSplitDropDownForVS2007
                style = basicButtonElement.Clone();
                style.HorizontalAlignment = Alignment.Near;
                style.VerticalAlignment = Alignment.Center;
                style.Padding = ZoomThick(6, 0, 8, 0);
                this[MenuStyles.ItemSplitDropDown] = style;
                styleHot = style.Clone();
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;
                styleHot.BackImage = theme._splitDropDownHot;
                style.Hot = styleHot;

                // Style: ItemMenuSplitOuterForVS2007
                style = new Style();
                // Hot is cloned from the bare base and given the HotMenu outer image. There is no
                // normal or disabled image.
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Spread;
                this[MenuStyles.ItemSplitOuter] = style;
                style.Hot = style.Clone();
                style.Hot.BackImage = theme._splitOuterHotMenu;

                // Style: MenuPane
                style = new Style();
                style.HorizontalAlignment = Alignment.Spread;
                this[MenuStyles.Pane] = style;

                // Style: ScrollableStackV
                style = new Style();
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Near;
                this[MenuStyles.ScrollableStackV] = style;

                // Style: StackScrollButton
                style = new Style();
                // Pressed reuses the image just assigned to Hot, and no Disabled state is created.
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Center;
                this[MenuStyles.StackScrollButton] = style;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                style.BackImage = theme._stackScrollButtonNormal;
                styleHot.BackImage = theme._stackScrollButtonHot;
                stylePressed.BackImage = styleHot.BackImage;
                style.Hot = styleHot;
                style.Pressed = stylePressed;

                // Style: StackScrollArrowVPrev
                style = new Style();
                style.BackImage = theme._scrollArrowVNear;
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[MenuStyles.StackScrollArrowVPrev] = style;
                // Style: StackScrollArrowVNext
                style = new Style();
                // StackScrollArrowVNext gets a 1-unit top margin that the Prev arrow does not
                // have.
                style.Margins = ZoomThick(0, 1, 0, 0);
                style.BackImage = theme._scrollArrowVFar;
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[MenuStyles.StackScrollArrowVNext] = style;

                // Style: MenuGripPanel1
                style = new Style();
                // The menu grip panels use smaller top padding than the combo box ones: 2 and 1
                // instead of 4 and 2.
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Near;
                style.Padding = ZoomThick(0, 2, 0, 0);
                style.BackImage = theme._gripPanelBottom;
                style.Cursor = Cursors.SizeNS;
                this[MenuStyles.MenuGripPanel] = style;

                // Style: MenuGriptopPanel
                style = new Style();
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Near;
                style.Padding = ZoomThick(0, 1, 0, 0);
                style.BackImage = theme._gripPanelTop;
                style.Cursor = Cursors.SizeNS;
                this[MenuStyles.MenuGripTopPanel] = style;

                // Style: MenuGripHandle
                style = new Style();
                style.BackImage = theme._gripHandle;
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[MenuStyles.MenuGripHandle] = style;

                // Navigator
                style = new Style();
                // Built in full before being stored. Hot, Pressed and Disabled take the Single
                // toolbar images, and the base takes the Single normal image. ButtonCenter,
                // ButtonLeft and ButtonRight are then derived by cloning the previous style and
                // swapping the four images for Middle, First and Last in turn.
                style.Padding = ZoomThick(4);
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Center;
                styleHot = style.Clone();
                styleHot.BackImage = theme._toolBarButtonSingleHot;
                stylePressed = style.Clone();
                stylePressed.BackImage = theme._toolBarButtonSinglePressed;
                style.Disabled = style.Clone();
                style.Disabled.ForeBrush = disabledBrush;
                style.Disabled.BackImage = theme._toolBarButtonSingleDisabled;
                style.BackImage = theme._toolBarButtonSingleNormal;
                style.Hot = styleHot;
                style.Pressed = stylePressed;
                this[NavigatorStyles.Button] = style;

                // Hot, Pressed and Disabled are reached through the clone, so these assignments go
                // to whatever state styles Clone gave it. Padding and alignment carry over from
                // Button.
                style = style.Clone();
                style.BackImage = theme._toolBarButtonMiddleNormal;
                style.Disabled.BackImage = theme._toolBarButtonMiddleDisabled;
                style.Hot.BackImage = theme._toolBarButtonMiddleHot;
                style.Pressed.BackImage = theme._toolBarButtonMiddlePressed;
                this[NavigatorStyles.ButtonCenter] = style;

                style = style.Clone();
                style.BackImage = theme._toolBarButtonFirstNormal;
                style.Disabled.BackImage = theme._toolBarButtonFirstDisabled;
                style.Hot.BackImage = theme._toolBarButtonFirstHot;
                style.Pressed.BackImage = theme._toolBarButtonFirstPressed;
                this[NavigatorStyles.ButtonLeft] = style;

                style = style.Clone();
                style.BackImage = theme._toolBarButtonLastNormal;
                style.Disabled.BackImage = theme._toolBarButtonLastDisabled;
                style.Hot.BackImage = theme._toolBarButtonLastHot;
                style.Pressed.BackImage = theme._toolBarButtonLastPressed;
                this[NavigatorStyles.ButtonRight] = style;

                // NavigatorPanel
                style = new Style();
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Near;
                this[NavigatorStyles.Navigator] = style;

                // NavigatorCenterPanel
                style = new Style();
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Center;
                this[NavigatorStyles.CenterPanel] = style;

                // ScrollBar:
                style = new Style();
                // Each arrow gets its Disabled clone before the normal image is set, so the
                // disabled state shows only the disabled arrow. ArrowRight and ArrowDown below add
                // a 1-unit shift in both BackImagePadding and Padding, on the left and on the top
                // respectively.
                style.BackImageAlignment = ImageAlignment.MiddleCenter;
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[ScrollBarStyles.ArrowLeft] = style;
                style.Disabled = style.Clone();
                style.Disabled.BackImage = theme._scrollArrowHUpLeftDisabled;
                style.BackImage = theme._scrollArrowHUpLeftNormal;

                style = new Style();
                style.BackImageAlignment = ImageAlignment.MiddleCenter;
                style.BackImageScaling = ImageScaling.ResizeAlways;
                style.BackImagePadding = ZoomThick(1, 0, 0, 0);
                style.Padding = ZoomThick(1, 0, 0, 0);
                this[ScrollBarStyles.ArrowRight] = style;
                style.Disabled = style.Clone();
                style.Disabled.BackImage = theme._scrollArrowHDownRightDisabled;
                style.BackImage = theme._scrollArrowHDownRightNormal;

                style = new Style();
                style.BackImageAlignment = ImageAlignment.MiddleCenter;
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[ScrollBarStyles.ArrowUp] = style;
                style.Disabled = style.Clone();
                style.Disabled.BackImage = theme._scrollArrowVUpLeftDisabled;
                style.BackImage = theme._scrollArrowVUpLeftNormal;

                style = new Style();
                style.BackImageAlignment = ImageAlignment.MiddleCenter;
                style.BackImageScaling = ImageScaling.ResizeAlways;
                style.BackImagePadding = ZoomThick(0, 1, 0, 0);
                style.Padding = ZoomThick(0, 1, 0, 0);
                this[ScrollBarStyles.ArrowDown] = style;
                style.Disabled = style.Clone();
                style.Disabled.BackImage = theme._scrollArrowVDownRightDisabled;
                style.BackImage = theme._scrollArrowVDownRightNormal;

                // All three states are cloned from the bare centred style and each gets its own
                // image. The base uses the Normal button image, and Hot uses the Hot lookup, not
                // ScrollBarHot.
                style = new Style();
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Center;
                this[ScrollBarStyles.HScrollButton] = style;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                Style styleDisabled = style.Clone();
                style.BackImage = theme._scrollButtonHNormal;
                styleHot.BackImage = theme._hScrollButtonHot;
                stylePressed.BackImage = theme._hScrollButtonPressed;
                styleDisabled.BackImage = theme._hScrollButtonDisabled;
                style.Hot = styleHot;
                style.Pressed = stylePressed;
                style.Disabled = styleDisabled;

                style = new Style();
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Center;
                this[ScrollBarStyles.VScrollButton] = style;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                styleDisabled = style.Clone();
                style.BackImage = theme._scrollButtonVNormal;
                styleHot.BackImage = theme._vScrollButtonHot;
                stylePressed.BackImage = theme._vScrollButtonPressed;
                styleDisabled.BackImage = theme._vScrollButtonDisabled;
                style.Hot = styleHot;
                style.Pressed = stylePressed;
                style.Disabled = styleDisabled;

                // Only a Pressed state exists. It is cloned before the normal track image is set
                // and receives the pressed track image.
                style = new Style();
                this[ScrollBarStyles.HScrollPage] = style;
                style.Pressed = style.Clone();
                style.Pressed.BackImage = theme._hScrollPagePressed;
                style.BackImage = theme._hScrollPageNormal;

                style = new Style();
                this[ScrollBarStyles.VScrollPage] = style;
                style.Pressed = style.Clone();
                style.Pressed.BackImage = theme._vScrollPagePressed;
                style.BackImage = theme._vScrollPageNormal;

                // The thumbs follow the same order: every state is cloned first, then each gets
                // its own image, so no state inherits the normal thumb.
                style = new Style();
                style.ImageAlignment = ImageAlignment.MiddleCenter;
                this[ScrollBarStyles.HScrollThumb] = style;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                style.Disabled = style.Clone();
                style.BackImage = theme._scrollThumbHNormal;
                styleHot.BackImage = theme._hScrollThumbHot;
                stylePressed.BackImage = theme._hScrollThumbPressed;
                style.Disabled.BackImage = theme._hScrollThumbDisabled;
                style.Hot = styleHot;
                style.Pressed = stylePressed;

                style = new Style();
                style.ImageAlignment = ImageAlignment.MiddleCenter;
                style.BackImageAllowFlip = false; // flipping causes artifacts for images with alpha on certain scaling factors
                this[ScrollBarStyles.VScrollThumb] = style;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                style.Disabled = style.Clone();
                style.BackImage = theme._scrollThumbVNormal;
                styleHot.BackImage = theme._vScrollThumbHot;
                stylePressed.BackImage = theme._vScrollThumbPressed;
                style.Disabled.BackImage = theme._vScrollThumbDisabled;
                style.Hot = styleHot;
                style.Pressed = stylePressed;

                // Calendar	
                Style basicCalendarDayStyle = new Style() {
                    Padding = ZoomThick(0, 2, 4, 2), HorizontalAlignment = Alignment.Far, VerticalAlignment = Alignment.Center, WordWrap = false };
                // basicCalendarDayStyle, declared above, right-aligns day numbers with 4 units of
                // right padding and no wrapping. basicMonthYearButtonStyle spreads its content and
                // is the base of the three day-cell styles below.
                Style basicMonthYearButtonStyle = new Style();
                basicMonthYearButtonStyle.HorizontalAlignment = Alignment.Spread;
                basicMonthYearButtonStyle.VerticalAlignment = Alignment.Spread;
                // Days of the shown month keep the default text brush, and their Hot state turns
                // to _HotBrush.
                style = basicCalendarDayStyle.Clone();
                this[CalendarStyles.Day] = style;
                style.Hot = style.Clone();
                style.Hot.ForeBrush = _HotBrush;
                style = basicCalendarDayStyle.Clone();
                this[CalendarStyles.DayTrail] = style;
                // Hot is cloned before the base turns gray, so hovering shows the light trail
                // brush while the normal state uses the theme's disabled brush.
                style.Hot = style.Clone();
                style.Hot.ForeBrush = _TrailHotBrush;
                style.ForeBrush = disabledBrush; // Colors.Gray;
                // Hot is cloned after the today image is set, so it keeps that image and only
                // changes the text brush to _HotBrush.
                style = basicCalendarDayStyle.Clone();
                style.BackImage = theme._dayCellToday;
                this[CalendarStyles.DayToday] = style;
                style.Hot = style.Clone();
                style.Hot.ForeBrush = _HotBrush; // Colors.Blue
                // A plain day cell has no normal background and shows _dayCellHot only while
                // hovered.
                style = basicMonthYearButtonStyle.Clone();
                this[CalendarStyles.DayCell] = style;
                style.Hot = style.Clone();
                style.Hot.BackImage = theme._dayCellHot;
                style = basicMonthYearButtonStyle.Clone();
                this[CalendarStyles.DayCellFocused] = style;
                // Hot is cloned before the focused image and defaultInner are set, so the hot
                // state shows the hot-selected image with no fore brush of its own.
                // DayCellSelected below follows the same order.
                style.Hot = style.Clone();
                style.Hot.BackImage = theme._dayCellHotSelected;
                style.BackImage = theme._dayCellFocused;
                style.ForeBrush = defaultInner;
                style = basicMonthYearButtonStyle.Clone();
                this[CalendarStyles.DayCellSelected] = style;
                style.Hot = style.Clone();
                style.Hot.BackImage = theme._dayCellHotSelected;
                style.BackImage = theme._dayCellSelected;
                style.ForeBrush = defaultInner;
                style = new Style();
                // Only System and Windows7 get a bottom margin of 3. The two-argument padding
                // gives 0 on the left and right and 3 on the top and bottom.
                if (!theme.IsOfficeStyle) {
                    style.Margins = ZoomThick(0, 0, 0, 3);
                }
                style.Padding = ZoomThick(0, 3);
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Far;
                style.BackImage = theme._calendarHeader;
                style.BackImageScaling = ImageScaling.ResizeAndFlipHorizontally;
                style.ChildSpacing = ZoomSize(6, 0);
                this[CalendarStyles.Header] = style;

                // Day Header
                style = new Style();
                style.Padding = ZoomThick(4, 1);
                style.HorizontalAlignment = Alignment.Far;
                style.VerticalAlignment = Alignment.Center;
                // A zoomed bottom border of 1 in light gray separates the weekday names from the
                // days.
                style.Border = ZoomThick(0, 0, 0, 1);
                style.BorderBrush = Brushes.LightGray;
                this[CalendarStyles.DayHeader] = style;

                style = new Style();
                style.HorizontalAlignment = Alignment.Center;
                this[CalendarStyles.MonthCaption] = style;

                style = new Style();
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[CalendarStyles.PrevMonth] = style;
                // Hot is cloned before either image is set, so each state gets only its own button
                // image. The other three navigation buttons repeat this pattern.
                style.Hot = style.Clone();
                style.BackImage = theme._monthButtonPrev;
                style.Hot.BackImage = theme._monthButtonPrevHot;

                style = new Style();
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[CalendarStyles.NextMonth] = style;
                style.Hot = style.Clone();
                style.BackImage = theme._monthButtonNext;
                style.Hot.BackImage = theme._monthButtonNextHot;

                style = new Style();
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[CalendarStyles.PrevYear] = style;
                style.Hot = style.Clone();
                style.BackImage = theme._yearButtonPrev;
                style.Hot.BackImage = theme._yearButtonPrevHot;

                style = new Style();
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[CalendarStyles.NextYear] = style;
                style.Hot = style.Clone();
                style.BackImage = theme._yearButtonNext;
                style.Hot.BackImage = theme._yearButtonNextHot;

                style = new Style();
                // A zoomed top border of 1 in light gray separates the bottom cell from the day
                // grid.
                style.Border = ZoomThick(0, 1, 0, 0);
                style.BorderBrush = Brushes.LightGray;
                style.Padding = ZoomThick(0, 3, 0, 0);
                style.HorizontalAlignment = Alignment.Center;
                this[CalendarStyles.BottomCell] = style;

                style = new Style();
                style.VerticalAlignment = Alignment.Center;
                style.ChildSpacing = ZoomSize(6, 0);
                this[CalendarStyles.TodayDemo] = style;

                style = new Style();
                style.Padding = ZoomThick(2);
                // Office styles force black text. System and Windows7 take WindowText, copied
                // through ToArgb, so that value is fixed when UpdateStyles runs, unlike the theme
                // brushes, which are fixed when the theme is built.
                if (theme.IsOfficeStyle) {
                    style.ForeColor = Color.Black;
                }
                else {
                    style.ForeColor = Color.FromArgb(SystemColors.WindowText.ToArgb());
                }
                this[CalendarStyles.PaneGrid] = style;

                // TrackBar:
                style = new Style();
                // MinusButton takes the Prev slider images and PlusButton the Next ones. Each
                // state is cloned before the normal image is set, so no state inherits it.
                style.Margins = ZoomThick(1);
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[TrackBarStyles.MinusButton] = style;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                style.Disabled = style.Clone();
                style.BackImage = theme._sliderButtonPrevNormal;
                style.Disabled.BackImage = theme._sliderButtonPrevDisabled;
                styleHot.BackImage = theme._sliderButtonPrevHot;
                stylePressed.BackImage = theme._sliderButtonPrevPressed;
                style.Hot = styleHot;
                style.Pressed = stylePressed;

                style = new Style();
                style.Margins = ZoomThick(1);
                style.BackImageScaling = ImageScaling.ResizeAlways;
                this[TrackBarStyles.PlusButton] = style;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                style.Disabled = style.Clone();
                style.BackImage = theme._sliderButtonNextNormal;
                style.Disabled.BackImage = theme._sliderButtonNextDisabled;
                styleHot.BackImage = theme._sliderButtonNextHot;
                stylePressed.BackImage = theme._sliderButtonNextPressed;
                style.Hot = styleHot;
                style.Pressed = stylePressed;

                // HorizontalBar
                style = new Style();
                // A horizontal bar has 3 units of top padding and 2 on each other side, and a
                // vertical bar mirrors this with 3 on the left.
                style.HorizontalAlignment = Alignment.Spread;
                style.VerticalAlignment = Alignment.Center;
                style.Padding = ZoomThick(2, 3, 2, 2);
                this[TrackBarStyles.HorizontalBar] = style;

                style = new Style();
                style.VerticalAlignment = Alignment.Spread;
                this[TrackBarStyles.HorizontalDockPanel] = style;

                // HorizontalSlider
                style = new Style();
                style.BackImage = theme._sliderHTrack;
                // The horizontal track may flip both ways, while the vertical track below flips
                // only vertically.
                style.BackImageScaling = ImageScaling.ResizeAndFlipBoth;
                style.VerticalAlignment = Alignment.Center;
                style.HorizontalAlignment = Alignment.Near;
                this[TrackBarStyles.HorizontalSlider] = style;

                // HorizontalThumb
                style = new Style();
                // Hot and Pressed are cloned before the normal image is set, and no Disabled state
                // exists. Storing the style after its states are attached gives the same result as
                // storing it earlier, since the array holds the same object.
                style.BackImageAlignment = ImageAlignment.MiddleCenter;
                style.BackImageScaling = ImageScaling.ResizeAlways;
                styleHot = style.Clone();
                stylePressed = style.Clone();
                style.BackImage = theme._sliderHThumbBottomRightNormal;
                styleHot.BackImage = theme._sliderHThumbBottomRightHot;
                stylePressed.BackImage = theme._sliderHThumbBottomRightPressed;
                style.Hot = styleHot;
                style.Pressed = stylePressed;
                this[TrackBarStyles.HorizontalThumb] = style;

                // VerticalBar
                style = new Style();
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Spread;
                style.Padding = ZoomThick(3, 2, 2, 2);
                this[TrackBarStyles.VerticalBar] = style;

                style = new Style();
                style.HorizontalAlignment = Alignment.Spread;
                this[TrackBarStyles.VerticalDockPanel] = style;

                // VerticalSlider
                style = new Style();
                style.BackImage = theme._sliderVTrack;
                style.BackImageScaling = ImageScaling.ResizeAndFlipVertically;
                style.HorizontalAlignment = Alignment.Center;
                style.VerticalAlignment = Alignment.Near;
                this[TrackBarStyles.VerticalSlider] = style;

                // VerticalThumb
                style = new Style();
                style.BackImageAlignment = ImageAlignment.MiddleCenter;
                style.BackImageScaling = ImageScaling.ResizeAlways;
                // Here the normal image is set before cloning, so Hot and Pressed start with it
                // and then overwrite it. The result matches the horizontal thumb's.
                style.BackImage = theme._sliderVThumbBottomRightNormal;
                styleHot = style.Clone();
                styleHot.BackImage = theme._sliderVThumbBottomRightHot;
                stylePressed = style.Clone();
                stylePressed.BackImage = theme._sliderVThumbBottomRightPressed;
                style.Hot = styleHot;
                style.Pressed = stylePressed;
                this[TrackBarStyles.VerticalThumb] = style;
            }
        }

        #endregion
    }
}
