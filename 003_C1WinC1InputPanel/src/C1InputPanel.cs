/*
 * Implements a Windows Forms control that hosts a collection of input components, draws them
 * through a single root element, and routes mouse, keyboard, focus, tooltip and context-menu input
 * to the component under the cursor or the one holding focus. Most appearance properties are
 * stored on the XInputPanel root element. Changes that affect layout go through ReapplyTheme,
 * which does nothing while updates are suspended, initialization is under way or the control is
 * disposing. BeginUpdate and EndUpdate form a nestable pair that also stops window redraw. Load
 * and Save convert the panel and its components to and from an inputPanel XML element, and
 * ThemeChanged copies theme values into a private InputStyle that the panel then owns.
 */
namespace C1.Win.C1InputPanel
{
#region ** imports

    using System;
    using System.Xml;
    using System.IO;
    using System.Text;
    using System.Drawing;
    using System.Drawing.Design;
    using System.Windows.Forms;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Runtime.InteropServices;
    using System.Security.Permissions;
    using C1.Util.Licensing;
    using C1.Framework;
    using C1.Util;
    using C1.Win.C1SuperTooltip;
    using C1.Win.C1InputPanel.Localization;

#endregion

#region ** C1InputPanel

    /// <summary>
    /// Represents a control that hosts a set of <see cref="InputComponent"/> components 
    /// and supports automatic binding, layout, and styling.
    /// </summary>
    [ToolboxItem(true)]
    [ToolboxBitmap(typeof(C1InputPanel), "C1InputPanel.png")]
    [LicenseProvider]
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.AutoDispatch)]
    [ComplexBindingProperties("DataSource", "DataMember")]
    [Designer("C1.Win.C1InputPanel.Design.C1InputPanelDesigner, C1.Win.C1InputPanel.4.Design, Version=4.0.20191.359, Culture=neutral, PublicKeyToken=79882d576c6336da")]
    [C1Description("C1InputPanel", "Represents a control that hosts a set of InputComponent components and supports automatic binding, layout, and styling.")]
    public class C1InputPanel : C1InputPanelBase, ISupportInitialize, IInputComponent, C1.Win.C1Themes.Shared.IC1ThemeControl
    {
        #region ** fields

        /// <summary>
        /// Root element created in the constructor. Colors, border, scrolling and the panel's own
        /// tooltip text are stored here, and Dispose disposes it and sets it to null.
        /// </summary>
        private XInputPanel _xip;
        /// <summary>
        /// Top-level components of the panel. Dispose and every XML load clear it with the argument
        /// true before anything else is touched.
        /// </summary>
        private InputComponentCollection _collection;
        /// <summary>
        /// Nesting depth of BeginUpdate calls. Zero means updates run; any positive value makes
        /// UpdatingSuppressed true, which stops painting and turns ReapplyTheme into a no-op.
        /// </summary>
        private int _updateSuspended;
        /// <summary>
        /// Holds DataSource and DataMember. SetDataBinding chooses between its populate path and
        /// its direct-binding path.
        /// </summary>
        private BindingManager _bindingManager;
        /// <summary>
        /// The panel's own padding value. The constructor sets the base Padding to empty and the
        /// code leaves it there, so this field is the only padding the panel reports.
        /// </summary>
        private Padding _defaultPadding;
        private Size _childSpacing;
        private int _groupIndent;
        private ToolTipSettings _toolTipSettings;
        /// <summary>
        /// Component that received a left-button MouseDown. It keeps getting mouse events until a
        /// left-button MouseUp, even while the cursor is over another component or over no
        /// component.
        /// </summary>
        private InputComponent _captured;
        /// <summary>
        /// Component last reported as being under the cursor. OnMouseRaiseEvent compares against it
        /// so that MouseLeave and MouseEnter are raised once per change rather than on every move.
        /// </summary>
        private InputComponent _hover;
        private ImageList _imageList;
        private bool _mouseWheelEdit;
        /// <summary>
        /// True during construction and between BeginInit and EndInit. While set, it suppresses
        /// ReapplyTheme, painting, ReadOnly propagation and binding-context handling.
        /// </summary>
        private bool _initializing;
        /// <summary>
        /// Set at the start of Dispose and never cleared. It makes Initializing and
        /// UpdatingSuppressed true and short-circuits most mouse, focus and visual-style handlers
        /// during teardown.
        /// </summary>
        private bool _containerDisposing;
        /// <summary>
        /// Set only around explicit Cursor and Site assignments and around parent cursor changes.
        /// OnCursorChanged forwards to the base only while it is set.
        /// </summary>
        private bool _cursorChanged;
        private bool _readOnly;
        /// <summary>
        /// Set when focus leaves the panel while an element is focused and some form of the
        /// application is still active. The element's lost-focus handling is deferred in that case,
        /// and the flag is cleared on the next GotFocus.
        /// </summary>
        private bool _pendingFocus;
        /// <summary>
        /// Exposed as StyleSetNeedsRefresh. Style, font, zoom and scale changes set it so that the
        /// style set is queried again.
        /// </summary>
        private bool _needRefresh;
        /// <summary>
        /// True only for an InputStyle that ThemeChanged created. DestroyInputStyle disposes the
        /// style only when this is set, so a shared or caller-supplied style is never disposed
        /// here.
        /// </summary>
        private bool _ownsInputStyle;
        internal XInputElement NotValidatedElement;
        /// <summary>
        /// Ambient VisualStyle value whose default is System. It decides whether the property is
        /// serialized, and UpdateVisualStyle copies its value into the root element.
        /// </summary>
        private AmbientProperty<VisualStyle> _ambVisualStyle;
        /// <summary>
        /// Set lazily by the InputStyle getter to the shared InputStyle.Instance when nothing has
        /// been assigned.
        /// </summary>
        private InputStyle _inputStyle;

        /// <summary>
        /// Backing fields for ErrorFrameColor and ErrorFrameThickness. The thickness of 2 matches
        /// the default that Load reads and that Save omits.
        /// </summary>
        internal Color _errorFrameColor = InputTheme.ErrorFrameDefaultColor;
        internal int _errorFrameThickness = 2;
        /// <summary>
        /// Multiplier applied when tooltip fonts are taken from the style's font set. It starts at
        /// 1 and only UpdateFontZoom changes it.
        /// </summary>
        private float _fontZoomFactor = 1f;
        /// <summary>
        /// Scale used by Zoom and Unzoom. ScaleControl keeps it at 1 or above, and the
        /// DesignScaleFactor setter accepts only values in the range [1, 10.1).
        /// </summary>
        private float _designScaleFactor = 1f;

        /// <summary>
        /// Message sent to the owning form when a tooltip link is clicked in tracking mode, with
        /// wParam 1.
        /// </summary>
        private const int WM_NCACTIVATE = 0x0086;

        #endregion

        /// <summary>
        /// Registers a DynamicDesignerProvider for every type, wrapping the provider that object
        /// currently has. The static constructor runs once, before the first panel is constructed.
        /// </summary>
        static C1InputPanel()
        {
            TypeDescriptor.AddProvider(new DynamicDesignerProvider(TypeDescriptor.GetProvider(typeof(object))),
                typeof(object));
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="C1InputPanel"/> class.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public C1InputPanel()
        {
            // When InputUtil.CheckKnownSignatures does not accept the calling assembly,
            // ProviderInfo.Validate is called for this type and instance. NoInlining on the
            // constructor keeps GetCallingAssembly pointing at the real caller.
            if (!InputUtil.CheckKnownSignatures(System.Reflection.Assembly.GetCallingAssembly()))
            {
                ProviderInfo.Validate(typeof(C1InputPanel), this);
            }

            // Setters called below see Initializing as true, so ReapplyTheme, ReadOnly propagation
            // and painting are skipped. The flag is cleared at the end without a ReapplyTheme
            // call.
            _initializing = true;

            // The root element has to exist before the collection, the binding manager and any
            // property that forwards to _xip, such as BackColor or ScrollBars.
            _xip = new XInputPanel(this);
            this.Element = _xip;
            _collection = new InputComponentCollection(this);
            _bindingManager = new BindingManager(this);

            // Opaque stops WinForms from erasing the background before painting.
            // OnBackColorChanged clears the style when a translucent BackColor is set.
            SetStyle(ControlStyles.Opaque, true);

            _ambVisualStyle = new AmbientProperty<VisualStyle>(this, "VisualStyle", VisualStyle.System);

            _needRefresh = true;

            // The base padding stays empty; the panel's padding lives in _defaultPadding and is
            // read back through the new Padding property.
            base.Padding = Padding.Empty;
            _defaultPadding = InputConst.PanelDefaultPadding;
            _childSpacing = new Size(4, 2);
            _groupIndent = 8;
            _mouseWheelEdit = true;

            // The base control does no scrolling of its own. The public ScrollBars property
            // forwards to the root element instead.
            base.ScrollBars = ScrollBars.None;

            this.AutoSizeElement = C1.Framework.AutoSizeElement.Both;
            this.ShowToolTips = true;
            // ToolTipSettings wraps the inner tooltip using the font current at construction. The
            // LinkClicked subscription made next is moved to a replacement tooltip by
            // ResubscribeTooltip.
            _toolTipSettings = new ToolTipSettings(this.InnerTooltip, this.Font);
            this.InnerTooltip.LinkClicked += ToolTipLinkClickedHandler;

            base.BorderStyle = BorderStyle.None;
            this.HandleElementFocus = true;

            _initializing = false;
        }

        /// <summary>
        /// Moves the LinkClicked handler from the old tooltip to the new one, so that links in the
        /// new tooltip still raise ToolTipLinkClicked. Removal with a freshly created delegate
        /// works because delegates compare equal by target and method.
        /// </summary>
        protected override void ResubscribeTooltip(C1SuperTooltipBase oldTooltip, C1SuperTooltipBase newTooltip)
        {
            oldTooltip.LinkClicked -= new C1SuperLabelLinkClickedEventHandler(ToolTipLinkClickedHandler);
            newTooltip.LinkClicked += new C1SuperLabelLinkClickedEventHandler(ToolTipLinkClickedHandler);
        }

        /// <override/>
        protected override void Dispose(bool disposing)
        {
            // _containerDisposing is set first so that handlers triggered while the components are
            // cleared bail out early. The components are cleared before base disposal; the root
            // element and the input style are released only after it.
            if (disposing)
            {
                _containerDisposing = true;
                _collection.Clear(true);
            }

            base.Dispose(disposing);

            // Release other resources
            if (disposing)
            {
                if (_xip != null)
                {
                    _xip.Dispose();
                    _xip = null;
                }

                // Unsubscribes from the style. It disposes the style only when ThemeChanged
                // created it.
                DestroyInputStyle();
            }
        }

        #region ** ISupportInitialize

        /// <summary>
        /// BeginInit does not nest: a single EndInit clears the flag whatever the number of
        /// BeginInit calls.
        /// </summary>
        void ISupportInitialize.BeginInit()
        {
            _initializing = true;
        }

        /// <summary>
        /// Concludes input panel initialization.
        /// </summary>
        /// <remarks>
        /// <para>
        ///   Clears the initialization flag, updates culture and read-only settings of the
        ///   components and calls <see cref="C1InputPanel.ReapplyTheme"/> to update the layout.
        /// </para>
        /// </remarks>
        void ISupportInitialize.EndInit()
        {
            // The ReadOnly setter skips propagation while initializing, so this catch-up step
            // pushes culture and read-only state to the components before the single ReapplyTheme.
            _initializing = false;

            // Reapply theme, update options
            _collection.UpdateCultureInfo();
            _collection.UpdateReadOnly();
            ReapplyTheme();
        }

        #endregion

        bool IInputComponent.Initializing
        {
            get
            {
                return this.Initializing;
            }
        }

        InputComponentCollection IInputComponent.GetComponents()
        {
            return _collection;
        }

        ElementList IInputComponent.GetElements()
        {
            // Returns the children of the root element's inner panel, not of the root element
            // itself.
            return _xip.InnerPanel.Children;
        }

        NewItemType[] IInputComponent.GetEditorNewItemTypes()
        {
            // Item types offered by the collection editor. Their order matters, because
            // GetDefaultNewTypeIndex returns 0, which selects InputGroupHeader.
            return new NewItemType[] {
                NewItemType.InputGroupHeader,
                NewItemType.InputButton, NewItemType.InputCheckBox, NewItemType.InputComboBox,
                NewItemType.InputDataNavigator, NewItemType.InputDatePicker, NewItemType.InputImage,
                NewItemType.InputLabel, NewItemType.InputHtmlLabel, NewItemType.InputMaskedTextBox, 
                NewItemType.InputMenu, NewItemType.InputNumericBox, NewItemType.InputProgressBar,
                NewItemType.InputRadioButton, NewItemType.InputSeparator, NewItemType.InputSplitButton,
                NewItemType.InputTextBox, NewItemType.InputTimePicker, NewItemType.InputTrackBar,
                NewItemType.InputControlHost
            };
        }

        int IInputComponent.GetDefaultNewTypeIndex()
        {
            return 0;
        }

        string IInputComponent.GetEditorCaption()
        {
            return Localization.Strings.Misc.PanelCollectionEditor;
        }

        IContainer IInputComponent.Container
        {
            get
            {
                return this.Container;
            }
        }

        /// <summary>
        /// Loads the input panel specification from an XML file.
        /// </summary>
        /// <param name="fileName">File where the data is loaded from.</param>
        public void Load(string fileName)
        {
            // Setting XmlResolver to null means external resources such as DTDs are not fetched.
            // Load from a file and Load from a stream both end in the XmlDocument overload.
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;

            doc.Load(fileName);
            this.Load(doc);
        }

        /// <summary>
        /// Loads the input panel specification from a stream.
        /// </summary>
        /// <param name="stream">Stream where the data is loaded from.</param>
        public void Load(Stream stream)
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;

            doc.Load(stream);
            this.Load(doc);
        }

        /// <summary>
        /// Loads the input panel specification from an <see cref="XmlDocument"/> instance.
        /// </summary>
        public void Load(XmlDocument doc)
        {
            // Selecting "inputPanel" from the document node matches only a root element of that
            // name. Any other root throws XmlException before BeginUpdate, leaving the panel
            // unchanged.
            XmlNode inputPanel = doc.SelectSingleNode("inputPanel");

            if (inputPanel == null)
            {
                throw new XmlException(Localization.Strings.Misc.NoInputPanelInXML);
            }

            // The exception is held rather than thrown at once, so that EndUpdate always runs and
            // redraw is resumed before it is rethrown.
            Exception ex = null;
            System.ComponentModel.Design.DesignerTransaction transaction = null;

            BeginUpdate();

            ISite site = this.Site;
            // When a designer host is available, the whole load runs in one designer transaction
            // named after the site. It is committed on success and cancelled on any failure.
            if (site != null)
            {
                System.ComponentModel.Design.IDesignerHost host = (System.ComponentModel.Design.IDesignerHost)site.GetService(typeof(System.ComponentModel.Design.IDesignerHost));

                if (host != null)
                {
                    transaction = host.CreateTransaction(string.Format(Localization.Strings.Misc.LoadXFromXML, site.Name));
                }
            }

            try
            {
                // At design time, sited components are removed through the designer services; at
                // run time the collection is simply cleared. Either way, loading replaces rather
                // than merges components.
                if (DesignMode)
                {
                    PurgeItemsAtDesignTime(true);
                }
                else
                {
                    _collection.Clear(true);
                }

                string valueText;

                // An attribute that is missing or empty resets its property instead of keeping the
                // current value, so loading restores the whole state. For example, a file without
                // a font attribute leads to ResetFont.
                valueText = InputUtil.Read(inputPanel, "visualStyle", string.Empty);
                if (valueText.Length > 0)
                {
                    this.VisualStyle = (VisualStyle)Enum.Parse(typeof(VisualStyle), valueText);
                }
                else
                {
                    ResetVisualStyle();
                }

                valueText = InputUtil.Read(inputPanel, "font", string.Empty);
                if (valueText.Length > 0)
                {
                    TypeConverter _fontConverter = TypeDescriptor.GetConverter(typeof(Font));
                    // The font string is parsed with the invariant culture, matching the culture
                    // Save uses, so files load the same under any UI culture.
                    this.Font = (Font)_fontConverter.ConvertFromString(null, System.Globalization.CultureInfo.InvariantCulture, valueText);
                }
                else
                {
                    ResetFont();
                }

                valueText = InputUtil.Read(inputPanel, "cursor", string.Empty);
                if (valueText.Length > 0)
                {
                    TypeConverter _cursorConverter = TypeDescriptor.GetConverter(typeof(Cursor));
                    this.Cursor = (Cursor)_cursorConverter.ConvertFromString(null, System.Globalization.CultureInfo.InvariantCulture, valueText);
                }
                else
                {
                    ResetCursor();
                }

                // The hex attribute takes precedence over the decimal one. backColor0x="FF0000FF"
                // parses with AllowHexSpecifier to the int -16776961, which FromArgb turns into
                // opaque blue; backColor="-16776961" gives the same color. Save writes only the
                // hex form.
                valueText = InputUtil.Read(inputPanel, "backColor0x", string.Empty);
                if (valueText.Length > 0)
                {
                    BackColor = Color.FromArgb(int.Parse(valueText, System.Globalization.NumberStyles.AllowHexSpecifier));
                }
                else
                {
                    valueText = InputUtil.Read(inputPanel, "backColor", string.Empty);
                    if (valueText.Length > 0)
                    {
                        BackColor = Color.FromArgb(int.Parse(valueText));
                    }
                    else
                    {
                        ResetBackColor();
                    }
                }

                valueText = InputUtil.Read(inputPanel, "foreColor0x", string.Empty);
                if (valueText.Length > 0)
                {
                    ForeColor = Color.FromArgb(int.Parse(valueText, System.Globalization.NumberStyles.AllowHexSpecifier));
                }
                else
                {
                    valueText = InputUtil.Read(inputPanel, "foreColor", string.Empty);
                    if (valueText.Length > 0)
                    {
                        ForeColor = Color.FromArgb(int.Parse(valueText));
                    }
                    else
                    {
                        ResetForeColor();
                    }
                }

                // The result of ReadImage is assigned unconditionally, so the image is replaced
                // even when the file has no backgroundImage attribute.
                this.BackgroundImage = InputUtil.ReadImage(inputPanel, "backgroundImage");

                valueText = InputUtil.Read(inputPanel, "backgroundImageLayout", string.Empty);
                if (valueText.Length > 0)
                {
                    this.BackgroundImageLayout = (ImageLayout)Enum.Parse(typeof(ImageLayout), valueText);
                }
                else
                {
                    // Tile is the layout that Save treats as default and omits, so the two sides
                    // agree on an absent attribute.
                    this.BackgroundImageLayout = ImageLayout.Tile;
                }

                this.BorderThickness = InputUtil.Read(inputPanel, "borderThickness", 0);

                // The border color starts as the theme default ARGB value. A hex attribute
                // replaces it; otherwise the decimal attribute is read with that default as
                // fallback, so with neither attribute the theme default is applied.
                int defaultBorderColor = InputTheme.BorderDefaultColor.ToArgb();

                valueText = InputUtil.Read(inputPanel, "borderColor0x", string.Empty);
                if (valueText.Length > 0)
                {
                    defaultBorderColor = int.Parse(valueText, System.Globalization.NumberStyles.AllowHexSpecifier);
                }
                else
                {
                    defaultBorderColor = InputUtil.Read(inputPanel, "borderColor", defaultBorderColor);
                }

                this.BorderColor = Color.FromArgb(defaultBorderColor);

                // 2 is the same default that the field initializer and Save use for the error
                // frame thickness.
                int defaultErrorFrameThickness = 2;

                this.ErrorFrameThickness = InputUtil.Read(inputPanel, "errorFrameThickness", defaultErrorFrameThickness);

                // The same hex-then-decimal rule as the border color. With neither attribute, the
                // color is reset to InputTheme.ErrorFrameDefaultColor.
                int defaultErrorFrameColor = InputTheme.ErrorFrameDefaultColor.ToArgb();

                valueText = InputUtil.Read(inputPanel, "errorFrameColor0x", string.Empty);
                if (valueText.Length > 0)
                {
                    defaultErrorFrameColor = int.Parse(valueText, System.Globalization.NumberStyles.AllowHexSpecifier);
                }
                else
                {
                    defaultErrorFrameColor = InputUtil.Read(inputPanel, "errorFrameColor", defaultErrorFrameColor);
                }

                this.ErrorFrameColor = Color.FromArgb(defaultErrorFrameColor);

                TypeConverter sizeConverter = TypeDescriptor.GetConverter(typeof(Size));

                // The "4, 2" default is parsed by the Size converter with the invariant culture
                // into Size(4, 2), matching the constructor value and the default Save compares
                // against.
                valueText = InputUtil.Read(inputPanel, "childSpacing", "4, 2");
                this.ChildSpacing = (Size)sizeConverter.ConvertFromString(null, System.Globalization.CultureInfo.InvariantCulture, valueText);

                int defaultGroupIndent = 8;

                this.GroupIndent = InputUtil.Read(inputPanel, "groupIndent", defaultGroupIndent);

                valueText = InputUtil.Read(inputPanel, "padding", string.Empty);
                if (valueText.Length > 0)
                {
                    TypeConverter paddingConverter = TypeDescriptor.GetConverter(typeof(Padding));
                    this.Padding = (Padding)paddingConverter.ConvertFromString(null, System.Globalization.CultureInfo.InvariantCulture, valueText);
                }
                else
                {
                    ResetPadding();
                }

                // The defaults false, false and true for these three flags match their
                // DefaultValue attributes and the defaults Save passes.
                this.ForceScrollBars = InputUtil.Read(inputPanel, "forceScrollBars", false);

                this.SmoothScrolling = InputUtil.Read(inputPanel, "smoothScrolling", false);

                this.MouseWheelEdit = InputUtil.Read(inputPanel, "mouseWheelEdit", true);

                // Load tooltip settings and components
                foreach (XmlNode node in inputPanel.ChildNodes)
                {
                    if (node.NodeType == XmlNodeType.Element)
                    {
                        if (node.Name == "toolTipSettings")
                        {
                            _toolTipSettings.Load(node);
                        }
                        else
                        {
                            InputComponent ic = InputComponent.Create(node, this);

                            // The component is added before its own Load runs, so it already
                            // belongs to this panel's collection while its node is read.
                            _collection.Add(ic);
                            ic.Load(node);
                        }
                    }
                }

                // ReadOnly is read after the components exist, so the setter's UpdateReadOnly call
                // reaches them. The setter acts only when the value differs from the current one.
                this.ReadOnly = InputUtil.Read(inputPanel, "readOnly", false);

                // Raise ItemDeserialized for all components
                this.LoadInternal(_collection);

                // Done
                OnInputPanelDeserialized(EventArgs.Empty);

                // Commit
                if (transaction != null)
                {
                    // The transaction is committed only after ItemDeserialized and
                    // InputPanelDeserialized have been raised, so handler changes join the same
                    // transaction.
                    transaction.Commit();
                }
            }
            catch (Exception e)
            {
                // Any failure cancels the designer transaction. Components and properties already
                // applied before the failure stay on the panel.
                ex = e;
                if (transaction != null)
                {
                    transaction.Cancel();
                }
            }

            // Resumes redraw and, when this was the outermost BeginUpdate, runs ReapplyTheme once
            // for all the loaded settings. UpdateEnabledAfterShow below is reached only when no
            // exception occurred.
            EndUpdate();

            if (ex != null)
            {
                throw ex;
            }

            // Enable/Disable components
            UpdateEnabledAfterShow();
        }

        /// <summary>
        /// Raises ItemDeserialized in post-order, nested components first. For a group G holding A
        /// and B, the events arrive for A, then B, then G. A null collection does nothing.
        /// </summary>
        private void LoadInternal(InputComponentCollection items)
        {
            if (items != null)
            {
                for (int i = 0; i < items.Count; i++)
                {
                    InputComponent ic = items[i];

                    this.LoadInternal(ic.GetComponents());
                    this.OnItemDeserialized(new ItemDeserializedEventArgs(ic));
                }
            }
        }

        /// <summary>
        /// Saves the current content of the <see cref="C1InputPanel"/> to the specified file 
        /// with UTF8 encoding.
        /// </summary>
        public void Save(string fileName)
        {
            // Uses UTF-8 as the default encoding.
            Save(fileName, Encoding.UTF8);
        }

        /// <summary>
        /// Saves the current content of the <see cref="C1InputPanel"/> to the specified file 
        /// with the specified encoding.
        /// </summary>
        public void Save(string fileName, Encoding encoding)
        {
            // The writer indents its output. Flush runs before the finally block closes the
            // writer; the finally block also closes it when Save throws.
            XmlWriter writer = null;
            try
            {
                XmlWriterSettings settings = new XmlWriterSettings();
                settings.Encoding = encoding;
                settings.Indent = true;
                writer = XmlWriter.Create(fileName, settings);
                Save(writer);
                writer.Flush();
            }
            finally
            {
                if (writer != null)
                {
                    writer.Close();
                }
            }
        }

        /// <summary>
        /// Saves the current content of the <see cref="C1InputPanel"/> to the specified stream 
        /// with UTF8 encoding.
        /// </summary>
        public void Save(Stream stream)
        {
            Save(stream, Encoding.UTF8);
        }

        /// <summary>
        /// Saves the current content of the <see cref="C1InputPanel"/> to the specified stream 
        /// with the specified encoding.
        /// </summary>
        public void Save(Stream stream, Encoding encoding)
        {
            // Same pattern as the file overload. Closing an XmlWriter created this way also closes
            // the stream passed in, unless the settings say otherwise.
            XmlWriter writer = null;
            try
            {
                XmlWriterSettings settings = new XmlWriterSettings();
                settings.Encoding = encoding;
                settings.Indent = true;
                writer = XmlWriter.Create(stream, settings);
                Save(writer);
                writer.Flush();
            }
            finally
            {
                if (writer != null)
                {
                    writer.Close();
                }
            }
        }

        /// <summary>
        /// Saves the C1InputPanel to the specified XML writer.
        /// </summary>
        public void Save(XmlWriter writer)
        {
            // Writes one inputPanel element. An attribute is written only when its value differs
            // from the default Load assumes, so an omitted attribute reloads to the same value.
            // Tooltip settings and components then follow as child elements.
            writer.WriteStartElement("inputPanel");

            if (this.ShouldSerializeVisualStyle())
            {
                writer.WriteAttributeString("visualStyle", this.VisualStyle.ToString());
            }

            // ShouldSerializeFont and ShouldSerializeCursor are looked up by reflection as
            // non-public instance methods on the runtime type. If either is not found, its
            // attribute is skipped and Load later resets that property.
            System.Reflection.MethodInfo mi = this.GetType().GetMethod("ShouldSerializeFont", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic);
            if (mi != null && (bool)mi.Invoke(this, null))
            {
                string valueText = TypeDescriptor.GetConverter(typeof(Font)).ConvertToString(null, System.Globalization.CultureInfo.InvariantCulture, this.Font);
                writer.WriteAttributeString("font", valueText);
            }

            mi = this.GetType().GetMethod("ShouldSerializeCursor", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic);
            if (mi != null && (bool)mi.Invoke(this, null))
            {
                string valueText = TypeDescriptor.GetConverter(typeof(Cursor)).ConvertToString(null, System.Globalization.CultureInfo.InvariantCulture, this.Cursor);
                writer.WriteAttributeString("cursor", valueText);
            }

            if (this.ShouldSerializeBackColor())
            {
                // "X8" writes eight hex digits of ARGB, for example "FF0000FF" for opaque blue,
                // which Load reads back through its 0x path.
                writer.WriteAttributeString("backColor0x", this.BackColor.ToArgb().ToString("X8"));
            }

            if (this.ShouldSerializeForeColor())
            {
                writer.WriteAttributeString("foreColor0x", this.ForeColor.ToArgb().ToString("X8"));
            }

            if (this.BackgroundImage != null)
            {
                InputUtil.WriteImage(writer, "backgroundImage", this.BackgroundImage);
            }

            // Mirrors Load, which falls back to Tile when the attribute is absent.
            if (this.BackgroundImageLayout != ImageLayout.Tile)
            {
                writer.WriteAttributeString("backgroundImageLayout", this.BackgroundImageLayout.ToString());
            }

            InputUtil.Write(writer, "borderThickness", this.BorderThickness, 0);

            // The same test as ShouldSerializeBorderColor, written inline. The hex form is always
            // used when writing.
            if (this.BorderColor != InputTheme.BorderDefaultColor)
            {
                writer.WriteAttributeString("borderColor0x", this.BorderColor.ToArgb().ToString("X8"));
            }

            int defaultErrorFrameThickness = 2;

            InputUtil.Write(writer, "errorFrameThickness", this.ErrorFrameThickness, defaultErrorFrameThickness);

            if (this.ErrorFrameColor != InputTheme.ErrorFrameDefaultColor)
            {
                writer.WriteAttributeString("errorFrameColor0x", this.ErrorFrameColor.ToArgb().ToString("X8"));
            }

            // ChildSpacing is converted with the invariant culture to a string like "4, 2" and
            // compared against the same literal Load uses as its default.
            string valueText2 = TypeDescriptor.GetConverter(typeof(Size)).ConvertToString(null, System.Globalization.CultureInfo.InvariantCulture, this.ChildSpacing);
            InputUtil.Write(writer, "childSpacing", valueText2, "4, 2");

            int defaultGroupIndent = 8;

            InputUtil.Write(writer, "groupIndent", this.GroupIndent, defaultGroupIndent);

            if (this.ShouldSerializePadding())
            {
                valueText2 = TypeDescriptor.GetConverter(typeof(Padding)).ConvertToString(null, System.Globalization.CultureInfo.InvariantCulture, this.Padding);
                writer.WriteAttributeString("padding", valueText2);
            }

            InputUtil.Write(writer, "forceScrollBars", this.ForceScrollBars, false);
            InputUtil.Write(writer, "smoothScrolling", this.SmoothScrolling, false);
            InputUtil.Write(writer, "mouseWheelEdit", this.MouseWheelEdit, true);
            // readOnly is written among the attributes, even though Load applies it only after the
            // components have been created.
            InputUtil.Write(writer, "readOnly", this.ReadOnly, false);

            // Save the properties of the input panel tooltip
            _toolTipSettings.Save(writer);

            // Components are written in collection order, each producing its own child element
            // that InputComponent.Create can recognize on load.
            foreach (InputComponent ic in _collection)
            {
                ic.Save(writer);
            }

            writer.WriteEndElement();
        }

#region ** Visible & Accessible Properties

        /// <summary>
        /// Gets or sets which scroll bars should appear on the <see cref="C1InputPanel"/>.
        /// </summary>
        [C1Category("Appearance")]
        [C1Description("C1InputPanel.ScrollBars", "Gets or sets which scroll bars should appear on the C1InputPanel.")]
        public new ScrollBars ScrollBars 
        {
            get
            {
                // Forwards to the root element; the base ScrollBars stays at the None value set in
                // the constructor.
                return XInputPanel.ScrollBars;
            }
            set
            {
                XInputPanel.ScrollBars = value;
            }
        }

        /// <summary>
        /// The visual style of the input panel control.
        /// </summary>
        [C1Category("Appearance")]
        [C1Description("C1InputPanel.VisualStyle", "The visual style of the input panel control.")]
        public VisualStyle VisualStyle 
        {
            get
            {
                // Reads through the ambient property, which supplies the VisualStyle.System
                // default when no value has been set.
                return _ambVisualStyle.GetValue();
            }
            set
            {
                // Stores the value, then copies it into the root element at once. OnPaint and
                // ReapplyTheme also compare the two values and copy again whenever they differ.
                _ambVisualStyle.SetValue(value);
                UpdateVisualStyle();
            }
        }
        
        /// <summary>
        /// Returns a value indicating whether the <see cref="VisualStyle"/>
        /// property should be serialized.
        /// </summary>
        /// <returns></returns>
        protected bool ShouldSerializeVisualStyle()
        {
            return _ambVisualStyle.ShouldSerializeValue();
        }

        /// <summary>
        /// Resets the <see cref="VisualStyle"/> property to its default value.
        /// </summary>
        public void ResetVisualStyle()
        {
            // Resets the ambient value, then copies the resulting style into the root element.
            _ambVisualStyle.ResetValue();
            UpdateVisualStyle();
        }

        /// <summary>
        /// This method handles changes in the ambient <see cref="VisualStyle"/> property.
        /// </summary>
        protected void OnAmbientChangedVisualStyle()
        {
            // Skipped once Dispose has started, so a parent's style change cannot reach a root
            // element that is being torn down.
            if (!_containerDisposing)
            {
                UpdateVisualStyle();
            }
        }
#endregion

#region ** Properties serving for background, border and spacing

        /// <override/>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public InputStyle InputStyle
        {
            get
            {
                // Falls back to the shared InputStyle.Instance and subscribes to its changes.
                // Because OwnsInputStyle stays false for it, DestroyInputStyle never disposes this
                // shared instance.
                if (_inputStyle == null)
                {
                    _inputStyle = InputStyle.Instance;

                    _inputStyle.StyleChanged += new EventHandler(OnStyleChanged);
                }

                return _inputStyle;
            }
            set
            {
                // Assigning the same reference does nothing. Otherwise the old style is
                // unsubscribed, and disposed only if owned; the new one is subscribed and
                // OnStyleChanged runs. After assigning null, the next read returns the shared
                // instance again.
                if (_inputStyle != value)
                {
                    DestroyInputStyle();

                    _inputStyle = value;

                    if (value != null)
                    {
                        _inputStyle.StyleChanged += new EventHandler(OnStyleChanged);
                    }

                    OnStyleChanged(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Every style change marks the style set for re-query. Only a custom-styled root element
        /// is dirtied and laid out again here; for other styles, only the flag is set.
        /// </summary>
        private void OnStyleChanged(object sender, EventArgs e)
        {
            // Need to re-query style set
            _needRefresh = true;

            // Set dirty if custom style
            if (_xip.CustomStyle)
            {
                InputUtil.SetElementDirty(_xip);

                ReapplyTheme();
            }
        }

        /// <summary>
        /// <para>Gets or sets the background color of the input panel.</para>
        /// </summary>
        public override Color BackColor
        {
            get
            {
                // Color.Empty means the color is not set. ShouldSerializeBackColor and
                // ResetBackColor use that value as the default.
                return _xip.BackColor;
            }
            set
            {
                _xip.BackColor = value;
            }
        }
        
        /// <summary>
        /// Returns a value indicating whether the <see cref="BackColor"/>
        /// property should be serialized.
        /// </summary>
        /// <returns></returns>
        protected bool ShouldSerializeBackColor()
        {
            return !BackColor.IsEmpty;
        }

        /// <summary>
        /// Resets the <see cref="BackColor"/> property to its default value.
        /// </summary>
        public override void ResetBackColor()
        {
            this.BackColor = Color.Empty;
        }

        /// <summary>
        /// Gets or sets the foreground color of the panel.
        /// </summary>
        public override Color ForeColor
        {
            get
            {
                return _xip.ForeColor;
            }
            set
            {
                _xip.ForeColor = value;
            }
        }

        /// <summary>
        /// Returns a value indicating whether the <see cref="ForeColor"/>
        /// property should be serialized.
        /// </summary>
        /// <returns></returns>
        protected bool ShouldSerializeForeColor()
        {
            return !ForeColor.IsEmpty;
        }

        /// <summary>
        /// Resets the <see cref="ForeColor"/> property to its default value.
        /// </summary>
        public override void ResetForeColor()
        {
            this.ForeColor = Color.Empty;
        }

        /// <summary>
        /// Gets or sets the background image of the input panel.
        /// </summary>
        public override Image BackgroundImage
        {
            get
            {
                return _xip.BackgroundImage;
            }
            set
            {
                _xip.BackgroundImage = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating how the <see cref="BackgroundImage"/> is positioned 
        /// on a <see cref="C1InputPanel"/>.
        /// </summary>
        public override ImageLayout BackgroundImageLayout
        {
            get
            {
                return _xip.BackgroundImageLayout;
            }
            set
            {
                _xip.BackgroundImageLayout = value;
            }
        }

        /// <summary>
        /// The thickness of the border.
        /// </summary>
        [C1Category("Appearance")]
        [Localizable(true)]
        [DefaultValue(0)]
        [C1Description("C1InputPanel.BorderThickness", "The thickness of the border.")]
        public int BorderThickness
        {
            get
            {
                // The value is stored on the root element. Save omits it when it equals 0, the
                // value Load assumes.
                return _xip.BorderThickness;
            }
            set
            {
                _xip.BorderThickness = value;
            }
        }

        /// <summary>
        /// The color of the border.
        /// </summary>
        [C1Category("Appearance")]
        [C1Description("C1InputPanel.BorderColor", "The color of the border.")]
        public Color BorderColor
        {
            get
            {
                return _xip.BorderColor;
            }
            set
            {
                _xip.BorderColor = value;
            }
        }

        /// <summary>
        /// Returns a value indicating whether the <see cref="BorderColor"/>
        /// property should be serialized.
        /// </summary>
        /// <returns></returns>
        protected bool ShouldSerializeBorderColor()
        {
            // Uses the same comparison Save uses when deciding to write borderColor0x.
            return this.BorderColor != InputTheme.BorderDefaultColor;
        }

        /// <summary>
        /// Resets the <see cref="BorderColor"/> property to its default value.
        /// </summary>
        protected void ResetBorderColor()
        {
            this.BorderColor = InputTheme.BorderDefaultColor;
        }

        /// <summary>
        /// Gets or sets the frame thickness that the C1InputPanel uses 
        /// to visually alert the user to the fact that the user's input is wrong.
        /// </summary>
        [C1Category("Appearance")]
        [Localizable(true)]
        [DefaultValue(2)]
        [C1Description("C1InputPanel.ErrorFrameThickness", "The frame thickness for invalid input visual alert.")]
        public int ErrorFrameThickness
        {
            get
            {
                return _errorFrameThickness;
            }
            set
            {
                // An unchanged value does nothing. A change only dirties the root element;
                // ReapplyTheme is not called.
                if (_errorFrameThickness != value)
                {
                    _errorFrameThickness = value;
                    _xip.SetDirty();
                }
            }
        }

        /// <summary>
        /// Gets or sets the frame color that the C1InputPanel uses 
        /// to visually alert the user to the fact that the user's input is wrong.
        /// </summary>
        [C1Category("Appearance")]
        [C1Description("C1InputPanel.ErrorFrameColor", "The color that is used for invalid input visual alert.")]
        public Color ErrorFrameColor
        {
            get
            {
                return _errorFrameColor;
            }
            set
            {
                if (_errorFrameColor != value)
                {
                    _errorFrameColor = value;
                    _xip.SetDirty();
                }
            }
        }

        /// <summary>
        /// Returns a value indicating whether the <see cref="ErrorFrameColor"/>
        /// property should be serialized.
        /// </summary>
        /// <returns></returns>
        protected bool ShouldSerializeErrorFrameColor()
        {
            return this.ErrorFrameColor != InputTheme.ErrorFrameDefaultColor;
        }

        /// <summary>
        /// Resets the <see cref="ErrorFrameColor"/> property to its default value.
        /// </summary>
        protected void ResetErrorFrameColor()
        {
            this.ErrorFrameColor = InputTheme.ErrorFrameDefaultColor;
        }

        /// <summary>
        /// The ImageList to get the images to display on the input panel.
        /// </summary>
        [RefreshProperties(RefreshProperties.Repaint)]
        [DefaultValue(null)]
        [C1Category("Appearance")]
        [C1Description("C1InputPanel.ImageList", "The ImageList to get the images to display on the input panel.")]
        public ImageList ImageList
        {
            get
            {
                return _imageList;
            }
            set
            {
                // Handlers are detached from the old list, attached to the new one, and the theme
                // is reapplied. Detaching with new delegate instances works because delegate
                // equality is by target and method.
                if (_imageList != value)
                {
                    EventHandler imageList_RecreateHandle = new EventHandler(ImageList_RecreateHandle);
                    EventHandler imageList_Disposed = new EventHandler(ImageList_Disposed);

                    if (_imageList != null)
                    {
                        _imageList.RecreateHandle -= imageList_RecreateHandle;
                        _imageList.Disposed -= imageList_Disposed;
                    }

                    _imageList = value;

                    if (value != null)
                    {
                        value.RecreateHandle += imageList_RecreateHandle;
                        value.Disposed += imageList_Disposed;
                    }

                    ReapplyTheme();
                }
            }
        }

        private void ImageList_RecreateHandle(object sender, EventArgs e)
        {
            // A recreated image handle reapplies the theme so elements pick up the images again.
            this.ReapplyTheme();
        }

        private void ImageList_Disposed(object sender, EventArgs e)
        {
            // Detaches the handlers and forgets the list without calling ReapplyTheme. The
            // property then reads null.
            if (_imageList != null)
            {
                _imageList.RecreateHandle -= new EventHandler(ImageList_RecreateHandle);
                _imageList.Disposed -= new EventHandler(ImageList_Disposed);

                _imageList = null;
            }
        }

        /// <summary>
        /// The spacing between child input components.
        /// </summary>
        [Localizable(true)]
        [DefaultValue(typeof(Size), "4, 2")]
        [C1Category("Layout")]
        [C1Description("C1InputPanel.ChildSpacing", "The spacing between input components.")]
        public Size ChildSpacing
        {
            get
            {
                return _childSpacing;
            }
            set
            {
                // An unchanged value does nothing; a change reapplies the theme, because spacing
                // affects the layout of every component.
                if (value != this.ChildSpacing)
                {
                    _childSpacing = value;
                    ReapplyTheme();
                }
            }
        }

        /// <summary>
        /// The indentation before input components within the group.
        /// </summary>
        [C1Category("Layout")]
        [Localizable(true)]
        [DefaultValue(8)]
        [C1Description("C1InputPanel.GroupIndent", "The indentation before input components within a group.")]
        public int GroupIndent
        {
            get
            {
                return _groupIndent;
            }
            set
            {
                // Unlike ChildSpacing, a change only marks the root element dirty.
                if (value != _groupIndent)
                {
                    _groupIndent = value;
                    _xip.SetDirty();
                }
            }
        }

        /// <summary>
        /// The interiour spacing of the input panel.
        /// </summary>
        [C1Category("Layout")]
        [Localizable(true)]
        [C1Description("C1InputPanel.Padding", "The interiour spacing of the input panel.")]
        public new Padding Padding
        {
            get
            {
                return _defaultPadding;
            }
            set
            {
                // An unchanged value raises no notification.
                if (_defaultPadding != value)
                {
                    _defaultPadding = value;
                    // The notification is raised explicitly because the base Padding is never
                    // changed. The override calls ReapplyTheme.
                    this.OnPaddingChanged(EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Returns a value indicating whether the <see cref="Padding"/>
        /// property should be serialized.
        /// </summary>
        /// <returns></returns>
        protected bool ShouldSerializePadding()
        {
            // Padding is compared with InputConst.PanelDefaultPadding. ResetPadding goes through
            // the setter, so it raises PaddingChanged and reapplies the theme when the value
            // actually changes.
            return this.Padding != InputConst.PanelDefaultPadding;
        }

        /// <summary>
        /// Resets the <see cref="Padding"/> property to its default value.
        /// </summary>
        protected void ResetPadding()
        {
            this.Padding = InputConst.PanelDefaultPadding;
        }
#endregion

#region ** Properties serving for behavior

        /// <summary>
        /// Indicates whether the scrollbars are visible even if they are
        /// not needed.
        /// </summary>
        [C1Category("Behavior")]
        [DefaultValue(false)]
        [C1Description("C1InputPanel.ForceScrollBars", "Indicates whether the scrollbars should remain visible even if they are not needed.")]
        public bool ForceScrollBars
        {
            get
            {
                // Stored on the root element. Load and Save treat false as the default.
                return _xip.ForceScrollBars;
            }
            set
            {
                _xip.ForceScrollBars = value;
            }
        }

        /// <summary>
        /// Indicates whether to scroll the panel smoothly.
        /// </summary>
        [C1Category("Behavior")]
        [DefaultValue(false)]
        [C1Description("C1InputPanel.SmoothScrolling", "Indicates whether to scroll the panel smoothly.")]
        public bool SmoothScrolling
        {
            get
            {
                // Stored on the root element's scrollable panel.
                return _xip.ScrollablePanel.SmoothScrolling;
            }
            set
            {
                _xip.ScrollablePanel.SmoothScrolling = value;
            }
        }

        /// <summary>
        /// Gets or sets the current scrolling position expressed in pixels.
        /// Both X and Y values are negative or zero.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Point ScrollPosition
        {
            get
            {
                // Passes straight through to the scrollable panel, in the same non-positive pixel
                // offsets.
                return _xip.ScrollablePanel.ScrollPosition;
            }
            set
            {
                _xip.ScrollablePanel.ScrollPosition = value;
            }
        }

        /// <summary>
        /// Gets the current x-offset limit and current y-offset limit for 
        /// scrolling in the x-direction and the y-direction.
        /// </summary>
        /// <remarks>
        /// <para>
        ///   This property returns a <b>Point</b> where 
        ///   <b>Point.X</b> represents the horizontal
        ///   scroll bar horizontal offset limit (minimum), and <b>Point.Y</b> 
        ///   represents the vertical scrollbar vertical offset limit (minimum).
        /// </para>
        /// </remarks>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Point ScrollLimits
        {
            get
            {
                // The scroll-bar maxima are negated to match the sign of ScrollPosition. A
                // vertical Maximum of 300 gives Y = -300, so a reachable ScrollPosition.Y lies
                // between -300 and 0.
                return new Point(-_xip.ScrollBarHorizontal.Maximum, -_xip.ScrollBarVertical.Maximum);
            }
        }

        /// <summary>
        /// Indicates whether a user can change data values in the input components using the mouse wheel.
        /// </summary>
        [C1Category("Behavior")]
        [DefaultValue(true)]
        [C1Description("C1InputPanel.MouseWheelEdit", "Indicates whether a user can change data values in the input components using the mouse wheel.")]
        public bool MouseWheelEdit
        {
            get
            {
                return _mouseWheelEdit;
            }
            set
            {
                // Read only by OnMouseWheel. Changing it has no immediate visual effect.
                _mouseWheelEdit = value;
            }
        }
        
        /// <summary>
        /// Indicates whether the panel operates in the read-only mode.
        /// </summary>
        [C1Category("Behavior")]
        [DefaultValue(false)]
        [C1Description("C1InputPanel.ReadOnly", "Indicates whether the panel operates in the read-only mode.")]
        public bool ReadOnly
        {
            get
            {
                return _readOnly;
            }
            set
            {
                // An unchanged value does nothing. While initializing, only the field changes;
                // EndInit later pushes the value to the components.
                if (_readOnly != value)
                {
                    _readOnly = value;

                    // Explicit update (while not initializing)
                    if (!_initializing)
                    {
                       _collection.UpdateReadOnly();
                    }
                }
            }
        }
#endregion

#region ** Properties serving the tooltip

        /// <summary>
        /// Properties of the built-in tooltip.
        /// </summary>
        /// <override/>
        [C1Category("Behavior")]
        [C1Description("C1InputPanel.ToolTipSettings", "Properties of the built-in tooltip.")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ToolTipSettings ToolTipSettings
        {
            get
            {
                return _toolTipSettings;
            }
        }

        /// <summary>
        /// Returns a value indicating whether the <see cref="ToolTipSettings"/>
        /// property should be serialized.
        /// </summary>
        /// <returns></returns>
        protected bool ShouldSerializeToolTipSettings()
        {
            // InputUtil.ShouldSerializeObject decides whether any tooltip setting needs to be
            // written by the designer.
            return InputUtil.ShouldSerializeObject(_toolTipSettings);
        }

        /// <summary>
        /// Re-declared only to hide the property from the property browser and from designer
        /// serialization; both accessors pass through to the base.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        public new System.Drawing.Text.TextRenderingHint TextRenderingHint
        {
            get
            {
                return base.TextRenderingHint;
            }
            set
            {
                base.TextRenderingHint = value;
            }
        }
#endregion

#region ** Generally (but not entirely) invisible properties

        /// <summary>
        /// Collection of input components on this panel.
        /// </summary>
        [C1Category("Behavior")]
        [C1Description("C1InputPanel.Items", "Collection of input components on this panel.")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public InputComponentCollection Items
        {
            get
            {
                return _collection;
            }
        }

        /// <summary>
        /// Returns a value indicating whether the <see cref="Items"/>
        /// property should be serialized.
        /// </summary>
        /// <returns></returns>
        protected bool ShouldSerializeItems()
        {
            // Tells the designer to write Items only when the panel has at least one component.
            return _collection.Count > 0;
        }
#endregion

#region ** Hidden properties

        /// <summary>
        /// Used to scale the theme elements, such as input components, so that the panel
        /// size can be increased or reduced indirectly.
        /// </summary>
        [DefaultValue(1.0f)]
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public float DesignScaleFactor
        {
            get
            {
                return _designScaleFactor;
            }
            set
            {
                // Values outside [1, 10.1) are ignored and the previous factor is kept: 0.5 or 12
                // leave it unchanged, while 1.5 is accepted. The setter does not reapply the
                // theme.
                if (value >= 1 && value < 10.1f) // Exclude zero and negative factors
                {
                    _designScaleFactor = value;
                }
            }
        }

        /// <summary>
        /// Gets the input component that contains the focused element of the panel,
        /// or a null reference when there is none.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public InputComponent FocusedComponent
        {
            get
            {
                // Returns null when focus is outside the panel. Otherwise it walks up from the
                // focused element to the nearest XInputElement and returns that element's
                // component.
                if (this.ContainsFocus)
                {
                    for (Element el = this.FocusedElement; el != null; el = el.Parent)
                    {
                        XInputElement xe = el as XInputElement;
                        if (xe != null) return xe.InputComponent;
                    }
                }
                return null;
            }
        }

        /// <summary>
        /// Returns the default size.
        /// </summary>
        protected override Size DefaultSize
        {
            get
            {
                // Default C1InputPanel size
                return new Size(240, 150);
            }
        }

        /// <override/>
        public override Cursor Cursor
        {
            get
            {
                return base.Cursor;
            }
            set
            {
                // The flag lets OnCursorChanged forward this explicit assignment to the base; it
                // is cleared right after.
                _cursorChanged = true;
                base.Cursor = value;
                _cursorChanged = false;
            }
        }

        /// <override/>
        public override ISite Site
        {
            get
            {
                return base.Site;
            }
            set
            {
                // Changing the site can change the cursor, so the same flag lets that notification
                // through.
                _cursorChanged = true;
                base.Site = value;
                _cursorChanged = false;
            }
        }
#endregion

#region ** Forbidden Base Members

        /// <summary>
        /// Hidden from the designer and from IntelliSense. Assignments are ignored, so the value
        /// stays whatever the base reports.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Localizable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public override bool AutoSize
        {
            get
            {
                return base.AutoSize;
            }
            set
            {
                // Setter omitted!
            }
        }

        /// <override/>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public override BorderStyle BorderStyle
        {
            // Assignments are ignored, so the base BorderStyle stays None as the constructor set
            // it. BorderThickness and BorderColor draw the border instead.
            get
            {
                return base.BorderStyle;
            }
            set
            {
                // Setter omitted!
            }
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public override Size ScrollSize
        {
            get
            {
                return base.ScrollSize;
            }
            set
            {
                // Assignments made before the window handle exists are dropped rather than stored.
                if (this.IsHandleCreated)
                {
                    base.ScrollSize = value;
                }
            }
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public override bool ScrollTrack
        {
            get
            {
                // Assignments are ignored; the base value is always returned.
                return base.ScrollTrack;
            }
            set
            {
                // Setter omitted!
            }
        }

        /// <summary>
        /// Overridden only to mark Text as not bindable; both accessors pass through.
        /// </summary>
        [Bindable(false)]
        public override string Text
        {
            get
            {
                return base.Text;
            }
            set
            {
                base.Text = value;
            }
        }
#endregion

#region ** Serialization enhancements

        /// <summary>
        /// Occurs after the user clicks a hyperlink in the tooltip.
        /// </summary>
        [C1Description("C1InputPanel.ToolTipLinkClicked", "Occurs after the user clicks a hyperlink in the tooltip.")]
        [C1Category("Behavior")]
        public event ToolTipLinkClickedEventHandler ToolTipLinkClicked;

        /// <summary>
        /// Raised from ToolTipLinkClickedHandler for each tooltip link click, with the button, link
        /// and target of that click.
        /// </summary>
        protected virtual void OnToolTipLinkClicked(ToolTipLinkClickedEventArgs e)
        {
            if (ToolTipLinkClicked != null)
            {
                ToolTipLinkClicked(this, e);
            }
        }

        /// <summary>
        /// Occurs before an <b>InputControlHost</b> starts loading from XML.
        /// </summary>
        [C1Description("C1InputPanel.ControlHostFromXmlNode", "Occurs before an InputControlHost starts loading from XML.")]
        [C1Category("Serialization")]
        public event EventHandler<ControlHostFromXmlNodeEventArgs> ControlHostFromXmlNode;

        /// <summary>
        /// Protected internal, so component-loading code in this assembly can raise it before a
        /// control host reads its node.
        /// </summary>
        protected internal virtual void OnControlHostFromXmlNode(ControlHostFromXmlNodeEventArgs e)
        {
            EventHandler<ControlHostFromXmlNodeEventArgs> handler = ControlHostFromXmlNode;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        /// <summary>
        /// Occurs when the <b>C1InputPanel</b> control is loaded from XML.
        /// </summary>
        [C1Category("Serialization")]
        [C1Description("C1InputPanel.InputPanelDeserialized", "Occurs when the C1InputPanel control is loaded from XML.")]
        public event EventHandler<EventArgs> InputPanelDeserialized;

        /// <summary>
        /// Raised once per Load, after the ItemDeserialized events for all components and before
        /// the designer transaction commits.
        /// </summary>
        protected virtual void OnInputPanelDeserialized(EventArgs e)
        {
            EventHandler<EventArgs> handler = InputPanelDeserialized;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        /// <summary>
        /// Occurs when an <b>InputComponent</b> is loaded from XML.
        /// </summary>
        [C1Category("Serialization")]
        [C1Description("C1InputPanel.ItemDeserialized", "Occurs when an InputComponent is loaded from XML.")]
        public event EventHandler<ItemDeserializedEventArgs> ItemDeserialized;

        /// <summary>
        /// Raised by LoadInternal once for each component, nested components included.
        /// </summary>
        protected virtual void OnItemDeserialized(ItemDeserializedEventArgs e)
        {
            EventHandler<ItemDeserializedEventArgs> handler = ItemDeserialized;
            if (handler != null)
            {
                handler(this, e);
            }
        }
#endregion

        /// <override/>
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public new event EventHandler LayoutCompleted;

        /// <summary>
        /// Raises the LayoutCompleted event declared here, which hides the base event of the same
        /// name.
        /// </summary>
        internal void OnLayoutCompleted()
        {
            if (LayoutCompleted != null)
            {
                LayoutCompleted(this, EventArgs.Empty);
            }
        }

        /// <override/>
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public new event ControlEventHandler ControlAdded
        {
            // Handlers added here are not stored, so they are never invoked. This applies only to
            // subscriptions made through a C1InputPanel reference; a Control-typed reference binds
            // to the base event.
            add
            {
                // Returns without effect
            }
            remove
            {
                // Returns without effect
            }
        }

        /// <override/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public new event ControlEventHandler ControlRemoved
        {
            // Same behavior as ControlAdded: handlers added through a C1InputPanel reference are
            // discarded.
            add
            {
                // Returns without effect
            }
            remove
            {
                // Returns without effect
            }
        }

        /// <summary>
        /// Suspends the input panel layout while a set of changes to input panel settings
        /// is being applied in a series of assignments to the individual properties.
        /// </summary>
        /// <remarks>
        /// <para>
        ///   The input panel layout logic takes over after <see cref="EndUpdate"/> is called.
        /// </para>
        /// </remarks>
        public void BeginUpdate()
        {
            // Only the first call sends WM_SETREDRAW with 0, and only when a handle exists; nested
            // calls just increment the count. Begin, Begin, End leaves the count at 1, so the
            // panel is still suspended.
            if (_updateSuspended > 0)
            {
                _updateSuspended++;
            }
            else
            {
                _updateSuspended = 1;

                if (this.IsHandleCreated)
                {
                    NativeMethods.SendMessage(this.Handle, NativeMethods.WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero);
                }
            }
        }

        /// <summary>
        /// Resumes the input panel layout after a set of changes to input panel setting
        /// has been applied and the layout suspended with <see cref="BeginUpdate"/>.
        /// </summary>
        public void EndUpdate()
        {
            // A count above 1 only decrements. At 1, the count drops to 0, redraw is re-enabled,
            // the panel and its children are invalidated, and ReapplyTheme runs even without a
            // handle. An extra EndUpdate at 0 does nothing.
            if (_updateSuspended > 1)
            {
                _updateSuspended--;
            }
            else if (_updateSuspended != 0)
            {
                _updateSuspended = 0;

                if (this.IsHandleCreated)
                {
                    NativeMethods.SendMessage(this.Handle, NativeMethods.WM_SETREDRAW, new IntPtr(1), IntPtr.Zero);
                    this.Invalidate(true);
                }
                
                ReapplyTheme();
            }
        }

        #region ** Binding

        /// <summary>
        /// Sets the data source and data member.
        /// </summary>
        /// <param name="dataSource">Data source.</param>
        /// <param name="dataMember">Data member or member path.</param>
        /// <param name="populate">
        /// Determines whether the components will be populated automatically
        /// using the default layout algorithm.
        /// </param>
        public void SetDataBinding(object dataSource, string dataMember, bool populate)
        {
            // A null member becomes the empty string, the same value that DataMember uses as its
            // default.
            if (dataMember == null)
            {
                dataMember = string.Empty;
            }

            // With populate true, the binding manager builds bound components using its default
            // layout. Otherwise it only records the source and member.
            if (populate)
            {
                _bindingManager.PopulateWithBoundComponents(dataSource, dataMember);
            }
            else
            {
                _bindingManager.SetDataBindingDirect(dataSource, dataMember);
            }
        }

        /// <override/>
        [DefaultValue(null)]
        [RefreshProperties(RefreshProperties.Repaint)]
        [AttributeProvider(typeof(IListSource))]
        [C1Category("Data")]
        [C1Description("C1InputPanel.DataSource", "The data source object for the panel.")]
        public object DataSource
        {
            get
            {
                // Both DataSource and DataMember are stored only in the binding manager, so
                // setting either one goes through its logic.
                return _bindingManager.DataSource;
            }
            set
            {
                _bindingManager.DataSource = value;
            }
        }

        /// <override/>
        [Editor("System.Windows.Forms.Design.DataMemberListEditor, System.Design", typeof(UITypeEditor))]
        [DefaultValue("")]
        [C1Category("Data")]
        [C1Description("C1InputPanel.DataMember", "The specific list in a DataSource object that the panel should display.")]
        public string DataMember
        {
            get
            {
                return _bindingManager.DataMember;
            }
            set
            {
                _bindingManager.DataMember = value;
            }
        }
        #endregion

        #region ** Tooltips

        internal bool IsExternalTooltip
        {
            get
            {
                // True when a SuperTooltip has been assigned; otherwise the panel uses its inner
                // tooltip.
                return this.SuperTooltip != null;
            }
        }

        internal C1SuperTooltipBase GetTooltipInstance()
        {
            // Returns EffectiveTooltip, the tooltip that every ShowToolTip overload shows through.
            return this.EffectiveTooltip;
        }

        /// <override/>
        public new void SetToolTip(Control control, string text)
        {
            // Text for the panel itself is stored on the root element; text for any other control
            // is handled by the base.
            if (control == this)
            {
                _xip.ToolTipText = text;
            }
            else
            {
                base.SetToolTip(control, text);
            }
        }

        /// <override/>
        public new string GetToolTip(Control control)
        {
            if (control == this)
            {
                return _xip.ToolTipText;
            }
            else
            {
                return base.GetToolTip(control);
            }
        }

        /// <summary>
        /// Displays a tooltip with the specified text at a given control position.
        /// </summary>
        public new void ShowToolTip(string text, Control control, Point pt)
        {
            // The plain text overloads pass straight to EffectiveTooltip and do not check the
            // control argument.
            this.EffectiveTooltip.Show(text, control, pt);
        }

        /// <override/>
        public new void ShowToolTip(string text, Control control, Point pt, int duration)
        {
            this.EffectiveTooltip.Show(text, control, pt, duration);
        }

        /// <override/>
        public new void ShowToolTip(string text, Control control, int x, int y)
        {
            this.EffectiveTooltip.Show(text, control, x, y);
        }

        /// <override/>
        public new void ShowToolTip(string text, Control control, int x, int y, int duration)
        {
            this.EffectiveTooltip.Show(text, control, x, y, duration);
        }

        /// <override/>
        public void ShowToolTip(InputComponent inputComponent, Point pt)
        {
            // -1 is passed as the duration in place of a value chosen by the caller.
            ShowToolTip(inputComponent, pt, -1);
        }

        /// <override/>
        public void ShowToolTip(InputComponent inputComponent, Point pt, int duration)
        {
            // Input component must be valid and attached
            if (inputComponent != null)
            {
                // Nothing is shown for a null or detached component, a hidden element, or one
                // whose host is not the component's panel. The text used is ErrorText, else
                // ToolTipText, else EllipsisToolTip; an empty error with tooltip "Name" shows
                // "Name".
                C1InputPanel ip = inputComponent.InputPanel;

                if (ip != null)
                {
                    XInputElement xe = inputComponent.XInputElement;

                    // Element must be visible and in this panel
                    if (xe.IsVisible && xe.HostControl == ip)
                    {
                        string text = xe.ErrorText;

                        if (text.Length == 0)
                        {
                            text = xe.ToolTipText;
                        }

                        if (text.Length == 0)
                        {
                            text = xe.EllipsisToolTip;
                        }

                        this.EffectiveTooltip.Show(text, ip, pt, duration);
                    }
                }
            }
        }

        /// <override/>
        public void ShowToolTip(InputComponent inputComponent, int x, int y)
        {
            ShowToolTip(inputComponent, new Point(x, y), -1);
        }

        /// <override/>
        public void ShowToolTip(InputComponent inputComponent, int x, int y, int duration)
        {
            ShowToolTip(inputComponent, new Point(x, y), duration);
        }
        #endregion

        #region ** Miscellaneous public methods and properties

        /// <override/>
        /// <returns>
        /// This method returns a reference to the component that contains the specified client coordinates.
        /// </returns>
        /// <param name="point">
        /// A <b>Point</b> instance that represents the specified coordinates.
        /// </param>
        public InputComponent GetItemAt(Point point)
        {
            // The client point is also converted to screen coordinates for the native child-window
            // fallback. explicitQuery true means disabled components are returned as well.
            return GetItemAt(point, this.PointToScreen(point), true);
        }

        /// <override/>
        public void ScrollIntoView(InputComponent inputComponent)
        {
            // Input component must be valid and attached
            if (inputComponent != null)
            {
                // Skipped for a null or detached component, a hidden element, or one whose host is
                // not its panel.
                C1InputPanel ip = inputComponent.InputPanel;

                if (ip != null)
                {
                    XInputElement xe = inputComponent.XInputElement;

                    // Element must be visible and in this panel
                    if (xe.IsVisible && xe.HostControl == ip)
                    {
                        ip.XInputPanel.ScrollablePanel.ScrollIntoView(xe);
                        // DoEvents processes pending window messages before the method returns.
                        Application.DoEvents();
                    }
                }
            }
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ScrollIntoView(Point pt)
        {
            // No implementation
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ScrollIntoView(Rectangle r)
        {
            // No implementation
        }

        /// <override/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public Rectangle GetItemRectangle(InputComponent inputComponent)
        {
            // Same result as GetItemBounds.
            return GetItemBounds(inputComponent);
        }

        /// <summary>
        /// Gets the client boundary around an input component in a form of a <b>rectangle</b> 
        /// within the input panel that hosts this input component.
        /// </summary>
        /// <param name="inputComponent">
        /// An input component that is currently positioned on this input panel.
        /// </param>
        /// <returns>
        /// The method returns a <b>rectangle</b> that contains the specified 
        /// input component or an empty rectangle if the component is not hosted by this panel.
        /// </returns>
        public Rectangle GetItemBounds(InputComponent inputComponent)
        {
            // Returns Rectangle.Empty for a null or detached component, a hidden element, or one
            // whose host is not its panel. Otherwise the bounds come from that panel's GetBounds.
            Rectangle r = Rectangle.Empty;

            // Input component must be valid and attached
            if (inputComponent != null)
            {
                C1InputPanel ip = inputComponent.InputPanel;

                if (ip != null)
                {
                    XInputElement xe = inputComponent.XInputElement;

                    // Element must be visible and in this panel
                    if (xe.IsVisible && xe.HostControl == ip)
                    {
                        r = ip.GetBounds(xe);
                    }
                }
            }

            return r;
        }

        /// <summary>
        /// The element type selects the content element or the tooltipped element. Any other value
        /// measures the whole component element. The empty-rectangle cases are the same as in the
        /// one-argument overload.
        /// </summary>
        public Rectangle GetItemBounds(InputComponent inputComponent, InputElementType elementType)
        {
            Rectangle r = Rectangle.Empty;

            // Input component must be valid and attached
            if (inputComponent != null)
            {
                C1InputPanel ip = inputComponent.InputPanel;

                if (ip != null)
                {
                    Element ie = inputComponent.XInputElement;

                    // Element must be visible and in this panel
                    if (ie.IsVisible && ie.HostControl == ip)
                    {
                        // Get element rectangle
                        if (elementType == InputElementType.ContentElement)
                        {
                            ie = ((XInputElement)ie).ContentElement;
                        }
                        else if (elementType == InputElementType.ToolTippedElement)
                        {
                            ie = ((XInputElement)ie).ToolTippedElement;
                        }

                        r = ip.GetBounds(ie);
                    }
                }
            }

            return r;
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public int GetScrollPanelWidth()
        {
            // Returns the scrollable panel's width, which can differ from the control's client
            // width when scroll bars or padding take space.
            return this.XInputPanel.ScrollablePanel.Width;
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void UpdateFontZoom(float fontZoomFactor, bool reapplyTheme = true)
        {
            // An unchanged factor does nothing, so setting 1.25 twice rebuilds once. Cached style
            // fonts are cleared and a refresh is flagged. Passing false lets callers batch changes
            // and reapply the theme later.
            if (_fontZoomFactor != fontZoomFactor)
            {
                _fontZoomFactor = fontZoomFactor;

                if (_inputStyle != null)
                {
                    _inputStyle.FontSet.ClearCache();
                }

                this.StyleSetNeedsRefresh = true;

                if (reapplyTheme)
                {
                    ReapplyTheme();
                }
            }
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public InputComponent GetCapturedComponent()
        {
            // Returns the nearest XInputElement ancestor's component for the element holding mouse
            // capture. Null means nothing is captured or no such ancestor exists.
            Element capture = this.CapturedElement;

            if (capture != null)
            {
                XInputElement xie = (XInputElement)capture.GetParentOfType(typeof(XInputElement));
                if (xie != null)
                {
                    return xie.InputComponent;
                }
            }

            return null;
        }
        #endregion

        #region ** Internal overrides

        /// <summary>
        /// Child controls are not scaled by the base; ScaleControl adjusts _designScaleFactor
        /// instead.
        /// </summary>
        protected override bool ScaleChildren
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Cached style fonts are derived from the panel font, so they are cleared before the
        /// refresh and the next layout rebuilds them from the new font.
        /// </summary>
        protected override void OnFontChanged(EventArgs e)
        {
            base.OnFontChanged(e);

            if (_inputStyle != null)
            {
                _inputStyle.FontSet.ClearCache();
            }

            this.StyleSetNeedsRefresh = true;

            ReapplyTheme();
        }

        protected override void ScaleControl(SizeF factor, BoundsSpecified specified)
        {
            float oldScale = _designScaleFactor;

            // Multiplies the scale by the average of the two factors and never lets it drop below
            // 1. From 1.0 with factor (1.5, 1.5) the scale becomes 1.5; with (0.5, 0.5) it is
            // clamped back to 1.
            _designScaleFactor *= (factor.Width + factor.Height) / 2;

            if (_designScaleFactor < 1)
            {
                _designScaleFactor = 1;
            }

            // Snaps to the nearest quarter only when within 0.00001, which removes float drift
            // such as 1.4999999 becoming 1.5. A real value like 1.125 stays as it is.
            float rounded = (float)Math.Round(_designScaleFactor * 4) * 0.25f;
            if (Math.Abs(rounded - _designScaleFactor) < 0.00001)
            {
                _designScaleFactor = rounded;
            }

            base.ScaleControl(factor, specified);

            // Ratio of new to old scale. With deltaScale 1.5, a tooltip MaximumWidth of 200
            // becomes (int)(300 + 0.5) = 300. A ratio of 1, as in the clamped case, skips the
            // refresh.
            float deltaScale = _designScaleFactor / oldScale;

            if (Math.Abs(deltaScale - 1) > 0.00001)
            {
                int max = _toolTipSettings.MaximumWidth;

                if (max > 0)
                {
                    _toolTipSettings.MaximumWidth = (int)(max * deltaScale + 0.5f);
                }

                this.StyleSetNeedsRefresh = true;

                ReapplyTheme();
            }
        }

        protected override void OnRightToLeftChanged(EventArgs e)
        {
            // ReapplyTheme copies the resolved right-to-left flag into the root element.
            base.OnRightToLeftChanged(e);

            ReapplyTheme();
        }

        protected override void OnBindingContextChanged(EventArgs e)
        {
            base.OnBindingContextChanged(e);

            // Skipped during initialization, after disposal, or when there is no binding context.
            // Only components without their own binding context are told about the change.
            if (!_initializing)
            {
                if (this.IsDisposed || this.BindingContext == null)
                {
                    return;
                }

                // Rebind all unbound components in this input panel to a new binding manager
                foreach (InputComponent ic in _collection)
                {
                    if (ic.BindingContextInner == null)
                    {
                        ic.OnBindingContextChanged();
                    }
                }
            }
        }

        protected override void OnBackColorChanged(EventArgs e)
        {
            // A translucent back color clears the Opaque style before the base raises
            // BackColorChanged, so the parent shows through from then on.
            if (HasOpaqueBackground())
            {
                SetStyle(ControlStyles.Opaque, false);
            }

            base.OnBackColorChanged(e);
        }

        protected override void OnEnabledChanged(EventArgs e)
        {
            // The root element is updated before the base raises EnabledChanged, so handlers see
            // the element in the new state.
            _xip.Enabled = this.Enabled;

            base.OnEnabledChanged(e);

            ReapplyTheme();
        }

        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);

            // Becoming visible gives data-bound components a chance to disable themselves when
            // there is no data.
            UpdateEnabledAfterShow();
        }

        protected override void OnCursorChanged(EventArgs e)
        {
            // Cursor notifications are forwarded only while _cursorChanged is set, that is, during
            // an explicit Cursor or Site assignment or a parent cursor change.
            if (_cursorChanged)
            {
                base.OnCursorChanged(e);
            }
        }

        protected override void OnParentCursorChanged(EventArgs e)
        {
            // Sets the flag so the parent-driven cursor change reaches OnCursorChanged and the
            // base.
            _cursorChanged = true;

            base.OnParentCursorChanged(e);

            _cursorChanged = false;
        }

        protected override void OnPaddingChanged(EventArgs e)
        {
            // The base event fires first, then the layout is rebuilt with the new padding.
            base.OnPaddingChanged(e);
            ReapplyTheme();
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            // While disposing or while a popup form is open, the wheel event is dropped without
            // calling the base. Otherwise the focused element gets the first chance to use it when
            // MouseWheelEdit is on.
            if (!_containerDisposing && BasePopupForm.TopForm == null)
            {
                XInputElement xFocused = this.FocusedElement as XInputElement;

                if (_mouseWheelEdit && xFocused != null)
                {
                    bool focused = this.Focused;

                    if (!focused)
                    {
                        // Check for directly hosted control
                        Control ctl = xFocused.InputComponent.ContainedControl;
                        // Also counts as focused when the focused component hosts a child control
                        // that has focus itself.
                        focused = (ctl != null && ctl.Focused);
                    }

                    if (focused && xFocused.HandleMouseWheel(e))
                    {
                        // Marking the event handled tells WinForms not to pass the wheel on to the
                        // parent, so the panel does not scroll.
                        HandledMouseEventArgs hme = e as HandledMouseEventArgs;
                        if (hme != null)
                        {
                            hme.Handled = true;
                        }
                    }
                    else
                    {
                        // Falls back to the base, which scrolls the panel, when the element did
                        // not use the wheel or the panel lacks focus.
                        base.OnMouseWheel(e);
                    }
                }
                else
                {
                    base.OnMouseWheel(e);
                }
            }
        }

        protected override void OnMouseEnter(EventArgs e)
        {
            if (!_containerDisposing)
            {
                // Hover is recomputed from the current cursor position, so entering or leaving the
                // panel raises MouseEnter or MouseLeave on the component under the cursor.
                OnMouseRaiseEvent(GetItemFromMouse());
                base.OnMouseEnter(e);
            }
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            if (!_containerDisposing)
            {
                OnMouseRaiseEvent(GetItemFromMouse());
                base.OnMouseLeave(e);
            }
        }

        protected override bool IsMouseInsideXView()
        {
            // The cursor counts as inside when it is over the panel's tooltip window. Otherwise
            // the parent chain of the window under the cursor is walked until it reaches the
            // panel's handle or runs out; reaching the panel means inside.
            IntPtr windowHandle = NativeMethods.WindowFromPoint(new Win32.POINT(Control.MousePosition));

            if (windowHandle != IntPtr.Zero)
            {
                Control c = Control.FromHandle(windowHandle);

                if (this.EffectiveTooltip.IsTooltipWindow(c))
                {
                    return true;
                }
            }

            IntPtr mono = windowHandle;

            IntPtr live = this.Handle;

            for (; mono != IntPtr.Zero && mono != live; mono = NativeMethods.GetParent(mono))
            {
                // No action required
            }

            return (mono != IntPtr.Zero);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            // The base event is raised first, then the press is routed to the component under the
            // cursor.
            base.OnMouseDown(e);

            if (!_containerDisposing)
            {
                HandleMouseDown(this.GetItemFromMouse(), e);
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            if (!_containerDisposing)
            {
                HandleMouseMove(this.GetItemFromMouse(), e);
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            // Returns before any work when the control is already disposed, including the base
            // MouseUp event.
            if (this.IsDisposed)
            {
                return;
            }

            base.OnMouseUp(e);

            if (!_containerDisposing)
            {
                HandleMouseUp(this.GetItemFromMouse(), e);
            }
        }

        protected override void OnClick(EventArgs e)
        {
            // Mouse capture is released before the base raises Click.
            NativeMethods.ReleaseCapture();
            base.OnClick(e);
        }

        protected override void OnDoubleClick(EventArgs e)
        {
            NativeMethods.ReleaseCapture();
            base.OnDoubleClick(e);

            if (!_containerDisposing)
            {
                // The double-click is routed to the enabled component under the cursor, if there
                // is one.
                HandleDoubleClick(this.GetItemFromMouse());
            }
        }

        protected override void OnLostFocus(EventArgs e)
        {
            base.OnLostFocus(e);

            if (!_containerDisposing)
            {
                // With an element focused and some application form active, the element keeps its
                // focus state and PendingFocus is set. With no active form, PendingFocus is
                // cleared, the element gets OnLostFocus and is repainted.
                if (this.FocusedElement != null)
                {
                    _pendingFocus = true;

                    if (Form.ActiveForm != null)
                    {
                        return;
                    }

                    _pendingFocus = false;

                    this.FocusedElement.OnLostFocus(e);

                    if (this.FocusedElement != null)
                    {
                        this.Invalidate(this.FocusedElement);
                    }
                }
            }
        }

        protected override void OnGotFocus(EventArgs e)
        {
            // Clearing before the base call when nothing is focused lets the base focus handling
            // see PendingFocus as false. It is always cleared afterwards.
            if (this.FocusedElement == null)
            {
                _pendingFocus = false;
            }

            base.OnGotFocus(e);
            _pendingFocus = false;
        }

        public override bool IsInputKey(Control ctl, Keys keyData)
        {
            // While a popup form is open, Tab and Shift+Tab count as input keys, so they are not
            // used for focus navigation.
            if (keyData == Keys.Tab || keyData == (Keys.Tab | Keys.Shift))
            {
                if (BasePopupForm.TopForm != null)
                {
                    return true;
                }
            }

            return base.IsInputKey(keyData);
        }

        [SecurityPermissionAttribute(SecurityAction.LinkDemand, Flags = SecurityPermissionFlag.UnmanagedCode)]
        protected override void WndProc(ref Message m)
        {
            int msg = m.Msg;
            // For WM_CONTEXTMENU, only the low 32 bits of LParam are kept. If a component handled
            // its ContextMenuShowing event, the message stops here and the default processing is
            // skipped.
            if (msg == NativeMethods.WM_CONTEXTMENU)
            {
                if (HandleCtxMenu((uint)(m.LParam.ToInt64() & 0xFFFFFFFFL)))
                {
                    return;
                }
            }
            base.WndProc(ref m);
        }

        protected override void OnPaintBackground(PaintEventArgs pevent)
        {
            // The base paints the background only for a translucent back color, matching the case
            // in which OnBackColorChanged cleared the Opaque style.
            if (!this.UpdatingSuppressed && HasOpaqueBackground())
            {
                base.OnPaintBackground(pevent);
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // Nothing is painted while updates are suspended, during initialization or during
            // disposal.
            if (this.UpdatingSuppressed)
            {
                return;
            }

            // A visual style that changed without an update, such as an ambient change, is copied
            // into the root element before painting.
            if (_xip.VisualStyle != this.VisualStyle)
            {
                UpdateVisualStyle();
            }

            base.OnPaint(e);

            // At design time, a panel without a border gets a dashed outline so its extent stays
            // visible.
            if (this.BorderThickness == 0 && this.DesignMode)
            {
                ControlPaint.DrawBorder(e.Graphics, this.ClientRectangle,
                    SystemColors.ControlDark,
                    ButtonBorderStyle.Dashed);
            }
        }

        protected override bool ProcessMnemonic(char charCode)
        {
            // Any disabled or hidden ancestor, nested input panels included, stops mnemonic
            // processing.
            for (Control c = this; c != null; c = c.Parent) // Support nesting of C1InputPanel
            {
                if (!c.Enabled || !c.Visible)
                {
                    return false;
                }
            }

            // Only direct children of the content element are examined. The first visible, enabled
            // one that wants the character handles it.
            foreach (Element el in _xip.ContentElement.Children)
            {
                XInputElement xe = el as XInputElement;
                if (xe != null && xe.Visible && xe.Enabled && xe.WantsMnemonic(charCode))
                {
                    return xe.ProcessMnemonic(charCode);
                }
            }

            return false;
        }
        #endregion

        #region ** Private implementation

        #region ** Private event handlers

        private void ToolTipLinkClickedHandler(object sender, C1SuperLabelLinkClickedEventArgs e)
        {
            C1SuperTooltipBase tip = sender as C1SuperTooltipBase;

            // In tracking mode, the tip is hidden and the owning form gets back its active caption
            // through WM_NCACTIVATE when it is not the active form. The form is then focused, and
            // layered forms are invalidated.
            if (tip != null && tip.TrackingMode)
            {
                tip.Hide();

                Form form = this.FindForm();

                if (form != null)
                {
                    if (form != Form.ActiveForm)
                    {
                        NativeMethods.SendMessage(form.Handle, WM_NCACTIVATE, new IntPtr(1), IntPtr.Zero);
                    }

                    if (form.CanFocus)
                    {
                        form.Focus();
                    }

                    if (form.AllowTransparency)
                    {
                        form.Invalidate();
                    }
                }
            }

            // The public event is raised for every click, in tracking mode or not.
            OnToolTipLinkClicked(new ToolTipLinkClickedEventArgs(e.Button, e.HRef, e.Target));
        }
        #endregion

        #region ** Private properties

        internal bool Initializing
        {
            get
            {
                // Reports true during disposal too, so components treat teardown like
                // initialization.
                return _initializing || _containerDisposing;
            }
        }

        internal bool UpdatingSuppressed
        {
            get
            {
                // Combines suspension, initialization and disposal into the single check that
                // guards painting and ReapplyTheme.
                return _updateSuspended > 0 || _initializing || _containerDisposing;
            }
        }

        internal bool InDesignMode
        {
            get
            {
                return this.DesignMode;
            }
        }

        internal XInputPanel XInputPanel
        {
            get
            {
                return _xip;
            }
        }

        internal bool PendingFocus
        {
            get
            {
                return _pendingFocus;
            }
        }

        internal bool Rtl
        {
            get
            {
                // True only when the RightToLeft property reads Yes; ReapplyTheme copies this into
                // the root element.
                return this.RightToLeft == RightToLeft.Yes;
            }
        }

        internal bool CustomStyle
        {
            get
            {
                return _xip.CustomStyle;
            }
        }

        internal XStyleSet XStyleSet
        {
            get
            {
                return _xip.XStyleSet;
            }
        }

        internal InputTheme.StyleSet ThemeStyleSet
        {
            get
            {
                return _xip.ThemeStyleSet;
            }
        }

        private bool OwnsInputStyle
        {
            get
            {
                return _ownsInputStyle;
            }
            set
            {
                _ownsInputStyle = value;
            }
        }

        private void DestroyInputStyle()
        {
            if (_inputStyle != null)
            {
                // Unsubscribes before any disposal so the old style can no longer call
                // OnStyleChanged. Only an owned style is disposed, and ownership is reset at the
                // same time.
                _inputStyle.StyleChanged -= new EventHandler(OnStyleChanged);

                if (OwnsInputStyle)
                {
                    OwnsInputStyle = false;
                    _inputStyle.Dispose();
                }

                _inputStyle = null;
            }
        }

        internal bool StyleSetNeedsRefresh
        {
            get
            {
                return _needRefresh;
            }
            set
            {
                _needRefresh = value;
            }
        }

        private bool HasOpaqueBackground()
        {
            Color col = this.BackColor;

            // Returns true only for a set color whose alpha is below 255. ARGB 80FFFFFF gives
            // true, while FFFFFFFF and Color.Empty give false.
            return (!col.IsEmpty && col.A < 255);
        }

        internal float FontZoomFactor
        {
            get
            {
                return _fontZoomFactor;
            }
        }
        #endregion

        #region ** Private methods

        internal int Zoom(int n)
        {
            // Scales and rounds toward zero with a bias just under one half, so exact halves round
            // down in magnitude. At scale 1.25, 10 becomes (int)12.9995 = 12 and -10 becomes -12;
            // at scale 1.5, 7 becomes 10.
            return (int)(_designScaleFactor * n + (n > 0 ? 0.4995f : -0.4995f));
        }

        internal int Unzoom(int n)
        {
            // Inverse of Zoom with the same bias. At scale 1.5, 15 becomes (int)10.4995 = 10.
            return (int)(n / _designScaleFactor + (n > 0 ? 0.4995f : -0.4995f));
        }

        internal Size ZoomSize(int width, int height)
        {
            return new Size(Zoom(width), Zoom(height));
        }

        internal Size ZoomSize(Size size)
        {
            return new Size(Zoom(size.Width), Zoom(size.Height));
        }

        /// <summary>
        /// Each side is zoomed separately, so unequal sides keep their own rounding.
        /// </summary>
        internal Thickness ZoomThick(int width)
        {
            return new Thickness(Zoom(width));
        }

        internal Thickness ZoomThick(int leftRight, int topBottom)
        {
            return new Thickness(Zoom(leftRight), Zoom(topBottom));
        }

        internal Thickness ZoomThick(int left, int top, int right, int bottom)
        {
            return new Thickness(Zoom(left), Zoom(top), Zoom(right), Zoom(bottom));
        }

        private void UpdateVisualStyle()
        {
            _xip.VisualStyle = this.VisualStyle;
        }

        private void UpdateTooltipStyle()
        {
            // Office and Windows7 styles map to fixed gradients. Custom takes every tooltip
            // default from the InputStyle and returns early. All other styles set no gradient and
            // then fall through to the reset block.
            ToolTipSettings ts = _toolTipSettings;

            switch (this.VisualStyle)
            {
                case VisualStyle.Office2007Black:
                case VisualStyle.Office2010Black:
                case VisualStyle.Windows7:
                    ts.DefaultGradient = ToolTipGradient.Vista;
                    break;

                case VisualStyle.Office2007Blue:
                case VisualStyle.Office2010Blue:
                    ts.DefaultGradient = ToolTipGradient.Blue;
                    break;

                case VisualStyle.Office2007Silver:
                case VisualStyle.Office2010Silver:
                    ts.DefaultGradient = ToolTipGradient.Silver;
                    break;

                default:
                    if (this.VisualStyle != VisualStyle.Custom)
                    {
                        ts.DefaultGradient = ToolTipGradient.None;
                        break;
                    }

                    InputStyle style = this.InputStyle;

                    // The gradient is stored as an integer constant in the style and cast back to
                    // ToolTipGradient. The back color is forced opaque before use.
                    ts.DefaultGradient = (ToolTipGradient)style.ConstSet[StyleConst.TooltipGradient];
                    ts.DefaultFont = style.FontSet[StyleFont.Tooltip].GetFont(this.Font, _fontZoomFactor);
                    ts.DefaultBackColor = InputUtil.MakeOpaque(style.ColorSet[StyleColor.TooltipBackground]);
                    ts.DefaultForeColor = style.ColorSet[StyleColor.TooltipText];
                    ts.DefaultBorderColor = style.ColorSet[StyleColor.TooltipBorder];
                    ts.DefaultBorder = style.FlagSet[StyleFlag.TooltipBorder];
                    ts.DefaultShadow = style.FlagSet[StyleFlag.TooltipShadow];
                    ts.DefaultRoundedCorners = style.FlagSet[StyleFlag.TooltipRoundedCorners];
                    ts.DefaultUseFading = style.FlagSet[StyleFlag.TooltipUseFading];
                    return;
            }

            // Built-in styles use the panel font and reset all other tooltip defaults.
            ts.DefaultFont = this.Font;
            ts.ResetDefaultBackColor();
            ts.ResetDefaultForeColor();
            ts.ResetDefaultBorderColor();
            ts.ResetDefaultBorder();
            ts.ResetDefaultShadow();
            ts.ResetDefaultRoundedCorners();
            ts.ResetDefaultUseFading();
        }

        // Workaround for perpetuation of protected visibility for base members
        internal void RaiseBackgroundImageChanged()
        {
            // Internal wrappers so other code in this assembly can raise these protected change
            // notifications on the panel.
            this.OnBackgroundImageChanged(EventArgs.Empty);
        }

        internal void RaiseBackgroundImageLayoutChanged()
        {
            this.OnBackgroundImageLayoutChanged(EventArgs.Empty);
        }

        internal void RaiseBackColorChanged()
        {
            this.OnBackColorChanged(EventArgs.Empty);
        }

        internal void RaiseForeColorChanged()
        {
            this.OnForeColorChanged(EventArgs.Empty);
        }

        /// <summary>
        /// Sends the <see cref="InputComponent.EnforceComponentsToDisableOnNoData"/> 
        /// notification to each input component that may require this notification.
        /// </summary>
        internal void UpdateEnabledAfterShow()
        {
            // Runs only at run time and while visible. Each top-level component decides whether it
            // and its children must be disabled because there is no data.
            if (this.Visible && !this.DesignMode)
            {
                foreach (InputComponent ic in _collection)
                {
                    ic.EnforceComponentsToDisableOnNoData();
                }
            }
        }

        /// <summary>
        /// Removes all input panel items at the design time.
        /// </summary>
        /// <param name="selectPanel">
        /// Indicates whether panel should be selected at design time after the purge action is completed.
        /// </param>
        internal bool PurgeItemsAtDesignTime(bool selectPanel)
        {
            // Without change or selection services, the collection is simply cleared and false is
            // returned.
            ISite site = this.Site;

            IComponentChangeService changeSvc = null;
            ISelectionService selectSvc = null;

            bool reentrant = false;

            if (site != null)
            {
                changeSvc = (IComponentChangeService)site.GetService(typeof(IComponentChangeService));
                selectSvc = (ISelectionService)site.GetService(typeof(ISelectionService));
            }

            if (changeSvc == null || selectSvc == null)
            {
                _collection.Clear(true);
                return reentrant;
            }

            if (selectPanel)
            {
                selectSvc.SetSelectedComponents(new IComponent[] { this });
            }

            // Sited components clear their designer-side collections through the change service.
            // Any unsited component makes the purge keep unsited items.
            foreach (InputComponent ic in _collection)
            {
                if (ic.Site != null)
                {
                    ic.ClearCollectionOnDesignSurface(changeSvc);
                }
                else
                {
                    reentrant = true;
                }
            }

            PropertyDescriptor prop = TypeDescriptor.GetProperties(this).Find("Items", false);

            // The Items change is bracketed by OnComponentChanging and OnComponentChanged, so the
            // designer records it.
            changeSvc.OnComponentChanging(this, prop);

            if (!reentrant)
            {
                _collection.Clear(true);
            }
            else
            {
                // Removes only sited components, walking backwards so the indices stay valid. [A
                // sited, B unsited, C sited] ends as [B] and returns true.
                for (int n = _collection.Count - 1; n >= 0; n--)
                {
                    InputComponent ic = _collection[n];
                    if (ic.Site != null)
                    {
                        _collection.RemoveAt(n);
                        ic.Dispose();
                    }
                }
            }

            changeSvc.OnComponentChanged(this, prop, null, null);

            return reentrant;
        }
        #endregion

        #region ** Main private methods

        /// <summary>
        /// Reconstructs the panel layout for the given style.
        /// </summary>
        internal void ReapplyTheme()
        {
            // Does nothing while updates are suspended. Otherwise it syncs the visual style,
            // tooltip defaults and right-to-left flag into the root element before applying the
            // theme.
            if (!this.UpdatingSuppressed)
            {
                if (_xip.VisualStyle != VisualStyle)
                {
                    UpdateVisualStyle();
                }
                
                UpdateTooltipStyle();

                _xip.RightToLeft = this.Rtl;
                _xip.ApplyTheme();
            }
        }

        private bool HandleCtxMenu(uint lParam)
        {
            InputComponent ic = null;

            // A keyboard-invoked menu carries lParam 0xFFFFFFFF, which makes x and y both -1.
            // Mouse coordinates are signed 16-bit values: 0x00C8FFF6 gives x = -10 and y = 200, as
            // on a monitor left of the primary one.
            int x = (short)(lParam & 0xffff), y = (short)(lParam >> 16);

            if (lParam == 0xffffffff) // Keyboard input case
            {
                XInputElement xe = this.FocusedElement as XInputElement;

                if (xe != null)
                {
                    ic = xe.InputComponent;
                }
            }
            else // Mouse input case
            {
                Point screenPoint = new Point(x, y);

                // Mouse case: the component under the screen point, found with explicitQuery
                // false, so disabled components get no context menu.
                ic = GetItemAt(this.PointToClient(screenPoint), screenPoint, false);
            }

            return (ic != null && HandleContextMenu(ic, x, y));
        }

        internal bool HandleContextMenu(InputComponent ic, int x, int y)
        {
            if (x == -1 && y == -1) // Keyboard input case
            {
                // Keyboard case: the menu point is the center of the component's content element
                // in screen coordinates. A rectangle at (100, 50) of size 40 x 20 gives x = 120
                // and y = 60.
                Rectangle rect = this.RectangleToScreen(GetBounds(ic.XInputElement.ContentElement));
                x = ((rect.Width) >> 1) + rect.X;
                y = ((rect.Height) >> 1) + rect.Y;
            }

            this.EffectiveTooltip.Hide();

            // The tooltip is hidden before ContextMenuShowing is raised. The handler's Handled
            // flag decides whether WndProc swallows the message.
            ContextMenuShowingEventArgs ev = new ContextMenuShowingEventArgs(x, y);
            ic.RaiseContextMenuShowing(ev);
            return ev.Handled;
        }

        /// <override/>
        internal void HandleMouseMove(InputComponent ic, MouseEventArgs e)
        {
            // While a component holds capture, it receives every move; otherwise hover is updated
            // and the component under the cursor gets the move.
            if (_captured != null)
            {
                _captured.RaiseMouseMove(e);
            }
            else
            {
                OnMouseRaiseEvent(ic);

                if (ic != null && ic.SupportMouseEvents)
                {
                    ic.RaiseMouseMove(e);
                }
            }
        }

        /// <override/>
        internal void HandleMouseDown(InputComponent ic, MouseEventArgs e)
        {
            // A non-left press while captured goes only to the captured component. A left press
            // while captured first sends that component a synthesized left MouseUp and releases
            // it, then proceeds as a fresh press.
            if (_captured != null)
            {
                if (e.Button != MouseButtons.Left)
                {
                    _captured.RaiseMouseDown(e);
                    return;
                }
                else
                {
                    _captured.RaiseMouseUp(new MouseEventArgs(MouseButtons.Left, 1, e.X, e.Y, e.Delta));
                    _captured = null;
                }
            }

            OnMouseRaiseEvent(ic);

            if (ic != null && ic.SupportMouseEvents)
            {
                if (e.Button == MouseButtons.Left)
                {
                    // Only the left button captures, so right or middle presses never redirect
                    // later events.
                    _captured = ic;
                }

                ic.RaiseMouseDown(e);
            }
        }

        /// <override/>
        internal void HandleMouseUp(InputComponent ic, MouseEventArgs e)
        {
            // The captured component receives the MouseUp; capture ends only on a left release.
            // Hover is recomputed afterwards in either case.
            if (_captured != null)
            {
                _captured.RaiseMouseUp(e);

                if (e.Button == MouseButtons.Left)
                {
                    _captured = null;
                }
            }
            else if (ic != null && ic.SupportMouseEvents)
            {
                ic.RaiseMouseUp(e);
            }

            OnMouseRaiseEvent(ic);
        }

        /// <override/>
        internal void HandleDoubleClick(InputComponent ic)
        {
            // The double-click is raised only for components that support it.
            if (ic != null && ic.SupportDoubleClick)
            {
                ic.RaiseDoubleClick(true);
            }
        }

        private void OnMouseRaiseEvent(InputComponent ic)
        {
            // When the hovered component changes, the old one gets MouseLeave and the new one
            // MouseEnter. Components without mouse-event support are tracked but not notified.
            if (ic != _hover)
            {
                if (_hover != null && _hover.SupportMouseEvents)
                {
                    _hover.RaiseMouseLeave(EventArgs.Empty);
                }

                _hover = ic;

                if (ic != null && ic.SupportMouseEvents)
                {
                    ic.RaiseMouseEnter(EventArgs.Empty);
                }
            }
        }

        private InputComponent GetItemFromMouse()
        {
            // Uses the current cursor position instead of event coordinates, and excludes disabled
            // components.
            Point screenPoint = Control.MousePosition;
            return GetItemAt(this.PointToClient(screenPoint), screenPoint, false);
        }

        private InputComponent GetItemAt(Point client, Point screen, bool explicitQuery)
        {
            // Hit-tests the elements first. If that finds nothing, the native window under the
            // point is used: its parent chain is walked up to the panel, leaving child as the
            // panel's direct child window.
            Element e = this.HitTest(client);

            if (e == null)
            {
                IntPtr child = NativeMethods.WindowFromPoint(new Win32.POINT(screen));

                if (child != IntPtr.Zero)
                {
                    // Check for descendance from panel and improve handle of a child control
                    IntPtr mono = NativeMethods.GetParent(child);
                    IntPtr live = this.Handle;

                    for (; mono != IntPtr.Zero && mono != live; mono = NativeMethods.GetParent(mono))
                    {
                        child = mono;
                    }

                    // Attempt to get a child control and the parent element tagged to it
                    if (mono == live)
                    {
                        // That child control's Tag is taken as an element, and used only if the
                        // element belongs to this panel.
                        Control c = Control.FromHandle(child);

                        if (c != null)
                        {
                            e = c.Tag as Element;

                            if (e != null && e.HostControl != this)
                            {
                                e = null;
                            }
                        }
                    }
                }
            }

            // Attempt to find the input component
            XInputElement xe = e as XInputElement;
            // A hit on an inner element is resolved to its nearest XInputElement ancestor, whose
            // component is the result.
            if (e != null && xe == null)
            {
                xe = e.GetParentOfType(typeof(XInputElement)) as XInputElement;
            }

            // No confirmed component at the point
            if (xe == null || (!explicitQuery && !xe.IsEnabled))
            {
                // Disabled components are excluded unless the query came from the public
                // GetItemAt.
                return null;
            }

            // Confirmed component is found
            return xe.InputComponent;
        }
        #endregion

        #region ** Theme support

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ThemeChanged(object newTheme)
        {
            C1.Win.C1Themes.Shared.C1ThemeProxy tp = null;

            // A null theme skips the VisualStyle change and resets the private style to the
            // default theme color and lightness.
            if (newTheme != null)
            {
                tp = new C1.Win.C1Themes.Shared.C1ThemeProxy(newTheme);

                // A theme without a VisualStyle entry gives Custom. Any other style is applied as
                // is and ends the method before the input style or background image are touched.
                VisualStyle vs = tp.GetEnum("C1InputPanel\\VisualStyle", VisualStyle.Custom);

                // Check whether a new theme differs from the current VisualStyle
                if (vs != this.VisualStyle)
                {
                    this.VisualStyle = vs;
                }

                // Only the Custom style takes the theme settings
                if (vs != VisualStyle.Custom)
                {
                    return;
                }
            }

            // Change colors & sizes in a private copy of the input style
            InputStyle style = _inputStyle;
            bool needNew = false;

            // An owned style is updated in place; a shared or caller-supplied style is never
            // modified, and a new one is created instead.
            if (style == null || !OwnsInputStyle)
            {
                style = new InputStyle();
                needNew = true;
            }

            // Styling code
            Image img = null;

            if (tp == null)
            {
                style.Refresh(
                        InputStyle.DefaultThemeColor,
                        InputStyle.DefaultThemeLightness,
                        false
                    );
            }
            else
            {
                C1InputPanel.UpdateInputStyle(style, tp);

                // Background image
                string key = "C1InputPanel\\Content\\BackgroundImage";

                // The background image comes only from this theme key; without it, img stays null
                // and the image is cleared.
                if (tp.HasValue(key))
                {
                    img = tp.GetImage(key);
                }
            }

            if (needNew)
            {
                // Assign new private style to the shadowed style property
                this.InputStyle = style;

                // Ownership is set after the assignment on purpose: the setter's DestroyInputStyle
                // must still see the outgoing style as not owned, so a shared style is not
                // disposed.
                this.OwnsInputStyle = true;
            }

            // Background image
            this.BackgroundImage = img;
        }

        internal static void UpdateInputStyle(InputStyle rs, C1.Win.C1Themes.Shared.C1ThemeProxy tp)
        {
            // Palette choices fall back to Blue and LightGray when the theme leaves them out.
            ThemeColor tc = tp.GetEnum<ThemeColor>("C1InputPanel\\Palette\\ThemeColor", ThemeColor.Blue);

            ThemeLightness tl = tp.GetEnum<ThemeLightness>("C1InputPanel\\Palette\\ThemeLightness", ThemeLightness.LightGray);

            // The style changes are batched between BeginUpdate and EndUpdate, and the finally
            // block ends the batch even if reading the theme throws.
            rs.BeginUpdate();

            try
            {
                // Clears custom fonts too
                rs.Refresh(tc, tl, false);

                // Custom background brush
                UpdateInputStyleBrush(tp, rs, StyleBrush.Panel, "C1InputPanel\\Content\\Default\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.Text, "C1InputPanel\\Content\\Default\\TextColor");
                UpdateInputStyleColor(tp, rs, StyleColor.DisabledText, "C1InputPanel\\Content\\Disabled\\TextColor");

// GroupHeader

                // Custom group header background brush
                UpdateInputStyleBrush(tp, rs, StyleBrush.GroupHeader, "C1InputPanel\\Elements\\GroupHeader\\Default\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.HeaderText, "C1InputPanel\\Elements\\GroupHeader\\Default\\TextColor");
                UpdateInputStyleColor(tp, rs, StyleColor.HeaderGlyph, "C1InputPanel\\Elements\\GroupHeader\\Default\\GlyphColor");
                UpdateInputStyleColor(tp, rs, StyleColor.HeaderDisabledText, "C1InputPanel\\Elements\\GroupHeader\\Disabled\\TextColor");
                UpdateInputStyleColor(tp, rs, StyleColor.HeaderGlyphDisabled, "C1InputPanel\\Elements\\GroupHeader\\Disabled\\GlyphColor");

                UpdateInputStyleGlyph(tp, rs, StyleGlyph.CollapseGroup, "C1InputPanel\\Elements\\GroupHeader\\CollapseGroupGlyph");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.ExpandGroup, "C1InputPanel\\Elements\\GroupHeader\\ExpandGroupGlyph");

                UpdateInputStyleFont(tp, rs, StyleFont.HeaderText, "C1InputPanel\\Elements\\GroupHeader\\Font");
                UpdateInputStyleFlag(tp, rs, StyleFlag.HeaderTextFontPadding, "C1InputPanel\\Elements\\GroupHeader\\FontPadding");

// Buttons

                // Custom buttons brush
                UpdateInputStyleBrush(tp, rs, StyleBrush.Button, "C1InputPanel\\Elements\\Buttons\\Default\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.ButtonText, "C1InputPanel\\Elements\\Buttons\\Default\\TextColor");
                UpdateInputStyleColor(tp, rs, StyleColor.ButtonBorder, "C1InputPanel\\Elements\\Buttons\\Default\\BorderColor");
                UpdateInputStyleColor(tp, rs, StyleColor.DropDownArrow, "C1InputPanel\\Elements\\Buttons\\Default\\ArrowColor");
                UpdateInputStyleBrush(tp, rs, StyleBrush.ButtonDisabled, "C1InputPanel\\Elements\\Buttons\\Disabled\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.ButtonDisabledText, "C1InputPanel\\Elements\\Buttons\\Disabled\\TextColor");
                UpdateInputStyleColor(tp, rs, StyleColor.ButtonDisabledBorder, "C1InputPanel\\Elements\\Buttons\\Disabled\\BorderColor");
                UpdateInputStyleColor(tp, rs, StyleColor.DropDownArrowDisabled, "C1InputPanel\\Elements\\Buttons\\Disabled\\ArrowColor");
                UpdateInputStyleBrush(tp, rs, StyleBrush.ButtonHot, "C1InputPanel\\Elements\\Buttons\\Hot\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.ButtonHotText, "C1InputPanel\\Elements\\Buttons\\Hot\\TextColor");
                UpdateInputStyleColor(tp, rs, StyleColor.ButtonHotBorder, "C1InputPanel\\Elements\\Buttons\\Hot\\BorderColor");
                UpdateInputStyleColor(tp, rs, StyleColor.DropDownArrowHot, "C1InputPanel\\Elements\\Buttons\\Hot\\ArrowColor");
                UpdateInputStyleBrush(tp, rs, StyleBrush.ButtonPressed, "C1InputPanel\\Elements\\Buttons\\HotPressed\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.ButtonPressedText, "C1InputPanel\\Elements\\Buttons\\HotPressed\\TextColor");
                UpdateInputStyleColor(tp, rs, StyleColor.ButtonPressedBorder, "C1InputPanel\\Elements\\Buttons\\HotPressed\\BorderColor");
                UpdateInputStyleColor(tp, rs, StyleColor.DropDownArrowPressed, "C1InputPanel\\Elements\\Buttons\\HotPressed\\ArrowColor");
                UpdateInputStyleBrush(tp, rs, StyleBrush.ButtonToggled, "C1InputPanel\\Elements\\Buttons\\Pressed\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.ButtonToggledText, "C1InputPanel\\Elements\\Buttons\\Pressed\\TextColor");

                UpdateInputStyleBrush(tp, rs, StyleBrush.CheckBox, "C1InputPanel\\Elements\\CheckBox\\Box\\Default\\Background");
                UpdateInputStyleBrush(tp, rs, StyleBrush.CheckBoxDisabled, "C1InputPanel\\Elements\\CheckBox\\Box\\Disabled\\Background");
                UpdateInputStyleConst(tp, rs, StyleConst.CheckBoxSize, "C1InputPanel\\Elements\\CheckBox\\Box\\Size");
                UpdateInputStyleColor(tp, rs, StyleColor.CheckMark, "C1InputPanel\\Elements\\CheckBox\\Mark\\Default\\GlyphColor");
                UpdateInputStyleColor(tp, rs, StyleColor.CheckMarkDisabled, "C1InputPanel\\Elements\\CheckBox\\Mark\\Disabled\\GlyphColor");
                UpdateInputStyleColor(tp, rs, StyleColor.CheckMarkHot, "C1InputPanel\\Elements\\CheckBox\\Mark\\Hot\\GlyphColor");
                UpdateInputStyleColor(tp, rs, StyleColor.CheckMarkPressed, "C1InputPanel\\Elements\\CheckBox\\Mark\\HotPressed\\GlyphColor");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.CheckMark, "C1InputPanel\\Elements\\CheckBox\\Mark\\CheckMarkGlyph");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.IndeterminateMark, "C1InputPanel\\Elements\\CheckBox\\Mark\\IndeterminateGlyph");

                // These entries are colors filled from brush keys, so only solid brushes count; a
                // gradient brush leaves the palette color unchanged.
                UpdateInputStyleBrush(tp, rs, StyleColor.BoxBackground, "C1InputPanel\\Elements\\EditBox\\Default\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.BoxText, "C1InputPanel\\Elements\\EditBox\\Default\\TextColor");
                UpdateInputStyleColor(tp, rs, StyleColor.BoxBorder, "C1InputPanel\\Elements\\EditBox\\Default\\BorderColor");
                UpdateInputStyleBrush(tp, rs, StyleColor.BoxDisabledBackground, "C1InputPanel\\Elements\\EditBox\\Disabled\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.BoxDisabledText, "C1InputPanel\\Elements\\EditBox\\Disabled\\TextColor");
                UpdateInputStyleColor(tp, rs, StyleColor.BoxDisabledBorder, "C1InputPanel\\Elements\\EditBox\\Disabled\\BorderColor");
                UpdateInputStyleColor(tp, rs, StyleColor.BoxHotBorder, "C1InputPanel\\Elements\\EditBox\\Hot\\BorderColor");

                // Custom progress bar brushes
                UpdateInputStyleBrush(tp, rs, StyleBrush.ProgressBar, "C1InputPanel\\Elements\\ProgressBar\\Default\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.ProgressBarBorder, "C1InputPanel\\Elements\\ProgressBar\\Default\\BorderColor");
                UpdateInputStyleBrush(tp, rs, StyleBrush.ProgressBarDisabled, "C1InputPanel\\Elements\\ProgressBar\\Disabled\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.ProgressBarDisabledBorder, "C1InputPanel\\Elements\\ProgressBar\\Disabled\\BorderColor");
                UpdateInputStyleConst(tp, rs, StyleConst.ProgressBarPadding, "C1InputPanel\\Elements\\ProgressBar\\Padding");

                // Other trackbar stuff
                UpdateInputStyleColor(tp, rs, StyleColor.TrackBarSlider, "C1InputPanel\\Elements\\TrackBar\\Default\\SliderColor");
                UpdateInputStyleColor(tp, rs, StyleColor.TrackBarGlyph, "C1InputPanel\\Elements\\TrackBar\\Default\\GlyphColor");
                UpdateInputStyleColor(tp, rs, StyleColor.TrackBarSliderDisabled, "C1InputPanel\\Elements\\TrackBar\\Disabled\\SliderColor");
                UpdateInputStyleColor(tp, rs, StyleColor.TrackBarGlyphDisabled, "C1InputPanel\\Elements\\TrackBar\\Disabled\\GlyphColor");
                UpdateInputStyleColor(tp, rs, StyleColor.TrackBarGlyphHot, "C1InputPanel\\Elements\\TrackBar\\Hot\\GlyphColor");
                UpdateInputStyleColor(tp, rs, StyleColor.TrackBarGlyphPressed, "C1InputPanel\\Elements\\TrackBar\\HotPressed\\GlyphColor");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.MinusButton, "C1InputPanel\\Elements\\TrackBar\\MinusGlyph");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.PlusButton, "C1InputPanel\\Elements\\TrackBar\\PlusGlyph");
                UpdateInputStyleConst(tp, rs, StyleConst.TrackBarThumbWidth, "C1InputPanel\\Elements\\TrackBar\\ThumbWidth");
                UpdateInputStyleConst(tp, rs, StyleConst.TrackBarThumbHeight, "C1InputPanel\\Elements\\TrackBar\\ThumbHeight");
                UpdateInputStyleConst(tp, rs, StyleConst.TrackBarTickWidth, "C1InputPanel\\Elements\\TrackBar\\TickWidth");
                UpdateInputStyleConst(tp, rs, StyleConst.TrackBarTickHeight, "C1InputPanel\\Elements\\TrackBar\\TickHeight");

                UpdateInputStyleColor(tp, rs, StyleColor.ItemSeparator, "C1InputPanel\\Elements\\Miscellaneous\\SeparatorColor");
                UpdateInputStyleConst(tp, rs, StyleConst.NavigatorSeparatorWidth, "C1InputPanel\\Elements\\Miscellaneous\\NavigatorSeparatorWidth");
                UpdateInputStyleConst(tp, rs, StyleConst.RadioBoxSize, "C1InputPanel\\Elements\\Miscellaneous\\RadioBoxSize");
                UpdateInputStyleConst(tp, rs, StyleConst.RadioMarkSize, "C1InputPanel\\Elements\\Miscellaneous\\RadioMarkSize");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.SmallArrowUp, "C1InputPanel\\Elements\\Miscellaneous\\ArrowUpGlyph");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.SmallArrowDown, "C1InputPanel\\Elements\\Miscellaneous\\ArrowDownGlyph");
                UpdateInputStyleFont(tp, rs, StyleFont.Text, "C1InputPanel\\Elements\\Font");
                UpdateInputStyleFlag(tp, rs, StyleFlag.TextFontPadding, "C1InputPanel\\Elements\\FontPadding");

// Drop downs

                // Custom drop-down list brush
                UpdateInputStyleBrush(tp, rs, StyleColor.DropDownBackground, "C1InputPanel\\DropDowns\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.DropDownBorder, "C1InputPanel\\DropDowns\\BorderColor");

                // Custom drop-down header brush
                UpdateInputStyleBrush(tp, rs, StyleBrush.MenuHeader, "C1InputPanel\\DropDowns\\MenuHeader\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.MenuHeaderText, "C1InputPanel\\DropDowns\\MenuHeader\\TextColor");
                UpdateInputStyleFont(tp, rs, StyleFont.MenuHeader, "C1InputPanel\\DropDowns\\MenuHeader\\Font");
                UpdateInputStyleFlag(tp, rs, StyleFlag.MenuHeaderFontPadding, "C1InputPanel\\DropDowns\\MenuHeader\\FontPadding");

                // Custom drop-down item brushes
                UpdateInputStyleColor(tp, rs, StyleColor.MenuText, "C1InputPanel\\DropDowns\\MenuItems\\Default\\TextColor");
                UpdateInputStyleColor(tp, rs, StyleColor.MenuDisabledText, "C1InputPanel\\DropDowns\\MenuItems\\Disabled\\TextColor");
                UpdateInputStyleBrush(tp, rs, StyleBrush.MenuHot, "C1InputPanel\\DropDowns\\MenuItems\\Hot\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.MenuHotText, "C1InputPanel\\DropDowns\\MenuItems\\Hot\\TextColor");
                UpdateInputStyleBrush(tp, rs, StyleBrush.MenuPressed, "C1InputPanel\\DropDowns\\MenuItems\\Pressed\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.MenuPressedText, "C1InputPanel\\DropDowns\\MenuItems\\Pressed\\TextColor");

                UpdateInputStyleBrush(tp, rs, StyleBrush.MenuCheckBox, "C1InputPanel\\DropDowns\\MenuCheck\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.MenuCheckBoxBorder, "C1InputPanel\\DropDowns\\MenuCheck\\BorderColor");
                UpdateInputStyleColor(tp, rs, StyleColor.MenuCheckMark, "C1InputPanel\\DropDowns\\MenuCheck\\GlyphColor");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.MenuCheckMark, "C1InputPanel\\DropDowns\\MenuCheck\\CheckMarkGlyph");

                UpdateInputStyleColor(tp, rs, StyleColor.SubmenuArrow, "C1InputPanel\\DropDowns\\SubmenuArrow\\Default\\GlyphColor");
                UpdateInputStyleColor(tp, rs, StyleColor.DisabledSubmenuArrow, "C1InputPanel\\DropDowns\\SubmenuArrow\\Disabled\\GlyphColor");
                UpdateInputStyleColor(tp, rs, StyleColor.HotSubmenuArrow, "C1InputPanel\\DropDowns\\SubmenuArrow\\Hot\\GlyphColor");
                UpdateInputStyleColor(tp, rs, StyleColor.PressedSubmenuArrow, "C1InputPanel\\DropDowns\\SubmenuArrow\\Pressed\\GlyphColor");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.SubmenuArrow, "C1InputPanel\\DropDowns\\SubmenuArrow\\Glyph");

                UpdateInputStyleColor(tp, rs, StyleColor.ButtonBoxBorder, "C1InputPanel\\DropDowns\\ButtonBox\\Default\\BorderColor");
                UpdateInputStyleColor(tp, rs, StyleColor.StackScrollArrow, "C1InputPanel\\DropDowns\\ButtonBox\\Default\\GlyphColor");
                UpdateInputStyleColor(tp, rs, StyleColor.ButtonBoxHotBorder, "C1InputPanel\\DropDowns\\ButtonBox\\Hot\\BorderColor");
                UpdateInputStyleColor(tp, rs, StyleColor.StackScrollHotArrow, "C1InputPanel\\DropDowns\\ButtonBox\\Hot\\GlyphColor");
                UpdateInputStyleConst(tp, rs, StyleConst.StackScrollButtonHeight, "C1InputPanel\\DropDowns\\ButtonBox\\StackScrollHeight");

                // Custom calendar header brush
                UpdateInputStyleBrush(tp, rs, StyleBrush.CalendarHeader, "C1InputPanel\\DropDowns\\Calendar\\Header\\Default\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.CalendarHeaderText, "C1InputPanel\\DropDowns\\Calendar\\Header\\Default\\TextColor");

                UpdateInputStyleColor(tp, rs, StyleColor.CalendarArrowGlyph, "C1InputPanel\\DropDowns\\Calendar\\Header\\Default\\GlyphColor");
                UpdateInputStyleColor(tp, rs, StyleColor.CalendarArrowGlyphHot, "C1InputPanel\\DropDowns\\Calendar\\Header\\Hot\\GlyphColor");
                UpdateInputStyleColor(tp, rs, StyleColor.CalendarArrowGlyphPressed, "C1InputPanel\\DropDowns\\Calendar\\Header\\HotPressed\\GlyphColor");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.PrevMonthArrow, "C1InputPanel\\DropDowns\\Calendar\\Header\\PrevMonthGlyph");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.NextMonthArrow, "C1InputPanel\\DropDowns\\Calendar\\Header\\NextMonthGlyph");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.PrevYearArrow, "C1InputPanel\\DropDowns\\Calendar\\Header\\PrevYearGlyph");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.NextYearArrow, "C1InputPanel\\DropDowns\\Calendar\\Header\\NextYearGlyph");

                UpdateInputStyleColor(tp, rs, StyleColor.CalendarText, "C1InputPanel\\DropDowns\\Calendar\\Default\\TextColor");
                UpdateInputStyleColor(tp, rs, StyleColor.CalendarTextInactive, "C1InputPanel\\DropDowns\\Calendar\\Inactive\\TextColor");
                UpdateInputStyleBrush(tp, rs, StyleBrush.CalendarHotDay, "C1InputPanel\\DropDowns\\Calendar\\Hot\\Background");
                UpdateInputStyleBrush(tp, rs, StyleBrush.CalendarPressedDay, "C1InputPanel\\DropDowns\\Calendar\\HotPressed\\Background");
                UpdateInputStyleBrush(tp, rs, StyleBrush.CalendarToggledDay, "C1InputPanel\\DropDowns\\Calendar\\Pressed\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.CalendarHotToggledBorder, "C1InputPanel\\DropDowns\\Calendar\\HotToggled\\BorderColor");
                UpdateInputStyleColor(tp, rs, StyleColor.DayTodayBorder, "C1InputPanel\\DropDowns\\Calendar\\TodayBorderColor");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.CalendarDropDown, "C1InputPanel\\DropDowns\\Calendar\\DropDownGlyph");

                UpdateInputStyleColor(tp, rs, StyleColor.MenuSeparator, "C1InputPanel\\DropDowns\\Miscellaneous\\SeparatorColor");
                UpdateInputStyleConst(tp, rs, StyleConst.MenuSeparatorLeftPadding, "C1InputPanel\\DropDowns\\Miscellaneous\\SeparatorLeftPadding");
                UpdateInputStyleColor(tp, rs, StyleColor.MenuResizeGripper, "C1InputPanel\\DropDowns\\Miscellaneous\\ResizeGripperColor");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.PopupResizeGripper, "C1InputPanel\\DropDowns\\Miscellaneous\\ResizeGripperGlyph");
                UpdateInputStyleConst(tp, rs, StyleConst.GripPanelHeight, "C1InputPanel\\DropDowns\\Miscellaneous\\GripPanelHeight");

// Scroll bars

                UpdateInputStyleBrush(tp, rs, StyleBrush.ScrollBarTrack, "C1InputPanel\\ScrollBars\\TrackBackground");
                UpdateInputStyleBrush(tp, rs, StyleBrush.ScrollBarButton, "C1InputPanel\\ScrollBars\\Buttons\\Default\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.ScrollBarButtonBorder, "C1InputPanel\\ScrollBars\\Buttons\\Default\\BorderColor");
                UpdateInputStyleColor(tp, rs, StyleColor.ScrollBarArrow, "C1InputPanel\\ScrollBars\\Buttons\\Default\\ArrowColor");
                UpdateInputStyleBrush(tp, rs, StyleBrush.ScrollBarButtonHot, "C1InputPanel\\ScrollBars\\Buttons\\Hot\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.ScrollBarButtonHotBorder, "C1InputPanel\\ScrollBars\\Buttons\\Hot\\BorderColor");
                UpdateInputStyleBrush(tp, rs, StyleBrush.ScrollBarButtonPressed, "C1InputPanel\\ScrollBars\\Buttons\\HotPressed\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.ScrollBarButtonPressedBorder, "C1InputPanel\\ScrollBars\\Buttons\\HotPressed\\BorderColor");
                UpdateInputStyleBrush(tp, rs, StyleBrush.ScrollBarButtonDisabled, "C1InputPanel\\ScrollBars\\Buttons\\Disabled\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.ScrollBarButtonDisabledBorder, "C1InputPanel\\ScrollBars\\Buttons\\Disabled\\BorderColor");
                UpdateInputStyleColor(tp, rs, StyleColor.ScrollBarArrowDisabled, "C1InputPanel\\ScrollBars\\Buttons\\Disabled\\ArrowColor");

                UpdateInputStyleGlyph(tp, rs, StyleGlyph.ArrowUp, "C1InputPanel\\ScrollBars\\Buttons\\ArrowUpGlyph");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.ArrowDown, "C1InputPanel\\ScrollBars\\Buttons\\ArrowDownGlyph");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.ArrowLeft, "C1InputPanel\\ScrollBars\\Buttons\\ArrowLeftGlyph");
                UpdateInputStyleGlyph(tp, rs, StyleGlyph.ArrowRight, "C1InputPanel\\ScrollBars\\Buttons\\ArrowRightGlyph");

                UpdateInputStyleBrush(tp, rs, StyleBrush.ScrollBarThumb, "C1InputPanel\\ScrollBars\\Thumb\\Default\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.ScrollBarThumbBorder, "C1InputPanel\\ScrollBars\\Thumb\\Default\\BorderColor");
                UpdateInputStyleBrush(tp, rs, StyleBrush.ScrollBarThumbHot, "C1InputPanel\\ScrollBars\\Thumb\\Hot\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.ScrollBarThumbHotBorder, "C1InputPanel\\ScrollBars\\Thumb\\Hot\\BorderColor");
                UpdateInputStyleBrush(tp, rs, StyleBrush.ScrollBarThumbPressed, "C1InputPanel\\ScrollBars\\Thumb\\HotPressed\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.ScrollBarThumbPressedBorder, "C1InputPanel\\ScrollBars\\Thumb\\HotPressed\\BorderColor");

// Tooltips

                UpdateInputStyleFont(tp, rs, StyleFont.Tooltip, "C1InputPanel\\Tooltips\\TooltipStyle\\Font");
                UpdateInputStyleBrush(tp, rs, StyleColor.TooltipBackground, "C1InputPanel\\Tooltips\\TooltipStyle\\Background");
                UpdateInputStyleColor(tp, rs, StyleColor.TooltipText, "C1InputPanel\\Tooltips\\TooltipStyle\\ForeColor");
                UpdateInputStyleColor(tp, rs, StyleColor.TooltipBorder, "C1InputPanel\\Tooltips\\TooltipStyle\\BorderColor");
                // Unlike the other entries, the gradient is always written; a missing key stores
                // ToolTipGradient.None.
                rs.ConstSet[StyleConst.TooltipGradient] = (int)tp.GetEnum<ToolTipGradient>("C1InputPanel\\Tooltips\\BackgroundGradient", ToolTipGradient.None);
                UpdateInputStyleFlag(tp, rs, StyleFlag.TooltipShadow, "C1InputPanel\\Tooltips\\Shadow");
                UpdateInputStyleFlag(tp, rs, StyleFlag.TooltipBorder, "C1InputPanel\\Tooltips\\Border");
                UpdateInputStyleFlag(tp, rs, StyleFlag.TooltipRoundedCorners, "C1InputPanel\\Tooltips\\RoundedCorners");
                UpdateInputStyleFlag(tp, rs, StyleFlag.TooltipUseFading, "C1InputPanel\\Tooltips\\UseFading");

    // Custom content background image does not go to the style set
            }
            finally
            {
                rs.EndUpdate();
            }
        }

        private static void UpdateInputStyleFont(C1.Win.C1Themes.Shared.C1ThemeProxy ctp, InputStyle rs, StyleFont sf, string key)
        {
            // The font is set only when the theme has the key.
            if (ctp.HasValue(key))
            {
                rs.FontSet[sf].SpecificFont = ctp.GetFont(key);
            }
        }

        private static void UpdateInputStyleColor(C1.Win.C1Themes.Shared.C1ThemeProxy ctp, InputStyle rs, StyleColor sc, string key)
        {
            // The color is overwritten only when the theme has the key.
            if (ctp.HasValue(key))
            {
                rs.ColorSet[sc] = ctp.GetColor(key);
            }
        }

        private static void UpdateInputStyleBrush(C1.Win.C1Themes.Shared.C1ThemeProxy ctp, InputStyle rs, StyleColor sc, string key)
        {
            if (ctp.HasValue(key))
            {
                C1.Win.C1Themes.Shared.ThemeBrushBase brush = C1.Win.C1Themes.Shared.ThemeBrushHelper.CreateThemeBrush(ctp, key);

                // Only a solid brush supplies a value, made opaque first. Any other brush type
                // leaves the color unchanged.
                if (brush is C1.Win.C1Themes.Shared.ThemeSolidBrush)
                {
                    rs.ColorSet[sc] = InputUtil.MakeOpaque(((C1.Win.C1Themes.Shared.ThemeSolidBrush)brush).Color);
                }
            }
        }

        private static void UpdateInputStyleBrush(C1.Win.C1Themes.Shared.C1ThemeProxy ctp, InputStyle rs, StyleBrush sb, string key)
        {
            if (ctp.HasValue(key))
            {
                C1.Win.C1Themes.Shared.ThemeBrushBase brush = C1.Win.C1Themes.Shared.ThemeBrushHelper.CreateThemeBrush(ctp, key);

                // Any brush type is stored when the key exists and the helper returns a brush.
                if (brush != null)
                {
                    rs.BrushSet.SetThemeBrush(sb, brush);
                }
            }
        }

        private static void UpdateInputStyleConst(C1.Win.C1Themes.Shared.C1ThemeProxy ctp, InputStyle rs, StyleConst sc, string key)
        {
            if (ctp.HasValue(key))
            {
                // Integer constants such as sizes and widths, taken only when the key exists.
                rs.ConstSet[sc] = ctp.GetInt(key);
            }
        }

        private static void UpdateInputStyleFlag(C1.Win.C1Themes.Shared.C1ThemeProxy ctp, InputStyle rs, StyleFlag sf, string key)
        {
            if (ctp.HasValue(key))
            {
                // Boolean flags, overwritten only when the key exists.
                rs.FlagSet[sf] = ctp.GetBool(key);
            }
        }

        private static void UpdateInputStyleGlyph(C1.Win.C1Themes.Shared.C1ThemeProxy ctp, InputStyle rs, StyleGlyph sg, string key)
        {
            if (ctp.HasValue(key))
            {
                // The glyph image is updated only when the key exists.
                rs.GlyphSet.Update(sg, ctp.GetImage(key), false);
            }
        }
        #endregion
        #endregion
    }

    #endregion
}
