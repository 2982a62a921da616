/*
 * Supplies the date picker's popup content: one calendar element built for the owning picker.
 * GetElements returns an empty list, so the base pane's per-element styling and disposal do
 * nothing, and style calls go straight to the calendar.
 */
using C1.Framework;
using C1.Util.Localization;
using C1.Win.C1InputPanel.Localization;
using System.Windows.Forms;
using C1.Win.C1InputPanel;

// #174726
namespace C1.Win.C1InputPanel
{
	// Date Picker pane
	internal class XInputDatePickerPane : XInputDropDownPane
	{
		XInputCalendar _calendar;

		internal XInputDatePickerPane(XInputDatePicker ownerDatePicker)
			: base(ownerDatePicker)
		{
			_calendar = new XInputCalendar(ownerDatePicker);
			this.Children.Add(_calendar);
		}

		internal XInputCalendar Calendar
		{
			get { return _calendar; }
		}

		internal override ElementList GetElements()
		{
			return InputUtil.EmptyElementList;
		}

		internal override void ApplyStyleSet(XStyleSet xss)
		{
			_calendar.ApplyStyleSet(xss);
		}

		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			_calendar.ApplyTheme(tss);
		}
	}
}
