using System;
using System.ComponentModel;
using System.Xml;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Represents a button with a drop-down menu part: clicking the button part raises
	/// <see cref="InputComponent.Click"/>, the arrow part opens the <see cref="InputMenu.Items"/>.
	/// </summary>
	[DefaultEvent("Click")]
	public class InputSplitButton : InputMenu
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="InputSplitButton"/> class.
		/// </summary>
		public InputSplitButton()
		{
		}

		internal override void CreateElement()
		{
			this.XInputElement = new XInputSplitButton(this);
		}

		internal override void Save(XmlWriter writer)
		{
			// Same attributes and children as a menu, under its own element name, which
			// InputComponent.Create maps back to a split button.
			writer.WriteStartElement("splitButton");
			SaveMenuInternals(writer);
			writer.WriteEndElement();
		}

		internal override NewItemType GetItemType()
		{
			return NewItemType.InputSplitButton;
		}

		/// <summary>
		/// Performs a click on the button part, as when the user clicks it.
		/// </summary>
		public void PerformClick()
		{
			((XInputSplitButton)XInputElement).ButtonElement.PerformClick();
		}
	}
}
