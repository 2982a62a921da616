using System;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;
using System.Xml;
using System.Globalization;
using C1.Win.C1InputPanel.Localization;
using C1.Win.C1InputPanel.Util;

namespace C1.Win.C1InputPanel
{
    /// <summary>
    /// Represents a Windows progress bar control. 
    /// </summary>
    [DefaultEvent("ValueChanged")]
    public class InputProgressBar : InputComponent
    {
        /// <summary>
        /// Occurs when the current Value changes.
        /// </summary>
        [C1Category("Action")]
        [C1Description("InputProgressBar.ValueChanged", "Fires when the current Value changes.")]
        public event EventHandler ValueChanged;

        /// <summary>
        /// Raises the ValueChanged event.
        /// </summary>
        /// <param name="e">An EventArgs that the contains event data.</param>
        protected virtual void OnValueChanged(EventArgs e)
        {
            // Raises the event only when at least one handler is attached.
            if (ValueChanged != null)
                ValueChanged(this, e);
        }

        internal void RaiseValueChanged()
        {
            // Nothing is raised after disposal, so late updates do not reach handlers of a
            // disposed item.
            if (IsDisposed)
                return;
            // Handlers of ValueChanged run before the binding is told of the change.
            OnValueChanged(EventArgs.Empty);
            RaiseBoundValueChanged(EventArgs.Empty);
        }

        /// <summary>        
        /// Occurs when the component is validating.         
        /// </summary>
        [Browsable(false), EditorBrowsable(EditorBrowsableState.Never)] 
        public new event CancelEventHandler Validating;

        /// <summary>        
        /// Occurs when the component is finished validating.        
        /// </summary>
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public new event EventHandler Validated;

        /// <summary>
        /// Occurs when a key is pressed while the control has focus.
        /// </summary>
        [Browsable(false), EditorBrowsable(EditorBrowsableState.Never)]
        public new event KeyEventHandler KeyDown;

        /// <summary>
        /// Occurs when a key is pressed while the control has focus.
        /// </summary>
        [Browsable(false), EditorBrowsable(EditorBrowsableState.Never)]
        public new event KeyPressEventHandler KeyPress;

        /// <summary>
        /// Occurs when a key is released while the control has focus.
        /// </summary>
        [Browsable(false), EditorBrowsable(EditorBrowsableState.Never)]
        public new event KeyEventHandler KeyUp;

        /// <summary>
        /// Occurs when the component gets focus.
        /// </summary>
        [Browsable(false), EditorBrowsable(EditorBrowsableState.Never)]
        public new event EventHandler GotFocus;

        /// <summary>
        /// Occurs when the component loses focus.
        /// </summary>
        [Browsable(false), EditorBrowsable(EditorBrowsableState.Never)]
        public new event EventHandler LostFocus;

        /// <summary>
        /// Occurs when the Text property value changes.
        /// </summary>
        [Browsable(false), EditorBrowsable(EditorBrowsableState.Never)]
        public new event EventHandler TextChanged;

        /// <summary>
        /// Occurs when value changes and the component loses focus.
        /// </summary>
        [Browsable(false), EditorBrowsable(EditorBrowsableState.Never)]
        public new event EventHandler ChangeCommitted;

        /// <summary>
        /// Occurs when the changing value is cancelled using the ESC key.
        /// </summary>
        [Browsable(false), EditorBrowsable(EditorBrowsableState.Never)]
        public new event EventHandler ChangeCanceled;

        internal override void CreateElement()
        {
            // The element gets no tab stop, so the bar is skipped when focus moves by keyboard.
            // The TabStop setter below keeps it that way.
            XInputElement = new XInputProgressBar(this);
            XInputElement.TabStop = false;
        }

        internal XInputProgressBar XInputProgressBar
        {
            get
            {
                return (XInputProgressBar)XInputElement;
            }
        }

        protected override int DefaultElementWidth
        {
            get
            { 
                return 100;
            }
        }

        protected override int DefaultElementHeight
        {
            get
            {
                return 15;
            }
        }

        /// <summary>
        /// The item's default size is 6 pixels wider and taller than the element's default of 100
        /// by 15.
        /// </summary>
        protected override int DefaultWidth
        {
            get
            {
                return 106;
            }
        }

        protected override int DefaultHeight
        {
            get
            {
                return 21;
            }
        }

        /// <summary>
        /// Gets or sets the current position of the progress bar.
        /// </summary>
        [DefaultValue(0)]
        [C1Category("Behavior")]
        [C1Description("InputProgressBar.Value", "The current value of the InputProgressBar.")]
        public int Value
        {
            get
            {
                return XInputProgressBar.Value;
            }
            set
            {
                XInputProgressBar.Value = value;
            }
        }

        /// <summary>
        /// Gets or sets the lower bound of the range this progress bar is working with.
        /// </summary>
        [DefaultValue(0)]
        [C1Category("Behavior")]
        [C1Description("InputProgressBar.Minimum", "The minimum value of the progress bar range.")]
        [RefreshProperties(RefreshProperties.Repaint)]
        public int Minimum
        {
            get
            {
                return XInputProgressBar.Minimum;
            }
            set
            {
                XInputProgressBar.Minimum = value;
            }
        }

