using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.Xml;
using C1.Win.C1InputPanel.Localization;

namespace C1.Win.C1InputPanel
{
    /// <summary>
    /// Represents a text box component for entering input text in an <see cref="C1InputPanel"/> panel.
    /// </summary>
    [DefaultEvent("TextChanged")]
    public class InputTextBox : InputComponent
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="InputTextBox"/> class.
        /// </summary>
		public InputTextBox()
		{
		}

		/// <summary>
		/// Called by the base class to build the visual element; XInputTextBox casts the element
		/// back to that type, so it must stay an XInputTextBox.
		/// </summary>
		internal override void CreateElement()
		{
			XInputElement = new XInputTextBox(this);
		}

		internal override void Load(XmlNode node)
		{
			LoadCommonProperties(node, ExcludedProperties.None);
			// Each default passed to Read matches the default passed to Write in Save, so an
			// attribute that Save omits loads back as the same value.
			MaxLength = InputUtil.Read(node, "maxLength", 250);
			Multiline = InputUtil.Read(node, "multiline", false);
			WordWrap = InputUtil.Read(node, "wordWrap", true);
			AcceptsReturn = InputUtil.Read(node, "acceptsReturn", false);
			AcceptsTab = InputUtil.Read(node, "acceptsTab", false);

			// An empty or absent attribute means no masking; only the first character of a longer
			// string is used.
			string str = InputUtil.Read(node, "passwordChar", string.Empty);
			if (str.Length > 0)
				PasswordChar = str[0];
			else
				PasswordChar = '\0';

			UseSystemPasswordChar = InputUtil.Read(node, "useSystemPasswordChar", false);
			ReadOnly = InputUtil.Read(node, "readOnly", false);

			// Enum.Parse throws on a name that is not a HorizontalAlignment member, so a bad
			// attribute stops the load here.
			str = InputUtil.Read(node, "textAlign", string.Empty);
			if (str.Length > 0)
				TextAlign = (HorizontalAlignment)Enum.Parse(typeof(HorizontalAlignment), str);
			else
				TextAlign = System.Windows.Forms.HorizontalAlignment.Left;

			CueBanner = InputUtil.Read(node, "cueBanner", string.Empty);
        }

        internal override void Save(XmlWriter writer)
        {
			writer.WriteStartElement("textBox");
			SaveCommonProperties(writer, ExcludedProperties.None);
			InputUtil.Write(writer, "maxLength", MaxLength, 250);
			InputUtil.Write(writer, "multiline", Multiline, false);
			InputUtil.Write(writer, "wordWrap", WordWrap, true);
			InputUtil.Write(writer, "acceptsReturn", AcceptsReturn, false);
			InputUtil.Write(writer, "acceptsTab", AcceptsTab, false);
			// The null character means no masking and is never written, which keeps Load's
			// empty-string branch as the single way to get it back.
			if (PasswordChar != '\0')
				writer.WriteAttributeString("passwordChar", PasswordChar.ToString());
			InputUtil.Write(writer, "useSystemPasswordChar", UseSystemPasswordChar, false);
			InputUtil.Write(writer, "readOnly", ReadOnly, false);
			// Left is left out of the XML because Load falls back to Left when the attribute is
			// missing.
			if (TextAlign != System.Windows.Forms.HorizontalAlignment.Left)
				writer.WriteAttributeString("textAlign", TextAlign.ToString());
			InputUtil.Write(writer, "cueBanner", CueBanner, string.Empty);
			writer.WriteEndElement();
        }

		/// <override/>
		public override string Text
		{
			get
			{
				return TextBox.Text;
			}
			set
			{
				// Null is stored as an empty string, so the getter never returns null after a set.
				XInputTextBox.SetTextInternal(value ?? string.Empty);
			}
		}

