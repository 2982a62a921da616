/*
 * Shows a drop-down menu in a popup and keeps a single highlighted item that mouse hover and
 * keyboard navigation both move through SetHighlighted. At drop-down, the visible and enabled
 * button and submenu children are collected into a list that keyboard navigation walks. The view
 * ignores hover for a short time after the shared drop-down tick, and drops mouse capture after a
 * press unless the popup is being resized. Placement lays out the scrollable panel, trims its
 * height to MaxDropDownItems, and adds grip and border. It then positions the popup beside the
 * owner or below or above it, shrinking the stack panel when no side fits. Keys step the
 * highlight, open submenus, leave menu-item mode or close popups.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using System.Windows.Forms;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
    internal class MenuPopupForm : BasePopupForm
    {
        private class MenuPopupXView : XView
        {
            // Constructors
            internal MenuPopupXView(MenuPopupForm form)
            {
                _form = form;
            }

            // Private
            private MenuPopupForm _form;

            // Overrides
            protected override void OnMouseDown(MouseEventArgs e)
            {
                if (!this.IsDisposed)
                {
                    base.OnMouseDown(e);
                    // Capture is released after every press except while resizing, so a resize
                    // drag keeps the mouse.
                    if (!_form.InternalResizing)
                    {
                        CapturedElement = null;
                    }
                }
            }
            protected override void OnMouseUp(MouseEventArgs e)
            {
                if (!this.IsDisposed)
                {
                    base.OnMouseUp(e);
                }
            }
            protected override void OnMouseMove(MouseEventArgs e)
            {
                if (this.IsDisposed)
                {
                    return;
                }

                // While resizing, hover highlighting is skipped completely.
                if (_form.InternalResizing)
                {
                    base.OnMouseMove(e);
                    return;
                }

                // Ticks are 100 ns, so 2,000,000 is 0.2 s. Hover is ignored until 0.2 s after the
                // last UpdateDropDownTick call.
                if (DateTime.UtcNow.Ticks > MenuPopupForm.DropDownTick + 2000000)
                {
                    _form.InternalHotChange = true;
                    base.OnMouseMove(e);
                    _form.InternalHotChange = false;

                    // A hovered button, menu or split-button element is mapped to its owning input
                    // element. Anything else clears the highlight through SetHighlighted(null,
                    // true).
                    Element hovered = HoveredElement;
                    XInputElement owner = null;
                    if (hovered is InputButtonElement)
                    {
                        owner = ((InputButtonElement)hovered).Owner;
                    }
                    else if (hovered is InputMenuElement)
                    {
                        owner = ((InputMenuElement)hovered).Owner;
                    }
                    else if (hovered is InputSplitButtonElement)
                    {
                        owner = ((InputSplitButtonElement)hovered).Owner;
                    }

                    if (owner != null)
                    {
                        _form.SetHighlighted(owner, true);
                        XInputElement.UpdateHoveredElement(owner);
                    }
                    else
                    {
                        _form.SetHighlighted(null, true);
                    }
                }
            }
        }
        
        private XInputElement _lastItem;
        private XInputMenu _ownerMenu;
        /// <summary>
        /// Shared by all menu popups and written only by UpdateDropDownTick.
        /// </summary>
        private static long _dropDownTick;

        internal static long DropDownTick
        {
            get { return _dropDownTick; }
        }

        internal static void UpdateDropDownTick()
        {
            _dropDownTick = DateTime.UtcNow.Ticks;
        }

        /// <summary>
        /// Rebuilt on each drop-down in the order of the menu's Items, and walked by index in the
        /// keyboard navigation methods.
        /// </summary>
        private List<XInputElement> _hotItems = new List<XInputElement>();

        public MenuPopupForm(XInputMenu ownerMenu) : base(ownerMenu)
        {
            _ownerMenu = ownerMenu;
            AlwaysPostChanges = true;
            Focusable = true;
            NoPostOnEnter = true;
            NoCancelOnEscape = true;

            if (ownerMenu.NoHideOnItemClick)
            {
                NoHideOnItemClick = true;
            }
            if (ownerMenu.CustomStyle)
            {
                PlainBorders = true;
            }
        }

        internal XInputMenu XInputMenu
        {
            get { return _ownerMenu; }
        }

        protected override Image PopupBackground
        {
            get
            {
                C1InputPanel ip = 
                    OwnerDropDown.InputComponent.InputPanel;
                if (ip.CustomStyle)
                {
                    return base.PopupBackground;
                }
                return ip.ThemeStyleSet.Theme.MenuPopupBackground;
            }
        }

        protected override bool PreparePopupLocation(
            ref int x, ref int y, ref int width, ref int height,
            Rectangle ownerBounds)
        {
            XInputMenuPane panel = (XInputMenuPane)OwnerDropDown.DropDownPane;
            int maxDropDownItems = _ownerMenu.MaxDropDownItems;
            ScrollablePanel scrollablePanel = panel.ScrollablePanel;

            // Scroll position and sizes are reset before a fresh Layout, so the width and height
            // read next come from that layout.
            panel.StackPanel.ScrollPosition = Point.Empty;
            scrollablePanel.Width = -1;
            scrollablePanel.Height = -1;
            panel.ItemPanel.Width = -1;

            using (Graphics g = XView.CreateGraphics())
            {
                scrollablePanel.Layout(g);
            }

            width = scrollablePanel.Width;
            height = scrollablePanel.Height;

            // Fit the popup to maxDropDownItems:
            // (Compensate impreciseness of max height calculation above after scrolling)
            if (maxDropDownItems > 0 && panel.Items.Count > 0)
            {
                List<int> heights = new List<int>(panel.Items.Count);
                CollectVisibleHeights(heights, panel.Items);

                int c = heights.Count;
                while (c > maxDropDownItems)
                {
                    // maxDropDownItems settings ignore GripPanel height
                    c--;
                    height -= heights[c];
                }

                if (c < heights.Count)
                {
                    // Apparently sometimes only off by an amount of ButtonSize.
                    height += panel.StackPanel.ButtonSize;
                }
            }
            
            // The stack panel takes the trimmed size, while the scrollable panel keeps its full
            // layout size.
            panel.StackPanel.Size = new Size(width, height);

            int gripHeight = 0;
            if (_ownerMenu.GripHandleVisible)
            {
                gripHeight = panel.GripPanel.Height;
                panel.GripPanel.Width = scrollablePanel.Width;
            }
            // The minimum height is the grip plus the smaller of the height and 72. MaxHeight uses
            // the untrimmed scrollable panel height, so resizing can grow the popup to show every
            // item but no further.
            panel.MinHeight = gripHeight + Math.Min(height, 72);
            // Do not order vertical ScrollBar settings before Layout:
            panel.MaxHeight = gripHeight + scrollablePanel.Height;
            
            height += gripHeight;

            int borderSize = 0;
            // The 4-pixel border is counted only for plain borders or when a background image is
            // present.
            if (PlainBorders || PopupBackground != null)
            {
                borderSize = 4;
            }

            width += borderSize;
            height += borderSize;

            // Below for standard popups (i.e. not Combo- or DatePicker)
            
            Rectangle ownerBounds_ = ownerBounds;
            // WorkingArea excludes taskbars and docked bars, unlike the screen Bounds used by the
            // combo box and date picker popups.
            Rectangle screenBounds =
                Screen.FromRectangle(ownerBounds_).WorkingArea;
            bool showGripOnTop = false;

            // In side mode the popup opens 1 px right of the owner. If that overflows, it opens 1
            // px left of the owner. If that also passes the left screen edge, it is pinned to the
            // right screen edge.
            if (OwnerDropDown.StickPopupToSideBorder)
            {
                // Adjust top popup position, if necessary,
                // and horizontal right (side) or left popup position.

                x = ownerBounds_.Right + 1;
                if (x + width > screenBounds.Right)
                {
                    // Use size of ownerCombo to not move popup back and forth.
                    x = ownerBounds_.Left - width - 1;
                    if (x < screenBounds.Left)
                    {
                        x = screenBounds.Right - width;
                    }
                }

                y = ownerBounds_.Top;
                // Vertically the popup aligns with the owner's top. On overflow it shifts up to
                // end at the screen bottom. If it then passes the top, it fills the full
                // working-area height and the stack panel shrinks to fit.
                if (y + height > screenBounds.Bottom)
                {
                    y = screenBounds.Bottom - height;
                    if (y >= screenBounds.Top)
                    {
                        showGripOnTop = true;
                    }
                    else
                    {
                        y = screenBounds.Top;
                        height = screenBounds.Bottom - y;
                        panel.StackPanel.Height =
                            height -
                            gripHeight
                            - borderSize;
                    }
                }
            }
            else
            {
                // Adjust width and left position again if it does not fit below
                //     the owner ComboBox but to the right from its left border.

                x = ownerBounds_.X;
                // Below the owner, the right edge is clamped first. Only when no clamp was needed
                // and the popup is narrower than the owner is it widened to the owner's width, and
                // that width is passed to all three panels.
                if (x + width > screenBounds.Right)
                {
                    x = screenBounds.Right - width;
                }
                // Actually width should be reset to LargeScrollablePanelHorizontalDelta
                // missing item panel width, but would still be below grip width.
                else if (width < ownerBounds_.Width &&
                    x >= screenBounds.Left)
                {
                    width = ownerBounds_.Width;
                    int panelContentWidth = width - borderSize;

                    panel.StackPanel.Width = panelContentWidth;
                    panel.ScrollablePanel.Width = panelContentWidth;
                    panel.ItemPanel.Width = panelContentWidth;
                }

                // Adjust height and top position if it does not fit below
                //     the owner ComboBox, but above is enough space.
                y = ownerBounds_.Bottom;
                if (y + height > screenBounds.Bottom)
                {
                    y = ownerBounds_.Top - height;
                    if (y >= screenBounds.Top)
                    {
                        showGripOnTop = true;
                    }
                    else
                    {
                        // If the popup fits on neither side, it takes the larger gap, and ties go
                        // above. Example: owner 300–320 on a 0–740 area has 420 below versus 300
                        // above, so it opens below with height 420.
                        if (screenBounds.Bottom - ownerBounds_.Bottom >
                            ownerBounds_.Top - screenBounds.Top)
                        {
                            y = ownerBounds_.Bottom;
                            height = screenBounds.Bottom - y;
                        }
                        else
                        {
                            y = screenBounds.Top;
                            height = ownerBounds_.Top - y;
                            showGripOnTop = true;
                        }

                        // Scrollable panel determines limit of actually used
                        // height, from BasePopupForm.ResizePopupForm()
                        panel.StackPanel.Height =
                            height -
                            gripHeight
                            - borderSize;
                    }
                }
            }

            // A final left clamp applies to both placement modes.
            if (x < screenBounds.Left)
            {
                x = screenBounds.Left;
            }

            panel.GripOnTop = showGripOnTop;

            return true;
        }

        /// <summary>
        /// Only visible items are counted, so hidden items never use up a MaxDropDownItems slot.
        /// </summary>
        private void CollectVisibleHeights(List<int> heights, 
            ElementList items)
        {
            for (int i = 0; i < items.Count; i++)
            {
                Element el = items[i];
                if (el.Visible)
                {
                    heights.Add(el.Height);
                }
            }
        }

        /// <summary>
        /// Returns the clickable element behind a button, split button or submenu, and null for any
        /// other item type.
        /// </summary>
        private InputBaseButtonElement GetButtonElement(XInputElement item)
        {
            InputBaseButtonElement el = null;
            if (item is XInputButton)
            {
                el = ((XInputButton)item).ButtonElement;
            }
            else if (item is XInputSplitButton)
            {
                el = ((XInputSplitButton)item).ButtonElement;
            }
            else if (item is XInputMenu)
            {
                el = ((XInputMenu)item).DropDownElement;
            }

            return el;
        }

        /// <summary>
        /// Keeps at most one highlight. Highlighting the current item again does nothing.
        /// Highlighting another item first clears the previous one, unless it is a drop-down that
        /// is currently open. Passing null with highlight true clears the previous item and resets
        /// the hovered element.
        /// </summary>
        internal void SetHighlighted(XInputElement item, bool highlight)
        {
            if (highlight)
            {
                if (item == _lastItem)
                {
                    return;
                }
                if (_lastItem != null)
                {
                    if (!(_lastItem is XInputDropDown) ||
                        !((XInputDropDown)_lastItem).IsDroppedDown)
                    {
                        SetHighlighted(_lastItem, false);
                    }
                }
            }

            if (item != null)
            {
                Element el = GetButtonElement(item);
                // The caller's InternalHotChange value is saved and restored, so the recursive
                // unhighlight call leaves the flag as it found it.
                bool restore = InternalHotChange;
                InternalHotChange = true;
                if (highlight)
                {
                    el.IsHot = true;
                    _lastItem = item;
                    XInputMenuPane pane = (XInputMenuPane)OwnerDropDown.DropDownPane;
                    // Scrolls the item into view and syncs the stack panel's hot element, so
                    // keyboard moves past the visible rows scroll the list.
                    pane.ScrollablePanel.ScrollIntoView(item);
                    pane.StackPanel.SetHotElement(item);
                }
                else
                {
                    el.IsPressed = false;
                    el.IsHot = false;
                    if (item == _lastItem)
                    {
                        _lastItem = null;
                    }
                }
                InternalHotChange = restore;
            }
            else
            {
                // 'damages' Button's hot state on mouse leave
                XInputElement.UpdateHoveredElement(null);
            }
        }

        internal override XView CreateXView()
        {
            return new MenuPopupXView(this);
        }

        protected override void OnDroppedDown()
        {
            base.OnDroppedDown();
            // Hidden, disabled and other element types are left out, so navigation never lands on
            // them.
            _hotItems.Clear();

            InputComponentCollection children = _ownerMenu.InputMenu.Items;
            int count = children.Count;
            for (int i = 0; i < count; i++)
            {
                XInputElement child = children[i].XInputElement;
                if (child.Visible && child.Enabled)
                {
                    if (child is XInputButton ||
                        child is XInputMenu)
                    {
                        _hotItems.Add(child);
                    }
                }
            }

            // Every drop-down starts with no highlighted item.
            SetHighlighted(null, true);
        }

        protected override void OnCloseUp()
        {
            base.OnCloseUp();
            SetHighlighted(null, true);
            _hotItems.Clear();
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);

            // Alt+Up closes the popup only outside menu-item mode. In menu-item mode the key
            // reaches the else branch, where the nonzero modifiers make it a no-op.
            if (e.Modifiers == Keys.Alt && e.KeyCode == Keys.Up &&
                _ownerMenu.MenuItemMode == false)
            {
                if (e.Handled == false)
                {
                    e.Handled = true;
                    ClosePopup();
                }
            }
            else
            {
                if (e.Handled == false)
                {
                    if (e.Modifiers == 0)
                    {
                        switch (e.KeyCode)
                        {
                            case Keys.Up:
                                KeyUpNavigate();
                                break;
                            case Keys.Down:
                                KeyDownNavigate();
                                break;
                            case Keys.PageUp:
                                KeyPageUpNavigate();
                                break;
                            case Keys.PageDown:
                                KeyPageDownNavigate();
                                break;
                            case Keys.Home:
                                FirstItem();
                                break;
                            case Keys.End:
                                LastItem();
                                break;
                            case Keys.Right:
                                // Right and Left return early and skip the final Handled
                                // assignment, so they stay unhandled unless they acted. The
                                // default case does the same.
                                if (_lastItem is XInputMenu)
                                {
                                    ((XInputMenu)_lastItem).DropDownElement.PerformClick();
                                    e.Handled = true;
                                }
                                return;
                            case Keys.Left:
                                if (_ownerMenu.MenuItemMode)
                                {
                                    KeyMenuItemModeExit();
                                    e.Handled = true;
                                }
                                return;
                            case Keys.F4:
                                CloseAllPopups();
                                break;
                            default:
                                return;
                        }
                        e.Handled = true;
                    }
                }
            }
        }

        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            base.OnKeyPress(e);

            if (e.Handled == false)
            {
                switch ((int)e.KeyChar)
                {
                    case 13:	// Asc(e.KeyChar) 13 - Enter
                        // With NoHideOnItemClick, Enter closes every popup. Otherwise it clicks
                        // the highlighted item.
                        if (NoHideOnItemClick)
                        {
                            CloseAllPopups();
                        }
                        else
                        {
                            if (_lastItem != null)
                            {
                                this.GetButtonElement(_lastItem).PerformClick();
                            }
                        }
                        e.Handled = true;
                        break;
                    case 32:	// Asc(e.KeyChar) 32 - Space
                        // Space clicks only in NoHideOnItemClick mode. Otherwise it is left
                        // unhandled.
                        if (NoHideOnItemClick)
                        {
                            if (_lastItem != null)
                            {
                                this.GetButtonElement(_lastItem).PerformClick();
                            }
                            e.Handled = true;
                        }
                        break;
                    case 27:	// Asc(e.KeyChar) 27 - Esc
                        // Escape always leaves through KeyMenuItemModeExit, whether or not
                        // menu-item mode is on.
                        KeyMenuItemModeExit();
                        e.Handled = true;
                        break;
                }
            }
        }

        private void KeyMenuItemModeExit()
        {
            // StayHotOnCloseUp is raised only for the duration of this close-up and lowered right
            // after.
            _ownerMenu.StayHotOnCloseUp = true;
            _ownerMenu.IsDroppedDown = false;
            _ownerMenu.StayHotOnCloseUp = false;
        }

        // Keyboard Navigation
        private void KeyUpNavigate()
        {
            // At the first item, Up wraps to the last. With no highlight, or a highlight missing
            // from the list (IndexOf returns −1), it goes to the first item.
            if (_hotItems.Count > 0)
            {
                int index = 0;
                if (_lastItem != null)
                {
                    index = _hotItems.IndexOf(_lastItem);
                    if (index > 0)
                    {
                        index--;
                    }
                    else if (index == 0)
                    {
                        index = _hotItems.Count - 1;
                    }
                    else
                    {
                        index = 0;
                    }
                }
                this.SetHighlighted(_hotItems[index], true);
                // Clearing the hovered element after a keyboard move drops any mouse hover state.
                XInputElement.UpdateHoveredElement(null);
            }
        }

        private void KeyDownNavigate()
        {
            if (_hotItems.Count > 0)
            {
                int index = 0;
                if (_lastItem != null)
                {
                    index = _hotItems.IndexOf(_lastItem);
                    // At the last item, Down wraps to the first. An item missing from the list
                    // also leads to the first.
                    if (index >= 0 && index < _hotItems.Count - 1)
                    {
                        index++;
                    }
                    else
                    {
                        index = 0;
                    }
                }
                this.SetHighlighted(_hotItems[index], true);
                XInputElement.UpdateHoveredElement(null);
            }
        }
        private void KeyPageUpNavigate()
        {
            // Page steps need MaxDropDownItems > 0. Example: 12 items, page 5, at index 3 gives
            // −2, which clamps to 0. From index 0 the highlight wraps to the last item.
            if (_hotItems.Count > 0 && _ownerMenu.MaxDropDownItems > 0)
            {
                int index = 0;
                if (_lastItem != null)
                {
                    index = _hotItems.IndexOf(_lastItem);
                    if (index > 0)
                    {
                        index -= _ownerMenu.MaxDropDownItems;
                        if (index < 0)
                        {
                            index = 0;
                        }
                    }
                    else if (index == 0)
                    {
                        index = _hotItems.Count - 1;
                    }
                    else
                    {
                        index = 0;
                    }
                }
                this.SetHighlighted(_hotItems[index], true);
                XInputElement.UpdateHoveredElement(null);
            }
        }

        private void KeyPageDownNavigate()
        {
            if (_hotItems.Count > 0 && _ownerMenu.MaxDropDownItems > 0)
            {
                int index = 0;
                if (_lastItem != null)
                {
                    // Page Down clamps without wrapping. Example: 12 items, page 5, at index 9
                    // gives 14, which clamps to 11.
                    index = _hotItems.IndexOf(_lastItem);
                    if (index < 0)
                    {
                        index = 0;
                    }
                    else
                    {
                        index += _ownerMenu.MaxDropDownItems;
                        if (index >= _hotItems.Count)
                        {
                            index = _hotItems.Count - 1;
                        }
                    }
                }
                this.SetHighlighted(_hotItems[index], true);
                XInputElement.UpdateHoveredElement(null);
            }
        }
        
        /// <summary>
        /// Does nothing when the list is empty, as do the other navigation methods.
        /// </summary>
        internal void FirstItem()
        {
            if (_hotItems.Count > 0)
            {
                this.SetHighlighted(_hotItems[0], true);
                XInputElement.UpdateHoveredElement(null);
            }
        }

        private void LastItem()
        {
            if (_hotItems.Count > 0)
            {
                this.SetHighlighted(_hotItems[_hotItems.Count - 1], true);
                XInputElement.UpdateHoveredElement(null);
            }
        }
    }
}
