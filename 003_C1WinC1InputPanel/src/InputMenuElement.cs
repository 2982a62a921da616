using System;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Drop-down part of a menu button. The menu popup recognizes a hovered submenu item by this
	/// type and highlights its owner.
	/// </summary>
	internal class InputMenuElement : InputDropDownElement
	{
		internal InputMenuElement(XInputMenu owner) : base(owner)
		{
		}

		internal XInputMenu Owner
		{
			get { return (XInputMenu)_owner; }
		}
	}
}
