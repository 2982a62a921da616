/*
 * Lets the user drag a grip row to resize a dropdown menu popup vertically. A left press records
 * the screen start point, the popup's top and height, the view height and the stack panel height,
 * and sets the popup's InternalResizing flag. While capture is set, mouse moves resize all three
 * from those recorded values. Releasing the button clears the flag and rebuilds the popup's corner
 * region.
 */
using System.Drawing;
using System.Windows.Forms;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
	// grip panel at the edge of a menu that can be dragged to resize it
	internal class MenuGripPanel : RowPanel
	{
		/// <summary>
		/// Menu pane that owns this grip; it supplies the popup, host view, stack panel, MinHeight
		/// and which edge the grip sits on.
		/// </summary>
		private XInputMenuPane gripPaneOwner;
		/// <summary>
		/// Screen point of the left press; every move is measured from it, not from the previous
		/// move.
		/// </summary>
		private Point start;
		private int origTop;
		private int origHeight;
		private int viewOrigHeight;
		private int spOrigHeight;
		private bool capture;

		internal MenuGripPanel(XInputMenuPane pane) 
		{
			gripPaneOwner = pane;
			this.HitTestable = true;
		}

		public override void OnMouseDown(MouseEventArgs e)
		{
			base.OnMouseDown(e);

			if (e.Button == MouseButtons.Left)
			{
				BasePopupForm popup = gripPaneOwner.OwnerDropDown.PopupForm;
				XView xview = gripPaneOwner.HostControl as XView;

				if (popup != null && xview != null)
				{
					popup.Region = null; // remove region that was created because of custom shape
					// Screen coordinates keep the start point fixed even though the popup's top
					// moves during a top-grip drag.
					this.start = xview.PointToScreen(e.Location);
					this.origTop = popup.Top;
					this.origHeight = popup.Height;
					this.viewOrigHeight = xview.Height;
					this.spOrigHeight = gripPaneOwner.StackPanel.Height;
					popup.InternalResizing = true;
					this.capture = true;
				}
			}
		}

		public override void OnMouseUp(MouseEventArgs e)
		{
			base.OnMouseUp(e);

			if (e.Button == MouseButtons.Left)
			{
				BasePopupForm popup = gripPaneOwner.OwnerDropDown.PopupForm;
				if (popup != null)
				{
					popup.InternalResizing = false;
					popup.CutOffCorners(); // create new region
				}
				this.capture = false;
			}
		}

		public override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove(e);

			if (capture)
			{
				BasePopupForm popup = gripPaneOwner.OwnerDropDown.PopupForm;
				XView xview = gripPaneOwner.HostControl as XView;

				if (popup != null && xview != null)
				{
					Point p = xview.PointToScreen(e.Location);
					// Positive dy means the mouse moved down since the press.
					int dy = p.Y - this.start.Y; // y diff between mouse pos and start pos
					
					if (gripPaneOwner.GripOnTop)
					{
						// With the grip on top, dragging down shrinks the popup and moves its top
						// down. Example: viewOrigHeight 200, MinHeight 50, dy 180 gives 20, below
						// 50, so dy is clamped to 150: the view becomes 50 and the top moves down
						// 150.
						if (this.viewOrigHeight - dy < gripPaneOwner.MinHeight)
						{
							dy = this.viewOrigHeight - gripPaneOwner.MinHeight; // height can't be less than min height
						}
						
						popup.SetBounds(0, this.origTop + dy, 0, this.origHeight - dy, BoundsSpecified.Y | BoundsSpecified.Height);
						xview.Height = this.viewOrigHeight - dy;
						gripPaneOwner.StackPanel.Height = this.spOrigHeight - dy;
					}
					else
					{
						// With the grip at the bottom, dragging up shrinks the popup. Example:
						// viewOrigHeight 200, MinHeight 50, dy -180 is clamped to -150, leaving a
						// 50-pixel view.
						if (this.viewOrigHeight + dy < gripPaneOwner.MinHeight)
						{
							dy = gripPaneOwner.MinHeight - this.viewOrigHeight; // height can't be less than min height
						}

						popup.Height = this.origHeight + dy;
						xview.Height = this.viewOrigHeight + dy;
						gripPaneOwner.StackPanel.Height = this.spOrigHeight + dy;
					}
				}
			}
		}
	}
}
