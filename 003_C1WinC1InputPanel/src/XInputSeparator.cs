/*
 * Wraps a single RowPanel as a non-focusable separator whose look comes entirely from styles. Both
 * styling paths branch on IsHostedInMenu. In a menu, Width is set to -1 and the height is fixed: 3
 * zoomed pixels for a style set, or the height of the theme's back image. Outside a menu, the
 * component's custom style wraps a middle- or center-aligned style. A click raises the component's
 * Click.
 */
using System;
using C1.Framework;
namespace C1.Win.C1InputPanel
{
  internal class XInputSeparator : XInputElement
  {
    /// <summary>
    /// The separator line itself. Its size and style carry everything shown.
    /// </summary>
    private RowPanel m_separator;

    internal XInputSeparator(InputSeparator inputSeparator) : base(inputSeparator)
    {
    }

    protected override void Initialize()
    {
      base.Initialize();
      this.Focusable = false;

      this.m_separator = new RowPanel();
      this.Children.Add(this.m_separator);
    }

    internal override int ElementHeight
    {
      get
      {
        if (!this.m_separator.AutoHeight)
        {
          return this.m_separator.Height;
        }
        // -1 is reported while the separator sizes itself automatically.
        return -1;
      }
      set
      {
        this.m_separator.Height = value;
      }
    }

    internal override int ElementWidth
    {
      get
      {
        if (!this.m_separator.AutoWidth)
        {
          return this.m_separator.Width;
        }
        return -1;
      }
      set
      {
        this.m_separator.Width = value;
      }
    }

    internal override Element ContentElement
    {
      get
      {
        return this.m_separator;
      }
    }

    internal override void ApplyStyleSet(XStyleSet xss)
    {
      this.UpdateHW();
      InputStyle inputStyle = xss.InputStyle;

      // Menu separators take menu item styles and a fixed zoomed height of 3 instead of the
      // component's custom style.
      if (this.IsHostedInMenu)
      {
        this.Style = xss[XCoreStyles.SpreadContents];
        this.m_separator.Style = xss[XMenuStyles.ItemSeparator];
        this.Height = xss.Zoom(3);
        this.Width = -1;
      }
      else
      {
        CustomStyle style = this.InputComponent.Style;

        this.Style = style.GetElementStyle(this, xss[XCoreStyles.MiddleAlignedContents]);
        this.m_separator.Style = xss[XElementStyles.InputSeparator];
      }
    }

    internal override void ApplyTheme(InputTheme.StyleSet tss)
    {
      this.UpdateHW();
      if (this.IsHostedInMenu)
      {
        this.Style = tss[CoreStyles.OuterElement];
        this.m_separator.Style = tss[MenuStyles.ItemSeparator];
        // In a theme-styled menu, the height matches the separator style's back image.
        this.Height = this.m_separator.Style.BackImage.Height;
        this.Width = -1;
      }
      else
      {
        CustomStyle style = this.InputComponent.Style;

        this.Style = style.CustomizeStyle(tss[CoreStyles.CenterAlignedElement]);
        this.m_separator.Style = tss[CoreStyles.InputSeparator];
        // Padding is updated only outside a menu, after the customized style is assigned.
        this.UpdatePadding();
      }

    }

    public override void OnClick(EventArgs e)
    {
      this.InputComponent.RaiseClick(true);
    }

  }
}
