/*
 * Edits a time of day in a single-line text box with optional up and down spin buttons.
 * SetTimeFormat parses the format into an ordered list of TimeField segments (hour, minute,
 * second, AM/PM, separator, literal text), and all of them share one TimeInfo that holds the
 * working hour, minute and second plus its empty and changed flags. Keys, the mouse wheel and spin
 * clicks go to the current field, which edits a private copy and writes it back to TimeInfo
 * through Update. SetTextBoxState then rebuilds the text from every field and highlights the
 * current one. ChangeValue copies the working TimeInfo into _dataValue on Enter or validation, and
 * Escape reloads TimeInfo from _dataValue. _textChangeMode tells the element's own text updates
 * apart from text that arrives any other way.
 */
using System;
using System.Text;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using System.ComponentModel;
using System.Collections.Generic;
using System.Collections.Specialized;

using C1.Framework;

namespace C1.Win.C1InputPanel
{
	internal class XInputTimePicker : XInputElement
	{
		#region Private fields

		/// <summary>
		/// The bordered box that holds the text box and the spin panel; its Height and Width serve
		/// as the element's size, and AutoHeight or AutoWidth is reported as -1.
		/// </summary>
		private DockPanel _upDownElem;
		private InputTextBoxElement _textBoxElem;
		private DockPanel _spinPanelElem;
		private InputRepeatButtonElement _spinUpButtonElem;
		private InputRepeatButtonElement _spinDownButtonElem;
		private RowPanel _spinUpElem;
		private RowPanel _spinDownElem;
		private HorizontalAlignment _textAlign;
		/// <summary>
		/// The committed time, kept apart from the working copy in _timeInfo; Escape and the Value
		/// and ValueIsNull setters reload _timeInfo from it, and ChangeValue writes it back after a
		/// commit.
		/// </summary>
		private DateTime _dataValue;
		/// <summary>
		/// The working copy being edited; SetTimeFormat hands this same instance to every field in
		/// _formatFieldsList, so an Update by one field is seen by all the others when the text is
		/// rebuilt.
		/// </summary>
		private TimeInfo _timeInfo;
		/// <summary>
		/// Holds a mode other than Unknown only while SetTextBoxState assigns the text, so
		/// textBox_TextChanged can tell the element's own updates from text that arrived any other
		/// way.
		/// </summary>
		private DateTimeTextChangeMode _textChangeMode;
		/// <summary>
		/// The field that owns the highlighted part of the text and receives key presses; it is
		/// null when no field is selected, and _currentFieldIndex is then -1.
		/// </summary>
		private TimeField _currentField;
		private string _format = String.Empty;
		/// <summary>
		/// Kept in the order the tokens appear in the resolved format; the text box text is the
		/// concatenation of each field's GetText output in this order.
		/// </summary>
		private List<TimeField> _formatFieldsList = new List<TimeField>();
		private int _currentFieldIndex = -1;

		#endregion

		#region UI initialization

		internal XInputTimePicker(InputTimePicker inputTimePicker)
			: base(inputTimePicker)
		{
			_dataValue = InputUtil.TimeAsDateTime;
			_timeInfo = new TimeInfo();
		}

		protected override void Initialize()
		{
			base.Initialize();

			_upDownElem = new HitTestableDockPanel(this);
			_textBoxElem = new InputTextBoxElement(this);
			_spinPanelElem = new DockPanel();
			_spinUpButtonElem = new InputRepeatButtonElement();
			_spinUpButtonElem.Click += new EventHandler(spinUpButtonElem_Click);
			// Both buttons get the same Delay and Interval, so the SpinButtonPressDelay and
			// SpinButtonPressInterval getters, which read only the up button, describe both.
			_spinUpButtonElem.Delay = 500;
			_spinUpButtonElem.Interval = 150;
			_spinDownButtonElem = new InputRepeatButtonElement();
			_spinDownButtonElem.Click += new EventHandler(spinDownButtonElem_Click);
			_spinDownButtonElem.Delay = 500;
			_spinDownButtonElem.Interval = 150;
			_spinUpElem = new RowPanel();
			_spinDownElem = new RowPanel();

			// The up button docks at the top and the down button at the bottom of the spin panel;
			// the spin panel docks right of the text box, which fills the rest of the box.
			_spinPanelElem.AddChild(_spinUpButtonElem, DockStyle.Top);
			_spinPanelElem.AddChild(_spinDownButtonElem, DockStyle.Bottom);
			_spinUpButtonElem.Children.Add(_spinUpElem);
			_spinDownButtonElem.Children.Add(_spinDownElem);

			_upDownElem.AddChild(_spinPanelElem, DockStyle.Right);
			_upDownElem.AddChild(_textBoxElem, DockStyle.Fill);
			this.Children.Add(_upDownElem);

			TextBox tb = _textBoxElem.TextBox;
			// The text box is single-line and has no tab stop of its own; this element handles
			// every event it raises, so field selection and the component's events stay in step.
			tb.AcceptsTab = false;
			tb.TabStop = false;
			tb.AcceptsReturn = false;
			tb.Multiline = false;
			tb.Click += new EventHandler(textBox_Click);
			tb.DoubleClick += new EventHandler(textBox_DoubleClick);
			tb.TextChanged += new EventHandler(textBox_TextChanged);
			tb.GotFocus += new EventHandler(textBox_GotFocus);
			tb.LostFocus += new EventHandler(textBox_LostFocus);
			tb.KeyDown += new KeyEventHandler(textBox_KeyDown);
			tb.KeyUp += new KeyEventHandler(textBox_KeyUp);
			tb.KeyPress += new KeyPressEventHandler(textBox_KeyPress);
			tb.MouseDown += new MouseEventHandler(textBox_MouseDown);
			tb.MouseMove += new MouseEventHandler(textBox_MouseMove);
			tb.MouseUp += new MouseEventHandler(textBox_MouseUp);
		}

		protected override Control HostedControl
		{
			get { return _textBoxElem.TextBox; }
		}

		#endregion

		#region Public properties

		internal DateTime Value
		{
			// The date comes from TimeBase and the time of day from the working copy, so reading
			// Value while editing includes changes that are not yet committed.
			get { return TimeBase.Add(InnerValue); }
			set
			{
				// The current field is left without committing its typed digits, so a pending edit
				// cannot overwrite the value being assigned.
				FocusOutField(false);
				DateTime timeBase = new DateTime(1, 1, 1, 0, 0, 0, 0);
				// Only the time of day is kept, on the first day of year 1; for example, 15:30:45
				// on any day is stored as 15:30:45 with that fixed date.
				value = timeBase.Add(value.TimeOfDay);
				ValueIsEmpty = false;
				_dataValue = value;
				// Clears any uncommitted change and redraws the text from the new value.
				FocusOutTextModeSetTimeValue();
			}
		}

		internal TimeSpan InnerValue
		{
			get
			{
				// Update(false) pushes digits the field has taken but not yet flushed into
				// _timeInfo and leaves the field in edit mode, so the returned span matches what
				// the user sees.
				if (_currentField != null)
				{
					_currentField.Update(false);
				}
				// An empty working copy returns DateTime.MinValue, whose TimeOfDay is zero.
				return _timeInfo.GetTime().TimeOfDay;
			}
		}

		internal bool ValueIsNull
		{
			get 
			{
				// While the control neither has focus nor is validating, only the committed
				// emptiness counts; during editing or validation the working copy's state is
				// reported.
				if (!InValidating && !HasFocus)
				{
					return ValueIsEmpty;
				}

				return _timeInfo.IsEmpty;
			}
			set
			{
				FocusOutField(false);
				// When an empty value becomes non-empty, the stored time is reset to
				// InputUtil.TimeAsDateTime so the earlier value does not reappear.
				if (ValueIsEmpty && !value)
				{
					_dataValue = InputUtil.TimeAsDateTime;
				}
				ValueIsEmpty = value;
				FocusOutTextModeSetTimeValue();
			}
		}

		internal string Format
		{
			get
			{
				return _format;
			}
			set
			{
				// Null is stored as an empty string, which SetTimeFormat resolves to the culture's
				// short time pattern.
				if (value == null)
				{
					value = String.Empty;
				}
				if (value != _format)
				{
					_format = value;

					// While the component is initializing the fields are not rebuilt, but the
					// format changed event is still raised.
					if (!InputComponent.Initializing)
					{
						SetTimeFormat();
					}

					InputTimePicker.RaiseFormatChanged();
				}
			}
		}
		
		internal bool ShowSpinButtons
		{
			get { return _spinPanelElem.Visible; }
			set
			{
				if (_spinPanelElem.Visible != value)
				{
					// The theme is reapplied because ApplyTheme picks a different text box style
					// with and without the spin panel, and ApplyStyleSet styles the spin elements
					// only when they are visible.
					_spinPanelElem.Visible = value;
					ReapplyTheme();
				}
			}
		}

		internal int SpinButtonPressDelay
		{
			get { return _spinUpButtonElem.Delay; }
			set
			{
				_spinUpButtonElem.Delay = value;
				_spinDownButtonElem.Delay = value;
			}
		}

		internal int SpinButtonPressInterval
		{
			get { return _spinUpButtonElem.Interval; }
			set
			{
				_spinUpButtonElem.Interval = value;
				_spinDownButtonElem.Interval = value;
			}
		}

