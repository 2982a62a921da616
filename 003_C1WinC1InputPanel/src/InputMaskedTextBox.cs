using System;
using System.Xml;
using System.Drawing.Design;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Windows.Forms.Layout;
using System.Windows.Forms.Design;

using C1.Win.C1InputPanel.Localization;

namespace C1.Win.C1InputPanel
{
    /// <summary>
    /// An editor to insert and edit a masked text box.
    /// </summary>
    [DefaultEvent("TextChanged")]
    public class InputMaskedTextBox : InputComponent
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="InputMaskedTextBox"/> class.
        /// </summary>
        public InputMaskedTextBox()
            : base()
        {
        }

        internal override void CreateElement()
        {
            // A new element is created each time this is called, and the MaskedTextBox used by
            // every property comes from it.
            XInputElement = new XInputMaskedTextBox(this);
        }

        XInputMaskedTextBox XInputMaskedTextBox
        {
            // The cast assumes CreateElement set an XInputMaskedTextBox. Any other element type
            // throws InvalidCastException on first use.
            get { return (XInputMaskedTextBox)XInputElement; }
        }

        #region Load and Save

        /// <summary>
        /// Attributes missing from the node fall back to the same defaults that Save leaves out, so
        /// a field saved with all defaults loads back unchanged.
        /// </summary>
        internal override void Load(XmlNode node)
        {
            base.LoadCommonProperties(node, ExcludedProperties.None);

            // Mask is applied before the prompt and format settings below, so they act on the
            // loaded mask rather than the one left from before.
            Mask = InputUtil.Read(node, "mask", string.Empty);
            // Only the first character of the attribute is used. For example, "#x" gives '#', and
            // an empty or missing value gives '_', which is the default Save never writes.
            string val = InputUtil.Read(node, "promptChar", string.Empty);
            if (val.Length > 0)
            {
                PromptChar = val[0];
            }
            else
            {
                PromptChar = '_';
            }
            ResetOnPrompt = InputUtil.Read(node, "resetOnPrompt", true);
            AllowPromptAsInput = InputUtil.Read(node, "allowPromptAsInput", true);
            HidePromptOnLeave = InputUtil.Read(node, "hidePromptOnLeave", false);
            AsciiOnly = InputUtil.Read(node, "asciiOnly", false);
            BeepOnError = InputUtil.Read(node, "beepOnError", false);
            val = InputUtil.Read(node, "insertKeyMode", string.Empty);
            if (val.Length > 0)
            {
                // Enum.Parse is case-sensitive and throws on a name it does not know, so a bad
                // attribute value stops the load here. Numeric strings such as "1" are accepted as
                // well.
                InsertKeyMode = (InsertKeyMode)Enum.Parse(typeof(InsertKeyMode), val);
            }
            else
            {
                InsertKeyMode = InsertKeyMode.Default;
            }
            SkipLiterals = InputUtil.Read(node, "skipLiterals", true);
            // After AllowPromptAsInput and AsciiOnly: Mono's setters of those two make a new mask
            // provider, which drops this setting.
            ResetOnSpace = InputUtil.Read(node, "resetOnSpace", true);
            val = InputUtil.Read(node, "cutCopyMaskFormat", string.Empty);
            if (val.Length > 0)
            {
                CutCopyMaskFormat = (MaskFormat)Enum.Parse(typeof(MaskFormat), val);
            }
            else
            {
                CutCopyMaskFormat = MaskFormat.IncludeLiterals;
            }
            val = InputUtil.Read(node, "textMaskFormat", string.Empty);
            if (val.Length > 0)
            {
                TextMaskFormat = (MaskFormat)Enum.Parse(typeof(MaskFormat), val);
            }
            else
            {
                TextMaskFormat = MaskFormat.IncludeLiterals;
            }
            // This goes through the ReadOnly setter, so UpdateReadOnly runs only if the loaded
            // value differs from the current one.
            ReadOnly = InputUtil.Read(node, "readOnly", false);
            val = InputUtil.Read(node, "textAlign", string.Empty);
            if (val.Length > 0)
            {
                TextAlign = (HorizontalAlignment)Enum.Parse(typeof(HorizontalAlignment), val);
            }
            else
            {
                TextAlign = System.Windows.Forms.HorizontalAlignment.Left;
            }
        }

