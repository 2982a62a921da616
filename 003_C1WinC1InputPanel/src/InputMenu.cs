using System;
using System.Drawing;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Xml;
using C1.Framework;
using C1.Win.C1InputPanel.Localization;

namespace C1.Win.C1InputPanel
{
    /// <summary>Represents a drop-down menu in the C1InputPanel control.</summary>
    [DefaultEvent("DropDown")]
    public class InputMenu : InputDropDown, ISupportAccelerator
    {
        private InputComponentCollection _items = null;

        /// <summary>
        /// Initializes a new instance of the <see cref="InputMenu"/> class.
        /// </summary>
        public InputMenu()
        {
        }

        internal override void CreateElement()
        {
            this.XInputElement = new XInputMenu(this);
        }

        internal override void CreateCollection()
        {
            _items = new InputComponentCollection(this);
        }

        internal override void ClearCollection()
        {
            _items.Clear(true);
        }

        /// <summary>
        /// Child items clear their own collections first, so nested menus are emptied on the design
        /// surface before this collection is.
        /// </summary>
        internal override void ClearCollectionOnDesignSurface(IComponentChangeService changeService)
        {
            foreach (InputComponent item in _items)
            {
                item.ClearCollectionOnDesignSurface(changeService);
            }

            // The change is wrapped in OnComponentChanging/OnComponentChanged for the Items
            // property so the designer can record it for undo and serialization.
            PropertyDescriptor prop = TypeDescriptor.GetProperties(this)["Items"];
            changeService.OnComponentChanging(this, prop);
            _items.Clear(true);
            changeService.OnComponentChanged(this, prop, null, null);
        }

        internal override void InitializeNewItem(InputComponentCollection collection)
        {
            // A new menu added in the editor starts with the default image and the localized
            // "Menu" caption.
            Image = InputUtil.GetDefaultImage();
            Text = Strings.Misc.Menu;
        }

        internal override InputComponentCollection GetComponents()
        {
            return _items;
        }

        internal override ElementList GetElements()
        {
            // The elements listed are those in the drop-down pane, that is the menu's items, not
            // the menu button itself.
            return XInputMenu.DropDownPane.GetElements();
        }

        internal override NewItemType[] GetEditorNewTypes()
        {
            return new NewItemType[] { 
                NewItemType.InputGroupHeader,
                NewItemType.InputButton,
                NewItemType.InputMenu,
                NewItemType.InputSeparator,
                NewItemType.InputSplitButton,
            };
        }

        internal override int GetDefaultNewTypeIndex()
        {
            // Index 1 in GetEditorNewTypes is InputButton, so the editor adds a button by default;
            // the two lists must be kept in step.
            return 1;
        }

        internal override string GetEditorCaption()
        {
            return Strings.Misc.MenuCollectionEditor;
        }

        /// <summary>
        /// Restores settings from a node written by Save. Each attribute that is missing falls back
        /// to the same default Save skips writing, so a round trip keeps the values.
        /// </summary>
        internal override void Load(XmlNode node)
        {
            // Items are cleared first so that a reload replaces the menu's children instead of
            // appending to those already present.
            _items.Clear(true);
            LoadCommonProperties(node, ExcludedProperties.Data);
            AutoEllipsis = InputUtil.Read(node, "autoEllipsis", true);
            MaxDropDownItems = InputUtil.Read(node, "maxDropDownItems", 0);
            GripHandleVisible = InputUtil.Read(node, "gripHandleVisible", false);
            TypeConverter converter = TypeDescriptor.GetConverter(typeof(Size));
            string sz = InputUtil.Read(node, "imageSize", "-1, -1");
            // The invariant culture keeps the "-1, -1" text format stable across machines; Save
            // writes the value with the same culture, so the two sides must stay in step.
            ImageSize = (Size)converter.ConvertFromString(null, System.Globalization.CultureInfo.InvariantCulture, sz);
            // An absent attribute yields an empty string, which maps to the default alignment
            // below; any other text must match an InputImageAlignment name exactly, or Enum.Parse
            // throws.
            sz = InputUtil.Read(node, "imageAlign", string.Empty);

            if (sz.Length > 0)
            {
                ImageAlign = (InputImageAlignment)Enum.Parse(typeof(InputImageAlignment), sz);
            }
            else
            {
                ImageAlign = InputImageAlignment.MiddleCenter;
            }

            // Same rule as the alignment: an empty value means the default Scale, and an unknown
            // name makes Enum.Parse throw.
            sz = InputUtil.Read(node, "imageScaling", string.Empty);

            if (sz.Length > 0)
            {
                ImageScaling = (InputImageScaling)Enum.Parse(typeof(InputImageScaling), sz);
            }
            else
            {
                ImageScaling = InputImageScaling.Scale;
            }

            ImageIndex = InputUtil.Read(node, "imageIndex", -1);
            ImageKey = InputUtil.Read(node, "imageKey", string.Empty);
            Image = InputUtil.ReadImage(node, "image");

            // Only element nodes become items; text, comment and whitespace nodes between children
            // are skipped.
            foreach (XmlNode child in node.ChildNodes)
            {
                if (child.NodeType == XmlNodeType.Element)
                {
                    InputComponent comp = InputComponent.Create(child, null);
                    // The item is added to the collection before its own Load runs, so while it
                    // loads it already belongs to this menu.
                    _items.Add(comp);
                    comp.Load(child);
                }
            }
        }

