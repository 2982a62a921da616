using System;
using System.ComponentModel;
using System.Xml;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;

namespace C1.Win.C1InputPanel
{ 
	/// <summary>
	/// Provides data for the ContextMenuShowing panel event.
	/// </summary>
	public class ContextMenuShowingEventArgs : EventArgs
	{
		private Point		location;
		private	bool		handled = false;

		/// <summary>Creates a new instance of the ContextMenuShowingEventArgs class.</summary>
		/// <param name="x">Horizontal position of the mouse cursor.</param>
		/// <param name="y">Vertical position of the mouse cursor.</param>
		public ContextMenuShowingEventArgs(int x, int y)
		{
			this.location = new Point(x, y);
		}

		/// <summary>Gets the position of the mouse cursor.</summary>
		public Point Location
		{
			// Point is a value type, so callers get a copy and cannot change the stored location.
			get {	return this.location;	}
		}
		
		/// <summary>Gets the horizontal position of the mouse cursor.</summary>
		public int X
		{
			get {	return this.location.X;	}
		}
		
		/// <summary>Gets the vertical position of the mouse cursor.</summary>
		public int Y
		{
			get {	return this.location.Y;	}
		}

		/// <summary>Gets or sets the value indicating whether the event was handled.</summary>
		public bool Handled
		{
			get {	return this.handled;	}
			set {	this.handled = value;	}
		}
	}

	/// <summary>
	/// Provides data for the ControlHostFromXmlNode panel event.
	/// </summary>
	public class ControlHostFromXmlNodeEventArgs : EventArgs
	{
		private XmlNode		nodeValue;
		private InputControlHost controlHostValue;

		/// <summary>Creates a new instance of the ControlHostFromXmlNodeEventArgs class.</summary>
		/// <param name="node">Serialized XmlNode used in <see cref="C1InputPanel.ControlHostFromXmlNode"/> event.</param>
		public ControlHostFromXmlNodeEventArgs(XmlNode node)
		{
			this.nodeValue = node;
		}

		/// <summary>Name of the deserialized XmlNode.</summary>
		public string NodeName
		{
			get {	return this.nodeValue.Name;	}
		}

		/// <summary>Deserialized XmlNode.</summary>
		public XmlNode XmlNode
		{
			get {	return this.nodeValue;	}
		}

		/// <summary>Control host to be used for the deserialized element.</summary>
		public InputControlHost ControlHost
		{
			get {	return this.controlHostValue;	}
			set {	this.controlHostValue = value;	}
		}
	}

	/// <summary>
	/// Provides data for the InputNavigatorClick panel event.
	/// </summary>
	public class InputNavigatorClickEventArgs : EventArgs
	{
		private InputNavigatorButton buttonValue;
		private bool handledValue = false;

		/// <summary>Creates a new instance of the InputNavigatorClickEventArgs class.</summary>
		public InputNavigatorClickEventArgs(InputNavigatorButton button)
		{
			this.buttonValue = button;
		}

		/// <summary>Gets the InputNavigatorButton that was clicked.</summary>
		public InputNavigatorButton Button
		{
			get {	return this.buttonValue;	}
		}

		/// <summary>Gets or sets the value indicating whether the click was handled.</summary>
		public bool Handled
		{
			get {	return this.handledValue;	}
			set {	this.handledValue = value;	}
		}
	}

	/// <summary>
	/// Provides data for the InputNavigatorEditing panel event.
	/// </summary>
	public class InputNavigatorEditingEventArgs : EventArgs
	{
		private int rowIndexValue;

		/// <summary>Creates a new instance of the InputNavigatorEditingEventArgs class.</summary>
		public InputNavigatorEditingEventArgs(int rowIndex)
		{
			this.rowIndexValue = rowIndex;
		}

		/// <summary>Gets the row index, where the editing occured.</summary>
		public int RowIndex
		{
			get {	return this.rowIndexValue;	}
		}
	}

	/// <summary>
	/// Provides data for the InputNavigatorError panel event.
	/// </summary>
	public class InputNavigatorErrorEventArgs : EventArgs
	{
		private InputNavigatorButton buttonValue;
		private Exception exceptionValue;
		private bool handledValue = false;

		/// <summary>Creates a new instance of the InputNavigatorErrorEventArgs class.</summary>
		public InputNavigatorErrorEventArgs(InputNavigatorButton button, Exception exception)
		{
			this.buttonValue = button;
			this.exceptionValue = exception;
		}

		/// <summary>Gets the InputNavigatorButton, which occurred an error.</summary>
		public InputNavigatorButton Button
		{
			get {	return this.buttonValue;	}
		}

		/// <summary>
		/// Gets the exception that was thrown.
		/// </summary>
		public Exception Exception
		{
			get {	return this.exceptionValue;	}
		}

		/// <summary>Gets or sets the value indicating whether the error was handled.</summary>
		public bool Handled
		{
			get {	return this.handledValue;	}
			set {	this.handledValue = value;	}
		}
	}

	/// <summary>
	/// Provides data for the ItemDeserialized panel event.
	/// </summary>
	public class ItemDeserializedEventArgs: EventArgs 
	{
		private InputComponent component;

		/// <summary>Creates a new instance of the ItemDeserializedEventArgs class.</summary>
		/// <param name="component">The component that has been deserialized.</param>
		public ItemDeserializedEventArgs(InputComponent component)
		{
			this.component = component;
		}
		
		/// <summary>The component that has been deserialized.</summary>
		public InputComponent Component
		{
			get {	return this.component;	}
			set {	this.component = value;	}
		}
	}