        /// <summary>
        /// Each value is written only when it differs from its default. Load must keep the same
        /// defaults ('_', Default, IncludeLiterals, Left, and the bool defaults here) or omitted
        /// values will come back different.
        /// </summary>
        internal override void Save(XmlWriter writer)
        {
            writer.WriteStartElement("maskedTextBox");
            base.SaveCommonProperties(writer, ExcludedProperties.None);

            InputUtil.Write(writer, "mask", Mask, string.Empty);
            // The prompt character is written as a single-character string, and Load reads back
            // only its first character.
            if (PromptChar != '_')
            {
                writer.WriteAttributeString("promptChar", PromptChar.ToString());
            }
            InputUtil.Write(writer, "resetOnPrompt", ResetOnPrompt, true);
            InputUtil.Write(writer, "resetOnSpace", ResetOnSpace, true);
            InputUtil.Write(writer, "allowPromptAsInput", AllowPromptAsInput, true);
            InputUtil.Write(writer, "hidePromptOnLeave", HidePromptOnLeave, false);
            InputUtil.Write(writer, "asciiOnly", AsciiOnly, false);
            InputUtil.Write(writer, "beepOnError", BeepOnError, false);
            if (InsertKeyMode != InsertKeyMode.Default)
            {
                // Enum values are written by name, so Load can parse them back with Enum.Parse.
                // Renaming an enum member would break files saved earlier.
                writer.WriteAttributeString("insertKeyMode", InsertKeyMode.ToString());
            }
            InputUtil.Write(writer, "skipLiterals", SkipLiterals, true);
            if (this.CutCopyMaskFormat != MaskFormat.IncludeLiterals)
            {
                writer.WriteAttributeString("cutCopyMaskFormat", this.CutCopyMaskFormat.ToString());
            }
            if (this.TextMaskFormat != MaskFormat.IncludeLiterals)
            {
                writer.WriteAttributeString("textMaskFormat", this.TextMaskFormat.ToString());
            }
            InputUtil.Write(writer, "readOnly", ReadOnly, false);
            if (this.TextAlign != System.Windows.Forms.HorizontalAlignment.Left)
            {
                writer.WriteAttributeString("textAlign", this.TextAlign.ToString());
            }

            writer.WriteEndElement();
        }

        #endregion

        #region public properties...

        /// <summary>
        /// Whether the prompt character is valid as input.
        /// </summary>
        [DefaultValue(true)]
        [C1Description("InputMaskedTextBox.AllowPromptAsInput", "Indicates whether the prompt character is valid as input.")]
        [C1Category("Behavior")]
        public bool AllowPromptAsInput
        {
            get { return MaskedTextBox.AllowPromptAsInput; }
            set { MaskedTextBox.AllowPromptAsInput = value; }
        }

        /// <summary>
        /// Whether only ASCII characters are accepted as valid input.
        /// </summary>
        [DefaultValue(false)]
        [C1Description("InputMaskedTextBox.AsciiOnly", "Indicates whether only ASCII characters are accepted as valid input.")]
        [C1Category("Behavior")]
        [RefreshProperties(RefreshProperties.Repaint)]
        public bool AsciiOnly
        {
            get { return MaskedTextBox.AsciiOnly; }
            set { MaskedTextBox.AsciiOnly = value; }
        }

        /// <summary>
        /// Determines whether the masked text box beeps when an invalid character is typed.
        /// </summary>
        [DefaultValue(false)]
        [C1Description("InputMaskedTextBox.BeepOnError", "Indicates whether the masked text box will beep when an invalid character is typed.")]
        [C1Category("Behavior")]
        public bool BeepOnError
        {
            get { return MaskedTextBox.BeepOnError; }
            set { MaskedTextBox.BeepOnError = value; }
        }

