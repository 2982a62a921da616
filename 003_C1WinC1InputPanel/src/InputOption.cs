using System;
using System.ComponentModel;
using System.Xml;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Represents an item in the drop-down list of an <see cref="InputComboBox"/>.
	/// </summary>
	[DefaultProperty("Text")]
	public class InputOption : InputComponent
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="InputOption"/> class.
		/// </summary>
		public InputOption()
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="InputOption"/> class with the given text.
		/// </summary>
		/// <param name="text">The text of the option.</param>
		public InputOption(string text)
		{
			Text = text;
		}

		internal override void CreateElement()
		{
			XInputElement = new XInputOption(this);
		}

		internal override void Load(XmlNode node)
		{
			LoadCommonProperties(node, ExcludedProperties.TabStop | ExcludedProperties.Data);
		}

		internal override void Save(XmlWriter writer)
		{
			writer.WriteStartElement("option");
			SaveCommonProperties(writer, ExcludedProperties.TabStop | ExcludedProperties.Data);
			writer.WriteEndElement();
		}

		/// <summary>
		/// Gets or sets the text of the option, shown in the list and in the combo box when the
		/// option is selected.
		/// </summary>
		public override string Text
		{
			get { return XInputOption.Text; }
			set
			{
				if (value == null)
					value = string.Empty;
				if (Text != value)
				{
					XInputOption.Text = value;
					RaiseTextChanged();
				}
			}
		}

		internal override NewItemType GetItemType()
		{
			return NewItemType.InputOption;
		}

		internal override bool ShouldAttachBindingEvents
		{
			get { return false; }
		}

		internal XInputOption XInputOption
		{
			get { return (XInputOption)XInputElement; }
		}
	}
}
