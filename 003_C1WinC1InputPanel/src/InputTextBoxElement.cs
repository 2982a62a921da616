/*
 * Hosts a WinForms text box inside an input element tree and ties it to an owning input element.
 * The hosted control intercepts context-menu and clipboard window messages so a numeric-box owner
 * can handle them itself. The cue banner and read-only state are cached on the element and pushed
 * to the control during ApplyStyle once a handle exists. Hot state follows focus and the mouse,
 * and hot changes are forwarded to a text-box owner.
 */
namespace C1.Win.C1InputPanel
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;
    using C1.Framework;
    using C1.Win.C1InputPanel;
    using System.Drawing.Design;

    internal class InputTextBoxElement : TextBoxElement
    {
		#region TextBoxWithTabHandlingAndCustomCopyPasteEvents
		class TextBoxWithTabHandlingAndCustomCopyPaste : TextBoxWithTabHandling
		{
			/// <summary>
			/// Finds the owner through the control's Tag and yields null when the Tag is not an
			/// InputTextBoxElement.
			/// </summary>
			XInputElement Owner
			{
				get
				{
					InputTextBoxElement me = Tag as InputTextBoxElement;
					if ( me == null ) return null;
					return me.owner;
				}
			}

			protected override void CreateHandle()
			{
				base.CreateHandle();

				// A freshly created handle carries no cue banner, so the element is flagged to
				// resend it on its next ApplyStyle.
				InputTextBoxElement me = Tag as InputTextBoxElement;
				if ( me != null )
				{
					me.SetCueBannerDirty();
				}
			}

			bool HandleContextMenu(uint lParam)
			{
				XInputElement xinp = Owner;
				if ( xinp != null )
				{
					InputComponent comp = xinp.InputComponent;
					C1InputPanel inp = comp.InputPanel;
					if ( inp != null )
					{
						// WM_CONTEXTMENU packs x in the low word and y in the high word. The short
						// casts keep negative screen coordinates, so 0xFFFFFFFF becomes -1,-1.
						int x = ( short ) ( lParam & 0x0000FFFF );
						int y = ( short ) ( lParam >> 16 );
						// True means the panel showed its own menu, so WndProc skips the native
						// text box menu.
						bool res = inp.HandleContextMenu( comp, x, y );
						return res;
					}
				}
				return false;
			}

			bool EditPaste()
			{
				// Clipboard edits are taken over only for a numeric-box owner. Paste, clear and
				// cut also require it not to be read-only, while copy does not. Returning false
				// leaves the default edit-control behaviour.
				XInputNumericBox inb = Owner as XInputNumericBox;
				if ( inb != null && !inb.ReadOnly )
				{
                    inb.Paste();
					return true;
				}
				return false;
			}

			bool EditClear()
			{
				XInputNumericBox inb = Owner as XInputNumericBox;
				if ( inb != null && !inb.ReadOnly )
				{
                    inb.ClearSelection();
					return true;
				}
				return false;
			}

			bool EditCut()
			{
				XInputNumericBox inb = Owner as XInputNumericBox;
				if ( inb != null && !inb.ReadOnly )
				{
					inb.CopySelection();
					inb.ClearSelection();
					return true;
				}
				return false;
			}

			bool EditCopy()
			{
				XInputNumericBox inb = Owner as XInputNumericBox;
				if ( inb != null )
				{
					inb.CopySelection();
					return true;
				}
				return false;
			}

			[System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, UnmanagedCode= true)]
			protected override void WndProc(ref Message m)
			{
				bool res;
				switch ( m.Msg )
				{
					case NativeMethods.WM_CONTEXTMENU :
						res = HandleContextMenu( ( uint ) ( m.LParam.ToInt64() & 0xFFFFFFFFL ) );
						if ( res ) return;
						break;
					case NativeMethods.WM_PASTE :
						res = EditPaste();
						if ( res ) return;
						break;
					case NativeMethods.WM_CLEAR :
						res = EditClear();
						if ( res ) return;
						break;
					case NativeMethods.WM_CUT :
						res = EditCut();
						if ( res ) return;
						break;
					case NativeMethods.WM_COPY :
						res = EditCopy();
						if ( res ) return;
						break;
				}
				// Reached for every other message and for any handler that returned false.
				base.WndProc (ref m);
			}
		}
		#endregion

		XInputElement owner;
		string cueBanner = string.Empty;
		bool cueBannerDirty = false;
		bool readOnly = false;

		internal InputTextBoxElement( XInputElement owner ) : base()
        {
			this.owner = owner;
			HitTestable = true;
        }

		protected override TextBox CreateTextBoxControl()
		{
			return new TextBoxWithTabHandlingAndCustomCopyPaste();
		}

		// text shown while the text box is empty
		internal string CueBanner
		{
			get
			{
				return cueBanner;
			}
			set
			{
				// Null is normalised to empty so the comparison and the message never see null.
				if ( value == null )
				{
					value = string.Empty;
				}
				if ( cueBanner != value )
				{
					cueBanner = value;
					Control c = this.Control;
					if ( c != null && c.IsHandleCreated )
					{
						NativeMethods.SendMessage( c.Handle, NativeMethods.EM_SETCUEBANNER, IntPtr.Zero, cueBanner );
					}
					else
					{
						// With no handle the text cannot be sent yet, so ApplyStyle sends it later
						// when this flag is set.
						cueBannerDirty = true;
					}
				}
			}
		}

		internal void SetCueBannerDirty()
		{
			cueBannerDirty = true;
		}

		// same as TextBox.ReadOnly
		internal bool ReadOnly
		{
			get
			{
				return readOnly;
			}

			set
			{
				if ( readOnly != value )
				{
					readOnly = value;
					// A disabled owner leaves the control untouched here; ApplyStyle combines both
					// flags as read-only-or-disabled.
					if ( owner == null || owner.IsEnabled )
					{
						TextBox.ReadOnly = value;
					}
				}
			}
		}

		// same as TextBox.SelectAll
		internal void SelectAll()
		{
			if ( Visible )
			{
				TextBox.SelectAll();
			}
		}

		internal void FocusAndSelectAll()
		{
			if ( Visible )
			{
				if ( !TextBox.Focused )
				{
					TextBox.Focus();
				}
				TextBox.SelectAll();
			}
		}

		/// <summary>
		/// Eight digit characters used to measure the auto-size box, so its size does not follow
		/// its current text.
		/// </summary>
		static readonly string cueBannerSample = "00000000";

		/// <summary>
		/// Overriden to update the size of the input text box
		/// </summary>
		/// <param name="g"></param>
		public override void Layout( Graphics g )
		{
			if ( IsDirty )
			{
				if ( AutoSize )
				{
					Style renderStyle = RenderStyle;

					Rectangle r = Rectangle.Empty;
					r.Size = Measure( renderStyle, g, cueBannerSample, -1 );
					r = renderStyle.Inflate( r );

					SetSize( r.Size );
				}
				SetDirty( false );
			}
		}

		public override void UpdateControlBounds()
		{
			// Captured before the base call so focus can be restored on the one call where the
			// control gains a parent while the owner holds focus.
			bool notParented = Control.Parent == null;

			base.UpdateControlBounds();

			if ( owner.Focused && notParented && Control.Parent != null )
			{
				Control.Focus();
			}
		}

		/// <summary>
		/// Applies the element style to the hosted text box.
		/// </summary>
		public override void ApplyStyle()
		{
			TextBox c = TextBox;

			if ( owner != null && c != null )
			{
				bool enabled = owner.IsEnabled;
				// When the owner becomes disabled while this box has focus, element focus is
				// cleared and the panel control is focused with HandleElementFocus off, then that
				// setting is restored.
				if ( !enabled && c.Focused )
				{
					C1InputPanel cif = owner.InputComponent.InputPanel;
					if ( cif != null )
					{
						cif.Focus( null );
						bool old = cif.HandleElementFocus;
						cif.HandleElementFocus = false;
						cif.Focus();
						cif.HandleElementFocus = old;
					}
				}

				c.ReadOnly = !( enabled ) || readOnly;
				// Both colors are forced to alpha 255 before assignment.
				c.ForeColor = Color.FromArgb( 255, GetForeColor( this ) );
				c.BackColor = Color.FromArgb( 255, GetBackColor( this ) );
				c.RightToLeft = RightToLeft ? System.Windows.Forms.RightToLeft.Yes : System.Windows.Forms.RightToLeft.No;
				// SettingFont blocks reentry while the font is being assigned.
				if ( !SettingFont )
				{
					SettingFont = true;
					c.Font = GetFont( this );
					SettingFont = false;
				}

				if ( cueBannerDirty && c.IsHandleCreated )
				{
					NativeMethods.SendMessage( c.Handle, NativeMethods.EM_SETCUEBANNER, IntPtr.Zero, cueBanner );
					cueBannerDirty = false;
				}
				// update alignment
				UpdateAlignment();
			}
		}

		public override void OnGotFocus(EventArgs e)
		{
			if ( !IsHot )
			{
				// Repaints only when the flag actually changed and the style defines a hot state.
				if ( SetFlags( ElementFlags.IsHot, true ) )
				{
					if ( Style != null && Style.Hot != null )
					{
						Invalidate();
					}
				}
			}

			base.OnGotFocus(e);
		}

		public override void OnLostFocus(EventArgs e)
		{
			IsHot = IsPressed = false;
		}

		public override void OnMouseEnter( EventArgs e )
		{
			IsHot = true;
		}

		public override void OnMouseLeave( EventArgs e )
		{
			IsHot = false;
		}

		protected override void OnStateChanged(ElementFlags oldFlags)
		{
			// Transitions are detected by comparing current state with the old flag bits; hot
			// changes are reported only to an XInputTextBox owner.
			if ( Enabled != ( ( oldFlags & ElementFlags.IsEnabled ) == ElementFlags.IsEnabled ) )
			{
				Invalidate();
			}

			if ( IsHot != ( ( oldFlags & ElementFlags.IsHot ) == ElementFlags.IsHot ) )
			{
				XInputTextBox itb = owner as XInputTextBox;
				if ( itb != null )
				{
					itb.OnHotChanged();
				}
			}
		}
	}
}