        /// <summary>
        /// Indicates whether the text to be copied to the clipboard includes literals and/or prompt characters.
        /// </summary>
        [DefaultValue(MaskFormat.IncludeLiterals)]
        [C1Description("InputMaskedTextBox.CutCopyMaskFormat", "Indicates whether the text to be copied to the clipboard includes literals and/or prompt characters.")]
        [C1Category("Behavior")]
        [RefreshProperties(RefreshProperties.Repaint)]
        public MaskFormat CutCopyMaskFormat
        {
            get 
            { 
                return MaskedTextBox.CutCopyMaskFormat; 
            }
            set 
            { 
                MaskedTextBox.CutCopyMaskFormat = value; 
            }
        }

        /// <summary>
        /// Indicates whether the prompt characters in the input mask are hidden when the masked text box loses focus.
        /// </summary>
        [DefaultValue(false)]
        [C1Description("InputMaskedTextBox.HidePromptOnLeave", "Indicates whether the prompt characters in the input mask are hidden when the masked text box loses focus.")]
        [C1Category("Behavior")]
        [RefreshProperties(RefreshProperties.Repaint)]
        public bool HidePromptOnLeave
        {
            get { return MaskedTextBox.HidePromptOnLeave; }
            set { MaskedTextBox.HidePromptOnLeave = value; }
        }

        /// <summary>
        /// Indicates the text insertion mode of the masked text box.
        /// </summary>
        [DefaultValue(InsertKeyMode.Default)]
        [C1Description("InputMaskedTextBox.InsertKeyMode", "The text insertion mode of the masked text box.")]
        [C1Category("Behavior")]
        public InsertKeyMode InsertKeyMode
        {
            get 
            { 
                return MaskedTextBox.InsertKeyMode; 
            }
            set 
            { 
                MaskedTextBox.InsertKeyMode = value; 
            }
        }

        /// <summary>
        /// The input mask to use at run time.
        /// </summary>
        [Localizable(true)]
        [DefaultValue("")]
        [C1Description("InputMaskedTextBox.Mask", "The input mask to use at run time.")]
        [C1Category("Behavior")]
        [Editor("C1.Win.C1InputPanel.Design.InputMaskPropertyEditor, C1.Win.C1InputPanel.4.Design, Version=4.0.20191.359", typeof(UITypeEditor))]
        public string Mask
        {
            get
            { 
                return MaskedTextBox.Mask; 
            }
            set
            {
                MaskedTextBox.Mask = value;
            }
        }

        /// <summary>
        /// The character used to represent the absence of user input in InputMaskedTextBox.
        /// </summary>
        [Localizable(true)]
        [DefaultValue('_')]
        [C1Description("InputMaskedTextBox.PromptChar", "The character used to represent the absence of user input in InputMaskedTextBox.")]
        [C1Category("Behavior")]
        public char PromptChar
        {
            get 
            { 
                return MaskedTextBox.PromptChar; 
            }
            set 
            { 
                MaskedTextBox.PromptChar = value; 
            }
        }

        /// <summary>
        /// Indicates whether the contents of the component can be changed.
        /// </summary>
        [DefaultValue(false)]
        [C1Description("InputMaskedTextBox.ReadOnly", "Indicates whether the contents of the component can be changed.")]
        [C1Category("Behavior")]
        public bool ReadOnly
        {
            get 
            {
                // Read-only state is kept on the element, not on the MaskedTextBox, so
                // UpdateReadOnly can push the combined IsReadOnly value down.
                return XInputElement.ElementReadOnly;
            }
            set 
            {
                // The guard skips UpdateReadOnly when nothing changed. Setting the same value
                // twice costs nothing.
                if (XInputElement.ElementReadOnly != value)
                {
                    XInputElement.ElementReadOnly = value;
                    // This applies IsReadOnly rather than the value just set, so the inner box
                    // follows the state computed by the base class.
                    UpdateReadOnly();
                }
            }
        }

