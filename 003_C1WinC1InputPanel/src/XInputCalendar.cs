/*
 * Drives the drop-down month calendar of a date picker as a 9-by-7 grid. Row 0 holds the year and
 * month paging buttons around a caption, row 1 the weekday names, rows 2 to 7 the 42 day cells,
 * and row 8 a today button. UpdateCalendar fills the caption, weekday names and day dates from
 * currMonth. ApplyStyleSet or ApplyTheme then styles each cell by comparing its date with
 * currMonth, today and the picker's editable value, so styling has to follow an update. Arrow,
 * page and Home keys and day clicks change the picker's value, while the wheel and header buttons
 * page only the shown month.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using C1.Framework;

namespace C1.Win.C1InputPanel {
    /// <summary>
    /// Rows 0 and 8 each span all seven columns, and rows 2 to 7 each host a RowPanel wrapping one
    /// DayElement. The casts in the update and style methods rely on this layout.
    /// </summary>
    internal class XInputCalendar : GridPanel {
        internal XInputCalendar(XInputDatePicker datePicker)
            : base(9, 7) {
            // The picker is read for its EditableValue, DateFormat, Format, ShowToday and
            // PopupForm by the update, style and paging code.
            dtPck = datePicker;

            UniformColumnWidths = true;
            ShowFocusRectangle = false;
            HitTestable = true;
            Focusable = true;

            hdrPanel = new DockPanel();
            prevMonth = new ChangeMonthButton(this, -1);
            nextMonth = new ChangeMonthButton(this, +1);
            prevYear = new ChangeYearButton(this, -1);
            nextYear = new ChangeYearButton(this, +1);
            mtCaption = new MonthCaptionElement(this);
            todayPanel = new RowPanel();
            todayDemo = new TodayDemoButton(this);

            // header panel child elements are added in this way to make
            // sure the elements at the left/right take less width than 
            // the one at the center when the text is long
            hdrPanel.AddChild(prevYear, DockStyle.Left);
            hdrPanel.AddChild(nextYear, DockStyle.Right);
            hdrPanel.AddChild(prevMonth, DockStyle.Left);
            hdrPanel.AddChild(nextMonth, DockStyle.Right);
            hdrPanel.AddChild(mtCaption, DockStyle.Fill);
            todayPanel.Children.Add(todayDemo);

            prevMonth.ToolTipText = Win.C1InputPanel.Localization.Strings.Misc.PreviousMonth;
            nextMonth.ToolTipText = Win.C1InputPanel.Localization.Strings.Misc.NextMonth;
            prevYear.ToolTipText = Win.C1InputPanel.Localization.Strings.Misc.PreviousYear;
            nextYear.ToolTipText = Win.C1InputPanel.Localization.Strings.Misc.NextYear;

            this[0, 0].Element = hdrPanel;
            this[0, 0].ColSpan = 7;
            for (int c = 0; c < 7; c++)
                this[1, c].Element = new TextElement();
            // Each day is wrapped in its own RowPanel so the host can carry the DayCell or
            // DayCellFocused background while the inner DayElement carries the text style.
            for (int r = 2; r < 8; r++) {
                for (int c = 0; c < 7; c++) {
                    RowPanel child = new RowPanel();
                    child.Children.Add(new DayElement(this));
                    this[r, c].Element = child;
                }
            }
            this[8, 0].Element = todayPanel;
            this[8, 0].ColSpan = 7;
        }

        /// <summary>
        /// When the value is null or another date, today is assigned to it. When it already equals
        /// today, assigning would not change it, so the shown month is reset from the value and the
        /// popup theme reapplied here instead. This brings the grid back to today after paging
        /// away.
        /// </summary>
        internal void SetToday() {
            DateTime od = DateTime.Now.Date;
            if (dtPck.ValueIsNull || dtPck.EditableValue != od) {
                dtPck.EditableValue = od;
            } else {
                UpdateCalendar(true);
                dtPck.PopupForm.ApplyTheme();
            }
        }

        /// <summary>
        /// Refills the caption and the 42 day cells for the month of currMonth. Pass true to first
        /// reload currMonth from the picker's value, or false after paging, when currMonth has
        /// already been moved and must be kept. Styles are not touched here.
        /// </summary>
        internal void UpdateCalendar(bool updateCurrentMonth) {
            if (updateCurrentMonth) {
                currMonth = dtPck.EditableValue;
                // Values in year 1 or 9999 are replaced by today, which keeps the walk back to the
                // first weekday and the 42 days forward inside DateTime's range.
                if (currMonth.Year < 2 || currMonth.Year > 9998)
                    currMonth = DateTime.Now.Date;
            }

            mtCaption.UpdateCaption();

            DateTime n = currMonth;
            DateTimeFormatInfo d = dtPck.DateFormat;

            // Starts from the first of the month and steps back to the culture's first day of
            // week, at most six steps. Example: if the 1st is a Wednesday and FirstDayOfWeek is
            // Sunday, n moves back three days, so the grid opens on the previous month's last
            // Sunday.
            n = new DateTime(n.Year, n.Month, 1);
            DayOfWeek fd = d.FirstDayOfWeek;
            while (n.DayOfWeek != fd)
                n = n.AddDays(-1);
            // Both loops start from this date. The weekday names follow it so each header column
            // matches the days below, and the 42 cells run on from it, covering the trailing days
            // of the previous month and the leading days of the next.
            DateTime firstDayOfCalendar = n;

            // update day headers
            for (int c = 0; c < 7; c++) {
                ((TextElement)this[1, c].Element).Text = d.GetShortestDayName(n.DayOfWeek);
                n = n.AddDays(1);
            }

            // update days
            n = firstDayOfCalendar;
            for (int r = 2; r < 8; r++) {
                for (int c = 0; c < 7; c++) {
                    RowPanel child = (RowPanel)this[r, c].Element;
                    ((DayElement)child.Children[0]).Day = n;
                    n = n.AddDays(1);
                }
            }
        }

        #region Style/Theme Tasks
        /// <summary>
        /// Fills dynamic styles by name from the current InputStyle's colors and brushes. It
        /// returns true for the names handled here and false for any other. Example: DayToday sets
        /// a one-pixel border, then jumps to Day for the calendar text color.
        /// </summary>
        protected override bool UpdateStyle(DynamicStyle ds, Element te) {
            InputStyle ins = ((XStyleSet)ds.Owner).InputStyle;
            switch (ds.Name) {
                case "Day":
                    ds.ForeColor = ins.ColorSet[StyleColor.CalendarText];
                    return true;
                case "DayToday":
                    ds.Border = new Thickness(1);
                    ds.BorderBrush = ins.ColorSet.GetBrush(StyleColor.DayTodayBorder);
                    goto case "Day";
                case "DayTrail":
                    ds.ForeColor = ins.ColorSet[StyleColor.CalendarTextInactive];
                    return true;
                case "DayCell":
                    // A day cell takes the pressed brush when its inner DayElement is pressed, or
                    // else the hot brush when the host is hovered. Otherwise the background is
                    // left as it is.
                    if (te.Children[0].IsPressed) {
                        ds.BackBrushProvider = ins.BrushSet.GetBrushProvider(StyleBrush.CalendarPressedDay);
                    } else if (te.IsHot) {
                        ds.BackBrushProvider = ins.BrushSet.GetBrushProvider(StyleBrush.CalendarHotDay);
                    }
                    return true;
                // The focused cell, which holds the picker's value, shows the toggled brush when
                // idle, and a hot border plus the hot brush when hovered.
                case "DayCellFocused":
                    if (te.Children[0].IsPressed) {
                        ds.BackBrushProvider = ins.BrushSet.GetBrushProvider(StyleBrush.CalendarPressedDay);
                    } else if (te.IsHot) {
                        ds.Border = new Thickness(1);
                        ds.BorderBrush = ins.ColorSet.GetBrush(StyleColor.CalendarHotToggledBorder);
                        ds.BackBrushProvider = ins.BrushSet.GetBrushProvider(StyleBrush.CalendarHotDay);
                    } else {
                        ds.BackBrushProvider = ins.BrushSet.GetBrushProvider(StyleBrush.CalendarToggledDay);
                    }
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Assigns styles from an XStyleSet, using the same per-cell rules as ApplyTheme. It reads
        /// each DayElement's Day and currMonth, so the marks are right only after UpdateCalendar
        /// has run for the shown month.
        /// </summary>
        internal void ApplyStyleSet(XStyleSet xss) {
            Style = xss[XCalendarStyles.PaneGrid];
            hdrPanel.Style = xss[XCalendarStyles.Header];
            mtCaption.Style = xss[XCalendarStyles.HeaderText];
            this.prevMonth.ApplyStyleSet(xss);
            this.nextMonth.ApplyStyleSet(xss);
            this.prevYear.ApplyStyleSet(xss);
            this.nextYear.ApplyStyleSet(xss);

            for (int c = 0; c < 7; c++) {
                this[1, c].Element.Style = xss[XCalendarStyles.DayHeader];
                Columns[c].AutoWidth = true;
            }

            DateTime cv = dtPck.EditableValue;
            DateTime td = DateTime.Now.Date;
            for (int r = 2; r < 8; r++) {
                for (int c = 0; c < 7; c++) {
                    RowPanel dayHost = (RowPanel)this[r, c].Element;
                    DayElement day = (DayElement)dayHost.Children[0];
                    DateTime d = day.Day;

                    // Comparing only the month number is enough: the 42 cells span at most three
                    // consecutive months, so no cell from another month shares currMonth's month
                    // number. The today mark appears only when ShowToday is set, and trailing days
                    // never get it.
                    if (d.Month != currMonth.Month) {
                        day.Style = xss[XCalendarStyles.DayTrail];
                    } else if (d == td && dtPck.ShowToday) {
                        day.Style = xss[XCalendarStyles.DayToday];
                    } else {
                        day.Style = xss[XCalendarStyles.Day];
                    }

                    // The host whose date equals the picker's value gets the focused style. At
                    // most one cell matches, and none does when the value lies outside the shown
                    // six weeks.
                    if (d == cv) {
                        dayHost.Style = xss[XCalendarStyles.DayCellFocused];
                    } else {
                        dayHost.Style = xss[XCalendarStyles.DayCell];
                    }
                }
            }

            // With ShowToday off, the bottom row is hidden and the today button is not restyled.
            if (dtPck.ShowToday) {
                todayPanel.Visible = true;
                todayPanel.Style = xss[XCalendarStyles.BottomCell];
                todayDemo.ApplyStyleSet(xss);
            } else {
                todayPanel.Visible = false;
            }
        }

        /// <summary>
        /// Theme-based counterpart of ApplyStyleSet, with the same cell rules. Unlike it, this
        /// method takes the grid's font from the owning input panel when there is one.
        /// </summary>
        internal void ApplyTheme(InputTheme.StyleSet tss) {
            // clone the PaneGrid style because the style's font shouldn't be sharable
            Style = tss[CalendarStyles.PaneGrid].Clone();

            C1InputPanel ip = tss.InputPanel;
            if (ip != null) {
                Style.Font = ip.Font;
            }

            hdrPanel.Style = tss[CalendarStyles.Header];
            mtCaption.Style = tss[CalendarStyles.MonthCaption];
            this.prevMonth.ApplyTheme(tss);
            this.nextMonth.ApplyTheme(tss);
            this.prevYear.ApplyTheme(tss);
            this.nextYear.ApplyTheme(tss);

            for (int c = 0; c < 7; c++) {
                this[1, c].Element.Style = tss[CalendarStyles.DayHeader];
                Columns[c].AutoWidth = true;
            }

            DateTime cv = dtPck.EditableValue;
            DateTime td = DateTime.Now.Date;

            for (int r = 2; r < 8; r++) {
                for (int c = 0; c < 7; c++) {
                    RowPanel dayHost = (RowPanel)this[r, c].Element;
                    DayElement day = (DayElement)dayHost.Children[0];
                    DateTime d = day.Day;

                    if (d.Month != currMonth.Month) {
                        day.Style = tss[CalendarStyles.DayTrail];
                    } else if (d == td && dtPck.ShowToday) {
                        day.Style = tss[CalendarStyles.DayToday];
                    } else {
                        day.Style = tss[CalendarStyles.Day];
                    }

                    if (d == cv) {
                        dayHost.Style = tss[CalendarStyles.DayCellFocused];
                    } else {
                        dayHost.Style = tss[CalendarStyles.DayCell];
                    }
                }
            }

            if (dtPck.ShowToday) {
                todayPanel.Visible = true;
                todayPanel.Style = tss[CalendarStyles.BottomCell];
                todayDemo.ApplyTheme(tss);
            } else {
                todayPanel.Visible = false;
            }
        }
        #endregion

        #region Event Handling
        /// <summary>
        /// Arrow, page and Home keys move the picker's value itself, not only the shown month. Up
        /// and Down step a week, PageUp and PageDown a month, and with Ctrl a year. Left and Right
        /// swap direction when RightToLeft is set. Unlisted keys return early and leave e.Handled
        /// false.
        /// </summary>
        public override void OnKeyDown(KeyEventArgs e) {
            Keys k = e.KeyData;
            switch (k) {
                case Keys.Return: dtPck.CalendarCommitChanges(); break;
                case Keys.Escape: dtPck.CalendarCancelChanges(); break;
                case Keys.Left: ChangeDate(RightToLeft ? 1 : -1); break;
                case Keys.Right: ChangeDate(RightToLeft ? -1 : +1); break;
                case Keys.Up: ChangeDate(-7); break;
                case Keys.Down: ChangeDate(+7); break;
                case Keys.PageUp: PageMonth(-1); break;
                case Keys.PageDown: PageMonth(+1); break;
                case Keys.Home: SetToday(); break;
                case Keys.Control | Keys.PageUp: PageYear(-1); break;
                case Keys.Control | Keys.PageDown: PageYear(+1); break;
                default: return;
            }
            e.Handled = true;
        }

        /// <summary>
        /// Pages only the shown month, not the value: no modifier pages by a month and Ctrl by a
        /// year. A negative delta moves forward. Other modifier combinations do nothing, and true
        /// is returned in every case.
        /// </summary>
        public override bool OnMouseWheel(MouseEventArgs e) {
            Keys m = Control.ModifierKeys;
            if (m == 0) {
                PageMonth(e.Delta < 0 ? 1 : -1, false);
            } else if (m == Keys.Control) {
                PageMonth(e.Delta < 0 ? 1 : -1, true);
            }
            return true;
        }
        #endregion

        #region Elements & Fields
        // button to page the shown month backward or forward.
        // the arrow is a separate child element so that it can be
        // styled on its own.
        private class ChangeMonthButton : RepeatButtonElement {
            /// <summary>
            /// increment is -1 or +1. Its sign picks the previous or next glyph and style, and it
            /// is the month count passed on click.
            /// </summary>
            public ChangeMonthButton(XInputCalendar owner, int increment) {
                this.owner = owner;
                this.increment = increment;
                arrow = new Element();
                Children.Add(arrow);
            }

            /// <summary>
            /// Colors the arrow glyph by the button's own state, checking pressed before hot, and
            /// passes the style's RightToLeft to GetColored along with the glyph.
            /// </summary>
            protected override bool UpdateStyle(DynamicStyle ds, Element te) {
                InputStyle ins = ((XStyleSet)ds.Owner).InputStyle;
                switch (ds.Name) {
                    case "PrevNextArrow":
                        StyleColor c;
                        if (IsPressed) {
                            c = StyleColor.CalendarArrowGlyphPressed;
                        } else if (IsHot) {
                            c = StyleColor.CalendarArrowGlyphHot;
                        } else {
                            c = StyleColor.CalendarArrowGlyph;
                        }
                        ds.BackImage = ins.GlyphSet.GetColored(
                            increment < 0 ? StyleGlyph.PrevMonthArrow : StyleGlyph.NextMonthArrow,
                            ins.ColorSet[c], ds.RightToLeft);
                        return true;
                }
                return false;
            }

            /// <summary>
            /// The button size is the zoomed glyph size inflated by the button style, while the
            /// arrow child gets the bare zoomed glyph size.
            /// </summary>
            internal void ApplyStyleSet(XStyleSet xss) {
                InputStyle ins = xss.InputStyle;
                Size glyphSize;
                if (increment < 0) {
                    Style = xss[XCalendarStyles.PrevButton];
                    glyphSize = ins.GlyphSet.GetSize(StyleGlyph.PrevMonthArrow);
                } else {
                    Style = xss[XCalendarStyles.NextButton];
                    glyphSize = ins.GlyphSet.GetSize(StyleGlyph.NextMonthArrow);
                }
                glyphSize = xss.ZoomSize(glyphSize);
                Size = Style.Inflate(glyphSize);

                arrow.Style = xss[XCalendarStyles.PrevNextArrow];
                arrow.Size = glyphSize;
            }

            /// <summary>
            /// Under a theme the button gets a fixed 16 by 13 size scaled by zoom. The arrow is
            /// sized from its style's back image, so that style needs an image.
            /// </summary>
            internal void ApplyTheme(InputTheme.StyleSet tss) {
                Style = tss[CoreStyles.ImageCell];
                Size = tss.ZoomSize(16, 13);
                if (increment < 0) {
                    arrow.Style = tss[CalendarStyles.PrevMonth];
                } else {
                    arrow.Style = tss[CalendarStyles.NextMonth];
                }
                arrow.Size = tss.ZoomSize(arrow.Style.BackImage.Size);
            }

            /// <summary>
            /// Pages the shown month only; the picker's value is left unchanged.
            /// </summary>
            protected override void OnClick() {
                owner.PageMonth(increment, false);
            }

            /// <summary>
            /// Copies the hot state to the arrow only when it actually changed, so the arrow's
            /// PrevNextArrow style follows hovering anywhere over the button.
            /// </summary>
            protected override void OnStateChanged(Element.ElementFlags oldFlags) {
                if (IsHot != ((oldFlags & Element.ElementFlags.Hot) == Element.ElementFlags.Hot)) {
                    arrow.IsHot = IsHot;
                }
            }

            private XInputCalendar owner;
            private Element arrow;
            private int increment;
        }

        // button to page the shown month by a year backward or forward.
        // the arrow is a separate child element so that it can be
        // styled on its own.
        private class ChangeYearButton : RepeatButtonElement {
            /// <summary>
            /// Same shape as ChangeMonthButton, but it uses the year glyphs and pages the shown
            /// month by increment years.
            /// </summary>
            public ChangeYearButton(XInputCalendar owner, int increment) {
                this.owner = owner;
                this.increment = increment;
                arrow = new Element();
                Children.Add(arrow);
            }

            protected override bool UpdateStyle(DynamicStyle ds, Element te) {
                InputStyle ins = ((XStyleSet)ds.Owner).InputStyle;
                switch (ds.Name) {
                    case "PrevNextArrow":
                        StyleColor c;
                        if (IsPressed) {
                            c = StyleColor.CalendarArrowGlyphPressed;
                        } else if (IsHot) {
                            c = StyleColor.CalendarArrowGlyphHot;
                        } else {
                            c = StyleColor.CalendarArrowGlyph;
                        }
                        ds.BackImage = ins.GlyphSet.GetColored(
                            increment < 0 ? StyleGlyph.PrevYearArrow : StyleGlyph.NextYearArrow,
                            ins.ColorSet[c], ds.RightToLeft);
                        return true;
                }
                return false;
            }

            internal void ApplyStyleSet(XStyleSet xss) {
                InputStyle ins = xss.InputStyle;
                Size glyphSize;
                if (increment < 0) {
                    Style = xss[XCalendarStyles.PrevButton];
                    glyphSize = ins.GlyphSet.GetSize(StyleGlyph.PrevYearArrow);
                } else {
                    Style = xss[XCalendarStyles.NextButton];
                    glyphSize = ins.GlyphSet.GetSize(StyleGlyph.NextYearArrow);
                }
                glyphSize = xss.ZoomSize(glyphSize);
                Size = Style.Inflate(glyphSize);

                arrow.Style = xss[XCalendarStyles.PrevNextArrow];
                arrow.Size = glyphSize;
            }

            /// <summary>
            /// Under a theme this button is a fixed 19 by 13 scaled by zoom, wider than the month
            /// button's 16 by 13.
            /// </summary>
            internal void ApplyTheme(InputTheme.StyleSet tss) {
                Style = tss[CoreStyles.ImageCell];
                Size = tss.ZoomSize(19, 13);
                if (increment < 0) {
                    arrow.Style = tss[CalendarStyles.PrevYear];
                } else {
                    arrow.Style = tss[CalendarStyles.NextYear];
                }
                arrow.Size = tss.ZoomSize(arrow.Style.BackImage.Size);
            }

            /// <summary>
            /// The true flag makes PageMonth move currMonth by years; the value stays put.
            /// </summary>
            protected override void OnClick() {
                owner.PageMonth(increment, true);
            }

            protected override void OnStateChanged(Element.ElementFlags oldFlags) {
                if (IsHot != ((oldFlags & Element.ElementFlags.Hot) == Element.ElementFlags.Hot)) {
                    arrow.IsHot = IsHot;
                }
            }

            private XInputCalendar owner;
            private Element arrow;
            private int increment;
        }

        // element to show the header text. after every page operation,
        // the text will be updated.
        private class MonthCaptionElement : TextElement {
            public MonthCaptionElement(XInputCalendar owner) {
                this.owner = owner;
            }

            /// <summary>
            /// The standard "Y" pattern gives the year-month form. It is taken from the picker's
            /// DateFormat, so the caption follows the same culture as the day names.
            /// </summary>
            internal void UpdateCaption() {
                this.Text = owner.CurrentMonth.ToString("Y", owner.DatePicker.DateFormat);
            }

            private XInputCalendar owner;
        }

        /// <summary>
        /// Value holds only the day-of-month number shown in the cell, while Day keeps the full
        /// date used for styling and selection.
        /// </summary>
        internal class DayElement : ValueElement {
            public DayElement(XInputCalendar calendar) {
                this.calendar = calendar;
                HitTestable = true;
                Focusable = false;
            }

            public DateTime Day {
                get { return day; }
                set {
                    this.Value = value.Day;
                    day = value;
                }
            }

            public override void OnMouseUp(MouseEventArgs e) {
                if (e.Button == MouseButtons.Left) {
                    IsPressed = false;
                    DateTime d = Day;
                    // && binds before ||, so a click commits when the year is from 3 to 9997, or
                    // in any year when the cell belongs to the shown month. Example: in year 9998
                    // a trailing day of the next month is ignored, while a day of the shown month
                    // still commits.
                    if (d.Year > 2 && d.Year < 9998 || d.Month == calendar.currMonth.Month) {
                        XInputDatePicker dtPck = calendar.DatePicker;
                        // The value is set before the commit so the commit sees the clicked date.
                        dtPck.EditableValue = d;
                        dtPck.CalendarCommitChanges();
                    }
                }
            }

            private XInputCalendar calendar;
            private DateTime day;
        }

        // shows today's date, formatted with the date picker's format.
        // a day element and a text element are added to make the
        // style tasks easier.
        private class TodayDemoButton : ButtonElement {
            /// <summary>
            /// The sample day box comes before the text, so the today mark sits beside the date
            /// label.
            /// </summary>
            public TodayDemoButton(XInputCalendar owner) {
                this.owner = owner;
                demoDay = new RowPanel();
                demoText = new TextElement();
                Children.Add(demoDay);
                Children.Add(demoText);
            }

            /// <summary>
            /// Only DayToday is handled here, giving the border alone, without the Day text color
            /// the calendar grid adds.
            /// </summary>
            protected override bool UpdateStyle(DynamicStyle ds, Element te) {
                StyleColorSet css = ((XStyleSet)ds.Owner).InputStyle.ColorSet;
                switch (ds.Name) {
                    case "DayToday":
                        ds.Border = new Thickness(1);
                        ds.BorderBrush = css.GetBrush(StyleColor.DayTodayBorder);
                        return true;
                }
                return false;
            }

            /// <summary>
            /// The demo day box is a fixed 24 by 15 scaled by zoom. An empty Format falls back to
            /// the short date pattern; otherwise today is formatted with that pattern and placed
            /// into the localized TodayX text.
            /// </summary>
            internal void ApplyStyleSet(XStyleSet xss) {
                Style = xss[XCalendarStyles.TodayDemo];
                demoDay.Style = xss[XCalendarStyles.DayToday];
                demoDay.Size = xss.ZoomSize(24, 15);
                demoText.Style = xss[XCalendarStyles.TodayDemoText];

                string df = owner.DatePicker.Format;
                DateTime d = DateTime.Now.Date;
                df = (df.Length == 0) ? d.ToShortDateString() : d.ToString(df);
                demoText.Text = string.Format(Win.C1InputPanel.Localization.Strings.Misc.TodayX, df);
            }

            internal void ApplyTheme(InputTheme.StyleSet tss) {
                Style = tss[CalendarStyles.TodayDemo];
                demoDay.Style = tss[CalendarStyles.DayToday];
                demoDay.Size = tss.ZoomSize(24, 15);
                // Office-style themes put the label in the inner text style, and others in the
                // outer one.
                if (tss.Theme.IsOfficeStyle) {
                    demoText.Style = tss[CoreStyles.InnerText];
                } else {
                    demoText.Style = tss[CoreStyles.OuterText];
                }

                string df = owner.DatePicker.Format;
                DateTime d = DateTime.Now.Date;
                df = (df.Length == 0) ? d.ToShortDateString() : d.ToString(df);
                demoText.Text = string.Format(Win.C1InputPanel.Localization.Strings.Misc.TodayX, df);
            }

            protected override void OnClick() {
                owner.SetToday();
            }

            private XInputCalendar owner;
            private RowPanel demoDay;
            private TextElement demoText;
        }
        #endregion

        #region Misc.
        private DateTime CurrentMonth {
            get { return currMonth; }
            set { currMonth = value; }
        }

        // i: 1 or -1
        // isYear: true ==> i means year
        //         false==> i means month
        private void PageMonth(int i, bool isYear) {
            // Moves currMonth, the shown month, by i months or years and redraws, leaving the
            // picker's value unchanged. The range check uses currMonth rather than the value. The
            // popup theme is reapplied because the day styles depend on currMonth.
            if (CanChangeDate(currMonth, i)) {
                currMonth = isYear ? currMonth.AddYears(i) : currMonth.AddMonths(i);
                UpdateCalendar(false);
                dtPck.PopupForm.ApplyTheme();
            }
        }

        // i: 1 or -1
        private void PageYear(int i) {
            // AddYears keeps the day where it can. From February 29, one year on gives February
            // 28.
            DateTime d = dtPck.EditableValue;
            if (CanChangeDate(d, i)) {
                dtPck.EditableValue = d.AddYears(i);
            }
        }

        // i: 1 or -1
        private void PageMonth(int i) {
            // AddMonths clamps to the target month's length. From the 31st, moving into a 30-day
            // month gives the 30th.
            DateTime d = dtPck.EditableValue;
            if (CanChangeDate(d, i)) {
                dtPck.EditableValue = d.AddMonths(i);
            }
        }

        // i: -7, -1, 1, 7
        private void ChangeDate(int i) {
            // Left and Right pass ±1 and Up and Down pass ±7, so the value moves by days or weeks
            // and can cross into a month outside the grid.
            DateTime d = dtPck.EditableValue;
            if (CanChangeDate(d, i)) {
                dtPck.EditableValue = d.AddDays(i);
            }
        }

        // i: -7, -1, 1, 7
        private static bool CanChangeDate(DateTime date, int i) {
            // Only the year is checked, whatever i is. Year 2 with i of -1 fails even for a late
            // date, year 9998 with +7 fails, and i of zero always passes.
            int y = date.Year;
            bool ok = true;
            if (i < 0) {
                ok = y > 2;
            } else if (i > 0) {
                ok = y < 9998;
            }
            return ok;
        }

        private XInputDatePicker DatePicker {
            get { return dtPck; }
        }

        private XInputDatePicker dtPck;
        // header panel is a DockPanel which holds prev/next arrow elements
        // and the caption element
        private DockPanel hdrPanel;
        private MonthCaptionElement mtCaption;
        private ChangeMonthButton prevMonth, nextMonth;
        private ChangeYearButton prevYear, nextYear;
        private RowPanel todayPanel;
        private TodayDemoButton todayDemo;
        /// <summary>
        /// Only its year and month pick the grid. The day part may be any day, because
        /// UpdateCalendar rebuilds from the first of the month.
        /// </summary>
        private DateTime currMonth;
        #endregion
    }
}
