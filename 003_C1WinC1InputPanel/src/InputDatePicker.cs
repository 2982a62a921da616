using System;
using System.Globalization;
using System.ComponentModel;
using System.Windows.Forms;
using C1.Win.C1InputPanel.Localization;

namespace C1.Win.C1InputPanel
{
    /// <summary>
    /// Represents an input component that allows the user to select a date. 
    /// This component can edit only valid date values.
    /// </summary>
    [DefaultEvent("ValueChanged")]
    public class InputDatePicker : InputDropDown
    {
        /// <summary>
        /// Creates new instance of the InputDatePicker class.
        /// </summary>
        public InputDatePicker()
            : base()
        {
        }

        #region Overrides

        /// <summary>
        /// Creates an XInputDatePicker object.
        /// </summary>
        internal override void CreateElement()
        {
            // Every typed accessor in this class casts XInputElement to this element type, so it
            // must be created before any property is used.
            XInputElement = new XInputDatePicker(this);
        }

        /// <summary>
        /// Loads the InputDatePicker from a file.
        /// </summary>
        /// <param name="node">An XmlNode to load the InputDatePicker from.</param>
        internal override void Load(System.Xml.XmlNode node)
        {
            // Text is excluded from the common properties because the displayed text comes from
            // the value and format loaded below, not from a stored string.
            LoadCommonProperties(node, ExcludedProperties.Text);

            // value
            string s = InputUtil.Read(node, "value", string.Empty);
            if (s.Length > 0)
            {
                // The invariant culture matches the one Save writes with, so a file reads back the
                // same way whatever the current culture is.
                Value = DateTime.Parse(s, CultureInfo.InvariantCulture);
            }
            else
            {
                // A missing or empty value attribute means the saved picker had no date. Resetting
                // clears any date left from before the load.
                ResetValue();
            }

            // format
            Format = InputUtil.Read(node, "format", string.Empty);
            // showToday
            ShowToday = InputUtil.Read(node, "showToday", true);
            // readOnly
            ReadOnly = InputUtil.Read(node, "readOnly", false);
            // textAlign
            s = InputUtil.Read(node, "textAlign", string.Empty);
            if (s.Length > 0)
            {
                // Enum.Parse expects the enum member name that Save writes with ToString, for
                // example "Center". A name that is not a member throws here.
                TextAlign = (HorizontalAlignment)Enum.Parse(typeof(HorizontalAlignment), s);
            }
            else
            {
                // An absent attribute means Left, because Save omits the attribute when the
                // alignment is Left.
                TextAlign = System.Windows.Forms.HorizontalAlignment.Left;
            }
            // cueBanner
            CueBanner = InputUtil.Read(node, "cueBanner", string.Empty);

        }

        /// <summary>
        /// Saves the InputDatePicker to a file.
        /// </summary>
        /// <param name="writer">An XmlWriter to save the InputDatePicker element to.</param>
        internal override void Save(System.Xml.XmlWriter writer)
        {
            writer.WriteStartElement("datePicker");
            SaveCommonProperties(writer, ExcludedProperties.Text);
            // The value attribute is written only when a date is set. A null date is saved as the
            // absence of the attribute, which Load turns back into a null value.
            if (ShouldSerializeValue()) writer.WriteAttributeString("value", Value.ToString(CultureInfo.InvariantCulture));
            // Each of these writes passes its default value, so a setting left at its default
            // produces no attribute. The read defaults in Load must stay the same as these
            // defaults.
            InputUtil.Write(writer, "format", Format, string.Empty);
            InputUtil.Write(writer, "showToday", ShowToday, true);
            InputUtil.Write(writer, "readOnly", ReadOnly, false);
            // textAlign
            if (TextAlign != System.Windows.Forms.HorizontalAlignment.Left) writer.WriteAttributeString("textAlign", TextAlign.ToString());
            // cueBanner
            InputUtil.Write(writer, "cueBanner", CueBanner, string.Empty);
            writer.WriteEndElement();
        }
        #endregion

        #region Data
        /// <summary>
        /// Gets or sets the selected date.
        /// </summary>
        /// <value>
        /// The date value assigned to the component. 
        /// </value>
        [
        C1Category("Data"),
        C1Description("InputDatePicker.Value", "The date value assigned to the component."),
        RefreshProperties(RefreshProperties.Repaint),
        Bindable(true)
        ]
        public DateTime Value
        {
            get
            {
                return XInputDatePicker.Value;
            }
            set
            {
                XInputDatePicker.Value = value;
            }
        }