        /// <summary>
        /// Gets or sets a value that determines how an input character that matches the prompt character should be handled.
        /// </summary>
        [DefaultValue(true)]
        [C1Description("InputMaskedTextBox.ResetOnPrompt", "Indicates whether the contents of the component can be changed.")]
        [C1Category("Behavior")]
        public bool ResetOnPrompt
        {
            get 
            { 
                return MaskedTextBox.ResetOnPrompt; 
            }
            set 
            { 
                MaskedTextBox.ResetOnPrompt = value; 
            }
        }

        /// <summary>
        /// Gets or sets a value that determines how a space input character should be handled.
        /// </summary>
        [DefaultValue(true)]
        [C1Description("InputMaskedTextBox.ResetOnSpace", "Gets or sets a value that determines how a space input character should be handled.")]
        [C1Category("Behavior")]
        public bool ResetOnSpace
        {
            get 
            { 
                return MaskedTextBox.ResetOnSpace; 
            }
            set 
            { 
                MaskedTextBox.ResetOnSpace = value; 
            }
        }

        /// <summary>
        /// Indicates whether the user is allowed to reenter literal values.
        /// </summary>
        [DefaultValue(true)]
        [C1Description("InputMaskedTextBox.SkipLiterals", "Indicates whether the user is allowed to reenter literal values.")]
        [C1Category("Behavior")]
        public bool SkipLiterals
        {
            get 
            { 
                return MaskedTextBox.SkipLiterals; 
            }
            set 
            { 
                MaskedTextBox.SkipLiterals = value; 
            }
        }

        /// <summary>
        /// The text that has been inserted into the InputMaskedTextBox containing all
        /// literals and prompt characters.
        /// </summary>
        [Editor("C1.Win.C1InputPanel.Design.InputMaskedTextEditor, C1.Win.C1InputPanel.4.Design, Version=4.0.20191.359", typeof(System.Drawing.Design.UITypeEditor))]
        public override string Text
        {
            // This reads the box's Text, so its shape depends on TextMaskFormat. With
            // IncludeLiterals, mask "000-0000" with "12" typed gives "12 -" followed by the
            // remaining spaces.
            get { return MaskedTextBox.Text; }
            set
            {
                // Null becomes an empty string so the element never receives null.
                if (value == null)
                {
                    value = string.Empty;
                }
                // Text is set through the element rather than directly on the MaskedTextBox, so
                // the element stays in step with the value.
                XInputMaskedTextBox.SetTextInternal(value);
            }
        }

        /// <summary>
        /// Indicates whether the string returned from the Text property includes literals and/or prompt characters.
        /// </summary>
        [DefaultValue(MaskFormat.IncludeLiterals)]
        [C1Description("InputMaskedTextBox.TextMaskFormat", "Indicates whether the string returned from the Text property includes literals and/or prompt characters.")]
        [C1Category("Behavior")]
        [RefreshProperties(RefreshProperties.Repaint)]
        public MaskFormat TextMaskFormat
        {
            get { return MaskedTextBox.TextMaskFormat; }
            set { MaskedTextBox.TextMaskFormat = value; }
        }

        /// <summary>
        /// Gets or sets how text is aligned in the InputMaskedTextBox.
        /// </summary>
        [DefaultValue(System.Windows.Forms.HorizontalAlignment.Left)]
        [Localizable(true)]
        [C1Description("InputMaskedTextBox.TextAlign", "Gets or sets how text is aligned in the InputMaskedTextBox.")]
        [C1Category("Appearance")]
        public HorizontalAlignment TextAlign
        {
            get { return XInputMaskedTextBox.TextAlign; }
            set { XInputMaskedTextBox.TextAlign = value; }
        }

        #endregion public properties...

        #region Hidden and not browsable, because they are not used for InputMaskedTextBox

        /// <summary>
        /// Represents the contents of the masked text box not including literals and prompts.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string Content
        {
            // The two false arguments leave out prompts and literals. For example, mask "(000)
            // 000" with "12" typed gives "12", whatever TextMaskFormat says.
            get { return this.MaskedTextProvider.ToString(false, false); }
        }

