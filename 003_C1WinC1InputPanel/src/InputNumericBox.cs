using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.Globalization;
using System.Xml;
using C1.Win.C1InputPanel.Localization;

namespace C1.Win.C1InputPanel
{
    /// <summary>
    /// Represents a numeric textbox, i.e. a textbox, that allows the entering 
    /// of numeric data, having a value as decimal and a text representation.
    /// </summary>
    [DefaultEvent("ValueChanged")]
    public class InputNumericBox : InputComponent
    {
        #region Construction

        /// <summary>
        /// Creates a new instance of the InputNumericBox class.
        /// </summary>
        public InputNumericBox()
            : base()
        {
        }

        internal override void CreateElement()
        {
            // The element must exist before any property below is accessed, since they all forward
            // to it.
            this.XInputElement = new XInputNumericBox(this);

            this.XInputElement.Width = 100;
        }
        internal override void Load(System.Xml.XmlNode node)
        {
            // Text is excluded here because the numeric value below defines the content.
            LoadCommonProperties(node, ExcludedProperties.Text);

            // Minimum and Maximum are read before Value so that Value is range-checked against the
            // loaded bounds, not the previous ones.
            string s = InputUtil.Read(node, "minimum", "");
            if (s.Length > 0)
            {
                // Invariant culture matches Save, so a file reads the same on any machine locale.
                this.Minimum = decimal.Parse(s, CultureInfo.InvariantCulture);
            }
            else
            {
                this.ResetMinimum();
            }

            s = InputUtil.Read(node, "maximum", "");
            if (s.Length > 0)
            {
                this.Maximum = decimal.Parse(s, CultureInfo.InvariantCulture);
            }
            else
            {
                this.ResetMaximum();
            }
            
            // A missing value attribute means the value was null when saved, because Save writes
            // it only when ValueIsNull is false.
            s = InputUtil.Read(node, "value", "");
            if (s.Length > 0)
            {
                this.Value = decimal.Parse(s, CultureInfo.InvariantCulture);
            }
            else
            {
                this.ResetValue();
            }
            
            s = InputUtil.Read(node, "increment", "");
            if (s.Length > 0)
            {
                this.Increment = decimal.Parse(s, CultureInfo.InvariantCulture);
            }
            else
            {
                this.ResetIncrement();
            }
            
            this.Format = InputUtil.Read(node, "format", "");
            this.DecimalPlaces = InputUtil.Read(node, "decimalPlaces", -1);
            this.CurrencySymbol = InputUtil.Read(node, "currencySymbol", "");
            this.PositivePattern = InputUtil.Read(node, "positivePattern", -1);
            this.NegativePattern = InputUtil.Read(node, "negativePattern", -1);
            
            this.ShowSpinButtons = InputUtil.Read(node, "showSpinButtons", true);
            this.SpinButtonPressDelay = InputUtil.Read(node, "spinButtonPressDelay", 500);
            this.SpinButtonPressInterval = InputUtil.Read(node, "spinButtonPressInterval", 150);
            
            this.ReadOnly = InputUtil.Read(node, "readOnly", false);

            s = InputUtil.Read(node, "textAlign", "");
            if (s.Length > 0)
            {
                // Enum.Parse throws on a name that is not a HorizontalAlignment member.
                this.TextAlign = (HorizontalAlignment)Enum.Parse(typeof(HorizontalAlignment), s);
            }
            else
            {
                this.TextAlign = System.Windows.Forms.HorizontalAlignment.Left;
            }

            this.CueBanner = InputUtil.Read(node, "cueBanner", "");

            // An empty attribute restores the default text; a text lacking {0}, {1} or {2} is not
            // applied by the setter.
            s = InputUtil.Read(node, "outOfRangeErrorText", "");
            if (s.Length > 0)
            {
                OutOfRangeErrorText = s;
            }
            else
            {
                ResetOutOfRangeErrorText();
            }
        }

