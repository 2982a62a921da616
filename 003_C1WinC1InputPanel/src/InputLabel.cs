using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Drawing.Text;
using System.Xml;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Represents a text label. An access key in its text moves the focus to the neighbouring
	/// component.
	/// </summary>
	[DefaultProperty("Text")]
	public class InputLabel : InputComponent, ISupportAccelerator
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="InputLabel"/> class.
		/// </summary>
		public InputLabel()
		{
		}

		internal override void CreateElement()
		{
			XInputElement = new XInputLabel(this);
		}

		internal override void Load(XmlNode node)
		{
			LoadCommonProperties(node, ExcludedProperties.TabStop);
			AutoEllipsis = InputUtil.Read(node, "autoEllipsis", true);
			WordWrap = InputUtil.Read(node, "wordWrap", true);
			string s = InputUtil.Read(node, "hotkeyPrefix", string.Empty);
			if (s.Length > 0)
				HotkeyPrefix = (HotkeyPrefix)Enum.Parse(typeof(HotkeyPrefix), s);
			else
				HotkeyPrefix = HotkeyPrefix.Show;
		}

		internal override void Save(XmlWriter writer)
		{
			writer.WriteStartElement("label");
			SaveCommonProperties(writer, ExcludedProperties.TabStop);
			// Each default matches the one Load falls back to for a missing attribute.
			InputUtil.Write(writer, "autoEllipsis", AutoEllipsis, true);
			InputUtil.Write(writer, "wordWrap", WordWrap, true);
			if (HotkeyPrefix != HotkeyPrefix.Show)
				writer.WriteAttributeString("hotkeyPrefix", HotkeyPrefix.ToString());
			writer.WriteEndElement();
		}

		#region Properties

		/// <summary>
		/// Gets or sets the text shown by the label.
		/// </summary>
		[Editor("System.ComponentModel.Design.MultilineStringEditor, System.Design", typeof(UITypeEditor))]
		public override string Text
		{
			get { return XInputLabel.Text; }
			set
			{
				if (value == null)
					value = string.Empty;
				if (Text != value)
				{
					XInputLabel.Text = value;
					RaiseTextChanged();
				}
			}
		}

		/// <summary>
		/// Gets or sets whether text that does not fit is cut and ends with an ellipsis.
		/// </summary>
		[C1Description("InputLabel.AutoEllipsis", "Enables the automatic handling of text that extends beyond the width of the label.")]
		[DefaultValue(true)]
		[C1Category("Behavior")]
		public bool AutoEllipsis
		{
			get { return XInputLabel.AutoEllipsis; }
			set
			{
				if (AutoEllipsis != value)
				{
					XInputLabel.AutoEllipsis = value;
					C1InputPanel panel = InputPanel;
					if (panel != null)
						panel.Invalidate();
				}
			}
		}

		/// <summary>
		/// Gets or sets whether the text wraps onto more lines when it is wider than the label.
		/// </summary>
		[C1Description("InputLabel.WordWrap", "Indicates whether the text wraps to the next line when it exceeds the width of the label.")]
		[DefaultValue(true)]
		[C1Category("Behavior")]
		public bool WordWrap
		{
			get { return XInputLabel.WordWrap; }
			set { XInputLabel.WordWrap = value; }
		}

		/// <summary>
		/// Gets or sets how an ampersand in the text is shown: as an underlined access key, hidden,
		/// or as a plain character.
		/// </summary>
		[C1Description("InputLabel.HotkeyPrefix", "Specifies how the ampersand (&) in the text is displayed.")]
		[DefaultValue(HotkeyPrefix.Show)]
		[C1Category("Appearance")]
		public HotkeyPrefix HotkeyPrefix
		{
			get { return XInputLabel.HotkeyPrefix; }
			set { XInputLabel.HotkeyPrefix = value; }
		}

		#endregion

		internal override NewItemType GetItemType()
		{
			return NewItemType.InputLabel;
		}

		internal override bool SupportDoubleClick
		{
			get { return false; }
		}

		internal XInputLabel XInputLabel
		{
			get { return (XInputLabel)XInputElement; }
		}
	}
}