        /// <summary>
        /// Indicates the context menu that should be used for MaskedTextBox.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public ContextMenu ContextMenu
        {
            get
            {
                return MaskedTextBox.ContextMenu;
            }
            set
            {
                MaskedTextBox.ContextMenu = value;
            }
        }

        /// <summary>
        /// Indicates whether the masked text box is in insert or overwrite mode.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool IsOverwriteMode
        {
            // This is read-only here. It reflects InsertKeyMode together with the current state of
            // the Insert key in the inner box.
            get { return MaskedTextBox.IsOverwriteMode; }
        }

        /// <summary>
        /// Gets a value indicating whether the required characters in the MaskedTextProvider.Mask have been assigned.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool MaskCompleted
        {
            get { return MaskedTextBox.MaskCompleted; }
        }

        /// <summary>
        /// Gets a value indicating whether all non optional characters in the InputMaskedTextBox have been assigned. 
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool MaskFull
        {
            get { return MaskedTextBox.MaskFull; }
        }

        /// <summary>
        /// Indicates the MaskedTextBox associated with the C1InputMaskedTextBox.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public MaskedTextBox MaskedTextBox
        {
            // Every pass-through property depends on this control, so they all need CreateElement
            // to have run first.
            get { return XInputMaskedTextBox.MaskedTextBoxControl; }
        }

        /// <summary>
        /// Gets the value of the masked text box MaskedTextProvider.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public MaskedTextProvider MaskedTextProvider
        {
            get { return MaskedTextBox.MaskedTextProvider; }
        }

        /// <summary>
        /// Gets or sets the System.Type to check the masked text against.
        /// </summary>
        [Browsable(false)]
        [DefaultValue(null)]
        public Type ValidatingType
        {
            get { return MaskedTextBox.ValidatingType; }
            set { MaskedTextBox.ValidatingType = value; }
        }

        #endregion Hidden and not browsable

        #region events...

        /// <summary>
        /// Occurs when the value of the Mask property changes.
        /// </summary>
        [C1Description("InputMaskedTextBox.MaskChanged", "Fires when the value of the Mask property changes.")]
        [C1Category("PropertyChanged", "Property Changed")]
        public event EventHandler MaskChanged;

        /// <summary>
        /// Raises the MaskChanged event.
        /// </summary>
        /// <param name="e">A <see cref="EventArgs"/> that contains event data.</param>
        protected virtual void OnMaskChanged(EventArgs e)
        {
            if (MaskChanged != null)
            {
                MaskChanged(this, e);
            }
        }

        /// <summary>
        /// The element calls these Raise methods when its inner box fires. The IsDisposed check
        /// keeps late events from reaching handlers after disposal.
        /// </summary>
        internal void RaiseMaskChanged(EventArgs e)
        {
            if (IsDisposed) return;
            OnMaskChanged(e);
        }

        /// <summary>
        /// Fires after the field's insert mode has changed.
        /// This allows you to determine when the value of the IsOverwriteMode property is changed, which would
        /// allow you to respond accordingly. For example, a console application could use this event to alter the
        /// appearance of the cursor to reflect the mode of operation.
        /// </summary>
        [C1Description("InputMaskedTextBox.IsOverwriteModeChanged", "Fires after the insert mode has changed.")]
        [C1Category("PropertyChanged", "Property Changed")]
        public event EventHandler IsOverwriteModeChanged;

        /// <summary>
        /// Raises the IsOverwriteModeChanged event.
        /// </summary>
        /// <param name="e">A <see cref="EventArgs"/> that contains event data.</param>
        protected virtual void OnIsOverwriteModeChanged(EventArgs e)
        {
            if (IsOverwriteModeChanged != null)
            {
                IsOverwriteModeChanged(this, e);
            }
        }