        /// <summary>
        /// Attributes equal to their defaults are omitted, and Load restores those same defaults
        /// when an attribute is absent, so the two must keep matching default values.
        /// </summary>
        internal override void Save(XmlWriter writer)
        {
            writer.WriteStartElement("numericBox");

            this.SaveCommonProperties(writer, ExcludedProperties.Text);

            // minimum
            if (this.ShouldSerializeMinimum() == true)
            {
                writer.WriteAttributeString("minimum", this.Minimum.ToString(CultureInfo.InvariantCulture));
            }

            // maximum
            if (this.ShouldSerializeMaximum() == true)
            {
                writer.WriteAttributeString("maximum", this.Maximum.ToString(CultureInfo.InvariantCulture));
            }

            // value
            if (this.ShouldSerializeValue() == true)
            {
                writer.WriteAttributeString("value", this.Value.ToString(CultureInfo.InvariantCulture));
            }

            // increment
            if (this.ShouldSerializeIncrement() == true)
            {
                writer.WriteAttributeString("increment", this.Increment.ToString(CultureInfo.InvariantCulture));
            }

            // format
            InputUtil.Write(writer, "format", this.Format, "");
            
            // decimal places
            InputUtil.Write(writer, "decimalPlaces", this.DecimalPlaces, -1);
            
            // currency symbol
            InputUtil.Write(writer, "currencySymbol", this.CurrencySymbol, "");



            // positive pattern
            InputUtil.Write(writer, "positivePattern", this.PositivePattern, -1);
            
            // negative pattern
            InputUtil.Write(writer, "negativePattern", this.NegativePattern, -1);            
            
            InputUtil.Write(writer, "showSpinButtons", this.ShowSpinButtons, true);
            
            InputUtil.Write(writer, "spinButtonPressDelay", this.SpinButtonPressDelay, 500);
            
            InputUtil.Write(writer, "spinButtonPressInterval", this.SpinButtonPressInterval, 150);

            InputUtil.Write(writer, "readOnly", this.ReadOnly, false);

            // Left is the default, matching the fallback in Load.
            if (TextAlign != System.Windows.Forms.HorizontalAlignment.Left)
            {
                writer.WriteAttributeString("textAlign", this.TextAlign.ToString());
            }
            InputUtil.Write(writer, "cueBanner", this.CueBanner, "");

            if (ShouldSerializeOutOfRangeErrorText())
            {
                writer.WriteAttributeString("outOfRangeErrorText", OutOfRangeErrorText);
            }
            
            writer.WriteEndElement();
        }
        #endregion

        #region ** properties
        /// <summary>
        /// Gets or sets the current Decimal value in the component.
        /// </summary>
		[C1Description("InputNumericBox.Value", "The current Decimal value in the component.")]
        [C1Category("Data")]
        [RefreshProperties(RefreshProperties.Repaint)]
        [Bindable(true)]
        public decimal Value 
        {
            get
            {
                return XInputNumericBox.Value;
            }
            set
            {
                // Each range check runs only when the bound is exceeded, so an in-range value
                // never reaches InputUtil.
                if(value < Minimum)
                {
                    InputUtil.ConstraintGE(value, this.Minimum, "InputNumericBox.Value");
                }

                if(value > Maximum)
                {
                    InputUtil.ConstraintLE(value, this.Maximum, "InputNumericBox.Value");
                }

                // The value is stored only after both range checks have run.
                XInputNumericBox.Value = value;
            }
        }

        /// <summary>
        /// Returns true if the Value property should be serialized.
        /// </summary>
        protected bool ShouldSerializeValue()
        {
            // A null value is not written, so reloading gives a null value again.
            return (ValueIsNull == false);
        }

        /// <summary>
        /// Resets the Value property.
        /// </summary>
        protected void ResetValue()
        {
            ValueIsNull = true;
        }
        
