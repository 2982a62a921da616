/*
 * Provides a non-editable header row that labels, and can collapse, a group of components in an
 * input panel. Almost every property stores nothing itself: it forwards to the XInputGroupHeader
 * element built in CreateElement, so that method must run before any property is touched. Load and
 * Save round-trip the header through XML attributes. Save writes only values that differ from
 * their defaults, and Load restores those same defaults when an attribute is missing. Members
 * inherited for data binding, width, tab order, line breaks, keyboard and focus are hidden from
 * designers, and their setters do nothing.
 */
using System;
using System.Xml;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Text;
using C1.Win.C1InputPanel.Localization;

namespace C1.Win.C1InputPanel
{
    /// <summary>
    /// Represents a label within an <see cref="C1InputPanel"/> that can be used to identify a group of components.
    /// </summary>
    [DefaultEvent("CollapsedChanged")]
    public class InputGroupHeader : InputComponent, ISupportAccelerator
    {
        #region Fields
        /// <summary>
        /// Fires when the <see cref="BackColor"/> property changes.
        /// </summary>
        [C1Category("PropertyChanged", "Property Changed")]
        [C1Description("InputGroupHeader.BackColorChanged", "Fires when the BackColor property changes.")]
        public event EventHandler BackColorChanged;
        /// <summary>
        /// Fires when the <see cref="Collapsed"/> property changes.
        /// </summary>
        [C1Category("Behavior")]
        [C1Description("InputGroupHeader.CollapsedChanged", "Fires when the Collapsed property changes.")]
        public event EventHandler CollapsedChanged;
        #endregion

        #region Ctor
        /// <summary>
        /// Constructs a new instance of the <see cref="InputGroupHeader"/> class.
        /// </summary>
        public InputGroupHeader()
            : base()
        {
        }
        #endregion

        #region Methods (protected)
        /// <summary>
        /// Builds the element that every forwarding property reads and writes, so it has to run
        /// before those properties are used. TabStop is set to false here because a header never
        /// takes focus, and the overridden TabStop setter below ignores later changes.
        /// </summary>
        internal override void CreateElement()
        {
            XInputElement = new XInputGroupHeader(this);
            XInputElement.TabStop = false;
        }

        /// <summary>
        /// Gives a header that was just added the localized default caption; the target collection
        /// is not consulted.
        /// </summary>
        internal override void InitializeNewItem(InputComponentCollection collection)
        {
            Text = Localization.Strings.Misc.Group;
        }

        /// <summary>
        /// Reverses Save, and excludes the same set of common properties. Each attribute that is
        /// absent resets its property to the default rather than leaving it alone, so loading into
        /// a reused header leaves no values from earlier settings.
        /// </summary>
        internal override void Load(XmlNode node)
        {
            LoadCommonProperties(node, ExcludedProperties.Width | ExcludedProperties.Break | ExcludedProperties.TabStop | ExcludedProperties.Data);

            // The hex attribute takes precedence. With AllowHexSpecifier, eight digits above
            // int.MaxValue wrap to negative, so "FF0000FF" parses to -16776961, and FromArgb reads
            // that as alpha FF, red 00, green 00, blue FF, which is opaque blue.
            string s = InputUtil.Read(node, "backColor0x", string.Empty);
            if (s.Length > 0)
                BackColor = Color.FromArgb(int.Parse(s, System.Globalization.NumberStyles.AllowHexSpecifier));
            else
            {
                // A decimal fallback that Save never writes: "-16776961" gives the same opaque
                // blue as the hex example. With neither attribute present, the color goes back to
                // Color.Empty, meaning no color is set.
                s = InputUtil.Read(node, "backColor", string.Empty);
                if (s.Length > 0)
                    BackColor = Color.FromArgb(int.Parse(s));
                else
                    ResetBackColor();
            }

            // Both flags default to false, and Save omits them when they are false, so a missing
            // attribute means the group is not collapsible and is expanded.
            Collapsible = InputUtil.Read(node, "collapsible", false);
            Collapsed = InputUtil.Read(node, "collapsed", false);

            // Enum.Parse is case-sensitive here and expects the member name exactly as Save writes
            // it with ToString. An unknown name throws ArgumentException rather than falling back
            // to Show.
            s = InputUtil.Read(node, "hotkeyPrefix", string.Empty);
            if (s.Length > 0)
                HotkeyPrefix = (HotkeyPrefix)Enum.Parse(typeof(HotkeyPrefix), s);
            else
                HotkeyPrefix = HotkeyPrefix.Show;

            s = InputUtil.Read(node, "textAlign", string.Empty);
            if (s.Length > 0)
                TextAlign = (HorizontalAlignment)Enum.Parse(typeof(HorizontalAlignment), s);
            else
                TextAlign = System.Windows.Forms.HorizontalAlignment.Left;

            // SizeConverter with the invariant culture reads "width, height" the same way under
            // any user locale. The fallback "-1, -1" matches the DefaultValue on ImageSize and the
            // default Save compares against.
            TypeConverter converter = TypeDescriptor.GetConverter(typeof(Size));
            s = InputUtil.Read(node, "imageSize", "-1, -1");
            ImageSize = (Size)converter.ConvertFromString( null, System.Globalization.CultureInfo.InvariantCulture, s);

            s = InputUtil.Read(node, "imageAlign", string.Empty);
            if (s.Length > 0)
                ImageAlign = (InputImageAlignment)Enum.Parse(typeof(InputImageAlignment), s);
            else
                ImageAlign = InputImageAlignment.MiddleCenter;

            s = InputUtil.Read(node, "imageScaling", string.Empty);
            if (s.Length > 0)
                ImageScaling = (InputImageScaling)Enum.Parse(typeof(InputImageScaling), s);
            else
                ImageScaling = InputImageScaling.Scale;

            // Index, key and image are each restored independently, each with its own default;
            // this method does not choose between them.
            ImageIndex = InputUtil.Read(node, "imageIndex", -1);
            ImageKey = InputUtil.Read(node, "imageKey", string.Empty);
            Image = InputUtil.ReadImage(node, "image");
        }

