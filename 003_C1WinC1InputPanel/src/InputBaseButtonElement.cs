using System;
using System.Windows.Forms;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
    /// <summary>
    /// The base class of all the input panel buttons.
    /// </summary>
    internal abstract class InputBaseButtonElement : StackPanel
    {
        private InputComponent _inputComponent;

        /// <summary>
		/// Invokes the core logic of the derived button.
		/// </summary>
		protected abstract void OnClick();

		internal InputBaseButtonElement(InputComponent inputComponent)
		{
			_inputComponent = inputComponent;
			// Hit testing must be on for the mouse events that drive hover and press to reach the
			// button.
			this.HitTestable = true;
			this.Orientation = Orientation.Horizontal;
		}
        //------------------------------------------------------------------------------	
		internal virtual void PerformClick()
		{
			OnClick();
		}

		public override void OnMouseEnter(System.EventArgs e)
        {
            this.IsHot = true;
        }

        internal bool CanClick()
        {
            // Whether a click is allowed is decided per component, so every derived button applies
            // the same rule.
            return InputUtil.CanClick(_inputComponent);
        }
    }
}
