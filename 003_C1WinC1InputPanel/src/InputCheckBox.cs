namespace C1.Win.C1InputPanel
{
	using System;
	using System.Globalization;
	using System.ComponentModel;
	using System.Drawing.Design;
	using System.Windows.Forms;
	using System.Xml;

	/// <summary>
	/// The input check box component receives an on/off choice from the end user, or, with
	/// <see cref="ThreeState"/>, also an indeterminate one.
	/// </summary>
	[DefaultEvent("CheckedChanged")]
	public class InputCheckBox : InputComponent, ISupportAccelerator
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="InputCheckBox"/> class.
		/// </summary>
		public InputCheckBox()
		{
		}

		internal override void CreateElement()
		{
			XInputElement = new XInputCheckBox(this);
		}

		internal override void Load(XmlNode node)
		{
			LoadCommonProperties(node, ExcludedProperties.None);
			// ThreeState comes first, so an indeterminate state read below is kept.
			this.ThreeState = InputUtil.Read(node, "threeState", false);
			string s = InputUtil.Read(node, "checkState", string.Empty);
			if (s.Length > 0)
				this.CheckState = (CheckState)Enum.Parse(typeof(CheckState), s);
			else
				this.CheckState = CheckState.Unchecked;
			this.AutoEllipsis = InputUtil.Read(node, "autoEllipsis", true);
			s = InputUtil.Read(node, "checkAlign", string.Empty);
			if (s.Length > 0)
				this.CheckAlign = (HorizontalAlignment)Enum.Parse(typeof(HorizontalAlignment), s);
			else
				this.CheckAlign = System.Windows.Forms.HorizontalAlignment.Left;
		}

		internal override void Save(XmlWriter writer)
		{
			writer.WriteStartElement("checkBox");
			SaveCommonProperties(writer, ExcludedProperties.None);
			// Every value is written only when it differs from the default Load falls back to.
			InputUtil.Write(writer, "threeState", this.ThreeState, false);
			if (this.CheckState != CheckState.Unchecked)
				writer.WriteAttributeString("checkState", this.CheckState.ToString());
			InputUtil.Write(writer, "autoEllipsis", this.AutoEllipsis, true);
			if (this.CheckAlign != System.Windows.Forms.HorizontalAlignment.Left)
				writer.WriteAttributeString("checkAlign", this.CheckAlign.ToString());
			writer.WriteEndElement();
		}

		#region Properties

		/// <summary>
		/// Gets or sets a value indicating whether the component is in the checked state.
		/// </summary>
		[
		Bindable(true),
		C1Description("InputCheckBox.Checked", "Indicates whether the component is in the checked state."),
		DefaultValue(false),
		RefreshProperties(RefreshProperties.All),
		C1Category("Appearance")
		]
		public bool Checked
		{
			get { return XInputCheckBox.Checked; }
			set { XInputCheckBox.Checked = value; }
		}

		/// <summary>
		/// Gets or sets the state of the check box: checked, unchecked or indeterminate.
		/// </summary>
		[
		Bindable(true),
		C1Description("InputCheckBox.CheckState", "Indicates the state of the check box."),
		DefaultValue(CheckState.Unchecked),
		RefreshProperties(RefreshProperties.All),
		C1Category("Appearance")
		]
		public CheckState CheckState
		{
			get { return XInputCheckBox.CheckState; }
			set { XInputCheckBox.CheckState = value; }
		}

		/// <summary>
		/// Gets or sets whether a click cycles through three states instead of two.
		/// </summary>
		[
		C1Description("InputCheckBox.ThreeState", "Indicates whether the check box allows three check states rather than two."),
		DefaultValue(false),
		C1Category("Behavior")
		]
		public bool ThreeState
		{
			get { return XInputCheckBox.ThreeState; }
			set { XInputCheckBox.ThreeState = value; }
		}

		/// <summary>
		/// Gets or sets the horizontal placement of the check box.
		/// </summary>
		[
		DefaultValue(System.Windows.Forms.HorizontalAlignment.Left),
		Localizable(true),
		C1Description("InputCheckBox.CheckAlign", "Specifies where the check box should be placed within the component."),
		C1Category("Appearance")
		]
		public HorizontalAlignment CheckAlign
		{
			get { return XInputCheckBox.CheckAlign; }
			set { XInputCheckBox.CheckAlign = value; }
		}

		/// <summary>
		/// Gets or sets the text associated with the <see cref="InputCheckBox"/> component.
		/// </summary>
		[Editor("System.ComponentModel.Design.MultilineStringEditor, System.Design", typeof(UITypeEditor))]
		public override string Text
		{
			get { return XInputCheckBox.Text; }
			set
			{
				if (value == null)
					value = string.Empty;
				if (this.Text != value)
				{
					XInputCheckBox.Text = value;
					RaiseTextChanged();
				}
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether ellipsis characters (...) should be displayed
		/// at the end of text that exceeds the width of the component.
		/// </summary>
		[
		C1Description("InputCheckBox.AutoEllipsis", "Enables the automatic handling of text that extends beyond the width of the component."),
		DefaultValue(true),
		C1Category("Behavior")
		]
		public bool AutoEllipsis
		{
			get { return XInputCheckBox.AutoEllipsis; }
			set
			{
				if (this.AutoEllipsis != value)
				{
					XInputCheckBox.AutoEllipsis = value;
					C1InputPanel panel = this.InputPanel;
					if (panel != null)
						panel.Invalidate();
				}
			}
		}

		/// <summary>
		/// Gets or sets the checked state as a bound value: a bool, or DBNull for the indeterminate
		/// state of a three-state box.
		/// </summary>
		public override object BoundValue
		{
			get
			{
				if (this.CheckState == CheckState.Indeterminate)
					return DBNull.Value;
				return this.Checked;
			}
			set
			{
				// Null and DBNull mean "no value": indeterminate for a three-state box, unchecked
				// otherwise.
				if (value == null || value is DBNull)
				{
					this.CheckState = this.ThreeState ? CheckState.Indeterminate : CheckState.Unchecked;
				}
				else if (value is bool)
				{
					this.Checked = (bool)value;
				}
				else if (value is CheckState)
				{
					this.CheckState = (CheckState)value;
				}
				else if (value is IConvertible)
				{
					// Strings such as "True" and numbers (non-zero is checked) are converted with
					// the current culture; a failed conversion throws.
					this.Checked = ((IConvertible)value).ToBoolean(CultureInfo.CurrentCulture);
				}
				else
				{
					this.Checked = false;
				}
			}
		}

		#endregion

		#region Raising events

		/// <summary>
		/// Occurs when the value of the <see cref="Checked"/> or <see cref="CheckState"/> property changes.
		/// </summary>
		[C1Description("InputCheckBox.CheckedChanged", "Fires when the value of the Checked property changes.")]
		[C1Category("Action")]
		public event EventHandler CheckedChanged;

		/// <summary>
		/// Raises the <see cref="CheckedChanged"/> event.
		/// </summary>
		protected virtual void OnCheckedChanged(EventArgs e)
		{
			if (CheckedChanged != null)
				CheckedChanged(this, e);
		}

		internal void RaiseCheckedChanged(EventArgs e)
		{
			if (!IsDisposed)
			{
				// Capture is released before handlers run, so a handler that shows a dialog does
				// not leave the mouse captured.
				NativeMethods.ReleaseCapture();
				OnCheckedChanged(e);
				// Data bindings see every state change as a new bound value.
				RaiseBoundValueChanged(EventArgs.Empty);
			}
		}

		#endregion

		#region Overrides

		internal override NewItemType GetItemType()
		{
			return NewItemType.InputCheckBox;
		}

		/// <summary>
		/// Overriden. See <see cref="Control.DefaultPadding"/>.
		/// </summary>
		protected override Padding DefaultPadding
		{
			get { return new Padding(2); }
		}

		#endregion

		internal XInputCheckBox XInputCheckBox
		{
			get { return (XInputCheckBox)this.XInputElement; }
		}
	}
}
