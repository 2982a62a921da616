/*
 * Abstract base for input elements with a drop-down. Subclasses supply the item pane and popup
 * form, and IsDroppedDown opens or closes that form. Opening raises the drop-down event, copies
 * the host's tooltip settings, points each pane element at the popup and marks the drop-down
 * element pressed or hot. OnDroppedDown and OnCloseUp suspend and restore host tooltips. Close-up
 * also unlinks the elements, clears the visual state, raises the closed event and records the time
 * used to ignore a click right after closing.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using C1.Framework;
using C1.Win.C1SuperTooltip;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// This internal class serves as a base class for all input elements that support a drop-down feature.
	/// </summary>
	internal abstract class XInputDropDown : XInputElement
	{
		#region Data members

		InputDropDownElement dropDownElement = null;
		XInputDropDownPane dropDownPane = null;

		BasePopupForm dropDownForm = null;
		/// <summary>
		/// UTC ticks of the last close-up, read by ClickDropDown.
		/// </summary>
		long upTime = 0;

		bool droppingDown = false;
		bool stayHotOnCloseUp = false;
		/// <summary>
		/// Host tooltip Active state saved while the popup is open and restored in OnCloseUp.
		/// </summary>
		bool savedShowToolTips = false;
		bool closingUp = false;

		#endregion

		#region Abstract methods
		/// <summary>
		/// Creates an instance of an appropriate drop-down pane.
		/// </summary>
		/// <returns></returns>
		internal abstract XInputDropDownPane CreateDropDownPane();
		/// <summary>
		/// Creates an instance of the appropriate popup form.
		/// </summary>
		/// <returns></returns>
		internal abstract BasePopupForm CreatePopupForm();
		#endregion

		#region Constructors
		internal XInputDropDown( InputDropDown inputDropDown )
			: base( inputDropDown )
		{
		}
		#endregion

		#region Initialization
		/// <summary>
		/// Performs control-specific initialization.
		/// </summary>
		protected override void Initialize()
		{
			base.Initialize();

			dropDownElement = CreateDropDownElement();
			dropDownPane = CreateDropDownPane();
		}
		#endregion

		#region Destruction
		internal override void Dispose()
		{
			DestroyPopupForm();
			if ( dropDownPane != null )
			{
				dropDownPane.Dispose();
				dropDownPane = null;
			}
		}

		internal virtual InputDropDownElement CreateDropDownElement()
		{
			return new InputDropDownElement( this );
		}
		#endregion

		#region Properties

		internal InputDropDownElement DropDownElement
		{
			get
			{
				return dropDownElement;
			}
		}

		internal XInputDropDownPane DropDownPane
		{
			get
			{
				return dropDownPane;
			}
		}

		internal BasePopupForm PopupForm
		{
			get
			{
				return dropDownForm;
			}
		}

		internal bool StayHotOnCloseUp
		{
			get
			{
				return stayHotOnCloseUp;
			}
			set
			{
				stayHotOnCloseUp = value;
			}
		}

		protected virtual void SwitchToMenuItemMode()
		{
		}
		#endregion

		internal bool DroppingDown
		{
			get
			{
				return droppingDown;
			}
		}

		internal bool ClosingUp
		{
			get
			{
				return closingUp;
			}
			set
			{
				closingUp = value;
			}
		}

		internal bool IsDroppedDown
		{
			get
			{
				// Dropped down means a popup form exists and is visible; assigning the current
				// value does nothing.
				return dropDownForm != null && dropDownForm.Visible;
			}

			set
			{
				if (value != IsDroppedDown)
				{
					if (value)
					{
						XView view = HostControl as XView;
						// Opening is abandoned if the host is not a visible XView, the form cannot
						// be created, or it is disposed. The form is created lazily and reused
						// until DestroyPopupForm.
						if (view == null || !view.Visible)
						{
							return;
						}

						if ( view.ShowToolTips )
						{
							view.HideToolTip();
						}

						if ( dropDownForm == null )
						{
							dropDownForm = CreatePopupForm();
							if ( dropDownForm == null )
							{
								return;
							}
						}
						if ( dropDownForm.IsDisposed )
						{
							return;
						}

						// True only while OnDroppingDown runs and the popup opens. An empty pane
						// still raises the drop-down event but shows no popup.
						droppingDown = true;
						OnDroppingDown();
						if (!DropDownIsEmpty)
						{
							SetupTooltipSupport();
							SetParentView();

							if ( !MenuItemMode )
							{
								dropDownElement.IsPressed = true;
							}
							else
							{
								dropDownElement.IsHot = true;
							}

							dropDownForm.ApplyTheme();
							dropDownForm.OpenPopup();
						}
						droppingDown = false;
					}
					else
					{
						if ( dropDownForm != null )
						{
							// Skips ClosePopup when the form is already closing, so a close under
							// way is not started again.
							if (!dropDownForm.ClosingUp)
							{
								dropDownForm.ClosePopup();
							}
						}
					}
				}
			}
		}

		#region Clicking

		internal virtual void ClickDropDown()
		{
			if ( IsDroppedDown )
			{
				IsDroppedDown = false;
			}
			else
			{
				if ( MenuItemMode )
				{
					IsDroppedDown = true; // Let it pop up the form anyway.
				}
				else
				{
					bool doIt = true;
					// Outside menu-item mode, nothing opens within 2,000,000 ticks (200 ms) of the
					// last close-up or when the element cannot take focus. A click 150 ms after
					// closing is ignored.
					if ( DateTime.UtcNow.Ticks - upTime <= 2000000L || !FocusIfAvailable( false ) )
					{
						doIt = false;
					}
					if ( doIt )
					{
						IsDroppedDown = true;
					}
				}
			}
		}

		#endregion

		#region Show/Hide

		internal void DestroyPopupForm()
		{
			BasePopupForm _popupForm = dropDownForm;
			if ( _popupForm != null )
			{
				// The field is cleared before Close and Dispose, so IsDroppedDown reads false
				// during teardown and the form is not reused.
				dropDownForm = null;
				_popupForm.Close();
				_popupForm.Dispose();
			}
		}
		#endregion

		#region XInputElement overrides

		internal override int ElementHeight
		{
			get
			{
				// -1 means the drop-down element auto-sizes that dimension.
				if ( !DropDownElement.AutoHeight )
				{
					return DropDownElement.Height;
				}
				else
				{
					return -1;
				}
			}
			set
			{
				DropDownElement.Height = value;
			}
		}

		internal override int ElementWidth
		{
			get
			{
				if ( !DropDownElement.AutoWidth )
				{
					return DropDownElement.Width;
				}
				else
				{
					return -1;
				}
			}
			set
			{
				DropDownElement.Width = value;
			}
		}

		internal override Element ContentElement
		{
			get
			{
				return DropDownElement;
			}
		}
		#endregion

		internal virtual bool DropDownIsEmpty
		{
			get
			{
				return dropDownPane.GetElements().Count == 0;
			}
		}
		#region Subclassing...

		internal virtual bool StickPopupToSideBorder
		{
			get
			{
				return false;
			}
		}

		#endregion

		#region Common event handling

		internal virtual Control GetFocusableControl()
		{
			return null;
		}

		internal virtual void OnDroppingDown()
		{
			this.InputDropDown.RaiseDropDown();
		}
		internal virtual void OnDroppedDown()
		{
			XView view = HostControl as XView;
			if ( view != null && view.ShowToolTips )
			{
				// The host tooltip is switched off while the popup shows its own, and its prior
				// state is kept for OnCloseUp.
				savedShowToolTips = view.EffectiveTooltip.Active;
				view.EffectiveTooltip.Active = false;
			}

			MenuPopupForm.UpdateDropDownTick();
		}

		internal virtual void OnCloseUp()
		{
			DetachParentView();
			
			XView view = HostControl as XView;
			if ( view != null && view.ShowToolTips )
			{
				view.EffectiveTooltip.Active = savedShowToolTips;
			}

			MenuPopupForm.UpdateDropDownTick();

			if ( !MenuItemMode )
			{
				dropDownElement.IsPressed = false;
			}
			else
			{
				if ( !stayHotOnCloseUp )
				{
					dropDownElement.IsHot = false;
				}
			}
			this.InputDropDown.RaiseDropDownClosed();
			
			// Timestamp checked by ClickDropDown's 200 ms window.
			upTime = DateTime.UtcNow.Ticks;
		}

		internal virtual void OnPostChanges(Element clickedElement)
		{
		}

		internal virtual void OnCancelChanges()
		{
		}
		#endregion

		#region Helping methods

		private InputDropDown InputDropDown 
		{
			get
			{
				return ( InputDropDown ) InputComponent;
			}
		}

		private void SetupTooltipSupport()
		{
			XView view = HostControl as XView;
			XView popupView = dropDownForm.XView;
			// Copies display and timing settings plus images from the host tooltip to the popup's
			// with ShowAlways forced on. Without host tooltips, popup tooltips are turned off.
			if ( view != null && view.ShowToolTips )
			{
				popupView.ShowToolTips = true;

				C1SuperTooltipBase client = view.EffectiveTooltip;
				C1SuperTooltipBase popup = popupView.EffectiveTooltip;

				popup.ShowAlways = true;
				popup.Active = client.Active;
				popup.AutomaticDelay = client.AutomaticDelay;
				popup.AutoPopDelay = client.AutoPopDelay;
				popup.InitialDelay = client.InitialDelay;
				popup.ReshowDelay = client.ReshowDelay;
				popup.BackColor = client.BackColor;
				popup.BackgroundGradient = client.BackgroundGradient;
				popup.BackgroundImage = client.BackgroundImage;
				popup.BackgroundImageLayout = client.BackgroundImageLayout;
				popup.Border = client.Border;
				popup.BorderColor = client.BorderColor;
				popup.Font = client.Font;
				popup.ForeColor = client.ForeColor;
				popup.IsBalloon = client.IsBalloon;
				popup.MaximumWidth = client.MaximumWidth;
				popup.RoundedCorners = client.RoundedCorners;
				popup.Shadow = client.Shadow;
				popup.StripAmpersands = client.StripAmpersands;
				popup.UseFading = client.UseFading;
				popup.Opacity = client.Opacity;

				popup.Images.Clear();
				for ( int i = 0; i < client.Images.Count; i++ )
				{
					popup.Images.Add( client.Images[i] );
				}
			}
			else
			{
				popupView.ShowToolTips = false;
			}
		}

		private void SetParentView()
		{
			// Every pane element is cast to XInputElement; DetachParentView undoes this link on
			// close-up.
			ElementList elements = dropDownPane.GetElements();
			for ( int i = 0; i < elements.Count; i++ )
			{
				( ( XInputElement ) elements[i] ).HostPopupForm = dropDownForm;
			}
		}

		private void DetachParentView()
		{
			ElementList elements = dropDownPane.GetElements();
			for ( int i = 0; i < elements.Count; i++ )
			{
				( ( XInputElement ) elements[i] ).HostPopupForm = null;
			}
		}
		#endregion
	}
}
