using System;
using System.ComponentModel;
using System.Drawing;
using System.Xml;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Represents an image on the panel. Animated images play while the component is enabled and
	/// visible.
	/// </summary>
	[DefaultProperty("Image")]
	public class InputImage : InputComponent
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="InputImage"/> class.
		/// </summary>
		public InputImage()
		{
		}

		internal override void CreateElement()
		{
			XInputElement = new XInputImage(this);
		}

		internal override void Load(XmlNode node)
		{
			LoadCommonProperties(node, ExcludedProperties.Text | ExcludedProperties.Font | ExcludedProperties.TabStop);
			// A missing attribute restores the element's own initial value, the one Save skips.
			string s = InputUtil.Read(node, "imageAlign", string.Empty);
			ImageAlign = s.Length > 0 ? (InputImageAlignment)Enum.Parse(typeof(InputImageAlignment), s) : default(InputImageAlignment);
			s = InputUtil.Read(node, "imageScaling", string.Empty);
			ImageScaling = s.Length > 0 ? (InputImageScaling)Enum.Parse(typeof(InputImageScaling), s) : InputImageScaling.Scale;
			Image = InputUtil.ReadImage(node, "image");
		}

		internal override void Save(XmlWriter writer)
		{
			writer.WriteStartElement("image");
			SaveCommonProperties(writer, ExcludedProperties.Text | ExcludedProperties.Font | ExcludedProperties.TabStop);
			if (ShouldSerializeImageAlign())
				writer.WriteAttributeString("imageAlign", ImageAlign.ToString());
			if (ImageScaling != InputImageScaling.Scale)
				writer.WriteAttributeString("imageScaling", ImageScaling.ToString());
			InputUtil.WriteImage(writer, "image", Image);
			writer.WriteEndElement();
		}

		#region Properties

		/// <summary>
		/// Gets or sets the image that is displayed.
		/// </summary>
		[C1Description("InputImage.Image", "The image displayed by the component.")]
		[C1Category("Appearance")]
		[DefaultValue(null)]
		[Bindable(true)]
		[Localizable(true)]
		public Image Image
		{
			get { return XInputImage.Image; }
			set { XInputImage.Image = value; }
		}

		/// <summary>
		/// Gets or sets the alignment of the image within the component.
		/// </summary>
		[C1Description("InputImage.ImageAlign", "The alignment of the image within the component.")]
		[C1Category("Appearance")]
		[Localizable(true)]
		public InputImageAlignment ImageAlign
		{
			get { return XInputImage.ImageAlign; }
			set { XInputImage.ImageAlign = value; }
		}

		/// <summary>
		/// The designer persists the alignment only when it differs from the element's initial one.
		/// </summary>
		protected bool ShouldSerializeImageAlign()
		{
			return ImageAlign != default(InputImageAlignment);
		}

		/// <summary>
		/// Restores the element's initial alignment.
		/// </summary>
		protected void ResetImageAlign()
		{
			ImageAlign = default(InputImageAlignment);
		}

		/// <summary>
		/// Gets or sets how the image is scaled to fit the component.
		/// </summary>
		[C1Description("InputImage.ImageScaling", "Specifies how the image will be scaled to fit within the component.")]
		[C1Category("Appearance")]
		[DefaultValue(InputImageScaling.Scale)]
		[Localizable(true)]
		public InputImageScaling ImageScaling
		{
			get { return XInputImage.ImageScaling; }
			set { XInputImage.ImageScaling = value; }
		}

		/// <summary>
		/// Gets or sets the image as a bound value. An image, the bytes of an encoded image or
		/// DBNull (no image) can be assigned; the getter returns the image or DBNull.
		/// </summary>
		public override object BoundValue
		{
			get
			{
				Image image = Image;
				if (image == null)
					return DBNull.Value;
				return image;
			}
			set
			{
				if (value == null || value is DBNull)
				{
					Image = null;
				}
				else if (value is Image)
				{
					Image = (Image)value;
				}
				else if (value is byte[])
				{
					// Encoded bytes (PNG, JPEG, BMP ...) are decoded through the framework's
					// image converter; an empty array means no image.
					byte[] data = (byte[])value;
					Image = data.Length == 0 ? null : (Image)new ImageConverter().ConvertFrom(data);
				}
				else
				{
					Image = null;
				}
			}
		}

		#endregion

		#region Events

		/// <summary>
		/// Occurs when the <see cref="Image"/> property changes.
		/// </summary>
		[C1Description("InputImage.ImageChanged", "Fires when the Image property changes.")]
		[C1Category("Property Changed")]
		public event EventHandler ImageChanged;

		/// <summary>
		/// Occurs when the <see cref="ImageAlign"/> property changes.
		/// </summary>
		[C1Description("InputImage.ImageAlignChanged", "Fires when the ImageAlign property changes.")]
		[C1Category("Property Changed")]
		public event EventHandler ImageAlignChanged;

		/// <summary>
		/// Occurs when the <see cref="ImageScaling"/> property changes.
		/// </summary>
		[C1Description("InputImage.ImageScalingChanged", "Fires when the ImageScaling property changes.")]
		[C1Category("Property Changed")]
		public event EventHandler ImageScalingChanged;

		/// <summary>
		/// Raises the <see cref="ImageChanged"/> event.
		/// </summary>
		protected virtual void OnImageChanged(EventArgs e)
		{
			if (ImageChanged != null)
				ImageChanged(this, e);
		}

		/// <summary>
		/// Raises the <see cref="ImageAlignChanged"/> event.
		/// </summary>
		protected virtual void OnImageAlignChanged(EventArgs e)
		{
			if (ImageAlignChanged != null)
				ImageAlignChanged(this, e);
		}

		/// <summary>
		/// Raises the <see cref="ImageScalingChanged"/> event.
		/// </summary>
		protected virtual void OnImageScalingChanged(EventArgs e)
		{
			if (ImageScalingChanged != null)
				ImageScalingChanged(this, e);
		}

		internal void RaiseImageChanged()
		{
			if (!IsDisposed)
			{
				OnImageChanged(EventArgs.Empty);
				// The image is the bound value, so bindings are told of every change.
				RaiseBoundValueChanged(EventArgs.Empty);
			}
		}

		internal void RaiseImageAlignChanged()
		{
			if (!IsDisposed)
				OnImageAlignChanged(EventArgs.Empty);
		}

		internal void RaiseImageScalingChanged()
		{
			if (!IsDisposed)
				OnImageScalingChanged(EventArgs.Empty);
		}

		#endregion

		internal override NewItemType GetItemType()
		{
			return NewItemType.InputImage;
		}

		internal XInputImage XInputImage
		{
			get { return (XInputImage)XInputElement; }
		}
	}
}