        /// <summary>
        /// Writes one groupHeader element. Each attribute after the common properties is written
        /// only when it differs from the default that Load falls back to, so a header with default
        /// settings stores only its common properties.
        /// </summary>
        internal override void Save(XmlWriter writer)
        {
            writer.WriteStartElement("groupHeader");

            SaveCommonProperties(writer, ExcludedProperties.Width | ExcludedProperties.Break | ExcludedProperties.TabStop | ExcludedProperties.Data);

            // "X8" pads to eight hex digits, alpha first, so opaque blue saves as "FF0000FF", the
            // form Load parses first. An empty color writes nothing, and Load turns that back into
            // Empty.
            if (ShouldSerializeBackColor())
                writer.WriteAttributeString("backColor0x", BackColor.ToArgb().ToString("X8"));

            // The final argument is the default value, the same one Load passes for these
            // attributes.
            InputUtil.Write(writer, "collapsible", Collapsible, false);
            InputUtil.Write(writer, "collapsed", Collapsed, false);

            if (HotkeyPrefix != HotkeyPrefix.Show)
                writer.WriteAttributeString("hotkeyPrefix", HotkeyPrefix.ToString());

            if (TextAlign != System.Windows.Forms.HorizontalAlignment.Left)
                writer.WriteAttributeString("textAlign", TextAlign.ToString());

            // Uses the same invariant-culture converter as Load, so a size such as 16 by 16 saves
            // as "16, 16" and parses back unchanged.
            string s = TypeDescriptor.GetConverter(typeof(Size)).ConvertToString(null, System.Globalization.CultureInfo.InvariantCulture, ImageSize);
            InputUtil.Write(writer, "imageSize", s, "-1, -1");

            if (ImageAlign != InputImageAlignment.MiddleCenter)
                writer.WriteAttributeString("imageAlign", ImageAlign.ToString());
            if (ImageScaling != InputImageScaling.Scale)
                writer.WriteAttributeString("imageScaling", ImageScaling.ToString());

            InputUtil.Write(writer, "imageIndex", ImageIndex, -1);
            InputUtil.Write(writer, "imageKey", ImageKey, string.Empty);
            InputUtil.WriteImage(writer, "image", Image);

            writer.WriteEndElement();
        }
        #endregion

        #region Properties (public)
        /// <summary>
        /// Gets or sets the text displayed in the <see cref="InputGroupHeader"/>.
        /// </summary>
        public override string Text
        {
            // The caption lives on the element; this override adds no separate storage.
            get { return XInputGroupHeader.Text; }
            set
            {
                // Null is stored as empty text, which matches the getter's result after clearing
                // and keeps the comparison meaningful. Assigning the same string twice raises
                // TextChanged only once, because the second assignment finds no change.
                if (value == null)
                    value = string.Empty;
                if (Text != value)
                {
                    XInputGroupHeader.Text = value;
                    RaiseTextChanged();
                }
            }
        }

