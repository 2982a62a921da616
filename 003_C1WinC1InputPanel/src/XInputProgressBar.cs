/*
 * Wraps a progress bar in an input element. Initialize builds a non-focusable element holding one
 * InputProgressBarElement with range 0 to 100 and value 0, and Value, Minimum and Maximum read and
 * write that inner element directly. Setting either bound drags the other bound and the value
 * along with it, so Minimum <= Value <= Maximum keeps holding, and a real change of Value raises
 * the component's ValueChanged. Styling comes from ApplyStyleSet for a custom style set or
 * ApplyTheme for a theme, and a flip of the enabled state reapplies the theme. Clicks on the inner
 * bar are forwarded to the component as a Click.
 */
using System;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
  internal class XInputProgressBar : XInputElement
  {
    /// <summary>
    /// Inner bar that holds the range and value. It is null until Initialize runs, which is why
    /// OnStateChanged checks it.
    /// </summary>
    private InputProgressBarElement ptPBar = null;
    private int m_step = 10;

    internal XInputProgressBar(InputProgressBar inputProgressBar)
      : base(inputProgressBar)
    {
    }

    protected override void Initialize()
    {
      base.Initialize();
      this.Focusable = false;

      this.ptPBar = new InputProgressBarElement(this);
      this.ptPBar.Maximum = 100;
      this.ptPBar.Minimum = 0;
      this.ptPBar.Value = 0;

      this.Children.Add(this.ptPBar);
    }

    internal int Value
    {
      get
      {
        return this.ptPBar.Value;
      }
      set
      {
        // Assigning the current value does nothing, so ValueChanged is raised only on a real
        // change.
        if (this.ptPBar.Value != value)
        {
          // Out-of-range values go to the InputUtil constraint helpers, which get the bound and
          // the property name for reporting.
          if (value < this.ptPBar.Minimum)
          {
            InputUtil.ConstraintGE((int)value, this.ptPBar.Minimum, "InputProgressBar.Value");
          }
          if (value > this.ptPBar.Maximum)
          {
            InputUtil.ConstraintLE((int)value, this.ptPBar.Maximum, "InputProgressBar.Value");
          }

          this.ptPBar.Value = value;
          this.InputProgressBar.RaiseValueChanged();
        }
      }
    }

    internal int Minimum
    {
      get
      {
        return this.ptPBar.Minimum;
      }
      set
      {
        if (this.ptPBar.Minimum != value)
        {
          // Example: with min 0, max 100 and value 50, setting Minimum to 150 first runs the
          // Maximum setter, which raises max to 150. The minimum then becomes 150, and Value is
          // pulled up from 50 to 150, which raises ValueChanged.
          if (this.ptPBar.Maximum < value)
          {
            this.Maximum = value;
          }
          this.ptPBar.Minimum = value;
          if (this.ptPBar.Value < value)
          {
            this.Value = value;
          }
        }
      }
    }

    internal int Maximum
    {
      get
      {
        return this.ptPBar.Maximum;
      }
      set
      {
        if (this.ptPBar.Maximum != value)
        {
          // Mirror of Minimum. Lowering Maximum below the current minimum first lowers Minimum,
          // and a value above the new maximum is then clamped down through the Value setter.
          if (this.ptPBar.Minimum > value)
          {
            this.Minimum = value;
          }
          this.ptPBar.Maximum = value;
          if (this.ptPBar.Value > value)
          {
            this.Value = value;
          }
        }
      }
    }

    internal int Step
    {
      get
      {
        return this.m_step;
      }
      set
      {
        this.m_step = value;
      }
    }

    internal override int ElementHeight
    {
      get
      {
        // -1 is reported while the inner bar sizes itself automatically.
        if (!this.ptPBar.AutoHeight)
        {
          return this.ptPBar.Height;
        }
        return -1;
      }
      set
      {
        this.ptPBar.Height = value;
      }
    }

    internal override int ElementWidth
    {
      get
      {
        if (!this.ptPBar.AutoWidth)
        {
          return this.ptPBar.Width;
        }
        return -1;
      }
      set
      {
        this.ptPBar.Width = value;
      }
    }

    internal override Element ContentElement
    {
      get
      {
        return this.ptPBar;
      }
    }

    protected override bool UpdateStyle(DynamicStyle ds, Element te)
    {
      InputStyle inputStyle = ((XStyleSet)ds.Owner).InputStyle;
      StyleColorSet colorSet = inputStyle.ColorSet;
      // Returns true only for the two progress bar style names it fills in. Any other name returns
      // false.
      switch (ds.Name)
      {
        case "ProgressBarInner" :
          ds.Border = new Thickness(1, 1, 1, 1);
          // Enabled and disabled states use different border colors and background brushes.
          if (this.IsEnabled == true)
          {
            ds.BorderBrush = colorSet.GetBrush(StyleColor.ProgressBarBorder);
            ds.BackBrushProvider = colorSet.GetBrushProvider(StyleColor.BoxBackground);
          }
          else
          {
            ds.BorderBrush = colorSet.GetBrush(StyleColor.ProgressBarDisabledBorder);
            ds.BackBrushProvider = colorSet.GetBrushProvider(StyleColor.BoxDisabledBackground);
          }
          break;

        case "ProgressBarProgress" :
          if (this.IsEnabled == true)
          {
            ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ProgressBar); 
          }
          else
          {
            ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(StyleBrush.ProgressBarDisabled);
          } 
          break;

        default :
          return false;
      }
      return true;
    }

    internal override void ApplyStyleSet(XStyleSet xss)
    {
      this.UpdateHW();
      InputStyle inputStyle = xss.InputStyle;
      CustomStyle style = this.InputComponent.Style;

      this.Style = style.GetElementStyle(this, xss[XElementStyles.ProgressBarOuter]);
      this.ptPBar.Style = xss[XElementStyles.ProgressBarInner];
      this.ptPBar.ProgressStyle = xss[XElementStyles.ProgressBarProgress];
    }

    internal override void ApplyTheme(InputTheme.StyleSet tss)
    {
      this.UpdateHW();
      CustomStyle style = this.InputComponent.Style;

      this.Style = style.CustomizeStyle(tss[CoreStyles.ProgressBar]);
      this.UpdatePadding();
      this.ptPBar.Style = tss[CoreStyles.ProgressBarElement];
      this.ptPBar.ProgressStyle = tss[CoreStyles.ProgressBarProgress];

      // When disabled, the theme styles are swapped for their Disabled variants after the normal
      // ones are assigned.
      if (this.IsEnabled != true)
      {
        this.ptPBar.Style = this.ptPBar.Style.Disabled;
        this.ptPBar.ProgressStyle = this.ptPBar.ProgressStyle.Disabled;
      }
    }

    protected override void OnStateChanged(Element.ElementFlags oldFlags)
    {
      if (this.ptPBar != null)
      {
        // This comparison is true only when the enabled state flipped. For example, the old flags
        // had Disabled set and the element is now Enabled. Other state changes, such as hot or
        // pressed, do not reapply the theme.
        if (this.Enabled == ((oldFlags & Element.ElementFlags.Disabled) == Element.ElementFlags.Disabled))
        {
          this.ReapplyTheme();
        }
      }
    }

    private InputProgressBar InputProgressBar
    {
      get
      {
        return (InputProgressBar)this.InputComponent;
      }
    }

    #region subclasses
    private class InputProgressBarElement : ProgressBarElement
    {
      private XInputProgressBar m_owner;

      internal InputProgressBarElement(XInputProgressBar owner)
        : base()
      {
        m_owner = owner;
        this.HitTestable = true;
      }

      public override void OnClick(EventArgs e)
      {
        // Clicking the bar raises the owning component's Click.
        m_owner.InputComponent.RaiseClick(true);
      }
    }


    #endregion
  }
}
