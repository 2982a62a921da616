namespace C1.Win.C1InputPanel
{
	using System;
	using System.Drawing;
	using System.Windows.Forms;
	using C1.Framework;

	/// <summary>
	/// Hosts the MaskedTextBox of an XInputMaskedTextBox, the masked counterpart of
	/// InputTextBoxElement: the element style gives the box its colors, font and alignment.
	/// </summary>
	internal class InputMaskedTextBoxElement : ControlHostElement
	{
		#region MaskedTextBoxWithTabHandling
		/// <summary>
		/// Tab and Shift+Tab move the focus to the next or previous element of the view, as in the
		/// panel's other text boxes.
		/// </summary>
		class MaskedTextBoxWithTabHandling : MaskedTextBox
		{
			protected override bool ProcessDialogKey(Keys keyData)
			{
				if ((keyData & ~Keys.Shift) == Keys.Tab)
				{
					for (Control c = Parent; c != null; c = c.Parent)
					{
						XView view = c as XView;
						if (view != null)
						{
							if (view.SelectNextElement((keyData & Keys.Shift) == 0))
								return true;
							break;
						}
					}
				}
				return base.ProcessDialogKey(keyData);
			}
		}
		#endregion

		XInputMaskedTextBox owner;
		MaskedTextBox maskedTextBox;
		bool readOnly = false;
		bool settingFont = false;

		internal InputMaskedTextBoxElement(XInputMaskedTextBox owner) : base()
		{
			this.owner = owner;
			HitTestable = true;
			maskedTextBox = new MaskedTextBoxWithTabHandling();
			maskedTextBox.BorderStyle = BorderStyle.None;
			maskedTextBox.Tag = this;
			Control = maskedTextBox;
		}

		internal MaskedTextBox MaskedTextBox
		{
			get { return maskedTextBox; }
		}

		// same as MaskedTextBox.ReadOnly
		internal bool ReadOnly
		{
			get { return readOnly; }
			set
			{
				if (readOnly != value)
				{
					readOnly = value;
					// While the owner is disabled the box stays read-only; ApplyStyle applies the
					// stored value once it is enabled again.
					if (owner == null || owner.IsEnabled)
					{
						maskedTextBox.ReadOnly = value;
					}
				}
			}
		}

		// same as MaskedTextBox.SelectAll
		internal void SelectAll()
		{
			if (Visible)
			{
				maskedTextBox.SelectAll();
			}
		}

		/// <summary>
		/// The auto size is measured on a fixed eight-character sample, as for the plain text box,
		/// so the width does not follow the mask or the entered text.
		/// </summary>
		static readonly string sizeSample = "00000000";

		public override void Layout(Graphics g)
		{
			if (IsDirty)
			{
				if (AutoSize)
				{
					Style renderStyle = RenderStyle;
					Rectangle r = Rectangle.Empty;
					r.Size = Measure(renderStyle, g, sizeSample, -1);
					r = renderStyle.Inflate(r);
					SetSize(r.Size);
				}
				SetDirty(false);
			}
		}

		public override void UpdateControlBounds()
		{
			bool notParented = maskedTextBox.Parent == null;

			base.UpdateControlBounds();

			// Focus is restored when the box is first parented while the owner already has focus.
			if (owner.Focused && notParented && maskedTextBox.Parent != null)
			{
				maskedTextBox.Focus();
			}
		}

		/// <summary>
		/// Applies the element style to the hosted box.
		/// </summary>
		public override void ApplyStyle()
		{
			MaskedTextBox c = maskedTextBox;
			if (owner != null && c != null)
			{
				bool enabled = owner.IsEnabled;
				// Focus is moved off a box that becomes disabled; HandleElementFocus is turned off
				// so focusing the panel does not pick another element.
				if (!enabled && c.Focused)
				{
					C1InputPanel panel = owner.InputComponent.InputPanel;
					if (panel != null)
					{
						panel.Focus(null);
						bool old = panel.HandleElementFocus;
						panel.HandleElementFocus = false;
						panel.Focus();
						panel.HandleElementFocus = old;
					}
				}

				c.ReadOnly = !enabled || readOnly;
				// Alpha is forced to 255 because the box cannot show translucent colors.
				c.ForeColor = Color.FromArgb(255, GetForeColor(this));
				c.BackColor = Color.FromArgb(255, GetBackColor(this));
				c.RightToLeft = RightToLeft ? System.Windows.Forms.RightToLeft.Yes : System.Windows.Forms.RightToLeft.No;
				// settingFont guards against re-entering ApplyStyle when the font change raises
				// events.
				if (!settingFont)
				{
					settingFont = true;
					c.Font = GetFont(this);
					settingFont = false;
				}

				// The owner puts its TextAlign into the style's horizontal alignment.
				switch (RenderStyle.HorizontalAlignment)
				{
					case Alignment.Center:
						c.TextAlign = HorizontalAlignment.Center;
						break;
					case Alignment.Far:
					case Alignment.Right:
						c.TextAlign = HorizontalAlignment.Right;
						break;
					default:
						c.TextAlign = HorizontalAlignment.Left;
						break;
				}
			}
		}

		public override void OnGotFocus(EventArgs e)
		{
			if (!IsHot)
			{
				if (SetFlags(ElementFlags.IsHot, true))
				{
					if (Style != null && Style.Hot != null)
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

		public override void OnMouseEnter(EventArgs e)
		{
			IsHot = true;
		}

		public override void OnMouseLeave(EventArgs e)
		{
			IsHot = false;
		}

		protected override void OnStateChanged(ElementFlags oldFlags)
		{
			base.OnStateChanged(oldFlags);

			if (Enabled != ((oldFlags & ElementFlags.IsEnabled) == ElementFlags.IsEnabled))
			{
				Invalidate();
			}

			// The owner swaps the themed hot background of the box.
			if (IsHot != ((oldFlags & ElementFlags.IsHot) == ElementFlags.IsHot))
			{
				owner.OnHotChanged();
			}
		}
	}
}
