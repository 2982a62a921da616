using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Xml;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Represents a label whose text is HTML. An access key in its text moves the focus to the
	/// neighbouring component.
	/// </summary>
	[DefaultProperty("Text")]
	public class InputHtmlLabel : InputComponent, ISupportAccelerator
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="InputHtmlLabel"/> class.
		/// </summary>
		public InputHtmlLabel()
		{
		}

		internal override void CreateElement()
		{
			XInputElement = new XInputHtmlLabel(this);
		}

		internal override void Load(XmlNode node)
		{
			LoadCommonProperties(node, ExcludedProperties.TabStop);
		}

		internal override void Save(XmlWriter writer)
		{
			writer.WriteStartElement("htmlLabel");
			SaveCommonProperties(writer, ExcludedProperties.TabStop);
			writer.WriteEndElement();
		}

		/// <summary>
		/// Gets or sets the HTML text shown by the label.
		/// </summary>
		[Editor("System.ComponentModel.Design.MultilineStringEditor, System.Design", typeof(UITypeEditor))]
		public override string Text
		{
			get { return XInputHtmlLabel.Text; }
			set
			{
				if (value == null)
					value = string.Empty;
				if (Text != value)
				{
					XInputHtmlLabel.Text = value;
					RaiseTextChanged();
				}
			}
		}

		internal override NewItemType GetItemType()
		{
			return NewItemType.InputHtmlLabel;
		}

		internal override bool SupportDoubleClick
		{
			get { return false; }
		}

		internal XInputHtmlLabel XInputHtmlLabel
		{
			get { return (XInputHtmlLabel)XInputElement; }
		}
	}
}
