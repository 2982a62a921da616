/*
 * Implements an editable numeric box whose text box never takes typed characters directly. Key
 * presses, pasted text and assigned strings are replayed character by character into a digit
 * model, and the displayed text is rebuilt from that model after each edit. _formattedNumber holds
 * the integer, decimal and exponent digit strings plus sign flags, and _universalNumber holds the
 * numeric value. One of two NumericFormatField instances, one for non-negative values and one for
 * negative ones, supplies the layout template that UpdateText renders into the text box and, in
 * parallel, into _caretMap, which has one role code per displayed character. CheckFocus turns the
 * caret into a section plus a digit count, the edit methods change digits using that pair, and
 * UpdateCaretPosition maps it back after re-rendering, while Return, validation or Escape commit
 * against or roll back to a saved baseline.
 */
using C1.Framework;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using System.Text;

namespace C1.Win.C1InputPanel
{
	internal class XInputNumericBox : XInputElement
	{
		#region Const

		/// <summary>
		/// Role codes written into _caretMap, one per displayed character. NumericChar marks
		/// characters copied from the template or inserted as group separators or signs, which the
		/// caret skips over. DigitChar marks integer digits, DistributableDigitChar decimal digits,
		/// DistributableExponentChar exponent digits, ExponentElementChar the exponent prefix and
		/// DecimalSeparatorChar the decimal separator.
		/// </summary>
		private const char DigitChar = '1';
		private const char DistributableDigitChar = '2';
		private const char ExponentElementChar = '3';
		private const char DistributableExponentChar = '4';
		private const char DecimalSeparatorChar = '5';
		private const char NumericChar = '0';

		#endregion

		#region Fields

		/// <summary>
		/// Element tree built in Initialize: _outerElement holds _spinPanel docked right and
		/// _textBox filling the rest, and each spin button holds one arrow panel.
		/// </summary>
		private InputTextBoxElement _textBox = null;
		private DockPanel _outerElement = null;
		private DockPanel _spinPanel = null;
		private InputRepeatButtonElement _spinUpButton = null;
		private InputRepeatButtonElement _spinDownButton = null;
		private RowPanel _spinUpArrow = null;
		private RowPanel _spinDownArrow = null;

		private HorizontalAlignment _textAlign = HorizontalAlignment.Left;
		/// <summary>
		/// Bounds applied by the spin buttons, the mouse wheel and the Up and Down keys through
		/// SetValue(decimal), and checked by CheckValue on validation; the Minimum and Maximum
		/// setters keep _minimum from exceeding _maximum.
		/// </summary>
		private decimal _minimum = 0;
		private decimal _maximum = 100;
		private decimal _increment = 1;
		private string _format = string.Empty;
		/// <summary>
		/// -1 means unset for _decimalPlaces and both patterns; the setters fold any negative value
		/// to -1, and UpdateNumberFormatting then leaves the culture's own pattern in place.
		/// </summary>
		private int _decimalPlaces = -1;
		private string _currencySymbol = string.Empty;
		private int _positivePattern = -1;
		private int _negativePattern = -1;

		/// <summary>
		/// Copy of the current culture's number format with the currency symbol and pattern
		/// overrides applied; rebuilt by every UpdateNumberFormatting call.
		/// </summary>
		private NumberFormatInfo _numberFormat = null;
		/// <summary>
		/// _formatField renders non-negative values and _formatField2 negative ones;
		/// _activeFormatField points at whichever matches the current sign, and it is the one
		/// UpdateText and the digit limits read.
		/// </summary>
		private NumericFormatField _formatField = null;
		private NumericFormatField _formatField2 = null;
		/// <summary>
		/// _universalNumber is the numeric value, empty when ValueIsNull, while _formattedNumber is
		/// its editable digit form. Edits change _formattedNumber and push it across with
		/// AssignNumber; value assignments go the other way through AssignValue and Format.
		/// </summary>
		private UniversalNumber _universalNumber = null;
		private FormattedNumber _formattedNumber = null;
		private NumericFormatField _activeFormatField = null;
		private string _errorText = InputConst.NumericBox_OutOfRangeText;
		/// <summary>
		/// Has the same length as the text box text after UpdateText. CheckFocus,
		/// UpdateCaretPosition, the arrow-key methods and the deletion methods all index into it by
		/// text position.
		/// </summary>
		private string _caretMap = string.Empty;

		/// <summary>
		/// Caret location in model terms, independent of separators: for Integer and Exponent
		/// _sectionCaretIndex counts that section's digits to the right of the caret, and for
		/// Decimal it counts the decimal digits to its left.
		/// </summary>
		private CurrentSection _currentSection = CurrentSection.Nothing;
		private int _sectionCaretIndex = 0;
		/// <summary>
		/// Baseline that Escape restores and compares against. It is updated when the value is set
		/// in code, on focus while no change is pending, and on commit.
		/// </summary>
		private decimal _savedValue = 0;
		private bool _savedValueIsNull = false;
		/// <summary>
		/// Set when the keypad Decimal key goes through KeyDown, so the character that key then
		/// produces in KeyPress is not inserted as a second separator. It is cleared at the start
		/// of every KeyDown and before replaying assigned or pasted text.
		/// </summary>
		private bool _isDecimalMultiplyKeyPressed = false;

		#endregion

		#region Constructor

		internal XInputNumericBox(InputNumericBox inputNumericBox) : base(inputNumericBox)
		{
			// Clone returns a writable copy, so the overrides applied later do not touch the
			// culture's own NumberFormatInfo.
			_numberFormat = (NumberFormatInfo)CultureInfo.CurrentCulture.NumberFormat.Clone();
			_formatField = new NumericFormatField(this, false);
			_formatField2 = new NumericFormatField(this, true);
			_activeFormatField = _formatField;
			_formattedNumber = new FormattedNumber();
			_universalNumber = new UniversalNumber();
			_errorText = InputConst.NumericBox_OutOfRangeText;
		}

		#endregion

		#region Overrides

		protected override void Initialize()
		{
			base.Initialize();

			_textBox = new InputTextBoxElement(this);
			_spinPanel = new DockPanel();
			_spinUpButton = new InputRepeatButtonElement();
			_spinDownButton = new InputRepeatButtonElement();
			_spinUpArrow = new RowPanel();
			_spinDownArrow = new RowPanel();

			_spinPanel.AddChild(_spinUpButton, DockStyle.Top);
			_spinPanel.AddChild(_spinDownButton, DockStyle.Bottom);

			_spinUpButton.Children.Add(_spinUpArrow);
			_spinDownButton.Children.Add(_spinDownArrow);

			_outerElement = new HitTestableDockPanel(this);
			_outerElement.AddChild(_spinPanel, DockStyle.Right);
			_outerElement.AddChild(_textBox, DockStyle.Fill);

			base.Children.Add(_outerElement);

			// The text box is kept single-line and passes tab and return on; all of its events are
			// routed to the handlers below.
			TextBox textBox = _textBox.TextBox;
			textBox.MaxLength = 250;
			textBox.AcceptsTab = false;
			textBox.TabStop = false;
			textBox.AcceptsReturn = false;
			textBox.Multiline = false;
			textBox.Click += delegate(object sender, EventArgs e)
				{
					OnTextBoxClick(sender, e);
				};
			textBox.DoubleClick += delegate(object sender, EventArgs e)
				{
					OnTextBoxDoubleClick(sender, e);
				};
			textBox.TextChanged += delegate(object sender, EventArgs e)
				{
					OnTextBoxTextChanged(sender, e);
				};
			textBox.GotFocus += delegate(object sender, EventArgs e)
				{
					OnTextBoxGotFocus(sender, e);
				};
			textBox.LostFocus += delegate(object sender, EventArgs e)
				{
					OnTextBoxLostFocus(sender, e);
				};
			textBox.KeyDown += delegate(object sender, KeyEventArgs e)
				{
					OnTextBoxKeyDown(sender, e);
				};
			textBox.KeyUp += delegate(object sender, KeyEventArgs e)
				{
					OnTextBoxKeyUp(sender, e);
				};
			textBox.KeyPress += delegate(object sender, KeyPressEventArgs e)
				{
					OnTextBoxKeyPress(sender, e);
				};
			textBox.MouseDown += delegate(object sender, MouseEventArgs e)
				{
					OnTextBoxMouseDown(sender, e);
				};
			textBox.MouseMove += delegate(object sender, MouseEventArgs e)
				{
					OnTextBoxMouseMove(sender, e);
				};
			textBox.MouseUp += delegate(object sender, MouseEventArgs e)
				{
					OnTextBoxMouseUp(sender, e);
				};
			// Both buttons get the same Delay and Interval here. SpinButtonPressDelay and
			// SpinButtonPressInterval keep them equal afterwards, and their getters read only the
			// up button.
			_spinUpButton.Delay = 500;
			_spinUpButton.Interval = 150;
			_spinUpButton.Click += delegate(object sender, EventArgs e)
				{
					OnSpinUpButtonClick(sender, e);
				};
			_spinDownButton.Delay = 500;
			_spinDownButton.Interval = 150;
			_spinDownButton.Click += delegate(object sender, EventArgs e)
				{
					OnSpinDownButtonClick(sender, e);
				};
		}

		#endregion

		#region HostedControl

		protected override Control HostedControl
		{
			get
			{
				return _textBox.TextBox;
			}
		}

		#endregion

		#region Value

		internal decimal Value
		{
			get
			{
				// Always returns a decimal, even when the value is empty, so callers check
				// ValueIsNull separately.
				return _universalNumber.GetValue();
			}
			set
			{
				// A value assigned in code becomes the new baseline with no pending change, and it
				// is not clamped to Minimum or Maximum. The model is rebuilt only when the value
				// differs or was empty, but the baseline and ValueChanged are reset either way.
				_savedValue = value;
				_savedValueIsNull = false;
				ValueChanged = false;
				if (ValueIsNull || value != Value)
					SetValue(value, false, false);
			}
		}

		#endregion

		#region ValueIsNull

		internal bool ValueIsNull
		{
			get
			{
				return (_universalNumber.IsEmpty == true);
			}
			set
			{
				// Setting true empties the model through SetValue with useEmptyForZero and records
				// an empty baseline. Setting false restores the saved baseline through Value, and
				// that baseline is 0 after an earlier true.
				if (value != ValueIsNull)
				{
					if (value == true)
					{
						_savedValue = 0;
						_savedValueIsNull = true;
						SetValue(0, true, false);
					}
					else
						Value = _savedValue;
				}
			}
		}

		#endregion

		#region Minimum

		internal decimal Minimum
		{
			get
			{
				return _minimum;
			}
			set
			{
				// Raising Minimum above Maximum pushes Maximum up to match; that nested set does
				// not come back here because _minimum is already updated. A current value below
				// the new minimum is raised to it and marked as a pending change. Example: with
				// range 0..100 and value 50, setting Minimum to 150 makes both Maximum and the
				// value 150.
				if (_minimum != value)
				{
					_minimum = value;
					if (_maximum < value)
						Maximum = value;
					if (!ValueIsNull && Value < value)
						SetValue(value, false, true);
				}
			}
		}

		#endregion

		#region Maximum

		internal decimal Maximum
		{
			get
			{
				return _maximum;
			}
			set
			{
				// Mirrors Minimum: lowering Maximum below Minimum pulls Minimum down, and a larger
				// current value is lowered to the new maximum as a pending change.
				if (_maximum != value)
				{
					_maximum = value;
					if (_minimum > value)
						Minimum = value;
					if (!ValueIsNull && Value > value)
						SetValue(value, false, true);
				}
			}
		}