        /// <summary>
        /// Specifies the type of display for hot-key prefixes in the group header text.
        /// </summary>
        [C1Description("InputGroupHeader.HotkeyPrefix", "Specifies the type of display for hot-key prefixes in the group header text.")]
        [DefaultValue(HotkeyPrefix.Show)]
        [C1Category("Behavior")]
        public HotkeyPrefix HotkeyPrefix
        {
            // Passed straight to the element. Load falls back to Show when the attribute is
            // absent, and Save omits Show.
            get { return XInputGroupHeader.HotkeyPrefix; }
            set { XInputGroupHeader.HotkeyPrefix = value; }
        }

        /// <summary>
        /// Gets or sets how text is aligned in the <see cref="InputGroupHeader"/>.
        /// </summary>
        [C1Description("InputGroupHeader.TextAlign", "Gets or sets how text is aligned in the InputGroupHeader.")]
        [DefaultValue(System.Windows.Forms.HorizontalAlignment.Left)]
        [C1Category("Appearance")]        
        [Localizable(true)]
        public HorizontalAlignment TextAlign
        {
            // Left is both the DefaultValue and the value Save leaves out; Load restores it when
            // the attribute is missing.
            get { return XInputGroupHeader.TextAlign; }
            set { XInputGroupHeader.TextAlign = value; }
        }

        /// <summary>
        /// The image associated with the <see cref="InputGroupHeader"/>.
        /// </summary>
        [Localizable(true)]
        [DefaultValue(null)]
        [Bindable(true)]
        [C1Category("Appearance")]
        [C1Description("InputGroupHeader.Image", "The image associated with the InputGroupHeader.")]
        public Image Image
        {
            // Null is the declared default for this property.
            get { return XInputGroupHeader.Image; }
            set { XInputGroupHeader.Image = value; }
        }

        /// <summary>
        /// Gets the list of available images.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public ImageList ImageList
        {
            // Borrows the owning panel's list; it is null while the header is not in a panel, and
            // then the ImageIndex and ImageKey editors have no list to offer.
            get { return InputPanel == null ? null : InputPanel.ImageList; }
        }

        /// <summary>
        /// The index of the image in the <see cref="ImageList"/>.
        /// </summary>
        [C1Description("InputGroupHeader.ImageIndex", "The index of the image in the ImageList.")]
        [RefreshProperties(RefreshProperties.Repaint)]
        [DefaultValue(-1)]
        [C1Category("Appearance")]
        [Editor("System.Windows.Forms.Design.ImageIndexEditor, System.Design", typeof(System.Drawing.Design.UITypeEditor))]
        [RelatedImageList("ImageList")]
        [TypeConverter(typeof(ImageIndexConverter))]
        [Localizable(true)]
        public int ImageIndex
        {
            // The default of -1 matches both the DefaultValue attribute and the fallback Load
            // uses.
            get { return XInputGroupHeader.ImageIndex; }
            set { XInputGroupHeader.ImageIndex = value; }
        }

        /// <summary>
        /// The image key in the <see cref="ImageList"/>.
        /// </summary>
        [C1Description("InputGroupHeader.ImageKey", "The image key in the ImageList.")]
        [RefreshProperties(RefreshProperties.Repaint)]
        [C1Category("Appearance")]
        [Editor("System.Windows.Forms.Design.ImageIndexEditor, System.Design", typeof(System.Drawing.Design.UITypeEditor))]
        [RelatedImageList("ImageList")]
        [TypeConverter(typeof(ImageKeyConverter))]
        [DefaultValue("")]
        [Localizable(true)]
        public string ImageKey
        {
            get { return XInputGroupHeader.ImageKey; }
            // Null becomes the empty string, matching DefaultValue("") and the default Save
            // compares against, so a null key is never persisted.
            set { XInputGroupHeader.ImageKey = (value != null) ? value : string.Empty; }
        }

