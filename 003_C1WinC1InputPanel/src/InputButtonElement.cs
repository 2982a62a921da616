/*
 * Turns mouse input on a button's visual element into clicks and pressed/hot state for its owning
 * XInputButton, with an optional check-on-click mode. The element keeps two pressed states: the
 * element flag IsPressed, which is what gets drawn, and the field _pressed, which is the stored
 * checked value when check-on-click is on. Mouse down, move and up drive IsPressed while the
 * button is held; a release over the element calls OnClick, which toggles Pressed and calls the
 * owner. OnStateChanged mirrors each IsPressed or IsHot flip back to the owner and raises its
 * events.
 */
using System;

namespace C1.Win.C1InputPanel
{

	internal class InputButtonElement : InputBaseButtonElement
	{
		XInputButton m_owner;
		bool _checkOnClick;
		/// <summary>
		/// _downVal is the visual pressed state at mouse down, restored if the button is released
		/// off the element.
		/// </summary>
		bool _mouseDown, _downVal;
		bool _pressed;

        //------------------------------------------------------------------------------
		internal InputButtonElement(XInputButton owner) : base(owner.InputComponent)
		{
			m_owner = owner;
		}
        //------------------------------------------------------------------------------
		bool CheckedIsPressed
        {
			// True only when the button is neither in custom nor in menu-item mode; only then does
			// this element's own IsPressed show the checked state.
			get {return !m_owner.CustomMode && !m_owner.MenuItemMode;}
		}
        //------------------------------------------------------------------------------
		internal XInputButton Owner
        {
			get {return m_owner;}
		}
		//------------------------------------------------------------------------------
		internal bool CheckOnClick
		{
			get {return _checkOnClick;}
			set
			{
				if (_checkOnClick != value)
				{
					_checkOnClick = value;
					// Only the drawn state changes here; _pressed is kept, so turning the mode
					// back on shows the earlier checked value again.
					if (CheckedIsPressed)
					{
						if (value)
							this.IsPressed = _pressed;
						else if (_pressed)
							this.IsPressed = false;
					}
				}
			}
		}
		//------------------------------------------------------------------------------
		internal bool Pressed
		{
			get
			{
				// In check mode or design mode this is the stored value; otherwise it is the
				// transient drawn state, true only while the mouse holds it down.
				if (_checkOnClick || m_owner.InDesignMode)
					return _pressed;
				else
					return this.IsPressed;
			}
			set
			{
				if (_checkOnClick)
				{
					if (_pressed != value)
					{
						_pressed = value;
						// Menu items draw the checked state on the image cell, normal buttons on
						// themselves, and custom mode only repaints so the owner draws it.
						if (m_owner.MenuItemMode)
							m_owner.ImageCell.IsPressed = value;
						else if (!m_owner.CustomMode)
							this.IsPressed = value;
						else
							this.Invalidate();
						// Raised here only in check mode; OnStateChanged skips its own raise in
						// that mode, so each change is reported once.
						m_owner.InputButton.RaisePressedChanged();
					}
				}
				else if (m_owner.InDesignMode)
				{
					_pressed = value;
				}
			}
		}
        //------------------------------------------------------------------------------
		public override void OnMouseLeave(EventArgs e)
		{
			if (!m_owner.Focused)
				this.IsHot = false;
		}
        //------------------------------------------------------------------------------
        public override void OnMouseLeaveHover(EventArgs e)
        {
			if (CheckedIsPressed)
				this.IsPressed = _checkOnClick ? Pressed : false;
        }
        //------------------------------------------------------------------------------
        public override void OnMouseDown(System.Windows.Forms.MouseEventArgs e)
		{
			if (e.Button == System.Windows.Forms.MouseButtons.Left && CanClick())
			{
				_mouseDown = true;
				// While held, IsPressed follows the pointer: true over the element, false once
				// dragged off.
				_downVal = this.IsPressed;
				this.IsPressed = true;
			}
		}
        //------------------------------------------------------------------------------
        public override void OnMouseMove(System.Windows.Forms.MouseEventArgs e)
		{
			if (_mouseDown)
			{
				this.IsPressed = InputUtil.IsElementHot(this);
			}
		}
        //------------------------------------------------------------------------------
        public override void OnMouseUp(System.Windows.Forms.MouseEventArgs e)
		{
			if (e.Button == System.Windows.Forms.MouseButtons.Left && _mouseDown)
			{
				_mouseDown = false;
				if (InputUtil.IsElementHot(this))
				{
					m_owner.FocusIfAvailable(true);
					OnClick();

					// A checked normal button keeps its drawn state, which OnClick has just set by
					// toggling Pressed; all other cases release the visual.
					if (!_checkOnClick || m_owner.CustomMode || m_owner.MenuItemMode)
						this.IsPressed = false;
				}
				else
				{
					this.IsPressed = _downVal;
				}
			}
		}
        //------------------------------------------------------------------------------
		protected override void OnClick()
		{
			if (CanClick())
			{
				// A tab-stop button that is not focused ignores the click, which is why OnMouseUp
				// tries to focus it first; menu items skip this test.
				if (!m_owner.TabStop || m_owner.Focused || m_owner.MenuItemMode)
				{
					// for CheckOnClick type
					if (_checkOnClick)
						Pressed = !Pressed;
					else if (!m_owner.MenuItemMode)
						this.IsPressed = false;

					if (!m_owner.MenuItemMode)
						this.IsHot = false;

					m_owner.OnClick();

					// The owner's click handler may dispose the component, so hot state is rebuilt
					// only if it still exists.
					if (!m_owner.MenuItemMode && !m_owner.InputComponent.IsDisposed)
						this.IsHot = m_owner.Focused || InputUtil.IsElementHot(this);
				}
			}
		}
		/// <summary>
		/// Invokes derived events.
		/// </summary>
		protected override void OnStateChanged(ElementFlags oldFlags)
		{
			if (m_owner != null)
			{
				// XOR is true only when the pressed bit differs from oldFlags, so unchanged calls
				// raise nothing.
				if ((this.IsPressed ^ ((oldFlags & ElementFlags.Pressed) == ElementFlags.Pressed)))
				{
					m_owner.IsPressed = this.IsPressed;
					m_owner.OnPressedChanged();
					if (!_checkOnClick)
						m_owner.InputButton.RaisePressedChanged();
				}
				if (this.IsHot ^ ((oldFlags & ElementFlags.Hot) == ElementFlags.Hot))
				{
					m_owner.OnHotChanged();
				}
			}
		}
	}
}
