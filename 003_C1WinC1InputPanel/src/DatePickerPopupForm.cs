/*
 * Shows the date picker's calendar in a popup that always takes keyboard focus. Its view gives up
 * mouse capture after a press on a day cell and sets its SmallChange to zero. Placement enlarges
 * the given size, then either centers the popup under the owner or aligns it to the owner's right
 * edge, clamps it to the screen, and opens it below the owner or above when there is no room. F4
 * or Alt+Up closes the popup.
 */
using System.Drawing;
using System.Windows.Forms;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
    internal class DatePickerPopupForm : BasePopupForm
    {
        class DatePickerPopupXView : XView
        {
            public DatePickerPopupXView()
            {
                // As soon as a Layout moves scroll thumb by a pixel fraction
                // (e.g. by 0.25 pt => 0.333 pixel), the annoying popup flickering
                // (move date highlight by HotChange up/down) stops.
                // But the scroll thumb moving isn't reduced/canceled enough.
                SmallChange = new Size(0, 0);
            }
            protected override void OnMouseDown(MouseEventArgs e)
            {
                if (!this.IsDisposed)
                {
                    base.OnMouseDown(e);
                    // A press on a day cell does not keep mouse capture. Any other element keeps
                    // whatever capture the base set.
                    if (CapturedElement is XInputCalendar.DayElement)
                        CapturedElement = null;
                }
            }
            protected override void OnMouseUp(MouseEventArgs e)
            {
                if (!this.IsDisposed)
                {
                    base.OnMouseUp(e);
                }
            }
        }

        public DatePickerPopupForm(XInputDatePicker ownerDatePicker)
            : base(ownerDatePicker)
        {
            Focusable = true;
            NoPostOnEnter = true;
            NoCancelOnEscape = true;

            if (ownerDatePicker.CustomStyle)
            {
                PlainBorders = true;
            }
        }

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
                return inputPanel.ThemeStyleSet.Theme.MenuPopupBackground;
            }
        }

        internal override XView CreateXView()
        {
            return new DatePickerPopupXView();
        }

        protected override void UpdatePopupLocation(
            ref int x, ref int y, ref int width, ref int height,
            Rectangle ownerBounds)
        {
            // Width and height each grow by 4 before any positioning, so every bound below uses
            // the enlarged size.
            width = width + 4;
            height = height + 4;

            Rectangle screenBounds =
                Screen.FromControl(GetHostControl()).Bounds;
            if (width >= ownerBounds.Width)
            {
                // A popup at least as wide as the owner is centered on it. Example: owner at X 100
                // with width 120 and popup width 200 gives x = 100 − (80 >> 1) = 60, so the popup
                // overhangs 40 px on each side.
                x = ownerBounds.X - ((width - ownerBounds.Width) >> 1);
            }
            else
            {
                // A popup narrower than the owner shares the owner's right edge.
                x = ownerBounds.Right - width;
            }
            // Clamps the right edge first and then the left, so the left screen edge wins when the
            // popup is wider than the screen.
            if (x + width > screenBounds.Right)
            {
                x = screenBounds.Right - width;
            }
            if (x < screenBounds.Left)
            {
                x = screenBounds.Left;
            }

            y = ownerBounds.Bottom;
            if (y + height > screenBounds.Bottom)
            {
                // If the popup does not fit below, it tries above the owner instead.
                y = ownerBounds.Top - height;
                if (y < screenBounds.Top)
                {
                    y = screenBounds.Bottom - height;	// visual inconsistency with XInputMenu
                }
            }
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);

            if (e.Handled == false)
            {
                // KeyData includes modifiers, so only a bare F4 matches the first test. The popup
                // closes only if the base left the key unhandled.
                if (e.KeyData == Keys.F4 ||
                    (e.Modifiers == Keys.Alt && e.KeyCode == Keys.Up))
                {
                    e.Handled = true;
                    ClosePopup();
                }
            }
        }
    }
}