        internal override void Save(XmlWriter writer)
        {
            writer.WriteStartElement("menu");
            SaveMenuInternals(writer);
            writer.WriteEndElement();
        }

        /// <summary>
        /// Writes this menu's attributes and child items into the element that is currently open,
        /// without opening or closing one; Save wraps it in a "menu" element.
        /// </summary>
        internal void SaveMenuInternals(XmlWriter writer)
        {
            SaveCommonProperties(writer, ExcludedProperties.Data);
            InputUtil.Write(writer, "autoEllipsis", AutoEllipsis, true);
            InputUtil.Write(writer, "maxDropDownItems", MaxDropDownItems, 0);
            InputUtil.Write(writer, "gripHandleVisible", GripHandleVisible, false);
            // The size is written with the invariant culture so that Load, which parses with the
            // same culture, reads it back the same way.
            string sz = TypeDescriptor.GetConverter(typeof(Size)).ConvertToString(null, System.Globalization.CultureInfo.InvariantCulture, ImageSize);
            // When the size equals the default "-1, -1" string, nothing is written, and Load falls
            // back to that same default.
            InputUtil.Write(writer, "imageSize", sz, "-1, -1");

            // The alignment is written only when it differs from MiddleCenter, the value Load
            // assumes when the attribute is absent.
            if (ImageAlign != InputImageAlignment.MiddleCenter)
            {
                writer.WriteAttributeString("imageAlign", ImageAlign.ToString());
            }

            // The scaling is written only when it is not Scale, matching the default Load applies
            // when the attribute is absent.
            if (ImageScaling != InputImageScaling.Scale)
            {
                writer.WriteAttributeString("imageScaling", ImageScaling.ToString());
            }

            InputUtil.Write(writer, "imageIndex", ImageIndex, -1);
            InputUtil.Write(writer, "imageKey", ImageKey, string.Empty);
            InputUtil.WriteImage(writer, "image", Image);

            // Child items are written after all attributes of this element; attributes cannot
            // follow child elements in XmlWriter, so this order is required.
            foreach (InputComponent item in _items)
            {
                item.Save(writer);
            }
        }