		internal HorizontalAlignment TextAlign
		{
			get { return _textAlign; }
			set
			{
				if (_textAlign != value)
				{
					_textAlign = value;
					ReapplyTheme();
				}
			}
		}
		
		internal DateTimeFormatInfo TimeFormat
		{
			get
			{
				return _timeInfo.DTFormat;
			}
		}

		internal TextBox TextBoxControl
		{
			get { return _textBoxElem.TextBox; }
		}

		internal bool ReadOnly
		{
			get { return _textBoxElem.ReadOnly; }
			set
			{
				// Read-only also disables the spin buttons; the getter reports only the text box
				// state.
				_spinPanelElem.Enabled = !value;
				_textBoxElem.ReadOnly = value;
			}
		}

		internal string CueBanner
		{
			get { return _textBoxElem.CueBanner; }
			set { _textBoxElem.CueBanner = value; }
		}

		#endregion

		#region Element properties

		internal override int ElementHeight
		{
			// -1 tells the caller that the box sizes itself; otherwise its fixed height is
			// reported.
			get { return _upDownElem.AutoHeight ? -1 : _upDownElem.Height; }
			set { _upDownElem.Height = value; }
		}

		internal override int ElementWidth
		{
			get { return _upDownElem.AutoWidth ? -1 : _upDownElem.Width; }
			set { _upDownElem.Width = value; }
		}

		internal override Element ContentElement
		{
			get { return _upDownElem; }
		}

		#endregion

		#region UI update

		protected override bool UpdateStyle(DynamicStyle ds, Element te)
		{
			// Returns true for each style name this element draws and false for any other name.
			InputStyle inputStyle = ((XStyleSet)ds.Owner).InputStyle;
			StyleColorSet colors = inputStyle.ColorSet;

			switch (ds.Name)
			{
				case "BoxElement":
					ds.Border = new Thickness(1, 1, 1, 1);
					if (!IsEnabled)
					{
						ds.BorderBrush = colors.GetBrush(StyleColor.BoxDisabledBorder);
						ds.BackBrushProvider = colors.GetBrushProvider(StyleColor.BoxDisabledBackground);
					}
					else if (_upDownElem.IsHot || HasFocus)
					{
						// The box keeps the hot border while hovered or focused, so focus keeps it
						// highlighted after the mouse leaves.
						ds.BorderBrush = colors.GetBrush(StyleColor.BoxHotBorder);
						ds.BackBrushProvider = colors.GetBrushProvider(StyleColor.BoxBackground);
					}
					else
					{
						ds.BorderBrush = colors.GetBrush(StyleColor.BoxBorder);
						ds.BackBrushProvider = colors.GetBrushProvider(StyleColor.BoxBackground);
					}
					return true;

				case "UpDownTextBox":
					if (!IsEnabled)
					{
						ds.ForeColor = colors[StyleColor.BoxDisabledText];
						ds.BackBrushProvider = colors.GetBrushProvider(StyleColor.BoxDisabledBackground);
					}
					else
					{
						ds.ForeColor = InputComponent.Style.GetForeColor(colors[StyleColor.BoxText]);
						ds.BackBrushProvider = colors.GetBrushProvider(StyleColor.BoxBackground);
					}
					return true;

				case "SpinPanel":
					if (_spinPanelElem.IsEnabled && _spinPanelElem.IsHot)
					{
						ds.BackBrushProvider = colors.GetBrushProvider(StyleColor.BoxHotBorder);
					}
					return true;

				case "SpinUpButton":
					if (!_spinUpButtonElem.IsEnabled)
					{
						ds.BackBrushProvider = colors.GetBrushProvider(StyleColor.BoxDisabledBackground);
					}
					else if (_spinUpButtonElem.IsPressed)
					{
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonPressed);
					}
					else if (_spinUpButtonElem.IsHot)
					{
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonHot);
					}
					else
					{
						ds.BackBrushProvider = colors.GetBrushProvider(StyleColor.BoxBackground);
					}
					return true;

