/*
 * Hosts a WinForms MaskedTextBox inside an input-panel element and relays its events to the owning
 * component. Edits are tracked through the TextChanged flag and the saved _oldText: Return
 * validates and commits, Escape restores the saved text, and panel validation commits any pending
 * edit. SetTextInternal sets text without marking it as a user edit. Theming builds an outer
 * top-aligned style and an inner style whose horizontal alignment follows TextAlign, while the hot
 * or focused state switches the box background between the theme's normal and hot variants. Focus
 * gained by keyboard selects all text; focus gained by a mouse click selects all on the
 * left-button mouse-up instead.
 */
namespace C1.Win.C1InputPanel
{
	using System;
	using System.ComponentModel;
	using System.Windows.Forms;
	using C1.Framework;

	internal class XInputMaskedTextBox : XInputElement
	{
		#region Initialization

		internal XInputMaskedTextBox(InputMaskedTextBox inputMaskedTextBox)
			: base(inputMaskedTextBox)
		{
		}

		protected override void Initialize()
		{
			base.Initialize();
			// The element owns the MaskedTextBox, so it must exist before any handlers are
			// attached below.
			this._maskedTextBoxElement = new InputMaskedTextBoxElement(this);
			this.Children.Add(this._maskedTextBoxElement);

			MaskedTextBox mtb = this._maskedTextBoxElement.MaskedTextBox;
			mtb.MaskChanged += new EventHandler(this.OnMaskedTextBoxMaskChanged);
			mtb.IsOverwriteModeChanged += new EventHandler(this.OnMaskedTextBoxIsOverwriteModeChanged);
			mtb.MaskInputRejected += new MaskInputRejectedEventHandler(this.OnMaskInputRejected);
			mtb.TypeValidationCompleted += new TypeValidationEventHandler(this.OnTypeValidationCompleted);
			mtb.Click += new EventHandler(this.OnMaskedTextBoxClick);
			mtb.DoubleClick += new EventHandler(this.OnMaskedTextBoxDoubleClick);
			mtb.TextChanged += new EventHandler(this.OnMaskedTextBoxTextChanged);
			mtb.GotFocus += new EventHandler(this.OnMaskedTextBoxGotFocus);
			mtb.LostFocus += new EventHandler(this.OnMaskedTextBoxLostFocus);
			mtb.KeyDown += new KeyEventHandler(this.OnMaskedTextBoxKeyDown);
			mtb.KeyUp += new KeyEventHandler(this.OnMaskedTextBoxKeyUp);
			mtb.KeyPress += new KeyPressEventHandler(this.OnMaskedTextBoxKeyPress);
			mtb.MouseDown += new MouseEventHandler(this.OnMaskedTextBoxMouseDown);
			mtb.MouseMove += new MouseEventHandler(this.OnMaskedTextBoxMouseMove);
			mtb.MouseUp += new MouseEventHandler(this.OnMaskedTextBoxMouseUp);
		}
		#endregion	// Initialization
		
		#region ElementBase Members

		protected override System.Windows.Forms.Control HostedControl
		{
			// The real control is returned so the base element can host it.
			get { return this._maskedTextBoxElement.MaskedTextBox; }
		}

		private HorizontalAlignment _textAlign;
		internal HorizontalAlignment TextAlign
		{
			get { return this._textAlign; }
			set 
			{
				if (this._textAlign != value)
				{
					this._textAlign = value;
					// Reapplying the theme carries the new alignment into ApplyStyleSet or
					// ApplyTheme.
					this.ReapplyTheme();
				}
			}
		}

		internal MaskedTextBox MaskedTextBoxControl
		{
			get { return this._maskedTextBoxElement.MaskedTextBox; }
		}
		#endregion	// ElementBase Members

		#region Input Interface
		private InputMaskedTextBoxElement _maskedTextBoxElement;
		/// <summary>
		/// _oldText holds the last committed or externally set text; CancelChange restores it.
		/// </summary>
		private string _oldText;

		internal bool ReadOnly
		{
			get
			{
				return this._maskedTextBoxElement.ReadOnly;
			}
			set
			{
				this._maskedTextBoxElement.ReadOnly = value;
			}
		}
		#endregion	// Input Interface

		#region I/O

		internal override int ElementHeight
		{
			get 
			{ 
				// A result of -1 reports that the element sizes itself rather than having a fixed
				// height.
				return this._maskedTextBoxElement.AutoHeight ? -1 : _maskedTextBoxElement.Height; 
			}
			set 
			{ 
				_maskedTextBoxElement.Height = value; 
			}
		}

		internal override int ElementWidth
		{
			get 
			{ 
				return this._maskedTextBoxElement.AutoWidth ? -1 : _maskedTextBoxElement.Width; 
			}
			set 
			{ 
				_maskedTextBoxElement.Width = value; 
			}
		}