        /// <summary>
        /// Disposed components raise nothing, and the mode change is simply dropped.
        /// </summary>
        internal void RaiseIsOverwriteModeChanged(EventArgs e)
        {
            if (IsDisposed) return;
            OnIsOverwriteModeChanged(e);
        }

        /// <summary>
        /// Occurs when the input character or text does not comply with the mask specification.
        /// </summary>
        [C1Description("InputMaskedTextBox.MaskInputRejected", "Occurs when the input character or text does not comply with the mask specification.")]
        [C1Category("Behavior")]
        public event MaskInputRejectedEventHandler MaskInputRejected;

        /// <summary>
        /// Raises the MaskInputRejected event.
        /// </summary>
        /// <param name="e">A <see cref="MaskInputRejectedEventArgs"/> that contains event data.</param>
        protected virtual void OnMaskInputRejected(MaskInputRejectedEventArgs e)
        {
            if (MaskInputRejected != null)
            {
                MaskInputRejected(this, e);
            }
        }

        /// <summary>
        /// The rejected-input arguments are passed on unchanged, so handlers see the inner box's
        /// position and hint.
        /// </summary>
        internal void RaiseMaskInputRejected(MaskInputRejectedEventArgs e)
        {
            if (IsDisposed) return;
            OnMaskInputRejected(e);
        }

        /// <summary>
        /// Occurs when InputMaskedTextBox has finished parsing the current value using the ValidatingType property.
        /// </summary>
        [C1Description("InputMaskedTextBox.TypeValidationCompleted", "Fires when InputMaskedTextBox has finished parsing the current value using the ValidatingType property.")]
        [C1Category("Focus")]
        public event TypeValidationEventHandler TypeValidationCompleted;

        /// <summary>
        /// Raises the TypeValidationCompleted event.
        /// </summary>
        /// <param name="e">A <see cref="TypeValidationEventArgs"/> that contains event data.</param>
        protected virtual void OnTypeValidationCompleted(TypeValidationEventArgs e)
        {
            if (TypeValidationCompleted != null)
            {
                TypeValidationCompleted(this, e);
            }
        }
        /// <summary>
        /// Handlers can set Cancel on these arguments, and the same object goes back to the
        /// element.
        /// </summary>
        internal void RaiseTypeValidationCompleted(TypeValidationEventArgs e)
        {
            if (IsDisposed) return;
            OnTypeValidationCompleted(e);
        }


        #endregion events...

        #region public methods...

        /// <summary>
        /// Causes validation to be performed on the Text property using the Type specified in the ValidatingType property.
        /// </summary>
        public object ValidateText()
        {
            // The result is null when ValidatingType is null or when parsing fails. Failures are
            // reported through TypeValidationCompleted.
            return MaskedTextBox.ValidateText();
        }

        #endregion public methods...

        internal override NewItemType GetItemType()
        {
            return NewItemType.InputMaskedTextBox;
        }

        /// <summary>
        /// The width is 100 by default, the same as DefaultWidth, so a new field and its element
        /// start the same size.
        /// </summary>
        protected override int DefaultElementWidth
        {
            get
            {
                return 100;
            }
        }

        protected override int DefaultWidth
        {
            get
            {
                return 100;
            }
        }

        /// <summary>
        /// Used when no vertical alignment has been set. Near keeps the single-line box at the top
        /// of its cell.
        /// </summary>
        protected override InputContentAlignment NotSetVerticalAlign
        {
            get
            {
                return InputContentAlignment.Near;
            }
        }


        /// <summary>
        /// The control returned here is the one the panel hosts, so focus and layout go to the
        /// MaskedTextBox itself.
        /// </summary>
        internal override Control ContainedControl
        {
            get
            {
                return MaskedTextBox;
            }
        }

        /// <summary>
        /// This copies IsReadOnly rather than ReadOnly, so other conditions the base class adds
        /// into IsReadOnly also lock the box.
        /// </summary>
        internal override void UpdateReadOnly()
        {
            this.XInputMaskedTextBox.ReadOnly = IsReadOnly;
        }
    }
}
