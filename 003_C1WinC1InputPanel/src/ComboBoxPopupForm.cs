/*
 * Shows a combo box's item list as a popup and keeps the owner combo box's highlighted option in
 * step with mouse and keyboard. Pressing the mouse on an item starts a drag. While the button is
 * held, hovering an item highlights it. Moving above or below the list sets a shared direction
 * that a static timer uses to step the highlight through the owner's MoveHighlight. Placement
 * resets the scroll panel, sizes the popup from the preferred and maximum list heights, and opens
 * it below the owner, or above it when there is no room below. When neither side fits, it clamps
 * to the larger side. For non-editable combo boxes the popup itself takes keyboard focus and
 * forwards key events. Otherwise, focus is handed back to the combo box's text box after the list
 * drops down.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
    internal class ComboBoxPopupForm : BasePopupForm
    {
        private class ComboBoxPopupXView : XView
        {
            // Constructors
            internal ComboBoxPopupXView(ComboBoxPopupForm form)
            {
                _form = form;
            }

            // Private
            private ComboBoxPopupForm _form;
            /// <summary>
            /// True from a mouse down that landed on an item until the next mouse up. It gates the
            /// drag-scroll logic in OnMouseMove and the cleanup in OnMouseUp.
            /// </summary>
            private bool _isCapturing;

            // Overrides
            protected override void OnMouseDown(MouseEventArgs e)
            {
                if (!this.IsDisposed)
                {
                    base.OnMouseDown(e);

                    if (CapturedElement is InputOptionElement)
                    {
                        _isCapturing = true;
                        _form.LastHighlightedOption = ((InputOptionElement)(CapturedElement)).Owner;
                        // Capture moves from the pressed item to the whole pane, so the drag is
                        // not tied to the item first pressed. Registering the form in s_Popup lets
                        // the shared timer find it.
                        base.CapturedElement = _form.ComboBoxPane;
                        // The direction starts at zero, so timer ticks do nothing until the
                        // pointer leaves the list vertically.
                        s_dY = 0;
                        s_Popup = _form;
                        s_MouseMoveTimer.Start();
                    }
                }
            }
            protected override void OnMouseUp(MouseEventArgs e)
            {
                if (!this.IsDisposed)
                {
                    if (_isCapturing)
                    {
                        s_Popup = null;
                        s_MouseMoveTimer.Stop();
                        if (_form.LastHighlightedOption != null &&
                            !(HoveredElement is InputOptionElement))
                        {
                            // If one of ComboBoxButtonElement's was clicked.
                            _form.XInputComboBox.HighlightedOption = null;
                        }
                        // The drag anchor and the capture are both cleared before base.OnMouseUp
                        // runs, so the base sees no captured element.
                        _form.LastHighlightedOption = null;
                        base.CapturedElement = null;
                        _isCapturing = false;
                    }
                    base.OnMouseUp(e);
                }
            }
            protected override void OnMouseMove(MouseEventArgs e)
            {
                if (!this.IsDisposed)
                {
                    // The flag is raised only around the base hover processing, so hot-state
                    // changes made there are marked internal. It is lowered again before the
                    // highlight logic below.
                    _form.InternalHotChange = true;
                    base.OnMouseMove(e);
                    _form.InternalHotChange = false;

                    object hovered = HoveredElement;
                    XInputComboBox inputComboBox = _form.XInputComboBox;
                    // DateTime ticks are 100 ns, so 1,500,000 ticks is 0.15 s. Within 0.15 s of
                    // the combo box's DeadMouseEnterTime, hover is ignored and auto-scrolling
                    // stops.
                    if (DateTime.UtcNow.Ticks - inputComboBox.DeadMouseEnterTime < 1500000)
                    {
                        s_dY = 0;
                        return;
                    }
                    if (hovered is InputOptionElement)
                    {
                        XInputOption option = ((InputOptionElement)(hovered)).Owner;
                        if (_isCapturing)
                        {
                            s_dY = 0;
                            _form.LastHighlightedOption = option;
                        }
                        inputComboBox.HighlightedOption = option;
                    }
                    else if (_isCapturing && _form.LastHighlightedOption != null)
                    {
                        // Determine current item list bounds on screen:
                        // Slightly inaccurate (doesn't calculate with possibly
                        // recent current item scrolling) on first run, but
                        // reasonably accurate when continued.
                        Rectangle itemListBounds = GetBounds(_form.ComboBoxPane.ScrollBarPanel);

                        // Example: with the list top at 20, a pointer at Y=5 gives s_dY=-1, so the
                        // highlight moves up one option per timer tick. At or below the list
                        // bottom, it moves down instead.
                        if (e.Y <= itemListBounds.Top)
                        {
                            s_dY = -1;
                        }
                        else if (e.Y >= itemListBounds.Bottom)
                        {
                            s_dY = 1;
                        }
                        else
                        {
                            s_dY = 0;
                            // The pointer is vertically inside the list but beside it, so the drag
                            // anchor is dropped and no further stepping happens.
                            if (!itemListBounds.Contains(e.X, e.Y))
                            {
                                // Moved mouse from item list horizontally:
                                // Remove virtual ComboBox focus to avoid
                                // accidental item change.
                                _form.LastHighlightedOption = null;
                                inputComboBox.HighlightedOption = null;
                            }
                        }
                    }
                }
            }
            /// <summary>
            /// Offers the wheel to the hit-tested element and then to each of its ancestors in
            /// turn. The first enabled element that consumes it ends the walk, and the event is
            /// marked Handled when the args allow it. Only if none consumes it does the base
            /// handler run.
            /// </summary>
            protected override void OnMouseWheel(MouseEventArgs e)
            {
                if (!this.IsDisposed)
                {
                    for (Element el = HitTest(); el != null; el = el.Parent)
                    {
                        if (el.Enabled && el.OnMouseWheel(e))
                        {
                            HandledMouseEventArgs handledMouseEventArgs =
                                e as HandledMouseEventArgs;
                            if (handledMouseEventArgs != null)
                            {
                                handledMouseEventArgs.Handled = true;
                            }
                            return;
                        }
                    }
                    base.OnMouseWheel(e);
                }
            }
        }

        private XInputComboBox _ownerComboBox;
        private XInputComboBoxPane _comboBoxPane;
        private XInputOption _lastHighlightedOption;

        // Focusable popup
        private static Timer s_MouseMoveTimer;
        private static ComboBoxPopupForm s_Popup;
        private static int s_dY;

        static ComboBoxPopupForm()
        {
            s_MouseMoveTimer = new Timer();
            s_MouseMoveTimer.Tick += new EventHandler(OnMouseMoveTimerTick);
            // The interval is in milliseconds, so while the pointer stays beyond the list, the
            // highlight steps once every 80 ms.
            s_MouseMoveTimer.Interval = 80;
        }
        private static void OnMouseMoveTimerTick(object sender, EventArgs e)
        {
            ComboBoxPopupForm form = s_Popup;
            // Does nothing unless a drag popup is registered and the pointer is outside the list
            // vertically.
            if (form != null && s_dY != 0)
            {
                form.MoveHighlight(s_dY);
            }
        }

        // Constructors
        public ComboBoxPopupForm(XInputComboBox comboBox) : base(comboBox)
        {
            _ownerComboBox = comboBox;
            _comboBoxPane = comboBox.ComboBoxPane;
            AlwaysPostChanges = true;

            if (comboBox.CustomStyle)
            {
                PlainBorders = true;
            }
            if (!comboBox.Editable)
            {
                // Enable key handling and navigation of the item list
                // while not changing focus:
                Focusable = true;
                NoPostOnEnter = true;
                NoCancelOnEscape = true;
            }
        }

        // Public
        internal XInputComboBox XInputComboBox
        {
            get { return _ownerComboBox; }
        }

        internal XInputComboBoxPane ComboBoxPane
        {
            get { return _comboBoxPane; }
        }

        internal XInputOption LastHighlightedOption
        {
            get { return _lastHighlightedOption; }
            set { _lastHighlightedOption = value; }
        }

        /// <summary>
        /// Steps from the drag anchor rather than from the combo box's current highlight, and
        /// stores the result as the new anchor so repeated ticks keep walking. With no anchor,
        /// nothing happens.
        /// </summary>
        internal void MoveHighlight(int direction)
        {
            XInputOption option = _lastHighlightedOption;
            if (option != null)
            {
                _lastHighlightedOption = _ownerComboBox.MoveHighlight(
                    option, direction);
            }
        }

        // Protected
        protected override Image PopupBackground
        {
            get
            {
                C1InputPanel inputPanel = 
                    OwnerDropDown.InputComponent.InputPanel;
                if (inputPanel.CustomStyle)
                {
                    return base.PopupBackground;
                }
                return inputPanel.ThemeStyleSet.Theme.ComboBoxPopupBackground;
            }
        }

        internal override XView CreateXView()
        {
            return new ComboBoxPopupXView(this);
        }

        protected override bool PreparePopupLocation(
            ref int x, ref int y, ref int width, ref int height,
            Rectangle ownerBounds)
        {
            // Before the base sizes the popup, the list is limited to vertical scrolling, scrolled
            // back to the origin, and its widths are set to -1. This way a previous popup's width
            // does not carry over.
            ScrollBarPanel p = _comboBoxPane.ScrollBarPanel;
            p.ScrollBars = ScrollBars.Vertical;
            p.ScrollablePanel.ScrollPosition = Point.Empty; // Never scroll horizontally
            p.ContentElement.Width = -1;
            p.Width = -1;

            return false;
        }

        protected override void UpdatePopupLocation(
            ref int x, ref int y, ref int width, ref int height, 
            Rectangle ownerBounds)
        {
            ScrollBarPanel scrollBarPanel = _comboBoxPane.ScrollBarPanel;

            // Available preferable item list height regardless of displayed
            // size or scrollability of item list.
            int preferableItemListHeight =
                _ownerComboBox.GetPreferableItemListHeight();
            // The panel first gets the full preferred height. It is reduced below only when the
            // popup fits on neither side of the owner.
            scrollBarPanel.Height = preferableItemListHeight;

            // Minimum resizable height:
            int gripHeight =
                _ownerComboBox.GripHandleVisible
                ? _comboBoxPane.GripPanel.Height
                : 0; // Only include grip height if displayed
            int maxItemListHeight = _ownerComboBox.GetMaxItemListHeight();
            // Example: with a grip of 8 and a maximum list height of 200, MinHeight is 48. With a
            // maximum of 30 it is 38, so the minimum never exceeds the list's allowed height.
            _comboBoxPane.MinHeight =
                gripHeight +
                Math.Min(maxItemListHeight,
                // Ensures minimum usable set of visibly scrollable item list items,
                // and only then considers maximum item list width.
                40);

            // Calculate preferred height = grip height + ideal height
            // of scrollable panel (+ border height):
            height = gripHeight +
                preferableItemListHeight +
                2 * 2; // Size of ComboBoxPane border

            // If popup would be higher than MaxItemListHeight, it scrolls.

            int panelContentWidth = _comboBoxPane.Width;
            // The list content takes the pane's width, and the popup adds 4 for the border.
            scrollBarPanel.ContentElement.Width = panelContentWidth;
            width = panelContentWidth +
                2 * 2; // Size of ComboBoxPane border

            Rectangle ownerBounds_ = ownerBounds;
            Rectangle screenBounds =
                Screen.FromControl(GetHostControl()).Bounds;
            bool showGripOnTop = false;

            // Adjust height and top position if it does not fit below
            //     the owner ComboBox, but above is enough space.
            y = ownerBounds_.Bottom;
            // Example: owner at 680–700, popup height 150, screen bottom 768. Since 850 > 768, the
            // popup tries above at y = 530. That fits, so the grip goes on top.
            if (y + height > screenBounds.Bottom)
            {
                y = ownerBounds_.Top - height;
                if (y >= screenBounds.Top)
                {
                    showGripOnTop = true;
                }
                else
                {
                    // If the popup fits on neither side, it takes the taller gap and shrinks to
                    // it. Example: owner 400–420 on a 0–768 screen gives 400 > 348, so the popup
                    // spans 0–400 above the owner. Ties open below.
                    if (ownerBounds_.Top - screenBounds.Top >
                        screenBounds.Bottom - ownerBounds_.Bottom)
                    {
                        showGripOnTop = true;
                        y = screenBounds.Top;
                        height = ownerBounds_.Top - y;
                    }
                    else
                    {
                        y = ownerBounds_.Bottom;
                        height = screenBounds.Bottom - y;
                    }

                    // Scrollable panel determines limit of actually used
                    // height, from BasePopupForm.ResizePopupForm()
                    scrollBarPanel.Height =
                        height -
                        gripHeight
                        - 2 * 2; // Size of ComboBoxPane border
                }
            }

            // Avoid vertical scrollbar only if MaxItemListHeight is reached;
            // If width were changed before or afterwards it would not bother
            // much, vertical ScrollBar would only be displayed incompletely.
            if (height - gripHeight - 2 * 2 < maxItemListHeight ||
                _ownerComboBox.GripHandleVisible)
            {
                // A scrollbar is forced when the list area is below its maximum height, so it may
                // need to scroll, or when the grip allows resizing. The width grows by the
                // scrollbar's width so the content keeps its width.
                scrollBarPanel.ForceScrollBars = true;
                panelContentWidth += scrollBarPanel.ScrollBarVertical.Width;
                scrollBarPanel.Width = panelContentWidth;
                width = panelContentWidth +
                    2 * 2; // Size of ComboBoxPane border
            }
            else
            {
                // Otherwise the whole list is shown, so scrollbars are turned off entirely.
                scrollBarPanel.ForceScrollBars = false;
                scrollBarPanel.ScrollBars = ScrollBars.None;
            }

            // The popup is never narrower than the owner. The panel gets the owner width minus the
            // 4-pixel border, and the content also loses the scrollbar's width when the scrollbar
            // is forced.
            if (width < ownerBounds_.Width)
            {
                width = ownerBounds_.Width;
                panelContentWidth =
                    width
                    - 2 * 2; // Size of ComboBoxPane border
                scrollBarPanel.Width = panelContentWidth;
                if (scrollBarPanel.ForceScrollBars)
                {
                    panelContentWidth -= scrollBarPanel.ScrollBarVertical.Width;
                }
                scrollBarPanel.ContentElement.Width = panelContentWidth;
            }

            x = ownerBounds_.X;
            // The right edge is clamped first and then the left, so a popup wider than the screen
            // is aligned to the screen's left edge.
            if (x + width > screenBounds.Right)
            {
                x = screenBounds.Right - width;
            }
            if (x < screenBounds.Left)
            {
                x = screenBounds.Left;
            }

            // The grip goes on top exactly when the popup ended up above the owner.
            _comboBoxPane.GripOnTop = showGripOnTop;
        }

        protected override void OnDroppedDown()
        {
            base.OnDroppedDown();

            if (!Focusable)
            {
                // Workaround: ComboBox TextBox should always be the primary
                // input focus target, as we haven't been able to change it
                // during the popup's lifetime so far. User might have
                // obtained focus on the Popup's, e.g. by clicking on a Label,
                // but keyboard input should be kept at the TextBox.
                TextBox tb = _ownerComboBox.TextBoxControl;
                if (!tb.Focused)
                {
                    tb.Focus();
                }
            }
            // FirstLayout is set only after the base drop-down logic has run.
            _comboBoxPane.FirstLayout = true;
        }

        protected override void OnCloseUp()
        {
            // Clears any drag or keyboard highlight before the base close-up logic runs.
            _ownerComboBox.HighlightedOption = null;

            base.OnCloseUp();
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            // Keys are forwarded only when the popup itself has focus, that is, for non-editable
            // combo boxes. The input component's event is raised first, and the combo box's own
            // navigation runs only if no handler marked the key handled.
            if (Focusable && !e.Handled)
            {
                _ownerComboBox.InputComponent.RaiseKeyDown(e);
                if (!e.Handled)
                {
                    _ownerComboBox.ProcessKeyDown(e);
                }
            }
        }
        protected override void OnKeyUp(KeyEventArgs e)
        {
            base.OnKeyUp(e);
            if (Focusable && !e.Handled)
            {
                // Key-up has no combo box processing step; only the component event is raised.
                _ownerComboBox.InputComponent.RaiseKeyUp(e);
            }
        }

        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            base.OnKeyPress(e);
            if (Focusable && !e.Handled)
            {
                _ownerComboBox.InputComponent.RaiseKeyPress(e);
                if (!e.Handled)
                {
                    _ownerComboBox.ProcessKeyPress(e);
                }
            }
        }

        // Workaround: ComboBoxXView doesn't forward events of ScrollBars
        protected override void OnMouseWheel(MouseEventArgs e)
        {
            base.OnMouseWheel(e);

            if (Focusable)
            {
                // Passes a null sender to the text box's wheel handler, and only when the popup
                // has focus.
                _ownerComboBox.TextBox_MouseWheel(null, e);
            }
        }
    }
}
