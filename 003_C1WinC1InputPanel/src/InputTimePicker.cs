using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Globalization;
using System.Xml;
using C1.Win.C1InputPanel.Localization;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Represents a time picker component with spin buttons for entering a time in an <see cref="C1InputPanel"/> panel.
	/// </summary>
	[DefaultEvent("ValueChanged")]
	public class InputTimePicker : InputComponent
	{
		bool _boundToTimeField;

		/// <summary>
        /// Initializes a new instance of the <see cref="InputTimePicker"/> class.
        /// </summary>
		public InputTimePicker()
		{
		}

		internal override void CreateElement()
		{
			XInputElement = new XInputTimePicker(this);
		}

		internal override void Load(XmlNode node)
		{
			// Text is excluded from the common properties because the time is stored in its own
			// "value" attribute; loading the text as well would parse it a second time.
			LoadCommonProperties(node, ExcludedProperties.Text);

			// A missing or empty value attribute restores the null state instead of a zero time.
			// TimeSpan.Parse throws on malformed text.
			string str = InputUtil.Read(node, "value", string.Empty);
			if (str.Length > 0)
				Value = TimeSpan.Parse(str);
			else
				ResetValue();

			Format = InputUtil.Read(node, "format", string.Empty);
			ShowSpinButtons = InputUtil.Read(node, "showSpinButtons", true);
			SpinButtonPressDelay = InputUtil.Read(node, "spinButtonPressDelay", 500);
			SpinButtonPressInterval = InputUtil.Read(node, "spinButtonPressInterval", 150);
			ReadOnly = InputUtil.Read(node, "readOnly", false);

			str = InputUtil.Read(node, "textAlign", string.Empty);
			if (str.Length > 0)
				TextAlign = (HorizontalAlignment)Enum.Parse(typeof(HorizontalAlignment), str);
			else
				TextAlign = System.Windows.Forms.HorizontalAlignment.Left;

			CueBanner = InputUtil.Read(node, "cueBanner", string.Empty);
		}

		internal override void Save(XmlWriter writer)
		{
			writer.WriteStartElement("timePicker");
			SaveCommonProperties(writer, ExcludedProperties.Text);

			// A null value writes no attribute, which Load reads back as null.
			if (ShouldSerializeValue())
				writer.WriteAttributeString("value", Value.ToString());
			InputUtil.Write(writer, "format", Format, string.Empty);
			InputUtil.Write(writer, "showSpinButtons", ShowSpinButtons, true);
			InputUtil.Write(writer, "spinButtonPressDelay", SpinButtonPressDelay, 500);
			InputUtil.Write(writer, "spinButtonPressInterval", SpinButtonPressInterval, 150);
			InputUtil.Write(writer, "readOnly", ReadOnly, false);
			if (TextAlign != System.Windows.Forms.HorizontalAlignment.Left)
				writer.WriteAttributeString("textAlign", TextAlign.ToString());
			InputUtil.Write(writer, "cueBanner", CueBanner, string.Empty);

			writer.WriteEndElement();
		}

		/// <summary>
		/// Gets or sets the time value assigned to the component.
		/// </summary>
		[RefreshProperties(RefreshProperties.Repaint)]
		[Bindable(true)]
		[C1Category("Data")]
		[C1Description("InputTimePicker.Value", "The time value assigned to the component.")]
		public TimeSpan Value
		{
			get
			{
				return XInputTimePicker.InnerValue;
			}
			set
			{
				// The TimeSpan is stored as an offset from DateTime.MinValue; for example 01:30:00
				// becomes 0001-01-01 01:30. A negative span or one of 10,000 years or more throws
				// from Add.
				XInputTimePicker.Value = DateTime.MinValue.Add(value);
			}
		}

		/// <summary>
		/// Returns a value indicating whether the <see cref="Value"/> property should be serialized.
		/// </summary>
		/// <returns>true if the <see cref="Value"/> property should be serialized, otherwise false.</returns>
		protected bool ShouldSerializeValue()
		{
			return !ValueIsNull;
		}

		/// <summary>
		/// Resets the <see cref="Value"/> property value.
		/// </summary>
		protected void ResetValue()
		{
			ValueIsNull = true;
		}

		/// <summary>
		/// Gets or sets a value indicating whether the selected time is null.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[RefreshProperties(RefreshProperties.Repaint)]
		[DefaultValue(true)]
		[C1Category("Data")]
		[C1Description("InputTimePicker.ValueIsNull", "Indicates whether the selected time is null.")]
		public bool ValueIsNull
		{
			get
			{
				return XInputTimePicker.ValueIsNull;
			}
			set
			{
				XInputTimePicker.ValueIsNull = value;
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether the <see cref="BoundValue"/> property should return a <see cref="TimeSpan"/> value instead of a <see cref="DateTime"/>.
		/// </summary>
		[DefaultValue(false)]
		[C1Category("Data")]
		[C1Description("InputTimePicker.BoundToTimeField", "Indicates whether the BoundValue property should return a TimeSpan value instead of DateTime.")]
		public bool BoundToTimeField
		{
			get
			{
				return _boundToTimeField;
			}
			set
			{
				_boundToTimeField = value;
			}
		}

		/// <p></p>
		/// <p>
		/// This property is a middleware by which which <see cref="InputTimePicker"/> can be bound to
		/// Windows Forms controls. The actual time value is managed by the <see cref="Value"/> property.
		/// </p>
		/// <p>
		/// If no value is selected, this property returns <see cref="DBNull"/>.
		/// </p>
		/// <p>
		/// The <see cref="BoundToTimeField"/> property allows to return a <see cref="TimeSpan"/> value instead of a <see cref="DateTime"/>.
		/// </p>
		/// <p></p>
		public override object BoundValue
		{
			get
			{
				// Three cases: DBNull when there is no value, the TimeSpan when BoundToTimeField
				// is set, and otherwise the full DateTime.
				if (ValueIsNull)
					return DBNull.Value;
				else if (_boundToTimeField)
					return XInputTimePicker.InnerValue;
				else
					return XInputTimePicker.Value;
			}
			set
			{
				// Null is treated as DBNull, so both clear the value the same way.
				if (value == null)
					value = DBNull.Value;
				// Assigning the value already held does nothing, so a binding that writes back the
				// same value raises no change.
				if (!object.Equals(BoundValue, value))
				{
					// The order of the type tests matters: TimeSpan and DateTime are checked
					// before IConvertible, because DateTime is also IConvertible. Anything that
					// cannot be converted clears the value.
					if (value is TimeSpan)
						XInputTimePicker.Value = DateTime.MinValue.Add((TimeSpan)value);
					else if (value is DateTime)
						XInputTimePicker.Value = (DateTime)value;
					else if (value is DBNull)
						ValueIsNull = true;
					else if (value is IConvertible)
					{
						try
						{
							XInputTimePicker.Value = ((IConvertible)value).ToDateTime(TimeFormat);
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
						ValueIsNull = true;
				}
			}
		}

		/// <summary>
		/// Gets time formatting information for the current culture.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]
		public DateTimeFormatInfo TimeFormat
		{
			get
			{
				return XInputTimePicker.TimeFormat;
			}
		}

		/// <summary>
		/// Gets or sets the custom time format string.
		/// </summary>
		[RefreshProperties(RefreshProperties.Repaint)]
		[Localizable(true)]
		[DefaultValue("")]
		[C1Category("Format")]
		[C1Description("InputTimePicker.Format", "The custom time format string.")]
		public string Format
		{
			get
			{
				return XInputTimePicker.Format;
			}
			set
			{
				XInputTimePicker.Format = value;
			}
		}
		
		/// <summary>
		/// Gets or sets the standard time format.
		/// </summary>
        [RefreshProperties(RefreshProperties.Repaint)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [C1Category("Format")]
        [C1Description("InputTimePicker.StandardFormat", "Sets the standard time format.")]
		public InputTimeFormat StandardFormat
		{
			get
			{
				// An empty format and "t" both count as ShortTime; for example Format "T" gives
				// LongTime and "HH:mm" gives Custom.
				string format = Format;
				if (format.Length == 0 || format == "t")
                    return InputTimeFormat.ShortTime;
				else if (format == "T")
                    return InputTimeFormat.LongTime;
				else
                    return InputTimeFormat.Custom;
			}
			set
			{
                // An existing "t" is kept, since it already means short time. Custom is ignored,
                // and so the current Format stays.
                if (value == InputTimeFormat.ShortTime)
				{
					if (Format != "t")
						Format = string.Empty;
				}
                else if (value == InputTimeFormat.LongTime)
					Format = "T";
			}
		}

		/// <summary>
		/// Returns a value indicating whether the <see cref="StandardFormat"/> property should be serialized.
		/// </summary>
		/// <returns>Always false.</returns>
		protected bool ShouldSerializeStandardFormat()
		{
			// Format is the value that is persisted, and this property is derived from it.
			return false;
		}

		/// <override/>
		[Localizable(false)]
		[Bindable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
		public override string Text
		{
			get
			{
				return XInputTimePicker.TextBoxControl.Text;
			}
			set
			{
				// Null and empty text, and text that does not parse, set the value to null instead
				// of throwing.
				if (value == null)
					value = string.Empty;
				if (Text != value)
				{
					DateTime dt;
					// NoCurrentDateDefault takes a date-less string onto 0001-01-01 instead of
					// today, matching how Value stores times.
					if (value.Length > 0 && DateTime.TryParse(value, TimeFormat, DateTimeStyles.NoCurrentDateDefault, out dt))
						XInputTimePicker.Value = dt;
					else
						ValueIsNull = true;
				}
			}
		}

        /// <summary>
		/// Gets or sets a value indicating whether the spin buttons should appear in the <see cref="InputTimePicker"/>.
        /// </summary>
		[DefaultValue(true)]
		[C1Category("Appearance")]
		[C1Description("InputTimePicker.ShowSpinButtons", "Indicates whether the spin buttons should appear in the InputTimePicker.")]
		public bool ShowSpinButtons
        {
			get
			{
				return XInputTimePicker.ShowSpinButtons;
			}
			set
			{
				XInputTimePicker.ShowSpinButtons = value;
			}
        }

        /// <summary>
		/// Gets or sets the interval before the spin buttons start firing click events, in milliseconds.
        /// </summary>
		[DefaultValue(500)]
		[C1Category("Behavior")]
		[C1Description("InputTimePicker.SpinButtonPressDelay", "The interval before the spin buttons start firing click events, in milliseconds.")]
		public int SpinButtonPressDelay
        {
			get
			{
				return XInputTimePicker.SpinButtonPressDelay;
			}
			set
			{
				XInputTimePicker.SpinButtonPressDelay = value;
			}
        }

        /// <summary>
		/// Gets or sets the interval between clicks when the spin buttons are kept pressed, in milliseconds.
        /// </summary>
		[DefaultValue(150)]
		[C1Category("Behavior")]
		[C1Description("InputTimePicker.SpinButtonPressInterval", "The interval between clicks when the spin buttons are kept pressed, in milliseconds.")]
		public int SpinButtonPressInterval
        {
			get
			{
				return XInputTimePicker.SpinButtonPressInterval;
			}
			set
			{
				XInputTimePicker.SpinButtonPressInterval = value;
			}
        }

		/// <summary>
		/// Gets or sets a value indicating whether the contents of the component can be changed.
		/// </summary>
		[C1Category("Behavior")]
		[C1Description("InputTimePicker.ReadOnly", "Indicates whether the contents of the component can be changed.")]
		[DefaultValue(false)]
		public bool ReadOnly
		{
			get
			{
				return XInputElement.ElementReadOnly;
			}
			set
			{
				if (XInputElement.ElementReadOnly != value)
				{
					XInputElement.ElementReadOnly = value;
					UpdateReadOnly();
				}
			}
		}

		/// <summary>
		/// Gets or sets how text is aligned in the <see cref="InputTimePicker"/>.
		/// </summary>
		[Localizable(true)]
		[C1Category("Appearance")]
		[C1Description("InputTimePicker.TextAlign", "Gets or sets how text is aligned in the InputTimePicker.")]
		[DefaultValue(System.Windows.Forms.HorizontalAlignment.Left)]
		public HorizontalAlignment TextAlign
		{
			get
			{
				return XInputTimePicker.TextAlign;
			}
			set
			{
				XInputTimePicker.TextAlign = value;
			}
		}

		/// <summary>
		/// Gets or sets a textual cue, also known as sample text, or a tip, that is displayed in the <see cref="InputTimePicker"/> to prompt the user for information.
		/// </summary>
		[Localizable(true)]
		[C1Category("Appearance")]
		[C1Description("InputTimePicker.CueBanner", "Textual cue, or tip, to prompt the user for information.")]
		[DefaultValue("")]
		public string CueBanner
		{
			get
			{
				return XInputTimePicker.CueBanner;
			}
			set
			{
				XInputTimePicker.CueBanner = value;
			}
		}

		/// <summary>
		/// Gets or sets the shortcut menu associated with the embedded Windows text box control.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Advanced), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public ContextMenu ContextMenu
		{
			get
			{
				return XInputTimePicker.TextBoxControl.ContextMenu;
			}
			set
			{
                XInputTimePicker.TextBoxControl.ContextMenu = value;
			}
		}

		/// <summary>
		/// Gets the embedded Windows text box control.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Advanced), Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public TextBox TextBox
		{
			get
			{
				return XInputTimePicker.TextBoxControl;
			}
		}


		internal override void RaiseTextChanged()
		{
			if (!IsDisposed) OnTextChanged(EventArgs.Empty);
		}

		/// <summary>
		/// Occurs when the <see cref="Value"/> property changes.
		/// </summary>
		[C1Category("Action")]
		[C1Description("InputTimePicker.ValueChanged", "Fires when the Value property changes.")]
		public event EventHandler ValueChanged;
		/// <summary>
		/// Raises the <see cref="ValueChanged"/> event.
		/// </summary>
		/// <param name="e">A <see cref="EventArgs"/> that contains the event data.</param>
		protected virtual void OnValueChanged(EventArgs e)
		{
			if (ValueChanged != null)
				ValueChanged(this, e);
		}

		internal void RaiseValueChanged()
		{
			// A disposed picker raises nothing; listeners of bound data are told along with
			// ValueChanged.
			if (!IsDisposed)
			{
				OnValueChanged(EventArgs.Empty);
				RaiseBoundValueChanged(EventArgs.Empty);
			}
		}

		/// <summary>
		/// Occurs when the <see cref="TimeFormat"/> property is recreated.
		/// </summary>
        [C1Category("Format")]
		[C1Description("InputTimePicker.PrepareTimeFormat", "Fires when the TimeFormat property is recreated.")]
		public event PrepareDateTimeFormatEventHandler PrepareTimeFormat;
		/// <summary>
		/// Raises the <see cref="PrepareTimeFormat"/> event.
		/// </summary>
		/// <param name="e">A <see cref="PrepareDateTimeFormatEventArgs"/> that contains the event data.</param>
		protected virtual void OnPrepareTimeFormat(PrepareDateTimeFormatEventArgs e)
		{
			if (PrepareTimeFormat != null)
				PrepareTimeFormat(this, e);
		}

		internal void RaisePrepareTimeFormat()
		{
			if (!IsDisposed)
				OnPrepareTimeFormat(new PrepareDateTimeFormatEventArgs(this.TimeFormat));
		}

		/// <summary>
		/// Occurs when the <see cref="Format"/> property changes.
		/// </summary>
		[C1Category("PropertyChanged", "Property Changed")]
		[C1Description("InputTimePicker.FormatChanged", "Fires when the Format property changes.")]
		public event EventHandler FormatChanged;
		/// <summary>
		/// Raises the <see cref="FormatChanged"/> event.
		/// </summary>
		/// <param name="e">A <see cref="EventArgs"/> that contains the event data.</param>
		protected virtual void OnFormatChanged(EventArgs e)
		{
			if (FormatChanged != null)
				FormatChanged(this, e);
		}

		internal void RaiseFormatChanged()
		{
			if (!IsDisposed) OnFormatChanged(EventArgs.Empty);
		}

        /// <summary>
		/// Occurs when the up/down buttons are clicked, before their built-in processing.
        /// </summary>
		[C1Category("Behavior")]
		[C1Description("InputTimePicker.SpinButtonClick", "Fires when the up/down buttons are clicked, before their built-in processing.")]
		public event SpinButtonClickEventHandler SpinButtonClick;
        /// <summary>
        /// Raises the <see cref="SpinButtonClick"/> event.
        /// </summary>
		/// <param name="e">A <see cref="SpinButtonClickEventArgs"/> that contains the event data.</param>
		protected virtual void OnSpinButtonClick(SpinButtonClickEventArgs e)
        {
            if (SpinButtonClick != null)
                SpinButtonClick(this, e);
        }
		/// <summary>
		/// Raised before the built-in step processing, as the event's description says.
		/// </summary>
		internal void RaiseSpinButtonClick(SpinButtonClickEventArgs e)
		{
			if (!IsDisposed) OnSpinButtonClick(e);
		}

        /// <summary>
        /// Programmatically invokes the UpButton module of the InputTimePicker component.
        /// </summary>
		public void UpButton()
		{
			// The button does nothing unless InputUtil.CanClick allows this component to be
			// clicked.
			if (InputUtil.CanClick(this))
				XInputTimePicker.IncFieldEx();
		}

        /// <summary>
        /// Programmatically invokes the DownButton module of the InputTimePicker component.
        /// </summary>
		public void DownButton()
		{
			if (InputUtil.CanClick(this))
				XInputTimePicker.DecFieldEx();
		}

        internal override NewItemType GetItemType()
        {
			return NewItemType.InputTimePicker;
        }

        /// <override/>
        protected override int DefaultElementWidth
        {
            get
            {
                return 100;
            }
        }

        /// <override/>
        protected override int DefaultWidth
        {
            get
            {
                return 100;
            }
        }

		/// <override/>
		protected override InputContentAlignment NotSetVerticalAlign
		{
			get
			{
				return InputContentAlignment.Near;
			}
		}

		/// <override/>
		internal override Control ContainedControl
		{
			get
			{
				return TextBox;
			}
		}

		internal override void UpdateReadOnly()
		{
			XInputTimePicker.ReadOnly = IsReadOnly;
        }
		
		internal XInputTimePicker XInputTimePicker
		{
			get
			{
				return (XInputTimePicker)XInputElement;
			}
		}
	}
}