	/// <summary>
	/// Provides data for the LinkClicked panel event.
	/// </summary>
	public class LinkClickedEventArgs: EventArgs 
	{
		private MouseButtons buttonValue;
		private string linkText;
		private string targetText;
		private int xValue;
		private int yValue;

		/// <summary>
		/// Initializes a new instance of the LinkClickedEventArgs class using the specified location and HRef values.
		/// </summary>
		/// <param name="button">One of the <see cref="T:System.Windows.Forms.MouseButtons"/> values.</param>
		/// <param name="location">A Point that represents the location where the mouse is clicked.</param>
		/// <param name="hRef">A string that represents the URL of the link.</param>
		/// <param name="target">A string that represents the target attribute for the link.</param>
		public LinkClickedEventArgs(MouseButtons button, Point location, string hRef, string target)
		{
			this.buttonValue = button;
			this.linkText = hRef;
			this.targetText = target;
			this.xValue = location.X;
			this.yValue = location.Y;
		}

		/// <summary>Gets which mouse button was pressed.</summary>
		public MouseButtons Button
		{
			get {	return this.buttonValue;	}
		}

		/// <summary>Gets a point that represents the location where the mouse is clicked.</summary>
		public Point Location
		{
			get {	return new Point(this.xValue, this.yValue);	}
		}

		/// <summary>Gets the horizontal coordinate where the mouse is clicked.</summary>
		public int X
		{
			get {	return this.xValue;	}
		}

		/// <summary>Gets the vertical coordinate where the mouse is clicked.</summary>
		public int Y
		{
			get {	return this.yValue;	}
		}

		/// <summary>Gets the URL of the link.</summary>
		public string HRef
		{
			get {	return this.linkText;	}
		}

		/// <summary>Gets the target attribute for the link.</summary>
		public string Target
		{
			get {	return this.targetText;	}
		}
	}

	/// <summary>
	/// Provides data for the PrepareDateTimeFormat panel event.
	/// </summary>
	public class PrepareDateTimeFormatEventArgs : EventArgs
	{
		private DateTimeFormatInfo dateTimeInfo;

		internal PrepareDateTimeFormatEventArgs(DateTimeFormatInfo dfi)
		{
			this.dateTimeInfo = dfi;
		}

		/// <summary>Date and time formatting information for the current culture.</summary>
		/// <remarks>
		/// <para>Changing of the DateTimeFormat members will affect only the current DataPicker value.</para>
		/// <para>In order to make changes permanent, clone the CultureInfo.DateTimeFormat object and establish it as the CultureInfo.DateTimeFormat value.</para>
		/// </remarks>
		public DateTimeFormatInfo DateTimeFormat
		{
			get {	return this.dateTimeInfo; }
		}
	}

	/// <summary>
	/// Provides data for the PrepareNumberFormat panel event.
	/// </summary>
	public class PrepareNumberFormatEventArgs : EventArgs
	{
		private NumberFormatInfo numberInfo;

		internal PrepareNumberFormatEventArgs(NumberFormatInfo nfi)
		{
			this.numberInfo = nfi;
		}

		/// <summary>Number formatting information for the current culture.</summary>
		/// <remarks>
		/// <para>Changing of the NumberFormat members will affect only the current NumericBox value.</para>
		/// <para>In order to make changes permanent, clone the CultureInfo.NumberFormat object and establish it as the CultureInfo.NumberFormat value.</para>
		/// </remarks>
		public NumberFormatInfo NumberFormat
		{
			get {	return this.numberInfo; }
		}
	}

	/// <summary>
	/// Provides data for the SpinButtonClick panel event.
	/// </summary>
	public class SpinButtonClickEventArgs : EventArgs
	{
		private int deltaValue;
		private bool handledValue = false;

		/// <summary>Creates a new instance of the SpinButtonClickEventArgs class.</summary>
		public SpinButtonClickEventArgs(int delta)
		{
			this.deltaValue = delta;
		}

		/// <summary>
		/// Gets the value difference in units.
		/// </summary>
		public int Delta
		{
			get {	return this.deltaValue;	}
		}

		/// <summary>Gets or sets the value indicating whether the click was handled.</summary>
		public bool Handled
		{
			get {	return this.handledValue;	}
			set {	this.handledValue = value;	}
		}
	}

	/// <summary>
	/// Provides data for the ToolTipLinkClicked panel event.
	/// </summary>
	public class ToolTipLinkClickedEventArgs: EventArgs 
	{
		private MouseButtons buttonValue;
		private string hRefValue;
		private string targetValue;
	
		/// <summary>
		/// Initializes a new instance of the ToolTipLinkClickedEventArgs class using the specified HRef and target values.
		/// </summary>
		/// <param name="button">One of the <see cref="T:System.Windows.Forms.MouseButtons"/> values.</param>
		/// <param name="hRef">A string that represents the URL of the link.</param>
		/// <param name="target">A string that represents the target attribute for the link.</param>
		public ToolTipLinkClickedEventArgs(MouseButtons button, string hRef, string target)
		{
			this.buttonValue = button;
			this.hRefValue = hRef;
			this.targetValue = target;
		}

		/// <summary>Gets which mouse button was pressed.</summary>
		public MouseButtons Button
		{
			get {	return this.buttonValue;	}
		}

		/// <summary>Gets the URL of the link.</summary>
		public string HRef
		{
			get {	return this.hRefValue;	}
		}

		/// <summary>Gets the target attribute for the link.</summary>
		public string Target
		{
			get {	return this.targetValue;	}
		}
	}
}