        /// <summary>
        /// Gets a value indicating whether value has changed.
        /// </summary>
        /// <returns><b>true</b> if value has changed, <b>false</b> otherwise.</returns>
        protected bool ShouldSerializeValue()
        {
            // Only a non-null date is persisted, so a picker left empty keeps no date in the
            // designer or in the XML file.
            return !ValueIsNull;
        }

        /// <summary>
        /// Resets value to default.
        /// </summary>
        protected void ResetValue()
        {
            // Resetting means clearing to null, not assigning a particular date.
            ValueIsNull = true;
        }

        /// <summary>
        /// Gets or sets a value indicating whether value is null.
        /// </summary>
        [
        C1Category("Data"),
        C1Description("InputDatePicker.ValueIsNull", "Indicates whether the selected date is null."),
        RefreshProperties(RefreshProperties.Repaint),
        DefaultValue(true),
        DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)
        ]
        public bool ValueIsNull
        {
            get
            {
                return XInputDatePicker.ValueIsNull;
            }
            set
            {
                XInputDatePicker.ValueIsNull = value;                
            }
        }


        /// <summary>
        /// Gets or sets the bound value.
        /// </summary>
        public override object BoundValue
        {
            get
            {
                // A null date is reported to binding as DBNull, never as a default DateTime. This
                // keeps "no date" distinct from 1/1/0001.
                return ValueIsNull ? DBNull.Value : (object)Value;
            }
            set
            {
                // IMPORTANT: do not throw exceptions. Use ValueIsNull for indicating null value.
                if (value == null) value = DBNull.Value;
                // Comparing against the current bound value skips redundant assignments, so a
                // rebind with an equal value does not raise ValueChanged again. Two DBNull values
                // compare equal, so a null that stays null is also skipped.
                if (!object.Equals(BoundValue, value))
                {
                    if (value is DateTime)
                    {
                        Value = (DateTime)value;
                    }
                    else if (value is DBNull)
                    {
                        ValueIsNull = true;
                    }
                    else if (value is IConvertible)
                    {
                        // Strings and other convertible values are converted with the picker's own
                        // DateFormat as the format provider. Text bound from a data source is
                        // therefore read in the same format the control displays, not in the
                        // thread culture.
                        try
                        {
                            Value = ((IConvertible)value).ToDateTime(DateFormat);
                        }
                        catch (FormatException)
                        {
                            ValueIsNull = true;
                        }
                        catch (InvalidCastException)
                        {
                            ValueIsNull = true;
                        }
                    }
                    else
                    {
                        // Any other type clears the value instead of throwing, in line with the
                        // rule above.
                        ValueIsNull = true;
                    }
                }
            }
        }

        /// <summary>
        /// Gets object describing current date format.
        /// </summary>
        [
        DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
        Browsable(false)
        ]
        public DateTimeFormatInfo DateFormat
        {
            get
            {
                return this.XInputDatePicker.DateFormat;
            }
        }

        /// <summary>
        /// Gets or sets a string of characters that represents the custom date format.
        /// </summary>
        /// <value>
        /// The format of the date that appears in the text box.  
        /// The default is an empty string ("").
        /// </value>
        /// <remarks>
        /// Sets the type of format the date in the control displays.
        /// This property allows you to specify the format that your custom format string uses.  
        /// You can set this property by using the members of the <see cref="DateTimeFormats"/> class to create any valid format.
        /// </remarks>
        [
        Localizable(true),
        C1Category("Format"),
        C1Description("InputDatePicker.Format", "The custom date format string."),
        DefaultValue(""),
        RefreshProperties(RefreshProperties.Repaint)
        ]
        public string Format
        {
            get
            {
                return XInputDatePicker.Format;
            }
            set
            {
                XInputDatePicker.Format = value;
            }
        }

