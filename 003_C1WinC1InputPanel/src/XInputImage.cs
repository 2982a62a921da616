/*
 * Image display element. It sizes its ImageElement from the image at zoom when no explicit size or
 * spread alignment applies, and styles it with the stored alignment and scaling. Animated images
 * start animating on the first enabled render outside design mode. Each frame change then
 * invalidates the panel, and animation stops when the image changes, the element is disabled or
 * disposed, or the component is detached or hidden. In design mode a dashed border marks the image
 * bounds.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using C1.Framework;

using PropertyValueList = System.Collections.Generic.KeyValuePair<C1.Win.C1InputPanel.ElementPropertyValue, object>;

namespace C1.Win.C1InputPanel
{
	#region XInputImage

	internal class XInputImage : XInputElement
	{
		#region Implementation

		#region Fields

		private ImageElement _ebImage;

		private InputImageScaling _imageScaling = InputImageScaling.Scale;
		private InputImageAlignment _imageAlignment;

		/// <summary>
		/// _animation tells whether the current image can animate; _animationStarted tells whether
		/// ImageAnimator has been told to animate it.
		/// </summary>
		private bool _animation;
		private bool _animationStarted;
		#endregion 

		#region Init / Dispose

		internal XInputImage(InputImage inputImage) : base(inputImage)
		{
		}

		protected override void Initialize()
		{
			base.Initialize();
			Focusable = false;

			_ebImage = new InputImageElement(this);
			Children.Add(_ebImage);
		}

		internal override void Dispose()
		{
			// The image is not cleared here, so only a running animation is stopped.
			if (_animation)
				CheckAnimationState();
		}

		#endregion
		#region Public

		#region InputImage

		internal Image Image
		{
			get { return _ebImage.Image; }
			set
			{
				if (Image != value)
				{
					// Must run before the new image is stored, since CheckAnimationState stops
					// animation on the image returned by Image, which is still the old one.
					CheckAnimationState();
					// A null image counts as not animatable.
					_animation = (value != null) ? ImageAnimator.CanAnimate(value) : false;
					_ebImage.Image = value;
					InputImage.RaiseImageChanged();
				}
			}
		}

		internal InputImageAlignment ImageAlign
		{
			get { return _imageAlignment; }
			set
			{
				if (_imageAlignment != value)
				{
					_imageAlignment = value;
					ReapplyTheme();
					InputImage.RaiseImageAlignChanged();
				}
			}
		}
		internal InputImageScaling ImageScaling
		{
			get { return _imageScaling; }
			set
			{
				if (_imageScaling != value)
				{
					_imageScaling = value;
					ReapplyTheme();
					InputImage.RaiseImageScalingChanged();
				}
			}
		}

		#endregion
		#region XInputElement Overrides

		internal override int ElementHeight
		{
			get { return _ebImage.AutoHeight ? -1 : _ebImage.Height; }
			set { _ebImage.Height = value; }
		}

		internal override int ElementWidth
		{
			get { return _ebImage.AutoWidth ? -1 : _ebImage.Width; }
			set { _ebImage.Width = value; }
		}

		internal override Framework.Element ContentElement
		{
			get { return _ebImage; }
		}

		#endregion
		#region ApplyStyleSet

		internal override void ApplyStyleSet(XStyleSet xss)
		{
			UpdateHW();

			InputStyle inputStyle = xss.InputStyle;
			CustomStyle style = InputComponent.Style;
			base.Style = style.GetElementStyle(this, xss[XElementStyles.InputImage]);

			Image im = _ebImage.Image;
			InputComponent c = InputComponent;
			// The natural size is applied only when the component has no explicit element size and
			// each axis is either auto or not spread. For example, a 16x16 image with spread
			// alignment on a fixed-width component keeps the layout width.
			if (im != null && c.ElementHeight < 0 && c.ElementWidth < 0 &&
				(c.Height < 0 || c.EffectiveVerticalAlign != InputContentAlignment.Spread) &&
				(c.Width < 0 || c.EffectiveHorizontalAlign != InputContentAlignment.Spread))
			{
				Size size = xss.ZoomSize(im.Size);
				_ebImage.Width = size.Width; _ebImage.Height = size.Height;
			}

			// Cloned so alignment and scaling stay per element; the enum casts map the input enums
			// onto the framework's.
			Framework.Style imageStyle = xss[XElementStyles.ImageElement].Clone();
			imageStyle.ImageAlignment = (ImageAlignment) _imageAlignment;
			imageStyle.ImageScaling = (ImageScaling) _imageScaling;
			_ebImage.Style = imageStyle;
		}

		#endregion
		#region ApplyTheme

		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			UpdateHW();

			CustomStyle style = InputComponent.Style;
			base.Style = style.CustomizeStyle(tss[CoreStyles.InputImage]);
			UpdatePadding();

			Image im = _ebImage.Image;
			InputComponent c = InputComponent;
			if (im != null && c.ElementHeight < 0 && c.ElementWidth < 0 &&
				(c.Height < 0 || c.EffectiveVerticalAlign != InputContentAlignment.Spread) &&
				(c.Width < 0 || c.EffectiveHorizontalAlign != InputContentAlignment.Spread))
			{
				Size size = tss.ZoomSize(im.Size);
				_ebImage.Width = size.Width; _ebImage.Height = size.Height;
			}

			Framework.Style imageStyle = tss[CoreStyles.ImageElement].Clone();
			imageStyle.ImageAlignment = (ImageAlignment) _imageAlignment;
			imageStyle.ImageScaling = (ImageScaling) _imageScaling;
			_ebImage.Style = imageStyle;
		}
 
		#endregion 
		#region Layout

		public override void Layout(Graphics g)
		{
			// Auto-sized axes are reset to -1 before layout so a size set earlier is measured
			// again.
			if (_ebImage.AutoWidth)
				_ebImage.Width = -1;
			if (_ebImage.AutoHeight)
				_ebImage.Height = -1;
			base.Layout(g);
			SetDirty(false);
		}

		#endregion
		#region Render

		public override void Render(Graphics g, Rectangle r)
		{
			bool designMode = InDesignMode;
			// stop animation in design time
			if (_animation && !designMode)
			{
				// Disabling stops the animation. The next enabled render starts it again because
				// _animationStarted is then false.
				if (!IsEnabled)
					CheckAnimationState();
				else
					if (_animationStarted)
						ImageAnimator.UpdateFrames();
					else
					{
						// The same OnFrameChanged method group is passed to StopAnimate in
						// CheckAnimationState, so both calls name the same handler.
						ImageAnimator.Animate(Image, new EventHandler(OnFrameChanged));
						_animationStarted = true;
					}
			}
			base.Render(g, r);
			if (designMode)
				RenderDesignModeMarkers(g);
		}

		#endregion
		#region Helpers

		private InputImage InputImage
		{
			get { return (InputImage)InputComponent; }
		}
		private void RenderDesignModeMarkers(Graphics g)
		{
			// Element's bounds
			Rectangle r = _ebImage.GetBounds(null);
			ControlPaint.DrawBorder(g, r, Color.DarkCyan, ButtonBorderStyle.Dashed);
		}

		private void CheckAnimationState()
		{
			if (_animationStarted)
			{
				ImageAnimator.StopAnimate(Image, new EventHandler(OnFrameChanged));
				_animationStarted = false;
			}
		}

		private void OnFrameChanged(object o, EventArgs e)
		{
			InputComponent inputComponent = InputComponent;
			// Frames are ignored, and animation stops, once the component has no panel or owner,
			// is disposed, or this element is hidden.
			if (inputComponent.InputPanel == null || inputComponent.IsDisposed ||
				inputComponent.Owner == null || !IsVisible)
				CheckAnimationState();
			else
				inputComponent.InputPanel.Invalidate();
		}

		private class InputImageElement : ImageElement
		{
			private XInputImage _owner;

			internal InputImageElement(XInputImage owner)
			{
				_owner = owner;
				// Hit-testable so clicks on the image itself reach OnClick and raise the
				// component's Click.
				HitTestable = true;
			}

			public override void OnClick(EventArgs e)
			{
				_owner.InputComponent.RaiseClick(true);
			}
		}

		#endregion
		#endregion
		
		#endregion
	}

	#endregion
}
