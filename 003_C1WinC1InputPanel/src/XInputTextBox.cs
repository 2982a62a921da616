/*
 * Hosts a single-line WinForms TextBox as an element of the input panel and forwards its click,
 * key, focus, text and mouse events to the owning input component. Edits are tracked by the
 * TextChanged flag and the _lastText field: Enter commits them through RaiseValidated, Escape
 * reverts to _lastText through RaiseChangeCanceled, and OnValidating commits them when the panel
 * validates. ApplyStyleSet and ApplyTheme both map TextAlign onto the inner element's horizontal
 * alignment, and OnHotChanged swaps the theme's back image and brush as focus or hover change.
 * Initialize creates _textBoxElement, which most members then dereference.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace C1.Win.C1InputPanel
{
	internal class XInputTextBox : XInputElement
	{
		// elements
		InputTextBoxElement _textBoxElement;

		// properties

		HorizontalAlignment _textAlign = HorizontalAlignment.Left;
		/// <summary>
		/// Holds the text as of the last commit, SetTextInternal call, or focus gain with no
		/// pending edit; Escape restores the box to this value.
		/// </summary>
		string _lastText;

		internal XInputTextBox(InputTextBox inputTextBox)
			: base(inputTextBox)
		{
		}


		protected override void Initialize()
		{
			base.Initialize ();
			
			_textBoxElement = new InputTextBoxElement(this);
			this.Children.Add(_textBoxElement);
			
			TextBox tb = _textBoxElement.TextBox;

			// Caps user input at 250 characters.
			tb.MaxLength = 250;
			tb.AcceptsTab = false; // we don't want this
			tb.TabStop = false; // tabbing is handled inside the C1InputPanel
            tb.AcceptsReturn = false; // for text boxes Return (Enter) key accepts panel changes
			tb.Multiline = false; // we don't support multiline text boxes

			tb.Click += new EventHandler(TextBoxElement_Click);
			tb.DoubleClick += new EventHandler(TextBoxElement_DoubleClick);
			tb.TextChanged += new EventHandler(TextBox_TextChanged);
			tb.GotFocus += new EventHandler(TextBox_GotFocus);
			tb.LostFocus += new EventHandler(TextBox_LostFocus);
			tb.KeyDown += new KeyEventHandler(TextBox_KeyDown);
			tb.KeyUp += new KeyEventHandler(TextBox_KeyUp);
			tb.KeyPress += new KeyPressEventHandler(TextBox_KeyPress);
			tb.MouseDown += new MouseEventHandler(TextBox_MouseDown);
			tb.MouseMove += new MouseEventHandler(TextBox_MouseMove);
			tb.MouseUp += new MouseEventHandler(TextBox_MouseUp);
		}

		protected override Control HostedControl
		{
			get
			{
				return _textBoxElement.TextBox;
			}
		}

		internal HorizontalAlignment TextAlign
		{
			get
			{
				return _textAlign;
			}
			set
			{
				if (_textAlign != value)
				{
					_textAlign = value;
					// Reapplying the theme runs ApplyTheme or ApplyStyleSet again, which is where
					// the new alignment reaches the inner element.
					ReapplyTheme();
				}
			}
		}

		internal TextBox TextBoxControl
		{
			get
			{
				return _textBoxElement.TextBox;
			}
		}

		internal bool ReadOnly
		{
			get
			{
                return _textBoxElement.ReadOnly;
			}
			set
			{
				_textBoxElement.ReadOnly = value;
			}
		}

		internal string CueBanner
		{
			get
			{
				return this._textBoxElement.CueBanner;
			}
			set
			{
				this._textBoxElement.CueBanner = value;
			}
		}

		internal override int ElementHeight
		{
			get
			{
				// Returns -1 when the inner element sizes its own height, and its fixed Height
				// otherwise.
				return _textBoxElement.AutoHeight ? -1 : _textBoxElement.Height;
			}
			set
			{
				_textBoxElement.Height = value;
			}
		}

		internal override int ElementWidth
		{
			get
			{
				// Same convention as ElementHeight: -1 means auto width.
				return _textBoxElement.AutoWidth ? -1 : _textBoxElement.Width;
			}
			set
			{
				_textBoxElement.Width = value;
			}
		}

		internal override C1.Framework.Element ContentElement
		{
			get
			{
				return _textBoxElement;
			}
		}

		protected override bool UpdateStyle(C1.Framework.DynamicStyle ds, C1.Framework.Element te)
		{
			StyleColorSet csc = ((XStyleSet)ds.Owner).InputStyle.ColorSet;
			// Only the "TextBoxElement" dynamic style is handled here; returning false for any
			// other name leaves it unhandled.
			switch (ds.Name)
			{
				case "TextBoxElement":
					ds.Border = new C1.Framework.Thickness(1, 1, 1, 1);
					if (!IsEnabled)
					{
						ds.BackBrushProvider = csc.GetBrushProvider(StyleColor.BoxDisabledBackground);
						ds.ForeColor = csc[StyleColor.BoxDisabledText];
						ds.BorderBrush = csc.GetBrush(StyleColor.BoxDisabledBorder);
					}
					else
					{
						ds.BackBrushProvider = csc.GetBrushProvider(StyleColor.BoxBackground);
						ds.ForeColor = this.InputComponent.Style.GetForeColor(csc[StyleColor.BoxText]);
						// Hovering or focusing switches to the focused border color, so both
						// states look alike.
						ds.BorderBrush = csc.GetBrush(HasFocus || IsHot ? StyleColor.BoxFocusedBorder : StyleColor.BoxBorder);
					}
					return true;
			}
			return false;
		}

		internal override void ApplyStyleSet(XStyleSet xss)
		{
			UpdateHW ();
			
			CustomStyle style = this.InputComponent.Style;
			this.Style = style.GetElementStyle(this, xss[XCoreStyles.TopAlignedContents]);
			
			C1.Framework.Style textStyle = style.GetTextStyle(xss[XElementStyles.TextBoxElement], true);

			// Any other alignment value leaves the alignment that GetTextStyle returned.
			switch (_textAlign)
			{
				case HorizontalAlignment.Left: textStyle.HorizontalAlignment = C1.Framework.Alignment.Near; break;
				case HorizontalAlignment.Center: textStyle.HorizontalAlignment = C1.Framework.Alignment.Center; break;
				case HorizontalAlignment.Right: textStyle.HorizontalAlignment = C1.Framework.Alignment.Far; break;
			}
			_textBoxElement.Style = textStyle;
		}

		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			UpdateHW ();
			
			// top-align the content
			CustomStyle style = this.InputComponent.Style;
			this.Style = style.CustomizeStyle(tss[CoreStyles.TopAlignedElement]);
			UpdatePadding();
			
			// The alignments below are assigned to the clone cs, so the component's own style
			// object is not modified by them.
			CustomStyle cs = style.Clone();
			cs.VerticalAlign = InputContentAlignment.Near;
			switch (_textAlign)
			{
				case HorizontalAlignment.Left: cs.HorizontalAlign = InputContentAlignment.Near; break;
				case HorizontalAlignment.Center: cs.HorizontalAlign = InputContentAlignment.Center; break;
				case HorizontalAlignment.Right: cs.HorizontalAlign = InputContentAlignment.Far; break;
			}
			_textBoxElement.Style = cs.CustomizeStyle(tss[CoreStyles.TextBoxElement]);
		}

		internal override void OnHotChanged()
		{
			// With a custom style only a repaint happens; the theme's hot and normal brushes are
			// not swapped in.
			if (this.CustomStyle)
			{
				Invalidate();
				return;
			}
			
			// restore style
			C1.Framework.Style style = _textBoxElement.Style;
			C1InputPanel panel = this.InputComponent.InputPanel;
			if (panel != null && style != null)
			{
				C1.Framework.Style theme = panel.ThemeStyleSet[CoreStyles.TextBoxElement];
				
				// Hot is read from the inner element but focus from this element, so either
				// pointing at the box or focusing it shows the hot look.
				if (_textBoxElement.IsHot || this.HasFocus)
				{
					style.BackImage = theme.Hot.BackImage;
					style.BackBrush = theme.Hot.BackBrush;
				}
				else
				{
					style.BackImage = theme.BackImage;
					style.BackBrush = theme.BackBrush;
				}
				Invalidate();
			}
		}

		protected override void OnStateChanged(C1.Framework.Element.ElementFlags oldFlags)
		{
			if (_textBoxElement != null)
			{
				// Invalidate only when the enabled state actually flipped: the current Enabled
				// matches the Disabled bit in the old flags.
				if (this.Enabled == ((oldFlags & C1.Framework.Element.ElementFlags.Disabled) == C1.Framework.Element.ElementFlags.Disabled))
					Invalidate();
			}
		}

		public override void OnValidating(CancelEventArgs e)
		{
			// Validated stays true unless a validation handler cancels below.
			base.Validated = true; // pessimist

			// Validation handlers run only when there is an uncommitted edit or the previous
			// validation was cancelled; otherwise the method returns with Validated true and no
			// events.
			if (this.TextChanged || this.ValidationFailed)
			{
				this.ValidationFailed = false;
				base.OnValidating(e);
				if (e.Cancel)
				{
					this.ValidationFailed = true;
					base.Validated = false;
					return;
				}

				// A retry after a failed validation with no new edit validates but does not commit
				// again.
				if (this.TextChanged)
				{
					RaiseChangeCommitted();
				}
			}
		}

		public override bool IsInputKey(Keys keyData)
		{
			// Enter and Escape are claimed as input keys only while an edit is pending, so that
			// TextBox_KeyDown receives them to commit or revert.
			if (keyData == Keys.Return || keyData == Keys.Escape)
			{
				if (this.TextChanged)
				{
					return true; // handle key down
				}
			}
			return base.IsInputKey(keyData);
		}

		public override void OnGotFocus(EventArgs e)
		{
			base.OnGotFocus (e);

			C1InputPanel panel = this.HostControl as C1InputPanel;
			// Outside a C1InputPanel host RaiseGotFocus always fires; inside one it is skipped
			// while the panel has a focus change pending.
			if (panel == null || !panel.PendingFocus)
			{
				this.InputComponent.RaiseGotFocus(); // no validation here
			}
			
			// Moving real focus to the inner TextBox runs TextBox_GotFocus, which sets HasFocus
			// and the selection.
			this._textBoxElement.TextBox.Focus();
		}

		public override void OnLostFocus(System.EventArgs e)
		{
			this.InputComponent.RaiseLostFocus();
		}


		// Events

		void RaiseChangeCommitted()
		{
			// The pending flag and committed text are updated before notifying, so handlers of
			// ChangeCommitted see the new text as committed.
			this.TextChanged = false;
			_lastText = this.TextBoxControl.Text;
			this.InputComponent.RaiseChangeCommitted();
		}

		void RaiseChangeCanceled()
		{
			// Restoring only when the text differs avoids a needless text change.
			if (this.TextBoxControl.Text != _lastText)
			{
				this.InputComponent.Text = _lastText;
			}
			
			this.TextChanged = false;
			this.InputComponent.RaiseChangeCanceled();
			this._textBoxElement.SelectAll();
		}

		/// <summary>
		/// validateChange is true on the Enter path, which commits after successful validation, and
		/// false on the Escape path, which only re-validates the reverted text; a cancelled
		/// validation leaves Validated false and skips both the commit and the Validated event.
		/// </summary>
		void RaiseValidated(bool validateChange)
		{
			base.Validated = true;
			
			CancelEventArgs e = new CancelEventArgs(false);
			this.InputComponent.RaiseValidating(e);
			if (e.Cancel)
			{
				base.Validated = false;
				return;
			}

			if (validateChange)
			{
				RaiseChangeCommitted();
				this._textBoxElement.SelectAll();
			}
			this.InputComponent.RaiseValidated(EventArgs.Empty);
		}
		

		// Control event handlers and public methods

		internal void SetTextInternal(string text)
		{
			_lastText = text;
			this.TextChanged = false;
			// InternalTextChange is set around the assignment so TextBox_TextChanged does not mark
			// programmatic text as a user edit; RaiseTextChanged still fires.
			this.InternalTextChange = true;
			this.TextBoxControl.Text = text;
			this.InternalTextChange = false;
		}

		void TextBoxElement_Click(object sender, System.EventArgs e)
		{
			this.InputComponent.RaiseClick(true);
		}

		void TextBoxElement_DoubleClick(object sender, System.EventArgs e)
		{
			this.InputComponent.RaiseDoubleClick(true);
		}
		
		void TextBox_TextChanged(object sender, System.EventArgs e)
		{
			// Only user edits set the pending flag; text set through SetTextInternal leaves it
			// false.
			if (!this.InternalTextChange)
			{
				this.TextChanged = true;
			}
			this.InputComponent.RaiseTextChanged();
		}
		
		void TextBox_KeyDown(object sender, KeyEventArgs e)
		{
			this.InputComponent.RaiseKeyDown(e);
			
			// A handler that sets Handled suppresses the built-in Delete, Enter and Escape
			// behavior below.
			if (e.Handled)
			{
				return;
			}

			if (e.KeyData == Keys.Delete)
			{
				TextBox tb = this.TextBoxControl;
				// With the caret inside the text and nothing selected, Delete first selects the
				// next character; for "abcd" with the caret at 2, "c" becomes selected.
				if (tb.Multiline == false && tb.SelectionLength == 0 && tb.SelectionStart < tb.Text.Length)
				{
					// select the character to the right of the caret
					tb.Select(tb.SelectionStart, 1);
					return;
				}
			}

			if (e.KeyData == Keys.Return && !TextBoxControl.AcceptsReturn)
			{
				e.Handled = true; // prevent beeps
				// Enter with no pending edit does nothing beyond suppressing the key.
				if (this.TextChanged)
					RaiseValidated(true);
			}
			else if (e.KeyData == Keys.Escape)
			{
				e.Handled = true; // prevent beeps
				if (this.TextChanged)
				{
					// Escape means "Change canceled" for the edit box:
					// when the text has been entered or changed, but not yet validated,
					// escape reverts to the last committed text
					RaiseChangeCanceled();
					
					// After reverting, a previously failed validation is rerun on the restored
					// text without committing, so Validated can become true again.
					if (this.ValidationFailed)
						RaiseValidated(false);
				}
			}
		}
		
		void TextBox_KeyPress(object sender, KeyPressEventArgs e)
		{
			this.InputComponent.RaiseKeyPress(e);
			
			if (!e.Handled)
			{
				// Character codes 27 and 13 are Escape and Enter; Enter is swallowed only while
				// the box does not accept returns.
				if (e.KeyChar == (char)27 || (e.KeyChar == (char)13 && !TextBoxControl.AcceptsReturn))
				{
					// don't want an error sound
					e.Handled = true;
				}
			}
		}

		void TextBox_KeyUp(object sender, KeyEventArgs e)
		{
			this.InputComponent.RaiseKeyUp(e);
		}
		
		void TextBox_GotFocus(object sender, EventArgs e)
		{
			if (InGotFocus || FocusNotValidatedElementIfNecessary())
			{
				return; // above calls may reenter GotFocus
			}
			
			if (!this.HasFocus)
			{
				this.HasFocus = true;
				// A pending edit keeps the older committed text, so Escape after refocusing still
				// reverts past that edit.
				if (!this.TextChanged)
					_lastText = this.TextBoxControl.Text;
				OnHotChanged();
			}
			
			// Focus from the keyboard selects all at once; focus from a mouse press defers
			// SelectAll to TextBox_MouseUp through JustFocused.
			if (!InputUtil.IsMouseDownInControl(_textBoxElement.TextBox))
			{
				this._textBoxElement.TextBox.SelectAll();
			}
			else
			{
				this.JustFocused = true;
			}
		}

		void TextBox_LostFocus(object sender, EventArgs e)
		{
			TextBox tb = _textBoxElement.TextBox;
			// Leaving the box collapses the selection to the start and scrolls it into view.
			tb.Select(0, 0);
			tb.ScrollToCaret();
			
			if (this.HasFocus)
			{
				this.HasFocus = false;
				this.OnHotChanged();
			}
		}
		
		void TextBox_MouseDown(object sender, MouseEventArgs e)
		{
			RaisePanelMouseDown(e, this.TextBoxControl);
		}

		void TextBox_MouseMove(object sender, MouseEventArgs e)
		{
			RaisePanelMouseMove(e, this.TextBoxControl);
		}

		void TextBox_MouseUp(object sender, MouseEventArgs e)
		{
			RaisePanelMouseUp(e, this.TextBoxControl);

            if (e.Button == MouseButtons.Left && JustFocused)
            {
                _textBoxElement.TextBox.SelectAll(); // selects on Focus
            }

			// Cleared on every mouse up, so only the first click after gaining focus selects all.
			JustFocused = false;
		}
	}
}