		#endregion

		#region Input Element Interface

		internal override Element ContentElement
		{
			get { return this._maskedTextBoxElement; }
		}
		#endregion	// Input Element Interface

		#region Style Sheets

		#region Theme

		protected override bool UpdateStyle(DynamicStyle ds, Element te)
		{
			StyleColorSet ss = ((XStyleSet)ds.Owner).InputStyle.ColorSet;
			string name = ds.Name;
			switch (name)
			{
				case "TextBoxElement":
					// Always re-apply border
					ds.Border = new Thickness(1, 1, 1, 1);
					
					// Disabled boxes use the theme's disabled colours; enabled boxes get the hot
					// border while focused or hovered.
					if (!this.IsEnabled)
					{
						ds.BackBrushProvider = ss.GetBrushProvider(StyleColor.BoxDisabledBackground);
						ds.ForeColor = ss[StyleColor.BoxDisabledText];
						ds.BorderBrush = ss.GetBrush(StyleColor.BoxDisabledBorder);
					}
					else
					{
						ds.BackBrushProvider = ss.GetBrushProvider(StyleColor.BoxBackground);
						ds.ForeColor = this.InputComponent.Style.GetForeColor(ss[StyleColor.BoxText]);
						ds.BorderBrush = ss.GetBrush(this.HasFocus || this.IsHot ? StyleColor.BoxHotBorder : StyleColor.BoxBorder);
					}

					return true;
			}
			return false;
		}

		internal override void ApplyStyleSet(XStyleSet xss)
		{
			UpdateHW(); // Measure

			CustomStyle cs = this.InputComponent.Style;

			// Custom Feel
			this.Style = cs.GetElementStyle(this, xss[XCoreStyles.TopAlignedContents]);
			Style ts = cs.GetTextStyle(xss[XElementStyles.TextBoxElement], true);
			// Each of the three values maps to the matching Alignment; anything else leaves the
			// style's alignment unchanged.
			switch (this._textAlign)
			{
				case HorizontalAlignment.Left:
					ts.HorizontalAlignment = Alignment.Left;
					break;
				case HorizontalAlignment.Center:
					ts.HorizontalAlignment = Alignment.Center;
					break;
				case HorizontalAlignment.Right:
					ts.HorizontalAlignment = Alignment.Right;
					break;
			}
			this._maskedTextBoxElement.Style = ts;
		}

		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			UpdateHW();	// Measure

			// Update exterior
			CustomStyle cs = this.InputComponent.Style;
			this.Style = cs.CustomizeStyle(tss[CoreStyles.TopAlignedElement]);
			UpdatePadding();

			// Update interior
			
			CustomStyle interior = cs.Clone();
			// Alignment is changed on the clone rather than on cs, and text is held to the top.
			interior.VerticalAlign = InputContentAlignment.Near;
			switch (this._textAlign)
			{
				case HorizontalAlignment.Left:
					interior.HorizontalAlign = InputContentAlignment.Near;
					break;
				case HorizontalAlignment.Center:
					interior.HorizontalAlign = InputContentAlignment.Center;
					break;
				case HorizontalAlignment.Right:
					interior.HorizontalAlign = InputContentAlignment.Far;
					break;
			}
			this._maskedTextBoxElement.Style = interior.CustomizeStyle(tss[CoreStyles.TextBoxElement]);
		}
		#endregion	// Theme


		#region General

		internal override void OnHotChanged()
		{
			// With a custom style the background is not swapped; the element is only repainted.
			if (CustomStyle)
			{
				this.Invalidate();
				return;
			}

			Style ts = this._maskedTextBoxElement.Style;
			C1InputPanel c1inputPanel = this.InputComponent.InputPanel;
			if (c1inputPanel != null && ts != null)
			{
				// Background image and brush come from the theme's TextBoxElement style, using its
				// hot variant while hovered or focused.
				Style originalStyle = c1inputPanel.ThemeStyleSet[CoreStyles.TextBoxElement];
				if (this._maskedTextBoxElement.IsHot || this.HasFocus)
				{
					ts.BackImage = originalStyle.Hot.BackImage;
					ts.BackBrush = originalStyle.Hot.BackBrush;
				}
				else
				{
					ts.BackImage = originalStyle.BackImage;
					ts.BackBrush = originalStyle.BackBrush;
				}
				this.Invalidate();
			}
		}
		#endregion	// General

		#endregion	// Style Sheets

		#region Element

		#region Operations
		protected override void OnStateChanged(Element.ElementFlags oldFlags)
		{
			// Enabled equals the old Disabled bit only when the state flipped, for example
			// disabled before (true) and enabled now (true), so only enable or disable changes
			// trigger a repaint.
			if (this._maskedTextBoxElement != null && (this.Enabled == ((oldFlags & Element.ElementFlags.Disabled) == Element.ElementFlags.Disabled)))
			{
				this.Invalidate();
			}
		}

