/*
 * Builds a radio button from nested elements: an InputRadioButtonElement holding a dock panel with
 * an image cell and a text cell, whose docking side follows CheckAlign. The inner element owns the
 * checked state. Checking it unchecks the other buttons of the InputRadioButton's group, raises
 * CheckedChanged, then raises SelectedIndexChanged on each group member. The two styling paths
 * swap what sits in the image cell. ApplyStyleSet uses a RowPanel around a drawn inner mark and
 * sets CustomMode to true. ApplyTheme uses an image element that picks a theme RadioButtonState
 * bitmap and sets CustomMode to false. Focus, Up/Down keys and mnemonics change the check, with
 * ReadOnly taken from the hosting panel.
 */
using System;
using System.Collections.Generic;
using C1.Framework;
using System.Drawing;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;

namespace C1.Win.C1InputPanel
{
  internal class XInputRadioButton : XInputElement
  {
    private InputRadioButtonElement m_radioBtn = null;
    private DockPanel m_radioBtnPanel = null;
    private RowPanel m_radioBtnImageCell = null;
    private RowPanel m_radioBtnTextCell = null;
    /// <summary>
    /// Replaced whenever the styling path changes, so other code reaches the current image through
    /// RadioButtonImageElement or ContentElement instead of holding it.
    /// </summary>
    private Element m_radioBtnImage = null;
    /// <summary>
    /// Inner check mark. It is shown only in the custom style-set path, where its brush is set by
    /// UpdateStyle for "RadioInnerImage".
    /// </summary>
    private Element m_radioImage = null;
    private TextElement m_textElement = null;
    private HorizontalAlignment m_checkAlign = HorizontalAlignment.Left;
    private string m_groupName = string.Empty;
    private bool m_tabStop = true;

    internal XInputRadioButton(InputRadioButton inputRadioButton)
      : base(inputRadioButton)
    {
    }

    protected override void Initialize()
    {
      base.Initialize();

      this.AutoEllipsis = true;
      // TabLocked starts cleared. Afterwards the Checked setter keeps it equal to the checked
      // state, and TabStop sets it to its own value.
      this.SetFlags(ElementFlags.TabLocked, false);

      this.m_radioBtn = new InputRadioButtonElement(this);
      this.m_radioBtnPanel = new DockPanel();
      
      this.m_radioBtnImageCell = new RowPanel();
      this.m_radioBtnTextCell = new RowPanel();

      // The image starts as a RowPanel and CustomMode is set to true below, so a first
      // ApplyStyleSet keeps this tree and a first ApplyTheme swaps it.
      this.m_radioBtnImage = new RowPanel();

      this.m_radioImage = new Element();
      this.m_textElement = new InputTextElement(this);
      this.m_textElement.Text = string.Empty;

      this.m_radioBtnImage.Children.Add(this.m_radioImage);
      this.m_radioBtnImageCell.Children.Add(this.m_radioBtnImage);
      this.m_radioBtnTextCell.Children.Add(this.m_textElement);
      this.m_radioBtnPanel.AddChild(this.m_radioBtnImageCell, DockStyle.Left);
      this.m_radioBtnPanel.AddChild(this.m_radioBtnTextCell, DockStyle.Fill);
      
      this.m_radioBtn.Children.Add(this.m_radioBtnPanel);
      this.Children.Add(this.m_radioBtn);
      this.CustomMode = true;
    }

    internal bool ReadOnly
    {
      get
      {
        C1InputPanel panel = this.InputComponent.InputPanel;
        // Without a hosting panel the button counts as editable.
        if (panel == null)
        {
          return false;
        }
        return panel.ReadOnly;
      }
    }

    internal bool Checked
    {
      get
      {
        return this.m_radioBtn.Checked;
      }
      set
      {
        this.m_radioBtn.Checked = value;
      }
    }

    internal string GroupName
    {
      get
      {
        return this.m_groupName;
      }
      set
      {
        // Null is stored as an empty string, so GroupName never returns null.
        if (value == null)
        {
          value = string.Empty;
        }
        this.m_groupName = value;
      }
    }

    internal string Text
    {
      get
      {
        return this.m_textElement.Text;
      }
      set
      {
        this.m_textElement.Text = value;
      }
    }

    internal Element RadioButtonImageElement
    {
      get
      {
        return this.m_radioBtnImage;
      }
    }