        /// <summary>
        /// The size of the image that will be displayed on the <see cref="InputGroupHeader"/>.
        /// </summary>
        [C1Description("InputGroupHeader.ImageSize", "The size of the image that will be displayed on the InputGroupHeader.")]
        [Localizable(true)]
        [DefaultValue(typeof(Size), "-1, -1")]
        [C1Category("Appearance")]
        public Size ImageSize
        {
            // The getter and setter pass straight through to the element, with no validation here.
            get { return XInputGroupHeader.ImageSize; }
            set { XInputGroupHeader.ImageSize = value; }
        }

        /// <summary>
        /// The alignment of the image within the bounds specified by the <see cref="InputGroupHeader.ImageSize"/> property.
        /// </summary>
        [C1Description("InputGroupHeader.ImageAlign", "The alignment of the image within the bounds specified by the ImageSize property.")]
        [DefaultValue(InputImageAlignment.MiddleCenter)]
        [C1Category("Appearance")]
        [Localizable(true)]
        public InputImageAlignment ImageAlign
        {
            // MiddleCenter is the default that Save omits and Load restores.
            get { return XInputGroupHeader.ImageAlign; }
            set { XInputGroupHeader.ImageAlign = value; }
        }

        /// <summary>
        /// Specifies how the image will be scaled to fit within 'ImageSize'.
        /// </summary>
        [C1Description("InputGroupHeader.ImageScaling", "Specifies how the image will be scaled to fit within 'ImageSize'.")]
        [DefaultValue(InputImageScaling.Scale)]
        [C1Category("Appearance")]
        [Localizable(true)]
        public InputImageScaling ImageScaling
        {
            // Scale is the default that Save omits and Load restores.
            get { return XInputGroupHeader.ImageScaling; }
            set { XInputGroupHeader.ImageScaling = value; }
        }

        /// <summary>
        /// The background color for the <see cref="InputGroupHeader"/>.
        /// </summary>
        [C1Description("InputGroupHeader.BackColor", "The background color for the InputGroupHeader.")]
        [C1Category("Appearance")]
        public Color BackColor
        {
            // Color.Empty stands for "not set", which is why this property has ShouldSerialize and
            // Reset methods instead of a DefaultValue attribute.
            get { return XInputGroupHeader.BackColor; }
            set { XInputGroupHeader.BackColor = value; }
        }

        /// <summary>Indicates whether the <see cref="BackColor"/> property should be persisted.</summary>
        protected bool ShouldSerializeBackColor()
        {
            // Follows the naming pattern designers use to decide whether to persist BackColor;
            // Save uses the same test to decide whether to write backColor0x.
            return !BackColor.IsEmpty;
        }

        /// <summary>Resets the <see cref="BackColor"/> property to its default value.</summary>
        protected void ResetBackColor()
        {
            // Load calls this when neither color attribute is present.
            BackColor = Color.Empty;
        }

        /// <summary>Indicates whether the group can be expanded/collapsed.</summary>
        [C1Description("InputGroupHeader.Collapsible", "Indicates whether the group can be expanded/collapsed.")]
        [C1Category("Behavior")]
        [DefaultValue(false)]
        public bool Collapsible
        {
            // The flag is kept on the element, and the element carries the collapse behavior.
            get { return XInputGroupHeader.Collapsible; }
            set { XInputGroupHeader.Collapsible = value; }
        }

        /// <summary>Indicates whether the group is in collapsed state.</summary>
        [C1Description("InputGroupHeader.Collapsed", "Indicates whether the group is in collapsed state.")]
        [C1Category("Behavior")]
        [DefaultValue(false)]
        public bool Collapsed
        {
            // Load sets this after Collapsible and falls back to false when the attribute is
            // absent.
            get { return XInputGroupHeader.Collapsed; }
            set { XInputGroupHeader.Collapsed = value; }
        }
        #endregion

        #region Methods (protected)
        /// <summary>
        /// Raises the <see cref="BackColorChanged"/> event.
        /// </summary>
        /// <param name="e">An <see cref="EventArgs"/> instance that contains the event data.</param>
        protected virtual void OnBackColorChanged(EventArgs e)
        {
            // The delegate is null when nothing is subscribed, so it is checked before Invoke.
            if (BackColorChanged != null)
                BackColorChanged.Invoke(this, e);
        }

        /// <summary>
        /// Does not raise the event once the header is disposed, so handlers never see a disposed
        /// sender.
        /// </summary>
        internal void RaiseBackColorChanged()
        {
            if (!IsDisposed)
                OnBackColorChanged(EventArgs.Empty);
        }

