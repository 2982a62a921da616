using System;
using System.Drawing;
using System.Windows.Forms;
using System.Security.Permissions;
using System.Collections;
using System.Collections.Specialized;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// This is the base class for forms that are used for DropDown parts in the C1InputPanel.
	/// </summary>
	internal abstract class BasePopupForm : Form, System.Windows.Forms.IMessageFilter
	{
		#region Private Fields

		private static BasePopupForm _topForm;

		private XInputDropDown _ownerDropDown;
		private BasePopupForm _childForm;

		private ArrayList _movingInternalFocus;
		private XView _xView;

		#endregion

		#region Private Constants

		private const int alwaysPostChanges = 0x01;
		private const int closingUp = 0x02;
		private const int focusable = 0x04;
		private const int hasShadow = 0x08;
		private const int internalFocusMovement = 0x10;
		private const int internalHotChange = 0x20;
		private const int internalResizing = 0x40;
		private const int noCancelOnEscape = 0x80;
		private const int noHideOnItemClick = 0x100;
		private const int noPostOnEnter = 0x200;
		private const int plainBorders = 0x800;
		private const int roundedCorners = 0x1000;

		#endregion

		/// <summary>
		/// Creates the <see cref="XView"/> that hosts the drop down pane.
		/// </summary>
		internal abstract XView CreateXView();

		#region Private Data

		private System.Collections.Specialized.BitVector32 _flags = new System.Collections.Specialized.BitVector32();
		private int _cachedWidth = -1;
		private int _cachedHeight = -1;

		#endregion

		#region Constructors

		/// <summary>
		/// Initializes a new instance of the <see cref="BasePopupForm"/> class.
		/// </summary>
		/// <param name="ownerDropDown">The owner drop down.</param>
		public BasePopupForm(XInputDropDown ownerDropDown)
		{
			this._ownerDropDown = ownerDropDown;

			this.SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
			this.SetStyle(ControlStyles.ResizeRedraw, true);
			this.SetStyle(ControlStyles.Opaque, true);

			this.KeyPreview = true;
			this.StartPosition = FormStartPosition.Manual;
			this.FormBorderStyle = FormBorderStyle.None;
			this.ShowInTaskbar = false;
			// Rounded corners and the drop shadow are used only with the built-in theme look.
			// CustomStyle drop-downs get square corners with no shadow.
			if (!ownerDropDown.CustomStyle)
			{
				this.RoundedCorners = true;
				this.HasShadow = true;
			}

			this._xView = CreateXView();
			_xView.BorderStyle = BorderStyle.None;
			_xView.Cursor = Cursors.Default;
			_xView.ScrollBars = ScrollBars.None;
			_xView.Element = _ownerDropDown.DropDownPane;

			_xView.Dock = DockStyle.None;
			_xView.Anchor = AnchorStyles.Left | AnchorStyles.Top;
			_xView.SizeChanged += new EventHandler(XView_SizeChanged);

			// initialize values from the ownerElement (just in case)
			XView ow = _ownerDropDown.HostControl as XView;
			if (ow != null)
			{
				_xView.TextRenderingHint = ow.TextRenderingHint;
				_xView.Font = ow.Font;
			}

			this.Controls.Add(_xView);
		}

		#endregion

		#region Disposing

		/// <summary>
		/// A disposed top form must remove its application message filter. Otherwise the static
		/// _topForm and the filter list keep a reference to it.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (_topForm == this)
				RemovePreFilter();

			base.Dispose(disposing);
		}

		#endregion

		#region Callbacks

		/// <summary>
		/// Gets a value indicating which <see cref="BasePopupForm"/> instance is the TopForm.
		/// </summary>
		internal static BasePopupForm TopForm
		{
			get { return _topForm; }
			set { _topForm = value; }
		}

		/// <summary>
		/// Gets a value indicating the owner drop down element.
		/// </summary>
		internal XInputDropDown OwnerDropDown
		{
			get { return this._ownerDropDown; }
		}

		/// <summary>
		/// Gets a value indicating the <see cref="XView"/> object instance.
		/// </summary>
		internal XView XView
		{
			get { return this._xView; }
		}

		/// <summary>
		/// Determines if the popup form should report changes whether the mouse
		/// has clicked on any item or either it's only <br/>
		/// when an item has been explictly selected.
		/// </summary>
		internal bool AlwaysPostChanges
		{
			get { return this._flags[alwaysPostChanges]; }
			set { this._flags[alwaysPostChanges] = value; }
		}

		/// <summary>
		/// Gets or sets a value indicating whether the popup form is closing up.
		/// </summary>
		internal bool ClosingUp
		{
			get { return this._flags[closingUp]; }
			set { this._flags[closingUp] = value; }
		}

		/// <summary>
		/// Gets or sets a value indicating whether the popup form is focusable.
		/// </summary>
		internal bool Focusable
		{
			get { return this._flags[focusable]; }

			set
			{
				if (value != Focusable)
				{
					this._flags[focusable] = value;

					// Re-create the form when the focusable property is changed.
					this.RecreateHandle();
				}
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether the popup form has a shadow.
		/// </summary>
		internal bool HasShadow
		{
			get { return this._flags[hasShadow]; }
			set { this._flags[hasShadow] = value; }
		}

		/// <summary>
		/// Gets a value indicating whether the internal focus is moving to a different control.
		/// </summary>
		internal bool InternalFocusMovement
		{
			get { return this._flags[internalFocusMovement]; }
			set { this._flags[internalFocusMovement] = value; }
		}

		/// <summary>
		/// Gets or sets a value indicating whether the hot item is being changed internally.
		/// </summary>
		internal bool InternalHotChange
		{
			get { return this._flags[internalHotChange]; }
			set { this._flags[internalHotChange] = value; }
		}

		/// <summary>
		/// Gets or sets a value indicating whether the popup form is being resized internally.
		/// </summary>
		internal bool InternalResizing
		{
			get { return this._flags[internalResizing]; }
			set { this._flags[internalResizing] = value; }
		}

		/// <summary>
		/// Gets or sets a value indicating whether the popup form will not be canceled if Escape is pressed.
		/// </summary>
		internal bool NoCancelOnEscape
		{
			get { return this._flags[noCancelOnEscape]; }
			set { this._flags[noCancelOnEscape] = value; }
		}

		/// <summary>
		/// Gets or sets a value indicating whether the popup form will be hidden if an item is clicked.
		/// </summary>
		internal bool NoHideOnItemClick
		{
			get { return this._flags[noHideOnItemClick]; }
			set { this._flags[noHideOnItemClick] = value; }
		}

		/// <summary>
		/// Determines if the popup form should post any changes when Enter is pressed.
		/// </summary>
		internal bool NoPostOnEnter
		{
			get { return this._flags[noPostOnEnter]; }
			set { this._flags[noPostOnEnter] = value; }
		}

		/// <summary>
		/// Determines if the popup form should have a border.
		/// </summary>
		internal bool PlainBorders
		{
			get { return this._flags[plainBorders]; }
			set { this._flags[plainBorders] = value; }
		}

		/// <summary>
		/// Determines if the popup form should have rounded corners.
		/// </summary>
		internal bool RoundedCorners
		{
			get { return this._flags[roundedCorners]; }
			set { this._flags[roundedCorners] = value; }
		}

		#endregion

		#region Virtual Methods

		internal virtual void ApplyTheme()
		{
			C1InputPanel ip = _ownerDropDown.InputComponent.InputPanel;
			if (ip != null)
			{
				bool rtl = ip.Rtl;
				_xView.RightToLeft = rtl ? RightToLeft.Yes : RightToLeft.No;
				_xView.Element.RightToLeft = rtl;

				if (ip.CustomStyle)
				{
					XStyleSet ss = ip.XStyleSet;
					this.BackColor = InputUtil.MakeOpaque(ss.InputStyle.ColorSet[StyleColor.DropDownBackground]);
					_ownerDropDown.DropDownPane.ApplyStyleSet(ss);
				}
				else
				{
					InputTheme.StyleSet ss = ip.ThemeStyleSet;
					this.BackColor = ss.Theme.PopupBackColor;
					_ownerDropDown.DropDownPane.ApplyTheme(ss);
				}
			}
		}

		/// <summary>
		/// Allows subclasses of <see cref="BasePopupForm"/> to set a custom size for the form instead of the
		/// default calculation of the form size based on the drop down element that it is hosting. This method
		/// is called when the form becomes visible, before it is positioned.
		/// Implementors of this method are resposible to initialize the x, y, width and height fields with valid
		/// values for the positioning and size of the popup form.<br/>
		/// If this method returns false the default calculation is used.
		/// </summary>
		/// <param name="x">A reference to the X coordinate of the upper left corner of the location.</param>
		/// <param name="y">A reference to the Y coordinate of the upper left corner of the location.</param>
		/// <param name="width">A reference to the width of the rectangle.</param>
		/// <param name="height">A reference to the height of the rectangle.</param>
		/// <param name="ownerBounds">The bounds of the <see cref="XInputElement"/>, screen coordinates.</param>
		/// <returns>True if the implementor has setted all values.</returns>
		protected virtual bool PreparePopupLocation(ref int x, ref int y, ref int width, ref int height, Rectangle ownerBounds)
		{
			return false;
		}

		/// <summary>
		/// Gets a value representing the background of the popup.
		/// </summary>
		protected virtual Image PopupBackground
		{
			get
			{
				return null;
			}
		}

		/// <summary>
		/// Allows subclasses of <see cref="BasePopupForm"/> to modify the location/bounds prepared
		/// by default when <see cref="PreparePopupLocation"/> returns false.
		/// </summary>
		/// <param name="x">A reference to the X coordinate of the upper left corner of the location.</param>
		/// <param name="y">A reference to the Y coordinate of the upper left corner of the location.</param>
		/// <param name="width">A reference to the width of the rectangle.</param>
		/// <param name="height">A reference to the height of the rectangle.</param>
		/// <param name="ownerBounds">The bounds of the <see cref="XInputElement"/>, screen coordinates.</param>
		protected virtual void UpdatePopupLocation(ref int x, ref int y, ref int width, ref int height, Rectangle ownerBounds)
		{
			// The plain border or background image takes a 2-pixel margin on every side. For
			// example, a 100x50 pane becomes a 104x54 form.
			if (PlainBorders || PopupBackground != null)
			{
				width += 4;
				height += 4;
			}

			// get working area of the monitor
			Rectangle wa = Screen.FromControl(GetHostControl()).WorkingArea;
			bool stick = _ownerDropDown.StickPopupToSideBorder;

			// determine best x location
			if (!_ownerDropDown.Rtl)
			{
				// Side mode places the popup just right of the owner. If that overflows, it tries
				// the left side. If neither fits, it is pinned to the right screen edge.
				if (stick)
				{
					x = ownerBounds.Right + 1;
					if (x + width > wa.Right)
					{
						// screen can't cover entire popup; left alignment, keep inside wa
						x = ownerBounds.Left - width - 1;
						if (x < wa.Left)
							x = wa.Right - width;
					}
				}
				else
				{
					// keep same little change
					if (width >= ownerBounds.Width)
						x = ownerBounds.X;
					else
						x = ownerBounds.Right - width;
				}
			}
			else
			{
				if (stick)
				{
					x = ownerBounds.Left - width - 1;
					if (x < wa.Left)
					{
						// screen can't cover entire popup; right alignment, keep inside wa
						x = ownerBounds.Right + 1;
						if (x + width > wa.Right)
							x = wa.Left;
					}
				}
				else
				{
					// keep same little change
					if (width >= ownerBounds.Width)
						x = ownerBounds.Right - width;
					else
						x = ownerBounds.X;
				}
			}

			// determine best y location
			if (stick)
			{
				y = ownerBounds.Top;
				if (y + height > wa.Bottom)
					y = wa.Bottom - height;
				if (y < wa.Top)
					y = wa.Top;
			}
			else
			{
				if (x + width > wa.Right)
					x = wa.Right - width;
				if (x < wa.Left)
					x = wa.Left;

				// The popup drops below the owner and flips above if it overflows the bottom. If
				// neither fits, it is pinned to the bottom edge.
				y = ownerBounds.Bottom;
				if (y + height > wa.Bottom)
				{
					// screen can't cover entire popup; top alignment, keep inside wa
					y = ownerBounds.Top - height;
					if (y < wa.Top)
						y = wa.Bottom - height;
				}
			}
		}

		#endregion

		#region Private Eventhandling

		#region ** XView_SizeChanged

		private void XView_SizeChanged(object sender, System.EventArgs e)
		{
			// InternalResizing stops SetBounds here from re-entering through the XView resize.
			// OnVisibleChanged sets it during its own layout for the same reason.
			if (!InternalResizing)
			{
				InternalResizing = true;
				int x = this.Bounds.X, y = this.Bounds.Y;
				int width = _xView.Width, height = _xView.Height;

				if (PlainBorders || PopupBackground != null)
				{
					width += 4;
					height += 4;
				}

				Rectangle wa = Screen.FromControl(GetHostControl()).WorkingArea;
				// The form only moves to follow a growing pane and never becomes larger than the
				// working area.
				if (x + width > wa.Right)
				{
					x = wa.Right - width;
					if (x < wa.Left)
						x = wa.Left;
				}
				if (y + height > wa.Bottom)
				{
					y = wa.Bottom - height;
					if (y < wa.Top)
						y = wa.Top;
				}

				this.SetBounds(x, y, width, height);
				CutOffCorners();
				InternalResizing = false;
			}
		}

		protected virtual System.Windows.Forms.Control GetHostControl()
		{
			return _ownerDropDown.HostControl;
		}

		#endregion

		#region ** event forwarding to the owner drop down

		protected virtual void OnDroppedDown()
		{
			_ownerDropDown.OnDroppedDown();
		}

		protected virtual void OnPostChanges(Element clickedElement)
		{
			_ownerDropDown.OnPostChanges(clickedElement);
		}

		protected virtual void OnCancelChanges()
		{
			_ownerDropDown.OnCancelChanges();
		}

		protected virtual void OnCloseUp()
		{
			_ownerDropDown.OnCloseUp();
		}

		#endregion

		#endregion

		#region Overrides used for proper Drop Down handling

		#region ** CreateParams

		/// <summary>
		/// This member overrides <see cref="Control.CreateParams"/>.
		/// </summary>
		protected override CreateParams CreateParams
		{
			[SecurityPermission(SecurityAction.LinkDemand, Flags=SecurityPermissionFlag.UnmanagedCode)]
			get
			{
				CreateParams cp = base.CreateParams;

				// Following improves drawing performance if the platform supports it
				cp.ClassStyle |= unchecked ((int) 0x00000800);		// CS_SAVEBITS

				// Following enables the shadow on the border of the form
				if (InputUtil.IsWinXPOrBetter && this.HasShadow)
					cp.ClassStyle |= unchecked ((int) 0x00020000);	// CS_DROPSHADOW
				
				cp.Style |= unchecked ((int) 0x04000000);			// WS_CLIPSIBLINGS
				
				if (!this.Focusable)
				{
					// A non-focusable popup is first created as a WS_CHILD with WS_EX_NOACTIVATE
					// so that clicks never activate it. CreateHandle then reparents it to the
					// desktop.
					cp.Style |= unchecked ((int) 0x42000000);		// WS_CHILD | WS_CLIPCHILDREN
					cp.ExStyle |= unchecked ((int) 0x08000000);		// WS_EX_NOACTIVATE
				}

				cp.ExStyle |= unchecked ((int) 0x00000080);			// WS_EX_TOOLWINDOW
				return cp;
			}
		}

		#endregion

		/// <summary>
		/// This member overrides <see cref="Control.CreateHandle"/>.
		/// </summary>
		protected override void CreateHandle()
		{
			base.CreateHandle(); 

			// Otherwise the window style comes out WS_CHILD
			NativeMethods.SetParent(this.Handle, IntPtr.Zero); 
			if (this.Focusable)
			{
				// http://support.microsoft.com/default.aspx?scid=kb;en-us;Q244677
				Message m = Message.Create(this.Handle, NativeMethods.WM_SETFOCUS, IntPtr.Zero, IntPtr.Zero);
				DefWndProc(ref m);
			}
			else
				Parent = null;
		}

		#region ** OnPaint

		/// <summary>
		/// This member overrides <see cref="Control.OnPaint"/>.
		/// </summary>
		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);

			if (PlainBorders)
			{
				InputStyle style = this.OwnerDropDown.InputStyle;
				e.Graphics.Clear(InputUtil.MakeOpaque(style.ColorSet[StyleColor.DropDownBackground]));
				Pen border = new Pen(style.ColorSet[StyleColor.DropDownBorder]);
				e.Graphics.DrawRectangle(border, 0, 0, this.Width - 1, this.Height - 1);
				border.Dispose();
			}
			else
			{
				Image bg = this.PopupBackground;
				if (bg != null)
					InputUtil.TileStretchImage(e.Graphics, bg, 0, 0, this.Width, this.Height);
			}
		}

		#endregion

		#region ** OnVisibleChanged

		/// <summary>
		/// This member overrides <see cref="Control.OnVisibleChanged"/>.
		/// </summary>
		protected override void OnVisibleChanged(EventArgs e)
		{
			if (this.IsDisposed)
				return;

			base.OnVisibleChanged(e);

			if (!this.Visible)
			{
				OnCloseUp();
			}
			else
			{
				// Assumes the host control is an XView. The owner's content element bounds are
				// converted to screen coordinates for placement.
				XView ov = this.GetHostControl() as XView;
				Rectangle ownerBounds = ov.GetBounds(_ownerDropDown.ContentElement);
				ownerBounds = ov.RectangleToScreen(ownerBounds);

				int left = 0, top = 0;
				int width = 0, height = 0;

				this.InternalResizing = true;

				// The default size comes from laying out the pane. A subclass that returns true
				// supplies all four values itself and skips that layout and UpdatePopupLocation.
				if (!PreparePopupLocation(ref left, ref top, ref width, ref height, ownerBounds))
				{
					Element element = _xView.Element;
					using (Graphics g = _xView.CreateGraphics())
						element.Layout(g);
					width = element.Width;
					height = element.Height;
					UpdatePopupLocation(ref left, ref top, ref width, ref height, ownerBounds);
				}

				this.SetBounds(left, top, width, height);
				if (PlainBorders || PopupBackground != null)
					_xView.SetBounds(2, 2, width - 4, height - 4);
				else
					_xView.SetBounds(0, 0, width, height);
				CutOffCorners();

				this.InternalResizing = false;

				// force hover for items under mouse
				_xView.CheckHover();

				// OnDroppedDown is not raised if CheckHover or layout disposed the form.
				if (!this.IsDisposed)
					OnDroppedDown();
			}
		}

		#endregion

		#region ** WndProc

		/// <summary>
		/// This member overrides <see cref="Control.WndProc"/>.
		/// </summary>
		[SecurityPermission(SecurityAction.LinkDemand, Flags=SecurityPermissionFlag.UnmanagedCode)]
		protected override void WndProc(ref Message m)
		{
			switch (m.Msg)
			{
				// A system cancel-mode request, such as another window capturing the mouse, closes
				// the whole popup chain.
				case 0x001F:	// WM_CANCELMODE
					CloseAllPopups();
					break;
				case NativeMethods.WM_SYSCOMMAND:
					// Prevent the popup from being closed by the system or showing a system menu.
					//
					int wParamAsInt = m.WParam.ToInt32();
					if (wParamAsInt == 0xF060 || wParamAsInt == 0xF100)	// SC_CLOSE, SC_KEYMENU
					{
						// Alt+F4 on a popup is forwarded to the main form, so the application
						// closes instead of the popup. SC_KEYMENU is swallowed so no system menu
						// appears.
						if (wParamAsInt == 0xF060)
						{
							// W've used the main form for this, when pressing Alt+F4
							// on the popup, the main form has to respond to this
							// message instead of the popup.
							// 
							Form mf = this.GetMainForm();
							if (mf != null)
								NativeMethods.SendMessage(mf.Handle, m.Msg, m.WParam, IntPtr.Zero);
						}
						m.Result = IntPtr.Zero;
						return;
					}
					break;
			}

			base.WndProc(ref m);

			// Prevent Close with Cancel handling when WM_NCxxx messages comes (mouse drags while visible)
			switch (m.Msg)
			{
				// These results are forced after default processing, so clicks never activate the
				// popup and the non-client area acts as client. This stops border drags.
				case NativeMethods.WM_MOUSEACTIVATE:
					m.Result = (IntPtr)NativeMethods.MA_NOACTIVATE;
					break;
				case NativeMethods.WM_NCHITTEST:
					m.Result = (IntPtr)NativeMethods.HTCLIENT;
					break;
			}
		}

		#endregion

		/// <summary>
		/// This member overrides <see cref="Form.OnDeactivate"/>.
		/// </summary>
		protected override void OnDeactivate(EventArgs e)
		{
			base.OnDeactivate(e);
			// Closing is skipped while a close is already running. Activation moving to another
			// popup or to the main form keeps the chain open.
			if (!this.ClosingUp)
			{
				Form af = Form.ActiveForm;
				Form mf = this.GetMainForm();
				if ((af as BasePopupForm == null) && (af != mf))
					// May someone uses SetActiveWindow directly on the popup... 
					CloseAllPopups();
			}
		}

		#region ** OnKeyPress

		/// <summary>
		/// This member overrides <see cref="Control.OnKeyPress"/>.
		/// </summary>
		protected override void OnKeyPress(KeyPressEventArgs e)
		{
			base.OnKeyPress(e);

			if (!e.Handled)
			{
				// Enter commits the choice through ItemClicked, which also closes parents, unless
				// NoPostOnEnter is set. Escape cancels only this popup.
				if (e.KeyChar == (char) 13 && !NoPostOnEnter)
				{
					e.Handled = true;
					this.ItemClicked(null, true, false);
				}
				if (e.KeyChar == (char) 27 && !NoCancelOnEscape)
				{
					e.Handled = true;
					this.ClosePopup(false);
				}
			}
		}

		#endregion

		#endregion

		#region Public Interface

		/// <summary>
		/// Opens the popup.
		/// </summary>
		internal void OpenPopup()
		{
			// The popup can be disposed by earlier close handling, for example when a previous
			// popup destroys its form.
			if (this.IsDisposed)
				return;

			// Opening a popup closes any other open chain that this one does not nest in. A parent
			// popup gives up the filter because only the topmost popup holds it.
			Form p = this.GetParentForm();
			if (_topForm != null && _topForm != p)
				_topForm.CloseAllPopups(p);

			BasePopupForm bp = p as BasePopupForm;
			if (bp != null)
			{
				bp._childForm = this;
				if (bp == _topForm)
					bp.RemovePreFilter();
			}

			this.DialogResult = DialogResult.None;

			// Setting Visible runs OnVisibleChanged, which sizes and positions the form. Its
			// callbacks may dispose the form, so that is checked again afterwards.
			this.Visible = true;

			if (!this.IsDisposed)
			{
				FinishPopup();
				this.TopMost = true;
			}
		}

		/// <summary>
		/// Closes the popup and posts the changes,
		/// based on the <see cref="AlwaysPostChanges"/> property.
		/// </summary>
		internal void ClosePopup()
		{
			ClosePopup(this.AlwaysPostChanges);
		}

		/// <summary>
		/// Closes the popup and optionally posts the changes.
		/// </summary>
		/// <param name="doPost"></param>
		internal void ClosePopup(bool doPost)
		{
			_ownerDropDown.ClosingUp = true;

			Form parent = this.GetParentForm();
			BasePopupForm bpParent = parent as BasePopupForm;

			BasePopupForm nonFocusParent = null;
			// Focus goes back to the parent before this popup hides, so hiding does not activate
			// some unrelated window. A non-focusable parent instead gets its focus-movement flag
			// set while this popup hides.
			if (parent != null && parent.CanFocus)
			{
				if (bpParent == null || bpParent.Focusable)
				{
					parent.Focus();
				}
			}

			if (bpParent != null && !bpParent.Focusable)
				nonFocusParent = bpParent;

			// Values used by C1InputPanel
			this.ClosePopup(null, doPost, nonFocusParent);

			// A surviving parent popup takes back the message filter and focus. Without a parent,
			// the main form gets focus and its caption is redrawn.
			if (bpParent != null)
			{
				bpParent._childForm = null;
				bpParent.FinishPopup();
			}
			else
				CleanPopupDesktopStuff(true);

			_ownerDropDown.ClosingUp = false;
		}

		/// <summary>
		/// Returns true when the handle belongs to this popup, to another popup or the main form
		/// (which may close part of the chain), or to no managed control (which closes the chain).
		/// Returns false for other managed forms and for a zero handle.
		/// </summary>
		private bool CheckActiveForm(IntPtr activeForm)
		{
			bool foundForm = false;

			if (activeForm != IntPtr.Zero)
			{
				Control activeControl = Control.FromChildHandle(activeForm);
				if (activeControl != null)
				{
					Form form = activeControl.FindForm();
					if (form == this)
						foundForm = true;
					else if ((form is BasePopupForm) || (form == this.GetMainForm()))
					{
						// If the newly activated control is not the drop-down's own focusable
						// control in the focusable form, every popup above that form is closed so
						// the form can take focus.
						if (form != this.GetFocusableForm() || activeControl != _ownerDropDown.GetFocusableControl())
							// Let the parent get the focus (goes to the focusable parent)
							CloseAllPopups(form);
						foundForm = true;
					}
				}
				else
				{
					CloseAllPopups();
					foundForm = true;
				}
			}

			return foundForm;
		}

		/// <summary>
		/// Closes the popup without SetActiveWindow to any other window.
		/// </summary>
		internal void ClosePopupWithoutActivation()
		{
			_ownerDropDown.ClosingUp = true;

			// Values used by C1InputPanel
			this.ClosePopup(null, this.AlwaysPostChanges, null);

			_ownerDropDown.ClosingUp = false;
		}

		/// <summary>
		/// Closes the popup and all possible parent popups without
		/// SetActiveWindow to any other window.
		/// </summary>
		internal void CloseAllPopups()
		{
			BasePopupForm f = this;

			do
			{
				// Values used by C1InputPanel
				f.ClosePopup(null, f.AlwaysPostChanges, null);

				f = f.GetParentForm() as BasePopupForm;
				if (f == null)
					break;

				f._childForm = null;
			} while (true);
		}

		/// <summary>
		/// Focus goes to the main form first, with focus tracking suppressed, so the deactivation
		/// this causes is not taken as an outside click. The loop then closes popups upward until
		/// it reaches `parent` or one of `parent`'s own popup ancestors, and those are kept open.
		/// </summary>
		private void CloseAllPopups(Form parent)
		{
			Form mf = this.GetMainForm();
			if (mf != null && mf.CanFocus && !mf.ContainsFocus)
			{
				this.BeginInternalFocusMovement();
				mf.Focus();
				this.EndInternalFocusMovement();
			}

			BasePopupForm f = this;
			bool stop;
			do
			{
				// values used by C1InputPanel
				f.ClosePopup(null, f.AlwaysPostChanges, null);

				f = f.GetParentForm() as BasePopupForm;

				if (f != null)
				{
					f._childForm = null;
					stop = false;
					for (BasePopupForm p = parent as BasePopupForm; p != null; p = p.GetParentForm() as BasePopupForm)
                    {
                        if (f == p)
						{
							stop = true;
							break;
						}
                    }
				}
				else
					stop = true;
			} while (!stop);

			// With a null parent nothing is restored. Callers that pass null handle focus and the
			// caption themselves.
			if (parent != null)
			{
				if (f == null)
					CleanPopupDesktopStuff(true);
				else
					f.FinishPopup();
			}
		}

		#endregion

		#region Closing logic

		private void ClosePopup(Element clickedElement, bool doPost, BasePopupForm nonFocusParent)
		{
			// ClosingUp guards against re-entry. Hiding the form raises OnVisibleChanged and
			// deactivation, which can call back into the close logic.
			if (this.ClosingUp)
				// Already in closing process, prevent infinite recursion
				return;
			this.ClosingUp = true;

			// Nested popups close first and always use their own AlwaysPostChanges setting. The
			// doPost passed here is never used for them.
			if (_childForm != null)
			{
				// Values used by C1InputPanel
				_childForm.ClosePopup(null, _childForm.AlwaysPostChanges, null);
				_childForm = null;
			}

			// Only the top form holds the message filter, so the filter must be removed before
			// hiding. Otherwise PreFilterMessage keeps running against a closing form.
			if (_topForm == this)
				RemovePreFilter();

			// Hiding while a non-focusable parent has its InternalFocusMovement flag set lets that
			// parent ignore the focus change that hiding causes.
			if (nonFocusParent == null)
				this.Visible = false;
			else
			{
				nonFocusParent.BeginInternalFocusMovement();
				this.Visible = false;
				nonFocusParent.EndInternalFocusMovement();
			}

			if (doPost)
				OnPostChanges(clickedElement);
			else
				OnCancelChanges();

			// The popup form is destroyed only if the drop-down did not reopen during the post or
			// cancel callbacks. Clearing Element first detaches the drop-down pane from this view.
			if (!_ownerDropDown.IsDroppedDown)
			{
				_xView.Element = null;
				_ownerDropDown.DestroyPopupForm();
			}

			ClosingUp = false;
		}

		/// <summary>
		/// With no clicked element the changes are posted only when AlwaysPostChanges is set.
		/// </summary>
		internal void ItemClicked(Element clickedElement)
		{
			ItemClicked(clickedElement, clickedElement != null || this.AlwaysPostChanges, false);
		}

		/// <summary>
		/// Closes this popup and then walks up the parents. Only the first popup posts with doPost
		/// and the clicked element. Each parent gets the previous popup's AlwaysPostChanges value
		/// and a null element. The walk stops at the first parent with NoHideOnItemClick, which
		/// keeps the filter and focus.
		/// </summary>
		internal void ItemClicked(Element clickedElement, bool doPost, bool forceToCloseThis)
		{
			if (!forceToCloseThis && this.NoHideOnItemClick)
				return;

			Form mf = this.GetMainForm();
			if (mf != null && mf.CanFocus && !mf.ContainsFocus)
			{
				this.BeginInternalFocusMovement();
				mf.Focus();
				this.EndInternalFocusMovement();
			}

			BasePopupForm f = this;
			do
			{
				f.ClosePopup(clickedElement, doPost, null);
				// When the parent is about to be closed, set false
				doPost = f.AlwaysPostChanges;
				clickedElement = null;
				f = f.GetParentForm() as BasePopupForm;
				if (f == null)
					break;

				f._childForm = null;
			} while (!f.NoHideOnItemClick);

            // When the chain runs out, the main form is given back its focus and active caption.
            // Otherwise the surviving popup becomes the filter owner again.
            if (f == null)
                CleanPopupDesktopStuff(true);
            else
                f.FinishPopup();
		}

		#endregion

		#region Utils
		
		/// <summary>
		/// The region is rebuilt only when the size changes, because creating a region on every
		/// resize call is wasteful. UpdateBounds refreshes Width and Height from the window first.
		/// </summary>
		internal void CutOffCorners()
		{
			this.UpdateBounds();
			if (this.RoundedCorners)
			{
				int width = this.Width, height = this.Height;
				if (width != _cachedWidth || height != _cachedHeight)
				{
					_cachedWidth = width;
					_cachedHeight = height;
					this.Region = InputUtil.CreatePopupRegion(width, height);
				}
			}
		}

		/// <summary>
		/// Sets InternalFocusMovement on this popup and on every popup parent. Popups that already
		/// had the flag are recorded so EndInternalFocusMovement leaves them set. This lets the
		/// calls nest.
		/// </summary>
		private void BeginInternalFocusMovement()
		{
			_movingInternalFocus = new ArrayList();
			BasePopupForm f = this;
			do
			{
				if (f.InternalFocusMovement)
					_movingInternalFocus.Add(f);
				else
					f.InternalFocusMovement = true;

				f = f.GetParentForm() as BasePopupForm;
			} while (f != null);
		}

		/// <summary>
		/// Must be paired with BeginInternalFocusMovement on the same form, because
		/// _movingInternalFocus is used here and then cleared.
		/// </summary>
		private void EndInternalFocusMovement()
		{
			BasePopupForm f = this;
			do
			{
				if (!_movingInternalFocus.Contains(f) && !f.IsDisposed)
					f.InternalFocusMovement = false;

				f = f.GetParentForm() as BasePopupForm;
			} while (f != null);

			_movingInternalFocus = null;
		}

		/// <summary>
		/// Makes this form the filter owner and topmost. Non-focusable popups leave keyboard focus
		/// with the main form.
		/// </summary>
		private void FinishPopup()
		{
			AddPreFilter();
			this.BringToFront();

			// Keep the main form's caption drawn as active
			CleanPopupDesktopStuff(false);

			if (this.Focusable && this._xView.CanFocus && !this._xView.ContainsFocus)
			{
				this.BeginInternalFocusMovement();
				this._xView.Focus();
				this.EndInternalFocusMovement();
			}
		}

		private void CleanPopupDesktopStuff(bool focusMainForm)
		{
			Form mf = this.GetMainForm();
			if (mf != null)
			{
				// WM_NCACTIVATE with wParam 1 draws the main form's caption as active while a
				// popup actually holds activation.
				if (Form.ActiveForm != mf)
					NativeMethods.SendMessage(mf.Handle, NativeMethods.WM_NCACTIVATE, (IntPtr)1, IntPtr.Zero);
				if (focusMainForm && mf.CanFocus && !mf.ContainsFocus)
				{
					this.BeginInternalFocusMovement();
					mf.Focus();
					this.EndInternalFocusMovement();
				}
				// Forms that use transparency are invalidated, presumably so they repaint after
				// the popup is gone.
				if (mf.AllowTransparency)
					mf.Invalidate();
			}
		}

		/// <summary>
		/// Returns the form related to the top popup drop down.
		/// </summary>
		/// <returns>The form related to the outermost popup drop down.</returns>
		internal Form GetMainForm()
		{
			// search top popup down
			Form mf = this.GetParentForm();
			while (mf is BasePopupForm)
				mf = ((BasePopupForm)mf).GetParentForm();
			return mf;
		}

		/// <summary>
		/// Returns the nearest form in the chain that can take focus: a focusable popup or the
		/// non-popup host form. Returns null when a host is missing.
		/// </summary>
		internal Form GetFocusableForm()
		{
			Form f = this;
			do
			{
				BasePopupForm bpf = f as BasePopupForm;
				if (bpf == null || bpf.Focusable)
					return f;

				f = bpf.GetParentForm();
			} while (f != null);
			return null;
		}

		/// <summary>
		/// Returns the form that contains the host control of the owner drop down.
		/// </summary>
		/// <returns>The form related to the host control.</returns>
		internal Form GetParentForm()
		{
			Control c = this.GetHostControl();
			if (c == null)
				return null;
			return c.FindForm();
		}

		private void AddPreFilter()
		{
			Application.AddMessageFilter(this);
			_topForm = this;
		}

		private void RemovePreFilter()
		{
			Application.RemoveMessageFilter(this);
			_topForm = null;
		}

		[SecurityPermission(SecurityAction.InheritanceDemand, Unrestricted=true)]
		public bool PreFilterMessage(ref Message m)
		{
			// Once the form is disposed the filter does nothing. This covers the window between
			// disposal and removal of the filter.
			if (this.IsDisposed)
				return false;

			bool outsideForm = false;
			// WM_PAINT is used as a frequent checkpoint. If focus has left the focusable form of
			// the chain, CheckActiveForm decides whether the popups must close.
			if (m.Msg == 0x000F)	// WM_PAINT
			{
				Form pf = this.GetFocusableForm();	// Returns the main form in case of showing menus...
				IntPtr focus = NativeMethods.GetFocus();
				if (pf == null || (!NativeMethods.IsChild(pf.Handle, focus)))
					CheckActiveForm(focus);
			}
			else if (m.Msg == NativeMethods.WM_LBUTTONDOWN || m.Msg == 0x0203 /* WM_LBUTTONDBLCLK */ ||
				m.Msg == NativeMethods.WM_RBUTTONDOWN || m.Msg == NativeMethods.WM_NCLBUTTONDOWN ||
				m.Msg == 0x00A3 /* WM_NCLBUTTONDBLCLK */)
			{
				outsideForm = CheckActiveForm(m.HWnd);
				if (!outsideForm)
				{
					// A click outside this popup chain still leaves the popups open when it lands
					// in a top-most tool window. Any other root window closes the whole chain and
					// counts as an outside click.
					IntPtr ancestor = NativeMethods.GetAncestor(m.HWnd, NativeMethods.GA_ROOT);
					int extendedStyle = NativeMethods.GetWindowLong(ancestor, NativeMethods.GWL_EXSTYLE);
					if ((extendedStyle & NativeMethods.WS_EX_TOOLWINDOW) != NativeMethods.WS_EX_TOOLWINDOW ||
						(extendedStyle & 0x00000008) != 0x00000008)	// WS_EX_TOPMOST
					{
						CloseAllPopups();
						outsideForm = true;
					}
				}
			}

			// DialogResult set by a subclass is applied here, on the next filtered message that is
			// not an outside click. OK or Yes commits the choice, any other value cancels, and the
			// popup is always closed, even with NoHideOnItemClick.
			if (!outsideForm && DialogResult != DialogResult.None)
				this.ItemClicked(null, DialogResult == DialogResult.OK ||
					DialogResult == DialogResult.Yes, true);

			// Always returns false, so every message is still delivered. The filter only watches
			// messages and never consumes them.
			return false;
		}

		#endregion
	}
}