        /// <summary>
        /// Gets the collection of drop-down items displayed by this <see cref="InputMenu"/>.
        /// </summary>
        [C1Description("InputMenu.Items", "Collection of items in this InputMenu.")]
        [C1Category("Behavior")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public InputComponentCollection Items
        {
            get { return _items; }
        }

        /// <summary>
        /// Determines whether the <see cref="Items"/> property should be serialized.
        /// </summary>
        protected bool ShouldSerializeItems()
        {
            // An empty collection is not serialized by the designer.
            return _items.Count > 0;
        }

        /// <summary>
        /// Returns or sets the text that is the displayed in the button.
        /// </summary>
        [Editor("System.ComponentModel.Design.MultilineStringEditor, System.Design", typeof(System.Drawing.Design.UITypeEditor))]
        public override string Text
        {
            get
            {
                return XInputMenu.Text;
            }

            set
            {
                // Null is stored as an empty string, so the getter never returns null from a value
                // set here.
                if (value == null)
                {
                    value = string.Empty;
                }

                // The text-changed event is raised only when the value really changes; setting the
                // same text again raises nothing.
                if (Text != value)
                {
                    XInputMenu.Text = value;
                    RaiseTextChanged();
                }
            }
        }

        /// <summary>
        /// Gets or sets value that indicates whether the text in the menu can be shortened with 
        /// ellipsis (for example, &quot;Label...&quot;) if it exceeds the component's bounding box.
        /// </summary>
        [C1Category("Behavior")]
        [DefaultValue(true)]
        [C1Description("InputMenu.AutoEllipsis", "Enables the automatic handling of text that extends beyond the width of the component.")]
        public bool AutoEllipsis
        {
            get { return XInputMenu.AutoEllipsis; }
            set
            {
                if (AutoEllipsis != value)
                {
                    XInputMenu.AutoEllipsis = value;

                    // The panel is repainted only when the menu is attached to one; a detached
                    // menu just stores the value.
                    C1InputPanel panel = this.InputPanel;

                    if (panel != null)
                    {
                        panel.Invalidate();
                    }
                }
            }
        }

        /// <summary>
        /// Gets or sets the maximum number of items to display in the drop-down list.
        /// </summary>
        [C1Category("Behavior")]
        [DefaultValue(0)]
        [C1Description("InputMenu.MaxDropDownItems", "Gets or sets the maximum number of items to display in the drop-down list.")]
        public int MaxDropDownItems
        {
            get { return XInputMenu.MaxDropDownItems; }
            set
            {
                // Values outside 0 to 100 are passed to the constraint helpers, and 0 is the
                // default. Only values of 0 to 100 are meant to reach the assignment below.
                if (value < 0)
                {
                    InputUtil.ConstraintGE(value, 0, "MaxDropDownItems");
                }

                if (value > 100)
                {
                    InputUtil.ConstraintLE(value, 100, "MaxDropDownItems");
                }

                XInputMenu.MaxDropDownItems = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the drop-down can be resized.
        /// </summary>
        [C1Category("Appearance")]
        [DefaultValue(false)]
        [C1Description("InputMenu.GripHandleVisible", "Gets or sets a value indicating whether the drop-down can be resized.")]
        public bool GripHandleVisible
        {
            get { return XInputMenu.GripHandleVisible; }
            set
            {
                XInputMenu.GripHandleVisible = value;
            }
        }

        /// <summary>
        /// Gets or sets value indicates whether to hide drop-down on inner button click.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public bool NoHideOnItemClick
        {
            get { return XInputMenu.NoHideOnItemClick; }
            set
            {
                XInputMenu.NoHideOnItemClick = value;
            }
        }

        /// <summary>
        /// Gets or sets image that is displayed on a menu.
        /// </summary>
        [C1Description("InputMenu.Image", "The image associated with the menu.")]
        [Localizable(true)]
        [C1Category("Appearance")]
        [Bindable(true)]
        [DefaultValue(null)]
        public Image Image
        {
            get { return XInputMenu.Image; }
            set
            {
                XInputMenu.Image = value;
            }
        }

        /// <summary>
        /// Gets the image list control that was specified in the containing <see cref="C1InputPanel"/>.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public ImageList ImageList
        {
            get
            {
                // With no containing panel there is no image list, so this returns null.
                if (this.InputPanel == null)
                {
                    return null;
                }

                return this.InputPanel.ImageList;
            }
        }

        /// <summary>
        /// Gets or sets the index of the image that is displayed on the button.
        /// </summary>
        [C1Category("Appearance")]
        [Localizable(true)]
        [TypeConverter(typeof(ImageIndexConverter))]
        [Editor("System.Windows.Forms.Design.ImageIndexEditor, System.Design", typeof(System.Drawing.Design.UITypeEditor))]
        [RefreshProperties(RefreshProperties.Repaint)]
        [DefaultValue(-1)]
        [RelatedImageList("ImageList")]
        [C1Description("InputMenu.ImageIndex", "The index of the image in the ImageList.")]
        public int ImageIndex
        {
            get { return XInputMenu.ImageIndex; }
            set
            {
                XInputMenu.ImageIndex = value;
            }
        }

        /// <summary>
        /// Gets or sets the key accessor for the image in the <see cref="ImageList"/> that is displayed on the button.
        /// </summary>
        [C1Category("Appearance")]
        [Localizable(true)]
        [TypeConverter(typeof(ImageKeyConverter))]
        [Editor("System.Windows.Forms.Design.ImageIndexEditor, System.Design", typeof(System.Drawing.Design.UITypeEditor))]
        [RefreshProperties(RefreshProperties.Repaint)]
        [DefaultValue("")]
        [RelatedImageList("ImageList")]
        [C1Description("InputMenu.ImageKey", "The image key in the ImageList.")]
        public string ImageKey
        {
            get { return XInputMenu.ImageKey; }
            set
            {
                // Null is stored as an empty string, which is the default value also used by Save
                // and Load.
                XInputMenu.ImageKey = value != null ? value : string.Empty;
            }
        }

        /// <summary>
        /// Gets or sets the size of the image that is displayed on the button.
        /// </summary>
        [C1Category("Appearance")]
        [Localizable(true)]
        [DefaultValue(typeof(Size), "-1, -1")]
        [C1Description("InputMenu.ImageSize", "The size of the image that will be displayed on the menu button.")]
        public Size ImageSize
        {
            get { return XInputMenu.ImageSize; }
            set
            {
                XInputMenu.ImageSize = value;
            }
        }

        /// <summary>
        /// Gets or sets the alignment of the image that is displayed on a menu.
        /// The image will be aligned within the size specified by the <see cref="ImageSize"/> property.
        /// </summary>
        [Localizable(true)]
        [C1Category("Appearance")]
        [DefaultValue(InputImageAlignment.MiddleCenter)]
        [C1Description("InputMenu.ImageAlign", "The alignment of the image within the bounds specified by the ImageSize property.")]
        public InputImageAlignment ImageAlign
        {
            get { return XInputMenu.ImageAlign; }
            set
            {
                XInputMenu.ImageAlign = value;
            }
        }

        /// <summary>
        /// Gets or sets the way in which the image will be scaled on a menu.
        /// </summary>
        [Localizable(true)]
        [C1Category("Appearance")]
        [DefaultValue(InputImageScaling.Scale)]
        [C1Description("InputMenu.ImageScaling", "Specifies how the image will be scaled to fit within 'ImageSize'.")]
        public InputImageScaling ImageScaling
        {
            get { return XInputMenu.ImageScaling; }
            set
            {
                XInputMenu.ImageScaling = value;
            }
        }

        /// <summary>
        /// Gets or sets value, which specifies what value or text from <see cref="C1InputPanel.UnboundComponents"/> 
        /// or <see cref="DataSource"/> this component should present in the your app. Not used for drop-down.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [Bindable(false)]
        public override object BoundValue
        {
            get
            {
                return base.BoundValue;
            }
            // Setting this has no effect; a menu does not take part in data binding.
            set
            {
            }
        }

        /// <summary>
        /// Gets or sets the data source that this component should use.
        /// </summary>
        [Browsable(false)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public override object DataSource
        {
            get
            {
                return base.DataSource;
            }
            // Assignments are ignored; the menu keeps the base value.
            set
            {
            }
        }

        /// <summary>
        /// Gets or sets the field name of <see cref="DataSource"/> to which you want to map the component.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public override string DataField
        {
            get
            {
                return base.DataField;
            }
            // Assignments are ignored; the menu keeps the base field name.
            set
            {
            }
        }

        /// <summary>
        /// Gets or sets value, which indicates whether this component should be disabled when there is no <see cref="DataSource"/> set.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public override bool DisableOnNoData
        {
            get
            {
                return base.DisableOnNoData;
            }
            // Assignments are ignored; the menu keeps the base setting.
            set
            {
            }
        }

        /// <summary>
        /// Occurs when property <see cref="BoundValue"/> changes.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public event EventHandler BoundValueChanged;

        /// <summary>
        /// Occurs when property <see cref="BoundValue"/> changes and parent group raises <see cref="C1InputPanel.AfterBind"/>
        /// event.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public event EventHandler ChangeCommitted;

        /// <summary>
        /// Occurs when property <see cref="BoundValue"/> changes and parent group raises <see cref="C1InputPanel.AfterBind"/>
        /// event and changes are cancelled.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public event EventHandler ChangeCanceled;

        internal override NewItemType GetItemType()
        {
            return NewItemType.InputMenu;
        }

        internal override bool ShouldAttachBindingEvents
        {
            // Binding events are never attached for a menu, in line with the ignored binding
            // setters above.
            get { return false; }
        }

        internal XInputMenu XInputMenu
        {
            // Casts the element made in CreateElement; it holds only while XInputElement is the
            // XInputMenu created there.
            get { return (XInputMenu)XInputElement; }
        }
    }
}
