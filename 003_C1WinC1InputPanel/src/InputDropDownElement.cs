/*
 * Drop-down arrow element of an XInputDropDown. A left mouse press opens the owner's drop-down at
 * once, and hot and pressed changes are copied onto the owner's content element. For split
 * buttons, hover moves between this arrow and the owner's main button element.
 */
using System;
using System.Windows.Forms;

namespace C1.Win.C1InputPanel
{
	internal class InputDropDownElement : InputBaseButtonElement
	{
		protected XInputDropDown _owner;
		
		internal InputDropDownElement(XInputDropDown owner) : base(owner.InputComponent) 
		{
			this._owner = owner;
		}
		
		public override void OnMouseEnter(EventArgs e)
		{
			if (this._owner is XInputSplitButton)
			{
				XInputSplitButton btn = (XInputSplitButton) this._owner;
				btn.ButtonElement.IsHot = false;
				btn.UpdateIsHot(btn.IsDroppedDown);
			}
			base.OnMouseEnter(e);
		}

		public override void OnMouseLeave(EventArgs e)
		{
			// While a menu-mode owner is dropped down, leaving keeps the arrow hot. An unfocused
			// owner simply loses hot state.
			if (!this._owner.MenuItemMode || !this._owner.IsDroppedDown)
			{
				if (!this._owner.Focused)
				{
					this.IsHot = false; return;
				}
				if (this._owner is XInputSplitButton && !this._owner.IsDroppedDown)
				{
					this.IsHot = false;
					((XInputSplitButton) this._owner).ButtonElement.IsHot = true;
				}
			}
		}

		public override void OnMouseEnterHover(EventArgs e)
		{
		}

		public override void OnMouseLeaveHover(EventArgs e)
		{
		}

		public override void OnMouseDown(MouseEventArgs e)
		{
			// The drop-down opens on press; because OnMouseUp is empty, the release does nothing
			// more.
			if (e.Button == MouseButtons.Left) OnClick();
		}

		public override void OnMouseUp(MouseEventArgs e)
		{

		}

		protected override void OnClick()
		{
			if (CanClick())
			{
				this._owner.ClickDropDown();
				// The click is raised only if ClickDropDown left the owner dropped down, not when
				// the call closed it.
				if (this._owner.IsDroppedDown) this._owner.InputComponent.RaiseClick(true);
			}
		}
		
		protected override void OnStateChanged(ElementFlags oldFlags)
		{
			if (IsPressed != ((oldFlags & ElementFlags.Pressed) == ElementFlags.Pressed))
			{
				this._owner.ContentElement.IsPressed = IsPressed;
				this._owner.OnPressedChanged();
			}
			if (IsHot != ((oldFlags & ElementFlags.Hot) == ElementFlags.Hot))
			{
				this._owner.ContentElement.IsHot = IsHot;
				this._owner.OnHotChanged();
			}
		}
	}
}
