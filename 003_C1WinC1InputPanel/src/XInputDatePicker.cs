/*
 * Implements a date input made of a text box, split into editable date fields, plus a drop-down
 * calendar. PrepareFormat turns the format string into an ordered list of DateField segments that
 * all share one DateInfo edit buffer. UpdateAll rebuilds the text from those segments and selects
 * the active one. Keyboard, mouse and wheel handlers move the active field and call its Inc, Dec
 * or OnKeyPress, which change the buffer. The committed value in _value and ValueIsEmpty is
 * replaced only by CommitChanges, after the Validating event passes. _changeMode is set around
 * each programmatic text write, so TextBox_TextChanged can tell its own updates from typed or
 * pasted text.
 */
using System;
using System.Text;
using System.Drawing;
using System.Windows.Forms;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Collections.Specialized;

using C1.Framework;

namespace C1.Win.C1InputPanel
{
	#region XInputDatePicker
	#region XInputDatePicker

	internal class XInputDatePicker : XInputDropDown
	{
		internal XInputDatePicker(InputDatePicker inputDatePicker) : base(inputDatePicker)
		{
			// The buffer starts empty and uses the current culture. The fields that edit it exist
			// only after PrepareFormat has run.
			_dateInfo = new DateInfo();
		}

		private DockPanel _contentPanel;
		private InputTextBoxElement _textArea;
		private RowPanel _textBoxDropDownArrow;
		private HorizontalAlignment _textAlign;

		/// <summary>
		/// An empty format means the culture's short date pattern; see PrepareFormat.
		/// </summary>
		private string _dateFormat = string.Empty;
		/// <summary>
		/// The committed date. Both setters store only the date part, so the time of day is never
		/// kept here.
		/// </summary>
		private DateTime _value = DateTime.Now.Date;
		private DateInfo _dateInfo;
		/// <summary>
		/// Segments in display order. Their Start and Length offsets are refreshed on each
		/// UpdateAll and used for selection and caret hit-testing.
		/// </summary>
		private List<DateField> _fields = new List<DateField>();
		/// <summary>
		/// Index of _activeField within _fields, or -1 when no field is active.
		/// </summary>
		private int _fieldIndex = -1;
		private DateField _activeField;
		/// <summary>
		/// Stays Unknown except while UpdateAll writes the text box. TextBox_TextChanged reads it
		/// to decide whether to reparse the text or only refresh the calendar and raise
		/// ValueChanged.
		/// </summary>
		private DateTimeTextChangeMode _changeMode;
		private bool _showToday = true;

		protected override void Initialize()
		{
			base.Initialize();

			// The drop-down button is docked right, the text area fills the rest, and the arrow
			// glyph sits inside the button.
			_contentPanel = new HitTestableDockPanel(this);
			_textArea = new InputTextBoxElement(this);
			_textBoxDropDownArrow = new RowPanel();
			Children.Add(_contentPanel);
			_contentPanel.AddChild(DropDownElement, DockStyle.Right);
			_contentPanel.AddChild(_textArea, DockStyle.Fill);
			DropDownElement.Children.Add(_textBoxDropDownArrow);

			// The text box is single-line, and every edit goes through the key and mouse handlers
			// wired below.
			TextBox txt = _textArea.TextBox;
			txt.MaxLength = 250;
			txt.Multiline = false;
			txt.AcceptsReturn = false;
			txt.AcceptsTab = false;
			txt.TabStop = false;
			txt.Click += new EventHandler(TextBox_Click);
			txt.DoubleClick += new EventHandler(TextBox_DoubleClick);
			txt.KeyDown += new KeyEventHandler(TextBox_KeyDown);
			txt.KeyPress += new KeyPressEventHandler(TextBox_KeyPress);
			txt.KeyUp += new KeyEventHandler(TextBox_KeyUp);
			txt.GotFocus += new EventHandler(TextBox_GotFocus);
			txt.LostFocus += new EventHandler(TextBox_LostFocus);
			txt.TextChanged += new EventHandler(TextBox_TextChanged);
			txt.MouseDown += new MouseEventHandler(TextBox_MouseDown);
			txt.MouseMove += new MouseEventHandler(TextBox_MouseMove);
			txt.MouseUp += new MouseEventHandler(TextBox_MouseUp);
		}

		protected override Control HostedControl
		{
			get
			{
				return _textArea.TextBox;
			}
		}

		/// <summary>
		/// Update(false) pushes any digits typed into the active field into the buffer without
		/// leaving edit mode. The result is the buffer date, not _value, plus the time from a bound
		/// time picker (GetValueFromBinding). An empty buffer yields DateTime.MinValue plus that
		/// time.
		/// </summary>
		internal DateTime Value
		{
			get
			{
				if (_activeField != null)
					_activeField.Update(false);
				return _dateInfo.GetDate().Add(GetValueFromBinding());
			}
			set
			{
				// Leave(false) discards half-typed field input before the buffer is reloaded.
				// SetDate redraws in ValueUpdated mode, so ValueChanged is raised.
				Leave(false);
				ValueIsEmpty = false;
				_value = value.Date;
				SetDate();
			}
		}

		internal DateTime EditableValue
		{
			get
			{
				// Leave(true) commits the active field's pending digits into the buffer before it
				// is read. An empty buffer reports today.
				Leave(true);
				return _dateInfo.IsEmpty ? DateTime.Now.Date : _dateInfo.GetDate();
			}
			set
			{
				// The comparison uses the full DateTime, while GetDate has a zero time, so a value
				// carrying a time always counts as a change. The buffer is only marked Changed
				// here; it is committed later by Enter, validation or the calendar.
				if (!ReadOnly && (_dateInfo.IsEmpty || value != _dateInfo.GetDate()))
				{
					_dateInfo.SetDate(value);
					_dateInfo.IsEmpty = false;
					_dateInfo.Changed = true;
					UpdateAll(DateTimeTextChangeMode.ValueUpdated);
				}
			}
		}

		internal DateTime InnerValue
		{
			get { return _value; }
		}

		internal bool ValueIsNull
		{
			get
			{
				// While the user is editing (validating, focused or dropped down), emptiness comes
				// from the buffer; otherwise it comes from the committed flag.
				return InValidating || HasFocus || IsDroppedDown ? _dateInfo.IsEmpty : ValueIsEmpty;
			}
			set
			{
				Leave(false);
				// Going from empty to non-empty resets the committed date to today instead of
				// bringing back the earlier date.
				if (ValueIsEmpty && !value)
					_value = DateTime.Now.Date;
				ValueIsEmpty = value;
				SetDate();
			}
		}

