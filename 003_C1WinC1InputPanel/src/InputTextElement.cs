/*
 * Text element that, when its owner asks for auto-ellipsis and is not hosted in a menu, shortens
 * its text until it fits every enclosing element up to the owner. Whenever the text is shortened,
 * the full text becomes the owner's tooltip; otherwise that tooltip is cleared.
 */
using C1.Framework;
using System.Drawing;
using System.Text;

namespace C1.Win.C1InputPanel
{
    internal class InputTextElement : TextElement
    {
		XInputElement owner;

		internal InputTextElement( XInputElement owner ) : base()
		{
			this.owner = owner;
		}

		/// <summary>
		/// When the text is too long we would like to show the ellipsis at the end.
		/// </summary>
		/// <param name="g"></param>
		/// <param name="r"></param>
		public override void RenderContent(Graphics g, Rectangle r)
		{
			string text = base.Text;

			Style renderStyle = RenderStyle;
			bool addToolTip = false;

			if ( ( owner.AutoEllipsis ) && !owner.IsHostedInMenu )
			{
				StringBuilder sb = new StringBuilder( text );
				int length = text.Length;

				if ( length > 1 )
				{
					bool found = false;
					// Each pass measures the current text and climbs from this element to the
					// owner. At each level it adds sibling space and the parent's style insets.
					// The first level that is too small drops one character, puts '…' in the last
					// slot and restarts, down to a length of 1.
					while ( length > 1 && !found )
					{
						Rectangle rc = Rectangle.Empty;
						rc.Size = Measure( renderStyle, g, text, -1 );
						rc = renderStyle.Inflate(rc);

						Element elem = this;
						found = true;
						while ( elem != ( Element ) owner )
						{
							// See if this will fit horizontally or vertically
							if ( ( rc.Width > elem.Width ) ||
								( rc.Height > elem.Height ) )
							{							
								if ( !addToolTip )
								{
									owner.EllipsisToolTip = InputUtil.StringToToolTip(text);
									addToolTip = true;
								}

								length--;

								// If the preceding character is an unpaired '&', then we have to remove it too.
								bool even = true;
								// p1 starts at the character just before the ellipsis slot. An odd
								// run of '&' there is dropped too. For example, "ab&cd" shrinks to
								// length 4, finds one '&' at index 2, shrinks to 3 and becomes
								// "ab…".
								int p1 = length - 2;
								while ( p1 >= 0 && sb[p1] == '&')
								{
									p1--;
									even = !even;
								}
								if ( !even )
								{
									length--;
								}
								sb.Length = length;
								sb[length - 1] = '…';
								text = sb.ToString();
								found = false;
								break;
							}

							AddSiblingSize ( elem, ref rc );
							elem = elem.Parent;
							rc = elem.RenderStyle.Inflate(rc);
						}
					}
				}
			}

			if ( !addToolTip )
			{
				owner.EllipsisToolTip = string.Empty;
			}

			base.RenderContent( renderStyle, g, text, r );
		}

		private static void AddSiblingSize( Element elem, ref Rectangle rc )
		{
			Element parent = elem.Parent;
			if ( parent.Children.Count > 1 )
			{
				Rectangle eb = elem.Bounds;
				Size cs = parent.RenderStyle.ChildSpacing;
				foreach ( Element e in parent.Children )
				{
					if ( e != elem )
					{
						if ( e.Visible )
						{
							Rectangle b = e.Bounds;
							// A visible sibling overlapping vertically sits beside the element and
							// adds its width plus spacing. One overlapping horizontally sits above
							// or below and adds its height plus spacing.
							if ( b.Width > 0 && b.Bottom > eb.Top && b.Top < eb.Bottom )
							{
								rc.Width += b.Width + cs.Width;
							}
							if ( b.Height > 0 && b.Right > eb.Left && b.Left < eb.Right )
							{
								rc.Height += b.Height + cs.Height;
							}
						}
					}
				}
			}
		}
	}
}