        /// <summary>
        /// Gets or sets standard date format.
        /// </summary>
        /// <value><see cref="InputDateFormat"/></value>
        [
        C1Category("Format"),
        C1Description("InputDatePicker.StandardFormat", "Sets the standard date format."),
        DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
        RefreshProperties(RefreshProperties.Repaint)
        ]
        public InputDateFormat StandardFormat
        {
            get
            {
                // this propery is not serialized
                string f = Format;
                // The empty string and "d" both map to ShortDate. Empty is the default Format and
                // is the form the setter writes back.
                if (f.Length == 0 || f == "d")
                {
                    return InputDateFormat.ShortDate;
                }
                else if (f == "D")
                {
                    return InputDateFormat.LongDate;
                }
                else if (f == "m" || f == "M")
                {
                    return InputDateFormat.MonthDay;
                }
                else if (f == "y" || f == "Y")
                {
                    return InputDateFormat.YearMonth;
                }
                else
                {
                    // Any other string, including custom patterns and standard specifiers not
                    // listed here, reads as Custom.
                    return InputDateFormat.Custom;
                }
            }
            set
            {
                // Setting the kind already in effect leaves Format alone. For example, "M" is not
                // rewritten to "m", and "d" is not rewritten to empty.
                if (value != StandardFormat)
                {
                    // this propery is not serialized
                    if (value == InputDateFormat.ShortDate)
                    {
                       // ShortDate is stored as the empty string rather than "d", so Format equals
                       // its DefaultValue and is not persisted.
                       Format = string.Empty;
                    }
                    else if (value == InputDateFormat.LongDate)
                    {
                        Format = "D";
                    }
                    else if (value == InputDateFormat.MonthDay)
                    {
                        Format = "m";
                    }
                    else if (value == InputDateFormat.YearMonth)
                    {
                        // No branch handles Custom, so assigning Custom leaves Format unchanged. A
                        // custom format is set only through Format itself.
                        Format = "y";
                    }
                }
            }
        }

        /// <summary>
        /// Gets a value indicating whether the StandardFormat property should be persisted.
        /// </summary>
        /// <returns><b>False</b> - it is not serialized.</returns>
        protected bool ShouldSerializeStandardFormat()
        {
            // this propery is not serialized
            return false;
        }

        /// <summary>
        /// Gets or sets the text associated with this control.
        /// </summary>
        [
        Browsable(false),
        DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
        Bindable(false), 
        Localizable(false)
        ]
        public override string Text
        {
            get
            {
                // The text is read straight from the inner text box, so it shows what is currently
                // displayed, in the active format.
                return XInputDatePicker.TextBoxControl.Text;
            }
            set
            {
                if (value == null) value = string.Empty;
                // Assigning the text already shown does nothing, so re-setting the same string
                // does not re-parse it or change the value.
                if (Text != value)
                {
                    DateTime d;
                    // NoCurrentDateDefault stops a time-only string from taking today's date. For
                    // example, "10:30" parses to 1/1/0001 10:30, not to today at 10:30.
                    if (value.Length > 0 && DateTime.TryParse(value, this.DateFormat, DateTimeStyles.NoCurrentDateDefault, out d))
                    {
                        Value = d;
                    }
                    else
                    {
                        // An empty string or one that does not parse as a date clears the value
                        // rather than throwing. Invalid text can therefore never leave a stale
                        // date behind.
                        ValueIsNull = true;
                    }
                }
            }
        }
        #endregion

        #region Calendar related members

        /// <summary>
        /// Gets or sets whether the today date should be displayed at the bottom of the monthcalendar.
        /// </summary>
        [
        C1Category("Appearance"),
        C1Description("InputDatePicker.ShowToday", "Indicates whether the today date is displayed at the bottom of the Calendar."),
        DefaultValue(true)
        ]
        public bool ShowToday
        {
            get
            {
                return XInputDatePicker.ShowToday;
            }
            set
            {
                XInputDatePicker.ShowToday = value;
            }
        }
        #endregion

        #region ReadOnly

        /// <summary>
        /// Gets or sets whether the text may be edited or not.
        /// </summary>
        [
        C1Category("Behavior"),
        C1Description("InputDatePicker.ReadOnly", "Indicates whether the contents of the component can be changed."),
        DefaultValue(false)
        ]
        public bool ReadOnly
        {
            get
            {
                return XInputElement.ElementReadOnly;
            }
            set
            {
                // UpdateReadOnly runs only when the flag actually changes.
                if (this.XInputElement.ElementReadOnly != value)
                {
                    this.XInputElement.ElementReadOnly = value;
                    UpdateReadOnly();
                }
            }
        }
         
