/*
 * Implements an input-panel combo box with two layouts: editable, where a hosted TextBox sits
 * beside a drop-down button, and list-only, where the whole box is a drop-down element showing the
 * current text. The option list is built lazily from the drop-down pane's elements by
 * EnsureOptionsRefreshed, which most selection and navigation methods call first.
 * UpdateSelectedOption maps the text to an option and TextToOption maps the option back to the
 * text. TextChanged, TextUpdated and lastText track uncommitted edits for OnCommitChanges and
 * OnCancelChanges. TextBox events feed ProcessKeyDown and ProcessKeyPress, which drive type-ahead
 * search, paging and the suggest list.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using C1.Framework;
using System.Drawing.Drawing2D;
using System.Drawing.Text;

namespace C1.Win.C1InputPanel
{
	internal class XInputComboBox : XInputDropDown
	{
		// instance fields
		private DockPanel dockPanel;
		/// <summary>
		/// Outer container used only in list-only mode, where the drop-down element fills it and
		/// wraps dockPanel.
		/// </summary>
		private DockPanel textDockPanel;
		/// <summary>
		/// Hosts the TextBox whose Text backs the Text property in both modes; SetTextInternal
		/// writes it together with comboTextElement.
		/// </summary>
		private InputTextBoxElement textBoxElement;
		/// <summary>
		/// Cell holding comboTextElement; it joins the element tree only in list-only mode.
		/// </summary>
		private RowPanel multiRow2;
		/// <summary>
		/// Shows the text in list-only mode; SetTextInternal and TextBox_TextChanged keep it equal
		/// to the TextBox text.
		/// </summary>
		private TextElement comboTextElement;
		/// <summary>
		/// Drop-down button cell holding the arrow. In editable mode it sits inside
		/// DropDownElement; in list-only mode it docks right inside dockPanel.
		/// </summary>
		private RowPanel comboRow2;
		private RowPanel arrowRow2;
		/// <summary>
		/// Mismatch message used by ValidateText; if it contains {0}, the typed text is formatted
		/// into it.
		/// </summary>
		private string errorText;
		/// <summary>
		/// Text captured at the last commit or focus gain; OnCancelChanges restores it when data
		/// mapping is off.
		/// </summary>
		private string lastText;
		/// <summary>
		/// UTC ticks stamped when the list opens or the keyboard moves the selection; exposed as
		/// DeadMouseEnterTime.
		/// </summary>
		private long deadTicks;
		/// <summary>
		/// Type-ahead prefix for list-only mode; SelectByKeys grows it and backspace shrinks it.
		/// Commits, refreshes and focus gain clear it.
		/// </summary>
		private string typedKeys = string.Empty;
		/// <summary>
		/// Page size for NextPage and PreviousPage, multiplier for Ctrl+wheel scrolling, and row
		/// cap for GetPreferableItemListHeight.
		/// </summary>
		private int maxDropDownItems = 8;
		private InputAutoCompleteMode autoCompleteMode = InputAutoCompleteMode.Append;
		/// <summary>
		/// Visible, enabled XInputOption elements in pane order. Navigation indices refer to this
		/// list, not to InputComboBox.Items.
		/// </summary>
		private List<XInputOption> options = new List<XInputOption>();
		private XInputOption selectedOption;
		private XInputOption highlightedOption;
		/// <summary>
		/// First and last visible pane elements of any kind, including disabled ones and group
		/// headers; they bound the list height calculations.
		/// </summary>
		private Element firstOpt, lastOpt;
		/// <summary>
		/// Option texts handed to the TextBox as its custom source while suggest mode is active.
		/// </summary>
		private AutoCompleteStringCollection autoCompleteStrings = new AutoCompleteStringCollection();
		private HorizontalAlignment textAlign;

		// constructor
		internal XInputComboBox(InputComboBox inputComboBox) : base(inputComboBox)
		{
		}

		// methods
		protected override void Initialize()
		{
			base.Initialize();

			// default property values
			AutoEllipsis = true;
			UpdateListPosition = true;
			Editable = true;
			
			// create elements
			dockPanel = new HitTestableDockPanel(this);
			textDockPanel = new HitTestableDockPanel(this);
			textBoxElement = new InputTextBoxElement(this);
			multiRow2 = new RowPanel();
			comboTextElement = new InputTextElement(this);
			comboTextElement.Text = string.Empty;
			comboRow2 = new RowPanel();
			arrowRow2 = new RowPanel();
			
			// configure element tree
			Children.Add(dockPanel);
			// Builds the editable layout: the button docks right and the text box fills the rest.
			// SetEditable rebuilds this tree when the mode changes.
			dockPanel.AddChild(DropDownElement, DockStyle.Right);
			dockPanel.AddChild(textBoxElement, DockStyle.Fill);
			DropDownElement.Children.Add(comboRow2);
			// multiRow2 gets its text element now, but it only enters the tree when SetEditable
			// switches to list-only mode.
			this.multiRow2.Children.Add(comboTextElement);
			this.comboRow2.Children.Add(arrowRow2);
			
			// initialize resource strings
			errorText = InputConst.ComboBox_MismatchValueText;
			
			// configure TextBox
			TextBox textBox = textBoxElement.TextBox;
			textBox.MaxLength = 250; // default maximum in Windows dialogs
			textBox.Multiline = false;
			textBox.AcceptsReturn = false;
			textBox.AcceptsTab = false;
			textBox.TabStop = false;
			// Every TextBox event is routed to a handler below; key events end in ProcessKeyDown
			// and ProcessKeyPress, which list-only mode also uses.
			textBox.Click += new EventHandler(TextBox_Click);
			textBox.DoubleClick += new EventHandler(TextBox_DoubleClick);
			textBox.KeyDown += new KeyEventHandler(TextBox_KeyDown);
			textBox.KeyPress += new KeyPressEventHandler(TextBox_KeyPress);
			textBox.KeyUp += new KeyEventHandler(TextBox_KeyUp);
			textBox.GotFocus += new EventHandler(TextBox_GotFocus);
			textBox.LostFocus += new EventHandler(TextBox_LostFocus);
			textBox.TextChanged += new EventHandler(TextBox_TextChanged);
			textBox.MouseWheel += new MouseEventHandler(TextBox_MouseWheel);
			textBox.MouseDown += new MouseEventHandler(TextBox_MouseDown);
			textBox.MouseMove += new MouseEventHandler(TextBox_MouseMove);
			textBox.MouseUp += new MouseEventHandler(TextBox_MouseUp);
			// SuggestUpdate requires the TextBox to have a parent, so suggest state is
			// re-evaluated whenever the parent changes.
			textBox.ParentChanged += new EventHandler(TextBox_ParentChanged);
		}

		protected override Control HostedControl
		{
			get {return Editable ? textBoxElement.TextBox : null;} // return null for the list-only mode 
		}

		/// <summary>
		/// Switches layouts by clearing all four containers and re-adding the same element
		/// instances in the other arrangement; it does nothing when the mode is unchanged.
		/// ReapplyTheme runs at the end because ApplyTheme and ApplyStyleSet choose different
		/// styles per mode.
		/// </summary>
		internal void SetEditable(bool value)
		{
			if(Editable != value)
			{
				Editable = value;

				// Everything is detached first so that no element still has its old parent when it
				// is re-added.
				dockPanel.Children.Clear();
				textDockPanel.Children.Clear();
				DropDownElement.Children.Clear();
				Children.Clear();
	
				if(Editable)
				{
					// Editable (combo box)

					// configure element tree
					Children.Add(dockPanel);
					dockPanel.AddChild(DropDownElement, DockStyle.Right);
					dockPanel.AddChild(textBoxElement, DockStyle.Fill);
					DropDownElement.Children.Add(this.comboRow2);
				
					// dockPanel hit-tests in editable mode. In list-only mode it sits inside
					// DropDownElement and is made non-hit-testable.
					dockPanel.HitTestable = true; 
				}
				else
				{
					// read-only (list box)

					// configure element tree
					Children.Add(textDockPanel);
					textDockPanel.AddChild(DropDownElement, DockStyle.Fill);
					DropDownElement.Children.Add(dockPanel);
					dockPanel.AddChild(this.comboRow2, DockStyle.Right);
					dockPanel.AddChild(multiRow2, DockStyle.Fill);

					dockPanel.HitTestable = false;
					// List-only mode starts with an empty type-ahead prefix, and the text cell is
					// marked dirty so it redraws with the current text.
					ClearTypedKeys();
					comboTextElement.SetDirty();
				}

				ReapplyTheme();
			}
		}

		internal int MaxDropDownItems
		{
			get {return maxDropDownItems;}
			set {maxDropDownItems = value;}
		}

		internal InputAutoCompleteMode AutoCompleteMode
		{
			get {return autoCompleteMode;}
			// Suggest is switched off under the old mode and on under the new one; SuggestOn
			// enables it only for Suggest mode, so any other mode leaves it off.
			set
			{
				if(autoCompleteMode != value)
				{
					SuggestOff();
					autoCompleteMode = value;
					SuggestOn();
				}
			}
		}

		internal string Text
		{
			get {return TextBoxControl.Text;}
			set
			{
				// With no panel, or while the panel initializes, only the text is stored: no
				// events, option matching or commit.
				C1InputPanel panel = InputComponent.InputPanel;
				if(panel == null || panel.Initializing)
				{
					SetTextInternal(value);
					return;
				}
				// ensure that all options are processed before proceeding
				EnsureOptionsRefreshed(false);
				
				// TextUpdated is cleared only on a real change, so the later TextToOption call
				// acts only when the text differs.
				if(Text != value)
				{
					SetTextInternal(value);
					TextChanged = true;
					TextUpdated = false;
					InputComponent.RaiseTextChanged();
				}
				UpdateSelectedOption();
				if(!Editable)
				{
					// List-only mode cannot show free text. Example with options Red and Green:
					// setting "gr" prefix-matches Green, so the text becomes Green; setting "xyz"
					// matches nothing, so the text is cleared.
					TextToOption(false, true);
				}
				// Closes the list and records lastText, but passes false so no ChangeCommitted
				// event is raised for a programmatic set.
				OnCommitChanges(false);
			}
		}

		internal HorizontalAlignment TextAlign
		{
			get {return textAlign;}
			set
			{
				if(textAlign != value)
				{
					textAlign = value;
					ReapplyTheme();
				}
			}
		}

		internal List<XInputOption> Options
		{
			get {return options;}
		}

		internal int SelectedIndex
		{
			get
			{
				EnsureOptionsRefreshed(true);
				// Position within InputComboBox.Items rather than the options list; -1 when
				// nothing is selected.
				return selectedOption != null ? InputComboBox.Items.IndexOf(selectedOption.InputComponent) : -1;
			}
		}

		internal XInputOption SelectedOption
		{
			get
			{
				EnsureOptionsRefreshed(true);
				return selectedOption;
			}
			// Plain assignment with no refresh, highlight or events; callers that need those go
			// through SetSelectedOption.
			set
			{
				// EnsureOptionsRefreshed omitted
				selectedOption = value;
			}
		}

		internal int HighlightedIndex
		{
			get
			{
				EnsureOptionsRefreshed(false);
				return highlightedOption != null ? InputComboBox.Items.IndexOf(highlightedOption.InputComponent) : -1;
			}
		}

		internal XInputOption HighlightedOption
		{
			get
			{
				EnsureOptionsRefreshed(false);
				return highlightedOption;
			}
			set
			{
				// EnsureOptionsRefreshed omitted
				if(highlightedOption != value)
				{
					// Clears the old highlight, scrolls the new one into view if the list is open,
					// and raises the event only on an actual change.
					HighlightOption(value, true);
					InputComboBox.RaiseHighlightedIndexChanged();
				}
			}
		}

		internal string MismatchValueErrorText
		{
			get {return errorText;}
			set {errorText = value;}
		}

		internal TextBox TextBoxControl
		{
			get {return textBoxElement.TextBox;}
		}

		internal bool ReadOnly
		{
			get {return textBoxElement.ReadOnly;}
			set
			{
				// ReadOnly also disables the drop-down button, so the list cannot be opened by
				// mouse; keyboard paths check ReadOnly separately.
				DropDownElement.Enabled = !value;
				DropDownElement.HitTestable = !value;
				textBoxElement.ReadOnly = value;
			}
		}

		internal string CueBanner
		{
			get {return textBoxElement.CueBanner;}
			set {textBoxElement.CueBanner = value;}
		}

		internal override int ElementHeight
		{
			get
			{
				// -1 signals that the height is automatic rather than fixed.
				return !dockPanel.AutoHeight ? dockPanel.Height : -1;
			}
			set
			{
				dockPanel.Height = value;
			}
		}

		internal override int ElementWidth
		{
			get
			{
				return !dockPanel.AutoWidth ? dockPanel.Width : -1;
			}
			set
			{
				dockPanel.Width = value;
			}
		}

		internal override Element ContentElement
		{
			get {return dockPanel;}
		}

		internal override XInputDropDownPane CreateDropDownPane()
		{
			return new XInputComboBoxPane(this);
		}

		internal override BasePopupForm CreatePopupForm()
		{
			return new ComboBoxPopupForm(this);
		}

		protected override bool UpdateStyle(DynamicStyle ds, Element te)
		{
			// Fills in the state-dependent parts of custom-mode dynamic styles, keyed by style
			// name; unhandled names return false.
			InputStyle inputStyle = (ds.Owner as XStyleSet).InputStyle;
			StyleColorSet inputColors = inputStyle.ColorSet;
			InputDropDownElement dde = DropDownElement;

			switch(ds.Name)
			{
				// Disabled wins; otherwise the hot border shows whenever the box is hovered,
				// focused or dropped down.
				case "BoxElement":
					ds.Border = new Thickness(1, 1, 1, 1);
					if(!IsEnabled)
					{
						ds.BorderBrush = inputColors.GetBrush(StyleColor.BoxDisabledBorder);
						ds.BackBrushProvider = inputColors.GetBrushProvider(StyleColor.BoxDisabledBackground);
					}
					else if(!dockPanel.IsHot && !HasFocus && !IsDroppedDown)
					{
						ds.BorderBrush = inputColors.GetBrush(StyleColor.BoxBorder);
						ds.BackBrushProvider = inputColors.GetBrushProvider(StyleColor.BoxBackground);
					}
					else
					{
						ds.BorderBrush = inputColors.GetBrush(StyleColor.BoxHotBorder);
						ds.BackBrushProvider = inputColors.GetBrushProvider(StyleColor.BoxBackground);
					}
					return true;

				case "ComboTextBox":
					if(IsEnabled)
					{
						ds.ForeColor = InputComponent.Style.GetForeColor(inputColors[StyleColor.BoxText]);
						ds.BackBrushProvider = inputColors.GetBrushProvider(StyleColor.BoxBackground);
					}
					else
					{
						ds.ForeColor = inputColors[StyleColor.BoxDisabledText];
						ds.BackBrushProvider = inputColors.GetBrushProvider(StyleColor.BoxDisabledBackground);
					}
					return true;

				case "ComboDropDown":
					// When idle and not hot, the button keeps its base style unchanged.
					if(IsDroppedDown)
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonPressed);
					else if(dde.IsHot)
					{
						ds.Border = new Thickness(1, 0, 0, 0);
						ds.BorderBrush = inputColors.GetBrush(StyleColor.BoxHotBorder);
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonHot);
					}
					return true;

				case "MenuDockPanel":
					ds.Border = new Thickness(1, 1, 1, 1);
					if(IsDroppedDown)
					{
						ds.BorderBrush = inputColors.GetBrush(StyleColor.ButtonPressedBorder);
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonPressed);
					}
					else if(IsHot)
					{
						ds.BorderBrush = inputColors.GetBrush(StyleColor.ButtonHotBorder);
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonHot);
					}
					else if(IsEnabled)
					{
						ds.BorderBrush = inputColors.GetBrush(StyleColor.ButtonBorder);
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.Button);
					}
					else
					{
						ds.BorderBrush = inputColors.GetBrush(StyleColor.ButtonDisabledBorder);
						ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ButtonDisabled);
					}
					return true;

				case "NormalText":
					if(IsDroppedDown)
					{
						ds.ForeColor = InputComponent.Style.GetForeColor(inputColors[StyleColor.ButtonPressedText]);
					}
					else if(IsHot)
					{
						ds.ForeColor = InputComponent.Style.GetForeColor(inputColors[StyleColor.ButtonHotText]);
					}
					else if(IsEnabled)
					{
						ds.ForeColor = InputComponent.Style.GetForeColor(inputColors[StyleColor.ButtonText]);
					}
					else
					{
						ds.ForeColor = inputColors[StyleColor.ButtonDisabledText];
					}
					return true;

				case "DropDownArrow":
					// The arrow color follows precedence: open, then disabled, then hot, then
					// normal.
					ds.BackImage = inputStyle.GlyphSet.GetColored(StyleGlyph.SmallArrowDown,
						IsDroppedDown ? inputColors[StyleColor.ButtonPressedArrow] :
						(dde.IsEnabled ? (dde.IsHot ? inputColors[StyleColor.ButtonHotArrow] : inputColors[StyleColor.ButtonArrow]) :
						inputColors[StyleColor.ButtonDisabledArrow]), false);
					return true;
			}

			return false;
		}

		internal override void ApplyStyleSet(XStyleSet xss)
		{
			// Entering custom mode once marks comboRow2 with SuppressCustomMode; later calls skip
			// this.
			if(!CustomMode)
			{
				CustomMode = true;
				comboRow2.SetFlags(ElementFlags.SuppressCustomMode, true);
			}

			UpdateHW();

			InputStyle inputStyle = xss.InputStyle;
			CustomStyle cs = InputComponent.Style;

			Style = cs.GetElementStyle(this, xss[XCoreStyles.TopAlignedContents]);
			Style style;

			if(Editable)
			{
				dockPanel.Style = xss[XCoreStyles.BoxElement];

				style = cs.GetTextStyle(xss[XElementStyles.ComboTextBox], true);
				// Left maps to Near and Right to Far; any other value, including Center, maps to
				// Center.
				switch(textAlign)
				{
					case HorizontalAlignment.Left:
						style.HorizontalAlignment = Alignment.Near;
						break;

					case HorizontalAlignment.Right:
						style.HorizontalAlignment = Alignment.Far;
						break;

					default:
						style.HorizontalAlignment = Alignment.Center;
						break;
				}
				textBoxElement.Style = style;

				DropDownElement.Style = xss[XCoreStyles.SpreadContents];
				comboRow2.Style = xss[XElementStyles.ComboDropDown];
			}
			else
			{
				// read-only combo (list box)
				DropDownElement.Style = xss[XCoreStyles.SpreadContents];
				dockPanel.Style = xss[XElementStyles.MenuDockPanel];
				multiRow2.Style = xss[XElementStyles.MenuTextCell];
				style = cs.GetTextStyle(xss[XCoreStyles.NormalText], true);
				style.HotkeyPrefix = HotkeyPrefix.None;
				switch(textAlign)
				{
					case HorizontalAlignment.Left:
						style.HorizontalAlignment = Alignment.Near;
						break;

					case HorizontalAlignment.Right:
						style.HorizontalAlignment = Alignment.Far;
						break;

					default:
						style.HorizontalAlignment = Alignment.Center;
						break;
				}
				comboTextElement.Style = style;

				comboRow2.Style = xss[XElementStyles.MenuDropDownCell];
			}

			arrowRow2.Style = xss[XCoreStyles.DropDownArrow];
			// The arrow cell size is the zoomed glyph size inflated by the style's own spacing.
			arrowRow2.Size = arrowRow2.Style.Inflate(xss.ZoomSize(inputStyle.GlyphSet.GetSize(StyleGlyph.SmallArrowDown)));
		}

		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			CustomMode = false;
			UpdateHW();
			
			CustomStyle cs = InputComponent.Style;
			Style = cs.CustomizeStyle(tss[CoreStyles.TopAlignedElement]);
			UpdatePadding();

			Style style;

			if(Editable)
			{
				dockPanel.Style = tss[CoreStyles.OuterElement];
				
				// Works on a clone so the alignment overrides do not alter the component's shared
				// custom style.
				CustomStyle modStyle = cs.Clone();
				modStyle.VerticalAlign = InputContentAlignment.Near;
				switch(textAlign)
				{
					case HorizontalAlignment.Left:
						modStyle.HorizontalAlign = InputContentAlignment.Near;
						break;

					case HorizontalAlignment.Center:
						modStyle.HorizontalAlign = InputContentAlignment.Center;
						break;

					case HorizontalAlignment.Right:
						modStyle.HorizontalAlign = InputContentAlignment.Far;
						break;
				}
				style = modStyle.CustomizeStyle(tss[ComboBoxStyles.TextArea]);
				style.BackImage = tss.Theme.ComboBoxTextArea;
				style.Disabled.BackImage = tss.Theme.ComboBoxTextAreaDisabled;
				style.Hot.BackImage = tss.Theme.ComboBoxTextAreaHot;
				textBoxElement.Style = style;

				// The theme style is cloned before images are assigned, so the shared theme entry
				// is left untouched.
				style = tss[ComboBoxStyles.DropDownEditable].Clone();
				style.BackImage = tss.Theme.ComboBoxDropDown;
				style.Hot.BackImage = tss.Theme.ComboBoxDropDownHot;
				style.Pressed.BackImage = tss.Theme.ComboBoxDropDownPressed;
				style.Disabled.BackImage = tss.Theme.ComboBoxDropDownDisabled;
				DropDownElement.Style = style;
			}
			else
			{
				style = tss[ComboBoxStyles.DropDownNotEditable];
				DropDownElement.Style = style;

				dockPanel.Style = tss[ComboBoxStyles.DockPanel];
				multiRow2.Style = tss[ComboBoxStyles.TextCell];
				Alignment textHorAlign;
				switch(textAlign)
				{
					case HorizontalAlignment.Left:
						textHorAlign = Alignment.Near;
						break;

					case HorizontalAlignment.Right:
						textHorAlign = Alignment.Far;
						break;

					default:
						textHorAlign = Alignment.Center;
						break;
				}
				comboTextElement.Style = cs.CustomizeTextStyle(tss, this, false);
				comboTextElement.Style.HotkeyPrefix = HotkeyPrefix.None;
				comboTextElement.Style.HorizontalAlignment = textHorAlign;
				// The Disabled sub-style may be absent, so its overrides are applied only when
				// present.
				if(comboTextElement.Style.Disabled != null)
				{
					comboTextElement.Style.Disabled.HotkeyPrefix = HotkeyPrefix.None;
					comboTextElement.Style.Disabled.HorizontalAlignment = textHorAlign;
				}
			}

			comboRow2.Style = tss[ComboBoxStyles.DropDownCell];
			comboRow2.Width = tss.Zoom(16);

			arrowRow2.Style = tss[ComboBoxStyles.DropDownArrow];
			arrowRow2.Size = tss.ZoomSize(arrowRow2.Style.BackImage.Size);
		}

		/// <summary>
		/// Only list-only mode draws a focus rectangle. It covers dockPanel minus the button cell,
		/// shifted past the button in right-to-left layout, then inset by 2. Example: a 100 px
		/// panel with a 16 px button gives 84, then 80 after the inset.
		/// </summary>
		internal override void DrawFocusRectangle(Graphics g, C1InputPanel panel)
		{
			if(!Editable)
			{
				Rectangle r = panel.GetBounds(dockPanel);
				r.Width -= comboRow2.Width;
				if(Rtl)
					r.Offset(comboRow2.Width, 0);
				r.Inflate(-2, -2);
				ControlPaint.DrawFocusRectangle(g, r, Color.Black, Color.White);
			}
		}

		protected override void OnStateChanged(ElementFlags oldFlags)
		{
			// The state flip is detected by comparing the current Enabled with the old Disabled
			// flag; they are equal only when enablement changed. The null check covers calls made
			// before Initialize has created the elements.
			if(textBoxElement != null && (Enabled == ((oldFlags & ElementFlags.Disabled) == ElementFlags.Disabled)))
				Invalidate();
		}

		internal override void OnHotChanged()
		{
			// In custom mode UpdateStyle computes hot looks during painting, so a repaint is
			// enough.
			if(CustomMode)
			{
				Invalidate();
				return;
			}

			// In theme mode, editable boxes swap the background images on their current styles;
			// hovering or focus picks the hot images.
			if(Editable)
			{
				Style ddStyle = DropDownElement.Style;
				Style entryStyle = textBoxElement.Style;
				C1InputPanel panel = InputComponent.InputPanel;
				if(panel != null && ddStyle != null && entryStyle != null)
				{
					InputTheme.StyleSet tss = panel.ThemeStyleSet;
					Style taStyle = tss[ComboBoxStyles.TextArea];

					if(dockPanel.IsHot || HasFocus)
					{
						ddStyle.BackImage = tss.Theme.ComboBoxDropDownEditorHot;
						entryStyle.BackImage = tss.Theme.ComboBoxTextAreaHot;
						entryStyle.BackBrush = taStyle.Hot.BackBrush;
					}
					else
					{
						ddStyle.BackImage = tss.Theme.ComboBoxDropDown;
						entryStyle.BackImage = tss.Theme.ComboBoxTextArea;
						entryStyle.BackBrush = taStyle.BackBrush;
					}
					Invalidate();
				}
			}
		}

		internal override void OnDroppingDown()
		{
			base.OnDroppingDown();
			// ensure that all options are processed before proceeding (optimized)
			EnsureOptionsRefreshed(false);
		}

		internal override void OnDroppedDown()
		{
			base.OnDroppedDown();

			// Suggest is paused while the list is open, and the selection is re-derived from the
			// text. A mouse-opened list also selects all text; Alt+Down sets FromKeyboard to skip
			// this.
			deadTicks = DateTime.UtcNow.Ticks;

			SuggestPauseOn();
			UpdateSelectedOption();
			
			if(!FromKeyboard && !ReadOnly)
				textBoxElement.SelectAll();
		}

		internal override void OnCloseUp()
		{
			base.OnCloseUp();
			SuggestPauseOff();
		}

		internal override void OnPostChanges(Element clickedElement)
		{
			// Only an option still in the options list is committed, with validate set so that
			// Validating and Validated are raised.
			if(clickedElement is XInputOption)
			{
				XInputOption option = (XInputOption)clickedElement;
				if(options.IndexOf(option) >= 0)
					SetSelectedOption(option, false, true);
			}
		}

		/// <summary>
		/// Validated is set up front and reset if cancelled. The validate argument seeds Cancel:
		/// ProcessKeyDown passes true when ValidateText failed, so the commit stops unless a
		/// Validating handler clears Cancel.
		/// </summary>
		private void CommitChanges(bool fireEvent, bool validate)
		{
			base.Validated = true;

			System.ComponentModel.CancelEventArgs ce = new System.ComponentModel.CancelEventArgs(validate);
			InputComponent.RaiseValidating(ce);

			if(ce.Cancel)
			{
				base.Validated = false;
				return; // validation failed
			}
			
			if(fireEvent)
			{
				OnCommitChanges(true);
				textBoxElement.SelectAll();
			}
			InputComponent.RaiseValidated(EventArgs.Empty);
		}

		private void ClearErrorText()
		{
			if(ErrorTextShowing)
				ErrorText = string.Empty;
		}

		/// <summary>
		/// Checks text only in editable mode with data mapping. Empty text passes; otherwise the
		/// text must equal some option's text, ignoring case. On failure ErrorText is set and
		/// shown.
		/// </summary>
		private bool ValidateText()
		{
			ClearErrorText();

			bool passed = true;
			if(Editable && InputComboBox.UseDataMapping)
			{
				string typedText = TextBoxControl.Text;
				if(!string.IsNullOrEmpty(typedText))
				{
					passed = false;
					
					for(int i = 0; i < options.Count; i++)
					{
						if(string.Compare(options[i].Text, typedText, true) == 0)
						{
							passed = true;
							break;
						}
					}
				}
				if(!passed)
				{
					// Show error message
					if(errorText.IndexOf("{0}") >= 0)
						ErrorText = string.Format(CultureInfo.CurrentCulture, errorText, typedText);
					else
						ErrorText = errorText;
					ErrorTextShowing = true;
				}
			}
			return passed;
		}

		/// <summary>
		/// Always closes the list and clears the type-ahead prefix. Only when there is an
		/// uncommitted change does it record the previous value and lastText and, if asked, raise
		/// ChangeCommitted.
		/// </summary>
		internal void OnCommitChanges(bool fireEvent)
		{
			IsDroppedDown = false;

			if(TextChanged)
			{
				TextChanged = false;

				if(InputComboBox.UseDataMapping)
					InputComboBox.UpdatePreviousValue();

				lastText = TextBoxControl.Text;

				if(fireEvent)
					InputComponent.RaiseChangeCommitted();
			}
			ClearTypedKeys();
		}

		/// <summary>
		/// Reverts an uncommitted edit. With data mapping the component restores its previous
		/// value; otherwise lastText is written back and the option re-matched.
		/// </summary>
		internal override void OnCancelChanges()
		{
			ClearErrorText();
			if(TextChanged)
			{
				if(InputComboBox.UseDataMapping)
				{
					InputComboBox.RestorePreviousValue();
				}
				else
				{
					if(TextBoxControl.Text != lastText)
					{
						SetTextInternal(lastText);
						InputComponent.RaiseTextChanged();
					}
					UpdateSelectedOption();
				}
				TextChanged = false;
				// TextUpdated is set so a later TextToOption does not overwrite the restored text.
				TextUpdated = true;
				InputComponent.RaiseChangeCanceled();
				textBoxElement.SelectAll();

				// After an earlier failed validation, a silent commit re-runs Validating so the
				// validated state is re-established.
				if(ValidationFailed)
				{
					CommitChanges(false, false);
				}
			}
			ClearTypedKeys();
		}

		/// <summary>
		/// Runs only when there is an uncommitted change or the last validation failed. A failed
		/// ValidateText cancels before the base handlers run. ValidationFailed makes the next
		/// validation retry even without new edits.
		/// </summary>
		public override void OnValidating(System.ComponentModel.CancelEventArgs e)
		{
			base.Validated = true;

			if(TextChanged || ValidationFailed)
			{
				if(Editable && !ValidateText())
				{
					// If data mapping and allow custom text is false
					e.Cancel = true;
				}

				ValidationFailed = false;
				base.OnValidating(e);

				if(e.Cancel)
				{
					// validation failed
					ValidationFailed = true;
					base.Validated = false;
				}
				else
				{
					if(TextChanged)
						OnCommitChanges(true);
				}
			}			
		}

		public override bool IsInputKey(Keys keyData)
		{
			// Return and Escape are claimed only while the list is open or an edit is pending;
			// otherwise they keep their dialog meaning.
			if(IsDroppedDown || TextChanged)
			{
				if(keyData == Keys.Return || keyData == Keys.Escape)
					return true;
			}
			// Up and Down are claimed in list-only mode, which has no TextBox to receive them.
			if(!ReadOnly && !Editable)
			{
				if(keyData == Keys.Up || keyData == Keys.Down)
					return true;
			}
			return base.IsInputKey(keyData);
		}

		public override void OnGotFocus(EventArgs e)
		{
			if(!Editable)
				DropDownElement.IsHot = true;

			base.OnGotFocus(e);
			// State is captured only for a real focus arrival, not when focus returns from the
			// popup or while it closes. lastText and the previous value become the baseline for
			// cancel.
			if(!ClosingUp && (PopupForm == null || !PopupForm.InternalFocusMovement))
			{
				ClearTypedKeys();
				if(InputComboBox.UseDataMapping)
					InputComboBox.UpdatePreviousValue();
				lastText = TextBoxControl.Text;

				// ensure that all options are processed before proceeding
				EnsureOptionsRefreshed(true);

				C1InputPanel panel = HostControl as C1InputPanel;
				if(panel == null || !panel.PendingFocus)
					InputComponent.RaiseGotFocus();
			}
			// Focus is passed on to the TextBox whenever it is visible.
			if(textBoxElement.Visible)
				textBoxElement.TextBox.Focus();
		}

		public override void OnLostFocus(EventArgs e)
		{
			if(!Editable)
				DropDownElement.IsHot = false;

			if(PopupForm == null || !PopupForm.InternalFocusMovement)
		         InputComponent.RaiseLostFocus();
		}

		public override void OnKeyDown(KeyEventArgs e)
		{
			// Editable boxes get their keys through the TextBox handlers, so this path serves only
			// list-only mode.
			if(!Editable)
			{
				InputComponent.RaiseKeyDown(e);
				if(!e.Handled)
					ProcessKeyDown(e);
			}
		}
		
		public override void OnKeyUp(KeyEventArgs e)
		{
			if(!Editable)
				InputComponent.RaiseKeyUp(e);
		}

		public override void OnKeyPress(KeyPressEventArgs e)
		{
			if(!Editable)
			{
				InputComponent.RaiseKeyPress(e);
				if(!e.Handled)
					ProcessKeyPress(e);
			}
		}
		
		internal override bool HandleMouseWheel(MouseEventArgs e)
		{
			// A negative delta (wheel turned toward the user) moves to the next option and a
			// positive delta to the previous one.
			if(e.Delta < 0)
				return NextOption();
			else if(e.Delta > 0)
				return PreviousOption();
			return false;
		}

		internal override Control GetFocusableControl()
		{
			return Editable ? (Control)TextBoxControl : null;
		}

		internal XInputComboBoxPane ComboBoxPane
		{
			get {return (XInputComboBoxPane)DropDownPane;}
		}

		private ComboBoxPopupForm ComboBoxPopupForm
		{
			get {return (ComboBoxPopupForm)PopupForm;}
		}

		private InputComboBox InputComboBox
		{
			get {return (InputComboBox)InputComponent;}
		}

		internal long DeadMouseEnterTime
		{
			get {return deadTicks;}
			set {deadTicks = value;}
		}

		private void SuggestUpdate()
		{
			TextBox textBox = textBoxElement.TextBox; // don't use cached TextBoxControl value here
			// Suggest is wanted when enabled by mode, not paused by an open list, and the TextBox
			// has a parent. Properties change only when that wish differs from SuggestActive.
			bool suggest = SuggestEnabled && !SuggestPaused && textBox.Parent != null;
			
			if(suggest != SuggestActive)
			{
				if(suggest)
				{
					SuggestActive = true;
					// The custom source is assigned before the source and mode are switched on;
					// switching off happens in the reverse order.
					textBox.AutoCompleteCustomSource = autoCompleteStrings;
					textBox.AutoCompleteSource = AutoCompleteSource.CustomSource;
					textBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;
				}
				else
				{
					SuggestActive = false;
					textBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.None;
					textBox.AutoCompleteSource = AutoCompleteSource.None;
					textBox.AutoCompleteCustomSource = null;
				}
			}
		}

		private void SuggestPauseOn()
		{
			if(!SuggestPaused)
			{
				SuggestPaused = true;
				SuggestUpdate();
			}
		}

		private void SuggestPauseOff()
		{
			if(SuggestPaused)
			{
				SuggestPaused = false;
				SuggestUpdate();
			}
		}

		private void SuggestOn()
		{
			// SuggestEnabled follows the Suggest auto-complete mode, while SuggestPaused is
			// toggled by opening and closing the list; both feed SuggestUpdate.
			if(!SuggestEnabled && autoCompleteMode == InputAutoCompleteMode.Suggest)
			{
				SuggestEnabled = true;
				SuggestUpdate();
			}
		}

		private void SuggestOff()
		{
			if(SuggestEnabled)
			{
				SuggestEnabled = false;
				SuggestUpdate();
			}
		}

		internal void SetTextInternal(string text)
		{
			ClearErrorText();
			// InternalTextChange makes TextBox_TextChanged ignore this write, so no matching,
			// event or TextChanged flag results from it.
			InternalTextChange = true;
			TextBoxControl.Text = text;
			comboTextElement.Text = text;
			InternalTextChange = false;
		}

		internal void EnsureOptionsRefreshed(bool updateSelectedOption)
		{
			// InRefreshOptions blocks re-entry from the calls below. The work is skipped during
			// initialization or in design mode, leaving OptionsRefreshed false so a later call
			// retries.
			if(!InRefreshOptions && !OptionsRefreshed)
			{
				InRefreshOptions = true;

				C1InputPanel panel = InputComponent.InputPanel;
				if(panel != null && !panel.Initializing && !panel.InDesignMode)
				{
					InputComboBox.UpdateItems();
					// RefreshOptions runs only if OptionsRefreshed is still false after
					// UpdateItems.
					if(!OptionsRefreshed)
						RefreshOptions();
					if(updateSelectedOption)
						UpdateSelectedOption();
					panel.Invalidate();
				}

				InRefreshOptions = false;
				ClearTypedKeys();
			}
		}

		internal void RefreshOptions()
		{
			// Rebuilds the cache from the pane elements. Example: header, disabled A, B and hidden
			// C give firstOpt header, lastOpt B and options [B]. Suggest is turned off while the
			// string collection is refilled.
			firstOpt = lastOpt = null;
			options.Clear();

			SuggestOff();
			autoCompleteStrings.Clear();

			foreach(XInputElement element in ComboBoxPane.GetElements())
			{
				if(element.Visible)
				{
					// update first/last optimization pair
					if(firstOpt == null)
						firstOpt = element;
					lastOpt = element;

					if(!element.Enabled)
						continue;
					XInputOption option = element as XInputOption;
					if(option != null)
					{
						options.Add(option);
						autoCompleteStrings.Add(option.Text);
					}
				}
			}

			SuggestOn();
			OptionsRefreshed = true;
		}

		internal void SetSelectedOption(XInputOption option, bool commitChanges)
		{
			SetSelectedOption(option, commitChanges, false);
		}

		internal void SetSelectedOption(XInputOption option, bool commitChanges, bool validate)
		{
			// ensure that all options are processed before proceeding (no need to calc selected index)
			EnsureOptionsRefreshed(false);

			// when types character interactively, don't clear typed keys
			if(!AutoSearching)
				ClearTypedKeys();

			if(selectedOption != option)
			{
				InputComboBox combo = InputComboBox;
				// While the list is open, the highlight follows the new selection and is scrolled
				// into view.
				if(IsDroppedDown && highlightedOption != option)
				{
					if(highlightedOption != null)
						highlightedOption.SetHighlighted(false);
					HighlightOption(option, true);
					combo.RaiseHighlightedIndexChanged();
				}
				selectedOption = option;
				TextUpdated = false;
				// With validate set, committing is left to CommitChanges so that Validating runs;
				// otherwise TextToOption commits directly when asked.
				TextToOption(commitChanges && !validate, true);
				combo.RaiseSelectedIndexChanged();
				combo.RaiseSelectedValueChanged();
				combo.UpdateManagerPosition();

				if(validate)
					CommitChanges(true, false);
			}
			else
			{
				// Same option, but the text may have drifted through typing; it is then rewritten
				// to the option's text.
				string text = option != null ? option.Text : string.Empty;
				if(TextBoxControl.Text != text)
				{
					TextUpdated = false;
					TextToOption(commitChanges && !validate, true);
				}

				if(validate && TextChanged)
					CommitChanges(true, false);
			}
		}

		/// <summary>
		/// Derives the selection from the text. Highlight and selection are snapshotted first so
		/// events fire only for real changes.
		/// </summary>
		internal void UpdateSelectedOption()
		{
			XInputOption lastSelect = selectedOption;
			XInputOption lastHiglight = highlightedOption;
			if(lastHiglight != null)
			{
				lastHiglight.SetHighlighted(false);
				highlightedOption = null;
			}

			string typedText = TextBoxControl.Text;
			InputComboBox combo = InputComboBox;

			// With data mapping only an exact, case-sensitive match selects; empty text clears the
			// selection, and unmatched text keeps the previous selection highlighted.
			if(combo.UseDataMapping)
			{
				if(string.IsNullOrEmpty(typedText))
				{
					selectedOption = null;
				}
				else
				{
					bool match = false;

					foreach(XInputOption option in options)
					{
						if(option.Text == typedText)
						{
							match = true;
							// highlighted option
							HighlightOption(option, true);
							selectedOption = option;
							break;
						}
					}

					if(!match && selectedOption != null)
					{
						HighlightOption(selectedOption, true);
					}
				}
			}
			else // combo.UseDataMapping == false
			{
				// Without data mapping the search tries an exact match, then a whole-string match
				// ignoring case, then the first case-insensitive prefix match. Example with Apple
				// and apricot, text "AP": the first two fail and the prefix pass picks Apple.
				selectedOption = null;

				if(!string.IsNullOrEmpty(typedText))
				{
					// find exact matching option
					foreach(XInputOption option in options)
					{
						if(option.Text == typedText)
						{
							// highlighted option
							HighlightOption(option, true);
							selectedOption = option;
							break;
						}
					}

					// match options ignore case (some mismatched items, fore color != button)
					if(selectedOption == null)
					{
						int length = typedText.Length;
						foreach(XInputOption option in options)
						{
							// Equal length plus a case-insensitive comparison of that length means
							// the whole strings match apart from case.
							if(option.Text.Length == length && string.Compare(option.Text, 0, typedText, 0, length, true) == 0)
							{
								// highlighted option
								HighlightOption(option, true);
								selectedOption = option;
								break;
							}
						}
					}

					// selected the first option matching the text
					if(selectedOption == null)
					{
						foreach(XInputOption option in options)
						{
							if(string.Compare(option.Text, 0, typedText, 0, typedText.Length, true) == 0)
							{
								// highlighted option
								HighlightOption(option, true);
								selectedOption = option;
								break;
							}
						}
					}
				}

			}

			// Raise events
			if(lastHiglight != highlightedOption)
			{
				combo.RaiseHighlightedIndexChanged();
			}

			if(lastSelect != selectedOption)
			{
				combo.RaiseSelectedIndexChanged();
				combo.RaiseSelectedValueChanged();
				combo.UpdateManagerPosition();
			}
		}

		internal void HighlightOption(XInputOption option, bool scrollIntoView)
		{
			if(highlightedOption != null)
				highlightedOption.SetHighlighted(false);
			highlightedOption = option;

			if(option != null)
			{
				// Scrolling happens only while the list is open; the highlight flag is set either
				// way.
				if(IsDroppedDown & scrollIntoView)
				{
					ScrollablePanel panel = ComboBoxPane.ScrollablePanel;
					
					// scroll the option into view
					Rectangle r = option.GetBounds(panel);

					// scroll the preceding group header into view, if appropriate
					ElementList elements = ComboBoxPane.GetElements();
					// Walks back past invisible elements. If the nearest visible predecessor is a
					// group header, its bounds join the scroll rectangle; any other element stops
					// the search.
					int opix = elements.IndexOf(option);
					while(opix > 0)
					{
						// scan backwards and look for a visible preceding header
						opix--;
						Element prev = elements[opix];
						if(!prev.Visible)
							continue; // ignore invisible elements
						if(!(prev is XInputGroupHeader))
							break; // its preceding element is not a group header
						// include the group header in the rectangle to be scrolled
						// into view
						r = Rectangle.Union(r, prev.GetBounds(panel));
						break;
					}

					// do the scroll
					panel.ScrollIntoView(r);
				}

				option.SetHighlighted(true);
			}
		}

		/// <summary>
		/// Pushes the selected option's text into the box, once per TextUpdated cycle. With no
		/// selection and echoChange set, non-empty text is cleared and counts as a change; the
		/// Return key passes false so unmatched text survives.
		/// </summary>
		private void TextToOption(bool commitChanges, bool echoChange)
		{
			if(!TextUpdated)
			{
				TextUpdated = true;
			
				if(selectedOption != null)
				{
					// update text to match selected option
					string text = selectedOption.Text;
					if(TextBoxControl.Text != text)
					{
						SetTextInternal(text);
						TextChanged = true;
						InputComponent.RaiseTextChanged();
					}
				}
				else if(echoChange && TextBoxControl.Text != string.Empty)
				{
					// major mismatch, raise text change so changes abort/commit is enabled
					SetTextInternal(string.Empty);
					TextChanged = true;
					InputComponent.RaiseTextChanged();
				}
			}

			if(commitChanges)
				OnCommitChanges(true);
		}
	
		internal void ClearTypedKeys()
		{
			typedKeys = string.Empty;
		}

		/// <summary>
		/// Returns the first option at or after the start index whose text starts with keys,
		/// ignoring case, without wrapping. includeCurSel starts at the current selection, else at
		/// 0.
		/// </summary>
		private XInputOption TypedKeysToOption(string keys, bool includeCurSel)
		{
			if(!string.IsNullOrEmpty(keys))
			{
				// ensure that all options are processed before proceeding
				EnsureOptionsRefreshed(true);

				int start = 0;
				if(includeCurSel && selectedOption != null)
					start = options.IndexOf(selectedOption);
				for(int i = start; i < options.Count; i++)
				{
					XInputOption option = options[i];
					if(string.Compare(option.Text, 0, keys, 0, keys.Length, true) == 0)
						return option;
				}
			}
			return null;
		}

		private bool MatchText()
		{
			string typedText = TextBoxControl.Text;
			// The search runs from the current selection first, then from the top. Example with
			// Ann, Bob and Bea, Bob selected: "b" finds Bob and "a" falls back to Ann.
			XInputOption option = TypedKeysToOption(typedText, true);
			if(option == null)
				option = TypedKeysToOption(typedText, false);
			if(option != null)
			{
				// The appended tail becomes the selection, so the next keystroke replaces it.
				// Example: "Ap" becomes "Apple" with 3 characters selected from position 2.
				int prevLength = typedText.Length;
				SetSelectedOption(option, false);
				TextBoxControl.Select(prevLength, TextBoxControl.Text.Length - prevLength);
				return true;
			}

			return false;
		}

		/// <summary>
		/// Always searches from the top. typedKeys is updated only on a match, so a key that
		/// matches nothing is dropped and the prefix stays as it was.
		/// </summary>
		private void SelectByKeys(string keys)
		{
			XInputOption option = TypedKeysToOption(keys, false);
			if(option != null)
			{
				typedKeys = keys;
				AutoSearching = true;
				SetSelectedOption(option, false);
				AutoSearching = false;
				if(autoCompleteMode == InputAutoCompleteMode.Suggest)
					IsDroppedDown = true;
				deadTicks = DateTime.UtcNow.Ticks;
			}
		}

		/// <summary>
		/// Height from the top of the first visible element to the bottom of the
		/// maxDropDownItems-th option, or of the last element when there are fewer options.
		/// Example: 20 options of 18 px with no headers and max 8 gives 8 × 18 = 144.
		/// </summary>
		internal int GetPreferableItemListHeight()
		{
			XView xView = PopupForm.XView;
			if(firstOpt != null && lastOpt != null)
			{
				int yStart = xView.GetBounds(firstOpt).Top;
				int yEnd;

				if(maxDropDownItems > 0 && maxDropDownItems < options.Count)
					yEnd = xView.GetBounds(options[maxDropDownItems-1]).Bottom;
				else
					yEnd = xView.GetBounds(lastOpt).Bottom;

				return yEnd - yStart;
			}
			else
			{
				return 0;
			}
		}

		internal int GetMaxItemListHeight()
		{
			XView xView = PopupForm.XView;
			if(firstOpt != null && lastOpt != null)
			{
				int yStart = xView.GetBounds(firstOpt).Top;
				int yEnd = xView.GetBounds(lastOpt).Bottom;
				return yEnd - yStart;
			}
			else
			{
				return 0;
			}
		}

		/// <summary>
		/// Steps the given direction through options and raises the highlight event through
		/// HighlightedOption. At either end it stays put and re-asserts the highlight. An option
		/// not in the list counts as index -1, so +1 lands on the first.
		/// </summary>
		internal XInputOption MoveHighlight(XInputOption option, int direction)
		{
			// move highlight in given direction
			bool found = false;

			if(options.Count > 0)
			{
				int index = options.IndexOf(option) + direction;
				if(index >= 0 && index < options.Count)
				{
					option = options[index];
					HighlightedOption = option;
					found = true;
				}
			}

			// stay on same option
			if(!found)
				option.SetHighlighted(true);

			return option;
		}

		internal void FirstOption()
		{
			// ensure that all options are processed before proceeding
			EnsureOptionsRefreshed(false);

			// Home and End in list-only mode jump to the ends of the list; read-only boxes and
			// empty lists are left alone.
			if(!ReadOnly && options.Count > 0)
			{
				SetSelectedOption(options[0], false);
				textBoxElement.SelectAll();
				deadTicks = DateTime.UtcNow.Ticks;
			}
		}

		internal void LastOption()
		{
			// ensure that all options are processed before proceeding
			EnsureOptionsRefreshed(false);

			if(!ReadOnly && options.Count > 0)
			{
				SetSelectedOption(options[options.Count-1], false);
				textBoxElement.SelectAll();
				deadTicks = DateTime.UtcNow.Ticks;
			}
		}

		internal bool NextOption()
		{
			bool moved = false;
			// ensure that all options are processed before proceeding
			EnsureOptionsRefreshed(true);

			if(!ReadOnly && options.Count > 0)
			{
				int index = 0;

				// The open list navigates from the highlight, a closed one from the selection.
				// With neither set, it goes to the first option.
				XInputOption selOrHilite = IsDroppedDown ? highlightedOption : selectedOption;
				if(selOrHilite != null)
				{
					int next = options.IndexOf(selOrHilite) + 1;
					// At the last option it stays there. Example: with 5 options at index 4, next
					// is 5, so index stays 4.
					if(next < options.Count)
						index = next;
					else if(next == options.Count)
						index = options.Count - 1;
				}
				SetSelectedOption(options[index], false);
				textBoxElement.SelectAll();
				deadTicks = DateTime.UtcNow.Ticks;
				moved = true;
			}
			return moved;
		}

		internal bool PreviousOption()
		{
			bool moved = false;
			// ensure that all options are processed before proceeding
			EnsureOptionsRefreshed(true);

			if(!ReadOnly && options.Count > 0)
			{
				int index = 0;

				XInputOption selOrHilite = IsDroppedDown ? highlightedOption : selectedOption;
				if(selOrHilite != null)
				{
					int next = options.IndexOf(selOrHilite) - 1;
					// At the first option, or with nothing current, the index stays 0.
					if(next >= 0)
						index = next;
				}
				SetSelectedOption(options[index], false);
				textBoxElement.SelectAll();
				deadTicks = DateTime.UtcNow.Ticks;
				moved = true;
			}
			return moved;
		}

		internal void NextPage()
		{
			// ensure that all options are processed before proceeding
			EnsureOptionsRefreshed(true);

			if(!ReadOnly && options.Count > 0)
			{
				int index = 0;

				XInputOption selOrHilite = IsDroppedDown ? highlightedOption : selectedOption;
				if(selOrHilite != null)
				{
					// Jumps a page and clamps to the last option. Example: 20 options at index 15
					// with a page of 8 gives 23, clamped to 19.
					int next = options.IndexOf(selOrHilite) + maxDropDownItems;
					if(next < options.Count)
						index = next;
					else if(next >= options.Count)
						index = options.Count - 1;
				}
				SetSelectedOption(options[index], false);
				textBoxElement.SelectAll();
				deadTicks = DateTime.UtcNow.Ticks;
			}
		}

		internal void PreviousPage()
		{
			// ensure that all options are processed before proceeding
			EnsureOptionsRefreshed(true);

			if(!ReadOnly && options.Count > 0)
			{
				int index = 0;

				XInputOption selOrHilite = IsDroppedDown ? highlightedOption : selectedOption;
				if(selOrHilite != null)
				{
					// Below zero it clamps to the first option. Example: index 5 with a page of 8
					// gives -3, so index 0.
					int next = options.IndexOf(selOrHilite) - maxDropDownItems;
					if(next >= 0)
						index = next;
				}
				SetSelectedOption(options[index], false);
				textBoxElement.SelectAll();
				deadTicks = DateTime.UtcNow.Ticks;
			}
		}

		internal void ProcessKeyDown(KeyEventArgs e)
		{
			// Only unmodified keys and Alt combinations are handled; other modifiers pass through.
			if(e.Modifiers == Keys.None)
			{
				switch(e.KeyCode)
				{
					case Keys.Up:
						PreviousOption();
						break;

					case Keys.Down:
						NextOption();
						break;

					case Keys.Return:
						// Syncs the text to the selected option without clearing unmatched text.
						// With nothing pending it just closes; otherwise it commits, and a failed
						// ValidateText seeds Cancel.
						TextToOption(false, false);
						if(!TextChanged)
						{
							IsDroppedDown = false;
							ClearTypedKeys();
						}
						else
						{
							CommitChanges(true, !ValidateText());
						}
						break;

					case Keys.Escape:
						// revert to last text if edit changed
						IsDroppedDown = false;
						OnCancelChanges();
						break;

					case Keys.Prior: PreviousPage(); break;

					case Keys.Next: NextPage(); break;

					// In an editable box Home and End are left to the TextBox for caret movement,
					// so Handled is not set.
					case Keys.Home:
						if(!Editable)
						{
							FirstOption();
							e.Handled = true;
						}
						return;

					case Keys.End:
						if(!Editable)
						{
							LastOption();
							e.Handled = true;
						}
						return;

					// Left, Right and unlisted keys return before Handled is set, so the TextBox
					// still processes them.
					case Keys.Left:
					case Keys.Right:
						return;

					case Keys.F4:
						// toggle dropdown menu shown state
						if(ReadOnly)
							return;
						IsDroppedDown = !IsDroppedDown;
						break;
						
					default:
						return;
				}
				e.Handled = true;
			}
			else if(e.Modifiers == Keys.Alt)
			{
				if(IsDroppedDown && e.KeyCode == Keys.Up)
				{
					IsDroppedDown = false;
					e.Handled = true;
				}
				else if(!IsDroppedDown && e.KeyCode == Keys.Down && !ReadOnly)
				{
					// FromKeyboard lets OnDroppedDown skip selecting all text when the list opens
					// from the keyboard.
					FromKeyboard = true;
					IsDroppedDown = true;
					FromKeyboard = false;
					e.Handled = true;
				}
			}
		}

		internal void ProcessKeyPress(KeyPressEventArgs e)
		{
			char keychar = e.KeyChar;
			if(keychar == '\b')
			{
				// Backspace shortens the type-ahead prefix in list-only mode; once it is empty the
				// first option is selected.
				if(!ReadOnly && !Editable && typedKeys.Length > 0)
				{
					typedKeys = typedKeys.Substring(0, typedKeys.Length-1);
					if(typedKeys.Length == 0)
						FirstOption();
					else
						SelectByKeys(typedKeys);
					e.Handled = true;
				}
			}
			else if(keychar == '\u263B')
			{
				// This character is swallowed without further processing.
				e.Handled = true;
			}
			else if(!ReadOnly)
			{
				// In list-only mode a space opens the list only when no prefix is being typed;
				// otherwise it becomes part of the search.
				if((e.KeyChar == ' ') && !Editable && (typedKeys.Length == 0))
				{
					// in a non-editable combo box the space key opens the drop down
					if(!IsDroppedDown)
						IsDroppedDown = true;
					e.Handled = true;
				}
				else if(e.KeyChar >= ' ')
				{
					if(Editable)
					{
						// avoid resolving the value in the text automatically
						InternalTextChange = true;
						// Removes the auto-appended tail before the typed character is inserted;
						// InternalTextChange keeps the removal from being re-matched.
						TextBoxControl.SelectedText = string.Empty;
						InternalTextChange = false;
						// Append mode makes the TextChanged handler run MatchText for the typed
						// character.
						AutoSearching = (autoCompleteMode == InputAutoCompleteMode.Append);
					}
					else
					{
						SelectByKeys(typedKeys + e.KeyChar);
						e.Handled = true;
					}
				}
			}
		}

		#region event handlers
		
		private void TextBox_Click(object sender, EventArgs e)
		{
			InputComponent.RaiseClick(true);
		}

		private void TextBox_DoubleClick(object sender, EventArgs e)
		{
			InputComponent.RaiseDoubleClick(true);
		}

		private void TextBox_ParentChanged(object sender, EventArgs e)
		{
			SuggestUpdate();
		}

		private void TextBox_TextChanged(object sender, EventArgs e)
		{
			// Only user edits are processed here; internal writes set InternalTextChange.
			if(!InternalTextChange)
			{
				bool matched = false;
				if(AutoSearching)
				{
					AutoSearching = false;
					// In Append mode a successful prefix match has already selected the option and
					// rewritten the text, so the normal re-match is skipped.
					matched = MatchText();
				}
				if(!matched)
				{
					InputComponent.RaiseTextChanged();
					UpdateSelectedOption();
					// TextUpdated is cleared so a later TextToOption can replace the typed text
					// with the matched option's text.
					TextUpdated = false;
				}
				comboTextElement.Text = TextBoxControl.Text;
				TextChanged = true;
			}
		}

		private void TextBox_GotFocus(object sender, EventArgs e)
		{
			// Focus moves caused by the popup, closing up or re-entrant focus handling are
			// ignored. FocusNotValidatedElementIfNecessary may send focus elsewhere first.
			if(InGotFocus || ClosingUp || (PopupForm != null && PopupForm.InternalFocusMovement))
				return;
			if(FocusNotValidatedElementIfNecessary())
				return;
			
			HasFocus = true;
			OnHotChanged();
			if(InFocusIfAvailable || IsDroppedDown)
			{
				JustFocused = false;
			}
			else if(!InputUtil.IsMouseDownInControl(textBoxElement.TextBox))
			{
				textBoxElement.TextBox.SelectAll();
			}
			else
			{
				JustFocused = true;
			}
		}

		private void TextBox_LostFocus(object sender, EventArgs e)
		{
			if(ClosingUp || (PopupForm != null && PopupForm.InternalFocusMovement))
				return;
			
			// if the editor steals focus while the form is still active
			// make the dropdown go away
			bool moved = false;
			// When no application form is active, an open popup is closed without activation, and
			// LostFocus is raised here rather than by OnLostFocus.
			if(Form.ActiveForm == null)
			{
				// haven't lost focus - AbortChanges will steal focus back
				if(IsDroppedDown)
					PopupForm.ClosePopupWithoutActivation();
				moved = true;
			}

			// The text selection is collapsed to the start when focus leaves.
			textBoxElement.TextBox.Select(0, 0);
			if(HasFocus)
			{
				HasFocus = false;
				OnHotChanged();
				if(moved)
					InputComponent.RaiseLostFocus();
			}
		}

		private void TextBox_KeyDown(object sender, KeyEventArgs e)
		{
			InputComponent.RaiseKeyDown(e);
			if(!e.Handled)
			{
				if(e.KeyData == Keys.Delete && Editable) 
				{
					// Handle Delete key as specified by the user with regard to an edit mode. 
					TextBox textBox = TextBoxControl;
					// A Delete with a bare caret selects the following character first, so the key
					// works on a one-character selection.
					if(textBox.SelectionLength == 0 && textBox.SelectionStart < textBox.Text.Length)
						textBox.Select(textBox.SelectionStart, 1);
				}
				
				ProcessKeyDown(e);
			}
		}

		private void TextBox_KeyPress(object sender, KeyPressEventArgs e)
		{
			InputComponent.RaiseKeyPress(e);
			if(!e.Handled)
			{
				ProcessKeyPress(e);
				char c = (char)e.KeyChar;
				if(c == (char)Keys.Enter || c == (char)Keys.Escape)
					e.Handled = true; // all processed here, don't go further
			}
		}

		private void TextBox_KeyUp(object sender, KeyEventArgs e)
		{
			InputComponent.RaiseKeyUp(e);
		}

		internal void TextBox_MouseWheel(object sender, MouseEventArgs e)
		{
			ComboBoxPopupForm popup = ComboBoxPopupForm;
			if(popup != null && popup.Visible && options.Count > 0)
			{
				// The popup scrolls by a fixed 20 px per wheel event, times maxDropDownItems with
				// Ctrl held. Example: wheel toward the user, Ctrl held and 8 items gives -160.
				int delta = (e.Delta < 0) ? -20 : 20;
				if((Control.ModifierKeys & Keys.Control) == Keys.Control)
					delta = delta * maxDropDownItems;

				ScrollablePanel scrollablePanel = ComboBoxPane.ScrollablePanel;
				scrollablePanel.ScrollPosition = new Point(0, scrollablePanel.ScrollPosition.Y + delta);
			}
		}

		private void TextBox_MouseDown(object sender, MouseEventArgs e)
		{
			RaisePanelMouseDown(e, TextBoxControl);
		}

		private void TextBox_MouseMove(object sender, MouseEventArgs e)
		{
			RaisePanelMouseMove(e, TextBoxControl);
		}

		private void TextBox_MouseUp(object sender, MouseEventArgs e)
		{
			RaisePanelMouseUp(e, TextBoxControl);
			
			// Completes the select-all that TextBox_GotFocus deferred for a mouse-initiated focus.
			if(e.Button == MouseButtons.Left && JustFocused)
			{
				textBoxElement.TextBox.SelectAll();
			}
			JustFocused = false;
		}

		#endregion // event handlers
	}
}
