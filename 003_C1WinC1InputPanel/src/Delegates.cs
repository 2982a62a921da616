namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Handles the ContextMenuShowing event of a component.
	/// </summary>
	public delegate void ContextMenuShowingEventHandler(object sender, ContextMenuShowingEventArgs e);

	/// <summary>
	/// Handles the PrepareDateTimeFormat event of the date and time pickers.
	/// </summary>
	public delegate void PrepareDateTimeFormatEventHandler(object sender, PrepareDateTimeFormatEventArgs e);

	/// <summary>
	/// Handles the PrepareNumberFormat event of the numeric box.
	/// </summary>
	public delegate void PrepareNumberFormatEventHandler(object sender, PrepareNumberFormatEventArgs e);

	/// <summary>
	/// Handles the spin button clicks of the numeric box and time picker.
	/// </summary>
	public delegate void SpinButtonClickEventHandler(object sender, SpinButtonClickEventArgs e);

	/// <summary>
	/// Handles a click on a link shown in a tooltip.
	/// </summary>
	public delegate void ToolTipLinkClickedEventHandler(object sender, ToolTipLinkClickedEventArgs e);
}
