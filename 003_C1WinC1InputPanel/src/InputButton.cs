/*
 * A button for the input panel that keeps most of its state in an XInputButton element, made by
 * CreateElement and reached through the casting XInputButton property; only DialogResult is held
 * in a field here. Load reads attributes from an XML node and uses defaults for missing ones. Save
 * writes a "button" element and leaves out several values that equal those same defaults, so the
 * two methods must agree on each default. The data-binding members are hidden and their setters
 * discard assignments, and binding events and double-click are turned off. RaisePressedChanged
 * raises PressedChanged unless the component is disposed.
 */
using System;
using System.Xml;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using System.Globalization;
using System.Drawing.Design;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using C1.Win.C1InputPanel.Localization;
using Com = C1.Win.C1InputPanel.Localization;

namespace C1.Win.C1InputPanel
{
	#region InputButton

	/// <summary>
	/// Represents a Windows button which displays text and an image. 
	/// </summary>
	[DefaultEvent("Click")]
	public class InputButton : InputComponent, ISupportAccelerator
	{
		/// <summary>
		/// Stored directly rather than in the element; Load sets it back to None when the
		/// dialogResult attribute is absent.
		/// </summary>
		private DialogResult dialogResult;
		
		#region Events

		[C1Category("Action")]
		[C1Description("InputButton.PressedChanged", "Fires when the Pressed property is changed.")]
		public event EventHandler PressedChanged;
		/// <summary>
		/// Declared with new and hidden from the designer and editor, so handlers attached through
		/// an InputButton reference go to this event's own backing field, not to the inherited
		/// event.
		/// </summary>
		[Browsable(false)]
		[EditorBrowsable(EditorBrowsableState.Never)]
		public new event EventHandler DoubleClick;
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable(false)]
		public new event EventHandler BoundValueChanged;
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable(false)]
		public new event EventHandler ChangeCommitted;
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable(false)]
		public new event EventHandler ChangeCanceled;

		#endregion

		#region Constructor

		public InputButton()
		{
		}

		#endregion

		#region Overrides of InputComponent

		/// <summary>
		/// Every property that reads XInputButton relies on this element being an XInputButton,
		/// because that property casts XInputElement.
		/// </summary>
		internal override void CreateElement()
		{
			this.XInputElement = new XInputButton(this);
		}

		/// <summary>
		/// Gives a newly created button a default image and the localized button caption; the
		/// collection argument is not used.
		/// </summary>
		internal override void InitializeNewItem(InputComponentCollection collection)
		{
			Image = InputUtil.GetDefaultImage();
			Text = Win.C1InputPanel.Localization.Strings.Misc.Button;
		}

		internal override void Load(XmlNode node)
		{
			// Save passes the same exclusion, so the data properties, whose setters here discard
			// values, are neither written nor read.
			LoadCommonProperties(node, ExcludedProperties.Data);
			// CheckOnClick must be loaded before pressed, because ResetPressed clears Pressed only
			// when CheckOnClick is already true.
			CheckOnClick = InputUtil.Read(node, "checkOnClick", false);
			// Pressed is read as a string so that a missing attribute can be told apart from
			// "False"; when it is missing, ResetPressed runs instead.
			string value = InputUtil.Read(node, "pressed", string.Empty);
			if (value.Length > 0) Pressed = bool.Parse(value);
			else ResetPressed();
			value = InputUtil.Read(node, "dialogResult", string.Empty);
			// Enum.Parse throws ArgumentException if the attribute names no DialogResult member;
			// the same holds for imageAlign and imageScaling below.
			if (value.Length > 0) DialogResult = (DialogResult)Enum.Parse(typeof(DialogResult), value);
			else DialogResult = DialogResult.None;
			AutoEllipsis = InputUtil.Read(node, "autoEllipsis", true);
			TypeConverter converter = TypeDescriptor.GetConverter(typeof(Size));
			value = InputUtil.Read(node, "imageSize", "-1, -1");
			// The invariant culture matches Save, so "-1, -1" round-trips whatever the current
			// culture's list separator is.
			ImageSize = (Size)converter.ConvertFromString(null, CultureInfo.InvariantCulture, value);
			value = InputUtil.Read(node, "imageAlign", string.Empty);
			if (value.Length > 0) ImageAlign = (InputImageAlignment)Enum.Parse(typeof(InputImageAlignment), value);
			else ImageAlign = InputImageAlignment.MiddleCenter;
			value = InputUtil.Read(node, "imageScaling", string.Empty);
			if (value.Length > 0) ImageScaling = (InputImageScaling)Enum.Parse(typeof(InputImageScaling), value);
			else ImageScaling = InputImageScaling.Scale;
            ImageIndex = InputUtil.Read(node, "imageIndex", -1);
            ImageKey = InputUtil.Read(node, "imageKey", string.Empty);
			Image = InputUtil.ReadImage(node, "image");
		}

		internal override void Save(XmlWriter writer)
		{
			writer.WriteStartElement("button");
			SaveCommonProperties(writer, ExcludedProperties.Data);
			InputUtil.Write(writer, "checkOnClick", CheckOnClick, false);
			// Pressed is written only when CheckOnClick is on and the button is pressed, so a
			// pressed button without CheckOnClick loads back through ResetPressed, which leaves
			// Pressed unchanged.
			if (ShouldSerializePressed()) writer.WriteAttributeString("pressed", Pressed.ToString());
			// DialogResult, ImageAlign and ImageScaling are written only when they differ from the
			// values Load falls back to: None, MiddleCenter and Scale.
			if (DialogResult != DialogResult.None) writer.WriteAttributeString("dialogResult", DialogResult.ToString());
			InputUtil.Write(writer, "autoEllipsis", AutoEllipsis, true);
			// Uses the invariant culture to match the parsing in Load.
			string value = TypeDescriptor.GetConverter(typeof(Size)).ConvertToString(null, CultureInfo.InvariantCulture, ImageSize);
			InputUtil.Write(writer, "imageSize", value, "-1, -1");
			if (ImageAlign != InputImageAlignment.MiddleCenter) writer.WriteAttributeString("imageAlign", ImageAlign.ToString());
			if (ImageScaling != InputImageScaling.Scale) writer.WriteAttributeString("imageScaling", ImageScaling.ToString());
			InputUtil.Write(writer, "imageIndex", ImageIndex, -1);
			InputUtil.Write(writer, "imageKey", ImageKey, string.Empty);
			InputUtil.WriteImage(writer, "image", Image);
			writer.WriteEndElement();
		}

		#endregion

        #region Properties

        [DefaultValue(false)]
        [C1Category("Behavior")]
        [C1Description("InputButton.CheckOnClick", "Indicates whether the button should toggle its pressed state when it is clicked.")]
        [RefreshProperties(RefreshProperties.Repaint)]
        public bool CheckOnClick
        {
            get
            {
                return XInputButton.CheckOnClick;
            }
            set
            {
                XInputButton.CheckOnClick = value;
            }
        }

        [C1Category("Appearance")]
        [C1Description("InputButton.Pressed", "Indicates whether the button is pressed.")]
        public bool Pressed
        {
            get
            {
                return XInputButton.Pressed;
            }
            set
            {
                XInputButton.Pressed = value;
            }
        }

        /// <summary>
        /// Pressed has no DefaultValue attribute, so the designer uses this method and
        /// ResetPressed, found by name, to decide whether to serialize or reset it.
        /// </summary>
        protected bool ShouldSerializePressed()
        {
            return CheckOnClick && Pressed;
        }

        protected void ResetPressed()
        {
            // When CheckOnClick is false, Pressed is left as it is.
            if (CheckOnClick) Pressed = false;
        }

        [C1Category("Behavior")]
        [C1Description("InputButton.DialogResult", "The dialog-box result produced in a modal form by clicking the button.")]
        [DefaultValue(DialogResult.None)]
        public DialogResult DialogResult
        {
            get
            {
                return dialogResult;
            }
            set
            {
                dialogResult = value;
            }
        }

        [Editor("System.ComponentModel.Design.MultilineStringEditor, System.Design", typeof(UITypeEditor))]
        public override string Text
        {
            get
            {
                return XInputButton.Text;
            }
            set
            {
                // Null is stored as the empty string, and TextChanged is raised only on a real
                // change; for example, setting null while Text is already empty raises nothing.
                if (value == null) value = string.Empty;
                if (this.Text != value)
                {
                    XInputButton.Text = value;
                    RaiseTextChanged();
                }
            }
        }

        /// <summary>
        /// Gets or sets whether the automatic handling of text that extends beyond the width of the button is enabled.
        /// </summary>
        [DefaultValue(true)]
        [C1Category("Behavior")]
        [C1Description("InputButton.AutoEllipsis", "Enables the automatic handling of text that extends beyond the width of the button.")]
        public bool AutoEllipsis
        {
            get
            {
                return XInputButton.AutoEllipsis;
            }
            set
            {
                // Repaints only on a real change, and only when the button currently belongs to a
                // panel.
                if (AutoEllipsis != value)
                {
                    XInputButton.AutoEllipsis = value;
                    C1InputPanel panel = InputPanel;
                    if (panel != null) panel.Invalidate();
                }
            }
        }

        [C1Category("Appearance")]
        [DefaultValue(null)]
        [C1Description("InputButton.Image", "The image associated with the button.")]
        [Bindable(true)]
        [Localizable(true)]
        public Image Image
        {
            get
            {
                return XInputButton.Image;
            }
            set
            {
                XInputButton.Image = value;
            }
        }

		[EditorBrowsable(EditorBrowsableState.Never)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]
		public ImageList ImageList
		{
			get
			{
				// Returns null when the button is not on a panel; the RelatedImageList attributes
				// on ImageIndex and ImageKey point the designer editors at this property.
				if (InputPanel == null) return null;
				return InputPanel.ImageList;
			}
		}

		[C1Category("Appearance")]
		[Editor("System.Windows.Forms.Design.ImageIndexEditor, System.Design", typeof(UITypeEditor))]
		[TypeConverter(typeof(ImageIndexConverter))]
		[C1Description("InputButton.ImageIndex", "The index of the image in the ImageList.")]
		[DefaultValue(-1)]
		[RefreshProperties(RefreshProperties.Repaint)]
		[RelatedImageList("ImageList")]
		[Localizable(true)]
		public int ImageIndex
		{
			get
			{
				return XInputButton.ImageIndex;
			}
			set
			{
				XInputButton.ImageIndex = value;
			}
		}

		[C1Category("Appearance")]
		[Editor("System.Windows.Forms.Design.ImageIndexEditor, System.Design", typeof(UITypeEditor))]
		[TypeConverter(typeof(ImageKeyConverter))]
		[C1Description("InputButton.ImageKey", "The image key in the ImageList.")]
		[DefaultValue("")]
		[RefreshProperties(RefreshProperties.Repaint)]
		[RelatedImageList("ImageList")]
		[Localizable(true)]
		public string ImageKey
		{
			get
			{
				return XInputButton.ImageKey;
			}
			set
			{
				// Null is stored as the empty string, which is also the default that Load and Save
				// use.
				XInputButton.ImageKey = (value != null) ? value : string.Empty;
			}
		}

		[C1Category("Appearance")]
		[C1Description("InputButton.ImageSize", "The size of the image that will be displayed on the button.")]
		[DefaultValue(typeof(Size), "-1, -1")]
		[Localizable(true)]
		public Size ImageSize
		{
			get
			{
				return XInputButton.ImageSize;
			}
			set
			{
				XInputButton.ImageSize = value;
			}
		}

		[Localizable(true)]
		[C1Category("Appearance")]
		[C1Description("InputButton.ImageAlign", "The alignment of the image within the bounds specified by the ImageSize property.")]
		[DefaultValue(InputImageAlignment.MiddleCenter)]
		public InputImageAlignment ImageAlign
		{
			get
			{
				return XInputButton.ImageAlign;
			}
			set
			{
				XInputButton.ImageAlign = value;
			}
		}

		[Localizable(true)]
		[C1Category("Appearance")]
		[C1Description("InputButton.ImageScaling", "Specifies how the image will be scaled to fit within 'ImageSize'.")]
		[DefaultValue(InputImageScaling.Scale)]
		public InputImageScaling ImageScaling
		{
			get
			{
				return XInputButton.ImageScaling;
			}
			set
			{
				XInputButton.ImageScaling = value;
			}
		}
				
		[EditorBrowsable(EditorBrowsableState.Never)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]
		[Bindable(false)]
		public override object BoundValue
		{
			get
			{
				return base.BoundValue;
			}
			// Assignments are discarded, so the button never takes a bound value, while the getter
			// still returns the base value.
			set
			{
			}		
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable(false)]
		public override object DataSource
		{
			get
			{
				return base.DataSource;
			}
			// Discarded like the BoundValue setter, so the button can be given no data source;
			// DataField and DisableOnNoData ignore assignments in the same way.
			set
			{
			}		
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable(false)]
		public override string DataField
		{
			get
			{
				return base.DataField;
			}
			set
			{
			}		
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]
		public override bool DisableOnNoData
		{
			get
			{
				return base.DisableOnNoData;
			}
			set
			{
			}
		}
		#endregion

		#region Event methods

		protected virtual void OnPressedChanged(EventArgs e)
		{
			if (PressedChanged != null) PressedChanged(this, e);
		}

		internal void RaisePressedChanged()
		{
            // Handlers are not called once the component has been disposed.
            if (!IsDisposed) OnPressedChanged(EventArgs.Empty);
		}

		#endregion

		#region Methods

		public void PerformClick()
		{
			// Hands the click to the element's inner button element rather than raising Click
			// here.
			this.XInputButton.ButtonElement.PerformClick();
		}

        #endregion

        #region Overrides of InputComponent (internal)

        internal override NewItemType GetItemType()
        {
            return NewItemType.InputButton;
        }

        internal override bool ShouldAttachBindingEvents
        {
            get
            {
                // False keeps binding events from being attached, in line with the data setters
                // that discard their values.
                return false;
            }
        }

        internal override bool SupportDoubleClick
        {
            get
            {
                // Matches the hidden DoubleClick event: double-clicks are not supported on this
                // button.
                return false;
            }
        }

        internal XInputButton XInputButton
        {
            get
            {
                // Returns null before any element is assigned, and throws InvalidCastException if
                // the element is not an XInputButton.
                return (XInputButton)this.XInputElement;
            }
        }
        #endregion
    }

	#endregion
}