        # region TextAlign

        /// <summary>
        /// Gets or sets the alignment of text in the editing control.
        /// </summary>
        [
        C1Category("Appearance"),
        C1Description("InputDatePicker.TextAlign", "Gets or sets how text is aligned in the InputDatePicker."),
        DefaultValue(System.Windows.Forms.HorizontalAlignment.Left),
        Localizable(true)
        ]
        public HorizontalAlignment TextAlign
        {
            get
            {
                return XInputDatePicker.TextAlign;
            }
            set
            {
                XInputDatePicker.TextAlign = value;
            }
        }

        # endregion
        #endregion

        #region Cue Banner
        /// <summary>
        /// Gets or sets the textual cue, or tip, that is displayed by the edit control to prompt the user for information.
        /// </summary>
        [
        C1Category("Appearance"),
        Localizable(true),
        DefaultValue(""),
        C1Description("InputDatePicker.CueBanner", "Textual cue, or tip, to prompt the user for information.")
        ]
        public string CueBanner
        {
            get
            {
                return XInputDatePicker.CueBanner;
            }
            set
            {
                XInputDatePicker.CueBanner = value;
            }
        }
        #endregion

        #region ContainedControl

        /// <summary>
        /// Gets or sets the context menu.
        /// </summary>
        [
        Browsable(false),
        DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
        EditorBrowsable(EditorBrowsableState.Advanced)
        ]
        public ContextMenu ContextMenu
        {
            get
            {
                // The context menu belongs to the inner text box, so it appears on right-clicks
                // over the date text.
                return this.XInputDatePicker.TextBoxControl.ContextMenu;
            }
            set
            {
                this.XInputDatePicker.TextBoxControl.ContextMenu = value;
            }
        }

        /// <summary>
        /// Gets the inner text box control.
        /// </summary>
        [
        Browsable(false),
        DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
        EditorBrowsable(EditorBrowsableState.Advanced)
        ]
        public TextBox TextBox
        {
            get
            {
                return this.XInputDatePicker.TextBoxControl;
            }
        }
        #endregion

        #region Private/Internal

        /// <summary>
        /// Raises TextChanged event.
        /// </summary>
        internal override void RaiseTextChanged()
        {
            // Each Raise method checks IsDisposed, so no event reaches handlers after the control
            // has been disposed.
            if (IsDisposed == false)
            {
                this.OnTextChanged(EventArgs.Empty);
            }
        }
        #endregion

        #region ValueChanged
        /// <summary>
        /// Occurs when the <see cref="InputDatePicker.Value"/> property changes.
        /// </summary>
        /// <remarks>
        /// <para>
        /// This event is raised when date value is changed by either some method 
        /// or by user via UI.
        /// </para>
        /// </remarks>
        [
        C1Category("Action"),
        C1Description("InputDatePicker.ValueChanged", "Fires when the Value property changes.")
        ]
        public event EventHandler ValueChanged;

        /// <summary>
        /// Raises the <see cref="InputDatePicker.ValueChanged"/> event.
        /// </summary>
        /// <param name="e">
        /// An <see cref="System.EventArgs"/> that contains the event data.
        /// </param>
        protected virtual void OnValueChanged(EventArgs e)
        {
            if (this.ValueChanged != null)
            {
                this.ValueChanged(this, e);
            }
        }