    internal override bool TabStop
    {
      get
      {
        return this.m_tabStop;
      }
      set
      {
        // Besides storing the value, TabStop writes it into the TabLocked flag. The Checked setter
        // overwrites that flag later.
        this.SetFlags(ElementFlags.TabLocked, value);
        this.m_tabStop = value;
      }
    }
       

    internal HorizontalAlignment CheckAlign
    {
      get
      {
        return this.m_checkAlign;
      }
      set
      {
        if (value != this.m_checkAlign)
        {
          this.m_checkAlign = value;
          // Reapplying the theme recomputes the dock side and text padding for the new alignment.
          this.ReapplyTheme();
        }
      }
    }

    internal override int ElementHeight
    {
      get
      {
        if (!this.m_radioBtn.AutoHeight)
        {
          return this.m_radioBtn.Height;
        }
        return -1;
      }
      set
      {
        this.m_radioBtn.Height = value;
      }
    }

    internal override int ElementWidth
    {
      get
      {
        if (!this.m_radioBtn.AutoWidth)
        {
          return this.m_radioBtn.Width;
        }
        return -1;
      }
      set
      {
        this.m_radioBtn.Width = value;
      }
    }

    internal override Element ContentElement
    {
      get
      {
        // The content element is the radio image, not the text.
        return this.m_radioBtnImage;
      }
    }

    internal override Element ToolTippedElement
    {
      get
      {
        return this.m_radioBtn;
      }
    }

    protected override bool UpdateStyle(DynamicStyle ds, Element te)
    {
      InputStyle inputStyle = ((XStyleSet)ds.Owner).InputStyle;
      StyleColorSet colorSet = inputStyle.ColorSet;
      switch (ds.Name)
      {
        case "RadioInnerImage" :
          // The inner mark gets a brush only when checked. Its precedence is disabled, then
          // pressed, then hot, then normal. When unchecked, the style is left unchanged but the
          // name still counts as handled.
          if (this.m_radioBtn.Checked == true)
          {
            StyleColor checkColor;
            if (this.m_radioBtn.IsEnabled == true)
            {
              if (this.m_radioBtn.IsPressed == true)
              {
                checkColor = StyleColor.CheckMarkPressed;
              }
              else if (this.m_radioBtn.IsHot == true)
              {
                checkColor = StyleColor.CheckMarkHot;
              }
              else
              {
                checkColor = StyleColor.CheckMark;
              }
            }
            else
            {
              checkColor = StyleColor.CheckMarkDisabled;
            }
            ds.BackBrushProvider = colorSet.GetBrushProvider(checkColor);
          }
          break;

        case "RadioButtonImage" :
          ds.Border = new Thickness(1);
          if (this.m_radioBtn.IsEnabled == true)
          {
            StyleColor borderColor;
            StyleBrush bgBrush;
            if (this.m_radioBtn.IsPressed == true)
            {
              borderColor = StyleColor.ButtonPressedBorder;
              bgBrush = StyleBrush.ButtonPressed;
            }
            else if (this.m_radioBtn.IsHot == true)
            {
              borderColor = StyleColor.ButtonHotBorder;
              bgBrush = StyleBrush.ButtonHot;
            }
            else
            {
              borderColor = StyleColor.ButtonBorder;
              bgBrush = StyleBrush.CheckBox;
            }
            ds.BorderBrush = colorSet.GetBrush(borderColor);
            ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(bgBrush);
          }
          else
          {
            ds.BorderBrush = colorSet.GetBrush(StyleColor.ButtonDisabledBorder);
            ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.CheckBoxDisabled);
          }
          break;

        // Enabled text passes the theme color through the component's custom style. Disabled text
        // uses the disabled color directly.
        case "NormalText" :
          if (this.IsEnabled == true)
          {
            ds.ForeColor = this.InputComponent.Style.GetForeColor(
              colorSet[StyleColor.Text]);
          }
          else
          {
            ds.ForeColor = colorSet[StyleColor.DisabledText];
          }
          break;

        default :
          return false;
      }
      return true;
    }