		public override void OnValidating(CancelEventArgs e)
		{
			// Ignore multiple validgins & validateds
			// ValidationFailed indicates that ChangeCanceled was called while state is still Validating
			this.Validated = true;

			// Base validation runs only for a pending edit, or to retry after an earlier failure.
			if (this.TextChanged || this.ValidationFailed)
			{
				this.ValidationFailed = false;
				base.OnValidating (e);
				if (e.Cancel)
				{
					// The failure is recorded so the next Validating runs again even without a new
					// edit.
					this.ValidationFailed = true;
					this.Validated = false;
					return;
				}

				if (this.TextChanged)
				{
					this.CommitChange();
				}
			}
		}

		public override bool IsInputKey(Keys keyData)
		{
			// With a pending edit, Return and Escape are treated as input keys so they reach
			// KeyDown, which commits or cancels.
			if (this.TextChanged)
			{
				if (keyData == Keys.Return || keyData == Keys.Escape)
				{
					return true;
				}
			}
			return base.IsInputKey (keyData);
		}

		public override void OnGotFocus(EventArgs e)
		{
			base.OnGotFocus(e);

			C1InputPanel hostControl = this.HostControl as C1InputPanel;
			// The component's GotFocus is not raised while the host panel has focus pending.
			if (hostControl == null || !hostControl.PendingFocus)
			{
				this.InputComponent.RaiseGotFocus();
			}
			// Keyboard focus is passed on to the hosted control itself.
			_maskedTextBoxElement.MaskedTextBox.Focus();
		}

		public override void OnLostFocus(EventArgs e)
		{
			this.InputComponent.RaiseLostFocus();
		}
		#endregion	// Operations
		#endregion

		#region InputMaskedTextBox

		#region Properties

		private InputMaskedTextBox InputMaskedTextBox
		{
			get { return (InputMaskedTextBox)this.InputComponent; }
		}

		#endregion

		#region Operations

		#region Change validation
		// Incapsulates MaskedTextBox.Validating and MaskedTextBox.Validated and the cancelling logic of C1InputPanel

		private void CommitChange()
		{
			// The flag is cleared and the committed text recorded before ChangeCommitted is
			// raised.
			this.TextChanged = false;
			this._oldText = this.MaskedTextBoxControl.Text;
			this.InputComponent.RaiseChangeCommitted();
		}

		private void CancelChange()
		{
			// Text is reassigned only when it differs from the saved text.
			if (this.MaskedTextBoxControl.Text != this._oldText)
			{
				this.InputComponent.Text = this._oldText;
			}
			this.TextChanged = false;
			this.InputComponent.RaiseChangeCanceled();
			this._maskedTextBoxElement.SelectAll();
		}

		private void ValidateAndMaybeCommit(bool commit)
		{
			this.Validated = true;
			// If a Validating handler cancels, Validated is reset and neither commit nor Validated
			// follows.
			CancelEventArgs ce = new CancelEventArgs(false);
			this.InputComponent.RaiseValidating(ce);
			if (ce.Cancel)
			{
				this.Validated = false;
				return;
			}

			if (commit)
			{
				this.CommitChange();
				// After a commit the whole text is selected.
				this._maskedTextBoxElement.SelectAll();
			}
			this.InputComponent.RaiseValidated(EventArgs.Empty);
		}

		internal void SetTextInternal(string text)
		{
			this._oldText = text;
			this.TextChanged = false;
			// InternalTextChange is set around the assignment so the text-changed handler does not
			// mark this as a user edit; TextChanged is still raised.
			this.InternalTextChange = true;
			this.MaskedTextBoxControl.Text = text;	// Always sets the text to the MaskedTextBox to make sure we'll have a valid text 
			this.InternalTextChange = false;
		}
		#endregion	// Change validation

		#region MaskedTextBox events

		private void OnMaskedTextBoxMaskChanged (object sender, EventArgs e)
		{
			this.InputMaskedTextBox.RaiseMaskChanged(e);
		}
		
		private void OnMaskedTextBoxIsOverwriteModeChanged (object sender, EventArgs e)
		{
			this.InputMaskedTextBox.RaiseIsOverwriteModeChanged(e);
		}

		private void OnMaskInputRejected(object sender, MaskInputRejectedEventArgs e)
		{
			this.InputMaskedTextBox.RaiseMaskInputRejected(e);
		}

		private void OnTypeValidationCompleted(object sender, TypeValidationEventArgs e)
		{
			this.InputMaskedTextBox.RaiseTypeValidationCompleted(e);
		}
	