        /// <summary>
        /// Raises ValueChanged event.
        /// </summary>
        internal void RaiseValueChanged()
        {
            if (IsDisposed == false)
            {
                // Handlers of ValueChanged run before binding is told of the new value.
                OnValueChanged(EventArgs.Empty);
                // This notification must follow every value change, including a change to null, so
                // that bound data stays in step with the control.
                RaiseBoundValueChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// Occurs when the <see cref="DateFormat"/> property is being calculated.
        /// </summary>
        [
        C1Category("Format"),
        C1Description("InputDatePicker.PrepareDateFormat", "Fires when the DateFormat property is recreated.")
        ]
        public event PrepareDateTimeFormatEventHandler PrepareDateFormat;

        /// <summary>
        /// Raises the <see cref="PrepareDateFormat"/> event.
        /// </summary>
        /// <param name="e">An <see cref="PrepareDateTimeFormatEventArgs"/> that contains the event data.</param>
        protected virtual void OnPrepareDateFormat(PrepareDateTimeFormatEventArgs e)
        {
            if (this.PrepareDateFormat != null)
            {
                this.PrepareDateFormat(this, e);
            }
        }

        /// <summary>
        /// Raises PrepareDateFormat event.
        /// </summary>
        internal void RaisePrepareDateFormat()
        {
            if (IsDisposed == false)
            {
                // Handlers receive the same DateFormat object the picker reports through its
                // DateFormat property.
                OnPrepareDateFormat(new PrepareDateTimeFormatEventArgs(DateFormat));
            }
        }

        /// <summary>
        /// Occurs when the <see cref="InputDatePicker.Format"/> property changes.
        /// </summary>
        [
        C1Category("PropertyChanged", "Property Changed"),
        C1Description("InputDatePicker.FormatChanged", "Fires when the Format property changes.")
        ]
        public event EventHandler FormatChanged;

        /// <summary>
        /// Raises the <see cref="FormatChanged"/> event.
        /// </summary>
        /// <param name="e">An <see cref="System.EventArgs"/> that contains the event data.</param>
        protected virtual void OnFormatChanged(EventArgs e)
        {
            if (this.FormatChanged != null)
            {
                this.FormatChanged(this, e);
            }
        }

        /// <summary>
        /// Raises FormatChanged event.
        /// </summary>
        internal void RaiseFormatChanged()
        {
            if (IsDisposed == false)
            {
                OnFormatChanged(EventArgs.Empty);
            }
        }


        /// <summary>
        /// Occurs when the user clicks a date in the calendar.
        /// </summary>
        [
        C1Category("Action"),
        C1Description("InputDatePicker.DateClick", "Fires when a date is clicked in the drop-down calendar.")
        ]
        public event EventHandler DateClick;
 
        /// <summary>
        /// Raises the <see cref="InputDatePicker.DateClick"/> event.
        /// </summary>
        /// <param name="e">
        /// An <see cref="System.EventArgs"/> that contains the event data.
        /// </param>
        protected virtual void OnDateClick(EventArgs e)
        {
            if (this.DateClick != null)
            {
                this.DateClick(this, e);
            }
        }

        /// <summary>
        /// Raises DateClick event.
        /// </summary>
        internal void RaiseDateClick()
        {
            if (IsDisposed == false)
            {
                OnDateClick(EventArgs.Empty);
            }
        }
        #endregion

        #region Overrides

        /// <summary>
        /// Gets a value indicating the type of item as NewItemType.
        /// </summary>
        /// <returns><b>InputDatePicker.</b></returns>
        internal override NewItemType GetItemType()
        {
            return NewItemType.InputDatePicker;
        }

        /// <summary>
        /// Gets a default value for the width of the editing element in pixels.
        /// </summary>
        protected override int DefaultElementWidth
        {
            get
            {
                return 100;
            }
        }

        /// <summary>
        /// Gets a default value for the width of the input component in pixels.
        /// </summary>
        protected override int DefaultWidth
        {
            get
            {
                return 100;
            }
        }

        /// <summary>
        /// Gets vertical alignment if VertizalAlign property is NotSet.
        /// </summary>
        protected override InputContentAlignment NotSetVerticalAlign
        {
            get
            {
                return InputContentAlignment.Near;
            }
        }

        /// <summary>
        /// Indicates that contained control receives focus.
        /// </summary>
        internal override System.Windows.Forms.Control ContainedControl
        {
            get
            {
                // Focus goes to the inner text box, the same control exposed by TextBox and used
                // for Text and ContextMenu.
                return this.TextBox;
            }
        }
        #endregion


        /// <summary>
        /// Updates the read-only state of the XInputDatePicker object.
        /// </summary>
        internal override void UpdateReadOnly()
        {
            // The inner element receives IsReadOnly rather than this ReadOnly property.
            this.XInputDatePicker.ReadOnly = IsReadOnly;
        }

        #region Properties
        internal XInputDatePicker XInputDatePicker
        {
            get
            {
                // This cast holds because CreateElement always assigns an XInputDatePicker to
                // XInputElement.
                return (XInputDatePicker)XInputElement;
            }
        }
        #endregion
    }
}