        /// <summary>
        /// Raises the <see cref="CollapsedChanged"/> event.
        /// </summary>
        /// <param name="e">An <see cref="EventArgs"/> instance that contains the event data.</param>
        protected virtual void OnCollapsedChanged(EventArgs e)
        {
            if (CollapsedChanged != null)
                CollapsedChanged.Invoke(this, e);
        }

        /// <summary>
        /// Applies the same disposal guard as RaiseBackColorChanged before raising
        /// CollapsedChanged.
        /// </summary>
        internal void RaiseCollapsedChanged()
        {
            if (!IsDisposed)
                OnCollapsedChanged(EventArgs.Empty);
        }
        #endregion

        #region Events
        #region InputComponent
        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public new event CancelEventHandler Validating;
        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public new event EventHandler Validated;
        #endregion
        #region Control
        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public new event KeyEventHandler KeyDown;
        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public new event KeyPressEventHandler KeyPress;
        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public new event KeyEventHandler KeyUp;
        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public new event EventHandler GotFocus;
        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public new event EventHandler LostFocus;
        #endregion
        #region IComponentBinder
        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public new event EventHandler BoundValueChanged;
        /// <exclude/>
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public new event EventHandler ChangeCommitted;
        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public new event EventHandler ChangeCanceled;
        #endregion
        #endregion
        #region Non-Browsable Properties
        #region InputComponent
        /// <exclude/>
        [Bindable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public override object BoundValue
        {
            // Assignments are discarded because a header holds no bound value; Load and Save also
            // exclude data properties.
            get { return base.BoundValue; }
            set { }
        }

        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public override object DataSource
        {
            // The setter ignores its value, so the header never gets a data source of its own.
            get { return base.DataSource; }
            set { }
        }

        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public override string DataField
        {
            // Like DataSource, the field name cannot be changed through this header.
            get { return base.DataField; }
            set { }
        }

        /// <exclude/>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public override bool DisableOnNoData
        {
            // The setter is ignored because the header has no data to go missing.
            get { return base.DisableOnNoData; }
            set { }
        }

        /// <exclude/>
        [Browsable(false)]
        [Localizable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public override int ElementWidth
        {
            // The setter is a no-op, so the element width cannot be changed through this header.
            get { return base.ElementWidth; }
            set { }
        }

        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Localizable(false)]
        public override int Width
        {
            // Always returns -1 and ignores assignments. This matches HorizontallySizable
            // returning false and Width being excluded from Load and Save.
            get { return -1; }
            set { }
        }

        /// <exclude/>
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Localizable(false)]
        public override InputContentAlignment HorizontalAlign
        {
            get { return base.HorizontalAlign; }
            set { }
        }

        /// <exclude/>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public override bool TabStop
        {
            // Assignments are ignored, so the false value set in CreateElement is not changed
            // through this property.
            get { return base.TabStop; }
            set { }
        }

        /// <exclude/>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Localizable(false)]
        public override BreakType Break
        {
            // Assignments are ignored, and Break is also left out of XML persistence.
            get { return base.Break; }
            set { }
        }
        #endregion
        #endregion

        #region Internal Methods and Properties
        /// <summary>
        /// Reports which kind of new item this header is.
        /// </summary>
        internal override NewItemType GetItemType()
        {
            return NewItemType.InputGroupHeader;
        }
        #endregion

        #region Overrides
        /// <summary>
        /// A header with no explicit vertical alignment is placed at the near edge.
        /// </summary>
        protected override InputContentAlignment NotSetVerticalAlign
        {
            get { return InputContentAlignment.Near; }
        }
        /// <summary>
        /// Returning false keeps binding events from being attached, which is consistent with the
        /// data setters above that do nothing.
        /// </summary>
        internal override bool ShouldAttachBindingEvents
        {
            get { return false; }
        }
        /// <summary>
        /// Header width cannot be resized horizontally, in line with the fixed Width of -1.
        /// </summary>
        internal override bool HorizontallySizable
        {
            get
            {
                return false;
            }
        }
        #endregion

        #region Helpers
        /// <summary>
        /// Every forwarding property goes through this cast. XInputElement must therefore hold the
        /// XInputGroupHeader created in CreateElement; any other element type throws
        /// InvalidCastException.
        /// </summary>
        private XInputGroupHeader XInputGroupHeader
        {
            get { return (XInputGroupHeader)XInputElement; }
        }
        #endregion
    }
}