		internal string Format
		{
			get { return _dateFormat; }
			set
			{
				// Null is stored as empty. During component initialization the fields are not
				// rebuilt, but FormatChanged is still raised.
				if (value == null) value = string.Empty;
				if (value != _dateFormat)
				{
					_dateFormat = value;
					if (!InputComponent.Initializing) PrepareFormat();
					InputDatePicker.RaiseFormatChanged();
				}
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

		internal bool ShowToday
		{
			get { return _showToday; }
			set
			{
				_showToday = value;
			}
		}

		internal DateTimeFormatInfo DateFormat
		{
			get { return _dateInfo.DTFormat; }
		}

		internal TextBox TextBoxControl
		{
			get { return _textArea.TextBox; }
		}

		internal bool ReadOnly
		{
			get { return _textArea.ReadOnly; }
			set { DropDownElement.Enabled = !value; _textArea.ReadOnly = value; }
		}

		internal string CueBanner
		{
			get { return _textArea.CueBanner; }
			set { _textArea.CueBanner = value; }
		}

		internal override int ElementHeight
		{
			// -1 signals automatic height; the same convention is used for width below.
			get { return !_contentPanel.AutoHeight ? _contentPanel.Height : -1; }
			set { _contentPanel.Height = value; }
		}

		internal override int ElementWidth
		{
			get { return !_contentPanel.AutoWidth ? _contentPanel.Width : -1; }
			set { _contentPanel.Width = value; }
		}

		internal override Element ContentElement
		{
			get { return _contentPanel; }
		}

		internal override bool DropDownIsEmpty
		{
			get { return false; }
		}

		internal override XInputDropDownPane CreateDropDownPane()
		{
			return new XInputDatePickerPane(this);
		}

		internal override BasePopupForm CreatePopupForm()
		{
			return new DatePickerPopupForm(this);
		}

		/// <summary>
		/// Returns true when ds.Name is one of the four style names filled in here, and false for
		/// any other name.
		/// </summary>
		protected override bool UpdateStyle(DynamicStyle ds, Element te)
		{
			XStyleSet xss = (XStyleSet)ds.Owner;
			InputStyle istyle = xss.InputStyle;
			StyleColorSet colorSet = istyle.ColorSet;
			InputDropDownElement iddElement = DropDownElement;
			switch (ds.Name)
			{
				// The box uses the hot border while hovered, focused or dropped down, so it stays
				// highlighted while the calendar is open.
				case "BoxElement":
					ds.Border = new Thickness(1, 1, 1, 1);
					if (!IsEnabled)
					{
						ds.BorderBrush = colorSet.GetBrush(StyleColor.BoxDisabledBorder);
						ds.BackBrushProvider = colorSet.GetBrushProvider(StyleColor.BoxDisabledBackground);
					}
					else if (_contentPanel.IsHot || HasFocus || IsDroppedDown)
					{
						ds.BorderBrush = colorSet.GetBrush(StyleColor.BoxHotBorder);
						ds.BackBrushProvider = colorSet.GetBrushProvider(StyleColor.BoxBackground);
					}
					else
					{
						ds.BorderBrush = colorSet.GetBrush(StyleColor.BoxBorder);
						ds.BackBrushProvider = colorSet.GetBrushProvider(StyleColor.BoxBackground);
					}
					return true;

				case "ComboTextBox":
					if (IsEnabled)
					{
						ds.ForeColor = InputComponent.Style.GetForeColor(colorSet[StyleColor.BoxText]);
						ds.BackBrushProvider = colorSet.GetBrushProvider(StyleColor.BoxBackground);
					}
					else
					{
						ds.ForeColor = colorSet[StyleColor.BoxDisabledText];
						ds.BackBrushProvider = colorSet.GetBrushProvider(StyleColor.BoxDisabledBackground);
					}
					return true;

				// The button looks pressed while the calendar is open. When hot, it gets only a
				// one-pixel left border that separates it from the text.
				case "DatePickerDropDown":
					if (IsDroppedDown)
						ds.BackBrushProvider = istyle.BrushSet.GetBrushProvider(StyleBrush.ButtonPressed);
					else if (iddElement.IsHot)
					{
						ds.Border = new Thickness(1, 0, 0, 0);
						ds.BorderBrush = colorSet.GetBrush(StyleColor.BoxHotBorder);
						ds.BackBrushProvider = istyle.BrushSet.GetBrushProvider(StyleBrush.ButtonHot);
					}
					return true;

				case "DropDownArrow":
					ds.BackImage = istyle.GlyphSet.GetColored(StyleGlyph.CalendarDropDown,
						colorSet[IsDroppedDown ? StyleColor.ButtonPressedGlyph :
						!iddElement.IsEnabled ? StyleColor.ButtonDisabledGlyph :
						iddElement.IsHot ? StyleColor.ButtonHotGlyph :
						StyleColor.ButtonGlyph], false);
					return true;
			}
			return false;
		}

		internal override void ApplyStyleSet(XStyleSet xss)
		{
			// The first call switches to custom mode and flags the drop-down element as
			// custom-styled; later calls only restyle.
			if (!CustomMode)
			{
				CustomMode = true;
				DropDownElement.SetFlags(ElementFlags.HasCustomStyle, true);
			}
			UpdateHW();

			InputStyle istyle = xss.InputStyle;
			CustomStyle cs = InputComponent.Style;

			Style = cs.GetElementStyle(this, xss[XCoreStyles.TopAlignedContents]);
			_contentPanel.Style = xss[XCoreStyles.BoxElement];
			Style s = cs.GetTextStyle(xss[XElementStyles.ComboTextBox], true);
			// Any value other than Left or Right centres the text.
			switch (_textAlign)
			{
				case HorizontalAlignment.Left:
					s.HorizontalAlignment = Alignment.Near;
					break;
				case HorizontalAlignment.Right:
					s.HorizontalAlignment = Alignment.Far;
					break;
				default:
					s.HorizontalAlignment = Alignment.Center;
					break;
			}
			_textArea.Style = s;
			DropDownElement.Style = xss[XElementStyles.DatePickerDropDown];
			_textBoxDropDownArrow.Style = xss[XCoreStyles.DropDownArrow];
			_textBoxDropDownArrow.Size = _textBoxDropDownArrow.Style.Inflate(xss.ZoomSize(istyle.GlyphSet.GetSize(StyleGlyph.CalendarDropDown)));
		}

		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			CustomMode = false;
			UpdateHW();

			CustomStyle cs = InputComponent.Style;

			Style = cs.CustomizeStyle(tss[CoreStyles.TopAlignedElement]);
			UpdatePadding();
			_contentPanel.Style = tss[CoreStyles.OuterElement];

			// Alignment is set on a clone, so the component's own CustomStyle keeps its settings.
			// Vertical alignment is forced to Near.
			CustomStyle cs2 = cs.Clone();
			cs2.VerticalAlign = InputContentAlignment.Near;
			switch (TextAlign)
			{
				case HorizontalAlignment.Left:
					cs2.HorizontalAlign = InputContentAlignment.Near;
					break;
				case HorizontalAlignment.Center:
					cs2.HorizontalAlign = InputContentAlignment.Center;
					break;
				case HorizontalAlignment.Right:
					cs2.HorizontalAlign = InputContentAlignment.Far;
					break;
			}
			Style s = cs2.CustomizeStyle(tss[ComboBoxStyles.TextArea]);
			s.BackImage = tss.Theme.ComboBoxTextArea;
			s.Disabled.BackImage = tss.Theme.ComboBoxTextAreaDisabled;
			s.Hot.BackImage = tss.Theme.ComboBoxTextAreaHot;
			_textArea.Style = s;
			s = tss[CoreStyles.DropDownDateElement].Clone();
			s.BackImage = tss.Theme.ComboBoxDropDown;
			s.Hot.BackImage = tss.Theme.ComboBoxDropDownHot;
			s.Pressed.BackImage = tss.Theme.ComboBoxDropDownPressed;
			s.Disabled.BackImage = tss.Theme.ComboBoxDropDownDisabled;
			DropDownElement.Style = s;
			// The button width is 30 scaled by the theme zoom.
			DropDownElement.Width = tss.Zoom(30);
			_textBoxDropDownArrow.Style = tss[CoreStyles.DropDownDateArrow];
			_textBoxDropDownArrow.Size = tss.ZoomSize(_textBoxDropDownArrow.Style.BackImage.Size);
		}

		internal override void OnHotChanged()
		{
			// In custom mode UpdateStyle reads the hot state itself, so a repaint is enough. In
			// theme mode the background images are swapped on the current Style objects.
			if (CustomMode)
			{
				Invalidate();
			}
			else
			{
				Style a1 = DropDownElement.Style;
				Style a2 = _textArea.Style;
				C1InputPanel panel = InputComponent.InputPanel;
				if (panel != null && a1 != null && a2 != null)
				{
					InputTheme.StyleSet tss = panel.ThemeStyleSet;
					Style s3 = tss[ComboBoxStyles.TextArea];
					if (_contentPanel.IsHot || HasFocus || IsDroppedDown)
					{
						a1.BackImage = tss.Theme.ComboBoxDropDownEditorHot;
						a2.BackImage = tss.Theme.ComboBoxTextAreaHot;
						a2.BackBrush = s3.Hot.BackBrush;
					}
					else
					{
						a1.BackImage = tss.Theme.ComboBoxDropDown;
						a2.BackImage = tss.Theme.ComboBoxTextArea;
						a2.BackBrush = s3.BackBrush;
					}
					Invalidate();
				}
			}
		}

		protected override void OnStateChanged(ElementFlags oldFlags)
		{
			// Enabled equal to the old Disabled bit means the enabled state flipped; only then is
			// a repaint needed. The null check covers calls made before Initialize.
			if (_textArea != null && Enabled == ((oldFlags & ElementFlags.Disabled) == ElementFlags.Disabled))
				Invalidate();
		}

		public override void OnValidating(CancelEventArgs e)
		{
			// The pending field input is committed first. Base validation runs only when the
			// buffer changed or the previous validation failed. A cancel keeps the uncommitted
			// buffer and records the failure; a success commits the buffer.
			Leave(true);
			Validated = true;
			if (_dateInfo.Changed || ValidationFailed)
			{
				ValidationFailed = false;
				base.OnValidating(e);
				if (e.Cancel)
				{
					ValidationFailed = true;
					Validated = false;
				}
				else if (_dateInfo.Changed)
				{
					CommitChanges();
				}
			}
		}

		/// <summary>
		/// Navigation keys are claimed only when editable. Return and Escape are claimed only while
		/// focused with an uncommitted change; otherwise base.IsInputKey decides.
		/// </summary>
		public override bool IsInputKey(Keys keyData)
		{
			if (ReadOnly)
			{
				if (HasFocus && _dateInfo.Changed && (keyData == Keys.Return || keyData == Keys.Escape))
					return true;
			}
			else
				switch (keyData)
				{
					case Keys.Left:
					case Keys.Right:
					case Keys.Up:
					case Keys.Down:
					case Keys.Home:
					case Keys.End:
					case Keys.Delete:
						return true;
					default:
						if (HasFocus && _dateInfo.Changed && (keyData == Keys.Return || keyData == Keys.Escape))
							return true;
						break;
				}
			return base.IsInputKey(keyData);
		}

		internal override void OnDroppingDown()
		{
			// Field input is committed first, so the calendar opens on the buffer date.
			Leave(true);
			DatePickerPane.Calendar.UpdateCalendar(true);
			base.OnDroppingDown();
		}

		internal override void OnDroppedDown()
		{
			base.OnDroppedDown();
			// Focus moves into the calendar after opening, and OnHotChanged keeps the box
			// highlighted.
			DatePickerPane.Calendar.Focus();
			OnHotChanged();
		}

		internal override void OnCloseUp()
		{
			base.OnCloseUp();
			_textArea.SelectAll();
			OnHotChanged();
		}

		public override void OnGotFocus(EventArgs e)
		{
			base.OnGotFocus(e);
			// GotFocus is not raised again when focus moves inside the popup or while the panel
			// has focus pending. Focus is always forwarded to the text box.
			if ((PopupForm == null || !PopupForm.InternalFocusMovement) && !(HostControl is C1InputPanel && ((C1InputPanel)HostControl).PendingFocus))
			{
				InputComponent.RaiseGotFocus();
			}
			_textArea.TextBox.Focus();
		}

		public override void OnLostFocus(EventArgs e)
		{
			if (PopupForm == null || !PopupForm.InternalFocusMovement)
			{
				InputComponent.RaiseLostFocus();
			}
		}

		internal override bool HandleMouseWheel(MouseEventArgs e)
		{
			// Wheel down decrements and wheel up increments the active field. A zero delta reports
			// false.
			return e.Delta < 0 ? DecrementValue(DateTimeTextChangeMode.ValueUpdated) : e.Delta > 0 ? IncrementValue(DateTimeTextChangeMode.ValueUpdated) : false;
		}

		#region Inner implementation

		internal override void UpdateCultureInfo()
		{
			// A culture change rebuilds the field list, because names, separators and standard
			// patterns depend on the culture.
			PrepareFormat();
		}

		private XInputDatePickerPane DatePickerPane
		{
			get { return (XInputDatePickerPane)DropDownPane; }
		}

		private DatePickerPopupForm DatePickerPopupForm
		{
			get { return (DatePickerPopupForm)PopupForm; }
		}

		private InputDatePicker InputDatePicker
		{
			get { return (InputDatePicker)InputComponent; }
		}

		/// <summary>
		/// Finds this component's active "BoundValue" or "Value" binding that has a data source and
		/// member. It then scans the panel for an InputTimePicker whose "BoundValue" binding uses
		/// the same data source object and member. Example: date and time pickers both bound to the
		/// same ShipDate column: the first such time picker with a value supplies the time.
		/// Otherwise the result is TimeSpan.Zero.
		/// </summary>
		private TimeSpan GetValueFromBinding()
		{
			Binding dateBinding = null;
			Binding timeBinding = null;
			if (InputComponent.DataBindings.Count > 0)
			{
				foreach (Binding bind in InputComponent.DataBindings)
				{
					if (bind.IsBinding)
					{
						if (bind.PropertyName == "BoundValue" || bind.PropertyName == "Value")
						{
							object ds = bind.DataSource;
							BindingMemberInfo bmi = bind.BindingMemberInfo;
							string bm = bmi.BindingMember;
							if (ds != null && bm != null)
							{
								dateBinding = bind;
								break;
							}
						}
					}
				}
			}
			if (dateBinding != null)
			{
				object oDS = dateBinding.DataSource;
				BindingMemberInfo oBMI = dateBinding.BindingMemberInfo;
				string oBM = oBMI.BindingMember;
				if (oDS != null && oBM != null)
				{
					C1InputPanel panel = InputComponent.InputPanel;
					if (panel != null && panel.Items != null && panel.Items.Count > 0)
					{
						for (int i = 0; i < panel.Items.Count; i++)
						{
							InputTimePicker itp = panel.Items[i] as InputTimePicker;
							if (itp != null)
							{
								bool found = false;
								if (itp.DataBindings.Count > 0)
								{
									foreach (Binding bind in itp.DataBindings)
									{
										if (bind.PropertyName == "BoundValue" && bind.IsBinding)
										{
											object tDS = bind.DataSource;
											BindingMemberInfo tBMI = bind.BindingMemberInfo;
											string tBM = tBMI.BindingMember;
											// The data sources must be the same reference, and the
											// member strings must be equal.
											if (tDS == oDS && tBM == oBM)
											{
												found = true;
												break;
											}
										}
									}
								}
								if (found && !itp.ValueIsNull)
								{
									return itp.XInputTimePicker.InnerValue;
								}
							}
						}
					}
				}
			}
			return TimeSpan.Zero;
		}

		/// <summary>
		/// Fills an empty, editable buffer with today and marks it changed. Returning true lets
		/// IncrementValue and DecrementValue skip their step, so pressing Up on an empty box shows
		/// today, not tomorrow.
		/// </summary>
		private bool SetEmptyDate()
		{
			bool r = false;
			if (_dateInfo.IsEmpty && !ReadOnly)
			{
				_dateInfo.SetDate(DateTime.Now);
				_dateInfo.IsEmpty = false;
				_dateInfo.Changed = true;
				r = true;
			}
			return r;
		}

		private void SetDate()
		{
			// Reloads the buffer from the committed value, which clears Changed, and redraws in
			// ValueUpdated mode.
			_dateInfo.SetData(_value, ValueIsEmpty);
			UpdateAll(DateTimeTextChangeMode.ValueUpdated);
		}

		/// <summary>
		/// Sets _changeMode only around the Text assignment, so the TextChanged it triggers is
		/// treated as internal. Each GetText call records its field's Start and Length, which the
		/// selection below then uses.
		/// </summary>
		private void UpdateAll(DateTimeTextChangeMode mode)
		{
			if (_dateInfo.IsEmpty)
			{
				_changeMode = mode;
				_textArea.Text = string.Empty;
				_changeMode = DateTimeTextChangeMode.Unknown;
			}
			else
			{
				StringBuilder sb = new StringBuilder();
				for (int i = 0; i < _fields.Count; i++)
					_fields[i].GetText(sb);
				_changeMode = mode;
				_textArea.Text = sb.ToString();
				_changeMode = DateTimeTextChangeMode.Unknown;
				// Selecting the active field's span is what shows the user which part Up, Down and
				// typing will change.
				if (_activeField != null)
					TextBoxControl.Select(_activeField.Start, _activeField.Length);
				else
					TextBoxControl.Select(0, 0);
			}
		}

		/// <summary>
		/// Returns false only when read-only. With no active field, the first selectable field is
		/// entered before stepping.
		/// </summary>
		private bool IncrementValue(DateTimeTextChangeMode mode)
		{
			bool result = false;
			if (!ReadOnly)
			{
				bool empty = SetEmptyDate();
				if (_activeField == null)
					EnterFirstField();
				if (!empty && _activeField != null)
					_activeField.Inc();
				UpdateAll(mode);
				result = true;
			}
			return result;
		}

		private bool DecrementValue(DateTimeTextChangeMode mode)
		{
			bool result = false;
			if (!ReadOnly)
			{
				bool empty = SetEmptyDate();
				if (_activeField == null)
					EnterFirstField();
				if (!empty && _activeField != null)
					_activeField.Dec();
				UpdateAll(mode);
				result = true;
			}
			return result;
		}

		/// <summary>
		/// Commits or discards the active field's pending input. Afterwards no field is active, and
		/// every field's GetText shows the buffer values.
		/// </summary>
		private void Leave(bool commitChanges)
		{
			if (_activeField != null)
			{
				_activeField.Leave(commitChanges);
				_activeField = null;
			}
		}

		/// <summary>
		/// Only day, month and year fields are selectable. With none in the format, no field is
		/// active and _fieldIndex is -1. _activeField briefly points at non-selectable fields
		/// during the scan.
		/// </summary>
		private void EnterFirstField()
		{
			for (int i = 0; i < _fields.Count; i++)
			{
				_activeField = _fields[i];
				if (_activeField.IsSelectable)
				{
					_fieldIndex = i;
					_activeField.Enter();
					return;
				}
			}
			_fieldIndex = -1;
			_activeField = null;
		}

		private void EnterLastField()
		{
			for (int i = _fields.Count - 1; i >= 0; i--)
			{
				_activeField = _fields[i];
				if (_activeField.IsSelectable)
				{
					_fieldIndex = i;
					_activeField.Enter();
					return;
				}
			}
			_fieldIndex = -1;
			_activeField = null;
		}

		/// <summary>
		/// Moves to the next selectable field, committing the current one. Past the last one,
		/// loopField true wraps to the first field; false re-enters the last one. Example with
		/// M/d/yyyy on the year: Right wraps to the month, while auto-advance after typing four
		/// digits stays on the year.
		/// </summary>
		private void EnterNextField(bool loopField)
		{
			if (_activeField == null)
			{
				EnterFirstField();
				return;
			}

			for (int i = _fieldIndex + 1; i < _fields.Count; i++)
			{
				if (_fields[i].IsSelectable)
				{
					Leave(true);
					_activeField = _fields[i];
					_fieldIndex = i;
					_activeField.Enter();
					return;
				}
			}
			Leave(true);

			if (loopField)
				EnterFirstField();
			else
				EnterLastField();
		}

		/// <summary>
		/// Mirror of EnterNextField. loopField true wraps from the first field to the last; false
		/// stays on the first.
		/// </summary>
		private void EnterPreviousField(bool loopField)
		{
			if (_activeField == null)
			{
				EnterLastField();
				return;
			}

			for (int i = _fieldIndex - 1; i >= 0; i--)
			{
				if (_fields[i].IsSelectable)
				{
					Leave(true);
					_activeField = _fields[i];
					_fieldIndex = i;
					_activeField.Enter();
					return;
				}
			}
			Leave(true);

			if (loopField)
				EnterLastField();
			else
				EnterFirstField();
		}

		/// <summary>
		/// x accumulates each segment's end offset. The first selectable segment whose end is at or
		/// after the caret wins. Example "12/25/2024": caret 3 lands on the day (the separator is
		/// skipped), and caret 2 stays on the month, because a boundary belongs to the left field.
		/// The redraw snaps the selection to the whole field.
		/// </summary>
		private void EnterField(int position)
		{
			int x = 0;
			for (int i = 0; i < _fields.Count; i++)
			{
				DateField t = _fields[i];
				x += t.Length;
				if (position <= x && t.IsSelectable)
				{
					if (t != _activeField)
					{
						Leave(true);
						_activeField = t;
						_fieldIndex = i;
						_activeField.Enter();
					}
					break;
				}
			}
			UpdateAll(DateTimeTextChangeMode.TextUpdated);
		}

		private void UpdateCalendarIfNecessary()
		{
			if (IsDroppedDown)
			{
				DatePickerPane.Calendar.UpdateCalendar(true);
				PopupForm.ApplyTheme();
			}
		}

		/// <summary>
		/// Raises Validating. A cancel leaves the buffer uncommitted and returns false. With select
		/// false, only the validation events are raised and nothing is committed.
		/// </summary>
		private bool CommitChanges(bool select)
		{
			Validated = true;
			CancelEventArgs args = new CancelEventArgs(false);
			InputComponent.RaiseValidating(args);
			if (args.Cancel)
			{
				Validated = false;
				return false;
			}
			if (select)
			{
				CommitChanges();
				TextBoxControl.SelectAll();
			}
			InputComponent.RaiseValidated(EventArgs.Empty);
			return true;
		}

		private void CommitChanges()
		{
			ValueIsEmpty = _dateInfo.IsEmpty;
			// GetDate returns only the date part, so the committed value never carries a time.
			_value = _dateInfo.GetDate();
			_dateInfo.Changed = false;
			// The redraw uses TextUpdated mode, so committing does not raise ValueChanged again.
			UpdateAll(DateTimeTextChangeMode.TextUpdated);
			InputComponent.RaiseChangeCommitted();
		}

		private void CancelChanges()
		{
			// Restores the buffer from the committed value. The redraw is in ValueUpdated mode, so
			// ValueChanged is raised and an open calendar is refreshed.
			SetDate();
			InputComponent.RaiseChangeCanceled();
			TextBoxControl.SelectAll();
		}

		internal void CalendarCommitChanges()
		{
			// The popup is closed before committing. DateClick is raised even when nothing
			// changed, unless Validating cancels.
			IsDroppedDown = false;
			Leave(true);
			bool committed = true;
			if (_dateInfo.Changed)
				committed = CommitChanges(true);
			if (committed)
			{
				((InputDatePicker)InputComponent).RaiseDateClick();
			}
		}

		internal void CalendarCancelChanges()
		{
			IsDroppedDown = false;
			Leave(false);
			if (_dateInfo.Changed)
			{
				CancelChanges();
				// After an earlier failed validation, the validation events are raised again for
				// the restored value, without committing.
				if (ValidationFailed)
					CommitChanges(false);
			}
		}

		/// <summary>
		/// Standard one-letter formats expand to the culture's patterns, and any other string is
		/// read as a custom pattern. Each pass takes rep characters off the front of sb and turns
		/// them into one field. Example "dd.MM.yyyy" gives day, literal ".", month, literal ".",
		/// year.
		/// </summary>
		private void PrepareFormat()
		{
			_dateInfo.UpdateCulture(CultureInfo.CurrentCulture);
			InputDatePicker.RaisePrepareDateFormat();
			string fmt = _dateFormat;
			// These flags are reset and then set again when a month field is read: they record
			// whether a day or year field came before the month. Day entry uses them to choose
			// which months and years may absorb a day that does not fit.
			_dateInfo.DayBeforeMonth = false;
			_dateInfo.YearAtFirst = false;
			if (fmt.Length == 0 || fmt == "d")
				fmt = _dateInfo.DTFormat.ShortDatePattern;
			else if (fmt == "D")
				fmt = _dateInfo.DTFormat.LongDatePattern;
			else if (fmt == "m" || fmt == "M")
				fmt = _dateInfo.DTFormat.MonthDayPattern;
			else if (fmt == "y" || fmt == "Y")
				fmt = _dateInfo.DTFormat.YearMonthPattern;
			StringBuilder sb = new StringBuilder(fmt);
			StringBuilder cst = new StringBuilder(30);
			_fields.Clear();
			DateField dateField;
			int slen = sb.Length;
			while (slen > 0)
			{
				// A '%' before a single specifier letter is dropped, so "%d" alone becomes a day
				// field. A lone '%' falls into the literal branch.
				if (sb[0] == '%' && slen > 1 && (sb[1] == 'd' || sb[1] == 'D' || sb[1] == 'm' || sb[1] == 'M'
					|| sb[1] == 'y' || sb[1] == 'Y'))
				{
					sb.Remove(0, 1);
					slen--;
				}
				int rep = 1;
				char c = sb[0];
				switch (c)
				{
					// Runs of 'd' are not capped. One or two give the day of the month (two adds a
					// leading zero), three give the abbreviated weekday, and four or more give the
					// full weekday.
					case 'd':
						while (rep < slen && sb[rep] == 'd')
							rep++;
						if (rep < 3)
							dateField = new DayOfMonthField(rep == 2);
						else
							dateField = new DayOfWeekField(rep == 3);
						break;
					// The run is capped at four: M is numeric, MM is numeric with a leading zero,
					// MMM is the abbreviated name, MMMM is the full name. A fifth 'M' starts a new
					// field.
					case 'M':
						while (rep < slen && rep < 4 && sb[rep] == 'M')
							rep++;
						if (rep < 3)
							dateField = new MonthField(true, rep > 1, false);
						else
							dateField = new MonthField(false, false, rep == 3);
						for (int i = 0; i < _fields.Count; i++)
						{
							if (_fields[i] is DayOfMonthField)
								_dateInfo.DayBeforeMonth = true;
							if (_fields[i] is YearField)
								_dateInfo.YearAtFirst = true;
						}
						break;
					// y shows two digits without padding, yy pads to two, and yyyy shows four. A
					// run of three is treated as two.
					case 'y':
						while (rep < slen && rep < 4 && sb[rep] == 'y')
							rep++;
						if (rep == 3)
							rep = 2;
						if (rep < 4)
							dateField = new YearField(false, rep > 1);
						else
							dateField = new YearField(true, false);
						break;
					// '/' becomes the culture's date separator, read when the text is drawn.
					case '/':
						dateField = new DateSeparatorField();
						break;
					// Any other text up to the next d, M, y, '/' or '%' becomes one literal. A
					// backslash escapes the next character, and quoted spans are copied without
					// their quotes; an unclosed quote runs to the end. The first character is
					// always taken, so letters such as 'D' or 'Y' become literal text here.
					default:
						cst.Length = 0;
						rep = 0;
						while (rep < slen)
						{
							char ct = sb[rep];
							if (rep > 0 && (ct == 'd' || ct == 'M' || ct == 'y' || ct == '/' || ct == '%'))
								break;
							rep++;
							if (ct == '\\' && rep < slen)
							{
								cst.Append(sb[rep]);
								rep++;
							}
							else if (ct == '"')
							{
								for (; rep < slen && sb[rep] != '"'; rep++)
									cst.Append(sb[rep]);
								if (rep < slen)
									rep++;
							}
							else if (ct == '\'')
							{
								for (; rep < slen && sb[rep] != '\''; rep++)
									cst.Append(sb[rep]);
								if (rep < slen)
									rep++;
							}
							else
								cst.Append(ct);
						}
						dateField = new ConstantField(cst.ToString());
						break;
				}
				// Every field shares the one DateInfo, so an edit in one field is seen by all the
				// others.
				dateField.DateInfo = _dateInfo;
				_fields.Add(dateField);
				sb.Remove(0, rep);
				slen -= rep;
			}
			// Old field objects are gone, so no field stays active. The redraw uses TextUpdated
			// mode and does not raise ValueChanged.
			_fieldIndex = -1;
			_activeField = null;
			UpdateAll(DateTimeTextChangeMode.TextUpdated);
		}

		#endregion Inner implementation

		#region Eventos

		private void TextBox_Click(object sender, EventArgs e)
		{
			InputComponent.RaiseClick(true);
		}

		private void TextBox_DoubleClick(object sender, EventArgs e)
		{
			InputComponent.RaiseDoubleClick(true);
		}

		private void TextBox_TextChanged(object sender, EventArgs e)
		{
			InputComponent.RaiseTextChanged();
			// Only text not written by UpdateAll (typed, pasted or set from outside) is reparsed.
			// Unfocused changes go straight into the committed value. Focused changes go only into
			// the buffer and wait for a commit.
			if (_changeMode == DateTimeTextChangeMode.Unknown)
			{
				string text = TextBoxControl.Text;
				if (text.Length == 0)
				{
					if (!HasFocus)
						ValueIsNull = true;
					else
					{
						Leave(false);
						_dateInfo.IsEmpty = true;
						_dateInfo.Changed = true;
						InputDatePicker.RaiseValueChanged();
					}
				}
				else
				{
					DateTime dt;
					// NoCurrentDateDefault leaves a time-only string on 1/1/0001 rather than
					// today. Text that does not parse is replaced by redrawing the buffer.
					if (DateTime.TryParse(text, DateFormat, DateTimeStyles.NoCurrentDateDefault, out dt))
					{
						if (!HasFocus)
							Value = dt;
						else
						{
							Leave(false);
							_dateInfo.SetData(dt, false);
							_dateInfo.Changed = true;
							InputDatePicker.RaiseValueChanged();
							TextBoxControl.SelectAll();
						}
					}
					else
						UpdateAll(DateTimeTextChangeMode.TextUpdated);
				}
			}
			else if (_changeMode == DateTimeTextChangeMode.ValueUpdated)
			{
				// Internal value changes refresh an open calendar and raise ValueChanged.
				// TextUpdated redraws raise nothing.
				UpdateCalendarIfNecessary();
				InputDatePicker.RaiseValueChanged();
			}
		}

		private void TextBox_KeyDown(object sender, KeyEventArgs e)
		{
			// Client handlers see the key first; if they mark it handled, no editing takes place.
			InputComponent.RaiseKeyDown(e);
			if (!e.Handled)
			{
				// The property is read once here; the local copy shadows it for the rest of the
				// switch.
				bool ReadOnly = this.ReadOnly;
				switch (e.KeyData)
				{
					// Return commits the field, then validates and commits the buffer if it
					// changed. CommitChanges(true) also selects all the text.
					case Keys.Return:
						Leave(true);
						if (_dateInfo.Changed)
							CommitChanges(true);
						e.Handled = true;
						break;

					case Keys.Escape:
						// Escape discards both the field input and the buffer changes. After a
						// failed validation, validation is run again on the restored value.
						Leave(false);
						if (_dateInfo.Changed)
						{
							CancelChanges();
							if (ValidationFailed)
								CommitChanges(false);
						}
						e.Handled = true;
						break;

					// Left and Right wrap around the selectable fields.
					case Keys.Left:
						if (!ReadOnly)
						{
							EnterPreviousField(true);
							UpdateAll(DateTimeTextChangeMode.ValueUpdated);
							e.Handled = true;
						}
						break;

					// No read-only check is needed here, because IncrementValue and DecrementValue
					// return without changes when read-only; the key is still consumed.
					case Keys.Up:
						IncrementValue(DateTimeTextChangeMode.ValueUpdated);
						e.Handled = true;
						break;

					case Keys.Right:
						if (!ReadOnly)
						{
							EnterNextField(true);
							UpdateAll(DateTimeTextChangeMode.ValueUpdated);
							e.Handled = true;
						}
						break;

					case Keys.Down:
						DecrementValue(DateTimeTextChangeMode.ValueUpdated);
						e.Handled = true;
						break;

					// Home and End fill an empty date with today, then select the first or last
					// field.
					case Keys.Home:
						if (!ReadOnly)
						{
							Leave(true);
							SetEmptyDate();
							EnterFirstField();
							UpdateAll(DateTimeTextChangeMode.ValueUpdated);
							e.Handled = true;
						}
						break;

					case Keys.End:
						if (!ReadOnly)
						{
							Leave(true);
							SetEmptyDate();
							EnterLastField();
							UpdateAll(DateTimeTextChangeMode.ValueUpdated);
							e.Handled = true;
						}
						break;

					// The date is cleared only when the whole text is selected from the start. Any
					// other Delete is swallowed, so a field can never lose characters.
					case Keys.Delete:
						if (!ReadOnly && TextBoxControl.SelectionStart == 0)
						{
							int l = TextBoxControl.Text.Length;
							if (l > 0 && TextBoxControl.SelectionLength == l)
							{
								Leave(false);
								_dateInfo.IsEmpty = true;
								_dateInfo.Changed = true;
								UpdateAll(DateTimeTextChangeMode.ValueUpdated);
							}
						}
						e.Handled = true;
						break;

					case Keys.Control | Keys.A:
						Leave(true);
						TextBoxControl.SelectAll();
						e.Handled = true;
						break;

					// F4 and Alt+Down open the calendar, just as a click on the button does.
					case Keys.F4:
					case Keys.Alt | Keys.Down:
						if (!ReadOnly)
						{
							DropDownElement.PerformClick();
							e.Handled = true;
						}
						break;
				}
			}
		}

		/// <summary>
		/// Ctrl+A (1), Enter (13) and Escape (27) are swallowed, because KeyDown already acted on
		/// them. Ctrl+C (3), and every key when read-only, fall through to the text box untouched.
		/// </summary>
		private void TextBox_KeyPress(object sender, KeyPressEventArgs e)
		{
			InputComponent.RaiseKeyPress(e);
			if (!e.Handled)
			{
				switch (e.KeyChar)
				{
					case (char)1://CTRL+A
					case (char)13:
					case (char)27:
						e.Handled = true;
						return;
				}
				if (e.KeyChar != (char)3 && !ReadOnly)
				{
					// Control characters such as Backspace do not create a date in an empty box;
					// any other key fills it with today first.
					if (_dateInfo.IsEmpty && char.IsControl(e.KeyChar))
						return;
					SetEmptyDate();
					if (_activeField == null)
						EnterFirstField();
					if (_activeField != null)
					{
						// Handled keeps the field. NextField advances without wrapping. An
						// unhandled Backspace is swallowed, and other control keys return before
						// any redraw. An unhandled printable key that starts the next segment
						// moves there: typing '/' in the month of "12/25/2024" jumps to the day,
						// because the separator field is skipped.
						DateTimeKeyPressResult dkpr = _activeField.OnKeyPress(e);
						if (dkpr == DateTimeKeyPressResult.Handled)
						{
							_dateInfo.Changed = true;
							e.Handled = true;
						}
						else if (dkpr == DateTimeKeyPressResult.NextField)
						{
							_dateInfo.Changed = true;
							EnterNextField(false);
							e.Handled = true;
						}

						else if (char.IsControl(e.KeyChar))
						{
							if (e.KeyChar == (char)8)
								e.Handled = true;
							return;
						}

						else if (_fieldIndex + 1 < _fields.Count && _fields[_fieldIndex + 1].StartsWith(e.KeyChar))
						{
							EnterNextField(false);
							e.Handled = true;
						}
					}
					UpdateAll(DateTimeTextChangeMode.ValueUpdated);
				}
			}
		}

		private void TextBox_KeyUp(object sender, KeyEventArgs e)
		{
			InputComponent.RaiseKeyUp(e);
		}

		private void TextBox_GotFocus(object sender, EventArgs e)
		{
			// Re-entrant calls and focus moves inside the popup are ignored.
			// FocusNotValidatedElementIfNecessary may send focus to another element that still
			// needs validation, and then nothing more is done here.
			if (InGotFocus || (PopupForm != null && PopupForm.InternalFocusMovement))
				return;
			if (!ClosingUp)
				if (FocusNotValidatedElementIfNecessary())
					return;
			if (!HasFocus)
			{
				HasFocus = true;
				OnHotChanged();
			}
			// Keyboard focus selects all the text at once. A focusing click sets JustFocused
			// instead, so MouseDown does not pick a field and MouseUp selects everything.
			if (InFocusIfAvailable || IsDroppedDown)
				JustFocused = false;
			else if (!InputUtil.IsMouseDownInControl(TextBoxControl))
				TextBoxControl.SelectAll();
			else
				JustFocused = true;
		}

		private void TextBox_LostFocus(object sender, EventArgs e)
		{
			// Focus moving to the calendar during drop-down or close-up does not count as leaving
			// the control.
			if (ClosingUp || (PopupForm != null && PopupForm.InternalFocusMovement))
				return;
			if (!DroppingDown)
				Leave(true);
			TextBoxControl.Select(0, 0);
			if (HasFocus)
			{
				HasFocus = false;
				OnHotChanged();
			}
		}

		/// <summary>
		/// Left double-click commits the field, fills an empty date and selects all; DoubleClicked
		/// keeps that selection through MouseUp. A single click enters the field at the text box's
		/// current selection start.
		/// </summary>
		private void TextBox_MouseDown(object sender, MouseEventArgs e)
		{
			RaisePanelMouseDown(e, TextBoxControl);
			DoubleClicked = false;
			if (e.Button == MouseButtons.Left)
			{
				MouseDownOccured = true;
				if (!JustFocused)
				{
					if (e.Clicks > 1)
					{
						Leave(true);
						if (SetEmptyDate())
							UpdateAll(DateTimeTextChangeMode.ValueUpdated);
						TextBoxControl.SelectAll();
						DoubleClicked = true;
					}
					else if (!_dateInfo.IsEmpty)
						EnterField(TextBoxControl.SelectionStart);
				}
			}
		}

		private void TextBox_MouseMove(object sender, MouseEventArgs e)
		{
			RaisePanelMouseMove(e, TextBoxControl);
		}

		private void TextBox_MouseUp(object sender, MouseEventArgs e)
		{
			// After a focusing click or a double-click, the full selection is restored. Otherwise
			// the redraw makes the selection cover the clicked field exactly. JustFocused is
			// cleared on every mouse up.
			RaisePanelMouseUp(e, TextBoxControl);
			if (MouseDownOccured && e.Button == MouseButtons.Left)
			{
				MouseDownOccured = false;
				if (JustFocused || DoubleClicked)
				{
					TextBoxControl.SelectAll();
					DoubleClicked = false;
				}
				else if (!_dateInfo.IsEmpty)
					UpdateAll(DateTimeTextChangeMode.TextUpdated);
			}
			JustFocused = false;
		}

		#endregion Eventos

		#region DateTimeField

		/// <summary>
		/// Shared edit buffer. Year, Month and Day are in the terms of the format's calendar;
		/// fields write them directly, then Update rebuilds Date from them. Changed marks edits not
		/// yet committed to the owner's _value.
		/// </summary>
		private class DateInfo
		{
			private TextInfo _ti;
			private DateTimeFormatInfo _dtf;

			internal DateTime Date;
			internal int Year;
			internal int Month;
			internal int Day;
			internal DayOfWeek DayOfWeek;
			internal bool DayBeforeMonth;
			internal bool YearAtFirst;
			internal bool IsEmpty;
			internal bool Changed;

			internal DateInfo()
			{
				UpdateCulture(CultureInfo.CurrentCulture);
				SetData(DateTime.MinValue, true);
			}

			internal TextInfo TextInfo
			{
				get { return _ti; }
			}

			internal DateTimeFormatInfo DTFormat
			{
				get { return _dtf; }
			}

			internal Calendar Calendar
			{
				get { return _dtf.Calendar; }
			}

			internal void UpdateCulture(CultureInfo culture)
			{
				_ti = culture.TextInfo;
				// Calendar, names and separators all come from this DateTimeFormatInfo, taken from
				// the culture by UpdateCulture.
				_dtf = (DateTimeFormatInfo)culture.DateTimeFormat.Clone();
			}

			internal void SetData(DateTime value, bool isEmpty)
			{
				SetDate(value);
				IsEmpty = isEmpty;
				Changed = false;
			}

			internal void SetDate(DateTime date)
			{
				Date = date;
				Calendar cal = Calendar;
				Year = cal.GetYear(date);
				Month = cal.GetMonth(date);
				Day = cal.GetDayOfMonth(date);
				DayOfWeek = cal.GetDayOfWeek(date);
			}

			internal DateTime GetDate()
			{
				// Calendar.ToDateTime throws ArgumentOutOfRangeException for a combination that
				// does not exist, such as April 31; DateField.Update catches it.
				return IsEmpty ? DateTime.MinValue : Calendar.ToDateTime(Year, Month, Day, 0, 0, 0, 0);
			}

			internal bool CharsEqual(char c1, char c2)
			{
				// Compares case-insensitively using the culture's TextInfo, for matching typed
				// keys against literals, separators and names.
				return c1 == c2 || _ti.ToUpper(c1) == _ti.ToUpper(c2);
			}
		}

		/// <summary>
		/// One segment of the displayed text. Start and Length are written by GetText on each
		/// redraw. The flags are single bits packed into a BitVector32.
		/// </summary>
		abstract private class DateField
		{
			internal DateInfo DateInfo;
			internal int Start;
			internal int Length;
			private BitVector32 _data;

			private const int IsSelectableF = 0x0001;
			private const int SelectedF = 0x0002;
			private const int EditModeF = 0x0004;
			private const int ZeroModeF = 0x0008;
			private const int AbbreviatedF = 0x0010;
			private const int LeadingZeroF = 0x0020;
			private const int NumericF = 0x0040;
			private const int TextModeF = 0x0080;
			private const int FourDigitsF = 0x0100;

			abstract internal void GetText(StringBuilder sb);

			internal bool IsSelectable
			{
				get { return _data[IsSelectableF]; }
				set { _data[IsSelectableF] = value; }
			}

			internal bool Selected
			{
				get { return _data[SelectedF]; }
				set { _data[SelectedF] = value; }
			}

			internal bool EditMode
			{
				get { return _data[EditModeF]; }
				set { _data[EditModeF] = value; }
			}

			internal bool ZeroMode
			{
				get { return _data[ZeroModeF]; }
				set { _data[ZeroModeF] = value; }
			}

			internal bool Abbreviated
			{
				get { return _data[AbbreviatedF]; }
				set { _data[AbbreviatedF] = value; }
			}

			internal bool LeadingZero
			{
				get { return _data[LeadingZeroF]; }
				set { _data[LeadingZeroF] = value; }
			}

			internal bool Numeric
			{
				get { return _data[NumericF]; }
				set { _data[NumericF] = value; }
			}

			internal bool TextMode
			{
				get { return _data[TextModeF]; }
				set { _data[TextModeF] = value; }
			}

			internal bool FourDigits
			{
				get { return _data[FourDigitsF]; }
				set { _data[FourDigitsF] = value; }
			}

			/// <summary>
			/// While Selected, subclasses draw their private pending value instead of the buffer,
			/// so partial input shows before it is applied.
			/// </summary>
			internal virtual void Enter()
			{
				Selected = true;
				EditMode = false;
				ZeroMode = false;
			}

			internal virtual void Leave(bool commitChanges)
			{
				if (commitChanges) Update(true);
				Selected = false;
				EditMode = false;
				ZeroMode = false;
			}

			internal void Cancel()
			{
				Selected = false;
				EditMode = false;
				ZeroMode = false;
			}

			/// <summary>
			/// Rebuilds Date from Year, Month and Day. If the combination is invalid, the previous
			/// Date is kept, and SetDate re-derives Year, Month and Day from it, undoing the
			/// invalid part.
			/// </summary>
			internal virtual void Update(bool stopEditMode)
			{
				if (stopEditMode)
					EditMode = false;
				DateTime dt;
				try
				{
					dt = DateInfo.GetDate();
				}
				catch (ArgumentOutOfRangeException)
				{
					dt = DateInfo.Date;
				}
				DateInfo.SetDate(dt);
				ZeroMode = false;
			}

			/// <summary>
			/// Literal and weekday fields cannot be stepped, so the base Inc and Dec do nothing.
			/// </summary>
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

			internal virtual bool StartsWith(char c)
			{
				return false;
			}
		}

		private class ConstantField : DateField
		{
			private string _text;

			internal ConstantField(string text)
			{
				_text = text;
			}

			internal override void GetText(StringBuilder sb)
			{
				Start = sb.Length;
				sb.Append(_text);
				Length = sb.Length - Start;
			}

			/// <summary>
			/// Also matches the first non-blank character, so typing ',' matches a ", " literal.
			/// Example: a literal " de " matches the key 'd'.
			/// </summary>
			internal override bool StartsWith(char c)
			{
				if (string.IsNullOrEmpty(_text))
					return false;
				if (DateInfo.CharsEqual(c, _text[0]))
					return true;
				if (char.IsWhiteSpace(_text, 0))
				{
					int i = 1, j = _text.Length;
					for (; i < j && char.IsWhiteSpace(_text, i); i++) ;
					if (i < j && DateInfo.CharsEqual(c, _text[i]))
						return true;
				}
				return false;
			}
		}

		private class DateSeparatorField : DateField
		{
			internal override void GetText(StringBuilder sb)
			{
				Start = sb.Length;
				sb.Append(DateInfo.DTFormat.DateSeparator);
				Length = sb.Length - Start;
			}

			internal override bool StartsWith(char c)
			{
				string ds = DateInfo.DTFormat.DateSeparator;
				return !string.IsNullOrEmpty(ds) && DateInfo.CharsEqual(c, ds[0]);
			}
		}

		/// <summary>
		/// Display only, never selectable. The name follows DayOfWeek, which SetDate refreshes
		/// after each day, month or year change.
		/// </summary>
		private class DayOfWeekField : DateField
		{
			internal DayOfWeekField(bool abbreviated)
			{
				Abbreviated = abbreviated;
			}

			internal override void GetText(StringBuilder sb)
			{
				Start = sb.Length;
				sb.Append(GetDayName());
				Length = sb.Length - Start;
			}

			internal override bool StartsWith(char c)
			{
				string n = GetDayName();
				return !string.IsNullOrEmpty(n) && DateInfo.CharsEqual(c, n[0]);
			}

			private string GetDayName()
			{
				return Abbreviated ? DateInfo.DTFormat.GetAbbreviatedDayName(DateInfo.DayOfWeek) :
						DateInfo.DTFormat.GetDayName(DateInfo.DayOfWeek);
			}
		}

		/// <summary>
		/// _value holds the pending day while the field is selected. _maxDays is the longest day
		/// count the entry could still reach, and it decides when typing auto-advances.
		/// </summary>
		private class DayOfMonthField : DateField
		{
			private int _value;
			private int _maxDays;

			internal DayOfMonthField(bool leadingZero)
			{
				LeadingZero = leadingZero;
				IsSelectable = true;
			}

			internal override void GetText(StringBuilder sb)
			{
				Start = sb.Length;
				if (!Selected)
					_value = DateInfo.Day;
				// The leading zero is left out while typing, so a single typed digit shows as
				// typed.
				if (!EditMode && LeadingZero && _value < 10)
					sb.Append('0');
				sb.Append(_value);
				Length = sb.Length - Start;
			}

			/// <summary>
			/// _maxDays covers the current month over this year and the next three, so February
			/// yields 29 when a leap year is in reach. If the day precedes the month, it covers
			/// every month (31). If the year comes first, only the current year counts.
			/// </summary>
			internal override void Enter()
			{
				base.Enter();
				_value = DateInfo.Day;
				Calendar cal = DateInfo.Calendar;
				_maxDays = 1;
				for (int y = DateInfo.Year; y - DateInfo.Year < 4; y++)
				{
					int d;
					if (!DateInfo.DayBeforeMonth)
					{
						d = cal.GetDaysInMonth(y, DateInfo.Month);
						if (_maxDays < d)
							_maxDays = d;
					}
					else
					{
						int m = cal.GetMonthsInYear(y);
						for (int i = 1; i <= m; i++)
						{
							d = cal.GetDaysInMonth(y, i);
							if (_maxDays < d)
								_maxDays = d;
						}
					}
					if (DateInfo.YearAtFirst)
						break;
				}
			}

			/// <summary>
			/// Only pending input is applied. _value is reread, because base.Update may have fallen
			/// back to the previous date.
			/// </summary>
			internal override void Update(bool stopEditMode)
			{
				if (EditMode)
				{
					DateInfo.Day = _value;
					base.Update(stopEditMode);
					_value = DateInfo.Day;
				}
			}

			/// <summary>
			/// Inc wraps past the month's last day to 1, for example 31 to 1 in January.
			/// </summary>
			internal override void Inc()
			{
				_value++;
				if (_value > DateInfo.Calendar.GetDaysInMonth(DateInfo.Year, DateInfo.Month))
					_value = 1;
				EditMode = true;
				DateInfo.Changed = true;
				Update(true);
			}

			/// <summary>
			/// Dec wraps 1 to the month's last day, and also clamps a pending value larger than the
			/// month.
			/// </summary>
			internal override void Dec()
			{
				_value--;
				int d = DateInfo.Calendar.GetDaysInMonth(DateInfo.Year, DateInfo.Month);
				if (_value == 0 || _value > d)
					_value = d;
				EditMode = true;
				DateInfo.Changed = true;
				Update(true);
			}

			internal override DateTimeKeyPressResult OnKeyPress(KeyPressEventArgs e)
			{
				if (e.KeyChar >= '0' && e.KeyChar <= '9')
				{
					int i = e.KeyChar - '0';
					// Appends the digit to the pending day. Example: editing 2, then typing 5,
					// gives 25.
					int v = _value * 10 + i;
					Calendar cal = DateInfo.Calendar;
					int d = cal.GetDaysInMonth(DateInfo.Year, DateInfo.Month);
					bool r = false;
					if (EditMode)
					{
						if (v <= d)
						{
							_value = v;
							r = true;
						}
						else
						{
							// A day too large for the current month may move the month or the
							// year. With the day first, the first month of the year long enough is
							// taken. With the month first, up to three later years are tried for
							// the same month: February 2023 plus typed "29" gives February 29,
							// 2024.
							int y = DateInfo.Year;
							if (DateInfo.DayBeforeMonth)
							{
								int m = cal.GetMonthsInYear(y);
								for (int j = 1; j <= m; j++)
								{
									if (v <= cal.GetDaysInMonth(y, j))
									{
										DateInfo.Month = j;
										_value = v;
										r = true;
										break;
									}
								}
							}
							if (!DateInfo.YearAtFirst)
								while (!r && y - DateInfo.Year < 3)
								{
									y++;
									{
										if (!DateInfo.DayBeforeMonth)
										{
											if (v <= cal.GetDaysInMonth(y, DateInfo.Month))
											{
												DateInfo.Year = y;
												_value = v;
												r = true;
											}
										}
										else
										{
											int m = cal.GetMonthsInYear(y);
											for (int j = 1; j <= m; j++)
											{
												if (v <= cal.GetDaysInMonth(y, j))
												{
													DateInfo.Month = j;
													DateInfo.Year = y;
													_value = v;
													r = true;
													break;
												}
											}
										}
									}
								}
						}
					}
					// A digit that cannot extend the day starts a new one. A leading 0 only sets
					// ZeroMode, so "05" enters 5 and then advances.
					if (!r)
					{
						if (i > 0 && i <= d)
							_value = i;
						else if (i == 0)
						{
							ZeroMode = true;
							return DateTimeKeyPressResult.Handled;
						}
						else
							return DateTimeKeyPressResult.Unhandled;
					}
					EditMode = true;
					// Advances when no second digit could fit. With _maxDays 31, typing 4 gives 40
					// > 31 and moves on, while typing 2 gives 20 and waits.
					if (ZeroMode || _value * 10 > _maxDays)
					{
						ZeroMode = false;
						return DateTimeKeyPressResult.NextField;
					}
				}
				else if (e.KeyChar == (char)8 && EditMode)
				{
					// Backspace ends a pending leading zero. Above 10 it drops the last digit (25
					// becomes 2). Otherwise it restores the stored day and leaves edit mode.
					// Outside edit mode it is unhandled.
					if (ZeroMode)
					{
						ZeroMode = false;
						EditMode = false;
						return DateTimeKeyPressResult.Handled;
					}
					if (_value > 10)
						_value = _value / 10;
					else
					{
						_value = DateInfo.Day;
						EditMode = false;
					}
				}
				else
					return DateTimeKeyPressResult.Unhandled;
				return DateTimeKeyPressResult.Handled;
			}
		}

		/// <summary>
		/// Edits the month as a number or by typed name prefix. _valDay and _valYear are captured
		/// on Enter so that a day clamped for a short month comes back later: from January 31, Inc
		/// gives February 28, and Inc again gives March 31.
		/// </summary>
		private class MonthField : DateField
		{
			private string _toMatch;
			private string[] _names;
			private int _value;
			private int _valDay = 0;
			private int _valYear = 0;

			internal MonthField(bool numeric, bool leadingZero, bool abbreviated)
			{
				Numeric = numeric;
				LeadingZero = leadingZero;
				Abbreviated = abbreviated;
				IsSelectable = true;
			}

			internal override void GetText(StringBuilder sb)
			{
				Start = sb.Length;
				if (!Selected)
					_value = DateInfo.Month;
				if (!EditMode && Numeric && LeadingZero && _value < 10)
					sb.Append('0');
				if (Numeric)
					sb.Append(_value);
				else
					sb.Append(Abbreviated ? DateInfo.DTFormat.GetAbbreviatedMonthName(_value) :
							DateInfo.DTFormat.GetMonthName(_value));
				Length = sb.Length - Start;
			}

			internal override void Enter()
			{
				base.Enter();
				_value = DateInfo.Month;
				_valDay = DateInfo.Day;
				_valYear = DateInfo.Year;
				TextMode = false;
				if (!Numeric)
				{
					// The names are upper-cased once on Enter, so matches against upper-cased keys
					// are case-insensitive.
					_names = Abbreviated ? DateInfo.DTFormat.AbbreviatedMonthNames : DateInfo.DTFormat.MonthNames;
					TextInfo ti = DateInfo.TextInfo;
					for (int i = 0; i < _names.Length; i++)
						_names[i] = ti.ToUpper(_names[i]);
				}
			}

			internal override void Update(bool stopEditMode)
			{
				if (EditMode)
				{
					DateInfo.Month = _value;
					// The year is reset to its value on Enter, so an earlier shift for a long day
					// does not build up across steps.
					DateInfo.Year = _valYear;
					int n = DateInfo.Calendar.GetDaysInMonth(DateInfo.Year, _value);
					if (DateInfo.Day > n)
					{
						bool fixed_ = false;
						// When the day comes first, a later year within three where the day fits
						// may be chosen instead of clamping. Otherwise the day is clamped to the
						// month's length.
						if (DateInfo.DayBeforeMonth && !DateInfo.YearAtFirst)
							for (int y = DateInfo.Year + 1; y - DateInfo.Year < 4; y++)
							{
								n = DateInfo.Calendar.GetDaysInMonth(y, _value);
								if (DateInfo.Day <= n)
								{
									DateInfo.Year = y;
									fixed_ = true;
								}
							}
						if (!fixed_)
							DateInfo.Day = n;
					}
					else if (_valDay <= n)
						DateInfo.Day = _valDay;
					base.Update(stopEditMode);
					_value = DateInfo.Month;
					TextMode = false;
				}
			}

			/// <summary>
			/// Wraps past the last month of the year to 1; Dec below wraps 1 to the last month.
			/// </summary>
			internal override void Inc()
			{
				_value++;
				if (_value > DateInfo.Calendar.GetMonthsInYear(DateInfo.Year))
					_value = 1;
				EditMode = true;
				DateInfo.Changed = true;
				Update(true);
			}

			internal override void Dec()
			{
				_value--;
				if (_value == 0)
					_value = DateInfo.Calendar.GetMonthsInYear(DateInfo.Year);
				EditMode = true;
				DateInfo.Changed = true;
				Update(true);
			}

			/// <summary>
			/// Digits work as for the day, with no shifting of year or month, and auto-advance once
			/// a second digit cannot fit (any digit except 1 when a year has 12 months).
			/// </summary>
			internal override DateTimeKeyPressResult OnKeyPress(KeyPressEventArgs e)
			{
				if (e.KeyChar >= '0' && e.KeyChar <= '9')
				{
					TextMode = false;
					int i = e.KeyChar - '0';
					int v = _value * 10 + i;
					int m = DateInfo.Calendar.GetMonthsInYear(DateInfo.Year);
					if (EditMode && v <= m)
						_value = v;
					else if (i >= 1 && i <= m)
						_value = i;
					else if (i == 0)
					{
						ZeroMode = true;
						return DateTimeKeyPressResult.Handled;
					}
					else
						return DateTimeKeyPressResult.Unhandled;
					EditMode = true;
					if (ZeroMode || _value * 10 > m)
					{
						ZeroMode = false;
						return DateTimeKeyPressResult.NextField;
					}
				}
				else if (!Numeric && char.IsLetter(e.KeyChar))
				{
					// Letters build an upper-case prefix. A unique match selects that month and
					// advances; several matches wait for more letters; no match starts over.
					// Example in an English culture: "J" is ambiguous, "JA" selects January.
					if (!TextMode)
					{
						TextMode = true;
						_toMatch = "";
					}
					_toMatch += DateInfo.TextInfo.ToUpper(e.KeyChar).ToString();
					int cnt = DateInfo.Calendar.GetMonthsInYear(DateInfo.Year);
					int fnd = 0;
					for (int i = 0; i < cnt; i++)
					{
						if (_names[i].StartsWith(_toMatch))
						{
							if (fnd == 0)
								fnd = i + 1;
							else
							{
								fnd = -1;
								break;
							}
						}
					}
					if (fnd > 0)
					{
						_value = fnd;
						TextMode = false;
						EditMode = true;
						return DateTimeKeyPressResult.NextField;
					}
					else if (fnd == 0)
						TextMode = false;
					return DateTimeKeyPressResult.Handled;
				}
				else if (e.KeyChar == (char)8)
				{
					// In text mode, Backspace only resets the prefix. In numeric editing it
					// behaves as in the day field.
					if (TextMode)
						TextMode = false;
					else if (EditMode)
					{
						if (ZeroMode)
						{
							ZeroMode = false;
							EditMode = false;
							return DateTimeKeyPressResult.Handled;
						}
						if (_value > 10)
							_value = _value / 10;
						else
						{
							_value = DateInfo.Month;
							EditMode = false;
						}
					}
					else
						return DateTimeKeyPressResult.Unhandled;
				}
				else
					return DateTimeKeyPressResult.Unhandled;
				return DateTimeKeyPressResult.Handled;
			}
		}

		/// <summary>
		/// _value is the typed or displayed digit string. _valDay and _valMonth are captured on
		/// Enter, to restore a day or month clamped by a year change.
		/// </summary>
		private class YearField : DateField
		{
			private int _valDay = 1;
			private int _valMonth = 1;
			private string _value;

			internal YearField(bool fourDigits, bool leadingZero)
			{
				FourDigits = fourDigits;
				LeadingZero = leadingZero;
				IsSelectable = true;
			}

			/// <summary>
			/// Example: year 2005 shows as "2005" in four-digit mode, "05" with a leading zero, and
			/// "5" otherwise.
			/// </summary>
			private void PrepareValue()
			{
				if (FourDigits)
					_value = DateInfo.Year.ToString("d4", CultureInfo.InvariantCulture);
				else if (LeadingZero)
					_value = (DateInfo.Year % 100).ToString("d2", CultureInfo.InvariantCulture);
				else
					_value = (DateInfo.Year % 100).ToString(CultureInfo.InvariantCulture);
			}

			/// <summary>
			/// Turns the typed digits into a full year in the buffer. Entries of one or two digits
			/// are expanded by the calendar's ToFourDigitYear, with 2000 if that throws. In
			/// four-digit mode, a three-digit entry below 300 is ignored, while 300 or more, such
			/// as "350", is used as typed.
			/// </summary>
			private void FixValue()
			{
				if (EditMode)
				{
					int year = int.Parse(_value, CultureInfo.InvariantCulture);
					int dc = _value.Length;
					if (!FourDigits || year < 300)
					{
						if (year < 0 || (year > 99 && dc < 4))
							return;
						if (dc < 4)
							try
							{
								year = DateInfo.Calendar.ToFourDigitYear(year);
							}
							catch
							{
								year = 2000;
							}
					}
					if (year > 0)
						DateInfo.Year = year;
				}
			}

			/// <summary>
			/// Fits the month and day to the new year, and restores the entry-time values once they
			/// fit again: February 29, 2024 becomes February 28, 2025, then February 29, 2028. A
			/// calendar ArgumentException leaves the values as they are.
			/// </summary>
			private void FixDate()
			{
				try
				{
					int maxM = DateInfo.Calendar.GetMonthsInYear(DateInfo.Year);
					if (DateInfo.Month > maxM)
						DateInfo.Month = maxM;
					else if (_valMonth <= maxM)
						DateInfo.Month = _valMonth;
					int maxD = DateInfo.Calendar.GetDaysInMonth(DateInfo.Year, DateInfo.Month);
					if (DateInfo.Day > maxD)
						DateInfo.Day = maxD;
					else if (_valDay <= maxD)
						DateInfo.Day = _valDay;
				}
				catch (ArgumentException)
				{
				}
			}

			internal override void GetText(StringBuilder sb)
			{
				Start = sb.Length;
				if (!Selected)
					PrepareValue();
				sb.Append(_value);
				Length = sb.Length - Start;
			}

			internal override void Enter()
			{
				base.Enter();
				_valDay = DateInfo.Day;
				_valMonth = DateInfo.Month;
				PrepareValue();
			}

			internal override void Update(bool stopEditMode)
			{
				if (EditMode)
				{
					FixValue();
					FixDate();
					base.Update(stopEditMode);
					if (stopEditMode)
						PrepareValue();
				}
			}

			/// <summary>
			/// A partially typed year is applied first. Stepping stops at 9998 going up and at 2
			/// going down. base.Update is called directly, because this field may not be in edit
			/// mode.
			/// </summary>
			internal override void Inc()
			{
				FixValue();
				if (DateInfo.Year < 9998)
				{
					DateInfo.Year++;
					DateInfo.Changed = true;
				}
				FixDate();
				base.Update(true);
				PrepareValue();
			}

			internal override void Dec()
			{
				FixValue();
				if (DateInfo.Year > 2)
				{
					DateInfo.Year--;
					DateInfo.Changed = true;
				}
				FixDate();
				base.Update(true);
				PrepareValue();
			}

			/// <summary>
			/// Digits are appended until two or four characters, then the field advances. A digit
			/// typed when not editing, or when the string is full, starts a new string: in
			/// four-digit mode "2","0","2","4" enters 2024 and moves on.
			/// </summary>
			internal override DateTimeKeyPressResult OnKeyPress(KeyPressEventArgs e)
			{
				if (e.KeyChar >= '0' && e.KeyChar <= '9')
				{
					if (EditMode && ((FourDigits && _value.Length < 4) || (!FourDigits && _value.Length < 2)))
						_value += e.KeyChar.ToString();
					else
						_value = e.KeyChar.ToString(CultureInfo.InvariantCulture);
					EditMode = true;
					if ((FourDigits && _value.Length == 4) || (!FourDigits && _value.Length == 2))
						return DateTimeKeyPressResult.NextField;
				}
				else if (e.KeyChar == (char)8 && EditMode)
				{
					// Backspace drops the last digit. With one digit left, it leaves edit mode and
					// shows the stored year again.
					if (_value.Length > 1)
						_value = _value.Substring(0, _value.Length - 1);
					else
					{
						EditMode = false;
						PrepareValue();
					}
				}
				else
					return DateTimeKeyPressResult.Unhandled;
				return DateTimeKeyPressResult.Handled;
			}
		}

		#endregion DateTimeField
	}
	#endregion XInputDatePicker

	#endregion XInputDatePicker
}