				case "SpinDownButton":
					if (!_spinDownButtonElem.IsEnabled)
					{
						ds.BackBrushProvider = colors.GetBrushProvider(StyleColor.BoxDisabledBackground);
					}
					else if (_spinDownButtonElem.IsPressed)
					{
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonPressed);
					}
					else if (_spinDownButtonElem.IsHot)
					{
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonHot);
					}
					else
					{
						ds.BackBrushProvider = colors.GetBrushProvider(StyleColor.BoxBackground);
					}
					return true;

				case "SpinUpArrow":
					// The arrow colour follows the button state in this order: disabled, pressed,
					// hot, then normal.
					ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.SmallArrowUp,
						colors[!_spinUpButtonElem.IsEnabled
							? StyleColor.ButtonDisabled
							: _spinUpButtonElem.IsPressed
								? StyleColor.ButtonPressed
								: _spinUpButtonElem.IsHot
									? StyleColor.ButtonHot
									: StyleColor.ButtonNormal], false);
					return true;

				case "SpinDownArrow":
					ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.SmallArrowDown,
						colors[!_spinDownButtonElem.IsEnabled
							? StyleColor.ButtonDisabled
							: _spinDownButtonElem.IsPressed
								? StyleColor.ButtonPressed
								: _spinDownButtonElem.IsHot
									? StyleColor.ButtonHot
									: StyleColor.ButtonNormal], false);
					return true;
			}
			
			return false;
		}

		internal override void ApplyStyleSet(XStyleSet xss)
		{
			UpdateHW();
			InputStyle is1 = xss.InputStyle;
			CustomStyle cs = InputComponent.Style;

			Style = cs.GetElementStyle(this, xss[XCoreStyles.TopAlignedContents]);

			_upDownElem.Style = xss[XCoreStyles.BoxElement];
			// Spin elements are styled only when the panel is visible; each arrow row is sized to
			// its zoomed glyph plus the space its style adds.
			if (_spinPanelElem.Visible)
			{
				_spinPanelElem.Style = xss[XElementStyles.SpinPanel];
				_spinUpButtonElem.Width = -1;
				_spinUpButtonElem.Style = xss[XElementStyles.SpinUpButton];
				_spinDownButtonElem.Width = -1;
				_spinDownButtonElem.Style = xss[XElementStyles.SpinDownButton];
				_spinUpElem.Style = xss[XElementStyles.SpinUpArrow];
				_spinUpElem.Size = _spinUpElem.Style.Inflate(xss.ZoomSize(
					is1.GlyphSet.GetSize(StyleGlyph.SmallArrowUp)));
				_spinDownElem.Style = xss[XElementStyles.SpinDownArrow];
				_spinDownElem.Size = _spinDownElem.Style.Inflate(xss.ZoomSize(
					is1.GlyphSet.GetSize(StyleGlyph.SmallArrowDown)));
			}

			Style style = cs.GetTextStyle(xss[XElementStyles.UpDownTextBox], true);
			// TextAlign maps Left, Center and Right to Near, Center and Far.
			switch (this.TextAlign)
			{
				case HorizontalAlignment.Left:
					style.HorizontalAlignment = Alignment.Near;
					break;

				case HorizontalAlignment.Center:
					style.HorizontalAlignment = Alignment.Center;
					break;

				case HorizontalAlignment.Right:
					style.HorizontalAlignment = Alignment.Far;
					break;
			}
			_textBoxElem.Style = style;
		}

		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			UpdateHW();
			CustomStyle cs = InputComponent.Style;

			// TopAlignedElementStyle
			Style = cs.CustomizeStyle(tss[CoreStyles.TopAlignedElement]);
			UpdatePadding();

			// BoxElementStyle
			_upDownElem.Style = tss[CoreStyles.UpDownTextBox].Clone();

			// TextBox
			CustomStyle csTextBox = cs.Clone();
			// csTextBox is a clone, so the alignment set here does not change
			// InputComponent.Style.
			csTextBox.VerticalAlign = InputContentAlignment.Near;
			switch (TextAlign)
			{
				case HorizontalAlignment.Left:
					csTextBox.HorizontalAlign = InputContentAlignment.Near;
					break;

				case HorizontalAlignment.Center:
					csTextBox.HorizontalAlign = InputContentAlignment.Center;
					break;

				case HorizontalAlignment.Right:
					csTextBox.HorizontalAlign = InputContentAlignment.Far;
					break;
			}
			// Without spin buttons the text box takes its own theme style. With them, each button
			// gets a cloned style whose hot and pressed images come from the theme and whose size
			// is the zoomed size of its hot image. The clones matter because OnHotChanged later
			// writes BackImage into these button styles.
			if (!_spinPanelElem.Visible)
			{
				_textBoxElem.Style = csTextBox.CustomizeStyle(tss[CoreStyles.UpDownTextBoxElementNoUpDown]);
			}
			else
			{
				_textBoxElem.Style = csTextBox.CustomizeStyle(tss[CoreStyles.UpDownTextBoxElement]);
				_spinPanelElem.Style = tss[CoreStyles.OuterElement];
				_spinUpButtonElem.Style = tss[CoreStyles.SpinUpButton].Clone();
				_spinUpButtonElem.Style.Hot.BackImage = tss.Theme.SpinUpHot;
				_spinUpButtonElem.Style.Pressed.BackImage = tss.Theme.SpinUpPressed;
				_spinUpButtonElem.Size = tss.ZoomSize(tss.Theme.SpinUpHot.Size);
				_spinDownButtonElem.Style = tss[CoreStyles.SpinDownButton].Clone();
				_spinDownButtonElem.Style.Hot.BackImage = tss.Theme.SpinDownHot;
				_spinDownButtonElem.Style.Pressed.BackImage = tss.Theme.SpinDownPressed;
				_spinDownButtonElem.Size = tss.ZoomSize(tss.Theme.SpinDownHot.Size);
				_spinUpElem.Style = tss[CoreStyles.SpinUpArrow];
				_spinUpElem.Size = tss.ZoomSize(_spinUpElem.Style.BackImage.Size);
				_spinDownElem.Style = tss[CoreStyles.SpinDownArrow];
				_spinDownElem.Size = tss.ZoomSize(_spinDownElem.Style.BackImage.Size);
			}
		}

		protected override void LayoutChildren(Graphics g)
		{
			// Auto width lets the base layout size the spin buttons and panel to their arrows
			// before the heights are divided below.
			if (_spinPanelElem.Visible)
			{
				_spinUpButtonElem.SetFlags(ElementFlags.AutoWidth, true);
				_spinDownButtonElem.SetFlags(ElementFlags.AutoWidth, true);
				_spinPanelElem.SetFlags(ElementFlags.AutoWidth, true);
			}
			base.LayoutChildren(g);
			if (_spinPanelElem.Visible)
			{
				int height;
				// With a custom style the box's inner height is split after one pixel is taken
				// off, and the odd pixel goes to the up button; for example, 20 becomes 19, giving
				// 10 up and 9 down. With the theme both buttons get half the panel height, so 21
				// gives 10 each.
				if (CustomStyle)
				{
					height = _upDownElem.Height;
					height = _upDownElem.Style.DeflateHeight(height);
					_spinPanelElem.Height = height;
					height = _spinPanelElem.Style.DeflateHeight(height) - 1;
					_spinUpButtonElem.Height = height - (height >> 1);
					_spinDownButtonElem.Height = height >> 1;
				}
				else
				{
					int unitH = _spinPanelElem.Height >> 1;
					_spinDownButtonElem.Height = unitH;
					_spinUpButtonElem.Height = unitH;
				}
			}
		}

		#endregion 

		#region Events

		internal override void OnHotChanged()
		{
			// With a custom style, UpdateStyle already picks colours from IsHot and HasFocus, so a
			// repaint is enough.
			if (CustomStyle)
			{
				Invalidate();
				return;
			}

			// default theme
			C1InputPanel ip = InputComponent.InputPanel;
			// The theme path changes the styles cloned in ApplyTheme, and it waits until the text
			// box has a style, that is, until a theme has been applied.
			if (ip != null && _textBoxElem.Style != null)
			{
				InputTheme.StyleSet tss = ip.ThemeStyleSet;
				Style stUpDown = tss[CoreStyles.UpDownTextBox];
				bool showSpin = _spinPanelElem.Visible;
				
				// When hovered or focused, the box and text box take the theme's hot background
				// and the spin buttons the light hot images; otherwise the normal background
				// returns and the button images are removed.
				if (_upDownElem.IsHot || HasFocus)
				{
					_upDownElem.Style.BackImage = stUpDown.Hot.BackImage;
					_upDownElem.Style.BackBrush = stUpDown.Hot.BackBrush;
					_textBoxElem.Style.BackBrush = stUpDown.Hot.BackBrush;
					if (showSpin)
					{
						_spinUpButtonElem.Style.BackImage = tss.Theme.SpinUpLightHot;
						_spinDownButtonElem.Style.BackImage = tss.Theme.SpinDownLightHot;
					}
				}
				else
				{
					_upDownElem.Style.BackImage = stUpDown.BackImage;
					_upDownElem.Style.BackBrush = stUpDown.BackBrush;
					_textBoxElem.Style.BackBrush = stUpDown.BackBrush;
					if (showSpin)
					{
						_spinUpButtonElem.Style.BackImage = null;
						_spinDownButtonElem.Style.BackImage = null;
					}
				}
				Invalidate();
			}
		}
		
		protected override void OnStateChanged(ElementFlags oldFlags)
		{
			// Redraws only when the enabled state actually changed, that is when the current state
			// matches the old disabled flag.
			if (_textBoxElem != null && (Enabled == ((oldFlags & ElementFlags.Disabled) == ElementFlags.Disabled)))
			{
				Invalidate();
			}
		}

		public override void OnValidating(CancelEventArgs e)
		{
			// The current field is committed first, so the working copy is complete before it is
			// checked and validated.
			FocusOutField(true);
			base.Validated = true;
			
			// Validating is raised only for an uncommitted change or to retry a failed validation;
			// an unchanged value that last passed is simply marked validated.
			if (_timeInfo.Changed || ValidationFailed)
			{
				ValidationFailed = false;

				base.OnValidating(e);

				if (e.Cancel)
				{
					ValidationFailed = true;
					base.Validated = false;
					return;
				}

				if (_timeInfo.Changed)
				{
					ChangeValue();
				}
			}
		}

		public override bool IsInputKey(Keys keyData)
		{
			// Arrow keys, Delete, Home and End are claimed for field editing unless the control is
			// read-only; Return and Escape are claimed only while focused with an uncommitted
			// change, which textBox_KeyDown then commits or cancels.
			if (!ReadOnly && (keyData == Keys.Up || keyData == Keys.Down ||
								keyData == Keys.Left || keyData == Keys.Right ||
								keyData == Keys.Delete || keyData == Keys.Home ||
								keyData == Keys.End))
			{
				return true;
			}
			else if (HasFocus && _timeInfo.Changed && (keyData == Keys.Return || keyData == Keys.Escape))
			{
				return true;
			}

			return base.IsInputKey(keyData);
		}

		public override void OnGotFocus(EventArgs e)
		{
			base.OnGotFocus(e);

			// GotFocus is not raised while the host panel reports PendingFocus; when the host is
			// not a C1InputPanel it is raised.
			C1InputPanel ip = HostControl as C1InputPanel;
			if (ip == null || !ip.PendingFocus)
			{
				InputComponent.RaiseGotFocus();
			}

			// Focus passes on to the hosted text box, whose GotFocus handler sets HasFocus.
			_textBoxElem.TextBox.Focus();
		}

		public override void OnLostFocus(EventArgs e)
		{
			InputComponent.RaiseLostFocus();
		}

		internal override bool HandleMouseWheel(MouseEventArgs e)
		{
			// A negative delta decrements and a positive one increments the current field; a zero
			// delta changes nothing and returns false.
			if (e.Delta < 0)
				return Dec();
			else if (e.Delta > 0)
				return Inc();
			return false;
		}

		internal override void UpdateCultureInfo()
		{
			// Rebuilding the fields rereads CultureInfo.CurrentCulture, so separators, designators
			// and the default patterns follow the new culture.
			SetTimeFormat();
		}

		#endregion

		#region Spin button events

		internal void IncFieldEx()
		{
			// raise SpinButtonClick event
			SpinButtonClickEventArgs ea = new SpinButtonClickEventArgs(1);
			InputTimePicker.RaiseSpinButtonClick(ea);
			if (!ea.Handled && FocusIfAvailable(false))
			{
				Inc();
			}
		}

		internal void DecFieldEx()
		{
			// raise SpinButtonClick event
			SpinButtonClickEventArgs ea = new SpinButtonClickEventArgs(-1);
			InputTimePicker.RaiseSpinButtonClick(ea);
			if (!ea.Handled && FocusIfAvailable(false))
			{
				Dec();
			}
		}

		#endregion

		#region Implementation

		/// <summary>
		/// Inherited element property wrapper.
		/// </summary>
		private InputTimePicker InputTimePicker
		{
			get { return (InputTimePicker)InputComponent; }
		}

		/// <summary>
		/// Dec selected time field with keybord or button.
		/// </summary>
		/// <returns>If the value has been updated.</returns>
		private bool Dec()
		{
			bool valueUpdated = false;

			if (!ReadOnly)
			{
				// When the value was empty, the first press only fills in the current time, so the
				// field is stepped from the second press on; true is returned whenever the control
				// is editable, even if the format has no selectable field.
				bool fieldsReinitialized = InitTextModeValue();

				if (_currentField == null)
				{
					FirstSelectableField(false);
				}
				if (!fieldsReinitialized && _currentField != null)
				{
					_currentField.Dec();
				}
				SetTextBoxState(DateTimeTextChangeMode.ValueUpdated);
				valueUpdated = true;
			}
			return valueUpdated;
		}

		/// <summary>
		/// Inc selected time field with keybord or button.
		/// </summary>
		/// <returns>If the value has been updated.</returns>
		private bool Inc()
		{
			bool valueUpdated = false;

			if (!ReadOnly)
			{
				// Same order as Dec: fill an empty value, select the first field if none is
				// current, then step it unless the value was just filled.
				bool fieldsReinitialized = InitTextModeValue();

				if (_currentField == null)
				{
					FirstSelectableField(false);
				}
				if (!fieldsReinitialized && _currentField != null)
				{
					_currentField.Inc();
				}
				SetTextBoxState(DateTimeTextChangeMode.ValueUpdated);
				valueUpdated = true;
			}
			return valueUpdated;
		}

		/// <summary>
		/// Commit the changes in the control and raise the change committed event.
		/// </summary>
		private void ChangeValue()
		{
			// The emptiness and the time are copied before Changed is cleared; the text is then
			// redrawn with TextUpdated so no ValueChanged is raised, and ChangeCommitted is raised
			// last.
			ValueIsEmpty = _timeInfo.IsEmpty;
			_dataValue = _timeInfo.GetTime();
			_timeInfo.Changed = false;
			SetTextBoxState(DateTimeTextChangeMode.TextUpdated);
			InputComponent.RaiseChangeCommitted();
		}

		/// <summary>
		/// Discard the changes in the control,
		/// restore the last value and raise the change canceled event.
		/// </summary>
		private void Cancel()
		{
			// Reloading _dataValue through SetData also clears Changed, so the discarded edit
			// cannot be committed later.
			FocusOutTextModeSetTimeValue();
			InputComponent.RaiseChangeCanceled();
			TextBoxControl.SelectAll();
		}

		/// <summary>
		/// The DateTime part of the data bound value.
		/// </summary>
		/// <returns>DateTime part of the data bound value.</returns>
		private DateTime TimeBase
		{
			get
			{
				C1.Win.C1InputPanel.C1InputPanel ip;
				BindingContext bCtx;
				BindingManagerBase bnd;
				object ds = null;
				string dm = null;

				// Only a live binding of BoundValue counts, and the first one found supplies the
				// data source and member.
				foreach (System.Windows.Forms.Binding b in InputComponent.DataBindings)
				{
					if (b.PropertyName == "BoundValue" && b.IsBinding)
					{
						ds = b.DataSource;
						dm = b.BindingMemberInfo.BindingMember;
						break;
					}
				}

				if (ds != null && dm != null)
				{
					ip = InputComponent.InputPanel;
					if (ip != null)
					{
						// A date picker on the same panel, bound to the same data source object
						// and member through BoundValue or Value, supplies the date part: its
						// InnerValue, or today when it is null.
						for (int i = 0; i < ip.Items.Count; i++)
						{
							InputDatePicker datePicker = ip.Items[i] as InputDatePicker;
							if (datePicker != null)
							{
								bool isDate = false;
								foreach (System.Windows.Forms.Binding b in datePicker.DataBindings)
								{
									if (b.IsBinding)
									{
										if (b.PropertyName == "BoundValue" || b.PropertyName == "Value")
										{
											object ids = b.DataSource;
											string idm = b.BindingMemberInfo.BindingMember;
											if (ids == ds && idm == dm)
											{
												isDate = true;
												break;
											}
										}
									}
								}
								if (isDate)
								{
									return datePicker.ValueIsNull ?
										DateTime.Now.Date :
										datePicker.XInputDatePicker.InnerValue;
								}
							}
						}
						// Without such a picker, the binding's current item supplies its date when
						// it is a DateTime; every other path returns the fixed date of year 1.
						bCtx = ip.BindingContext;
						if (bCtx != null)
						{
							bnd = bCtx[ds, dm];
							if (bnd != null && bnd.Current is DateTime)
							{
								return ((DateTime)bnd.Current).Date;
							}
						}
					}
				}
				return new DateTime(1, 1, 1, 0, 0, 0, 0);
			}
		}

		/// <summary>
		/// Show default time if value is empty.
		/// </summary>
		/// <returns>If value was originally empty.</returns>
		private bool InitTextModeValue()
		{
			bool valueWasEmpty = false;
			// An empty, editable value becomes the current clock time and is marked changed, so a
			// later Enter or validation commits it; true tells callers the value was just filled.
			if (_timeInfo.IsEmpty && !ReadOnly)
			{
				_timeInfo.SetTime(DateTime.Now);
				_timeInfo.IsEmpty = false;
				_timeInfo.Changed = true;

				valueWasEmpty = true;
			}
			return valueWasEmpty;
		}

		/// <summary>
		/// Load the stored value into the time info and update the text.
		/// </summary>
		private void FocusOutTextModeSetTimeValue()
		{
			// SetData clears Changed, so anything typed but not committed is discarded.
			_timeInfo.SetData(_dataValue, ValueIsEmpty);
			SetTextBoxState(DateTimeTextChangeMode.ValueUpdated);
		}

		/// <summary>
		/// Set text of all text boxes to time parts.
		/// </summary>
		private void SetTextBoxState(DateTimeTextChangeMode arg)
		{
			// The mode is set only for the assignment, so textBox_TextChanged, which runs during
			// it, raises ValueChanged for ValueUpdated and does not reparse; Unknown is restored
			// afterwards for text from elsewhere.
			if (_timeInfo.IsEmpty)
			{
				_textChangeMode = arg;
				_textBoxElem.Text = String.Empty;
				_textChangeMode = DateTimeTextChangeMode.Unknown;
			}
			else
			{
				// Each field records its Start and Length while appending. For example, "h:mm tt"
				// at 21:05 with a ":" separator and "PM" designator gives "9:05 PM", with the
				// minute field at Start 2 and Length 2.
				StringBuilder sb = new StringBuilder();
				for (int i = 0; i < _formatFieldsList.Count; i++)
				{
					_formatFieldsList[i].GetText(sb);
				}
				_textChangeMode = arg;
				_textBoxElem.Text = sb.ToString();
				_textChangeMode = DateTimeTextChangeMode.Unknown;
				if (_currentField != null)
				{
					// The current field's span is highlighted; with no current field the caret
					// goes to the start.
					TextBoxControl.Select(_currentField.Start, _currentField.Length);
				}
				else
				{
					TextBoxControl.Select(0, 0);
				}
			}
		}

		/// <summary>
		/// Set the format and update the field list.
		/// </summary>
		private void SetTimeFormat()
		{
			// The format info is recloned before PrepareTimeFormat is raised, so its handlers can
			// adjust TimeFormat before the patterns below are read.
			_timeInfo.UpdateCulture(CultureInfo.CurrentCulture);
			InputTimePicker.RaisePrepareTimeFormat();

			string format = _format;

			// An empty format or "t" resolves to the short time pattern and "T" to the long one;
			// any other string is tokenized as written.
			if (format.Length == 0 || format == "t")
			{
				format = _timeInfo.DTFormat.ShortTimePattern;
			}
			else if (format == "T")
			{
				format = _timeInfo.DTFormat.LongTimePattern;
			}

			_formatFieldsList.Clear();
			StringBuilder sbFormat = new StringBuilder(format);
			StringBuilder sbConst = new StringBuilder(30);
			TimeField tf;
			int length = sbFormat.Length;
			while (length > 0)
			{
				// A '%' directly before 't' or 'T' is dropped, so that letter is read on its own.
				if (sbFormat[0] == '%' && length > 1)
				{
					if (sbFormat[1] == 't' || sbFormat[1] == 'T')
					{
						sbFormat.Remove(0, 1);
						length--;
					}
				}
				// Each run of one field letter becomes one field. A single letter shows no leading
				// zero and two or more letters show one; a single 't' shows only the first
				// character of the designator. For example, "HH:mm" gives a 24-hour field with a
				// leading zero, a separator and a minute field with a leading zero.
				int tokenLength = 1;
				switch (sbFormat[0])
				{
					case 'h':
						while (tokenLength < length && sbFormat[tokenLength] == 'h') tokenLength++;
						tf = new HourField(false, tokenLength > 1);
						break;

					case 'H':
						while (tokenLength < length && sbFormat[tokenLength] == 'H') tokenLength++;
						tf = new HourField(true, tokenLength > 1);
						break;

					case 'm':
						while (tokenLength < length && sbFormat[tokenLength] == 'm') tokenLength++;
						tf = new MinuteField(tokenLength > 1);
						break;

					case 's':
						while (tokenLength < length && sbFormat[tokenLength] == 's') tokenLength++;
						tf = new SecondField(tokenLength > 1);
						break;

					case 't':
						while (tokenLength < length && sbFormat[tokenLength] == 't') tokenLength++;
						tf = new AMPMField(tokenLength == 1);
						break;

					// ':' stands for the culture's time separator, which is read each time the
					// text is built.
					case ':':
						tf = new TimeSeparatorField();
						break;

					default:
						// Other characters are gathered as literal text until the next field
						// letter, ':' or '%'. A backslash takes the next character literally, and
						// quotes copy everything up to the closing quote, which is consumed if
						// present. For example, "HH'h'mm" yields an hour field, the constant "h"
						// and a minute field, because the quoted 'h' is copied before the
						// field-letter check sees it.
						sbConst.Length = 0;
						for (tokenLength = 0; tokenLength < length; )
						{
							char ch = sbFormat[tokenLength];
							if (tokenLength > 0 &&
								(ch == 'h' || ch == 'H' || ch == 'm' || ch == 's' || ch == 't' || ch == ':' || ch == '%'))
							{
								break;
							}
							tokenLength++;
							if (ch == '\\' && tokenLength < length)
							{
								sbConst.Append(sbFormat[tokenLength]);
								tokenLength++;
							}
							else if (ch == '"')
							{
								while (tokenLength < length && sbFormat[tokenLength] != '"')
								{
									sbConst.Append(sbFormat[tokenLength]);
									tokenLength++;
								}
								if (tokenLength < length) tokenLength++;
							}
							else if (ch == '\'')
							{
								while (tokenLength < length && sbFormat[tokenLength] != '\'')
								{
									sbConst.Append(sbFormat[tokenLength]);
									tokenLength++;
								}
								if (tokenLength < length) tokenLength++;
							}
							else
							{
								sbConst.Append(ch);
							}
						}
						tf = new ConstantField(sbConst.ToString());
						break;
				}
				// Every field shares the one TimeInfo; each token is then removed from the front,
				// so the loop ends when the format is used up.
				tf.TimeInfo = _timeInfo;
				_formatFieldsList.Add(tf);
				sbFormat.Remove(0, tokenLength);
				length -= tokenLength;
			}

			// The old field objects are gone, so the selection is cleared before the text is
			// rebuilt.
			_currentFieldIndex = -1;
			_currentField = null;
			SetTextBoxState(DateTimeTextChangeMode.TextUpdated);
		}

		/// <summary>
		/// Commit the changes in the text field.
		/// </summary>
		private void FocusOutField(bool stopEditMode)
		{
			// With stopEditMode, the field's pending edit is written to the working copy; without
			// it, digits typed into the field but not yet flushed are dropped.
			if (_currentField != null)
			{
				_currentField.OnLeave(stopEditMode);
				_currentField = null;
			}
		}

		/// <summary>
		/// Select the first field.
		/// </summary>
		private void FirstSelectableField(bool commitCurrentChanges)
		{
			// Stops at the first selectable field and enters it, which loads the field's copy from
			// the working time; a format with only literal text leaves no current field.
			for (int i = 0; i < _formatFieldsList.Count; i++)
			{
				_currentField = _formatFieldsList[i];
				if (_currentField.IsSelectable)
				{
					_currentFieldIndex = i;
					_currentField.OnEnter();
					return;
				}
			}
			_currentFieldIndex = -1;
			_currentField = null;
		}

		/// <summary>
		/// Select the last field.
		/// </summary>
		private void LastSelectableField()
		{
			// Same search, starting from the end of the list.
			for (int i = _formatFieldsList.Count - 1; i >= 0; i--)
			{
				_currentField = _formatFieldsList[i];
				if (_currentField.IsSelectable)
				{
					_currentFieldIndex = i;
					_currentField.OnEnter();
					return;
				}
			}
			_currentFieldIndex = -1;
			_currentField = null;
		}

		/// <summary>
		/// Select the next field.
		/// </summary>
		private void NextSelectableField(bool wrap)
		{
			// Without a current field, the first one is selected. Otherwise the current field is
			// committed and left before the next one is entered. Past the last selectable field,
			// wrap selects the first field, and without wrap the last field is re-entered, so
			// finishing the last field keeps it selected.
			if (_currentField == null)
			{
				FirstSelectableField(true);
				return;
			}

			for (int i = _currentFieldIndex + 1; i < _formatFieldsList.Count; i++)
			{
				if (_formatFieldsList[i].IsSelectable)
				{
					FocusOutField(true);
					_currentField = _formatFieldsList[i];
					_currentFieldIndex = i;
					_currentField.OnEnter();
					return;
				}
			}

			FocusOutField(true);

			if (wrap)
			{
				FirstSelectableField(true);
			}
			else
			{
				LastSelectableField();
			}
		}

		/// <summary>
		/// Select the previous field.
		/// </summary>
		private void PrevSelectableField(bool wrap)
		{
			// Works like NextSelectableField in reverse: with no current field the last one is
			// selected, and past the first field, wrap goes to the last while no wrap re-enters
			// the first.
			if (_currentField == null)
			{
				LastSelectableField();
				return;
			}

			for (int i = _currentFieldIndex - 1; i >= 0; i--)
			{
				if (_formatFieldsList[i].IsSelectable)
				{
					FocusOutField(true);
					_currentField = _formatFieldsList[i];
					_currentFieldIndex = i;
					_currentField.OnEnter();
					return;
				}
			}

			FocusOutField(true);

			if (wrap)
			{
				LastSelectableField();
			}
			else
			{
				FirstSelectableField(true);
			}
		}

		/// <summary>
		/// Select a field on a specified position.
		/// </summary>
		/// <param name="textPos">The position in text.</param>
		private void SelectFieldByText(int textPos)
		{
			// Walks the running end offsets and takes the first selectable field that ends at or
			// after textPos, so a caret between two fields belongs to the left one. In "9:05 PM"
			// the ends are 1, 2, 4, 5 and 7, so position 2 skips the separator and picks the
			// minute field. The text is redrawn either way to highlight the chosen span.
			int length = 0;
			for (int i = 0; i < _formatFieldsList.Count; i++)
			{
				TimeField tf = _formatFieldsList[i];
				length += tf.Length;
				if (textPos <= length && tf.IsSelectable)
				{
					// The comparison is by reference, so clicking the current field again keeps
					// its edit in progress.
					if ((object)tf != (object)_currentField)
					{
						FocusOutField(true);
						_currentField = tf;
						_currentFieldIndex = i;
						_currentField.OnEnter();
					}
					break;
				}
			}
			SetTextBoxState(DateTimeTextChangeMode.TextUpdated);
		}

		/// <summary>
		/// Commit the changes in text mode value and validate the value.
		/// </summary>
		private void FocusOutTextModeChangeTimeValue(bool commit)
		{
			// Validating is raised directly here. On cancel the change stays pending and Validated
			// is false; otherwise the change is committed only when commit is true, and Validated
			// is raised either way.
			Validated = true;

			CancelEventArgs ceArgs = new CancelEventArgs(false);
			InputComponent.RaiseValidating(ceArgs);
			if (ceArgs.Cancel)
			{
				Validated = false;
			}
			else
			{
				if (commit)
				{
					ChangeValue();
					TextBoxControl.SelectAll();
				}
				InputComponent.RaiseValidated(EventArgs.Empty);
			}
		}

		#endregion

		#region UI event handlers

		private void spinUpButtonElem_Click(object sender, EventArgs e)
		{
			IncFieldEx();
		}

		private void spinDownButtonElem_Click(object sender, EventArgs e)
		{
			DecFieldEx();
		}

		private void textBox_Click(object sender, EventArgs e)
		{
			InputComponent.RaiseClick(true);
		}

		private void textBox_DoubleClick(object sender, EventArgs e)
		{
			InputComponent.RaiseDoubleClick(true);
		}

		private void textBox_TextChanged(object sender, EventArgs e)
		{
			InputComponent.RaiseTextChanged();

			// Unknown means the text did not come from SetTextBoxState, for example pasted text or
			// text set from outside, so it is parsed as a whole.
			if (_textChangeMode == DateTimeTextChangeMode.Unknown)
			{
				DateTime time;
				string txt = TextBoxControl.Text;

				if (txt.Length == 0)
				{
					// Cleared text while unfocused commits an empty value at once; while focused
					// it only empties the working copy and leaves the commit to Enter or
					// validation.
					if (!HasFocus)
					{
						ValueIsNull = true;
					}
					else
					{
						FocusOutField(false);
						_timeInfo.IsEmpty = true;
						_timeInfo.Changed = true;
						InputTimePicker.RaiseValueChanged();
					}
					return;
				}

				// Parsing uses the control's cloned culture format; NoCurrentDateDefault keeps
				// text without a date from taking today's date.
				if (DateTime.TryParse(txt, TimeFormat, DateTimeStyles.NoCurrentDateDefault, out time))
				{
					if (!HasFocus)
					{
						this.Value = time;
					}
					else
					{
						FocusOutField(false);
						_timeInfo.SetData(time, false);
						_timeInfo.Changed = true;
						InputTimePicker.RaiseValueChanged();
						TextBoxControl.SelectAll();
					}
				}
				else
				{
					// Unparsable text is replaced by the fields' text with TextUpdated, so this
					// handler does not parse it again.
					SetTextBoxState(DateTimeTextChangeMode.TextUpdated);
				}
			}
			else if (_textChangeMode == DateTimeTextChangeMode.ValueUpdated)
			{
				// Text set by SetTextBoxState with ValueUpdated raises ValueChanged; text set with
				// TextUpdated raises nothing.
				InputTimePicker.RaiseValueChanged();
			}
		}

		private void textBox_KeyDown(object sender, KeyEventArgs e)
		{
			InputComponent.RaiseKeyDown(e);
			// A KeyDown handler that sets Handled turns off all built-in key handling.
			if (e.Handled)
			{
				return;
			}

			switch (e.KeyData)
			{
				case Keys.Enter:
					// Enter commits the field first, then validates and commits only if something
					// changed.
					FocusOutField(true);
					if (_timeInfo.Changed)
					{
						FocusOutTextModeChangeTimeValue(true);
					}
					e.Handled = true;
					break;

				case Keys.Escape:
					// Escape drops the field's pending digits and restores the committed value; if
					// the previous validation failed, it is rerun on the restored value without
					// committing.
					FocusOutField(false);
					if (_timeInfo.Changed)
					{
						Cancel();
						if (ValidationFailed)
						{
							FocusOutTextModeChangeTimeValue(false);
						}
					}
					e.Handled = true;
					break;

				case Keys.Up:
					// Up and Down step the current field like the spin buttons but raise no
					// SpinButtonClick event.
					Inc();
					e.Handled = true;
					break;

				case Keys.Down:
					Dec();
					e.Handled = true;
					break;

				case Keys.Left:
					// Left and Right move between fields with wrapping; when read-only the key is
					// left to the text box.
					if (!ReadOnly)
					{
						PrevSelectableField(true);
						SetTextBoxState(DateTimeTextChangeMode.ValueUpdated);
						e.Handled = true;
					}
					break;

				case Keys.Right:
					if (!ReadOnly)
					{
						NextSelectableField(true);
						SetTextBoxState(DateTimeTextChangeMode.ValueUpdated);
						e.Handled = true;
					}
					break;

				case Keys.Home:
					// Home and End commit the field, fill an empty value with the current time,
					// and then select the first or last field.
					if (!ReadOnly)
					{
						FocusOutField(true);
						InitTextModeValue();
						FirstSelectableField(true);
						SetTextBoxState(DateTimeTextChangeMode.ValueUpdated);
						e.Handled = true;
					}
					break;

				case Keys.End:
					if (!ReadOnly)
					{
						FocusOutField(true);
						InitTextModeValue();
						LastSelectableField();
						SetTextBoxState(DateTimeTextChangeMode.ValueUpdated);
						e.Handled = true;
					}
					break;

				case Keys.Delete:
					// Delete clears the value only when the whole text is selected from the start;
					// any other Delete is swallowed, so the text cannot be partly erased.
					if (!ReadOnly)
					{
						if (TextBoxControl.SelectionStart == 0)
						{
							int lngTextBox = TextBoxControl.Text.Length;
							if (lngTextBox > 0 && TextBoxControl.SelectionLength == lngTextBox)
							{
								FocusOutField(false);
								_timeInfo.IsEmpty = true;
								_timeInfo.Changed = true;
								SetTextBoxState(DateTimeTextChangeMode.ValueUpdated);
							}
						}
					}
					e.Handled = true;
					break;

				case Keys.A | Keys.Control:
					// Ctrl+A commits and leaves the current field before selecting all, so no
					// field remains current.
					FocusOutField(true);
					TextBoxControl.SelectAll();
					e.Handled = true;
					break;
			}
		}

		private void textBox_KeyPress(object sender, KeyPressEventArgs e)
		{
			InputComponent.RaiseKeyPress(e);
			if (e.Handled)
			{
				return;
			}

			// The Ctrl+A, Enter and Escape characters are swallowed because KeyDown already acts
			// on those keys; Ctrl+C is left to the text box so copying still works.
			switch (e.KeyChar)
			{
				case '\u0001': // Ctrl+A
				case (char)Keys.Enter:
				case (char)Keys.Escape:
					e.Handled = true;
					return;

				case '\u0003': // Ctrl+C
					return;
			}

			if (!ReadOnly)
			{
				// On an empty value only a printable character starts editing, so Backspace and
				// other control characters leave it empty.
				if (!_timeInfo.IsEmpty || !Char.IsControl(e.KeyChar))
				{
					// An empty value is filled with the current time and the first field is
					// selected if none is current; the character then goes to that field.
					InitTextModeValue();
					if (_currentField == null)
					{
						FirstSelectableField(false);
					}
					if (_currentField != null)
					{
						DateTimeKeyPressResult keyResult = _currentField.OnKeyPress(e);
						// Handled marks the value changed; NextField also moves on without
						// wrapping, so completing the last field keeps it selected.
						if (keyResult == DateTimeKeyPressResult.Handled)
						{
							_timeInfo.Changed = true;
							e.Handled = true;
						}
						else if (keyResult == DateTimeKeyPressResult.NextField)
						{
							_timeInfo.Changed = true;
							NextSelectableField(false);
							e.Handled = true;
						}
						else
						{
							// Control characters the field did not take pass through to the text
							// box, except Backspace, which is swallowed.
							if (Char.IsControl(e.KeyChar))
							{
								if (e.KeyChar == (char)Keys.Back)
								{
									e.Handled = true;
								}
								return;
							}

							// A character that starts the entry directly after the current field,
							// such as the separator typed in an hour field, jumps to the next
							// selectable field; a printable character that matches nothing stays
							// unhandled and so reaches the text box.
							if (_currentFieldIndex + 1 < _formatFieldsList.Count &&
								_formatFieldsList[_currentFieldIndex + 1].StartsWith(e.KeyChar))
							{
								NextSelectableField(false);
								e.Handled = true;
							}
						}
					}
					// The text is redrawn after each accepted key, so the field's new value and
					// highlight show at once.
					SetTextBoxState(DateTimeTextChangeMode.ValueUpdated);
				}
			}
		}

		private void textBox_KeyUp(object sender, KeyEventArgs e)
		{
			InputComponent.RaiseKeyUp(e);
		}

		private void textBox_GotFocus(object sender, EventArgs e)
		{
			// Nothing is done while InGotFocus is set or when FocusNotValidatedElementIfNecessary
			// returns true.
			if (InGotFocus || FocusNotValidatedElementIfNecessary())
			{
				return;
			}

			if (!HasFocus)
			{
				HasFocus = true;
				OnHotChanged();
			}

			// Keyboard focus selects all the text; focus from a mouse press or through
			// FocusIfAvailable sets JustFocused, so the mouse handlers select all on release
			// instead of picking a field.
			if (InFocusIfAvailable)
			{
				JustFocused = true;
			}
			else if (!InputUtil.IsMouseDownInControl(TextBoxControl))
			{
				TextBoxControl.SelectAll();
			}
			else
			{
				JustFocused = true;
			}
		}

		private void textBox_LostFocus(object sender, EventArgs e)
		{
			// The pending field edit is committed and the highlight removed, so the text shows
			// plain when unfocused.
			FocusOutField(true);
			TextBoxControl.Select(0, 0);
			
			if (HasFocus)
			{
				HasFocus = false;
				OnHotChanged();
			}
		}

		private void textBox_MouseDown(object sender, MouseEventArgs e)
		{
			RaisePanelMouseDown(e, TextBoxControl);

			DoubleClicked = false;

			if (e.Button == MouseButtons.Left)
			{
				MouseDownOccured = true;

				// Clicks are ignored while JustFocused is set, because MouseUp will select all. A
				// double click commits the field, fills an empty value and selects all;
				// DoubleClicked keeps that selection through MouseUp.
				if (!JustFocused)
				{
					if (e.Clicks > 1)
					{
						FocusOutField(true);
						if (InitTextModeValue())
						{
							SetTextBoxState(DateTimeTextChangeMode.ValueUpdated);
						}
						TextBoxControl.SelectAll();
						DoubleClicked = true;
					}
					else if (!_timeInfo.IsEmpty)
					{
						// A single click selects the field at the caret position, unless the value
						// is empty.
						SelectFieldByText(TextBoxControl.SelectionStart);
					}
				}
			}
		}

		private void textBox_MouseMove(object sender, MouseEventArgs e)
		{
			RaisePanelMouseMove(e, TextBoxControl);
		}

		private void textBox_MouseUp(object sender, MouseEventArgs e)
		{
			RaisePanelMouseUp(e, TextBoxControl);

			if (MouseDownOccured && e.Button == MouseButtons.Left)
			{
				MouseDownOccured = false;
				// After a focusing click or a double click, all the text stays selected; otherwise
				// the text is redrawn so the current field's span replaces the text box's own
				// selection.
				if (JustFocused || DoubleClicked)
				{
					TextBoxControl.SelectAll();
					DoubleClicked = false;
				}
				else if (!_timeInfo.IsEmpty)
				{
					SetTextBoxState(DateTimeTextChangeMode.TextUpdated);
				}
			}

			// Cleared on every mouse up, so only the first click after focusing is treated
			// specially.
			JustFocused = false;
		}

		#endregion

		#region TimeInfo

		// stores the time data
		private class TimeInfo
		{
			/// <summary>
			/// The working time: fields edit Hour, Minute and Second, Time keeps the last full
			/// DateTime set as a fallback, and IsEmpty and Changed track the empty and uncommitted
			/// states.
			/// </summary>
			private TextInfo _sTI;
			private DateTimeFormatInfo _DTFormat;

			internal DateTime Time;
			internal int Hour;
			internal int Minute;
			internal int Second;
			internal bool IsEmpty;
			internal bool Changed;

			internal TimeInfo()
			{
				UpdateCulture(CultureInfo.CurrentCulture);
				SetData(DateTime.MinValue, true);
			}

			internal TextInfo TextInfo
			{
				get { return _sTI; }
			}

			internal DateTimeFormatInfo DTFormat
			{
				get { return _DTFormat; }
			}

			internal void UpdateCulture(CultureInfo culture)
			{
				_sTI = culture.TextInfo;
				// Cloning gives a writable copy that PrepareTimeFormat handlers may change without
				// touching the culture's own format.
				_DTFormat = (DateTimeFormatInfo)culture.DateTimeFormat.Clone();
			}

			internal void SetData(DateTime time, bool isEmpty)
			{
				SetTime(time);
				IsEmpty = isEmpty;
				// Loading data marks it as matching the committed value by clearing Changed.
				Changed = false;
			}

			internal void SetTime(DateTime time)
			{
				Hour = time.Hour;
				Minute = time.Minute;
				Second = time.Second;
				Time = time;
			}

			internal DateTime GetTime()
			{
				// Empty yields DateTime.MinValue; otherwise the parts are placed on the first day
				// of year 1. Out-of-range parts make the DateTime constructor throw
				// ArgumentOutOfRangeException, which TimeField.Update catches.
				return IsEmpty ? DateTime.MinValue : new DateTime(1, 1, 1, Hour, Minute, Second, 0);
			}

			internal bool CharsEqual(char c1, char c2)
			{
				// Compares case-insensitively through the culture's TextInfo, so 'p' matches 'P'.
				return c1 == c2 || TextInfo.ToUpper(c1) == TextInfo.ToUpper(c2);
			}
		}

		#endregion

		#region Fields

		/// <summary>
		/// Base for the text segments built by SetTimeFormat. GetText appends the segment and
		/// records Start and Length, which are used for highlighting and for click lookup. A
		/// selected field keeps its own copy of its part and flushes it with Update. The base Inc,
		/// Dec, OnKeyPress and StartsWith do nothing, so literal segments ignore spinning and
		/// typing.
		/// </summary>
		private abstract class TimeField
		{
			internal TimeInfo TimeInfo;
			internal int Start, Length;

			internal abstract void GetText(StringBuilder sb);

			#region Bit vector sections

			/// <summary>
			/// Flags packed into one BitVector32. Selected means the field shows its own copy,
			/// EditMode that digits are being typed and the leading zero is hidden, and ZeroMode
			/// that a first 0 was typed and the next digit completes the field.
			/// </summary>
			private BitVector32 _bitFlags;
			const int _iSelectable = 0x0001;
			const int _iSelected = 0x0002;
			const int _iEditMode = 0x0004;
			const int _iZeroMode = 0x0008;
			const int _iMode24 = 0x0010;
			const int _iLeadingZero = 0x0020;
			const int _iPm = 0x0040;
			const int _iOneChar = 0x0080;

			internal bool IsSelectable
			{
				get { return _bitFlags[_iSelectable]; }
				set { _bitFlags[_iSelectable] = value; }
			}

			internal bool Selected
			{
				get { return _bitFlags[_iSelected]; }
				set { _bitFlags[_iSelected] = value; }
			}

			internal bool EditMode
			{
				get { return _bitFlags[_iEditMode]; }
				set { _bitFlags[_iEditMode] = value; }
			}

			internal bool ZeroMode
			{
				get { return _bitFlags[_iZeroMode]; }
				set { _bitFlags[_iZeroMode] = value; }
			}

			internal bool Mode24
			{
				get { return _bitFlags[_iMode24]; }
				set { _bitFlags[_iMode24] = value; }
			}

			internal bool LeadingZero
			{
				get { return _bitFlags[_iLeadingZero]; }
				set { _bitFlags[_iLeadingZero] = value; }
			}

			internal bool Pm
			{
				get { return _bitFlags[_iPm]; }
				set { _bitFlags[_iPm] = value; }
			}

			internal bool OneChar
			{
				get { return _bitFlags[_iOneChar]; }
				set { _bitFlags[_iOneChar] = value; }
			}

			#endregion Bit vector sections

			#region Events handling

			internal virtual void OnEnter()
			{
				// Entering clears edit and zero mode, so the first digit replaces the value
				// instead of extending it.
				Selected = true;
				EditMode = false;
				ZeroMode = false;
			}

			internal void OnLeave(bool commitChanges)
			{
				// With commitChanges the field's copy is flushed first; either way the field
				// leaves edit and zero mode.
				if (commitChanges)
				{
					Update(true);
				}
				Selected = false;
				EditMode = false;
				ZeroMode = false;
			}

			internal virtual void Update(bool stopEditMode)
			{
				// Subclasses store their part in TimeInfo first and then call this to rebuild the
				// time; if the parts form no valid time, the last accepted Time is restored.
				if (stopEditMode)
				{
					EditMode = false;
				}
				DateTime time;
				try
				{
					time = TimeInfo.GetTime();
				}
				catch (ArgumentOutOfRangeException)
				{
					time = TimeInfo.Time;
				}
				TimeInfo.SetTime(time);
				ZeroMode = false;
			}

			internal virtual void Inc()
			{

			}

			internal virtual void Dec()
			{

			}

			internal virtual DateTimeKeyPressResult OnKeyPress(KeyPressEventArgs e)
			{
				return DateTimeKeyPressResult.Unhandled;
			}

			#endregion

			internal virtual bool StartsWith(char c)
			{
				return false;
			}
		}

		private class ConstantField : TimeField
		{
			private string _constant;

			internal ConstantField(string text)
			{
				_constant = text;
			}

			internal override void GetText(StringBuilder sb)
			{
				Start = sb.Length;
				sb.Append(_constant);
				Length = sb.Length - Start;
			}

			// whitespaces are preferred
			internal override bool StartsWith(char c)
			{
				// Matches the first character case-insensitively; a constant that starts with
				// whitespace also matches its first non-blank character, so " h" matches 'H'.
				if (string.IsNullOrEmpty(_constant))
				{
					return false;
				}
				if (TimeInfo.CharsEqual(c, _constant[0]))
				{
					return true;
				}

				if (char.IsWhiteSpace(_constant, 0))
				{
					int i = 1, len = _constant.Length;
					for (; i < len && char.IsWhiteSpace(_constant, i); i++) ;
					return i < len && TimeInfo.CharsEqual(c, _constant[i]);
				}
				return false;
			}
		}

		private class TimeSeparatorField : TimeField
		{
			internal override void GetText(StringBuilder sb)
			{
				Start = sb.Length;
				// The separator is read from the culture format each time the text is built.
				sb.Append(TimeInfo.DTFormat.TimeSeparator);
				Length = sb.Length - Start;
			}

			internal override bool StartsWith(char c)
			{
				// Compares against the first character of the culture's time separator.
				string s = this.TimeInfo.DTFormat.TimeSeparator;
				return !string.IsNullOrEmpty(s) && TimeInfo.CharsEqual(c, s[0]);
			}
		}

		private class HourField : TimeField
		{
			/// <summary>
			/// _hour is the 0 to 23 value being edited; _12hour is the displayed value, equal to
			/// _hour in 24-hour mode.
			/// </summary>
			int _hour, _12hour;

			internal HourField(bool mode24, bool leadingZero)
			{
				Mode24 = mode24;
				LeadingZero = leadingZero;
				IsSelectable = true;
			}

			#region Fields interaction

			private void UpdateHourFields()
			{
				// In 12-hour mode, 0 shows as 12 AM, 12 as 12 PM and 13 as 1 PM; Pm is recorded
				// for use while typing.
				if (Mode24)
				{
					_12hour = _hour;
				}
				else
				{
					if (_hour < 12)
					{
						Pm = false;
						_12hour = _hour;
					}
					else
					{
						Pm = true;
						_12hour = _hour - 12;
					}
					if (_12hour == 0) _12hour = 12;
				}
			}

			#endregion

			#region Base properties and methods

			internal override void GetText(StringBuilder sb)
			{
				Start = sb.Length;
				// Only an unselected field rereads TimeInfo, so a selected field shows typed
				// digits that are not yet flushed.
				if (!Selected)
				{
					_hour = TimeInfo.Hour;
					UpdateHourFields();
				}
				// The leading zero is hidden during editing, so a typed "1" shows as "1" until the
				// field is left.
				if (!EditMode && LeadingZero && _12hour < 10)
				{
					sb.Append('0');
				}
				sb.Append(_12hour);
				Length = sb.Length - Start;
			}

			internal override void OnEnter()
			{
				base.OnEnter();
				_hour = TimeInfo.Hour;
				UpdateHourFields();
			}

			internal override void Update(bool stopEditMode)
			{
				// Only edited values are written; the hour is read back after base.Update in case
				// the time was reverted.
				if (EditMode)
				{
					TimeInfo.Hour = _hour;
					base.Update(stopEditMode);
					_hour = TimeInfo.Hour;
					UpdateHourFields();
				}
			}

			internal override void Inc()
			{
				// Steps wrap around the day, 23 to 0 and 0 to 23, and are flushed at once with
				// edit mode ended.
				if (_hour < 23)
					_hour++;
				else
					_hour = 0;
				EditMode = true;
				TimeInfo.Changed = true;
				Update(true);
			}

			internal override void Dec()
			{
				if (_hour > 0)
					_hour--;
				else
					_hour = 23;
				EditMode = true;
				TimeInfo.Changed = true;
				Update(true);
			}

			internal override DateTimeKeyPressResult OnKeyPress(KeyPressEventArgs e)
			{
				DateTimeKeyPressResult result = DateTimeKeyPressResult.Handled;
				bool update = false;
				bool decoded = true;

				// Digits build a two-digit hour while EditMode is set and the result stays under
				// 24; otherwise the digit starts a new value. A digit above 2, or a completed
				// "0x", moves to the next field. Trace in 12-hour mode at 21:00: '1' gives 1,
				// which PM makes 13; a second '1' reduces 13 to 1, builds 11 and moves on, and PM
				// makes 23, shown as 11 PM.
				if (e.KeyChar >= '0' && e.KeyChar <= '9')
				{
					int pressedNum = e.KeyChar - '0';
					if (!Mode24 && _hour > 12)
					{
						_hour -= 12;
					}
					
					int val = _hour * 10 + pressedNum;
					bool wasZeroMode = ZeroMode;

					if (EditMode && val < 24)
					{
						_hour = val;
					}
					else
					{
						_hour = pressedNum;
						if (pressedNum == 0)
						{
							wasZeroMode = false;
							ZeroMode = true;
						}
					}
					EditMode = true;
					if (wasZeroMode || _hour > 2)
					{
						ZeroMode = false;
						result = DateTimeKeyPressResult.NextField;
					}
					update = true;
				}
				else if (e.KeyChar == (int)Keys.Back && EditMode)
				{
					ZeroMode = false;
					if (!Mode24)
					{
						_hour = _12hour;
					}
					if (_hour > 10)
					{
						_hour /= 10;
						update = true;
					}
					else
					{
						EditMode = false;
						_hour = TimeInfo.Hour;
					}
				}
				else
				{
					decoded = false;
					result = DateTimeKeyPressResult.Unhandled;
				}

				// A typed hour keeps the current AM or PM half in 12-hour mode.
				if (update && !Mode24 && Pm && _hour < 12)
				{
					_hour += 12;
				}
				if (decoded)
				{
					UpdateHourFields();
				}

				return result;
			}

			#endregion
		}

		private class MinuteField : TimeField
		{
			private int _minute;

			internal MinuteField(bool leadingZero)
			{
				LeadingZero = leadingZero;
				IsSelectable = true;
			}

			#region Base properties and methods

			internal override void GetText(StringBuilder sb)
			{
				Start = sb.Length;
				if (!Selected) _minute = TimeInfo.Minute;
				if (!EditMode && LeadingZero && _minute < 10)
				{
					sb.Append('0');
				}
				sb.Append(_minute);
				Length = sb.Length - Start;
			}

			internal override void OnEnter()
			{
				base.OnEnter();
				_minute = TimeInfo.Minute;
			}

			internal override void Update(bool stopEditMode)
			{
				if (EditMode)
				{
					TimeInfo.Minute = _minute;
					base.Update(stopEditMode);
					_minute = TimeInfo.Minute;
				}
			}

			internal override void Inc()
			{
				// Steps wrap between 59 and 0 and are flushed at once.
				if (_minute < 59)
					_minute++;
				else
					_minute = 0;
				EditMode = true;
				TimeInfo.Changed = true;
				Update(true);
			}

			internal override void Dec()
			{
				if (_minute > 0)
					_minute--;
				else
					_minute = 59;
				EditMode = true;
				TimeInfo.Changed = true;
				Update(true);
			}

			internal override DateTimeKeyPressResult OnKeyPress(KeyPressEventArgs e)
			{
				DateTimeKeyPressResult result = DateTimeKeyPressResult.Handled;

				// Same scheme as the hour field, with a limit of 60. "4" then "5" builds 45 and
				// moves on, "7" moves on at once because no minute begins with 7, and "0" waits
				// for a second digit. Typed minutes reach TimeInfo only when Update runs.
				if (e.KeyChar >= '0' && e.KeyChar <= '9')
				{
					int pressedNum = e.KeyChar - '0';
					int val = _minute * 10 + pressedNum;
					bool wasZeroMode = ZeroMode;

					if (EditMode && val < 60)
					{
						_minute = val;
					}
					else
					{
						_minute = pressedNum;
						if (pressedNum == 0)
						{
							wasZeroMode = false;
							ZeroMode = true;
						}
					}
					EditMode = true;
					if (wasZeroMode || _minute > 5)
					{
						ZeroMode = false;
						result = DateTimeKeyPressResult.NextField;
					}
				}
				else if (e.KeyChar == (int)Keys.Back && EditMode)
				{
					// Backspace drops the last digit of values above 10; otherwise it restores the
					// stored minute.
					ZeroMode = false;
					if (_minute > 10)
					{
						_minute /= 10;
					}
					else
					{
						EditMode = false;
						_minute = TimeInfo.Minute;
					}
				}
				else
				{
					result = DateTimeKeyPressResult.Unhandled;
				}
				return result;
			}

			#endregion
		}

		private class SecondField : TimeField
		{
			private int _second;

			internal SecondField(bool leadingZero)
			{
				LeadingZero = leadingZero;
				IsSelectable = true;
			}

			#region Base properties and methods

			internal override void GetText(StringBuilder sb)
			{
				Start = sb.Length;
				if (!Selected) _second = TimeInfo.Second;
				if (!EditMode && LeadingZero && _second < 10)
				{
					sb.Append('0');
				}
				sb.Append(_second);
				Length = sb.Length - Start;
			}

			internal override void OnEnter()
			{
				base.OnEnter();
				_second = TimeInfo.Second;
			}

			internal override void Update(bool stopEditMode)
			{
				if (EditMode)
				{
					TimeInfo.Second = _second;
					base.Update(stopEditMode);
					_second = TimeInfo.Second;
				}
			}

			internal override void Inc()
			{
				// Steps wrap between 59 and 0 and are flushed at once.
				if (_second < 59)
					_second++;
				else
					_second = 0;
				EditMode = true;
				TimeInfo.Changed = true;
				Update(true);
			}

			internal override void Dec()
			{
				if (_second > 0)
					_second--;
				else
					_second = 59;
				EditMode = true;
				TimeInfo.Changed = true;
				Update(true);
			}

			internal override DateTimeKeyPressResult OnKeyPress(KeyPressEventArgs e)
			{
				DateTimeKeyPressResult result = DateTimeKeyPressResult.Handled;

				if (e.KeyChar >= '0' && e.KeyChar <= '9')
				{
					// Typed like minutes; for example, "0" then "8" gives 8 and moves on through
					// ZeroMode.
					int pressedNum = e.KeyChar - '0';
					int val = _second * 10 + pressedNum;
					bool wasZeroMode = ZeroMode;

					if (EditMode && val < 60)
					{
						_second = val;
					}
					else
					{
						_second = pressedNum;
						if (pressedNum == 0)
						{
							wasZeroMode = false;
							ZeroMode = true;
						}
					}
					EditMode = true;
					if (wasZeroMode || _second > 5)
					{
						ZeroMode = false;
						result = DateTimeKeyPressResult.NextField;
					}
				}
				else if (e.KeyChar == (int)Keys.Back && EditMode)
				{
					ZeroMode = false;
					if (_second > 10)
					{
						_second /= 10;
					}
					else
					{
						EditMode = false;
						_second = TimeInfo.Second;
					}
				}
				else
				{
					result = DateTimeKeyPressResult.Unhandled;
				}
				return result;
			}

			#endregion
		}

		private class AMPMField : TimeField
		{
			/// <summary>
			/// Keeps its own copy of the full hour, because switching halves changes the hour.
			/// </summary>
			private int _hour;

			internal AMPMField(bool oneChar)
			{
				OneChar = oneChar;
				IsSelectable = true;
			}

			#region Base properties and methods

			internal override void GetText(StringBuilder sb)
			{
				Start = sb.Length;
				if (!Selected)
				{
					_hour = TimeInfo.Hour;
				}
				DateTimeFormatInfo dtfi = this.TimeInfo.DTFormat;
				// When the culture has no AM designator the field writes nothing and has length 0;
				// a single 't' writes only the first character.
				if (!String.IsNullOrEmpty(dtfi.AMDesignator))
				{
					string ampm = _hour < 12 ? dtfi.AMDesignator : dtfi.PMDesignator;
					if (OneChar)
					{
						sb.Append(ampm[0]);
					}
					else
					{
						sb.Append(ampm);
					}
				}
				Length = sb.Length - Start;
			}

			internal override void OnEnter()
			{
				base.OnEnter();
				_hour = TimeInfo.Hour;
			}

			internal override void Update(bool stopEditMode)
			{
				if (EditMode)
				{
					TimeInfo.Hour = _hour;
					base.Update(stopEditMode);
					_hour = TimeInfo.Hour;
				}
			}

			internal override void Inc()
			{
				// Both steps switch halves by 12 hours, so 9 becomes 21 and 21 becomes 9.
				_hour += (_hour < 12 ? 12 : -12);
				EditMode = true;
				TimeInfo.Changed = true;
				Update(true);
			}

			internal override void Dec()
			{
				_hour += (_hour < 12 ? 12 : -12);
				EditMode = true;
				TimeInfo.Changed = true;
				Update(true);
			}

			internal override DateTimeKeyPressResult OnKeyPress(KeyPressEventArgs e)
			{
				// Keys are matched case-insensitively against the first characters of the
				// designators, or 'A' and 'P' when the culture has none. A match sets the half and
				// moves on, and the AM test runs first. Backspace restores the stored hour.
				char am = 'A';
				char pm = 'P';
				DateTimeFormatInfo dtfi = this.TimeInfo.DTFormat;
				if (!String.IsNullOrEmpty(dtfi.AMDesignator))
				{
					am = dtfi.AMDesignator[0];
					pm = dtfi.PMDesignator[0];
				}

				DateTimeKeyPressResult result = DateTimeKeyPressResult.Unhandled;
				if (TimeInfo.CharsEqual(e.KeyChar, am))
				{
					if (_hour >= 12) _hour -= 12;
					EditMode = true;
					result = DateTimeKeyPressResult.NextField;
				}
				else if (TimeInfo.CharsEqual(e.KeyChar, pm))
				{
					if (_hour < 12) _hour += 12;
					EditMode = true;
					result = DateTimeKeyPressResult.NextField;
				}
				else if (e.KeyChar == (int)Keys.Back && EditMode)
				{
					EditMode = false;
					_hour = TimeInfo.Hour;
					result = DateTimeKeyPressResult.Handled;
				}
				return result;
			}

			#endregion
		}

		#endregion 
	}
}
