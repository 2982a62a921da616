namespace C1.Win.C1InputPanel
{
	using System;
	using System.Collections.Generic;
	using System.Globalization;
	using System.ComponentModel;
	using System.Drawing.Design;
	using System.Windows.Forms;
	using System.Xml;
	using C1.Win.C1InputPanel.Localization;

	/// <summary>
	/// The input radio button component receives input from the end user through a simple on or off choice.
	/// Radio buttons are generally used to guide the user through one or more mutually exclusive selections.
	/// That is, a user is expected to select only one radio button in a group at a time.
	/// </summary>
	[DefaultEvent("SelectedIndexChanged")]
	public class InputRadioButton : InputComponent, ISupportAccelerator
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="InputRadioButton"/> class.
		/// </summary>
		public InputRadioButton()
		{
		}

		internal override void CreateElement()
		{
			XInputElement = new XInputRadioButton(this);
		}

		internal override void InitializeNewItem(InputComponentCollection collection)
		{
			this.Text = Strings.Misc.RadioButton;
		}

		internal override void Load(XmlNode node)
		{
			LoadCommonProperties(node, ExcludedProperties.None);
			// Checked is applied before GroupName, so it is set while the button still has the
			// default group.
			this.Checked = InputUtil.Read(node, "checked", false);
			this.GroupName = InputUtil.Read(node, "groupName", string.Empty);
			this.AutoEllipsis = InputUtil.Read(node, "autoEllipsis", true);
			// A missing or empty checkAlign attribute means Left; Save omits it for Left, so both
			// sides must keep Left as the default.
			string s = InputUtil.Read(node, "checkAlign", string.Empty);
			if (s.Length > 0)
			{
				// Parse throws on a name that is not a HorizontalAlignment member.
				this.CheckAlign = (HorizontalAlignment)Enum.Parse(typeof(HorizontalAlignment), s);
			}
			else
			{
				this.CheckAlign = System.Windows.Forms.HorizontalAlignment.Left;
			}
		}

		internal override void Save(XmlWriter writer)
		{
			writer.WriteStartElement("radioButton");
			SaveCommonProperties(writer, ExcludedProperties.None);
			// Each Write call is given the same default that Load uses, so the saved XML and Load
			// must keep matching defaults.
			InputUtil.Write(writer, "checked", this.Checked, false);
			InputUtil.Write(writer, "groupName", this.GroupName, string.Empty);
			InputUtil.Write(writer, "autoEllipsis", this.AutoEllipsis, true);
			if (this.CheckAlign != System.Windows.Forms.HorizontalAlignment.Left)
			{
				writer.WriteAttributeString("checkAlign", this.CheckAlign.ToString());
			}
			writer.WriteEndElement();
		}

		#region Properties

		/// <summary>
		/// Gets or sets a value indicating whether the component is in the checked state.
		/// </summary>
		[
		Bindable(true),
		C1Description("InputRadioButton.Checked", "Indicates whether the component is in the checked state."),
		DefaultValue(false),
		C1Category("Appearance")
		]
		public bool Checked
		{
			get
			{
				return XInputRadioButton.Checked;
			}
			set
			{
				XInputRadioButton.Checked = value;
			}
		}

		/// <summary>
		/// Gets or sets the name that specifies which <see cref="InputRadioButton"/> components are mutually exclusive.
		/// </summary>
		[
		Localizable(true),
		C1Description("InputRadioButton.GroupName", "The name that specifies which InputRadioButton components are mutually exclusive."),
		DefaultValue(""),
		C1Category("Behavior")
		]
		public string GroupName
		{
			get
			{
				return XInputRadioButton.GroupName;
			}
			set
			{
				XInputRadioButton.GroupName = value;
			}
		}

		/// <summary>
		/// Gets or sets the horizontal placement of the radio checkbox.
		/// </summary>
		[
		DefaultValue(System.Windows.Forms.HorizontalAlignment.Left),
		Localizable(true),
		C1Description("InputRadioButton.CheckAlign", "Specifies where the radio checkbox should be placed within the component."),
		C1Category("Appearance")
		]
		public HorizontalAlignment CheckAlign
		{
			get
			{
				return XInputRadioButton.CheckAlign;
			}
			set
			{
				XInputRadioButton.CheckAlign = value;
			}
		}

		/// <summary>
		/// Gets or sets the text associated with the <see cref="InputRadioButton"/> component.
		/// </summary>
		[EditorAttribute("System.ComponentModel.Design.MultilineStringEditor, System.Design", typeof(UITypeEditor))]
		public override string Text
		{
			get
			{
				return XInputRadioButton.Text;
			}
			set
			{
				if (value == null)
				{
					value = string.Empty;
				}
				// Text changed events fire only on a real change; null is stored as an empty
				// string first so null and "" count as equal.
				if (this.Text != value)
				{
					XInputRadioButton.Text = value;
					RaiseTextChanged();
				}
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether ellipsis characters (...) should be displayed
		/// at the end of text that exceeds the width of the component.
		/// </summary>
		[
		C1Description("InputRadioButton.AutoEllipsis", "Enables the automatic handling of text that extends beyond the width of the component."),
		DefaultValue(true),
		C1Category("Behavior")
		]
		public bool AutoEllipsis
		{
			get
			{
				return XInputRadioButton.AutoEllipsis;
			}
			set
			{
				// Ellipsis affects layout drawn by the panel, so the whole panel is repainted, not
				// just this element.
				if (this.AutoEllipsis != value)
				{
					XInputRadioButton.AutoEllipsis = value;
					C1InputPanel panel = this.InputPanel;
					if (panel != null)
					{
						panel.Invalidate();
					}
				}
			}
		}

		/// <summary>
		/// Gets or sets the index specifying the currently selected item.
		/// </summary>
		[
		DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
		System.ComponentModel.Bindable(true),
		Browsable(false)
		]
		public int SelectedIndex
		{
			get
			{
				int retVal = -1;
				// While initializing, the group is not rebuilt and the getter always reports -1,
				// so values read during setup do not reflect checked buttons.
				if (!this.Initializing)
				{
					// The group is rebuilt on every read, so the result follows the current item
					// order and group names.
					this.UpdateGroup();
					// The first checked button wins if more than one is checked.
					for (int i = 0; i < this.buttons.Count; i++)
					{
						if (buttons[i].Checked)
						{
							retVal = i;
							break;
						}
					}
				}
				return retVal;
			}
			set
			{
				this.UpdateGroup();
				// Checking a button only sets its Checked; any change event comes from that
				// Checked change, not from this setter.
				if (value >= 0 && value < this.buttons.Count)
				{
					buttons[value].Checked = true;
				}
				else if (value != -1)
				{
					throw new IndexOutOfRangeException("The value of the SelectedIndex property is out of range.");
				}
				else
				{
					bool changed = false;
					foreach (InputRadioButton button in this.buttons)
					{
						if (button.Checked)
						{
							button.Checked = false;
							changed = true;
						}
					}
					// The event is raised once, and only if at least one button was actually
					// unchecked.
					if (changed)
					{
						RaiseSelectedIndexChanged();
					}
				}
			}
		}

		/// <summary>
		/// Returns the index of the checked button (or DbNull if no radio buttons are checked).
		/// </summary>
		public override object BoundValue
		{
			get
			{
				int idx = this.SelectedIndex;
				if (idx == -1)
				{
					return DBNull.Value;
				}
				return idx;
			}
			set
			{
				// Null is treated like DBNull and clears the selection.
				if (value == null)
				{
					value = DBNull.Value;
				}
				if (value is int)
				{
					this.SelectedIndex = (int)value;
					return;
				}
				if (value is DBNull)
				{
					this.SelectedIndex = -1;
					return;
				}
				// Other convertible values (strings, doubles, etc.) are converted with the current
				// culture; a conversion failure or an out-of-range result throws.
				if (value is IConvertible)
				{
					this.SelectedIndex = ((IConvertible)value).ToInt32(CultureInfo.CurrentCulture);
					return;
				}
				// Values that are neither int, DBNull nor IConvertible clear the selection rather
				// than throwing.
				this.SelectedIndex = -1;
			}
		}

		#endregion

		#region Raising events

		internal override void RaiseTextChanged()
		{
			if (!IsDisposed)
			{
				OnTextChanged(EventArgs.Empty);
			}
		}

		#region CheckedChanged

		/// <summary>
		/// Occurs when the value of the <see cref="Checked"/> property changes.
		/// </summary>
		[C1Description("InputRadioButton.CheckedChanged", "Fires when the value of the Checked property changes.")]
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

		internal void RaiseCheckedChanged()
		{
			if (!IsDisposed)
			{
				// Mouse capture is released before handlers run, so a handler that shows a dialog
				// or moves focus does not leave capture held.
				NativeMethods.ReleaseCapture();
				OnCheckedChanged(EventArgs.Empty);
			}
		}

		#endregion

		#region SelectedIndexChanged

		/// <summary>
		/// Occurs when the value of the <see cref="SelectedIndex"/> property changes.
		/// </summary>
		[C1Description("InputRadioButton.SelectedIndexChanged", "Fires when the value of the SelectedIndex property changes.")]
		[C1Category("Behavior")]
		public event EventHandler SelectedIndexChanged;

		/// <summary>
		/// Raises the <see cref="SelectedIndexChanged"/> event.
		/// </summary>
		protected virtual void OnSelectedIndexChanged(EventArgs e)
		{
			if (SelectedIndexChanged != null)
				SelectedIndexChanged(this, e);
		}

		internal void RaiseSelectedIndexChanged()
		{
			if (!IsDisposed)
			{
				OnSelectedIndexChanged(EventArgs.Empty);
				// Bound value change follows every selected index change so data bindings see the
				// new index or DBNull.
				RaiseBoundValueChanged(EventArgs.Empty);
			}
		}

		#endregion

		#region ChangeCommitted

		/// <summary>
		/// This event is not used.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable(false)]
		public event EventHandler ChangeCommitted;

		#endregion

		#region ChangeCanceled

		/// <summary>
		/// This event is not used.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable(false)]
		public event EventHandler ChangeCanceled;

		#endregion

		#endregion

		#region Overrides

		internal override NewItemType GetItemType()
		{
			return NewItemType.InputRadioButton;
		}

		/// <summary>
		/// Overriden. See <see cref="Control.DefaultPadding"/>.
		/// </summary>
		protected override Padding DefaultPadding
		{
			get
			{
				return new Padding(2);
			}
		}

		#endregion

		#region Internals
		internal int ButtonIndex
		{
			get { return this.buttonIndex; }
		}
		internal List<InputRadioButton> Buttons
		{
			get
			{
				return this.buttons;
			}
		}
		/// <summary>
		/// Rebuilds the exclusive group from the panel's item order: scan back to the nearest
		/// InputGroupHeader (or the start), then forward until the next header, collecting radio
		/// buttons whose GroupName equals this one. Example: items [Header, A, B, Header, C] with
		/// equal group names give A's group as [A, B]; C is alone.
		/// </summary>
		internal void UpdateGroup()
		{
			this.buttons.Clear();
			this.buttonIndex = -1;
			int componentIndex = -1;
			InputComponentCollection items = null;
			C1InputPanel panel = this.Owner as C1InputPanel;
			if (panel != null)
			{
				items = panel.Items;
				componentIndex = items.IndexOf(this);
			}
			// Not in a panel's item list (no owner, or owner is not a C1InputPanel): the button
			// forms a one-member group at index 0.
			if (componentIndex < 0)
			{
				buttons.Add(this);
				this.buttonIndex = 0;
				return;
			}
			int i;
			for (i = componentIndex - 1; i >= 0; i--)
			{
				if (items[i] is InputGroupHeader)
				{
					break;
				}
			}
			string groupName = this.GroupName;
			// Starts one past the header found, or at 0 when the backward scan ran off the start
			// and left i at -1.
			for (i = i + 1; i < items.Count; i++)
			{
				if (items[i] is InputGroupHeader)
				{
					break;
				}
				InputRadioButton button = items[i] as InputRadioButton;
				// Group names are compared exactly, so an empty name groups only with other empty
				// names in the same section.
				if (button != null && groupName == button.GroupName)
				{
					// buttonIndex is this button's position within its group, not within the
					// panel's items.
					if (i == componentIndex)
					{
						this.buttonIndex = buttons.Count;
					}
					buttons.Add(button);
				}
			}
		}
		#endregion

		internal XInputRadioButton XInputRadioButton
		{
			get { return ((XInputRadioButton)this.XInputElement); }
		}

		private List<InputRadioButton> buttons = new List<InputRadioButton>();
		private int buttonIndex = -1;
	}
}