		#endregion

		#region Increment

		internal decimal Increment
		{
			get
			{
				return _increment;
			}
			set
			{
				// Taken as given, so zero or negative increments are possible; IncValue adds it
				// and DecValue subtracts it.
				_increment = value;
			}
		}

		#endregion

		#region Text

		internal string Text
		{
			get
			{
				// Returns the text exactly as displayed, including separators, signs and literal
				// characters.
				return TextBoxControl.Text;
			}
			set
			{
				// Assigned text is parsed by replaying each character through ForegroundCharTyped
				// as if typed, starting from an empty model, and unrecognized characters are
				// ignored. Example with '.' as the decimal separator: "-12.5" sets the negative
				// sign, adds integer digits 1 and 2, enters the decimal section and adds 5.
				// TextUpdating holds back per-character events until one final UpdateTextAndValue
				// call.
				if (value == null)
					value = string.Empty;
				string savedStr = Text;
				if (value != savedStr)
				{
					bool savedValueIsNull = ValueIsNull;
					decimal savedValue = Value;
					// The format fields are built first when they have not been set up yet, for
					// instance because formatting was skipped while the component was
					// initializing.
					if (_activeFormatField.IsEmpty == true)
						UpdateNumberFormatting();
					_isDecimalMultiplyKeyPressed = false;
					Clear();

					TextUpdating = true;
					for (int i = 0; i < value.Length; i++)
						ForegroundCharTyped(value[i]);
					TextUpdating = false;

					bool valueChanged = savedValueIsNull != ValueIsNull || (savedValueIsNull == false && savedValue != Value);
					// Each replayed character has already re-rendered the text, so a full
					// re-render is requested only for empty input, where Clear alone left the
					// display stale.
					UpdateTextAndValue(savedStr, value.Length == 0, true, valueChanged);
				}
			}
		}

		#endregion

		#region Format

		internal string Format
		{
			get
			{
				return _format;
			}
			set
			{
				if (value == null)
					value = string.Empty;
				if (_format != value)
				{
					_format = value;
					// While the component is initializing, the formatting rebuild is skipped;
					// FormatChanged is raised either way. The same applies to the other formatting
					// setters below.
					if (InputComponent.Initializing == false)
						UpdateNumberFormatting();
					InputNumericBox.RaiseFormatChanged();
				}
			}
		}

		#endregion

		#region DecimalPlaces

		internal int DecimalPlaces
		{
			get
			{
				return _decimalPlaces;
			}
			set
			{
				// Negative values mean unset and fold to -1, and values above 29 are capped at 29.
				if (value < 0)
					value = -1;
				else if (value > 29)
					value = 29;
				if (_decimalPlaces != value)
				{
					_decimalPlaces = value;
					if (InputComponent.Initializing == false)
						UpdateNumberFormatting();
					InputNumericBox.RaiseFormatChanged();
				}
			}
		}

		#endregion

		#region CurrencySymbol

		internal string CurrencySymbol
		{
			get
			{
				return _currencySymbol;
			}
			set
			{
				if (value == null)
					value = string.Empty;
				if (_currencySymbol != value)
				{
					_currencySymbol = value;
					if (InputComponent.Initializing == false)
						UpdateNumberFormatting();
					InputNumericBox.RaiseFormatChanged();
				}
			}
		}

		#endregion

		#region PositivePattern

		internal int PositivePattern
		{
			get
			{
				return _positivePattern;
			}
			set
			{
				if (value < 0)
					value = -1;
				if (_positivePattern != value)
				{
					_positivePattern = value;
					if (InputComponent.Initializing == false)
						UpdateNumberFormatting();
					InputNumericBox.RaiseFormatChanged();
				}
			}
		}

		#endregion

		#region NegativePattern

		internal int NegativePattern
		{
			get
			{
				return _negativePattern;
			}
			set
			{
				if (value < 0)
					value = -1;
				if (_negativePattern != value)
				{
					_negativePattern = value;
					if (InputComponent.Initializing == false)
						UpdateNumberFormatting();
					InputNumericBox.RaiseFormatChanged();
				}
			}
		}

		#endregion

		#region ResetNumericPatterns()

		/// <summary>
		/// Resets only the two fields; the current formatting keeps the old patterns until
		/// UpdateNumberFormatting runs again.
		/// </summary>
		internal void ResetNumericPatterns()
		{
			_positivePattern = -1;
			_negativePattern = -1;
		}

		#endregion

		#region TextAlign

		internal HorizontalAlignment TextAlign
		{
			get
			{
				return _textAlign;
			}
			set
			{
				if (_textAlign != value)
				{
					_textAlign = value;
					// Alignment is read only when styles are applied in ApplyStyleSet or
					// ApplyTheme, so the styles are reapplied.
					ReapplyTheme();
				}
			}
		}

		#endregion

		#region ShowSpinButtons

		internal bool ShowSpinButtons
		{
			get
			{
				return _spinPanel.Visible;
			}
			set
			{
				// Spin panel visibility decides which text box style ApplyTheme chooses and
				// whether the spin elements are styled and laid out, so the styles are reapplied.
				if (_spinPanel.Visible != value)
				{
					_spinPanel.Visible = value;
					ReapplyTheme();
				}
			}
		}

		#endregion

		#region SpinButtonPressDelay

		internal int SpinButtonPressDelay
		{
			get
			{
				return _spinUpButton.Delay;
			}
			set
			{
				_spinUpButton.Delay = value;
				_spinDownButton.Delay = value;
			}
		}

		#endregion

		#region SpinButtonPressInterval

		internal int SpinButtonPressInterval
		{
			get
			{
				return _spinUpButton.Interval;
			}
			set
			{
				_spinUpButton.Interval = value;
				_spinDownButton.Interval = value;
			}
		}

		#endregion

		#region OutOfRangeErrorText

		internal string OutOfRangeErrorText
		{
			get
			{
				return _errorText;
			}
			set
			{
				_errorText = value;
			}
		}

		#endregion

		#region NumberFormat

		internal NumberFormatInfo NumberFormat
		{
			get
			{
				return _numberFormat;
			}
		}

		#endregion

		#region TextBoxControl

		internal TextBox TextBoxControl
		{
			get
			{
				return _textBox.TextBox;
			}
		}

		#endregion

		#region ReadOnly

		internal bool ReadOnly
		{
			get
			{
				return _textBox.ReadOnly;
			}
			set
			{
				// Read-only also disables the spin panel. The Up and Down keys and the mouse wheel
				// are blocked as well, because SetValue(decimal) returns false when read-only.
				_spinPanel.Enabled = !value;
				_textBox.ReadOnly = value;
			}
		}

		#endregion

		#region CueBanner

		internal string CueBanner
		{
			get
			{
				return _textBox.CueBanner;
			}
			set
			{
				_textBox.CueBanner = value;
			}
		}

		#endregion

		#region ElementHeight

		internal override int ElementHeight
		{
			get
			{
				// Returns -1 to report automatic sizing, both here and in ElementWidth.
				return (_outerElement.AutoHeight == false ? _outerElement.Height : -1);
			}
			set
			{
				_outerElement.Height = value;
			}
		}

		#endregion

		#region ElementWidth

		internal override int ElementWidth
		{
			get
			{
				return (_outerElement.AutoWidth == false ? _outerElement.Width : -1);
			}
			set
			{
				_outerElement.Width = value;
			}
		}

		#endregion

		#region ContentElement

		internal override Element ContentElement
		{
			get
			{
				return _outerElement;
			}
		}

		#endregion

		#region UpdateStyle()

