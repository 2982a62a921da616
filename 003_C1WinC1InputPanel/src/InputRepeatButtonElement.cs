using System;
using System.Windows.Forms;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
    #region InputRepeatButtonElement
    ///<summary>
    /// This class is a RepeatButton with some minor changes:
    ///	1. Handles MouseEnter event to set element to be Hot;
    ///	2. Handle MouseDown event to set flag indicating that this event was passed through to base.
    /// </summary>
    internal class InputRepeatButtonElement : RepeatButtonElement
    {
        #region Private members
        private bool _passMouseDown;
        #endregion

        #region Constructors
        internal InputRepeatButtonElement() { }
        #endregion

        #region Overriden RepeatButton members

        /// <summary>
        /// Overriden to handle Button element to be Hot when mouse enters the element.
        /// </summary>
        /// <param name="e">EventArgs</param>
        public override void OnMouseEnter( EventArgs e )
        {
            base.OnMouseEnter( e );
            IsHot = true;
        }

        /// <summary>
        /// Overriden to handle MouseDown event.
        /// </summary>
        /// <param name="e">MouseEventArgs</param>
        public override void OnMouseDown( MouseEventArgs e )
        {
            // The flag is true only for the duration of base.OnMouseDown, so OnClick can tell a
            // click from that call.
            _passMouseDown = true;
            base.OnMouseDown( e );
            _passMouseDown = false;
        }

        /// <summary>
        /// Overriden to handle OnClick event.
        /// </summary>
        protected override void OnClick()
        {
            // Checking if we have to call base.OnClick or not
            if ( _passMouseDown || IsPressed )
            {
                // Checking mouse buttons for Left key down and if this element is hot
                if ( ( Control.MouseButtons & MouseButtons.Left ) == MouseButtons.Left && InputUtil.IsElementHot( this ) )
                {
                    base.OnClick();
                }
                else
                {
                    IsPressed = false;
                }
            }
        }
        #endregion
    }
    #endregion
}