    internal override void ApplyStyleSet(XStyleSet xss)
    {
      // If ApplyTheme last put the theme image element in the cell, this rebuilds a RowPanel
      // around the existing inner mark and returns to custom mode.
      if (this.CustomMode == false)
      {
        this.m_radioBtnImage = new RowPanel();
        this.m_radioBtnImage.Children.Add(this.m_radioImage);
        this.m_radioBtnImageCell.Children.Clear();
        this.m_radioBtnImageCell.Children.Add(this.m_radioBtnImage);
        this.CustomMode = true;
      }

      this.UpdateHW();
      InputStyle inputStyle = xss.InputStyle;
      CustomStyle style = this.InputComponent.Style;

      this.Style = style.GetElementStyle(this, xss[XElementStyles.CheckRadio]);
      this.m_radioBtn.Style = xss[XCoreStyles.SpreadContents];
      this.m_radioBtnPanel.Style = xss[XCoreStyles.SpreadContents];
      this.m_radioBtnImageCell.Style = xss[XCoreStyles.ImageCell];

      this.m_radioBtnImage.Style = xss[XElementStyles.RadioButtonImage];
      this.m_radioBtnImage.Width = xss.Zoom(inputStyle.ConstSet[StyleConst.RadioBoxSize]);
      this.m_radioBtnImage.Height = xss.Zoom(inputStyle.ConstSet[StyleConst.RadioBoxSize]);

      this.m_radioImage.Style = xss[XElementStyles.RadioInnerImage];
      this.m_radioImage.Width = xss.Zoom(inputStyle.ConstSet[StyleConst.RadioMarkSize]);
      this.m_radioImage.Height = xss.Zoom(inputStyle.ConstSet[StyleConst.RadioMarkSize]);

      // margin between radio button and text
      C1InputPanel panel = xss.InputPanel; 
      // The zoomed ChildSpacing sets the gap between image and text. Its width is used for the
      // Left and Right alignments, and its height for Center, where the image sits above the text.
      Size padding = panel.ZoomSize(panel.ChildSpacing);

      switch (this.m_checkAlign)
      {
        case HorizontalAlignment.Left:
          // The style is cloned, so setting Padding changes only this copy and not the shared
          // entry in the style set. The dock is changed only when it differs.
          this.m_radioBtnTextCell.Style = xss[XElementStyles.CheckRadioLeft].Clone();
          this.m_radioBtnTextCell.Style.Padding = new Thickness(padding.Width, 0, 0, 0);
          if (this.m_radioBtnPanel.GetDock(this.m_radioBtnImageCell) != DockStyle.Left)
          {
            this.m_radioBtnPanel.SetDock(this.m_radioBtnImageCell, DockStyle.Left);
          }
          break;

        case HorizontalAlignment.Right:
          this.m_radioBtnTextCell.Style = xss[XElementStyles.CheckRadioRight].Clone();
          this.m_radioBtnTextCell.Style.Padding = new Thickness(0, 0, padding.Width, 0);
          if (this.m_radioBtnPanel.GetDock(this.m_radioBtnImageCell) != DockStyle.Right)
          {
            this.m_radioBtnPanel.SetDock(this.m_radioBtnImageCell, DockStyle.Right);
          }
          break;

        case HorizontalAlignment.Center:
          // Center docks the image at the top, and the text cell gets top padding.
          this.m_radioBtnTextCell.Style = xss[XElementStyles.CheckRadioTop].Clone();
          this.m_radioBtnTextCell.Style.Padding = new Thickness(0, padding.Height, 0, 0);
          if (this.m_radioBtnPanel.GetDock(this.m_radioBtnImageCell) != DockStyle.Top)
          {
            this.m_radioBtnPanel.SetDock(this.m_radioBtnImageCell, DockStyle.Top);
          }
          break;
      }
      this.m_textElement.Style = style.GetTextStyle(
        xss[XCoreStyles.NormalText], false);
    }