		/// <summary>
		/// Supplies borders, brushes and arrow glyphs for the dynamic styles named below, based on
		/// the current style set and element states. Returns false for any other name.
		/// </summary>
		protected override bool UpdateStyle(DynamicStyle ds, Element te)
		{
			InputStyle inputStyle = ((XStyleSet)ds.Owner).InputStyle;
			StyleColorSet styleColorSet = inputStyle.ColorSet;
			switch (ds.Name)
			{
				case "BoxElement":
					ds.Border = new Thickness(1, 1, 1, 1);
					// The hot border shows while the pointer is over the box or it has focus; the
					// background is the same in both cases.
					if (IsEnabled)
					{
						if (_outerElement.IsHot != true && HasFocus == false)
						{
							ds.BorderBrush = styleColorSet.GetBrush(StyleColor.BoxBorder);
							ds.BackBrushProvider = styleColorSet.GetBrushProvider(StyleColor.BoxBackground);
						}
						else
						{
							ds.BorderBrush = styleColorSet.GetBrush(StyleColor.BoxHotBorder);
							ds.BackBrushProvider = styleColorSet.GetBrushProvider(StyleColor.BoxBackground);
						}
					}
					else
					{
						ds.BorderBrush = styleColorSet.GetBrush(StyleColor.BoxDisabledBorder);
						ds.BackBrushProvider = styleColorSet.GetBrushProvider(StyleColor.BoxDisabledBackground);
					}
					return true;
				case "UpDownTextBox":
					if (IsEnabled)
					{
						ds.ForeColor = InputComponent.Style.GetForeColor(styleColorSet[StyleColor.BoxText]);
						ds.BackBrushProvider = styleColorSet.GetBrushProvider(StyleColor.BoxBackground);
					}
					else
					{
						ds.ForeColor = styleColorSet[StyleColor.BoxDisabledText];
						ds.BackBrushProvider = styleColorSet.GetBrushProvider(StyleColor.BoxDisabledBackground);
					}
					return true;
				case "SpinPanel":
					// The background changes only while the panel is both enabled and hot;
					// otherwise the style's own brush stays.
					if (_spinPanel.IsEnabled && _spinPanel.IsHot)
						ds.BackBrushProvider = styleColorSet.GetBrushProvider(StyleColor.BoxHotBorder);
					return true;
				case "SpinUpButton":
					// The states are checked in this order: disabled, pressed, hot, then normal.
					// The down button and both arrows use the same order.
					if (_spinUpButton.IsEnabled == false)
						ds.BackBrushProvider = styleColorSet.GetBrushProvider(StyleColor.BoxDisabledBackground);
					else if (_spinUpButton.IsPressed)
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonPressed);
					else if (_spinUpButton.IsHot)
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonHot);
					else
						ds.BackBrushProvider = styleColorSet.GetBrushProvider(StyleColor.BoxBackground);
					return true;
				case "SpinDownButton":
					if (_spinDownButton.IsEnabled == false)
						ds.BackBrushProvider = styleColorSet.GetBrushProvider(StyleColor.BoxDisabledBackground);
					else if (_spinDownButton.IsPressed)
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonPressed);
					else if (_spinDownButton.IsHot)
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonHot);
					else
						ds.BackBrushProvider = styleColorSet.GetBrushProvider(StyleColor.BoxBackground);
					return true;
				case "SpinUpArrow":
					{
						StyleColor styleColor =
							(_spinUpButton.IsEnabled == false ? StyleColor.BoxDisabledText :
							_spinUpButton.IsPressed ? StyleColor.ButtonPressed :
							_spinUpButton.IsHot ? StyleColor.ButtonHot :
							StyleColor.BoxText);
						ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.SmallArrowUp, styleColorSet[styleColor], false);
					}
					return true;
				case "SpinDownArrow":
					{
						StyleColor styleColor =
							(_spinDownButton.IsEnabled == false ? StyleColor.BoxDisabledText :
							_spinDownButton.IsPressed ? StyleColor.ButtonPressed :
							_spinDownButton.IsHot ? StyleColor.ButtonHot :
							StyleColor.BoxText);
						ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.SmallArrowDown, styleColorSet[styleColor], false);
					}
					return true;
			}
			return false;
		}

		#endregion

		#region ApplyStyleSet()

		internal override void ApplyStyleSet(XStyleSet xss)
		{
			// Style-set path; ApplyTheme is the theme path. Both call UpdateHW first and map
			// TextAlign onto the text box alignment.
			UpdateHW();
			InputStyle ss = xss.InputStyle;
			CustomStyle customStyle = InputComponent.Style;
			Style = customStyle.GetElementStyle(this, xss[XCoreStyles.TopAlignedContents]);
			_outerElement.Style = xss[XCoreStyles.BoxElement];
			if (_spinPanel.Visible == true)
			{
				_spinPanel.Style = xss[XElementStyles.SpinPanel];
				_spinUpButton.Width = -1;
				_spinUpButton.Style = xss[XElementStyles.SpinUpButton];
				_spinDownButton.Width = -1;
				_spinDownButton.Style = xss[XElementStyles.SpinDownButton];
				_spinUpArrow.Style = xss[XElementStyles.SpinUpArrow];
				// Each arrow panel's size is the zoomed glyph size inflated by the arrow style.
				_spinUpArrow.Size = _spinUpArrow.Style.Inflate(xss.ZoomSize(ss.GlyphSet.GetSize(StyleGlyph.SmallArrowUp)));
				_spinDownArrow.Style = xss[XElementStyles.SpinDownArrow];
				_spinDownArrow.Size = _spinDownArrow.Style.Inflate(xss.ZoomSize(ss.GlyphSet.GetSize(StyleGlyph.SmallArrowDown)));
			}
			Style styleA = customStyle.GetTextStyle(xss[XElementStyles.UpDownTextBox], true);
			switch (TextAlign)
			{
				case HorizontalAlignment.Left:
					styleA.HorizontalAlignment = Alignment.Near;
					break;
				case HorizontalAlignment.Center:
					styleA.HorizontalAlignment = Alignment.Center;
					break;
				case HorizontalAlignment.Right:
					styleA.HorizontalAlignment = Alignment.Far;
					break;
			}
			_textBox.Style = styleA;
		}

		#endregion

		#region ApplyTheme()

		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			UpdateHW();
			CustomStyle customStyle = InputComponent.Style;
			Style = customStyle.CustomizeStyle(tss[CoreStyles.TopAlignedElement]);
			UpdatePadding();
			_outerElement.Style = tss[CoreStyles.UpDownTextBox].Clone();
			customStyle = customStyle.Clone();
			// The text is top-aligned and aligned horizontally according to TextAlign; the text
			// box style differs depending on whether the spin buttons are shown.
			customStyle.VerticalAlign = InputContentAlignment.Near;
			switch (TextAlign)
			{
				case HorizontalAlignment.Left:
					customStyle.HorizontalAlign = InputContentAlignment.Near;
					break;
				case HorizontalAlignment.Center:
					customStyle.HorizontalAlign = InputContentAlignment.Center;
					break;
				case HorizontalAlignment.Right:
					customStyle.HorizontalAlign = InputContentAlignment.Far;
					break;
			}
			if (_spinPanel.Visible == false)
				_textBox.Style = customStyle.CustomizeStyle(tss[CoreStyles.UpDownTextBoxElementNoUpDown]);
			else
			{
				_textBox.Style = customStyle.CustomizeStyle(tss[CoreStyles.UpDownTextBoxElement]);
				_spinPanel.Style = tss[CoreStyles.OuterElement];
				_spinUpButton.Style = tss[CoreStyles.SpinUpButton].Clone();
				// Hot and pressed images come from the theme's spin images, and each button is
				// sized to its zoomed hot image.
				_spinUpButton.Style.Hot.BackImage = tss.Theme.SpinUpHot;
				_spinUpButton.Style.Pressed.BackImage = tss.Theme.SpinUpPressed;
				_spinUpButton.Size = tss.ZoomSize(tss.Theme.SpinUpHot.Size);
				_spinDownButton.Style = tss[CoreStyles.SpinDownButton].Clone();
				_spinDownButton.Style.Hot.BackImage = tss.Theme.SpinDownHot;
				_spinDownButton.Style.Pressed.BackImage = tss.Theme.SpinDownPressed;
				_spinDownButton.Size = tss.ZoomSize(tss.Theme.SpinDownHot.Size);
				_spinUpArrow.Style = tss[CoreStyles.SpinUpArrow];
				_spinUpArrow.Size = tss.ZoomSize(_spinUpArrow.Style.BackImage.Size);
				_spinDownArrow.Style = tss[CoreStyles.SpinDownArrow];
				_spinDownArrow.Size = tss.ZoomSize(_spinDownArrow.Style.BackImage.Size);
			}
		}

		#endregion

		#region LayoutChildren

		protected override void LayoutChildren(Graphics g)
		{
			if (_spinPanel.Visible == true)
			{
				// The spin elements are marked for re-measure so that the base layout recomputes
				// them.
				_spinUpButton.SetFlags(ElementFlags.DirtyMeasure, true);
				_spinDownButton.SetFlags(ElementFlags.DirtyMeasure, true);
				_spinPanel.SetFlags(ElementFlags.DirtyMeasure, true);
			}
			base.LayoutChildren(g);
			if (_spinPanel.Visible == true)
			{
				// With a custom style, the panel takes the box's inner height and the buttons
				// split it less one pixel, with the up button taking any odd pixel: h = 19 gives
				// up 10 and down 9. The theme path gives each button half the panel height rounded
				// down, so a panel 21 high gets two buttons of 10.
				if (CustomStyle == true)
				{
					int h = _outerElement.Height;
					h = _outerElement.Style.DeflateHeight(h);
					_spinPanel.Height = h;
					h = _spinPanel.Style.DeflateHeight(h) - 1;
					_spinUpButton.Height = h - (h >> 1);
					_spinDownButton.Height = h >> 1;
				}
				else
				{
					int h = _spinPanel.Height >> 1;
					_spinDownButton.Height = h;
					_spinUpButton.Height = h;
				}
			}
		}

		#endregion

		#region OnHotChanged

		internal override void OnHotChanged()
		{
			// Custom styles are recomputed from element states in UpdateStyle, so a repaint is
			// enough. The theme path instead copies the hot or normal image and brush into the
			// live styles, and does nothing until the panel and the text box style exist.
			if (CustomStyle == true)
				Invalidate();
			else
			{
				C1InputPanel inputPanel = InputComponent.InputPanel;
				if (inputPanel != null && _textBox.Style != null)
				{
					InputTheme.StyleSet tss = inputPanel.ThemeStyleSet;
					Style savedStyle = tss[CoreStyles.UpDownTextBox];
					bool showSpinPanel = _spinPanel.Visible;
					if (_outerElement.IsHot == true || HasFocus == true)
					{
						_outerElement.Style.BackImage = savedStyle.Hot.BackImage;
						_outerElement.Style.BackBrush = savedStyle.Hot.BackBrush;
						_textBox.Style.BackBrush = savedStyle.Hot.BackBrush;
						if (showSpinPanel == true)
						{
							_spinUpButton.Style.BackImage = tss.Theme.SpinUpLightHot;
							_spinDownButton.Style.BackImage = tss.Theme.SpinDownLightHot;
						}
					}
					else
					{
						_outerElement.Style.BackImage = savedStyle.BackImage;
						_outerElement.Style.BackBrush = savedStyle.BackBrush;
						_textBox.Style.BackBrush = savedStyle.BackBrush;
						if (showSpinPanel == true)
						{
							_spinUpButton.Style.BackImage = null;
							_spinDownButton.Style.BackImage = null;
						}
					}
					Invalidate();
				}
			}
		}

		#endregion

		#region HandleMouseWheel

		internal override bool HandleMouseWheel(MouseEventArgs e)
		{
			bool handled = false;
			// Wheel down decrements and wheel up increments by Increment. Returns false for a zero
			// delta or when read-only.
			if (e.Delta < 0)
				handled = DecValue();
			else if (e.Delta > 0)
				handled = IncValue();
			return handled;
		}

		#endregion

		#region OnStateChanged()

		protected override void OnStateChanged(ElementFlags oldFlags)
		{
			// Repaints only when the Disabled flag actually changed against oldFlags; _textBox is
			// null until Initialize has run.
			if (_textBox != null && ((Enabled == true && (oldFlags & ElementFlags.Disabled) != 0) ||
				(Enabled == false && (oldFlags & ElementFlags.Disabled) == 0)))
			{
				Invalidate();
			}
		}

		#endregion

		#region OnValidating()

		public override void OnValidating(CancelEventArgs e)
		{
			// Validation runs only when a change is pending or the last validation failed. An
			// out-of-range value sets the error text and cancels e before it goes to
			// base.OnValidating, which receives that cancel state. A cancel keeps ValidationFailed
			// set so the next validation runs again; success commits any pending change.
			Validated = true;
			if (ValueChanged == true || ValidationFailed == true)
			{
				if (CheckValue() == false)
					e.Cancel = true;
				ValidationFailed = false;
				base.OnValidating(e);
				if (e.Cancel)
				{
					ValidationFailed = true;
					Validated = false;
				}
				else
				{
					if (ValueChanged == true)
						CommitValue();
				}
			}
		}

		#endregion

		#region IsInputKey()

		public override bool IsInputKey(Keys keyData)
		{
			// While a change is pending, Return and Escape are reported as input keys so they
			// reach OnTextBoxKeyDown, which commits or rolls back; otherwise the base class
			// decides.
			if (ValueChanged == true)
				if (keyData == Keys.Return || keyData == Keys.Escape)
					return true;
			return base.IsInputKey(keyData);
		}

		#endregion

		#region OnGotFocus(), OnLostFocus()

		public override void OnGotFocus(EventArgs e)
		{
			base.OnGotFocus(e);
			C1InputPanel inputPanel = HostControl as C1InputPanel;
			// GotFocus is raised unless the hosting panel reports a pending focus. Focus is then
			// forwarded to the inner text box, whose GotFocus handler runs OnTextBoxGotFocus.
			if (inputPanel == null || inputPanel.PendingFocus == false)
				InputComponent.RaiseGotFocus();
			_textBox.TextBox.Focus();
		}

		public override void OnLostFocus(EventArgs e)
		{
			InputComponent.RaiseLostFocus();
		}

		#endregion

		#region When TextBox Gets Focus...

		// Event handler for when the TextBox has focus

		internal void OnTextBoxGotFocus(object sender, EventArgs e)
		{
			// Nothing happens during InGotFocus, or when FocusNotValidatedElementIfNecessary
			// returns true.
			if (InGotFocus == true || FocusNotValidatedElementIfNecessary())
				return;
			if (HasFocus == false)
			{
				HasFocus = true;
				// The Escape baseline is taken on focus only when no change is pending, so a
				// rejected edit survives leaving and re-entering the box.
				if (ValueChanged == false)
				{
					_savedValueIsNull = ValueIsNull;
					_savedValue = Value;
				}
				OnHotChanged();
			}
			if (InFocusIfAvailable == true)
			{
				JustFocused = false;
				return;
			}
			// When focus arrives with a mouse press, select-all is deferred to OnTextBoxMouseUp
			// through JustFocused, because the press itself places the caret; keyboard focus
			// selects everything at once.
			if (InputUtil.IsMouseDownInControl(TextBoxControl))
			{
				JustFocused = true;
			}
			else
			{
				TextBoxControl.SelectAll();
			}
		}

		#endregion

		#region When TextBox Loses Focus...

		// Event handler for when the TextBox loses its focus

		internal void OnTextBoxLostFocus(object sender, EventArgs e)
		{
			// Collapses the selection to the start so the text does not stay highlighted after
			// focus leaves.
			TextBoxControl.Select(0, 0);
			if (HasFocus == true)
			{
				HasFocus = false;
				OnHotChanged();
			}
		}

		#endregion

		#region OnTextBoxMouseDown(), OnTextBoxMouseMove(), and OnTextBoxMouseUp()

		// Event handler for the TextBox mouse down event.

		internal void OnTextBoxMouseDown(object sender, MouseEventArgs me)
		{
			// Mouse events are forwarded to the panel with the text box as the source control.
			RaisePanelMouseDown(me, TextBoxControl);
		}

		// Event handler for the TextBox mouse movement event.

		internal void OnTextBoxMouseMove(object sender, MouseEventArgs me)
		{
			RaisePanelMouseMove(me, TextBoxControl);
		}

		// Event handler for the TextBox mouse up event.

		internal void OnTextBoxMouseUp(object sender, MouseEventArgs me)
		{
			RaisePanelMouseUp(me, TextBoxControl);
			// Completes the deferred select-all from OnTextBoxGotFocus on a left-button release;
			// JustFocused is cleared after any release.
			if (me.Button == MouseButtons.Left && JustFocused)
			{
				TextBoxControl.SelectAll();
			}
			JustFocused = false;
		}

		#endregion


		#region UpdateCultureInfo

		internal override void UpdateCultureInfo()
		{
			// A culture change rebuilds the whole number format from CultureInfo.CurrentCulture.
			UpdateNumberFormatting();
		}

		#endregion

		#region InputNumericBox

		private InputNumericBox InputNumericBox
		{
			get
			{
				return (InputNumericBox)InputComponent;
			}
		}

		#endregion

		#region IncValueEx(), DecValueEx()

		internal void IncValueEx()
		{
			// The argument is +1 for up and -1 for down. Handlers of SpinButtonClick can set
			// Handled to take over the step; otherwise the element must be able to take focus
			// before the value changes.
			SpinButtonClickEventArgs ea = new SpinButtonClickEventArgs(1);
			InputNumericBox.RaiseSpinButtonClick(ea);
			if (ea.Handled == false)
			{
				if (FocusIfAvailable(false) == true)
					IncValue();
			}
		}

		internal void DecValueEx()
		{
			SpinButtonClickEventArgs ea = new SpinButtonClickEventArgs(-1);
			InputNumericBox.RaiseSpinButtonClick(ea);
			if (ea.Handled == false)
			{
				if (FocusIfAvailable(false) == true)
					DecValue();
			}
		}

		#endregion

		#region IncValue(), DecValue()

		// Handle all possible overflow situations!

		private bool IncValue()
		{
			// Decimal arithmetic throws OverflowException instead of wrapping, so the sum
			// saturates at decimal.MaxValue or MinValue according to the sign of the increment,
			// and SetValue(decimal) then clamps it into Minimum..Maximum. Example: Value
			// decimal.MaxValue with Increment 1 overflows, becomes decimal.MaxValue and is then
			// clamped to Maximum.
			decimal value;
			try
			{
				value = Value + _increment;
			}
			catch (OverflowException)
			{
				if (_increment > 0)
					value = decimal.MaxValue;
				else
					value = decimal.MinValue;
			}
			return SetValue(value);
		}

		private bool DecValue()
		{
			decimal value;
			try
			{
				value = Value - _increment;
			}
			catch (OverflowException)
			{
				if (_increment > 0)
					value = decimal.MinValue;
				else
					value = decimal.MaxValue;
			}
			return SetValue(value);
		}

		#endregion

		#region SetValue()

		/// <summary>
		/// Replaces the model and re-renders it. With useEmptyForZero the model is emptied and
		/// value is ignored; otherwise the sign chooses the format field and the value is assigned,
		/// formatted and given a reset caret section. valueChangedFlag goes straight into
		/// ValueChanged, the ValueChanged event is raised on every call, and the whole text is
		/// selected when focused.
		/// </summary>
		private void SetValue(decimal value, bool useEmptyForZero, bool valueChangedFlag)
		{
			ClearErrorText();
			if (useEmptyForZero == true)
			{
				Clear();
			}
			else
			{
				_sectionCaretIndex = 0;
				_currentSection = CurrentSection.Nothing;
				_activeFormatField = (value < 0 ? _formatField2 : _formatField);
				_universalNumber.AssignValue(value);
				_universalNumber.Format(_activeFormatField, _formattedNumber);
				// If the stored number reports zero although value was negative, the non-negative
				// field is used, so zero is not rendered with the negative layout.
				if (_universalNumber.IsZero == true && value < 0)
				{
					_activeFormatField = _formatField;
					_universalNumber.Format(_activeFormatField, _formattedNumber);
				}
			}
			ValueChanged = valueChangedFlag;
			UpdateText();
			if (HasFocus == true)
				TextBoxControl.SelectAll();
			InputNumericBox.RaiseValueChanged();
		}

		#endregion

		#region SetValue(decimal value)

		// Change the Value of the Number

		private bool SetValue(decimal value)
		{
			// Clamps into Minimum..Maximum: with range 0..100, value 95 and Increment 10 give 105,
			// which is stored as 100. Returns true whenever the box is editable, even when the
			// clamped value equals the current one and nothing is set; returns false only when
			// read-only.
			if (ReadOnly == false)
			{
				if (value < _minimum)
					value = _minimum;
				if (value > _maximum)
					value = _maximum;
				if (ValueIsNull || Value != value)
					SetValue(value, false, true);
				return true;
			}
			return false;
		}

		#endregion

		#region ClearErrorText()

		/// <summary>
		/// Clear the error text if it is showing.
		/// </summary>
		private void ClearErrorText()
		{
			if (ErrorTextShowing)
				ErrorText = string.Empty;
		}

		#endregion

		#region CheckValue()

		/// <summary>
		/// An empty value always passes; otherwise the value must lie within Minimum..Maximum. The
		/// message is OutOfRangeErrorText formatted in the current culture with {0} as the value,
		/// {1} as the minimum and {2} as the maximum.
		/// </summary>
		private bool CheckValue()
		{
			ClearErrorText();
			bool result = true;
			if (ValueIsNull == false)
			{
				decimal value = Value;
				if (value < _minimum || value > _maximum)
				{
					// Set user-defined Error Text
					ErrorText = string.Format(CultureInfo.CurrentCulture, _errorText, value, _minimum, _maximum);
					ErrorTextShowing = true;
					result = false;
				}
			}
			return result;
		}

		#endregion

		#region CommitValue()

		/// <summary>
		/// Makes the current value the baseline and re-formats the model from it, replacing the
		/// digit strings as typed. It then resets the caret section, re-renders and raises
		/// ChangeCommitted. For an empty value AssignValue is skipped and only Format runs.
		/// </summary>
		private void CommitValue()
		{
			ValueChanged = false;
			_savedValueIsNull = ValueIsNull;
			_savedValue = Value;
			if (_savedValueIsNull == false)
				_universalNumber.AssignValue(_savedValue);
			_universalNumber.Format(_activeFormatField, _formattedNumber);
			_sectionCaretIndex = 0;
			_currentSection = CurrentSection.Nothing;
			UpdateText();
			InputComponent.RaiseChangeCommitted();
		}

		#endregion

		#region EscapeChanges()

		private void EscapeChanges()
		{
			ClearErrorText();
			// If the value differs from the baseline, including whether it is empty, the baseline
			// is reapplied through SetValue without marking a change. Otherwise only the display
			// is re-formatted. ChangeCanceled is raised in both cases, and the text is selected.
			if (_savedValueIsNull != ValueIsNull || (_savedValueIsNull == false && _savedValue != Value))
			{
				if (_savedValueIsNull == true)
					SetValue(0, true, false);
				else
					SetValue(_savedValue, false, false);
			}
			else
			{
				ValueChanged = false;
				_universalNumber.Format(_activeFormatField, _formattedNumber);
				_sectionCaretIndex = 0;
				_currentSection = CurrentSection.Nothing;
				UpdateText();
			}
			InputComponent.RaiseChangeCanceled();
			_textBox.SelectAll();
		}

		#endregion

		#region UpdateNumberFormatting()

		private void UpdateNumberFormatting()
		{
			// Rebuilds both format fields from scratch in a fixed order: a fresh culture copy,
			// then the overrides, then PrepareNumberFormat, then parsing of the format string.
			_numberFormat = (NumberFormatInfo)CultureInfo.CurrentCulture.NumberFormat.Clone();
			if (_currencySymbol.Length > 0)
				_numberFormat.CurrencySymbol = _currencySymbol;
			int n = _positivePattern;
			// Each pattern number is applied only to the properties whose range check below it
			// passes. Example: a negative pattern of 8 sets the currency and percent negative
			// patterns but leaves NumberNegativePattern as the culture has it.
			if (n >= 0)
			{
				if (n <= 3)
					_numberFormat.CurrencyPositivePattern = n;
				if (n <= 3)
					_numberFormat.PercentPositivePattern = n;
			}
			n = _negativePattern;
			if (n >= 0)
			{
				if (n <= 15)
					_numberFormat.CurrencyNegativePattern = n;
				if (n <= 4)
					_numberFormat.NumberNegativePattern = n;
				if (n <= 11)
					_numberFormat.PercentNegativePattern = n;
			}
			// Raised after the overrides and before the fields read _numberFormat, so handlers
			// that adjust NumberFormat still affect the result.
			InputNumericBox.RaisePrepareNumberFormat();
			// Initialize the format here.
			int formatStrLength = _format.Length;
			bool standardFormat = false;
			// A format is standard when it is empty or is one of the letters below followed by at
			// most two digits, such as "N2" or "C". "N123" and "#,##0" take the custom path.
			if (formatStrLength == 0)
				standardFormat = true;
			else
			{
				char firstChar = _format[0];
				if (firstChar == 'g' || firstChar == 'G' || firstChar == 'c' || firstChar == 'C' || firstChar == 'd' ||
					firstChar == 'D' || firstChar == 'e' || firstChar == 'E' || firstChar == 'f' || firstChar == 'F' ||
					firstChar == 'n' || firstChar == 'N' || firstChar == 'p' || firstChar == 'P' || firstChar == 'x' ||
					firstChar == 'X')
				{
					if (formatStrLength == 1 || (_format[1] >= '0' && _format[1] <= '9' &&
						(formatStrLength == 2 || (_format[2] >= '0' && _format[2] <= '9' && formatStrLength == 3))))
					{
						standardFormat = true;
					}
				}
			}
			string formatStr;
			string formatStr2 = string.Empty;
			bool emptyStr2 = false;
			if (standardFormat == true)
			{
				formatStr = _format;
				formatStr2 = _format;
				emptyStr2 = false;
			}
			else
			{
				// A custom format is split at its first two section separators; a ';' inside
				// single or double quotes or after a backslash is skipped. The first section
				// formats non-negative values, the second negative ones, and anything after the
				// second ';' is dropped. Example: "#,##0;(#,##0);zero" gives "#,##0" and
				// "(#,##0)".
				int separatorIndex1 = -1;
				int separatorIndex2 = -1;
				bool bySingleQuote = false;
				bool byDoubleQuotes = false;
				bool escapeChar = false;
				for (int i = 0; i < formatStrLength; i++)
				{
					char c = _format[i];
					if (escapeChar == true)
						escapeChar = false;
					else if (c == '\\')
						escapeChar = true;
					else if (bySingleQuote == true)
					{
						if (c == '\'')
							bySingleQuote = false;
					}
					else if (byDoubleQuotes == true)
					{
						if (c == '\"')
							byDoubleQuotes = false;
					}
					else if (c == '\'')
						bySingleQuote = true;
					else if (c == '\"')
						byDoubleQuotes = true;
					else if (c == ';')
					{
						if (separatorIndex1 == -1)
							separatorIndex1 = i;
						else
						{
							separatorIndex2 = i;
							break;
						}
					}
				}

				if (separatorIndex2 == -1)
				{
					if (separatorIndex1 == -1)
						formatStr = _format;
					else
					{
						formatStr = _format.Substring(0, separatorIndex1);
						formatStr2 = _format.Substring(separatorIndex1 + 1);
					}
				}
				else
				{
					formatStr = _format.Substring(0, separatorIndex1);
					formatStr2 = _format.Substring(separatorIndex1 + 1, separatorIndex2 - separatorIndex1 - 1);
				}

				// An empty or missing negative section reuses the positive one, as for "0.00;" or
				// "0.00", and emptyStr2 passes that fact to UpdateFormat.
				if (formatStr2.Length == 0)
				{
					formatStr2 = formatStr;
					emptyStr2 = true;
				}
				else
					emptyStr2 = false;
			}
			this._formatField.UpdateFormat(_numberFormat, formatStr, standardFormat, false);
			this._formatField2.UpdateFormat(_numberFormat, formatStr2, standardFormat, emptyStr2);
			// The current value is re-rendered in the active field with the caret section reset.
			_universalNumber.Format(_activeFormatField, _formattedNumber);
			_sectionCaretIndex = 0;
			_currentSection = CurrentSection.Nothing;
			UpdateText();
		}

		#endregion

		#region UpdateText()

		// Change the text displayed by the TextBox

		private void UpdateText()
		{
			string text;
			// An empty value renders as nothing, or as the bare negative sign after FlipSign made
			// an empty box negative; that sign is mapped as literal.
			if (ValueIsNull == true)
			{
				if (_formattedNumber.IsNegative == true)
				{
					text = _numberFormat.NegativeSign;
					_caretMap = new string(NumericChar, text.Length);
				}
				else
				{
					_caretMap = text = string.Empty;
				}
			}
			else
			{
				int textLength = _activeFormatField.Format.Length;
				StringBuilder foregroundStrBuilder = new StringBuilder(textLength);
				StringBuilder backgroundStrBuilder = new StringBuilder(textLength);
				int intSectionStartIndex = -1;
				int decSectionStartIndex = -1;
				int expSectionStartIndex = -1;
				bool isExpOnly = false;
				
				for (int i = 0; i < textLength; i++)
				{
					char c = _activeFormatField.Format[i];
					switch (c)
					{
						case '\u0001':
							if(_formattedNumber.IntDigits.Length > 0)
								intSectionStartIndex = foregroundStrBuilder.Length;
							break;
						case '\u0002':
							if(_formattedNumber.DecDigits.Length > 0 || _currentSection == CurrentSection.Decimal)
								decSectionStartIndex = foregroundStrBuilder.Length;
							break;
						case '\u0003':
							if (_formattedNumber.ExpDigits.Length > 0 || _currentSection == CurrentSection.Exponent)
							{
								expSectionStartIndex = foregroundStrBuilder.Length;
								// isExpOnly marks an exponent point reached before any integer or
								// decimal point, so later insertions do not shift it.
								if (intSectionStartIndex < 0 && decSectionStartIndex < 0)
									isExpOnly = true;
							}
							break;
						default:
							foregroundStrBuilder.Append(c);
							backgroundStrBuilder.Append(NumericChar);
							break;
					}
				}

				string intDigitStr;
				if (intSectionStartIndex >= 0)
				{
					intDigitStr = _formattedNumber.IntDigits;
					int intDigitStrLength = intDigitStr.Length;
					StringBuilder intPaddedStrBuilder = new StringBuilder(intDigitStr);
					StringBuilder intBackgroundStrBuilder = new StringBuilder(intDigitStrLength);
					intBackgroundStrBuilder.Append(DigitChar, intDigitStrLength);
					int[] groupSizes = _activeFormatField.GroupSizes;
					// Group separators are inserted from the right using the group sizes; the last
					// size repeats, and a size of 0 leaves the rest ungrouped. Example: digits
					// 1234567 with sizes {3} get separators at 4 and then 1, giving 1,234,567;
					// with {3,2} they give 12,34,567. Separators are mapped as literal.
					if (groupSizes.Length > 0)
					{
						int groupSizesIndex = 0;
						while (groupSizes[groupSizesIndex] > 0)
						{
							intDigitStrLength = intDigitStrLength - groupSizes[groupSizesIndex];
							if (intDigitStrLength <= 0)
								break;
							if (intDigitStrLength > 0)
							{
								intPaddedStrBuilder.Insert(intDigitStrLength, _activeFormatField.GroupSeparator);
								intBackgroundStrBuilder.Insert(intDigitStrLength,
									new string(NumericChar, _activeFormatField.GroupSeparator.Length));
								if (groupSizesIndex != groupSizes.Length - 1)
									++groupSizesIndex;
							}
						}
					}

					// Inserting the grouped integer digits shifts the later insertion points by
					// their length.
					foregroundStrBuilder.Insert(intSectionStartIndex, intPaddedStrBuilder.ToString());
					backgroundStrBuilder.Insert(intSectionStartIndex, intBackgroundStrBuilder.ToString());

					if (decSectionStartIndex >= 0)
						decSectionStartIndex = decSectionStartIndex + intPaddedStrBuilder.Length;
					if (expSectionStartIndex >= 0)
					{
						if (isExpOnly == false)
							expSectionStartIndex = expSectionStartIndex + intPaddedStrBuilder.Length;
					}
				}

				if (decSectionStartIndex >= 0)
				{
					// The decimal separator comes first; with no decimal digits only the separator
					// appears, which happens while the caret is in the decimal section.
					string paddedStr = _activeFormatField.DecimalSeparator + _formattedNumber.DecDigits;
					string backgroundStr = new string(DecimalSeparatorChar, _activeFormatField.DecimalSeparator.Length) +
							new string(DistributableDigitChar, _formattedNumber.DecDigits.Length);
					foregroundStrBuilder.Insert(decSectionStartIndex, paddedStr);
					backgroundStrBuilder.Insert(decSectionStartIndex, backgroundStr);
					if (expSectionStartIndex >= 0 && isExpOnly == false)
						expSectionStartIndex = expSectionStartIndex + paddedStr.Length;
				}

				if (expSectionStartIndex >= 0)
				{
					// The exponent prefix comes from the field and depends on the exponent sign.
					string exponentPrefixStr = (_formattedNumber.IsExpNegative == true ?
						_activeFormatField.NegativeExponentPrefix : _activeFormatField.PositiveExponentPrefix);
					foregroundStrBuilder.Insert(expSectionStartIndex, exponentPrefixStr + _formattedNumber.ExpDigits);
					backgroundStrBuilder.Insert(expSectionStartIndex, new string(ExponentElementChar, exponentPrefixStr.Length) +
							new string(DistributableExponentChar, _formattedNumber.ExpDigits.Length));
				}
				// Set the cursor map here
				_caretMap = backgroundStrBuilder.ToString();
				// Set the new displayed string here	
				text = foregroundStrBuilder.ToString();
			}
			// Update the string displayed by the TextBox
			if (Text != text)
			{
				// InternalTextChange keeps OnTextBoxTextChanged from treating this write as an
				// outside edit, and the previous flag is restored for nested calls. TextChanged is
				// raised here only outside a TextUpdating batch.
				bool oldFlag = InternalTextChange;
				InternalTextChange = true;
				TextBoxControl.Text = text;
				InternalTextChange = oldFlag;
				if (TextUpdating == false)
					InputNumericBox.RaiseTextChanged();
			}
		}

		#endregion

		#region CheckValueChanged()

		/// <summary>
		/// Raises Validating with Cancel preset to cancelOnFailure. A cancel leaves Validated false
		/// and skips both the commit and Validated; otherwise the value is committed and selected
		/// when commitOnSuccess is set, and Validated is raised.
		/// </summary>
		private void CheckValueChanged(bool commitOnSuccess, bool cancelOnFailure)
		{
			Validated = true;
			CancelEventArgs ce = new CancelEventArgs(cancelOnFailure);
			InputComponent.RaiseValidating(ce);
			if (ce.Cancel)
			{
				Validated = false;
				return;
			}
			if (commitOnSuccess == true)
			{
				CommitValue();
				_textBox.SelectAll();
			}
			InputComponent.RaiseValidated(EventArgs.Empty);
		}

		#endregion

		#region CheckFocus()

		private void CheckFocus()
		{
			// Converts the caret position into _currentSection and _sectionCaretIndex. Example:
			// 1,234.56 maps as 10111522; caret 3, before "34", gives Integer with 2 digits to its
			// right, and caret 7, before "6", gives Decimal with 1 digit to its left. An empty
			// value leaves Nothing.
			_currentSection = CurrentSection.Nothing;
			_sectionCaretIndex = 0;
			if (ValueIsNull == true)
				return;
			int pos = TextBoxControl.SelectionStart;
			// Caret right after an exponent prefix or digit: the exponent digits from the caret to
			// the end of the exponent run are counted.
			if (pos > 0 && (_caretMap[pos - 1] == ExponentElementChar || _caretMap[pos - 1] == DistributableExponentChar))
			{
				_currentSection = CurrentSection.Exponent;
				for (; pos < _caretMap.Length; pos++)
				{
					char c = _caretMap[pos];
					if (c == DistributableExponentChar)
						_sectionCaretIndex++;
					else if (c != ExponentElementChar)
						break;
				}
			}
			else if (_caretMap.IndexOf(DecimalSeparatorChar) >= 0 && _caretMap.IndexOf(DecimalSeparatorChar) < pos)
			{
				// Caret past the decimal separator: the decimal digits between the separator and
				// the caret are counted.
				_currentSection = CurrentSection.Decimal;
				for (int i = _caretMap.IndexOf(DecimalSeparatorChar) + 1; i < pos; i++)
				{
					if (_caretMap[i] == DistributableDigitChar)
						_sectionCaretIndex++;
				}
			}
			else
			{
				// Otherwise the caret is in the integer part: the integer digits from the caret up
				// to the separator, or to the end, are counted.
				_currentSection = CurrentSection.Integer;
				int i;
				if (_caretMap.IndexOf(DecimalSeparatorChar) < 0)
					i = _caretMap.Length;
				else
					i = _caretMap.IndexOf(DecimalSeparatorChar);
				--i;
				for (; i >= pos; i--)
				{
					if (_caretMap[i] == DigitChar)
						_sectionCaretIndex++;
				}
			}
		}

		#endregion

		#region UpdateCaretPosition()

		// Place the caret according to the current section and the caret index within it

		private void UpdateCaretPosition()
		{
			// The inverse of CheckFocus, run after re-rendering. It consumes _sectionCaretIndex
			// while walking, so every edit rebuilds it with CheckFocus first. Nothing starts at
			// the end of the exponent, and each missing part falls back leftwards: decimals, then
			// just after the separator, then the integer digits. Example: Integer with index 2 on
			// 10111522 steps over the digits at 4 and 3 and places the caret at 3.
			if (ValueIsNull == true)
			{
				TextBoxControl.Select(_caretMap.Length, 0);
				return;
			}
			if (_currentSection == CurrentSection.Nothing)
			{
				_currentSection = CurrentSection.Exponent;
				_sectionCaretIndex = 0;
			}
			int pos;
			if (_currentSection == CurrentSection.Exponent)
			{
				pos = _caretMap.LastIndexOf(DistributableExponentChar);
				if (pos < 0)
					pos = _caretMap.LastIndexOf(ExponentElementChar);
				if (pos >= 0)
				{
					while (_sectionCaretIndex > 0 && pos >= 0 && _caretMap[pos] == DistributableExponentChar)
					{
						--_sectionCaretIndex;
						--pos;
					}
					TextBoxControl.Select(pos + 1, 0);
					return;
				}
				_currentSection = CurrentSection.Decimal;
				// 29 means far right among the decimals: the loop below stops at the end of the
				// map, so with fewer digits the caret lands after the last one.
				_sectionCaretIndex = 29;
			}
			if (_currentSection == CurrentSection.Decimal)
			{
				pos = _caretMap.IndexOf(DistributableDigitChar);
				if (pos >= 0)
				{
					int lastDigitPos = pos;
					while (_sectionCaretIndex > 0)
					{
						++pos;
						if (pos == _caretMap.Length)
						{
							pos = lastDigitPos + 1;
							break;
						}
						if (_caretMap[pos] == DistributableDigitChar)
						{
							--_sectionCaretIndex;
							lastDigitPos = pos;
						}
					}
					TextBoxControl.Select(pos, 0);
					return;
				}
				pos = _caretMap.LastIndexOf(DecimalSeparatorChar);
				if (pos >= 0)
				{
					TextBoxControl.Select(pos + 1, 0);
					return;
				}
				_currentSection = CurrentSection.Integer;
				_sectionCaretIndex = 0;
			}
			pos = _caretMap.LastIndexOf(DigitChar);
			// With no integer digits, the caret goes just after the leading run of literal
			// characters.
			if (pos < 0)
			{
				pos = 0;
				while (pos < _caretMap.Length && _caretMap[pos] == NumericChar)
					++pos;
				TextBoxControl.Select(pos, 0);
				return;
			}
			// No digits to the right: the caret goes after the last integer digit.
			if (_sectionCaretIndex == 0)
			{
				TextBoxControl.Select(pos + 1, 0);
				return;
			}
			int digitPos = pos;
			// Walks left counting integer digits, so the caret lands before the index-th digit
			// from the right, or before the first digit when the index exceeds the count.
			for (; pos >= 0; pos--)
			{
				if (_caretMap[pos] == DigitChar)
				{
					digitPos = pos;
					--_sectionCaretIndex;
					if (_sectionCaretIndex == 0)
						break;
				}
			}
			TextBoxControl.Select(digitPos, 0);
		}

		#endregion

		#region UpdateTextAndValue()

		/// <summary>
		/// Shared exit for edits: updateText re-renders and re-places the caret, selectAll selects
		/// the text when focused, and valueChanged sets ValueChanged. Inside a TextUpdating batch
		/// only re-rendering happens. Otherwise TextChanged is raised when the text differs from
		/// previousText, always when that is null, and ValueChanged when valueChanged is true.
		/// </summary>
		private void UpdateTextAndValue(string previousText, bool updateText, bool selectAll, bool valueChanged)
		{
			if (valueChanged == true)
				ValueChanged = true;
			if (TextUpdating == true)
			{
				if (updateText == true)
				{
					UpdateText();
					UpdateCaretPosition();
				}
			}
			else
			{
				if (updateText == true)
				{
					// TextUpdating is set around UpdateText so that it does not raise TextChanged
					// itself; the comparison below raises it once.
					TextUpdating = true;
					UpdateText();
					TextUpdating = false;
					UpdateCaretPosition();
				}
				if (selectAll == true && HasFocus == true)
					TextBoxControl.SelectAll();
				if (previousText == null || previousText != Text)
					InputNumericBox.RaiseTextChanged();
				if (valueChanged == true)
					InputNumericBox.RaiseValueChanged();
			}
		}

		#endregion

		#region CopySelection()

		/// <summary>
		/// Copies the selected text as displayed, separators included; nothing is copied for an
		/// empty value or an empty selection. Any exception from the clipboard is swallowed.
		/// </summary>
		internal void CopySelection()
		{
			if (ValueIsNull == false)
			{
				int selectionLength = TextBoxControl.SelectionLength;
				if (selectionLength > 0)
				{
					int selectionStart = TextBoxControl.SelectionStart;
					string copyStr = Text.Substring(selectionStart, selectionLength);
					if (copyStr.Length > 0)
					{
						try
						{
							Clipboard.SetDataObject(copyStr, true);
						}
						catch (Exception)
						{
						}
					}
				}
			}
		}

		#endregion

		#region ClearSelection()

		/// <summary>
		/// A selection spanning the whole text empties the value. A partial one is removed digit by
		/// digit through ClearSection, after CheckFocus has set the section.
		/// </summary>
		internal void ClearSelection()
		{
			int selectionLength = TextBoxControl.SelectionLength;
			if (selectionLength > 0)
			{
				if (!ClearEntireNumber(selectionLength))
				{
					CheckFocus();
					ClearSection(TextBoxControl.SelectionStart, selectionLength);
				}
			}
		}

		#endregion

		#region ClearSection()

		/// <summary>
		/// Removes the digits whose map positions fall within [pos, pos + selectionLength). The map
		/// is walked from the right, so intLength, decLength and expLength become each digit's
		/// index within its digit string. For integers and exponents the new caret index counts the
		/// digits right of the rightmost removal; for decimals it counts the digits left of the
		/// leftmost. Example: 1234 with "3" selected leaves 124 and index 1. Returns false only for
		/// an empty selection.
		/// </summary>
		private bool ClearSection(int pos, int selectionLength)
		{
			if (selectionLength == 0)
				return false;
			int range = pos + selectionLength;
			string savedStr = Text;
			StringBuilder intDigitStrBuilder = new StringBuilder(_formattedNumber.IntDigits);
			StringBuilder decDigitStrBuilder = new StringBuilder(_formattedNumber.DecDigits);
			StringBuilder expDigitStrBuilder = new StringBuilder(_formattedNumber.ExpDigits);
			int intLength = intDigitStrBuilder.Length;
			int decLength = decDigitStrBuilder.Length;
			int expLength = expDigitStrBuilder.Length;
			bool intSectionSelected = false;
			bool expSectionSelected = false;
			bool hasDistributableInSelection = false;
			for (int i = _caretMap.Length - 1; i >= 0; i--)
			{
				if (_caretMap[i] == DigitChar)
				{
					intLength--;
					if (i >= pos && i < range)
					{
						intDigitStrBuilder.Remove(intLength, 1);
						hasDistributableInSelection = true;
						if (intSectionSelected == false)
						{
							_currentSection = CurrentSection.Integer;
							_sectionCaretIndex = intDigitStrBuilder.Length - intLength;
							intSectionSelected = true;
						}
					}
				}
				else if (_caretMap[i] == DistributableDigitChar)
				{
					decLength--;
					if (i >= pos && i < range)
					{
						decDigitStrBuilder.Remove(decLength, 1);
						hasDistributableInSelection = true;
						_currentSection = CurrentSection.Decimal;
						_sectionCaretIndex = decLength;
					}
				}
				else if (_caretMap[i] == DistributableExponentChar)
				{
					expLength--;
					if (i >= pos && i < range)
					{
						expDigitStrBuilder.Remove(expLength, 1);
						hasDistributableInSelection = true;
						if (expSectionSelected == false)
						{
							_currentSection = CurrentSection.Exponent;
							_sectionCaretIndex = expDigitStrBuilder.Length - expLength;
							expSectionSelected = true;
						}
					}
				}
			}
			_formattedNumber.IntDigits = intDigitStrBuilder.ToString();
			_formattedNumber.DecDigits = decDigitStrBuilder.ToString();
			_formattedNumber.ExpDigits = expDigitStrBuilder.ToString();
			_universalNumber.AssignNumber(_formattedNumber, true);

			// If the decimal digits are gone and the separator was selected, the caret returns to
			// the integer section, which also hides the separator on re-render. The exponent case
			// falls back to the decimals or the integers.
			if (decDigitStrBuilder.Length == 0 && _currentSection == CurrentSection.Decimal &&
				_caretMap.IndexOf(DecimalSeparatorChar, pos, selectionLength) >= 0)
			{
				_currentSection = CurrentSection.Integer;
				_sectionCaretIndex = 0;
			}
			if (expDigitStrBuilder.Length == 0 && _currentSection == CurrentSection.Exponent &&
				_caretMap.IndexOf(ExponentElementChar, pos, selectionLength) >= 0)
			{
				if (decDigitStrBuilder.Length > 0)
				{
					_currentSection = CurrentSection.Decimal;
					_sectionCaretIndex = 29;
				}
				else
				{
					_currentSection = CurrentSection.Integer;
					_sectionCaretIndex = 0;
				}
			}
			// A selected minus sign is cleared by CanDelete or CanBackspace, which do their own
			// update; otherwise the text and value are refreshed here.
			if (!CanDelete(pos, range, false, hasDistributableInSelection) &&
				!CanBackspace(pos, range, false, hasDistributableInSelection))
			{
				UpdateTextAndValue(savedStr, true, false, hasDistributableInSelection);
			}
			return true;
		}

		#endregion

		#region Clear()

		/// <summary>
		/// Resets to an empty value on the non-negative field with no caret section. Nothing is
		/// rendered here; every caller re-renders afterwards.
		/// </summary>
		private void Clear()
		{
			_sectionCaretIndex = 0;
			_currentSection = CurrentSection.Nothing;
			_activeFormatField = _formatField;
			_formattedNumber.Clear(_activeFormatField, false);
			_universalNumber.Clear();
		}

		#endregion

		#region ClearEntireNumber()

		private bool ClearEntireNumber(int selectionLength)
		{
			// Only a selection as long as the whole text counts. It empties the number and sets
			// ValueChanged unless the value was already empty.
			if (selectionLength > 0 && selectionLength == _caretMap.Length)
			{
				bool oldIsNull = ValueIsNull;
				Clear();
				UpdateTextAndValue(null, true, false, oldIsNull != true);
				return true;
			}
			return false;
		}
        #endregion

        #region CheckSelectionZero()
        /// <summary>
        /// Returns true when every map code from start up to, but not including, length is literal;
        /// length acts as an end index, and an empty range gives true.
        /// </summary>
        private bool CheckSelectionZero(int start, int length)
        {
            bool zeroSelection = true;
            for (int i = start; i < length; ++i)
            {
                if(_caretMap[i] != NumericChar)
                {
                    zeroSelection = false;
                    break;
                }
            }
            return zeroSelection;
        }
		#endregion

		#region CanDelete()

		/// <summary>
		/// For layouts with a leading minus, removes the sign when the key or selection reaches it
		/// across literal characters only. range &lt; 0 means a key press without a selection: with
		/// forBackspaceKey true, which the Delete key passes, the sign must lie at or right of the
		/// caret, and with false, from Backspace, to its left. Example: text "-12" with Backspace
		/// at caret 1 clears the sign at 0. A selection clears it when it covers the sign.
		/// </summary>
		private bool CanDelete(int pos, int range, bool forBackspaceKey, bool hasDistributableInSelection)
		{
			if (_activeFormatField.PrefixedByMinus == true)
			{
				// Uses the first negative sign, which counts only if nothing but literals precede
				// it.
				int minusIndex = Text.IndexOf(_numberFormat.NegativeSign);
				if (minusIndex >= 0 && CheckSelectionZero(0, minusIndex + 1))
				{
					if (range < 0 && ((forBackspaceKey == true && minusIndex >= pos && CheckSelectionZero(pos, minusIndex + 1)) ||
						(forBackspaceKey == false && minusIndex < pos && CheckSelectionZero(minusIndex, pos))))
					{
						return ClearMinusSign(hasDistributableInSelection);
					}
					if (range >= 0 && minusIndex >= pos && minusIndex < range)
						return ClearMinusSign(hasDistributableInSelection);
				}
			}
			return false;
		}

		#endregion

		#region CanBackspace()

		/// <summary>
		/// Mirrors CanDelete for layouts with a trailing minus: it uses the last sign, which must
		/// be followed only by literals.
		/// </summary>
		private bool CanBackspace(int pos, int range, bool forDelKey, bool hasDistributableInSelection)
		{
			if (_activeFormatField.SuffixedByMinus == true)
			{
				int minusIndex = Text.LastIndexOf(_numberFormat.NegativeSign);
				if (minusIndex >= 0 && CheckSelectionZero(minusIndex, _caretMap.Length))
				{
					if (range < 0 && ((forDelKey == true && minusIndex >= pos && CheckSelectionZero(pos, minusIndex + 1)) ||
						(forDelKey == false && minusIndex < pos && CheckSelectionZero(minusIndex, pos))))
					{
						return ClearMinusSign(hasDistributableInSelection);
					}
					if (range >= 0 && minusIndex >= pos && minusIndex < range)
						return ClearMinusSign(hasDistributableInSelection);
				}
			}
			return false;
		}

		#endregion

		#region FlipSign()

		/// <summary>
		/// '-' forces negative, '+' forces non-negative, and F9, which passes toClearMinusSign,
		/// always toggles. With the caret in the exponent, the exponent sign changes instead, and
		/// the value changes only when exponent digits exist. An empty value can still turn
		/// negative, switching to the negative field, so the minus shows before any digit is typed.
		/// </summary>
		private void FlipSign(bool toClearMinusSign, bool toForceNegative)
		{
			string savedStr = Text;
			CheckFocus();
			bool changeValue = false;
			if (ValueIsNull == true)
			{
				// Allow empty text to be "Negative"
				if (toClearMinusSign == true || _formattedNumber.IsNegative != toForceNegative)
				{
					_formattedNumber.IsNegative = !_formattedNumber.IsNegative;
					if (_formattedNumber.IsNegative == true)
						_activeFormatField = _formatField2;
					else
						_activeFormatField = _formatField;
				}
			}
			else
			{
				if (_currentSection != CurrentSection.Exponent)
				{
					if ((toClearMinusSign == true || _universalNumber.IsNegative != toForceNegative))
					{
						// The digits are re-formatted and the field switched to the new sign only
						// when Negate reports success.
						if (_universalNumber.Negate())
						{
							if (_universalNumber.IsNegative)
								_activeFormatField = _formatField2;
							else
								_activeFormatField = _formatField;
							_universalNumber.Format(_activeFormatField, _formattedNumber);
							changeValue = true;
						}
					}
				}
				else
				{
					if (toClearMinusSign == true || _formattedNumber.IsExpNegative != toForceNegative)
					{
						_formattedNumber.IsExpNegative = !_formattedNumber.IsExpNegative;
						if (_formattedNumber.ExpDigits.Length > 0)
						{
							_universalNumber.AssignNumber(_formattedNumber, false);
							changeValue = true;
						}
					}
				}
			}
			UpdateTextAndValue(savedStr, true, false, changeValue);
		}

		#endregion

		#region ClearMinusSign()

		/// <summary>
		/// Clears a minus sign, either from an empty but negative box or by negating a negative
		/// value, and re-renders. Returns whether anything was cleared.
		/// </summary>
		private bool ClearMinusSign(bool hasDistributableInSelection)
		{
			if (ValueIsNull && _formattedNumber.IsNegative == true)
			{
				_activeFormatField = _formatField;
				_formattedNumber.IsNegative = false;
				UpdateTextAndValue(null, true, false, hasDistributableInSelection);
				return true;
			}
			if (_universalNumber.IsNegative && _universalNumber.Negate())
			{
				_activeFormatField = _formatField;
				_formattedNumber.IsNegative = false;
				UpdateTextAndValue(null, true, false, true);
				return true;
			}
			return false;
		}

		#endregion

		#region InsertDecimalSeparator()

		/// <summary>
		/// Accepted only with the caret in the integer part or in no section, after removing any
		/// selection. The caret moves to the start of the decimal section and existing decimal
		/// digits are discarded: with 12.34 and the caret inside 12, typing the separator leaves 12
		/// with an empty decimal part. From an empty box the digit model is assigned, which marks a
		/// change.
		/// </summary>
		private bool InsertDecimalSeparator()
		{
			CheckFocus();
			if (_currentSection == CurrentSection.Nothing || _currentSection == CurrentSection.Integer)
			{
				ClearSelection();
				string savedStr = Text;
				bool valueChanged = false;
				_currentSection = CurrentSection.Decimal;
				_sectionCaretIndex = 0;
				if (ValueIsNull == true || _formattedNumber.DecDigits.Length > 0)
				{
					_formattedNumber.DecDigits = string.Empty;
					_universalNumber.AssignNumber(_formattedNumber, false);
					valueChanged = true;
				}
				UpdateTextAndValue(savedStr, true, false, valueChanged);
				return true;
			}
			else
				return false;
		}

		#endregion

		#region InsertExponent()

		/// <summary>
		/// Needs a non-empty value on a field that allows an exponent. It starts an empty exponent,
		/// discarding any existing exponent digits.
		/// </summary>
		private bool InsertExponent()
		{
			if (ValueIsNull == false && _activeFormatField.ExponentPartAllowable == true)
			{
				ClearSelection();
				string savedStr = Text;
				bool valueChanged = false;
				_currentSection = CurrentSection.Exponent;
				_sectionCaretIndex = 0;
				if (_formattedNumber.ExpDigits.Length > 0)
				{
					_formattedNumber.ExpDigits = string.Empty;
					_universalNumber.AssignNumber(_formattedNumber, false);
					valueChanged = true;
				}
				UpdateTextAndValue(savedStr, true, false, valueChanged);
				return true;
			}
			else
				return false;
		}

		#endregion

		#region SetNumberCursorLeft()

		// Used by the Left Arrow Key

		private void SetNumberCursorLeft()
		{
			// Moves the caret one editable position left, skipping runs of literal characters.
			// Example on 10111522 (1,234.56): from 2, after the comma, the first non-literal to
			// the left is at 0, so the caret lands at 1, before the comma. When it would stop
			// before a decimal separator or exponent prefix that follows a literal or a separator
			// code, the loop keeps moving left.
			int pos = TextBoxControl.SelectionStart;
			int index;
			while (true)
			{
				index = 0;
				for (int i = pos - 1; i >= 0; i--)
				{
					if (_caretMap[i] != NumericChar)
					{
						index = i + 1;
						if (index == pos)
							--index;
						break;
					}
				}
				pos = index;
				if (index <= 0)
					break;
				if (_caretMap[index] == DecimalSeparatorChar)
				{
					if (_caretMap[index - 1] == NumericChar || _caretMap[index - 1] == DecimalSeparatorChar)
						continue;
				}
				if (_caretMap[index] != ExponentElementChar ||
					(_caretMap[index - 1] != NumericChar && _caretMap[index - 1] != ExponentElementChar))
				{
					break;
				}
			}
			TextBoxControl.Select(index, 0);
		}

		#endregion

		#region SetNumberCursorRight()

		// Used by the Right Arrow Key

		private void SetNumberCursorRight()
		{
			// Mirrors the left move for the Right arrow: with an editable code at the caret it
			// steps one place, otherwise it jumps to the next editable code. Example on 10111522:
			// from 1, before the comma, it lands at 2, after it.
			int pos = TextBoxControl.SelectionStart;
			int index;
			while (true)
			{
				index = _caretMap.Length;
				for (int i = pos; i < index; i++)
				{
					if (_caretMap[i] != NumericChar)
					{
						if (i == pos)
						{
							index = i + 1;
							break;
						}
						else
						{
							index = i;
							break;
						}
					}
				}
				pos = index;
				if (index >= _caretMap.Length)
					break;
				if (_caretMap[index] == DecimalSeparatorChar)
				{
					if (_caretMap[index - 1] == NumericChar || _caretMap[index - 1] == DecimalSeparatorChar)
						continue;
				}
				if (_caretMap[index] != ExponentElementChar ||
					(_caretMap[index - 1] != NumericChar && _caretMap[index - 1] != ExponentElementChar))
				{
					break;
				}
			}
			TextBoxControl.Select(index, 0);
		}

		#endregion

		#region DeleteKeyPressed()

		/// <summary>
		/// A whole selection empties the value, a partial one goes to ClearSection, and a minus
		/// sign right of the caret goes to the minus checks. Otherwise the digit right of the caret
		/// is removed: integer 1234 with index 2 becomes 124 with index 1. A decimal digit at the
		/// caret is removed with the index kept. With nothing to remove, the text is still
		/// re-rendered, which re-places the caret.
		/// </summary>
		private void DeleteKeyPressed()
		{
			int selectionLength = TextBoxControl.SelectionLength;
			if (ClearEntireNumber(selectionLength))
				return;
			int range = TextBoxControl.SelectionStart;
			CheckFocus();
			if (ClearSection(range, selectionLength) || CanDelete(range, -1, true, false) || CanBackspace(range, -1, true, false))
				return;
			string previousStr = Text;
			bool valueChanged = true;
			string substr;
			if (_currentSection == CurrentSection.Integer && _sectionCaretIndex > 0)
			{
				substr = _formattedNumber.IntDigits;
				_formattedNumber.IntDigits = substr.Remove(substr.Length - _sectionCaretIndex, 1);
				--_sectionCaretIndex;
			}
			else
			{
				substr = _formattedNumber.DecDigits;
				if (_currentSection == CurrentSection.Decimal && _sectionCaretIndex < substr.Length)
				{
					_formattedNumber.DecDigits = substr.Remove(_sectionCaretIndex, 1);
				}
				else if (_currentSection == CurrentSection.Exponent && _sectionCaretIndex > 0)
				{
					substr = _formattedNumber.ExpDigits;
					_formattedNumber.ExpDigits = substr.Remove(substr.Length - _sectionCaretIndex, 1);
					--_sectionCaretIndex;
				}
				else
				{
					valueChanged = false;
				}
			}
			if (valueChanged == true)
				_universalNumber.AssignNumber(_formattedNumber, true);
			UpdateTextAndValue(previousStr, true, false, valueChanged);
		}

		#endregion

		#region ForegroundCharTyped

		/// <summary>
		/// Handles one typed or replayed character. Digits go in, and so do A-F in hex, where they
		/// take precedence over 'e' and 'E'. '-' and '+' set the sign, the first character of the
		/// field's decimal separator inserts it unless the keypad Decimal key just did, 'e' or 'E'
		/// starts the exponent, and '\b' is a backspace. Any other character is ignored.
		/// </summary>
		private void ForegroundCharTyped(char c)
		{
			if ((c >= '0' && c <= '9') || (_activeFormatField.IsHex == true && ((c >= 'A' && c <= 'F') || (c >= 'a' && c <= 'f'))))
				InsertNumeric(c);
			else if (c == '-' || c == '+')
			{
				ClearSelection();
				FlipSign(false, c == '-');
			}
			else if (_isDecimalMultiplyKeyPressed == false && _activeFormatField.DecimalPartAllowable == true &&
				_activeFormatField.DecimalSeparator.Length > 0 &&
				c == _activeFormatField.DecimalSeparator[0])
			{
				InsertDecimalSeparator();
			}
			else if (c == 'e' || c == 'E')
			{
				InsertExponent();
			}
			else if (c == '\b')
				BackspaceKeyPressed();
		}

		#endregion

		#region InsertNumeric()

		/// <summary>
		/// Integer digits go in left of the _sectionCaretIndex digits to the right, so the index
		/// stays the same: 1234 with index 2 plus 9 gives 12934 with the caret before 3. Decimal
		/// digits go in at the index, which then grows, and the exponent takes at most two digits.
		/// When the target section is full or cannot take the digit, the digit is dropped and
		/// nothing is re-rendered.
		/// </summary>
		private void InsertNumeric(char c)
		{
			ClearSelection();
			CheckFocus();

			bool valueChanged = true;
			string substr = _formattedNumber.IntDigits;
			if ((_currentSection == CurrentSection.Integer || _currentSection == CurrentSection.Nothing) &&
				substr.Length < _activeFormatField.MaxIntDigitCount)
			{
				_formattedNumber.IntDigits = substr.Insert(substr.Length - _sectionCaretIndex, new string(c, 1));
			}
			else
			{
				substr = _formattedNumber.DecDigits;
				if (_currentSection == CurrentSection.Decimal && substr.Length < _activeFormatField.MaxDecDigitCount)
				{
					_formattedNumber.DecDigits = substr.Insert(_sectionCaretIndex, new string(c, 1));
					++_sectionCaretIndex;
				}
				else
				{
					substr = _formattedNumber.ExpDigits;
					if (_currentSection == CurrentSection.Exponent && substr.Length < 2)
					{
						_formattedNumber.ExpDigits = substr.Insert(substr.Length - _sectionCaretIndex, new string(c, 1));
					}
					else
					{
						valueChanged = false;
					}
				}
			}
			if (valueChanged == true)
			{
				_universalNumber.AssignNumber(_formattedNumber, false);
				UpdateTextAndValue(null, true, false, true);
			}
		}

		#endregion

		#region BackspaceKeyPressed()

		/// <summary>
		/// Selections and minus signs are handled as for Delete. An empty decimal or exponent
		/// section is left, which hides its separator or prefix. Otherwise the digit left of the
		/// caret is removed: integer 1234 with index 2 becomes 134 with the caret still before 3,
		/// while removing a decimal digit before the caret lowers the index.
		/// </summary>
		private void BackspaceKeyPressed()
		{
			int selectionLength = TextBoxControl.SelectionLength;
			if (ClearEntireNumber(selectionLength) == true)
				return;
			int range = TextBoxControl.SelectionStart;
			CheckFocus();
			if (ClearSection(range, selectionLength) || CanDelete(range, -1, false, false) || CanBackspace(range, -1, false, false))
				return;
			string previousStr = Text;
			bool valueChanged = false;
			if (_currentSection == CurrentSection.Decimal && _formattedNumber.DecDigits.Length == 0)
			{
				_currentSection = CurrentSection.Integer;
				_sectionCaretIndex = 0;
			}
			else if (_currentSection == CurrentSection.Exponent && _formattedNumber.ExpDigits.Length == 0)
			{
				if (_formattedNumber.DecDigits.Length > 0)
				{
					_currentSection = CurrentSection.Decimal;
					_sectionCaretIndex = 29;
				}
				else
				{
					_currentSection = CurrentSection.Integer;
					_sectionCaretIndex = 0;
				}
			}
			else
			{
				string substr = _formattedNumber.IntDigits;
				if (_currentSection == CurrentSection.Integer && _sectionCaretIndex < substr.Length)
				{
					_formattedNumber.IntDigits = substr.Remove(substr.Length - _sectionCaretIndex - 1, 1);
					valueChanged = true;
				}
				else if (_currentSection == CurrentSection.Decimal && _sectionCaretIndex > 0)
				{
					--_sectionCaretIndex;
					_formattedNumber.DecDigits = _formattedNumber.DecDigits.Remove(_sectionCaretIndex, 1);
					valueChanged = true;
				}
				else
				{
					substr = _formattedNumber.ExpDigits;
					if (_currentSection == CurrentSection.Exponent && _sectionCaretIndex < substr.Length)
					{
						_formattedNumber.ExpDigits = substr.Remove(substr.Length - _sectionCaretIndex - 1, 1);
						valueChanged = true;
					}
				}
			}
			if (valueChanged == true)
			{
				_universalNumber.AssignNumber(_formattedNumber, true);
			}
			UpdateTextAndValue(previousStr, true, false, valueChanged);
		}

		#endregion

		#region Up/Down Spin Button Clicks

		private void OnSpinUpButtonClick(object sender, EventArgs e)
		{
			// Spin button clicks take the same path as IncValueEx and DecValueEx, including
			// SpinButtonClick and the focus check.
			IncValueEx();
		}

		private void OnSpinDownButtonClick(object sender, EventArgs e)
		{
			DecValueEx();
		}

		#endregion

		#region When TextBox Is Clicked...

		// Event handler for when the TextBox is clicked
		private void OnTextBoxClick(object sender, EventArgs args)
		{
			InputComponent.RaiseClick(true);
		}

		// Event handler for when the TextBox is double clicked
		private void OnTextBoxDoubleClick(object sender, EventArgs args)
		{
			InputComponent.RaiseDoubleClick(true);
		}

		#endregion

		#region When TextBox Text Changes...

		// Event handler for when the TextBox text changes

		private void OnTextBoxTextChanged(object sender, EventArgs args)
		{
			// Any text change not written by UpdateText: empty text makes the value empty, and
			// anything else is overwritten by re-rendering the model.
			if (InternalTextChange == false)
			{
				if(Text.Length == 0)
				{
					ValueIsNull = true;
				}
				else
				{
					UpdateText();
				}
			}
		}

		#endregion

		#region When TextBox Key Is Pressed...

		// Process function keys including Up/Down/Left/Right Arrow Keys, Delete, etc. on TextBox
		private void OnTextBoxKeyDown(object sender, KeyEventArgs e)
		{
			// KeyDown handlers can take over a key by setting Handled. Return with a pending
			// change validates, with Cancel preset when the value is out of range, and commits on
			// success. Escape rolls back and, after a failed validation, raises validation again
			// without committing.
			InputComponent.RaiseKeyDown(e);
			if (e.Handled == true)
				return;
			_isDecimalMultiplyKeyPressed = false;
			switch (e.KeyData)
			{
				case Keys.Return:
					if (ValueChanged)
						CheckValueChanged(true, !CheckValue());
					e.Handled = true;
					break;
				case Keys.Escape:
					if (ValueChanged)
					{
						EscapeChanges();
						if (ValidationFailed == true)
							CheckValueChanged(false, false);
					}
					e.Handled = true;
					break;
				case Keys.A | Keys.Control:
					TextBoxControl.SelectAll();
					e.Handled = true;
					break;
				case Keys.F9:
					if (ReadOnly == true)
						break;
					// F9 toggles the sign regardless of its current state.
					FlipSign(true, false);
					e.Handled = true;
					break;
				case Keys.Left:
					if (ReadOnly == true)
						break;
					SetNumberCursorLeft();
					e.Handled = true;
					break;
				case Keys.Right:
					if (ReadOnly == true)
						break;
					SetNumberCursorRight();
					e.Handled = true;
					break;
				case Keys.Delete:
					if (ReadOnly == true)
						break;
					DeleteKeyPressed();
					e.Handled = true;
					break;
				// Plain X only, so Ctrl+X does not match; it starts exponent entry and stays
				// unhandled when that is refused.
				case Keys.X:
					if (ReadOnly == true || InsertExponent() == false)
						break;
					e.Handled = true;
					break;
				// The keypad decimal key inserts the separator here, and the flag stops its
				// KeyPress character from inserting it again; the flag is set even when the
				// insertion is refused.
				case Keys.Decimal:
					_isDecimalMultiplyKeyPressed = true;
					if (ReadOnly == true || _activeFormatField.DecimalPartAllowable == false ||
						InsertDecimalSeparator() == false)
					{
						break;
					}
					e.Handled = true;
					break;
				// Up and Down step by Increment and are marked handled even when read-only blocks
				// the step.
				case Keys.Up:
					IncValue();
					e.Handled = true;
					break;
				case Keys.Down:
					DecValue();
					e.Handled = true;
					break;
			}
		}

		#endregion

		#region When TextBox Key Is Typed...

		// Process normal typing characters including 0 to 9, points, exponents, etc. on TextBox
		private void OnTextBoxKeyPress(object sender, KeyPressEventArgs e)
		{
			InputComponent.RaiseKeyPress(e);
			if (e.Handled == true)
				return;
			// The Ctrl+C, Ctrl+V and Ctrl+X characters are left unhandled for the text box. Every
			// other character is marked handled so the text box never inserts it, and it goes to
			// ForegroundCharTyped when the box is editable.
			switch (e.KeyChar)
			{
				case '\u0003':	// ^C
				case '\u0016':	// ^V
				case '\u0018':	// ^X
					break;
				default:
					if (ReadOnly == false)
						ForegroundCharTyped(e.KeyChar);
					e.Handled = true;// Suppresses the typing into text box
					break;
			}
		}

		// Event handler for when the TextBox typed keys are released
		private void OnTextBoxKeyUp(object sender, KeyEventArgs e)
		{
			InputComponent.RaiseKeyUp(e);
		}

		#endregion



		#region Paste()

		/// <summary>
		/// Replaces the selection and replays the clipboard text, with Unicode text preferred,
		/// through ForegroundCharTyped like typed keys, so unrecognized characters vanish. Example:
		/// with a '.' separator and a format that allows the digits, "$1,234.50" yields integer
		/// 1234 and decimals 50. Events wait for the final UpdateTextAndValue, which needs no
		/// re-render because each character already re-rendered the text.
		/// </summary>
		internal void Paste()
		{
			IDataObject clipData = Clipboard.GetDataObject();
			if (clipData != null)
			{
				string pasteStr = null;
				if (clipData.GetDataPresent(DataFormats.UnicodeText))
					pasteStr = (string)clipData.GetData(DataFormats.UnicodeText);
				else if (clipData.GetDataPresent(DataFormats.Text))
					pasteStr = (string)clipData.GetData(DataFormats.Text);
				if (pasteStr != null)
				{
					ClearSelection();
					string savedStr = Text;
					bool savedValueIsNull = ValueIsNull;
					decimal savedValue = Value;
					_isDecimalMultiplyKeyPressed = false;

					TextUpdating = true;
					for (int i = 0; i < pasteStr.Length; i++)
						ForegroundCharTyped(pasteStr[i]);
					TextUpdating = false;
					bool valueChanged = savedValueIsNull != ValueIsNull || (savedValueIsNull == false && savedValue != Value);
					UpdateTextAndValue(savedStr, false, false, valueChanged);
				}
			}
		}

		#endregion

		#region CurrentSection

		/// <summary>
		/// Which digit string the caret edits. Nothing means not yet determined, as after
		/// formatting, after Clear or for an empty value.
		/// </summary>
		private enum CurrentSection
		{
			Nothing = 0,
			Integer = 1,
			Decimal = 2,
			Exponent = 3,
		}

		#endregion
	}
}