        /// <summary>
		/// Gets or sets the character used to mask characters of a password in the <see cref="InputTextBox"/>.
        /// </summary>
		[Localizable(true), RefreshProperties(RefreshProperties.Repaint), DefaultValue('\0')]
		[C1Category("Behavior")]
		[C1Description("InputTextBox.PasswordChar", "The character used to mask characters of a password in the InputTextBox.")]
		public char PasswordChar
		{
			get
			{
				return TextBox.PasswordChar;
			}
			set
			{
				TextBox.PasswordChar = value;
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether the text in the <see cref="InputTextBox"/> should appear as the default password character.
		/// </summary>
		[RefreshProperties(RefreshProperties.Repaint), DefaultValue(false)]
		[C1Category("Behavior")]
		[C1Description("InputTextBox.UseSystemPasswordChar", "Indicates whether the text in the InputTextBox should appear as the default password character.")]
		public bool UseSystemPasswordChar
		{
			get
			{
				return TextBox.UseSystemPasswordChar;
			}
			set
			{
				TextBox.UseSystemPasswordChar = value;
			}
		}

        /// <summary>
		/// Gets or sets the maximum number of characters allowed in the component.
        /// </summary>
		[Localizable(true), DefaultValue(250)]
		[C1Category("Behavior")]
		[C1Description("InputTextBox.MaxLength", "The maximum number of characters allowed in the component.")]
		public int MaxLength
		{
			get
			{
				return TextBox.MaxLength;
			}
			set
			{
				TextBox.MaxLength = value;
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether the contents of the component can be changed.
		/// </summary>
		[C1Category("Behavior")]
		[C1Description("InputTextBox.ReadOnly", "Indicates whether the contents of the component can be changed.")]
		[DefaultValue(false)]
		public bool ReadOnly
		{
			get
			{
				return XInputElement.ElementReadOnly;
			}
			set
			{
				// UpdateReadOnly runs only on a real change; the control's state comes from
				// IsReadOnly rather than straight from this flag.
				if (XInputElement.ElementReadOnly != value)
				{
					XInputElement.ElementReadOnly = value;
					UpdateReadOnly();
				}
			}
		}

		/// <summary>
		/// Gets or sets how text is aligned in the <see cref="InputTextBox"/>.
		/// </summary>
		[Localizable(true)]
		[C1Category("Appearance")]
		[C1Description("InputTextBox.TextAlign", "Gets or sets how text is aligned in the InputTextBox.")]
		[DefaultValue(System.Windows.Forms.HorizontalAlignment.Left)]
		public HorizontalAlignment TextAlign
		{
			get
			{
				return XInputTextBox.TextAlign;
			}
			set
			{
				XInputTextBox.TextAlign = value;
			}
		}

		/// <summary>
		/// Gets or sets a textual cue, also known as sample text, or a tip, that is displayed in the <see cref="InputTextBox"/> to prompt the user for information.
		/// </summary>
		[Localizable(true)]
		[C1Category("Appearance")]
		[C1Description("InputTextBox.CueBanner", "Textual cue, or tip, to prompt the user for information.")]
		[DefaultValue("")]
		public string CueBanner
		{
			get
			{
				return XInputTextBox.CueBanner;
			}
			set
			{
				XInputTextBox.CueBanner = value;
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether text should be allowed to wrap within the <see cref="InputTextBox"/>.
		/// </summary>
		[Localizable(true), DefaultValue(true)]
		[C1Category("Behavior")]
		[C1Description("InputTextBox.WordWrap", "Indicates whether text should be allowed to wrap within the InputTextBox.")]
		public bool WordWrap
		{
			get
			{
				return TextBox.WordWrap;
			}
			set
			{
				TextBox.WordWrap = value;
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether the user can type more than one line of text into the <see cref="InputTextBox"/>.
		/// </summary>
		[Localizable(true), DefaultValue(false)]
		[RefreshProperties(RefreshProperties.Repaint)]
		[C1Category("Behavior")]
		[C1Description("InputTextBox.Multiline", "Determines whether the user can type more than one line of text into the InputTextBox.")]
		public bool Multiline
		{
			get
			{
				return TextBox.Multiline;
			}
			set
			{
				// The vertical alignment pairs with the mode: turning multiline on moves NotSet to
				// Spread, turning it off moves Spread back to NotSet. Any other alignment the user
				// chose is left as it is.
				TextBox tb = TextBox;
				if (tb.Multiline != value)
				{
					tb.Multiline = value;
					// While Initializing, the alignment is not touched, so a saved VerticalAlign
					// is not overwritten by one that is inferred from the mode.
					if (!Initializing)
					{
						if (value)
						{
							if (VerticalAlign == InputContentAlignment.NotSet)
								VerticalAlign = InputContentAlignment.Spread;
						}
						else
						{
							if (VerticalAlign == InputContentAlignment.Spread)
								VerticalAlign = InputContentAlignment.NotSet;
						}
					}
				}
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether the <see cref="InputTextBox"/> should handle the ENTER key in a multiline mode.
		/// </summary>
		[C1Category("Behavior")]
		[C1Description("InputTextBox.AcceptsReturn", "Determines whether the InputTextBox should handle the Enter key in a multiline mode.")]
		[DefaultValue(false)]
		public bool AcceptsReturn
		{
			get
			{
				return TextBox.AcceptsReturn;
			}
			set
			{
				TextBox.AcceptsReturn = value;
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether the <see cref="InputTextBox"/> should handle the TAB key in a multiline mode.
		/// </summary>
		[C1Category("Behavior")]
		[C1Description("InputTextBox.AcceptsTab", "Determines whether the InputTextBox should handle the Tab key in a multiline mode.")]
		[DefaultValue(false)]
		public bool AcceptsTab
		{
			get
			{
				return TextBox.AcceptsTab;
			}
			set
			{
				TextBox.AcceptsTab = value;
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
				return TextBox.ContextMenu;
			}
			set
			{
				TextBox.ContextMenu = value;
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
				return XInputTextBox.TextBoxControl;
			}
		}


        internal override NewItemType GetItemType()
        {
			return NewItemType.InputTextBox;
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

		/// <summary>
		/// The inner box receives IsReadOnly, not ReadOnly, so state inherited from the base class
		/// applies too.
		/// </summary>
		internal override void UpdateReadOnly()
		{
			XInputTextBox.ReadOnly = IsReadOnly;
		}

		XInputTextBox XInputTextBox
		{
			get
			{
				return (XInputTextBox)XInputElement;
			}
		}
    }
}
