using System.ComponentModel;

namespace C1.Win.C1InputPanel
{
    /// <summary>
    /// One of the main components of C1InputPanel control suite.
    /// </summary>
    [ToolboxItem(false), EditorBrowsable(EditorBrowsableState.Never)]
    public class C1InputPanelBase : C1.Framework.XView
    {
        #region ** object model
        /// <summary>
        /// Gets the scroll position; setting it has no effect.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public override System.Drawing.Point ScrollPosition
        {
            get { return base.ScrollPosition; }
            // The setter ignores assignments, so the panel's scroll position cannot be set through
            // this property.
            set { }
        }
        #endregion
    }
}
