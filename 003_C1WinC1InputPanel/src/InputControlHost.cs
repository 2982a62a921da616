using System;
using System.ComponentModel;
using System.Windows.Forms;
using C1.Win.C1InputPanel.Localization;

using System.Security.Permissions;
using mswf = System.Windows.Forms;
using System.Drawing;
using System.Xml;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// The InputControlHost class represents an entry within an InputPanel that wraps other controls.
	/// </summary>
	public class InputControlHost : InputComponent, IDisposable
	{
		#region Public

		#region Ctor, Common Methods

		#region Ctor
		/// <summary>
		/// Initializes a new instance of the InputControlHost class.
		/// </summary>
		public InputControlHost()
			: this(new Control())
		{
		}

		/// <summary>
		/// Initializes a new instance of the InputControlHost class with the specified control.
		/// </summary>
		/// <param name="control">The control to wrap.</param>
		/// <exception cref="ArgumentNullException">Control is null.</exception>
		public InputControlHost(Control control)
		{
			// Throws before anything is assigned, so no host is left with a null Control.
			if (control == null)
				throw new ArgumentNullException("control");

			// The element behind XInputControlHost is expected to exist by now; this constructor
			// dereferences it without a check.
			XInputControlHost.Control = control;
			// Goes through the internal forwarder so that an overridden OnSubscribeControlEvents
			// also runs for the control given here. The handlers subscribed now run even before
			// the host is added to a panel.
			RaiseOnSubscribeControlEvents(control);

			// we do not want to move focus to different controls within the wrapped control from C1InputPanel 
			control.TabStop = false;
		}

		#endregion

		#region CreateElement
		/// <summary>
		/// Called by the base class to create the element; the XInputControlHost property casts
		/// XInputElement to this type, so the element must always be an XInputControlHost.
		/// </summary>
		internal override void CreateElement()
		{
			XInputElement = new XInputControlHost(this);
		}

		#endregion

		#region Save & Load Properties

		#region ControlHostNodeName
		/// <summary>
		/// Gets the name of the node in the XML item collection. Inheritors can override this.
		/// </summary>
		/// <remarks>
		/// <para>
		/// The InputControlHost class saves/loads the collection of items of the <see cref="C1InputPanel"/> 
		/// persistent properties to/from XML. Every node in the XML item collection corresponds to 
		/// an object, i.e., to an item of the collection. 
		/// </para>
		/// <para>
		/// By default, the value of this property is string.Empty. In this case, the InputControlHost 
		/// entry is not saved/loaded. Inheritors return a non-empty node name in order to save/load 
		/// any additional persistent properties to/from XML. Although it is possible, it is recommended 
		/// that you do not return "InputControlHost", as this may create naming conflicts with derived classes.
		/// </para>
		/// <para>If you override this property in your inheritor you should also override 
		/// <see cref="LoadControlHostProperties"/> and <see cref="SaveControlHostProperties"/> accordingly.
		/// </para>
		/// <note type="caution">
		/// Data property is not loaded and should not be saved to XML item collection.
		/// </note>
		/// </remarks>
		/// <seealso cref="LoadControlHostProperties"/>
		/// <seealso cref="SaveControlHostProperties"/>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[EditorBrowsable(EditorBrowsableState.Advanced)]
		[Browsable(false)]
		public virtual string ControlHostNodeName { get { return string.Empty; } }
		#endregion

		#region LoadControlHostProperties
		/// <summary>
		/// Loads the persistent properties from the given XmlNode. Inheritors should override this method if additional properties should be loaded.
		/// </summary>
		/// <param name="node">The XML node from which the property values are to be read.</param>
		protected virtual void LoadControlHostProperties(XmlNode node)
		{
			// Data is never loaded, and Reset is left out, which matches the Data caution in the
			// ControlHostNodeName remarks.
			LoadCommonProperties(node, ExcludedProperties.Data | ExcludedProperties.Reset);
		}
		#endregion

		#region SaveControlHostProperties
		/// <summary>
		/// Saves the persistent properties in the given XmlWriter. Inheritors should override this method if additional properties should be saved.
		/// </summary>
		/// <param name="writer">The XmlWriter that receives the property values.</param>
		protected virtual void SaveControlHostProperties(XmlWriter writer)
		{
			// Name is left out here because Save already wrote it as the first attribute of the
			// element; writing it again would duplicate the attribute.
			SaveCommonProperties(writer, ExcludedProperties.Name | ExcludedProperties.Data);
		}
		#endregion

		#region Load/Save
		internal override void Load(XmlNode node)
		{
			LoadControlHostProperties(node);
		}

		internal override void Save(XmlWriter writer)
		{
			// With the default empty node name nothing at all is written, so a plain
			// InputControlHost does not appear in the saved XML.
			string nodeName = ControlHostNodeName;
			if (!string.IsNullOrEmpty(nodeName))
			{
				// depends on the updated Save (Name first):
				writer.WriteStartElement(nodeName);

				// Written before any other property, so overrides of SaveControlHostProperties may
				// only add attributes or children after it.
				InputUtil.Write(writer, "name", Name, string.Empty);

				SaveControlHostProperties(writer);
				writer.WriteEndElement();
			}
		}
		#endregion

		#endregion

		#endregion

		#region Control

		/// <summary>
		/// Gets the Control to which this control host entry wraps.
		/// </summary>
		/// <returns>The Control to which this control host entry wraps.</returns>
		/// <remarks>Hosting control can be created in two different ways: supplying a control to the constructor 
		/// on instance creation: <see cref="InputControlHost(Control)" />; or using the <see cref="InputControlHost()" />
		/// constructor and then create wrapped control manually, supplying it to the Control property.</remarks>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]
		public Control Control { get { return XInputControlHost.Control; } }

		#endregion

		#region BackColor

		/// <summary>
		/// Gets or sets the background color of the hosted control.
		/// </summary>
		/// <returns>The background <see cref="Color"/> of the hosted control.</returns>
		[C1Category("Appearance")]
		[C1Description("InputControlHost.BackColor", "The background color of the hosted control.")]
		public virtual Color BackColor
		{
			get { return Control.BackColor; }
			set { Control.BackColor = value; }
		}

		/// <summary>
		/// Indicates whether the BackColor property should be saved to XML (called from the design time).
		/// </summary>
		/// <returns>true if the value should be saved; otherwise false.</returns>
		protected virtual bool ShouldSerializeBackColor()
		{
			// Compared with the panel's BackColor, or with the Control default when the host is
			// not in a panel, so a color inherited from the panel is not saved.
			return !BackColor.Equals(InputPanel != null ? InputPanel.BackColor : Control.DefaultBackColor);
		}

		/// <summary>
		/// Resets the BackColor property to the initial value (called from the design time).
		/// </summary>
		protected virtual void ResetBackColor()
		{
			Control.ResetBackColor();
		}

		#endregion

		#region BackgroundImage

		/// <summary>
		/// Gets or sets the background image used for the hosted control.
		/// </summary>
		/// <returns>The background <see cref="Image"/> used for the hosted control.</returns>
		[C1Category("Appearance")]
		[DefaultValue(null)]
		[C1Description("InputControlHost.BackgroundImage", "The background image used for the hosted control.")]
		[Localizable(true)]
		public virtual Image BackgroundImage
		{
			get { return Control.BackgroundImage; }
			set { Control.BackgroundImage = value; }
		}

		#endregion

		#region BackgroundImageLayout

		/// <summary>
		/// Gets or sets the background image layout used for the hosted control.
		/// </summary>
		/// <returns>One of the <see cref="ImageLayout"/> values.</returns>
		[C1Category("Appearance")]
		[C1Description("InputControlHost.BackgroundImageLayout", "The background image layout used for the hosted control.")]
		[DefaultValue(ImageLayout.Tile)]
		[Localizable(true)]
		public virtual ImageLayout BackgroundImageLayout
		{
			get { return Control.BackgroundImageLayout; }
			set { Control.BackgroundImageLayout = value; }
		}

		#endregion

		#region ForeColor

		/// <summary>
		/// Gets or sets the foreground color of the hosted control, which is used to display text.
		/// </summary>
		/// <returns>The foreground <see cref="Color"/> of the hosted control.</returns>
		[C1Category("Appearance")]
		[C1Description("InputControlHost.ForeColor", "The foreground color of the hosted control, which is used to display text.")]
		public virtual Color ForeColor
		{
			get { return Control.ForeColor; }
			set { Control.ForeColor = value; }
		}

		/// <summary>
		/// Indicates whether the ForeColor property should be saved to XML (called from the design time).
		/// </summary>
		/// <returns>true if the value should be saved; otherwise false.</returns>
		protected virtual bool ShouldSerializeForeColor()
		{
			// Same rule as ShouldSerializeBackColor: only a ForeColor that differs from the
			// panel's, or from the default when there is no panel, is saved.
			return !ForeColor.Equals(InputPanel != null ? InputPanel.ForeColor : Control.DefaultForeColor);
		}

		/// <summary>
		/// Resets the ForeColor property to the initial value (called from the design time).
		/// </summary>
		protected virtual void ResetForeColor()
		{
			Control.ResetForeColor();
		}

		#endregion

		#region AllowDrop

		/// <summary>
		/// Gets or sets a value indicating whether the hosted control can accept data that the user drags onto it.
		/// </summary>
		/// <returns>true if drag-and-drop operations are allowed in the hosted control; otherwise false. The default is false.</returns>
		[C1Category("Behavior")]
		[C1Description("InputControlHost.AllowDrop", "Indicates whether the hosted control can accept data that the user drags onto it.")]
		[DefaultValue(false)]
		public virtual bool AllowDrop
		{
			get { return Control.AllowDrop; }
			set { Control.AllowDrop = value; }
		}

		#endregion

		#region CausesValidation

		/// <summary>
		/// Gets or sets a value indicating whether the hosted control raises validation events.
		/// </summary>
		/// <returns>true if the control causes validation; otherwise false. The default is true.</returns>
		[C1Category("Focus")]
		[C1Description("InputControlHost.CausesValidation", "Indicates whether the hosted control raises validation events.")]
		[DefaultValue(true)]
		public bool CausesValidation
		{
			get { return Control.CausesValidation; }
			set { Control.CausesValidation = value; }
		}

		#endregion

		#region CanFocus

		/// <summary>
		/// Gets a value indicating whether the control can receive focus.
		/// </summary>
		/// <value><b>true</b> if the control can receive focus; otherwise, <b>false</b>.</value>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[EditorBrowsable(EditorBrowsableState.Advanced)]
		[Browsable(false)]
		public bool CanFocus { get { return Control.CanFocus; } }

		#endregion

		#region CanSelect

		/// <summary>
		/// Gets a value indicating whether the control can be selected.
		/// </summary>
		/// <value><b>true</b> if the control can be selected; otherwise, <b>false</b>.</value>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]
		[EditorBrowsable(EditorBrowsableState.Advanced)]
		public bool CanSelect { get { return Control.CanSelect; } }

		#endregion
		#region Focused

		/// <summary>
		/// Gets a value indicating whether the hosted control has input focus.
		/// </summary>
		/// <returns>true if the hosted control has focus; otherwise false.</returns>
		[EditorBrowsable(EditorBrowsableState.Advanced)]
		public override bool Focused { get { return Control.Focused; } }

		#endregion

		#region Font

		/// <summary>
		/// Gets or sets the font used to display text in the hosted control.
		/// </summary>
		/// <returns>The <see cref="Font"/> used to display text in the hosted control.</returns>
		[C1Category("Appearance")]
		[C1Description("InputControlHost.Font", "The font used to display text in the hosted control.")]
		[Localizable(true)]
		public virtual Font Font
		{
			get { return Control.Font; }
			set { Control.Font = value; }
		}

		/// <summary>
		/// Indicates whether the Font property should be saved to XML (called from the design time).
		/// </summary>
		/// <returns>true if the value should be saved; otherwise false.</returns>
		protected virtual bool ShouldSerializeFont()
		{
			// Same rule for Font: a font that equals the panel's font, or the default font when
			// there is no panel, is not saved.
			return !Font.Equals(InputPanel != null ? InputPanel.Font : Control.DefaultFont);
		}

		/// <summary>
		/// Resets the Font property to the initial value (called from the design time).
		/// </summary>
		protected virtual void ResetFont()
		{
			Control.ResetFont();
		}

		#endregion

		#region RightToLeft

		/// <summary>
		/// Gets or sets a value indicating whether the hosted control should draw right-to-left for RTL languages.
		/// </summary>
		/// <returns>true if the control should display right-to-left; otherwise false. The default is <b>false</b>.</returns>
		[C1Category("Appearance")]
		[C1Description("InputControlHost.RightToLeft", "Indicates whether the hosted control should draw right-to-left for RTL languages.")]
		[Localizable(true)]
		public virtual RightToLeft RightToLeft
		{
			get { return Control.RightToLeft; }
			set { Control.RightToLeft = value; }
		}

		/// <summary>
		/// Indicates whether the RightToLeft property should be saved to XML (called from the design time).
		/// </summary>
		/// <returns>true if the RightToLeft property should be saved; otherwise false.</returns>
		protected virtual bool ShouldSerializeRightToLeft()
		{
			// With no panel the baseline is RightToLeft.No, so only a right-to-left setting is
			// saved.
			return !RightToLeft.Equals(InputPanel != null ? InputPanel.RightToLeft : RightToLeft.No);
		}

		/// <summary>
		/// Resets the RightToLeft property to it's initial value (called from the design time).
		/// </summary>
		protected virtual void ResetRightToLeft()
		{
			Control.ResetRightToLeft();
		}

		#endregion

		#region Text
		/// <summary>
		/// Gets or sets the text associated with the control.
		/// </summary>
		/// <returns>The text associated with the control, or an empty string ("") if no text is associated with the 
		/// control; the default is an empty string ("").</returns>
		public override string Text
		{
			get
			{
				return Control.Text;
			}
			set
			{
				Control.Text = value;
			}
		}

		#endregion

		#region SupportScrollAfterFocus

		/// <summary>
		/// Gets or sets a value indicating whether the C1IputPanel should scroll the hosted control when it gets the focus.
		/// </summary>
		/// <returns>true if the C1InputPanel should scroll the focused control; otherwise false.</returns>
		/// <seealso cref="C1InputPanel.SupportScrollAfterFocus"/>
		[C1Category("Focus")]
		[C1Description("InputControlHost.SupportScrollAfterFocus", "Indicates whether the C1IputPanel should scroll the hosted control when it gets the focus.")]
		[DefaultValue(true)]
		public bool SupportScrollAfterFocus
		{
			get { return XInputControlHost.SupportScrollAfterFocus; }
			set { XInputControlHost.SupportScrollAfterFocus = value; }
		}
		#endregion

		#region Hidden Properties

		//
		// we do not want these properties to be visible in the design time, as they do not make sense
		// for any control host.
		#region BoundValue
		/// <summary>
		/// Gets or sets the value that will be passed to the bound data source.
		/// </summary>
		/// <value>The value that will be passed to the bound data source.</value>
		/// <seealso cref="InputComponent.BoundValue" />
		[Bindable(false)]
		[EditorBrowsable(EditorBrowsableState.Never)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]
		public override object BoundValue
		{
			get
			{
				// The getter still reports the base value; the empty setter drops every
				// assignment, because these data properties are hidden and do not apply to a host.
				return base.BoundValue;
			}
			set
			{
			}
		}

		#endregion

		#region DataSource
		/// <summary>
		/// Gets or sets the data source to bind this element to.
		/// </summary>
		/// <seealso cref="InputComponent.DataSource" />
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable(false)]
		public override object DataSource
		{
			get
			{
				return base.DataSource;
			}
			set
			{
			}
		}

		#endregion

		#region DataField
		/// <summary>
		/// Gets or sets the name of the column in the <see cref="InputComponent.DataSource"/> that this element is bound to.
		/// </summary>
		/// <seealso cref="InputComponent.DataField" />
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable(false)]
		public override string DataField
		{
			get
			{
				return base.DataField;
			}
			set
			{
			}
		}
		#endregion

		#region DisableOnNoData
		/// <summary>
		/// Gets or sets a value indicating whether the element will not be disabled when the data source has no records.
		/// </summary>
		/// <seealso cref="InputComponent.DisableOnNoData" />
		[EditorBrowsable(EditorBrowsableState.Never)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]
		public override bool DisableOnNoData
		{
			get
			{
				return base.DisableOnNoData;
			}
			set
			{
			}
		}
		#endregion

		#region FontPadding
		/// <summary>
		/// Gets or sets a value indicating whether the element will add a small amount of extra spacing between
		/// the minimum and maximum text measurements to allow for font italicization.
		/// </summary>
		/// <seealso cref="InputComponent.FontPadding" />
		[Localizable(false)]
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public override bool FontPadding
		{
			get
			{
				return base.FontPadding;
			}
			set
			{
			}
		}
		#endregion

		#endregion

		#region Events

		#region Layout

		#region Resize
		/// <summary>
		/// Occurs when the hosted control is resized.
		/// </summary>
		[C1Category("Layout")]
		[C1Description("InputControlHost.Resize", "Fires when the hosted control is resized.")]
		public event EventHandler Resize;

		/// <summary>
		/// Fires OnResize.
		/// </summary>
		/// <param name="e">The event data.</param>
		/// <remarks>Called from the Resize event of the wrapped control.</remarks>
		protected virtual void OnResize(EventArgs e)
		{
			if (Resize != null)
				Resize(this, e);
		}
		#endregion
		#endregion

		#region PropertyChanged

		#region BackColorChanged
		/// <summary>
		/// Occurs when the value of the BackColor property changes.
		/// </summary>
		[C1Description("InputControlHost.BackColorChanged", "Fires when the value of the BackColor property changes.")]
		[C1Category("PropertyChanged", "Property Changed")]
		public event EventHandler BackColorChanged;

		/// <summary>
		/// Fires BackColorChanged.
		/// </summary>
		/// <param name="e">The event data.</param>
		/// <remarks>Called from the BackColorChanged event of the wrapped control.</remarks>
		protected virtual void OnBackColorChanged(EventArgs e)
		{ 
			if (BackColorChanged != null)
				BackColorChanged(this, e);
		}
		#endregion

		#region ForeColorChanged
		/// <summary>
		/// Occurs when the value of the ForeColor property changes.
		/// </summary>
		[C1Category("PropertyChanged", "Property Changed")]
		[C1Description("InputControlHost.ForeColorChanged", "Fires when the value of the ForeColor property changes.")]
		public event EventHandler ForeColorChanged;

		/// <summary>
		/// Fires ForeColorChanged.
		/// </summary>
		/// <param name="e">The event data.</param>
		/// <remarks>Called from the ForeColorChanged event of the wrapped control.</remarks>
		protected virtual void OnForeColorChanged(EventArgs e)
		{ 
			if (ForeColorChanged != null) 
				ForeColorChanged(this, e);
		}
		#endregion

		#region RightToLeftChanged
		/// <summary>
		/// Occurs when the value of the RightToLeft property changes.
		/// </summary>
		[C1Category("PropertyChanged", "Property Changed")]
		[C1Description("InputControlHost.RightToLeftChanged", "Fires when the value of the RightToLeft property changes.")]
		public event EventHandler RightToLeftChanged;

		/// <summary>
		/// Fires RightToLeftChanged.
		/// </summary>
		/// <param name="e">The event data.</param>
		/// <remarks>Called from the RightToLeftChanged event of the wrapped control.</remarks>
		protected virtual void OnRightToLeftChanged(EventArgs e)
		{ 
			if (RightToLeftChanged != null)
				RightToLeftChanged(this, e);
		}
		#endregion

		#endregion

		#region Focus

		#region Enter
		/// <summary>
		/// Occurs when the hosted control is entered.
		/// </summary>
		[C1Category("Focus")]
		[C1Description("InputControlHost.Enter", "Fires when the hosted control is entered.")]
		public event EventHandler Enter;
		/// <summary>
		/// Fires Enter.
		/// </summary>
		/// <param name="e">The event data.</param>
		/// <remarks>Called from the Enter event of the wrapped control.</remarks>
		protected virtual void OnEnter(EventArgs e)
		{ 
			if (Enter != null)
				Enter(this, e);
		}
		#endregion

		#region Leave
		/// <summary>
		/// Occurs when the input focus leaves the hosted control.
		/// </summary>
		[C1Category("Focus")]
		[C1Description("InputControlHost.Leave", "Fires when the input focus leaves the hosted control.")]
		public event EventHandler Leave;
		/// <summary>
		/// Fires Leave.
		/// </summary>
		/// <param name="e">The event data.</param>
		/// <remarks>Called from the Leave event of the wrapped control.</remarks>
		protected virtual void OnLeave(EventArgs e)
		{ 
			if (Leave != null) 
				Leave(this, e);
		}
		#endregion

		#endregion

		#region Mouse

		#region Hover
		/// <summary>
		/// Occurs when the mouse pointer hovers over the hosted control.
		/// </summary>
		[C1Category("Mouse")]
		[C1Description("InputControlHost.MouseHover", "Fires when the mouse pointer hovers over the hosted control.")]
		public event EventHandler MouseHover;

		/// <summary>
		/// Fires Hover.
		/// </summary>
		/// <param name="e">The event data.</param>
		/// <remarks>Called from the Hover event of the wrapped control.</remarks>
		protected virtual void OnMouseHover(EventArgs e)
		{
			if (MouseHover != null)
				MouseHover(this, e);
		}
		#endregion

		#endregion

		#region Appearance

		#region Paint
		/// <summary>
		/// Occurs when the hosted control is redrawn.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("InputControlHost.Paint", "Fires when the hosted control is redrawn.")]
		public event PaintEventHandler Paint;

		/// <summary>
		/// Fires Paint.
		/// </summary>
		/// <param name="e">The event data.</param>
		/// <remarks>Called from the Paint event of the wrapped control.</remarks>
		protected virtual void OnPaint(PaintEventArgs e)
		{
			if (Paint != null)
				Paint(this, e);
		}
		#endregion

		#endregion


		#region PropertyChanged
		#region VisibleChanged
		/// <summary>
		/// Occurs when the value of the Visible property changes.
		/// </summary>
		[C1Category("PropertyChanged", "Property Changed")]
		[C1Description("InputControlHost.VisibleChanged", "Fires when the value of the Visible property changes.")]
		public event EventHandler VisibleChanged;

		/// <summary>
		/// Fires VisibleChanged.
		/// </summary>
		/// <param name="e">The event data.</param>
		/// <remarks>Called from the VisibleChanged event of the wrapped control.</remarks>
		protected virtual void OnVisibleChanged(EventArgs e)
		{ 
			if (VisibleChanged != null) 
				VisibleChanged(this, e);
		}
		#endregion

		#region EnabledChanged
		/// <summary>
		/// Occurs when the value of the Enabled property changes.
		/// </summary>
		[C1Category("PropertyChanged", "Property Changed")]
		[C1Description("InputControlHost.EnabledChanged", "Fires when the value of the Enabled property changes.")]
		public event EventHandler EnabledChanged;

		/// <summary>
		/// Fires EnabledChanged.
		/// </summary>
		/// <param name="e">The event data.</param>
		/// <remarks>Called from the EnabledChanged event of the wrapped control.</remarks>
		protected virtual void OnEnabledChanged(EventArgs e)
		{ 
			if (EnabledChanged != null)
				EnabledChanged(this, e);
		}
		#endregion
		#endregion

		#region DragDrop

		#region DragDrop
		/// <summary>
		/// Occurs when the user drags an item and the user releases the 
		/// mouse button, indicating that the item should be dropped into the hosted control.
		/// </summary>
		[C1Category("DragDrop", "Drag Drop")]
		[C1Description("InputControlHost.DragDrop", "Fires when the user drags an item and the user releases the mouse button, indicating that the item should be dropped into the hosted control.")]
		public event DragEventHandler DragDrop;

		/// <summary>
		/// Fires DragDrop.
		/// </summary>
		/// <param name="e">The event data.</param>
		/// <remarks>Called from the DragDrop event of the wrapped control.</remarks>
		protected virtual void OnDragDrop(DragEventArgs e)
		{
			if (DragDrop != null) 
				DragDrop(this, e);
		}
		#endregion

		#region DragEnter
		/// <summary>
		/// Occurs when the user drags an item into the client area of the hosted control.
		/// </summary>
		[C1Category("DragDrop", "Drag Drop")]
		[C1Description("InputControlHost.DragEnter", "Fires when the user drags an item into the client area of the hosted control.")]
		public event DragEventHandler DragEnter;

		/// <summary>
		/// Fires DragEnter.
		/// </summary>
		/// <param name="e">The event data.</param>
		/// <remarks>Called from the DragEnter event of the wrapped control.</remarks>
		protected virtual void OnDragEnter(DragEventArgs e)
		{ 
			if (DragEnter != null)
				DragEnter(this, e);
		}
		#endregion

		#region DragLeave
		/// <summary>
		/// Occurs when the user drags an item and the mouse pointer is no longer over the client area of the hosted control.
		/// </summary>
		[C1Category("DragDrop", "Drag Drop")]
		[C1Description("InputControlHost.DragLeave", "Fires when the user drags an item and the mouse pointer is no longer over the client area of the hosted control.")]
		public event EventHandler DragLeave;

		/// <summary>
		/// Fires DragLeave.
		/// </summary>
		/// <param name="e">The event data.</param>
		/// <remarks>Called from the DragLeave event of the wrapped control.</remarks>
		protected virtual void OnDragLeave(EventArgs e)
		{ 
			if (DragLeave != null)
				DragLeave(this, e);
		}

		#endregion

		#region DragOver
		/// <summary>
		/// Occurs when the user drags an item over the client area of the hosted control.
		/// </summary>
		[C1Category("DragDrop", "Drag Drop")]
		[C1Description("InputControlHost.DragOver", "Fires when the user drags an item over the client area of the hosted control.")]
		public event DragEventHandler DragOver;

		/// <summary>
		/// Fires DragOver.
		/// </summary>
		/// <param name="e">The event data.</param>
		/// <remarks>Called from the DragOver event of the wrapped control.</remarks>
		protected virtual void OnDragOver(DragEventArgs e)
		{
			if (DragOver != null)
				DragOver(this, e);
		}
		#endregion

		#region QueryContinueDrag
		/// <summary>
		/// Occurs during a drag-and-drop operation and allows the drag source to determine whether 
		/// the drag-and-drop operation should be canceled.
		/// </summary>
		[C1Category("DragDrop", "Drag Drop")]
		[C1Description("InputControlHost.QueryContinueDrag", "Fires during a drag-and-drop operation and allows the drag source to determine whether the drag-and-drop operation should be canceled.")]
		public event QueryContinueDragEventHandler QueryContinueDrag;

		/// <summary>
		/// Fires QueryContinueDrag.
		/// </summary>
		/// <param name="e">The event data.</param>
		/// <remarks>Called from the QueryContinueDrag event of the wrapped control.</remarks>
		protected virtual void OnQueryContinueDrag(QueryContinueDragEventArgs e)
		{
			if (QueryContinueDrag != null)
				QueryContinueDrag(this, e);
		}
		#endregion
		#region GiveFeedback
		/// <summary>
		/// Occurs during a drag operation.
		/// </summary>
		[C1Category("DragDrop", "Drag Drop")]
		[C1Description("InputControlHost.GiveFeedback", "Fires during a drag operation.")]
		public event GiveFeedbackEventHandler GiveFeedback;

		/// <summary>
		/// Fires GiveFeedback.
		/// </summary>
		/// <param name="e">The event data.</param>
		/// <remarks>Called from the GiveFeedback event of the wrapped control.</remarks>
		protected virtual void OnGiveFeedback(GiveFeedbackEventArgs e)
		{
			if (GiveFeedback != null)
				GiveFeedback(this, e);
		}
		#endregion
		#endregion

		#region Special

		#region BoundValueChanged
		/// <summary>
		/// Occurs when the value of the BoundValue property changes.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable(false)]
		public event EventHandler BoundValueChanged;

		#endregion

		#region ChangeCommitted
		/// <summary>
		/// Occurs when the control has been successfully edited and validated with the EnterEditMode method.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable(false)]
		public event EventHandler ChangeCommitted;

		#endregion

		#region ChangeCanceled
		/// <summary>
		/// Occurs when an editing session with the EnterEditMode method is interrupted with the Esc key.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable(false)]
		public event EventHandler ChangeCanceled;
		#endregion

		#endregion

		#endregion

		#region Methods

		#region Focus
		/// <summary>
		/// Sets input focus to the control (wrapped control inside the InputControlHost).
		/// </summary>		
		/// <returns>
		/// true if the input focus request was successful; otherwise false.
		/// </returns>
		public override bool Focus()
		{
			// Focuses the wrapped control directly; control_GotFocus then aligns the panel's
			// element focus.
			return Control.Focus();
		}
		#endregion

		#region OnSubscribeControlEvents / OnUnsubscribeControlEvents
		/// <summary>
		/// Called when it is necessary to subscribe to the wrapped control's events. Inheritors can
		/// override this method and perform any additional subscriptions needed in the derived class.
		/// </summary>
		/// <remarks>This method is called only by the library.</remarks>
		protected virtual void OnSubscribeControlEvents(Control control)
		{
			// subscribe to control's events:
			control.Click += new EventHandler(control_Click);
			// Every handler below is paired with a removal in OnUnsubscribeControlEvents; a
			// handler added here without a matching removal stays attached to the control.
			control.BackColorChanged += new EventHandler(control_BackColorChanged);
			control.DoubleClick += new EventHandler(control_DoubleClick);
			control.DragDrop += new DragEventHandler(control_DragDrop);
			control.DragEnter += new DragEventHandler(control_DragEnter);
			control.DragLeave += new EventHandler(control_DragLeave);
			control.DragOver += new DragEventHandler(control_DragOver);
			control.Enter += new EventHandler(control_Enter);
			control.EnabledChanged += new EventHandler(control_EnabledChanged);
			control.ForeColorChanged += new EventHandler(control_ForeColorChanged);
			control.GiveFeedback += new GiveFeedbackEventHandler(control_GiveFeedback);
			control.GotFocus += new EventHandler(control_GotFocus);
			control.Leave += new EventHandler(control_Leave);
			control.LostFocus += new EventHandler(control_LostFocus);
			control.KeyDown += new KeyEventHandler(control_KeyDown);
			control.KeyPress += new System.Windows.Forms.KeyPressEventHandler(control_KeyPress);
			control.KeyUp += new KeyEventHandler(control_KeyUp);
			control.MouseDown += new MouseEventHandler(control_MouseDown);
			control.MouseEnter += new EventHandler(control_MouseEnter);
			control.MouseHover += new EventHandler(control_MouseHover);
			control.MouseLeave += new EventHandler(control_MouseLeave);
			control.MouseMove += new MouseEventHandler(control_MouseMove);
			control.MouseUp += new MouseEventHandler(control_MouseUp);
			control.Paint += new PaintEventHandler(control_Paint);
			control.QueryContinueDrag += new QueryContinueDragEventHandler(control_QueryContinueDrag);
			control.Resize += new EventHandler(control_Resize);
			control.RightToLeftChanged += new EventHandler(control_RightToLeftChanged);
			control.TextChanged += new EventHandler(control_TextChanged);
			control.VisibleChanged += new EventHandler(control_VisibleChanged);
			control.Validating += new System.ComponentModel.CancelEventHandler(control_Validating);
			control.Validated += new EventHandler(control_Validated);
		}

		/// <summary>
		/// Called when it is necessary to unsubscribe from the wrapped control's events.
		/// </summary>
		/// <remarks>This method is called only by the library.</remarks>
		protected virtual void OnUnsubscribeControlEvents(Control control)
		{
			// Each -= builds a new delegate for the same method on this instance, which delegate
			// equality matches, so this removes exactly what OnSubscribeControlEvents added. The
			// two lists must stay in step.
			control.Click -= new EventHandler(control_Click);
			control.BackColorChanged -= new EventHandler(control_BackColorChanged);
			control.DoubleClick -= new EventHandler(control_DoubleClick);
			control.DragDrop -= new DragEventHandler(control_DragDrop);
			control.DragEnter -= new DragEventHandler(control_DragEnter);
			control.DragLeave -= new EventHandler(control_DragLeave);
			control.DragOver -= new DragEventHandler(control_DragOver);
			control.Enter -= new EventHandler(control_Enter);
			control.EnabledChanged -= new EventHandler(control_EnabledChanged);
			control.ForeColorChanged -= new EventHandler(control_ForeColorChanged);
			control.GiveFeedback -= new GiveFeedbackEventHandler(control_GiveFeedback);
			control.GotFocus -= new EventHandler(control_GotFocus);
			control.Leave -= new EventHandler(control_Leave);
			control.LostFocus -= new EventHandler(control_LostFocus);
			control.KeyDown -= new KeyEventHandler(control_KeyDown);
			control.KeyPress -= new System.Windows.Forms.KeyPressEventHandler(control_KeyPress);
			control.KeyUp -= new KeyEventHandler(control_KeyUp);
			control.MouseDown -= new MouseEventHandler(control_MouseDown);
			control.MouseEnter -= new EventHandler(control_MouseEnter);
			control.MouseHover -= new EventHandler(control_MouseHover);
			control.MouseLeave -= new EventHandler(control_MouseLeave);
			control.MouseMove -= new MouseEventHandler(control_MouseMove);
			control.MouseUp -= new MouseEventHandler(control_MouseUp);
			control.Paint -= new PaintEventHandler(control_Paint);
			control.QueryContinueDrag -= new QueryContinueDragEventHandler(control_QueryContinueDrag);
			control.Resize -= new EventHandler(control_Resize);
			control.RightToLeftChanged -= new EventHandler(control_RightToLeftChanged);
			control.TextChanged -= new EventHandler(control_TextChanged);
			control.VisibleChanged -= new EventHandler(control_VisibleChanged);
			control.Validating -= new System.ComponentModel.CancelEventHandler(control_Validating);
			control.Validated -= new EventHandler(control_Validated);
		}
		#endregion

		#endregion

		#endregion

		#region Events Handlers: Child Control Events
		/// <summary>
		/// Click and DoubleClick are raised without the disposal check that the On* forwarders
		/// below use.
		/// </summary>
		private void control_Click(object sender, EventArgs e)
		{
			RaiseClick(false);
		}

		private void control_BackColorChanged(object sender, EventArgs e)
		{
			if (IsDisposed)
				return;
			OnBackColorChanged(e);
		}

		private void control_DoubleClick(object sender, EventArgs e)
		{
			RaiseDoubleClick(false);
		}

		private void control_DragDrop(object sender, DragEventArgs e)
		{
			if (IsDisposed)
				return;
			OnDragDrop(e);
		}

		private void control_DragEnter(object sender, DragEventArgs e)
		{
			if (IsDisposed)
				return;
			OnDragEnter(e);
		}

		private void control_DragLeave(object sender, EventArgs e)
		{
			if (IsDisposed)
				return;
			OnDragLeave(e);
		}

		private void control_DragOver(object sender, DragEventArgs e)
		{
			if (IsDisposed)
				return;
			OnDragOver(e);
		}

		private void control_Enter(object sender, EventArgs e)
		{
			if (IsDisposed)
				return;
			OnEnter(e);
		}

		private void control_EnabledChanged(object sender, EventArgs e)
		{
			if (IsDisposed)
				return;
			OnEnabledChanged(e);
		}

		private void control_ForeColorChanged(object sender, EventArgs e)
		{
			if (IsDisposed)
				return;
			OnForeColorChanged(e);
		}

		private void control_GiveFeedback(object sender, GiveFeedbackEventArgs e)
		{
			if (IsDisposed)
				return;
			OnGiveFeedback(e);
		}

		private void control_GotFocus(object sender, EventArgs e)
		{
			// Runs for every change of focus inside the hosted control, so it must tolerate
			// re-entry; the InGotFocus flag guards the nested call to ich.Focus() below.
			if (IsDisposed)
				return;

			// temp do not focus hosted control if in gotfocus mode (should prevent nested focuses)
			XInputControlHost ich = XInputControlHost;

			if (ich.InGotFocus)
				return;

			// handle the focus of the hosted element in the InputPanel
			if (InputPanel != null && InputPanel.NotValidatedElement != null
				&& InputPanel.NotValidatedElement != XInputElement)
			{
				bool handleElementFocus = InputPanel.HandleElementFocus;
				InputPanel.HandleElementFocus = false;
				InputPanel.Focus();
				InputPanel.HandleElementFocus = handleElementFocus;
				InputPanel.NotValidatedElement.Focus();
				return;
			}
			else if (!ich.ContainsFocus)
			{
				// InGotFocus stays true only around this call, so the Validating and Validated
				// handlers ignore the focus moves that ich.Focus() causes, and a GotFocus raised
				// inside it returns early.
				ich.InGotFocus = true;
				ich.Focus();
				ich.InGotFocus = false;
			}

			// Reached only when no other element is awaiting validation, so GotFocus is not raised
			// for a focus that is moved elsewhere at once.
			RaiseGotFocus();
		}

		private void control_Leave(object sender, EventArgs e)
		{
			if (IsDisposed)
				return;
			OnLeave(e);
		}

		/// <summary>
		/// Raised even after disposal, unlike the handlers that forward to the On* methods.
		/// </summary>
		private void control_LostFocus(object sender, EventArgs e)
		{
			RaiseLostFocus();
		}

		// key events need to firing once even if the InputControlHost itself got them
		// e.g., see ContainsFocus checks in the Keyxxx event of InputElement class
		private void control_KeyDown(object sender, KeyEventArgs e)
		{
			RaiseKeyDown(e);
		}

		private void control_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
		{
			RaiseKeyPress(e);
		}

		private void control_KeyUp(object sender, KeyEventArgs e)
		{
			RaiseKeyUp(e);
		}

		private void control_MouseDown(object sender, MouseEventArgs e)
		{
			RaiseMouseDown(e);
		}

		private void control_MouseEnter(object sender, EventArgs e)
		{
			RaiseMouseEnter(e);
		}

		private void control_MouseHover(object sender, EventArgs e)
		{
			if (IsDisposed)
				return;
			OnMouseHover(e);
		}

		private void control_MouseLeave(object sender, EventArgs e)
		{
			RaiseMouseLeave(e);
		}

		private void control_MouseMove(object sender, MouseEventArgs e)
		{
			RaiseMouseMove(e);
		}

		private void control_MouseUp(object sender, MouseEventArgs e)
		{
			RaiseMouseUp(e);
		}

		private void control_Paint(object sender, PaintEventArgs e)
		{
			if (IsDisposed)
				return;
			OnPaint(e);
		}

		private void control_QueryContinueDrag(object sender, QueryContinueDragEventArgs e)
		{
			if (IsDisposed)
				return;
			OnQueryContinueDrag(e);
		}

		private void control_Resize(object sender, EventArgs e)
		{
			if (IsDisposed)
				return;
			OnResize(e);
		}

		private void control_RightToLeftChanged(object sender, EventArgs e)
		{
			if (IsDisposed)
				return;
			OnRightToLeftChanged(e);
		}

		private void control_TextChanged(object sender, EventArgs e)
		{
			RaiseTextChanged();
		}

		private void control_VisibleChanged(object sender, EventArgs e)
		{
			if (IsDisposed)
				return;

			// we only want to send the event off when we really are visible 
			// - all controls inside the hosted control.
			if (XInputControlHost.IsVisible == Control.Visible && XInputControlHost.CheckVisibleChanged())
				OnVisibleChanged(e);
		}

		// please note - the events are sent on each change of the focused control within the wrapping 
		// control (hosted).
		private void control_Validating(object sender, System.ComponentModel.CancelEventArgs e)
		{
			// Validated is set before the checks, so a disposed host or a Validating fired while
			// InGotFocus is true always counts as validated; only a handler that sets e.Cancel
			// clears it.
			XInputControlHost.Validated = true;
			// Validating fires for each change of the focused control inside the hosted control;
			// while InGotFocus is true the host is moving focus itself, so the event is not
			// forwarded.
			if (!IsDisposed && !XInputControlHost.InGotFocus) // hosted element can switch focus to one of the ctrls within
			{
				RaiseValidating(e);
				if (e.Cancel)
					XInputControlHost.Validated = false;
			}
		}

		private void control_Validated(object sender, EventArgs e)
		{
			// Same guard as in control_Validating, so Validated is never raised for a focus move
			// the host makes itself.
			if (!IsDisposed && !XInputControlHost.InGotFocus)
				RaiseValidated(e);
		}

		#endregion

		#region Overridables
		internal override NewItemType GetItemType()
		{
			return NewItemType.InputControlHost;
		}
		#endregion

		#region Internal
		#region DefaultElementHeight
		/// <summary>
		/// Gets the height of the element before it is added to the 
		/// ElementContainer.
		/// </summary>
		protected override int DefaultElementHeight
		{
			get
			{
				XInputControlHost xich = XInputControlHost;

				// -1 means no default height is known yet, for example before the content element
				// exists.
				if (xich == null || xich.ContentElement == null)
					return -1;

				// ContentElement is assumed to be an InputControlHostElement; any other type would
				// throw here.
				int height = ((XInputControlHost.InputControlHostElement)xich.ContentElement).DefaultHeight;

				// adapt related to zooming
				if (InputPanel != null && height > 0)
					height = InputPanel.Unzoom(height);

				return height;
			}
		}
		#endregion

		#region DefaultElementWidth
		/// <summary>
		/// Gets the width of the element before it is added to 
		/// the ElementContainer.
		/// </summary>
		protected override int DefaultElementWidth
		{
			get
			{
				XInputControlHost xich = XInputControlHost;

				// -1 means no default width is known yet, as in DefaultElementHeight.
				if (xich == null || xich.ContentElement == null)
					return -1;

				int width = ((XInputControlHost.InputControlHostElement)xich.ContentElement).DefaultWidth;

				// adapt related to zooming
				if (InputPanel != null && width > 0)
					width = InputPanel.Unzoom(width);

				return width;
			}
		}
		#endregion

		#region ContainedControl
		/// <summary>
		/// Gets the control that is wrapped by the ControlHost.
		/// </summary>
		internal override System.Windows.Forms.Control ContainedControl
		{
			get
			{
				return Control;
			}
		} 
		#endregion

		#region ShouldAttachBindingEvents
		/// <summary>
		/// False because binding is left to the hosted control, which gets the panel's
		/// BindingContext in OnBindingContextChanged; the data properties above have no effect.
		/// </summary>
		internal override bool ShouldAttachBindingEvents
		{
			get { return false; }
		} 
		#endregion

		#region SupportDoubleClick
		/// <summary>
		/// The host raises DoubleClick itself from control_DoubleClick, so the base mouse handling
		/// is turned off to avoid raising it twice.
		/// </summary>
		internal override bool SupportDoubleClick
		{
			get { return false; }
		} 
		#endregion

		#region SupportMouseEvents
		/// <summary>
		/// Mouse events reach this host only through the control_Mouse* handlers that forward the
		/// wrapped control's events.
		/// </summary>
		internal override bool SupportMouseEvents
		{
			get
			{
				return false;
			}
		} 
		#endregion

		#region UpdateReadOnly
		internal override void UpdateReadOnly()
		{
			Control ctrl = Control;
			if (ctrl != null)
			{
				// Any exception from the reflection lookup or the setter is swallowed, so a
				// control that refuses the value keeps its own state.
				try
				{
					// Found by reflection, so any control with a writable bool ReadOnly property
					// follows IsReadOnly; controls without one are left unchanged.
					System.Reflection.PropertyInfo property =
						ctrl.GetType().GetProperty("ReadOnly", typeof(Boolean));

					// check that this control allow us to change "ReadOnly"
					if (property != null && property.CanWrite)
						property.SetValue(ctrl, IsReadOnly, null);
				}
				catch
				{ }
			}
		} 
		#endregion

		#region OnBindingContextChanged
		internal override void OnBindingContextChanged()
		{
			base.OnBindingContextChanged();

			// apply the BindingContext to the control
			Control control = Control;
			C1InputPanel panel = InputPanel;

			// Applied only while a panel is present; a host outside a panel keeps the control's
			// current BindingContext.
			if (control != null && panel != null)
				control.BindingContext = panel.BindingContext;
		}
		#endregion

		#region RaiseOnSubscribeControlEvents / RaiseOnUnsubscribeControlEvents
		/// <summary>
		/// Lets the library call the protected virtual, so overrides in derived classes are honored
		/// both at construction and on later resubscription.
		/// </summary>
		internal void RaiseOnSubscribeControlEvents(Control control)
		{
			OnSubscribeControlEvents(control);
		}

		internal void RaiseOnUnsubscribeControlEvents(Control control)
		{
			OnUnsubscribeControlEvents(control);
		}
		#endregion

		#region XInputControlHost
		private XInputControlHost XInputControlHost
		{
			// A hard cast: it throws if XInputElement was replaced by an element of another type.
			get { return (XInputControlHost)XInputElement; }
		}
		#endregion
		#endregion
	}
}
