/*
 * Image element for a button or arrow glyph. Its style comes from a style set or a theme, and its
 * image alignment, scaling and size come from an image holder. Both apply methods pick the arrow
 * style when RTL flipping is allowed, copy the holder's settings onto a cloned style, then zoom
 * the preferred size.
 */
using C1.Framework;
using System.Drawing;

namespace C1.Win.C1InputPanel
{
    internal class ButtonImageElement : ImageElement
    {
		IImageHolder imageHolder;
		bool allowRtlFlip;

		internal ButtonImageElement( IImageHolder imageHolder, bool allowRtlFlip ) : base()
		{
			this.imageHolder = imageHolder;
			this.allowRtlFlip = allowRtlFlip;
		}

		internal void ApplyStyleSet( XStyleSet xss )
		{
			Style = xss[allowRtlFlip ? XCoreStyles.ButtonArrow : XCoreStyles.ButtonImage].Clone();
			Style.ImageAlignment = ( C1.Framework.ImageAlignment ) imageHolder.ImageAlign;
			Style.ImageScaling = ( C1.Framework.ImageScaling ) imageHolder.ImageScaling;

			Size = xss.ZoomSize( GetpreferredSize() );
		}

		internal void ApplyTheme( InputTheme.StyleSet tss )
		{
			Style = tss[allowRtlFlip ? CoreStyles.ButtonArrow : CoreStyles.ButtonImage].Clone();

			Style.ImageAlignment = ( C1.Framework.ImageAlignment ) imageHolder.ImageAlign;
			Style.ImageScaling = ( C1.Framework.ImageScaling ) imageHolder.ImageScaling;

			Size = tss.ZoomSize( GetpreferredSize() );
		}

		private Size GetpreferredSize()
		{
			// A negative holder dimension falls back to the real image's dimension, and with no
			// image the -1 stays. For example, holder (-1,16) and a 24x24 image give 24x16.
			Size prefSize = imageHolder.ImageSize; // actual image size, or -1,-1
			Image image = this.Image;              // real used image
			if ( image != null )
			{
				if ( prefSize.Width < 0 ) prefSize.Width = image.Width;
				if ( prefSize.Height < 0) prefSize.Height = image.Height;
			}
			return prefSize;
		}
    }
}
