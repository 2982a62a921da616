using System;
using System.ComponentModel;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// The base class of the input components that open a drop-down part: <see cref="InputComboBox"/>,
	/// <see cref="InputDatePicker"/>, <see cref="InputMenu"/> and <see cref="InputSplitButton"/>.
	/// </summary>
	public abstract class InputDropDown : InputComponent
	{
		internal InputDropDown()
		{
		}

		#region Properties

		/// <summary>
		/// Gets or sets a value indicating whether the drop-down part is shown.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool DroppedDown
		{
			get { return XInputDropDown.IsDroppedDown; }
			set { XInputDropDown.IsDroppedDown = value; }
		}

		internal XInputDropDown XInputDropDown
		{
			get { return (XInputDropDown)XInputElement; }
		}

		#endregion

		#region DropDown

		/// <summary>
		/// Occurs when the drop-down part is about to be shown.
		/// </summary>
		[C1Description("InputDropDown.DropDown", "Fires when the drop-down part is about to be shown.")]
		[C1Category("Behavior")]
		public event EventHandler DropDown;

		/// <summary>
		/// Raises the <see cref="DropDown"/> event.
		/// </summary>
		protected virtual void OnDropDown(EventArgs e)
		{
			if (DropDown != null)
				DropDown(this, e);
		}

		/// <summary>
		/// Raised before the popup opens; a handler can still fill the drop-down items.
		/// </summary>
		internal void RaiseDropDown()
		{
			if (!IsDisposed)
				OnDropDown(EventArgs.Empty);
		}

		#endregion

		#region DropDownClosed

		/// <summary>
		/// Occurs when the drop-down part has been closed.
		/// </summary>
		[C1Description("InputDropDown.DropDownClosed", "Fires when the drop-down part has been closed.")]
		[C1Category("Behavior")]
		public event EventHandler DropDownClosed;

		/// <summary>
		/// Raises the <see cref="DropDownClosed"/> event.
		/// </summary>
		protected virtual void OnDropDownClosed(EventArgs e)
		{
			if (DropDownClosed != null)
				DropDownClosed(this, e);
		}

		internal void RaiseDropDownClosed()
		{
			if (!IsDisposed)
				OnDropDownClosed(EventArgs.Empty);
		}

		#endregion
	}
}