		private void OnMaskedTextBoxClick (object sender, EventArgs e)
		{
			this.InputComponent.RaiseClick(true);
		}
		
		private void OnMaskedTextBoxDoubleClick (object sender, EventArgs e)
		{
			this.InputComponent.RaiseDoubleClick(true);
		}
		
		private void OnMaskedTextBoxTextChanged (object sender, EventArgs e)
		{
			if (!this.InternalTextChange)
			{
				// Only CommitChange, CancelChange and SetTextInternal clear this flag again.
				this.TextChanged = true;
			}
			this.InputComponent.RaiseTextChanged();
		}

		private void OnMaskedTextBoxKeyDown(object sender, KeyEventArgs e)
		{
			// Component KeyDown handlers run first; if they mark the key handled, Return and
			// Escape get no built-in handling.
			this.InputComponent.RaiseKeyDown(e);
			if (e.Handled)
			{
				return;
			}

			if (e.KeyData == Keys.Return)
			{
				e.Handled = true;
				// Return is always consumed, but validation and commit happen only when there is a
				// pending edit.
				if (this.TextChanged)
				{
					this.ValidateAndMaybeCommit(true);
				}
			}
			else if (e.KeyData == Keys.Escape)
			{
				e.Handled = true;
				if (this.TextChanged)
				{
					this.CancelChange();
					// After restoring the text, a previously failed validation is run again
					// without committing.
					if (this.ValidationFailed)
					{
						this.ValidateAndMaybeCommit(false);
					}
				}
			}
		}

		private void OnMaskedTextBoxKeyPress(object sender, KeyPressEventArgs e)
		{
			// First handle text normally, then input pabel elements (if not Handled.Return)
			this.InputComponent.RaiseKeyPress(e);
			if (e.Handled)
			{
				return;
			}
			int ch = (int)e.KeyChar;
			// 13 and 27 are the Return and Escape characters; they are marked handled so the
			// control does not process them as typed characters.
			if (ch == 13 || ch == 27)
			{
				e.Handled = true;
			}
		}

		private void OnMaskedTextBoxKeyUp(object sender, KeyEventArgs e)
		{
			this.InputComponent.RaiseKeyUp(e);
		}

		private void OnMaskedTextBoxGotFocus(object sender, EventArgs e)
		{
			// Stops when already inside a focus change, or when focus was sent to an element that
			// has not yet passed validation.
			if (this.InGotFocus || this.FocusNotValidatedElementIfNecessary())
			{
				return;
			}

			if (!this.HasFocus)
			{
				this.HasFocus = true;
				if (!this.TextChanged)
				{
					// The baseline is refreshed only when no edit is pending, so an uncommitted
					// edit can still be cancelled back to its original text.
					this._oldText = this.MaskedTextBoxControl.Text;
				}
				this.OnHotChanged();
			}

			// Focused through click into this control or any Tab key: select all
			// We could record the text before and after the click and see if it changed, but the
			// selected text indicates that there is no chance to click just in the text!
			if (InputUtil.IsMouseDownInControl(this._maskedTextBoxElement.MaskedTextBox))
			{
				// Select-all is deferred to OnMaskedTextBoxMouseUp, because the click would
				// otherwise place the caret and undo the selection.
				this.JustFocused = true;
			}
			else
			{
				this._maskedTextBoxElement.MaskedTextBox.SelectAll();
			}
		}

		private void OnMaskedTextBoxLostFocus(object sender, EventArgs e)
		{
			// Leaving the box clears the selection.
			this._maskedTextBoxElement.MaskedTextBox.Select(0, 0);
			if (this.HasFocus)
			{
				this.HasFocus = false;
				this.OnHotChanged();
			}
		}

		private void OnMaskedTextBoxMouseDown(object sender, MouseEventArgs e)
		{
			// Mouse events are re-raised on the panel, with the hosted control passed as the
			// source.
			base.RaisePanelMouseDown(e, this.MaskedTextBoxControl);
		}

		private void OnMaskedTextBoxMouseMove(object sender, MouseEventArgs e)
		{
			base.RaisePanelMouseMove(e, this.MaskedTextBoxControl);
		}

		private void OnMaskedTextBoxMouseUp(object sender, MouseEventArgs e)
		{
			base.RaisePanelMouseUp(e, this.MaskedTextBoxControl);
			// Only clicked into a statically unfocused control: select the entire text
			if (e.Button == MouseButtons.Left && this.JustFocused)
			{
				this._maskedTextBoxElement.MaskedTextBox.SelectAll();
			}
			// Reset after every mouse-up so later clicks place the caret normally.
			this.JustFocused = false;
		}
		#endregion
		#endregion // Inner operations

		#endregion // InputMaskedTextBox
	}
}