        /// <summary>
        /// Gets or sets the upper bound of the range this progress bar is working with. 
        /// </summary>
        [DefaultValue(100)]
        [C1Category("Behavior")]
        [C1Description("InputProgressBar.Maximum", "The maximum value of the progress bar range.")]
        [RefreshProperties(RefreshProperties.Repaint)]
        public int Maximum
        {
            get
            {
                return XInputProgressBar.Maximum;
            }
            set
            {
                XInputProgressBar.Maximum = value;
            }
        }

        /// <summary>
        /// Gets or sets the amount to increment the current position by when the PerformStep() method is called.
        /// </summary>
        [DefaultValue(10)]
        [C1Category("Behavior")]
        [C1Description("InputProgressBar.Step", "The amount to increment current value of the progress bar by when the PerformStep() method is called.")]
        public int Step
        {
            get
            {
                return XInputProgressBar.Step;
            }
            set
            {
                XInputProgressBar.Step = value;
            }
        }

        /// <summary>
        /// When no vertical alignment is set, the bar is centred in its row.
        /// </summary>
        protected override InputContentAlignment NotSetVerticalAlign
        {
            get
            {
                return InputContentAlignment.Center;
            }
        }

        protected override Padding DefaultPadding
        {
            get
            {
                return new Padding(2);
            }
        }

        public override object BoundValue
        {
            get
            {
                return Value;
            }
            set
            {
                // A null is treated like DBNull. Both leave Value unchanged instead of resetting
                // it.
                if (value == null)
                    value = DBNull.Value;

                // An int is assigned directly without conversion.
                if (value is int)
                    Value = (int)value;
                else if (!(value is DBNull))
                    if (value is IConvertible)
                    {
                        Value = ((IConvertible)value).ToInt32(CultureInfo.CurrentCulture);
                    } 
            }
        }

        internal override NewItemType GetItemType()
        {
            return NewItemType.InputProgressBar;
        }

        internal override void Load(XmlNode node)
        {            
            // TabStop, Text and Font are left out of the common settings because this item ignores
            // assignments to them. Save excludes the same set.
            LoadCommonProperties(node, ExcludedProperties.TabStop | ExcludedProperties.Text | ExcludedProperties.Font);
            // Minimum and Maximum are assigned before Value so that Value is set against the
            // loaded range, not the one left from before. Keep this order.
            Minimum = InputUtil.Read(node, "minimum", 0);
            Maximum = InputUtil.Read(node, "maximum", 100);
            Value = InputUtil.Read(node, "value", 0);
            Step = InputUtil.Read(node, "step", 10);
        }

        internal override void Save(XmlWriter writer)
        {
            writer.WriteStartElement("progressBar");
            SaveCommonProperties(writer, ExcludedProperties.TabStop | ExcludedProperties.Text | ExcludedProperties.Font);
            // Each default here matches the default Load reads with and the DefaultValue attribute
            // on the property. Change all three together, or a saved layout may reload with
            // different values.
            InputUtil.Write(writer, "minimum", Minimum, 0);
            InputUtil.Write(writer, "maximum", Maximum, 100);
            InputUtil.Write(writer, "value", Value, 0);
            InputUtil.Write(writer, "step", Step, 10);
            writer.WriteEndElement();
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public override bool TabStop
        {
            get
            {
                return base.TabStop;
            }
            // Assignments are ignored, so the getter always returns the base value.
            set
            {

            }
        }

        /// <summary>
        /// The text of the progress bar.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Bindable(false)]
        [Localizable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public override string Text
        {
            get
            {
                return base.Text;
            }
            // Assignments are ignored because the bar shows no text. Designer serialization of
            // this property is also hidden.
            set
            {

            }
        }

        /// <summary>
        /// The font of the progress bar.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Localizable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public new Font Font
        {
            get
            {
                return base.Font;
            }
            // Assignments are ignored because no text is drawn with this font.
            set
            {

            }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [Localizable(false)]
        public override bool FontPadding
        {
            get
            {
                return base.FontPadding;
            }
            // Assignments are ignored. The setting is hidden for the same reason as Font.
            set
            {

            }
        }

        /// <summary>
        /// The foreground color of the progress bar.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public new Color ForeColor
        {
            get
            {
                return base.ForeColor;
            }
            // Assignments are ignored because there is no text to colour.
            set
            {

            }
        }

        /// <summary>
        /// Advances the current position of the progress bar by the amount of the Step property. 
        /// </summary>
        public void PerformStep()
        {
            Increment(Step);
        }

        /// <summary>
        /// Advances the current position of the progress bar by the specified amount. 
        /// </summary>
        /// <param name="value">The amount by which to increment the progress bar's current Value property. </param>
        public void Increment(int value)
        {
            // The sum is clamped to the current range, Maximum last, so if Minimum exceeds Maximum
            // the result is Maximum. Example: Value 95, Step 10, range 0 to 100 gives 105, stored
            // as 100. A negative amount moves backward and stops at Minimum.
            int newValue = Value + value;
            if (newValue < Minimum)
                newValue = Minimum;
            if (newValue > Maximum)
                newValue = Maximum;
            Value = newValue;
        }
    }
}
