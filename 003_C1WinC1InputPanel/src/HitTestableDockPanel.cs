using System.Windows.Forms;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// A hit-testable dock panel that focuses its owner input element on a left mouse click.
	/// </summary>
	internal class HitTestableDockPanel : DockPanel
	{

		#region Data members
		XInputElement owner = null;
		#endregion

		#region Constructors
		internal HitTestableDockPanel( XInputElement owner )
		{
			this.owner = owner;
			HitTestable = true;
		}
		#endregion

		#region Overridden DockPanel stuff

		/// <summary>
		/// Overriden to set focus to the owner element on a left mouse click.
		/// </summary>
		/// <param name="e"></param>
		public override void OnMouseDown( MouseEventArgs e )
		{
			// Only the left button moves focus; other buttons are ignored here.
			if ( e.Button == MouseButtons.Left )
			{
				owner.FocusIfAvailable( false );
			}
		}

		/// <summary>
		/// From Element. Is overriden to notify the owner when the hot state changes.
		/// </summary>
		/// <param name="oldFlags"></param>
		protected override void OnStateChanged( ElementFlags oldFlags )
		{
			base.OnStateChanged( oldFlags );
			// The owner is told only when the hot flag actually changed, not on every state
			// change.
			if ( IsHot != ( ( oldFlags & ElementFlags.IsHot ) == ElementFlags.IsHot ) )
			{
				owner.OnHotChanged();
			}
		}
		#endregion
	}
}
