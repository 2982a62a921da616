/*
 * Holds the state, tooltip, focus, hover and layout logic shared by every input panel element,
 * each tied to one InputComponent and reaching its C1InputPanel through it. Yes/no state lives in
 * two BitVector32 fields read and written by the flag properties at the end. A static timer shared
 * by all elements watches the element under the mouse in a popup form: after it rests there long
 * enough, popups opened above its own are closed and a hovered menu drops down. Other members
 * route focus, validation and mouse events between the element, its hosted controls and the panel,
 * and scale sizes and padding with the panel's zoom.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
using C1.Framework;
using System.Collections.Specialized;

namespace C1.Win.C1InputPanel
{

    //------------------------------------------------------------------------------
	// XInputElement
	// Base class of all the input panel elements.
	//------------------------------------------------------------------------------
    internal abstract class XInputElement : StackPanel, IToolTipElement
    {
        #region FIELDS & CONSTRUCTOR

		// state on/off properties
        BitVector32 _state0 = new BitVector32();
		/// <summary>
		/// The constants below are single-bit masks used as BitVector32 indexers; each flag
		/// property reads or writes one bit.
		/// </summary>
		BitVector32 _state1 = new BitVector32();

		/// <summary>
		/// Each mask is a different power of two; _state0 uses bits 1 through 134217728, so a new
		/// flag here needs 268435456 or must go into _state1.
		/// </summary>
		const int STATE_INGOTFOCUS			= 1;
		const int STATE_AUTOELLIPSIS		= 2;
		const int STATE_HASFOCUS			= 4;
		const int STATE_JUSTFOCUSED			= 8;
		const int STATE_VALUECHANGED		= 32;
		const int STATE_MENUITEMMODE		= 16;
		const int STATE_DISABLEONNODATA		= 64;
		const int STATE_DISABLEDAFTERBINDING	= 128;
		const int STATE_WASENABLED			= 256;
		const int STATE_MOUSEDOWNOCCURED	= 512;
		const int STATE_DOUBLECLICKED		= 1024;
		const int STATE_OPTIONSREFRESHED	= 2048;
		const int STATE_AUTOSEARCHING		= 4096;
		const int STATE_GRIPHANDLEVISIBLE	= 8192;
		const int STATE_TEXTUPDATING		= 16384;
		const int STATE_TEXTUPDATED			= 32768;
		const int STATE_TEXTCHANGED			= 65536;
		const int STATE_INTERNALTEXTCHANGE	= 131072;
		const int STATE_FROMKEYBOARD		= 262144;
		const int STATE_EDITABLE			= 524288;
		const int STATE_FORMATTINGENABLED	= 1048576;
		const int STATE_ITEMSOUTDATED		= 2097152;
		const int STATE_VALUEISEMPTY		= 4194304;
		const int STATE_UPDATELISTPOSITION	= 8388608;
		const int STATE_INREFRESHOPTIONS	= 16777216;
		const int STATE_INFOCUSIFAVAILABLE	= 33554432;
		const int STATE_ELEMENTREADONLY		= 67108864;
		const int STATE_ERRORTEXTSHOWING	= 134217728;

		/// <summary>
		/// These masks index _state1 only, so their values may repeat those of _state0 without
		/// clashing.
		/// </summary>
		const int STATE1_VALIDATIONFAILED	= 1;
		const int STATE1_INVALIDATING		= 2;
		const int STATE1_CUSTOMMIDE			= 4;
		const int STATE1_NOHIDEONITEMCLICK	= 8;
		const int STATE1_SUGGESTACTIVE		= 16;
		const int STATE1_SUGGESTENABLED		= 32;
		const int STATE1_SUGGESTPAUSED		= 64;

		/// <summary>
		/// Set once in the constructor; most panel lookups go through it and treat a null
		/// InputPanel as "not on a panel".
		/// </summary>
		private InputComponent _inputComponent;
		/// <summary>
		/// Null while the element sits on the panel; set when it is shown in a popup. Hover
		/// handling, click forwarding and FocusIfAvailable all branch on it.
		/// </summary>
		private BasePopupForm _hostPopupForm;

		private object _tag;

		/// <summary>
		/// These start as empty strings, so the tooltip getter can test Length at once.
		/// </summary>
		private string _toolTipText = String.Empty;
		private string _errorText = String.Empty;
		private string _ellipsisToolTip = String.Empty;

		private BreakType _break = BreakType.Row;

		// static constructor to maintain hover info
		static private Timer hoverTimer;
		/// <summary>
		/// One hovered element for all instances, kept only when it lives in a popup form.
		/// </summary>
		static private XInputElement _hoveredElement;
		/// <summary>
		/// Hover start time in DateTime ticks of 100 ns each.
		/// </summary>
		static private long _hoverStart;

        //------------------------------------------------------------------------------
		internal XInputElement(InputComponent inputComponent)
		{
			_inputComponent = inputComponent;
			// The component is stored before Initialize runs, so an override of Initialize can
			// already read it.
			Initialize();
		}
        //------------------------------------------------------------------------------
		static XInputElement()
		{
			// Runs once for the type; the Windows Forms timer fires on the message loop every 100
			// ms and reads the static hover fields.
			hoverTimer = new Timer();
			hoverTimer.Tick += new EventHandler(HoverTimerTick);
			hoverTimer.Interval = 100;
			hoverTimer.Enabled = true;
		}
        //------------------------------------------------------------------------------
		internal static void UpdateHoveredElement(XInputElement hoveredElement)
		{
			// The clock restarts only when the hovered element changes, so moving within one
			// element does not delay the hover action.
			if (_hoveredElement != hoveredElement)
			{
				_hoverStart = DateTime.UtcNow.Ticks;
				// Elements outside a popup clear the hover, so the timer acts only inside popups.
				if (hoveredElement != null && hoveredElement.HostPopupForm != null)
					_hoveredElement = hoveredElement;
				else
					_hoveredElement = null;
			}
		}
        //------------------------------------------------------------------------------
		private static void HoverTimerTick(object sender, EventArgs args)
		{
			if (_hoveredElement == null || !_hoveredElement.IsVisible)
				return;

			// 3,200,000 ticks of 100 ns is 320 ms, so the action needs about 320 ms of rest on one
			// element.
			if (DateTime.UtcNow.Ticks > _hoverStart + 3200000)	// ticks = 100ns
			{
				// Start plus 3,200,000 now equals long.MaxValue, so the sum cannot overflow and
				// the test stays false until UpdateHoveredElement resets the start; the action
				// runs once per hover.
				_hoverStart = long.MaxValue - 3200000;
				Control host = _hoveredElement.HostControl;
				if (host == null || host.IsDisposed || !host.Visible)
					return;

				if (_hoveredElement is XInputMenu)
				{
					XInputMenu menu = (XInputMenu)_hoveredElement;
					// A menu opens only when it is enabled, not already open, and every popup
					// above its own form could be closed.
					if (menu.IsEnabled && !menu.IsDroppedDown && HoveredElementAboutToClose())
						menu.ClickDropDown();
				}
				else
					HoveredElementAboutToClose();
			}
		}
        //------------------------------------------------------------------------------
		static private bool HoveredElementAboutToClose()
		{
			// Walks the popup stack from the top, closing each form above the hovered element's
			// form.
			BasePopupForm clickedSubform = _hoveredElement.HostPopupForm;

			while (true)
			{
				BasePopupForm topForm = BasePopupForm.TopForm;
				// True once the element's own form is on top or no popup remains; a combo box
				// popup on top stops the walk and returns false without closing it.
				if (topForm == null || topForm == clickedSubform)
					return true;
				else if (topForm is ComboBoxPopupForm)
					return false;
				else
					topForm.ClosePopup();
			}
		}

		#endregion

        //------------------------------------------------------------------------------

        #region OVERRIDES

		protected virtual void Initialize()
		{
			base.Orientation = Orientation.Horizontal;
			// TabStop, visibility and hit testing stay with the base element; hit testing is on so
			// the element gets mouse events.
			base.Focusable = true;		// we can focus XInputSelectors
			base.ShowFocusRectangle = false;

			base.HitTestable = true;
			this.DisableOnNoData = true;
			this.ValueIsEmpty = true;
		}

        //------------------------------------------------------------------------------
		internal virtual void Dispose()
		{
		}

        //------------------------------------------------------------------------------
		// IToolTipElement implementation
		string IToolTipElement.ToolTipText
		{
			get
			{
				// The error text wins over the normal tooltip, and the ellipsis tooltip is used
				// only when both are empty.
				string result = (_errorText.Length > 0) ? _errorText : _toolTipText;
				if (result.Length == 0)
					result = EllipsisToolTip;

				if (result.Length > 0)
				{
					XView xView = this.HostControl as XView;
					Element toolTippedElement = this.ToolTippedElement;
					if (xView != null && toolTippedElement != null)
					{
						Point mp = xView.PointToClient(System.Windows.Forms.Control.MousePosition);
						Rectangle bounds = xView.GetBounds(toolTippedElement);
						// The tip is cleared when the mouse is not over the tooltipped element,
						// for example over padding around its content.
						if (!bounds.Contains(mp))
						{
							// mouse is not over the element
							result = String.Empty;
						}
					}
				}
				return result;
			}
		}

		#endregion

        //------------------------------------------------------------------------------	
		// INTERNAL METHODS & PROPERTIES -- only to be used within this library

		#region INTERNAL MEMEBERS

		internal InputComponent InputComponent
		{
			get { return _inputComponent; }
		}
        //------------------------------------------------------------------------------
		internal bool Rtl
		{
			get
			{
				// Rtl, CustomStyle, InputStyle and InDesignMode give false or null while the
				// component is not on a panel.
				C1InputPanel panel = _inputComponent.InputPanel;
				return panel != null && panel.Rtl;
			}
		}
        //------------------------------------------------------------------------------
		internal bool CustomStyle
		{
			get
			{
				C1InputPanel panel = _inputComponent.InputPanel;
				return panel != null && panel.CustomStyle;
			}
		}
        //------------------------------------------------------------------------------
		internal InputStyle InputStyle
		{
			get
			{
				C1InputPanel panel = _inputComponent.InputPanel;
				return panel == null ? null : panel.InputStyle;
			}
		}
        //------------------------------------------------------------------------------
		internal virtual BasePopupForm HostPopupForm
		{
			get { return _hostPopupForm; }
			set { _hostPopupForm = value; }
		}
        //------------------------------------------------------------------------------
		internal bool InDesignMode
		{
			get
			{
				C1InputPanel panel = _inputComponent.InputPanel;
				return panel != null && panel.InDesignMode;
			}
		}
        
		#endregion

		//------------------------------------------------------------------------------
		#region INTERNAL VIRTUAL MEMBERS - to be overridden, as necessary

		/// <summary>
		/// Applies the specified elament style set to the element.
		/// </summary>
        internal abstract void ApplyStyleSet(XStyleSet xss);

		/// <summary>
		/// Applies the specified theme style set to the element.
		/// </summary>
        internal abstract void ApplyTheme(InputTheme.StyleSet tss);

		/// <summary>
		/// Allows to set a specific height to ContentElement. -1 means no change.
		/// </summary>
		internal virtual int ElementHeight
		{
			// The base ignores the setter and reports -1; derived elements that size an inner part
			// override both accessors.
			get { return -1; }
			set {}
		}
		/// <summary>
		/// Allows to set a specific width to ContentElement. -1 means no change.
		/// </summary>
		internal virtual int ElementWidth
		{
			get { return -1; }
			set {}
		}
		/// <summary>
		/// ContentElement that will be used for elements which wrap the XInput* objects,
		/// and when sizing is based on the setting of ElementWidth and ElementHeight.
		/// Note that this is not the ContentElement of the Element class, but instead the element
		/// which serves as the basis of the input elements content, even if it is not the immediate
		/// child of the element.  For example, the ContentElement of XInputCheckBox will be set to
		/// the Text element.
		/// </summary>
		internal virtual Element ContentElement
		{
			// The element itself by default; derived elements return an inner part such as a text
			// element, which then also gets the tooltip and error frame.
			get { return this; }
		}
		/// <summary>
		/// Determines if element can receive focus on Tab/Shift-Tab navigation.
		/// </summary>
		internal virtual bool TabStop
		{
			// Tab-stop state is stored in the base ElementFlags.Defer bit instead of a field of
			// its own.
			get { return this.GetFlags(ElementFlags.Defer); }
			set { this.SetFlags(ElementFlags.Defer, value); }
		}
		/// <summary>
		/// Represents the element which will receive the specified tooltip.
		/// </summary>
		internal virtual Element ToolTippedElement
		{
			get { return this.ContentElement; }
		}


		#endregion		

		//------------------------------------------------------------------------------
		#region INTERNAL PROPERTIES & METHODS - read/write public tooltip text, frequently used built-in and helper methods

		/// <summary>
		/// The tooltip which is displayed when the user hovers the mouse pointer
		/// over the element.
		/// </summary>
        internal string ToolTipText 
        { 
			get { return _toolTipText; }
			set { _toolTipText = value; }
		}

		/// <summary>
		/// The tooltip which is displayed when the element validation fails
		/// because of invalid input.
		/// </summary>
		internal string ErrorText 
		{
			get { return _errorText; }
			set
			{
				_errorText = value;
				// Repaints the content bounds grown on each side by the panel's error frame
				// thickness; with thickness 2, bounds of 100 by 20 become 104 by 24, so a frame
				// drawn outside the content is repainted too.
				C1InputPanel panel = this.HostControl as C1InputPanel;
				if (panel != null)
				{
					Rectangle bounds = ContentElement.GetBounds(null);
					int t = panel._errorFrameThickness;
					bounds.Inflate(t, t);
					panel.Invalidate(bounds);
				}
				// The tooltip is refreshed so a new or cleared error shows at once; the showing
				// flag is then reset.
				this.InputComponent.UpdateToolTip();
				ErrorTextShowing = false;
			}
		}
        //------------------------------------------------------------------------------
		/// <summary>
		/// The "... away tooltip".
		/// </summary>
		internal string EllipsisToolTip
		{
			get { return _ellipsisToolTip; }
			set { _ellipsisToolTip = value; }
		}
        //------------------------------------------------------------------------------
		/// <summary>
		/// Allows to break/not break after an element (ignored in vertical orientation).
		/// </summary>
		internal BreakType Break
		{
			get { return _break; }
			set
			{
				if (_break != value)
				{
					// Changing the break marks the panel layout dirty; setting the same value does
					// nothing.
					_break = value;
					C1InputPanel panel = InputComponent.InputPanel;
					if (panel != null)
						panel.XInputPanel.SetDirty();
				}
			}
		}
		/// <summary>
		/// Any user data that needs to be associated with the element.
		/// </summary>
        internal object Tag 
        { 
			get { return _tag; }
			set { _tag = value; }
		}
        //------------------------------------------------------------------------------
		/// <summary>
		///  A Boolean value indicating whether the element is shown in a popup window belonging to the XInputCombo element.
		/// </summary>
		internal bool IsHostedInComboBox 
		{
			// Both host tests depend only on the popup form's type, so they are false when the
			// element is on the panel.
			get { return _hostPopupForm is ComboBoxPopupForm; }
		}
        //------------------------------------------------------------------------------
		/// <summary>
		///  A Boolean value indicating whether the element is shown in a popup window belonging to the XInputMenu element.
		/// </summary>
		internal bool IsHostedInMenu 
		{
			get { return _hostPopupForm is MenuPopupForm; }
		}
        //------------------------------------------------------------------------------
		/// <summary>
		/// A Boolean value indicating whether the element has input focus.
		/// </summary>
		internal bool IsFocused 
		{
			get
			{
				XView xView = this.HostControl as XView;
				// True only if the host view contains focus and the focused element is this one or
				// a descendant, found by walking up its parents.
				if (xView != null && xView.ContainsFocus)
				{
					for (Element element = xView.FocusedElement; element != null; element = element.Parent)
					{
						if (element == this)
							return true;
					}
				}

				return false;
			}
		}

		#endregion

		//------------------------------------------------------------------------------
		#region INTERNAL PROPERTIES & METHODS - used in C1InputPanel code, but not recommended for user's direct use

		internal virtual void DrawFocusRectangle(Graphics g, C1InputPanel panel)
		{
		}

		#endregion

		#region EVENTS

		internal virtual void OnHotChanged()
		{
		}
        //------------------------------------------------------------------------------
		internal virtual void OnPressedChanged()
		{
		}
        //------------------------------------------------------------------------------
		internal virtual void OnClick()
		{
			// Only a visible host popup is told about the click, so it can react to the item
			// click.
			if (_hostPopupForm != null && _hostPopupForm.Visible)
				_hostPopupForm.ItemClicked(this);
		}
		internal virtual bool HandleMouseWheel(MouseEventArgs e)
		{
			// False means the wheel event was not handled; overrides return true to consume it.
			return false;
		}

		#endregion
		//------------------------------------------------------------------------------

		#region BUILT-IN EVENT HANDLERS

		public override void Render(Graphics g, Rectangle r)
		{
			base.Render(g, r);
			// The focus rectangle is drawn after the base content so it lies on top, and only on a
			// panel.
			if (base.Focused)
			{
				C1InputPanel panel = this.InputComponent.InputPanel;
				if (panel != null)
					DrawFocusRectangle(g, panel);
			}
		}
		//------------------------------------------------------------------------------
		public override void OnGotFocus(EventArgs e)
		{
			// Scrolling into view is done by hand; walking up the host control's parents, any
			// XInputControlHost that turns off SupportScrollAfterFocus cancels the scroll.
			ScrollablePanel scrollablePanel = (ScrollablePanel)GetParentOfType(typeof(ScrollablePanel));
			if (scrollablePanel != null)
			{
				// since no focusable XInputPanel child supports horizontal scroll, we manually scroll
				Control hostControl = scrollablePanel.HostControl;
				bool ignore = false;
				while (hostControl != null)
				{
					XInputControlHost host = null;
					XInputControlHost.InputControlHostElement hostElement = hostControl.Tag as XInputControlHost.InputControlHostElement;
					if (hostElement != null)
						host = hostElement.Parent as XInputControlHost;

					if (host != null && !host.SupportScrollAfterFocus)
					{
						ignore = true;
						break;
					}
					hostControl = hostControl.Parent;
				}
				if (!ignore)
					scrollablePanel.ScrollIntoView(this);
			}
			base.OnGotFocus(e);
		}
		//------------------------------------------------------------------------------
		/// <summary>
		/// To properly support design-mode clicking of standard elements, override HitTest() to ignore its HitTestable property.
		/// </summary>
		/// <param name="pt"></param>
		/// <returns></returns>
		public override Element HitTest(Point pt)
        {
			// At run time the base hit test applies; in design mode any visible element is hit
			// inside its bounds less margins, whether hit-testable or not.
			if (!InDesignMode)
				return base.HitTest(pt);

			// Design mode HitTest(). Return 'this' if pt is within our bounds.
			Rectangle r = this.RenderStyle.Margins.Deflate(this.Bounds);
			bool visible = this.Visible;
			if (visible && r.Contains(pt))
			{
				return this;
			}
			return null;
		}

		#region validation

		/// <summary>
		/// Occurs when the input panel element is validating its data.
		/// </summary>
		public override void OnValidating(System.ComponentModel.CancelEventArgs e)
		{
			// The component's handlers set Cancel; a cancelled element is recorded on the panel so
			// focus can later be sent back to it.
			InputComponent.RaiseValidating(e);

			if (e.Cancel)
			{
				C1InputPanel panel = this.HostControl as C1InputPanel;
				if (panel != null)
					panel.NotValidatedElement = this;
			}
		}
		//------------------------------------------------------------------------------
		/// <summary>
		/// Occurs when the input panel element is done validating its data.
		/// </summary>
		public override void OnValidated(System.EventArgs e)
		{
			// A successful validation clears the recorded element before the component's handlers
			// run.
			C1InputPanel panel = this.HostControl as C1InputPanel;
			if (panel != null)
				panel.NotValidatedElement = null;

			InputComponent.RaiseValidated(e);
		}

		internal virtual bool WantsMnemonic(char charCode)
		{
			return false;
		}

		internal virtual bool ProcessMnemonic(char charCode)
		{
			return false;
		}

		#endregion

		internal virtual void UpdateCultureInfo()
		{
		}

		#endregion

		#region INTERNAL HELPER METHODS

		internal void UpdateHW()
		{
			InputComponent comp = InputComponent;
			C1InputPanel panel = comp.InputPanel;
			// ElementHeight is applied only if the component sets no outer Height or its vertical
			// alignment is not Spread; with Height 30 and Spread the inner part stays unsized and
			// fills the space. The width steps follow the same rule.
			if (comp.ElementHeight >= 0)
			{
				if (comp.Height < 0 || comp.EffectiveVerticalAlign != InputContentAlignment.Spread)
					this.ElementHeight = panel.Zoom(comp.ElementHeight);
			}
			if (comp.ElementWidth >= 0)
			{
				if (comp.Width < 0 || comp.EffectiveHorizontalAlign != InputContentAlignment.Spread)
					this.ElementWidth = panel.Zoom(comp.ElementWidth);
			}
			// Values below zero mean "not set" and leave the size unchanged; set values are scaled
			// by the panel zoom.
			if (comp.Height >= 0)
				this.Height = panel.Zoom(comp.Height);
			if (comp.Width >= 0)
				this.Width = panel.Zoom(comp.Width);
		}
		//------------------------------------------------------------------------------
		internal void ReapplyTheme()
		{
			C1InputPanel panel = _inputComponent.InputPanel;
			if (panel != null)
				panel.ReapplyTheme();
		}
        //------------------------------------------------------------------------------
        internal Image GetInnerImage(Image image, int imageIndex, string imageKey)
        {
			Image result = null;
			// A nonempty key is preferred over the index, an index outside the image list is
			// ignored, and without a match or a panel image list the given image is returned.
			if (imageIndex >= 0 || imageKey.Length > 0)
			{
				ImageList imageList = null;
				C1InputPanel panel = _inputComponent.InputPanel;
				if (panel != null)
					imageList = panel.ImageList;

				if (imageList != null)
				{
					if (imageKey.Length > 0)
						result = imageList.Images[imageKey];
					else if (imageIndex >= 0 && imageIndex < imageList.Images.Count)
						result = imageList.Images[imageIndex];
				}
			}
			if (result == null)
				result = image;

			return result;
        }
        //------------------------------------------------------------------------------
		internal Style UpdatePadding()
        {
			Padding padding = _inputComponent.Padding;
			// Padding is scaled by the panel zoom; this line reads InputPanel with no null check,
			// so the element has to be on a panel.
			Thickness paddingThickness = _inputComponent.InputPanel.ZoomThick(padding.Left, padding.Top, padding.Right, padding.Bottom);
			
			Style style = this.Style;
			if (style != null)
			{
				// The same thickness goes to every state style, so padding does not change when
				// the element turns hot, pressed or disabled.
				style.Padding = paddingThickness;
				if (style.Hot != null)
					style.Hot.Padding = paddingThickness;
				if (style.Pressed != null)
					style.Pressed.Padding = paddingThickness;
				if (style.HotPressed != null)
					style.HotPressed.Padding = paddingThickness;
				if (style.Disabled != null)
					style.Disabled.Padding = paddingThickness;
			}
			return style;
        }
        //------------------------------------------------------------------------------
		internal bool FocusIfAvailable(bool honorTabStop)
		{
			bool result = false;
			// An already focused element reports true at once; otherwise it must be focusable,
			// have a focusable hosted control if it is a control host, and be a tab stop when
			// honorTabStop is set.
			if (this.Focused)
				result = true;
			else
			{
				if (this.Focusable)
				{
					XInputControlHost xControlHost = this as XInputControlHost;
					if (xControlHost == null || xControlHost.Control.CanFocus)
					{
						if (!honorTabStop || TabStop)
						{
							// Elements shown in a popup are never focused here and give false.
							if (_hostPopupForm == null)
							{
								// focus in this thread if possible (Focus() method might allow to focus in different thread)
								InFocusIfAvailable = true;
								// InFocusIfAvailable is true only during this Focus call, so focus
								// handlers can tell this path apart.
								result = Focus();
								InFocusIfAvailable = false;
							}
						}
					}
				}
			}
			return result;
		}
		//------------------------------------------------------------------------------
		internal bool FocusNotValidatedElementIfNecessary()
		{
			C1InputPanel panel = InputComponent.InputPanel;
			// Focus inside a child control counts as focused, so nothing is moved.
			if (this.ContainsFocus)
			{
				// we are still focused (maybe in child control)
				return true;
			}

			// we want to be focused, even if unevetually this element remains not validated
			InGotFocus = true;	// no new success wrapper will be set
			// If focus cannot be taken, focus goes back to the element that failed validation,
			// through the panel so the panel does not pick its own element.
			if (!this.Focus() && panel != null)
			{
				XInputElement notValidatedElement = panel.NotValidatedElement;
				if (notValidatedElement != null)
				{
					InGotFocus = false;
					bool old = panel.HandleElementFocus;
					panel.HandleElementFocus = false;	// prevent panel from putting focus on success wrapper
					panel.Focus();	// focus panel and try to focus element that failed validation
					panel.HandleElementFocus = old;
					notValidatedElement.Focus();
					// new success wrapper was set
					return true;
				}
			}
			// Reached when focus succeeded or no failed element exists; the flag is cleared in
			// both cases.
			InGotFocus = false;

			return false;
		}
		//------------------------------------------------------------------------------
		protected void SetControlEnabled(Control c, bool enabled)
		{
			// sync with panel.Enabled to prevent control focusing on panel.Disabled
			if (!enabled && c.Focused)
			{
				// move focus from soon-to-be disabled control
				C1InputPanel panel = InputComponent.InputPanel;
				if (panel != null)
				{
					// Clears the focused element first, then focuses the panel with element
					// handling off, so focus lands on the panel and not on another element.
					panel.Focus(null);
					bool old = panel.HandleElementFocus;
					panel.HandleElementFocus = false;	// prevent panel from putting focus on success wrapper
					panel.Focus();	// focus panel without trying to focus element
					panel.HandleElementFocus = old;
				}
			}
			// Focus leaves before the control is disabled, so a disabled control never keeps
			// focus.
			c.Enabled = enabled;
		}
		//------------------------------------------------------------------------------
		protected void RaisePanelMouseMove(MouseEventArgs e, Control c)
		{
			C1InputPanel panel = this.HostControl as C1InputPanel;
			if (panel != null)
			{
				// The point goes from the hosted control to screen coordinates and back into panel
				// client coordinates, so the panel sees the event where it happened.
				Point pt = panel.PointToClient(c.PointToScreen(e.Location));		// translate
				MouseEventArgs xe = new MouseEventArgs(e.Button, e.Clicks, pt.X, pt.Y, e.Delta);
				panel.HandleMouseMove(_inputComponent, xe);
			}
		}
		//------------------------------------------------------------------------------
		protected void RaisePanelMouseDown(MouseEventArgs e, Control c)
		{
			C1InputPanel panel = this.HostControl as C1InputPanel;
			if (panel != null)
			{
				// Same translation as for mouse move, then passed to the panel's mouse-down
				// handler.
				Point pt = panel.PointToClient(c.PointToScreen(e.Location));		// translate
				MouseEventArgs xe = new MouseEventArgs(e.Button, e.Clicks, pt.X, pt.Y, e.Delta);
				panel.HandleMouseDown(_inputComponent, xe);
			}
		}
		//------------------------------------------------------------------------------
		protected void RaisePanelMouseUp(MouseEventArgs e, Control c)
		{
			C1InputPanel panel = this.HostControl as C1InputPanel;
			if (panel != null)
			{
				// Same translation again for mouse up.
				Point pt = panel.PointToClient(c.PointToScreen(e.Location));		// translate
				MouseEventArgs xe = new MouseEventArgs(e.Button, e.Clicks, pt.X, pt.Y, e.Delta);
				panel.HandleMouseUp(_inputComponent, xe);
			}
		}

		#region FLAGS

		//---------------------------------------------------------------
		// InGotFocus, JustFocused
		// we want only one OnGotFocus to change theme; in tricky situations, other OnGotFocus events get fired
		internal bool InGotFocus
		{
			get { return _state0[STATE_INGOTFOCUS]; }
			set { _state0[STATE_INGOTFOCUS] = value; }
		}
		//---------------------------------------------------------------
		internal bool AutoEllipsis
		{
			get { return _state0[STATE_AUTOELLIPSIS]; }
			set	{ _state0[STATE_AUTOELLIPSIS] = value; }
		}
		internal bool HasFocus
		{
			get { return _state0[STATE_HASFOCUS]; }
			set { _state0[STATE_HASFOCUS] = value; }
		}
		internal bool JustFocused
		{
			get { return _state0[STATE_JUSTFOCUSED]; }
			set { _state0[STATE_JUSTFOCUSED] = value; }
		}
		//---------------------------------------------------------------
		internal bool MenuItemMode
		{
			get { return _state0[STATE_MENUITEMMODE]; }
			set { _state0[STATE_MENUITEMMODE] = value; }
		}
		//---------------------------------------------------------------
		internal bool ValueChanged
		{
			get { return _state0[STATE_VALUECHANGED]; }
			set { _state0[STATE_VALUECHANGED] = value; }
		}
		//---------------------------------------------------------------
		internal bool DisableOnNoData
		{
			get { return _state0[STATE_DISABLEONNODATA]; }
			set { _state0[STATE_DISABLEONNODATA] = value; }
		}
		internal bool DisabledAfterBinding
		{
			get { return _state0[STATE_DISABLEDAFTERBINDING]; }
			set { _state0[STATE_DISABLEDAFTERBINDING] = value; }
		}
		internal bool WasEnabled
		{
			get { return _state0[STATE_WASENABLED]; }
			set { _state0[STATE_WASENABLED] = value; }
		}
		//---------------------------------------------------------------
		internal bool MouseDownOccured
		{
			get { return _state0[STATE_MOUSEDOWNOCCURED]; }
			set { _state0[STATE_MOUSEDOWNOCCURED] = value; }
		}
		internal bool DoubleClicked
		{
			get { return _state0[STATE_DOUBLECLICKED]; }
			set { _state0[STATE_DOUBLECLICKED] = value; }
		}
		//---------------------------------------------------------------
		internal bool OptionsRefreshed
		{
			get { return _state0[STATE_OPTIONSREFRESHED]; }
			set { _state0[STATE_OPTIONSREFRESHED] = value; }
		}
		//---------------------------------------------------------------
		internal bool AutoSearching
		{
			get { return _state0[STATE_AUTOSEARCHING]; }
			set { _state0[STATE_AUTOSEARCHING] = value; }
		}
		//---------------------------------------------------------------
		internal bool GripHandleVisible
		{
			get { return _state0[STATE_GRIPHANDLEVISIBLE]; }
			set { _state0[STATE_GRIPHANDLEVISIBLE] = value; }
		}
		//---------------------------------------------------------------
		internal bool TextUpdating
		{
			get { return _state0[STATE_TEXTUPDATING]; }
			set { _state0[STATE_TEXTUPDATING] = value; }
		}
		internal bool TextUpdated
		{
			get { return _state0[STATE_TEXTUPDATED]; }
			set { _state0[STATE_TEXTUPDATED] = value; }
		}
		internal bool TextChanged
		{
			get { return _state0[STATE_TEXTCHANGED]; }
			set { _state0[STATE_TEXTCHANGED] = value; }
		}
		internal bool InternalTextChange
		{
			get { return _state0[STATE_INTERNALTEXTCHANGE]; }
			set { _state0[STATE_INTERNALTEXTCHANGE] = value; }
		}
		internal bool FromKeyboard
		{
			get { return _state0[STATE_FROMKEYBOARD]; }
			set { _state0[STATE_FROMKEYBOARD] = value; }
		}
		internal bool Editable
		{
			get { return _state0[STATE_EDITABLE]; }
			set { _state0[STATE_EDITABLE] = value; }
		}
		internal bool FormattingEnabled
		{
			get { return _state0[STATE_FORMATTINGENABLED]; }
			set { _state0[STATE_FORMATTINGENABLED] = value; }
		}
		internal bool ItemsOutDated
		{
			get { return _state0[STATE_ITEMSOUTDATED]; }
			set { _state0[STATE_ITEMSOUTDATED] = value; }
		}
		//---------------------------------------------------------------
		internal bool ValueIsEmpty
		{
			get { return _state0[STATE_VALUEISEMPTY]; }
			set { _state0[STATE_VALUEISEMPTY] = value; }
		}
		//---------------------------------------------------------------
		internal bool UpdateListPosition
		{
			get { return _state0[STATE_UPDATELISTPOSITION]; }
			set { _state0[STATE_UPDATELISTPOSITION] = value; }
		}
		//---------------------------------------------------------------
		internal bool InRefreshOptions
		{
			get { return _state0[STATE_INREFRESHOPTIONS]; }
			set { _state0[STATE_INREFRESHOPTIONS] = value; }
		}
		//---------------------------------------------------------------
		internal bool InFocusIfAvailable
		{
			// Set only around the Focus call in FocusIfAvailable.
			get { return _state0[STATE_INFOCUSIFAVAILABLE]; }
			set { _state0[STATE_INFOCUSIFAVAILABLE] = value; }
		}
		//---------------------------------------------------------------
		internal bool ElementReadOnly
		{
			get { return _state0[STATE_ELEMENTREADONLY]; }
			set { _state0[STATE_ELEMENTREADONLY] = value; }
		}
		//---------------------------------------------------------------
		internal bool ErrorTextShowing
		{
			// The ErrorText setter clears this on every change.
			get { return _state0[STATE_ERRORTEXTSHOWING]; }
			set { _state0[STATE_ERRORTEXTSHOWING] = value; }
		}
		//---------------------------------------------------------------
		internal bool ValidationFailed
		{
			// This and the flags below are stored in _state1, not _state0.
			get { return _state1[STATE1_VALIDATIONFAILED]; }
			set { _state1[STATE1_VALIDATIONFAILED] = value; }
		}
		//---------------------------------------------------------------
		internal bool InValidating
		{
			get { return _state1[STATE1_INVALIDATING]; }
			set { _state1[STATE1_INVALIDATING] = value; }
		}
		//---------------------------------------------------------------
		internal bool CustomMode
		{
			// Read and written like the others, through its own single-bit mask in _state1.
			get { return _state1[STATE1_CUSTOMMIDE]; }
			set { _state1[STATE1_CUSTOMMIDE] = value; }
		}
		//---------------------------------------------------------------
		internal bool NoHideOnItemClick
		{
			get { return _state1[STATE1_NOHIDEONITEMCLICK]; }
			set { _state1[STATE1_NOHIDEONITEMCLICK] = value; }
		}
		//---------------------------------------------------------------
		internal bool SuggestActive
		{
			get { return _state1[STATE1_SUGGESTACTIVE]; }
			set { _state1[STATE1_SUGGESTACTIVE] = value; }
		}
		//---------------------------------------------------------------
		internal bool SuggestEnabled
		{
			get { return _state1[STATE1_SUGGESTENABLED]; }
			set { _state1[STATE1_SUGGESTENABLED] = value; }
		}
		//---------------------------------------------------------------
		internal bool SuggestPaused
		{
			// Last used bit of _state1, mask 64; a new flag takes 128.
			get { return _state1[STATE1_SUGGESTPAUSED]; }
			set { _state1[STATE1_SUGGESTPAUSED] = value; }
		}

		#endregion

		#endregion
	}
}