        /// <summary>
        /// Gets or sets whether the current value is null.
        /// </summary>
		[C1Description("InputNumericBox.ValueIsNull", "Indicates whether the current value is null.")]
        [C1Category("Data")]
        [DefaultValue(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [RefreshProperties(RefreshProperties.Repaint)]
        public bool ValueIsNull
        {
            get
            {
                return XInputNumericBox.ValueIsNull;
            }
            set
            {
                XInputNumericBox.ValueIsNull = value;
            }
        }
        /// <summary>
        /// Gets or sets the value exchanged with the data source; DBNull when the value is null.
        /// </summary>
        public override object BoundValue
        {
            get
            {
                if(!ValueIsNull)
                {
                    return Value;
                }
                else
                {
                    return DBNull.Value;
                }
            }
            set
            {
                if(value == null) value = DBNull.Value;
                // An equal value returns early, so rebinding the current value does nothing; null
                // was already mapped to DBNull so it compares equal to a null value.
                if(!object.Equals(BoundValue, value))
                {
                    if(value is decimal)
                    {
                        SetBoundValue((decimal) value);
                    }
                    else if(value is DBNull)
                    {
                        ValueIsNull = true;
                    }                 
                    else if(value is double)
                    {
                        double v = (double)value;
                        // Doubles outside the NumericBoxD bounds go through this branch instead of
                        // Convert.ToDecimal.
                        if (v > InputConst.NumericBoxD_MinValue && 
                            v < InputConst.NumericBoxD_MaxValue)                    
                        {
                            SetBoundValue(Convert.ToDecimal(v));
                        }
                        else
                        {
                            // Once the user has changed the value, an out-of-range double is
                            // clamped to the matching decimal extreme by sign, so a negative value
                            // becomes decimal.MinValue; before that it simply clears the value.
                            if(this.XInputNumericBox.ValueChanged)
                            {
                                // This goes through the Value setter, so the Minimum/Maximum
                                // checks there still apply to the extreme.
                                Value = v < 0 ? decimal.MinValue : decimal.MaxValue;
                            }
                            else
                            {
                                ValueIsNull = true;
                            }
                        }
                    }
                    else if(value is float)
                    {
                        float v = (float)value;
                        // Same split as for double, using the float limits in InputConst.
                        if(v > InputConst.NumericBoxF_MinValue &&
                            v < InputConst.NumericBoxF_MaxValue)
                        {
                            SetBoundValue(Convert.ToDecimal(v));
                        }
                        else
                        {
                            if(this.XInputNumericBox.ValueChanged)
                            {
                                Value = v < 0 ? decimal.MinValue : decimal.MaxValue;
                            }
                            else
                            {
                                ValueIsNull = true;
                            }
                        }
                    }
                    else if(value is IConvertible)
                    {
                        // Strings and other convertibles are parsed with the current culture,
                        // unlike the XML values, which are parsed with the invariant culture.
                        SetBoundValue(((IConvertible)value).ToDecimal(CultureInfo.CurrentCulture));
                    }
                    else
                    {
                        // Any value that is not convertible clears the value instead of throwing.
                        ValueIsNull = true;
                    }
                }
            }
        }
        /// <summary>
        /// Sets the value from the data source; an out-of-range value makes the value null
        /// unless the value has already been changed.
        /// </summary>
        /// <param name="val"></param>
        private void SetBoundValue(decimal val)
        {
            // Before any user change, a bound value outside Minimum..Maximum clears the value
            // instead of reaching the Value setter's range checks; after a change it is passed on
            // and checked there.
            if(!this.XInputNumericBox.ValueChanged && (val < Minimum || val > Maximum))
            {
                ValueIsNull = true;
            }
            else
            {                
                Value = val;
            }
        }

        /// <summary>
        /// Gets or sets the minimum value accepted by the component.
        /// </summary>
		[C1Description("InputNumericBox.Minimum", "The minimum value accepted by the component.")]
        [C1Category("Behavior")]
        [RefreshProperties(RefreshProperties.Repaint)]
        public decimal Minimum
        {
            get
            {
                return XInputNumericBox.Minimum;
            }
            set
            {
                XInputNumericBox.Minimum = value;
            }
        }
        
        /// <summary>
        /// Returns true if the Minimum property should be serialized.
        /// </summary>
        protected bool ShouldSerializeMinimum()
        {
            // Zero is the default minimum; ResetMinimum and Load rely on the same value.
            return (Minimum != 0);
        }

        /// <summary>
        /// Resets the Minimum property.
        /// </summary>
        protected void ResetMinimum()
        {
            Minimum = 0;
        }


        /// <summary>
        /// Gets or sets the maximum value accepted by the component.
        /// </summary>
		[C1Description("InputNumericBox.Maximum", "The maximum value accepted by the component.")]
        [C1Category("Behavior")]
        [RefreshProperties(RefreshProperties.Repaint)]
        public decimal Maximum
        {
            get
            {
                return XInputNumericBox.Maximum;
            }
            set
            {
                XInputNumericBox.Maximum = value;
            }
        }
        
        /// <summary>
        /// Returns true if the Maximum property should be serialized.
        /// </summary>
        protected bool ShouldSerializeMaximum()
        {
            // 100 is the default maximum, matching ResetMaximum.
            return (Maximum != 100);
        }

        /// <summary>
        /// Resets the Maximum property.
        /// </summary>
        protected void ResetMaximum()
        {
            Maximum = 100;
        }

        /// <summary>
        /// Gets or sets the amount by which the Value property changes when the users presses the up and down keys.
        /// </summary>
		[C1Description("InputNumericBox.Increment", "The amount by which the Value property changes when the users presses the up and down keys.")]
        [C1Category("Behavior")]
        public decimal Increment
        {
            get
            {
                return XInputNumericBox.Increment;
            }

            set
            {
                XInputNumericBox.Increment = value;
            }
        }

        /// <summary>
        /// Returns true if the Increment property should be serialized.
        /// </summary>
        protected bool ShouldSerializeIncrement()
        {
            // 1 is the default step, matching ResetIncrement.
            return (Increment != 1);
        }

        /// <summary>
        /// Resets the Increment property.
        /// </summary>
        protected void ResetIncrement()
        {
            Increment = 1;
        }

        /// <summary>
        /// Gets the NumberFormatInfo. 
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public NumberFormatInfo NumberFormat
        {
            get
            {
                return XInputNumericBox.NumberFormat;
            }
        }

        /// <summary>
        /// Gets or sets the format of the value dispalyed in the InputNumericBox.
        /// </summary>
		[C1Description("InputNumericBox.Format", "The format of the value dispalyed in the InputNumericBox.")]
		[C1Category("Format")]
        [DefaultValue("")]
        [Localizable(true)]
        [RefreshProperties(RefreshProperties.All)]
        public string Format
        {
            get
            {
                return XInputNumericBox.Format;
            }
            set
            {
                XInputNumericBox.Format = value;
            }
        }



        /// <summary>
        /// Sets the standard numeric format.
        /// </summary>
		[C1Description("InputNumericBox.StandardFormat", "Sets the standard numeric format.")]
		[C1Category("Format")]
        [RefreshProperties(RefreshProperties.All)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public InputNumberFormat StandardFormat
        {
            get
            {
                // One trailing digit of precision is stripped, then another, so a specifier with
                // up to two digits is recognized: "n12" becomes "n1" and then "n", giving Number.
                string s = Format;
                int iLen = s.Length;
                
                if (iLen == 3)
                {
                    if (s[2] >= '0' && s[2] <= '9')
                    {
                        s = s.Substring(0, 2);
                        iLen = 2;
                    }
                }
                if (iLen == 2)
                {
                    if (s[1] >= '0' && s[1] <= '9')
                    {
                        s = s.Substring(0, 1);
                        iLen = 1;
                    }
                }
                // Only a single letter or an empty string can be a standard format; anything
                // longer or unrecognized is Custom.
                if (iLen < 2)
                {
                    // An empty format counts as General, which is why the setter writes "" for
                    // General.
                    if (iLen == 0 || s == "g" || s == "G") 
                    {
                        return InputNumberFormat.General;
                    }
                    if (s == "c" || s == "C") 
                    {
                        return InputNumberFormat.Currency;
                    }
                    if (s == "d" || s == "D") 
                    {
                        return InputNumberFormat.Decimal;
                    }
                    if (s == "e" || s == "E") 
                    {
                        return InputNumberFormat.Scientific;
                    }
                    if (s == "f" || s == "F") 
                    {
                        return InputNumberFormat.FixedPoint;
                    }
                    if (s == "n" || s == "N") 
                    {
                        return InputNumberFormat.Number;
                    }
                    if (s == "p" || s == "P") 
                    {
                        return InputNumberFormat.Percent;
                    }
                    if (s == "X" || s == "x") 
                    {
                        return InputNumberFormat.Hexadecimal;
                    }
                }
                return InputNumberFormat.Custom;
            }
            set
            {
                // Setting the format already in effect leaves the format and patterns as they are,
                // so a precision such as "n2" is kept.
                if (value != StandardFormat)
                {
                    // Patterns are reset before Format changes, because their meaning depends on
                    // the standard format.
                    XInputNumericBox.ResetNumericPatterns();
                    
                    if (value == InputNumberFormat.Currency)
                    {
                        Format = "c";
                    }
                    else if (value == InputNumberFormat.Decimal)
                    {
                        Format = "d";
                    }
                    else if (value == InputNumberFormat.Scientific)
                    {
                        Format = "e";
                    }
                    else if (value == InputNumberFormat.FixedPoint)
                    {
                        Format = "f";
                    }
                    else if (value == InputNumberFormat.General)
                    {
                        Format = "";
                    }
                    else if (value == InputNumberFormat.Number)
                    {
                        Format = "n";
                    }
                    else if (value == InputNumberFormat.Percent)
                    {
                        Format = "p";
                    }
                    else if (value == InputNumberFormat.Hexadecimal)
                    {
                        // Custom has no branch here, so choosing Custom changes the patterns but
                        // keeps the current Format string.
                        Format = "X";
                    }
                }
            }
        }

        /// <summary>
        /// Returns true if the StandardFormat property should be serialized.
        /// </summary>
        protected bool ShouldSerializeStandardFormat()
        {
            // Only Format is persisted; this property is derived from it.
            return false;
        }

        /// <summary>
        /// Gets or sets the number of decimal places to display in the InputNumericBox.
        /// </summary>
		[C1Description("InputNumericBox.DecimalPlaces", "The number of decimal places to display in the InputNumericBox.")]
		[C1Category("Format")]
        [DefaultValue(-1)]
        [Localizable(true)]
        public int DecimalPlaces
        {
            get
            {
                return XInputNumericBox.DecimalPlaces;
            }
            set
            {
                XInputNumericBox.DecimalPlaces = value;
            }
        }

        /// <summary>
        /// Gets or sets the string to use as the currency symbol.
        /// </summary>
		[C1Description("InputNumericBox.CurrencySymbol", "The string to use as the currency symbol.")]
		[C1Category("Format")]
        [DefaultValue("")]
        [Localizable(true)]
        public string CurrencySymbol
        {
            get
            {
                return XInputNumericBox.CurrencySymbol;
            }
            set
            {
                XInputNumericBox.CurrencySymbol = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the format pattern for positive values. The meaning depends on the StandardFormat.
        /// </summary>
		[C1Description("InputNumericBox.PositivePattern", "The format pattern for positive values. The meaning depends on the StandardFormat.")]
		[C1Category("Format")]
        [DefaultValue(-1)]
        [Localizable(true)]
        [TypeConverter(typeof(C1.Win.C1InputPanel.Design.PositivePatternConverter))]
        public int PositivePattern
        {
            get
            {
                return XInputNumericBox.PositivePattern;
            }
            set
            {
                XInputNumericBox.PositivePattern = value;
            }
        }

        /// <summary>
        /// Gets or sets the format pattern for negative values. The meaning depends on the StandardFormat.
        /// </summary>
		[C1Description("InputNumericBox.NegativePattern", "The format pattern for negative values. The meaning depends on the StandardFormat.")]
		[C1Category("Format")]
        [DefaultValue(-1)]
        [Localizable(true)]
        [TypeConverter(typeof(C1.Win.C1InputPanel.Design.NegativePatternConverter))]
        public int NegativePattern
        {
            get
            {
                return XInputNumericBox.NegativePattern;
            }
            set
            {
                XInputNumericBox.NegativePattern = value;
            }
        }

        /// <summary>
        /// Gets or sets the text associated with this control.
        /// </summary>
        [Bindable(false)]
        [Browsable(false)]
        [Localizable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public override string Text
        {
            get
            {
                return XInputNumericBox.Text;
            }
            set
            {
                XInputNumericBox.Text = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the spin buttons should appear in the InputNumericBox.
        /// </summary>
		[C1Description("InputNumericBox.ShowSpinButtons", "Indicates whether the spin buttons should appear in the InputNumericBox.")]
		[C1Category("Appearance")]
        [DefaultValue(true)]
        public bool ShowSpinButtons
        {
            get
            {
                return XInputNumericBox.ShowSpinButtons;
            }
            set
            {
                XInputNumericBox.ShowSpinButtons = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the interval before the spin buttons start firing click events, in milliseconds.
        /// </summary>
		[C1Description("InputNumericBox.SpinButtonPressDelay", "The interval before the spin buttons start firing click events, in milliseconds.")]
		[C1Category("Behavior")]
        [DefaultValue(500)]
        public int SpinButtonPressDelay
        {
            get
            {
                return XInputNumericBox.SpinButtonPressDelay;
            }
            set
            {
                XInputNumericBox.SpinButtonPressDelay = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the interval between clicks when the spin buttons are kept pressed, in milliseconds.
        /// </summary>
		[C1Description("InputNumericBox.SpinButtonPressInterval", "The interval between clicks when the spin buttons are kept pressed, in milliseconds.")]
		[C1Category("Behavior")]
        [DefaultValue(150)]
        public int SpinButtonPressInterval
        {
            get
            {
                return XInputNumericBox.SpinButtonPressInterval;
            }
            set
            {
                XInputNumericBox.SpinButtonPressInterval = value; 
            }
        }

        /// <summary>
        /// Gets or sets an error message that appears if the entered value is 
        /// out the allowable bounds.
        /// </summary>
		[C1Description("InputNumericBox.OutOfRangeErrorText", "Error message that appears if the entered value is out the allowable bounds.")]
        [C1Category("Localization")]
        [Localizable(true)]
        public string OutOfRangeErrorText
        {
            get
            {
                return XInputNumericBox.OutOfRangeErrorText;
            }
            set
            {
                // restrict value
                if (value != null)
                {
                    int iMinPos = -1;
                    int iMaxPos = -1;
                    int iValuePos = -1;
                    
                    // The text is stored only if it contains all three placeholders {0}, {1} and
                    // {2}; other text and null are ignored without an error.
                    if ((iMinPos = value.IndexOf("{0}")) >= 0 && 
                        (iMaxPos = value.IndexOf("{1}")) >= 0 && 
                        (iValuePos = value.IndexOf("{2}")) >= 0)
                    {
                        XInputNumericBox.OutOfRangeErrorText = value;
                    }
                }
            }
        }

        /// <summary>
        /// Returns true if the OutOfRangeErrorText property should be serialized.
        /// </summary>
        protected bool ShouldSerializeOutOfRangeErrorText()
        {
            // The default comes from InputConst, so it is not written to the saved file.
            return (OutOfRangeErrorText != InputConst.NumericBox_OutOfRangeText);
        }

        /// <summary>
        /// Resets the OutOfRangeErrorText property.
        /// </summary>
        protected void ResetOutOfRangeErrorText()
        {
            OutOfRangeErrorText = InputConst.NumericBox_OutOfRangeText;
        }

        /// <summary>
        /// Gets or sets a value indicating whether the contents of the component can be changed.
        /// </summary>
		[C1Description("InputNumericBox.ReadOnly", "Indicates whether the contents of the component can be changed.")]
        [C1Category("Behavior")]
        [DefaultValue(false)]
        public bool ReadOnly
        {
            get
            {
                return XInputElement.ElementReadOnly;
            }
            set
            {
                // UpdateReadOnly runs only when the flag actually changes.
                if (XInputElement.ElementReadOnly != value)
                {
                    XInputElement.ElementReadOnly = value;
                    UpdateReadOnly();
                }
            }
        }
        /// <summary>
        /// Gets or sets how text is aligned in the InputNumericBox.
        /// </summary>
		[C1Description("InputNumericBox.TextAlign", "Gets or sets how text is aligned in the InputNumericBox.")]
		[C1Category("Appearance")]
        [DefaultValue(System.Windows.Forms.HorizontalAlignment.Left)]
        [Localizable(true)]
        public HorizontalAlignment TextAlign
        {
            get
            {
                return XInputNumericBox.TextAlign;
            }
            set
            {
                XInputNumericBox.TextAlign = value;
            }
        }

        /// <summary>
        /// Gets or sets the textual cue, or tip, that is displayed by the control to prompt the user for information.
        /// </summary>
		[C1Description("InputNumericBox.CueBanner", "Textual cue, or tip, to prompt the user for information.")]
		[C1Category("Appearance")]
        [Localizable(true)]
        [DefaultValue("")]
        public string CueBanner
        {
            get
            {
                return XInputNumericBox.CueBanner;
            }
            set
            {
                XInputNumericBox.CueBanner = value;
            }

        }

        /// <summary>
        /// Gets or sets the shortcut menu associated with a text box. 
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        public ContextMenu ContextMenu
        {
            get
            {
                return TextBox.ContextMenu;
            }
            set
            {
                TextBox.ContextMenu = value;
            }
        }
        /// <summary>
        /// Gets the contained TextBox instance
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        public TextBox TextBox
        {
            get
            {
                return XInputNumericBox.TextBoxControl;
            }
        }
        #endregion

        #region ** events
        internal override void RaiseTextChanged()
        {
            // Events are suppressed after disposal so that handlers never see a disposed
            // component.
            if (IsDisposed)
            {
                return;
            }
            OnTextChanged(EventArgs.Empty);
        }
        
        /// <summary>
        /// Occurs when the Value property changes.
        /// </summary>
		[C1Description("InputNumericBox.ValueChanged", "Fires when the Value property changes.")]
        [C1Category("Action")]
        public event EventHandler ValueChanged;

        /// <summary>
        /// Raises the ValueChanged event.
        /// </summary>
        /// <param name="e">A System.EventArgs that contains the event data</param>
        protected virtual void OnValueChanged(EventArgs e)
        {
            if (ValueChanged != null)
            {
                ValueChanged(this, e);
            }
        }

        internal void RaiseValueChanged()
        {
            if (IsDisposed)
            {
                return;
            }

            // Value listeners are told first, then the data-binding notification follows.
            OnValueChanged(EventArgs.Empty);
            RaiseBoundValueChanged(EventArgs.Empty);
        }

        /// <summary>
        /// Occurs when the NumberFormat property is recreated.
        /// </summary>
		[C1Category("Format")]
		[C1Description("InputNumericBox.PrepareNumberFormat", "Fires when the NumberFormat property is recreated.")]
        public event PrepareNumberFormatEventHandler PrepareNumberFormat;

        /// <summary>
        /// Raises the PrepareNumberFormat event.
        /// </summary>
        /// <param name="e">A PrepareNumberFormatEventArgs that contains the event data</param>
        protected virtual void OnPrepareNumberFormat(PrepareNumberFormatEventArgs e)
        {
            if (PrepareNumberFormat != null)
            {
                PrepareNumberFormat(this, e);
            }
        }

        internal void RaisePrepareNumberFormat()
        {
            if (IsDisposed)
            {
                return;
            }
            OnPrepareNumberFormat(new PrepareNumberFormatEventArgs(this.NumberFormat));
        }

        /// <summary>
        /// Occurs when the Format property has changed.
        /// </summary>
		[C1Category("PropertyChanged", "Property Changed")]
		[C1Description("InputNumericBox.FormatChanged", "Fires when the Format property changes.")]
        public event EventHandler FormatChanged;

        /// <summary>
        /// Raises the FormatChanged event.
        /// </summary>
        /// <param name="e">A EventArgs that contains the event data</param>
        protected virtual void OnFormatChanged(EventArgs e)
        {
            if (FormatChanged != null)
            {
                FormatChanged(this, e);
            }
        }

        internal void RaiseFormatChanged()
        {
            if (IsDisposed)
            {
                return;
            }
            OnFormatChanged(EventArgs.Empty);
        }

        /// <summary>
        /// Occurs when the up/down buttons are clicked, before their built-in processing.
        /// </summary>
		[C1Description("InputNumericBox.SpinButtonClick", "Fires when the up/down buttons are clicked, before their built-in processing.")]
        [C1Category("Behavior")]
        public event SpinButtonClickEventHandler SpinButtonClick;

        /// <summary>
        /// Raises the SpinButtonClick event.
        /// </summary>
        /// <param name="e">A SpinButtonClickEventArgs that contains the event data</param>
        protected virtual void OnSpinButtonClick(SpinButtonClickEventArgs e)
        {
            if (SpinButtonClick != null)
            {
                SpinButtonClick(this, e);
            }
        }

        internal void RaiseSpinButtonClick(SpinButtonClickEventArgs e)
        {
            if (IsDisposed)
                return;

            OnSpinButtonClick(e);
        }
        #endregion

        #region
        /// <summary>
        /// Raises a spin value event (for the up button).
        /// </summary>
        public void UpButton()
        {
            // Stepping happens only when InputUtil.CanClick allows it; otherwise the call does
            // nothing.
            if (InputUtil.CanClick(this))
            {
                this.XInputNumericBox.IncValueEx();
            }
        }

        /// <summary>
        /// Raises a spin value event (for the down button).
        /// </summary>
        public void DownButton()
        {
            if (InputUtil.CanClick(this))
            {
                this.XInputNumericBox.DecValueEx();
            }
        }
        #endregion

        #region ** Behavior
        internal override NewItemType GetItemType()
        {
            return NewItemType.InputNumericBox;
        }
        #endregion

        #region ** overrides
        /// <summary>
        /// Gets the default element width.
        /// </summary>
        protected override int DefaultElementWidth
        {
            get
            {
                return 100;
            }
        }

        /// <summary>
        /// Gets the default width.
        /// </summary>
        protected override int DefaultWidth
        {
            get
            {
                return 100;
            }
        }

        /// <summary>
        /// Gets the VerticalAlign value when it is not set.
        /// </summary>
        protected override InputContentAlignment NotSetVerticalAlign
        {
            get
            {
                return InputContentAlignment.Near;
            }
        }
        internal override Control ContainedControl
        {
            get
            {
                return TextBox;
            }
        }
        internal override void UpdateReadOnly()
        {
            // IsReadOnly is used here rather than ReadOnly, so the element state can also follow
            // the base component's read-only state.
            this.XInputNumericBox.ReadOnly = IsReadOnly;
        }
        #endregion

        #region ** private
        private XInputNumericBox XInputNumericBox
        {
            get
            {
                // This cast holds because CreateElement always creates an XInputNumericBox.
                return (XInputNumericBox)XInputElement;
            }
        }
        #endregion
    }
}