    internal override void ApplyTheme(InputTheme.StyleSet tss)
    {
      // Clearing the old RowPanel's children detaches the inner mark, so ApplyStyleSet can later
      // add it to a fresh RowPanel.
      if (this.CustomMode == true)
      {
        this.m_radioBtnImage.Children.Clear();
        this.m_radioBtnImage = new InputRadioButtonImageElement();
        this.m_radioBtnImageCell.Children.Clear();
        this.m_radioBtnImageCell.Children.Add(this.m_radioBtnImage);
        this.CustomMode = false;
      }

      this.UpdateHW();
      CustomStyle style = this.InputComponent.Style;

      this.Style = style.CustomizeStyle(tss[CoreStyles.CheckRadio]);
      this.UpdatePadding();
      // Button's outer element
      this.m_radioBtn.Style = tss[CoreStyles.OuterElement];
      this.m_radioBtnPanel.Style = tss[CoreStyles.OuterElement];
      this.m_radioBtnImageCell.Style = tss[CoreStyles.ImageCell];

      // The theme image is a fixed 13x13 box, scaled by the zoom.
      this.m_radioBtnImage.Size = tss.ZoomSize(13, 13);
      this.m_radioBtnImage.Style = tss[CoreStyles.CheckRadioImage];

      // margin between radio button and text
      C1InputPanel panel = tss.InputPanel;
      Size padding = panel.ZoomSize(panel.ChildSpacing);

      switch (this.m_checkAlign)
      {
        case HorizontalAlignment.Left:
          this.m_radioBtnTextCell.Style = tss[CoreStyles.CheckRadioLeft].Clone();
          this.m_radioBtnTextCell.Style.Padding = new Thickness(padding.Width, 0, 0, 0);
          if (this.m_radioBtnPanel.GetDock(this.m_radioBtnImageCell) != DockStyle.Left)
          {
            this.m_radioBtnPanel.SetDock(this.m_radioBtnImageCell, DockStyle.Left);
          }
          break;

        case HorizontalAlignment.Right:
          this.m_radioBtnTextCell.Style = tss[CoreStyles.CheckRadioRight].Clone();
          this.m_radioBtnTextCell.Style.Padding = new Thickness(0, 0, padding.Width, 0);
          if (this.m_radioBtnPanel.GetDock(this.m_radioBtnImageCell) != DockStyle.Right)
          {
            this.m_radioBtnPanel.SetDock(this.m_radioBtnImageCell, DockStyle.Right);
          }
          break;

        case HorizontalAlignment.Center:
          this.m_radioBtnTextCell.Style = tss[CoreStyles.CheckRadioTop].Clone();
          this.m_radioBtnTextCell.Style.Padding = new Thickness(0, padding.Height, 0, 0);
          if (this.m_radioBtnPanel.GetDock(this.m_radioBtnImageCell) != DockStyle.Top)
          {
            this.m_radioBtnPanel.SetDock(this.m_radioBtnImageCell, DockStyle.Top);
          }
          break;
      }
      this.m_textElement.Style = style.CustomizeTextStyle(tss, this, true);
    }


    internal override void DrawFocusRectangle(Graphics g, C1InputPanel panel)
    {
      Color foreColor;
      Color backColor;

      // Focus colors come from the custom input style or from the theme, matching whichever
      // styling path the panel uses.
      if (panel.CustomStyle == true)
      {
        InputStyle inputStyle = panel.InputStyle;
        foreColor = inputStyle.ColorSet[StyleColor.Text];
        backColor = inputStyle.BrushSet.GetBrushProvider(StyleBrush.Panel).GetBrushColor();
      }
      else
      {
        InputTheme.StyleSet tss = panel.ThemeStyleSet;
        foreColor = tss[CoreStyles.OuterText].ForeColor;
        backColor = tss[CoreStyles.InputPanel].BackColor;
      }

      Rectangle bounds = panel.GetBounds(this.m_textElement);

      // The focus rectangle surrounds only the text. Example: text bounds (10, 5, 40, 15) become
      // (8, 5, 44, 16).
      bounds.Inflate(2, 0);
      bounds.Height += 1;

      ControlPaint.DrawFocusRectangle(g, bounds, foreColor, backColor);
    }

    public override void OnGotFocus(EventArgs e)
    {
      // Focusing an unchecked, editable button checks it and raises Click, so tabbing into a radio
      // button selects it.
      if (!this.Checked)
      {
        if (!this.ReadOnly)
        {
          this.Checked = true;
          this.InputRadioButton.RaiseClick(true);
        }
      }
      this.m_radioBtn.IsHot = true;
      base.OnGotFocus(e);

      C1InputPanel inputPanel = this.HostControl as C1InputPanel;

      // GotFocus is not raised while the host panel has PendingFocus set.
      if (inputPanel == null || inputPanel.PendingFocus == false)
      {
        this.InputComponent.RaiseGotFocus();
      }
    }

    public override void OnLostFocus(EventArgs e)
    {
      this.m_radioBtn.IsHot = false;
      C1InputPanel panel = this.InputComponent.InputPanel;
      if (panel != null)
      {
        Rectangle bounds = panel.GetBounds(this.m_textElement);

        // The invalidated area is slightly larger than the drawn focus rectangle, so the old
        // rectangle is fully repainted.
        bounds.Inflate(2, 1);
        bounds.Height += 1;

        panel.Invalidate(bounds);
      }
      this.InputComponent.RaiseLostFocus();
    }

    public override bool IsInputKey(Keys keyData)
    {
      // Up and Down are claimed as input keys, so OnKeyDown receives them for moving within the
      // group.
      if ((keyData == Keys.Up) || (keyData == Keys.Down))
      {
        return true;
      }
      return base.IsInputKey(keyData);
    }

