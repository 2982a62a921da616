using System;
using System.ComponentModel;
using System.Xml;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Represents a line that separates groups of components on the panel or in a menu.
	/// </summary>
	public class InputSeparator : InputComponent
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="InputSeparator"/> class.
		/// </summary>
		public InputSeparator()
		{
		}

		internal override void CreateElement()
		{
			this.XInputElement = new XInputSeparator(this);
		}

		/// <summary>
		/// A separator has no text, font, focus or data, so those attribute groups are neither
		/// written nor read.
		/// </summary>
		internal override void Load(XmlNode node)
		{
			LoadCommonProperties(node, ExcludedProperties.Text | ExcludedProperties.Font | ExcludedProperties.TabStop | ExcludedProperties.Data);
		}

		internal override void Save(XmlWriter writer)
		{
			writer.WriteStartElement("separator");
			SaveCommonProperties(writer, ExcludedProperties.Text | ExcludedProperties.Font | ExcludedProperties.TabStop | ExcludedProperties.Data);
			writer.WriteEndElement();
		}

		internal override NewItemType GetItemType()
		{
			return NewItemType.InputSeparator;
		}

		/// <summary>
		/// The line is 1 pixel thick inside a 7 pixel high, 300 pixel wide component.
		/// </summary>
		protected override int DefaultElementHeight
		{
			get { return InputConst.Separator_DefaultElementHeight; }
		}

		protected override int DefaultHeight
		{
			get { return InputConst.Separator_DefaultHeight; }
		}

		protected override int DefaultWidth
		{
			get { return InputConst.Separator_DefaultWidth; }
		}

		internal override bool ShouldAttachBindingEvents
		{
			get { return false; }
		}
	}
}