    public override void OnKeyDown(KeyEventArgs e)
    {
      // Component KeyDown handlers run first. Up/Down navigation happens only if they leave the
      // event unhandled.
      this.InputComponent.RaiseKeyDown(e);

      if (e.Handled == false)
      {
        if (e.KeyData == Keys.Up)
        {
          this.MovePrevious();
          e.Handled = true;
        }
        else if (e.KeyData == Keys.Down)
        {
          this.MoveNext();
          e.Handled = true;
        }
      }
    }

    public override void OnKeyPress(KeyPressEventArgs e)
    {
      this.InputComponent.RaiseKeyPress(e);

      base.OnKeyPress(e);
    }

    internal override bool WantsMnemonic(char charCode)
    {
      // Responds only while visible and enabled, and only to a mnemonic character marked in Text.
      return (this.IsVisible == true) && (this.IsEnabled == true)
          && Control.IsMnemonic(charCode, this.Text);
    }

    internal override bool ProcessMnemonic(char charCode)
    {
      // A mnemonic acts like a click on the inner button element.
      this.m_radioBtn.PerformClick();
      return true;
    }

    internal InputRadioButton InputRadioButton
    {
      get
      {
        return (InputRadioButton)this.InputComponent;
      }
    }

    private void MovePrevious()
    {
      if (this.ReadOnly == false)
      {
        InputRadioButton inputButton = this.InputRadioButton;

        // UpdateGroup runs before ButtonIndex and Buttons are read. The scan walks backward and
        // skips hidden or disabled buttons. Example: current index 2 with button 1 disabled clicks
        // button 0. If no button before this one is eligible, nothing happens.
        inputButton.UpdateGroup();
        int btnIndex = inputButton.ButtonIndex - 1;
        List<InputRadioButton> buttons = inputButton.Buttons;
        XInputElement xie = null;

        while (btnIndex >= 0) 
        {
          xie = buttons[btnIndex].XInputElement;
          if (xie.IsVisible == true && xie.IsEnabled == true)
          {
            break;
          }
          btnIndex--;
        }

        // btnIndex stays non-negative only when the loop stopped on an eligible button, so xie is
        // that button here.
        if (btnIndex >= 0) 
        {
          ((XInputRadioButton)xie).m_radioBtn.PerformClick();
        }
      }
    }

    private void MoveNext()
    {
      if (this.ReadOnly == false)
      {
        InputRadioButton inputButton = this.InputRadioButton;

        inputButton.UpdateGroup();
        // Mirror of MovePrevious: scans forward from the next index and clicks the first visible,
        // enabled button.
        int btnIndex = inputButton.ButtonIndex + 1;
        List<InputRadioButton> buttons = inputButton.Buttons;
        XInputElement xie = null;

        while (btnIndex < buttons.Count)
        {
          xie = buttons[btnIndex].XInputElement;
          if (xie.IsVisible == true && xie.IsEnabled == true)
          {
            break;
          }
          btnIndex++;
        }

        if (btnIndex < buttons.Count)
        {
          ((XInputRadioButton)xie).m_radioBtn.PerformClick();
        }
      }
    }

    #region subclasses
    private class InputRadioButtonElement : InputBaseButtonElement
    {
      private XInputRadioButton m_owner;
      private bool m_checked = false;

      internal InputRadioButtonElement(XInputRadioButton owner)
        : base(owner.InputComponent)
      {
        this.m_owner = owner;
      }

      internal bool Checked
      {
        get
        {
          return m_checked;
        }
        set
        {
          if (value != m_checked)
          {
            m_checked = value;
            // TabLocked follows the checked state.
            m_owner.SetFlags(ElementFlags.TabLocked, value);

            // While the component is initializing, only the field and flag are set. No events are
            // raised and other buttons are left alone.
            if (this.m_owner.InputComponent.Initializing == false)
            {
              InputRadioButton inputButton = m_owner.InputRadioButton;

              if (value == false)
              {
                inputButton.RaiseCheckedChanged();
                this.Update();
              }
              else
              {
                // to make binding with enum points working we need to uncheck other radio buttons 
                // and then fire valueChanged event
                inputButton.UpdateGroup();
                int btnIndex = inputButton.ButtonIndex;
                List<InputRadioButton> buttons = inputButton.Buttons;
                int btnCount = buttons.Count;

                // The other buttons are unchecked before this button raises CheckedChanged and
                // before the SelectedIndexChanged loop.
                for (int i = 0; i < btnCount; i++)
                {
                  if (i != btnIndex)
                  {
                    // this will cause recursive calls
                    buttons[i].Checked = false;
                  }
                }

                // Hot is cleared while the events run. It is restored when the owner is focused or
                // the pointer is over the button, and otherwise the image is just invalidated.
                this.IsHot = false;
                inputButton.RaiseCheckedChanged();

                // Every button in the group, including this one, raises SelectedIndexChanged.
                for (int i = 0; i < btnCount; i++)
                {
                  buttons[i].RaiseSelectedIndexChanged();
                }

                if (m_owner.Focused == true || InputUtil.IsElementHot(this))
                  this.IsHot = true;
                else
                  this.Update();
              }
            }
          }
        }
      }

      /// <summary>
      /// When editable, an unchecked button is checked and Click raised, but only if TabStop is off
      /// or focus could be taken. When read-only, a checked button only takes focus, and an
      /// unchecked one does nothing.
      /// </summary>
      protected override void OnClick()
      {
        if (this.CanClick() == true)
        {
          if (this.m_owner.ReadOnly == false)
          {
            if (this.Checked == false)
            {
              if (this.m_owner.TabStop == false || this.m_owner.FocusIfAvailable(false) == true)
              {
                this.Checked = true;
                this.m_owner.InputRadioButton.RaiseClick(true);
              }
            }
          }
          else
          {
            if (this.Checked == true)
            {
              this.m_owner.FocusIfAvailable(true);
            }
          }
        }
      }

      public override void OnMouseUp(MouseEventArgs e)
      {
        // A click happens only when the left button is released while pressed. Pressed is cleared
        // afterwards.
        if (this.IsPressed == true && e.Button == MouseButtons.Left)
        {
          this.OnClick();
          this.IsPressed = false;
        }
      }

      public override void OnMouseLeave(EventArgs e)
      {
        // The hot look stays while the owner has focus.
        if (this.m_owner.Focused == false)
        {
          this.IsHot = false;
        }
      }

      protected override void OnStateChanged(Element.ElementFlags oldFlags)
      {
        // m_owner is assigned only after the base constructor returns, hence the null check.
        if (this.m_owner != null)
        {
          // Pressed and hot changes are copied to the owner and announced only when the flag
          // actually changed.
          if (this.IsPressed != ((oldFlags & Element.ElementFlags.Pressed) == Element.ElementFlags.Pressed))
          {
            this.m_owner.IsPressed = this.IsPressed;
            this.m_owner.OnPressedChanged();
          }
          if (this.IsHot != ((oldFlags & Element.ElementFlags.Hot) == Element.ElementFlags.Hot))
          {
            this.m_owner.IsHot = this.IsHot;
            this.m_owner.OnHotChanged();
          }
          this.Update();
        }
      }

      internal Image GetRadioButtonImage(RadioButtonState state)
      {
        C1InputPanel panel = this.m_owner.InputComponent.InputPanel;
        if (panel != null)
        {
          // Returns null when there is no hosting panel.
          return panel.ThemeStyleSet.Theme.GetRadioButtonImage(state);
        }
        return null;
      }

      private void Update()
      {

        if (this.m_owner.RadioButtonImageElement != null)
        {
          this.m_owner.RadioButtonImageElement.Invalidate();
        }
      }
    }

    private class InputRadioButtonImageElement : ContentElement
    {
      public override object GetValue()
      {
        InputRadioButtonElement button = 
          (InputRadioButtonElement)this.GetParentOfType(typeof(InputRadioButtonElement));
        // Picks the unchecked state first, with precedence disabled, then pressed, then hot, then
        // normal. Adding 4 moves it to the matching checked state in RadioButtonState. Example:
        // hot and checked gives UncheckedHot (2) + 4 = CheckedHot (6).
        int state = (int)RadioButtonState.UncheckedNormal;

        if (button.IsEnabled == false)
        { 
          state = (int)RadioButtonState.UncheckedDisabled;
        }
        else if (button.IsPressed == true)
        {
          state = (int)RadioButtonState.UncheckedPressed;
        }
        else if (button.IsHot == true)
        {
          state = (int)RadioButtonState.UncheckedHot;
        }

        if (button.Checked == true)
        {
          state += 4;
        }
        return button.GetRadioButtonImage((RadioButtonState)state);
      }

    }
    #endregion
  }
}
