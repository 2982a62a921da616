using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Design;
using System.Xml;
using System.Globalization;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Security.Permissions;
using C1.Framework;
using C1.Win.C1InputPanel.Localization;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Represents a component in the Input Panel's tree structure.
	/// </summary>
	[DesignerAttribute("C1.Win.C1InputPanel.Design.InputComponentDesigner, C1.Win.C1InputPanel.4.Design, Version=4.0.20191.359")]
	[DesignTimeVisibleAttribute(false)]
	[ToolboxItemAttribute(false)]
	public abstract class InputComponent : Component, IInputComponent, IBindableComponent
	{
		internal object _dataSource;
		internal string _dataMember = string.Empty;
		private string _name = string.Empty;
		private XInputElement _xInputElement;
		private C1InputPanel _ip;
		private IInputComponent _owner;
		private Visibility _visibility;
		private CustomStyle _style;
		private Padding _padding;
		private ControlBindingsCollection _dataBindings;
		private BindingContext _bindingContext;
		private int _elementHeight;
		private int _elementWidth;
		private int _height;
		private int _width;
		private bool _disposed = false;

		/// <summary>
		/// Initializes a new instance of the <see cref="InputComponent"/> class.
		/// </summary>
		internal InputComponent()
		{
			// Defaults are stored before CreateElement runs, because CreateElement is an abstract
			// call made from this base constructor, so it runs before the derived constructor body
			// and may read these fields.
			_style = new CustomStyle(this);
			_padding = this.DefaultPadding;
			_elementHeight = this.DefaultElementHeight;
			_elementWidth = this.DefaultElementWidth;
			_height = this.DefaultHeight;
			_width = this.DefaultWidth;

			CreateElement();
			CreateCollection();
		}

		#region D I S P O S E

		/// <summary>
		/// Releases the unmanaged resources used by the <see cref="InputComponent"/>
		/// and optionally releases the managed resources.
		/// </summary>
		/// <param name="disposing">true to release both managed and unmanaged resources; false to release only unmanaged resources.</param>
		protected override void Dispose(bool disposing)
		{ 
			// Managed cleanup runs at most once. _disposed is set only after base.Dispose, so
			// IsDisposed stays false while the base class raises its Disposed event.
			if (disposing && !_disposed)
			{	
				// Child collections are cleared before this component detaches from its owner, so
				// children never outlive a parent that is still linked into the tree.
				ClearCollection();

				if (_owner != null)
				{
					InputComponentCollection comp = _owner.GetComponents();
					// Removal is skipped for a missing or empty owner collection. The owner
					// reference is cleared in both cases so a second Dispose cannot reach it.
					if (comp != null && comp.Count > 0)
					{
						comp.Remove(this);
					}

					_owner = null;
				}
			}

			base.Dispose(disposing);

			// The element is disposed after base.Dispose, so handlers of the base Disposed event
			// can still read element-backed properties such as Enabled or Bounds.
			if (disposing && !_disposed)
			{
				_xInputElement.Dispose();
				_disposed = true;
			}
		}

		#endregion

		#region I N P U T   C O M P O N E N T   center

		#region abstract

		internal abstract void CreateElement();
		internal abstract NewItemType GetItemType();

		#endregion
		
		#region virtual

		internal virtual void CreateCollection() { }
		internal virtual void ClearCollection() { }
		internal virtual void ClearCollectionOnDesignSurface(IComponentChangeService changeService) { }
		internal virtual void InitializeNewItem(InputComponentCollection collection) { }

		#endregion

		#endregion

		#region IInputComponent Members

		bool IInputComponent.Initializing
		{
			get { return this.Initializing; }
		}

		IContainer IInputComponent.Container
		{
			get { return this.Container; }
		}

		InputComponentCollection IInputComponent.GetComponents()
		{
			return this.GetComponents();
		}

		ElementList IInputComponent.GetElements()
		{
			return this.GetElements();
		}

		NewItemType[] IInputComponent.GetEditorNewItemTypes()
		{
			return this.GetEditorNewTypes();
		}

		int IInputComponent.GetDefaultNewTypeIndex()
		{
			return this.GetDefaultNewTypeIndex();
		}
		
		string IInputComponent.GetEditorCaption()
		{
			return this.GetEditorCaption();
		}

		#endregion

		#region virtual

		internal virtual InputComponentCollection GetComponents()
		{
			return null;
		}

		internal virtual ElementList GetElements()
		{
			return null;
		}

		internal virtual NewItemType[] GetEditorNewTypes()
		{
			return new NewItemType[0];
		}

		internal virtual int GetDefaultNewTypeIndex()
		{
			return 0;
		}

		internal virtual string GetEditorCaption()
		{
			return null;
		}

		/// <summary>
		/// Returns false when the panel is unchanged, so repeated owner assignments do no work.
		/// Culture and read-only state are refreshed only outside panel initialization, and the
		/// panel is pushed down to child components.
		/// </summary>
		internal virtual bool SetInputPanel(C1InputPanel inputPanel)
		{
			if (_ip == inputPanel)
			{
				return false;
			}

			_ip = inputPanel;
			if (!inputPanel.Initializing)
			{
				this.XInputElement.UpdateCultureInfo();
				this.UpdateReadOnly();
			}
			
			InputComponentCollection components = this.GetComponents();
			if (components != null)
			{
				components.SetInputPanel(inputPanel);
			}

			this.UpdateToolTip();
			return true;
		}

		#endregion

		#region I N P U T   P A N E L   &   H I E R A R C H Y   M A N A G E M E N T

		/// <summary>
		/// The panel is taken from the owner itself, or from an owning component's panel. An owner
		/// with no panel yet leaves InputPanel unchanged.
		/// </summary>
		internal IInputComponent Owner
		{
			get { return _owner; }
			set
			{
				_owner = value;
				if (value != null)
				{
					C1InputPanel ip = value as C1InputPanel;
					if (ip == null && value is InputComponent)
					{
						ip = ((InputComponent)value).InputPanel;
					}

					if (ip != null)
					{
						this.SetInputPanel(ip);
					}
				}
			}
		}

		#endregion

		#region S E R I A L I Z A T I O N

		/// <summary>
		/// Maps an XML element name to a new component. Built-in names are matched exactly and
		/// case-sensitively. Any other name is offered to the panel through
		/// OnControlHostFromXmlNode.
		/// </summary>
		internal static InputComponent Create(XmlNode node, C1InputPanel ip)
		{
			InputComponent component = null;

			switch (node.Name)
			{
				case "button": component = new InputButton(); break;
				case "checkBox": component = new InputCheckBox(); break;
				case "comboBox": component = new InputComboBox(); break;
				case "dataNavigator": component = new InputDataNavigator(); break;
				case "datePicker": component = new InputDatePicker(); break;
				case "groupHeader": component = new InputGroupHeader(); break;
				case "htmlLabel": component = new InputHtmlLabel(); break;
				case "image": component = new InputImage(); break;
				case "label": component = new InputLabel(); break;
				case "maskedTextBox": component = new InputMaskedTextBox(); break;
				case "menu": component = new InputMenu(); break;
				case "numericBox": component = new InputNumericBox(); break;
				case "option": component = new InputOption(); break;
				case "progressBar": component = new InputProgressBar(); break;
				case "radioButton": component = new InputRadioButton(); break;
				case "separator": component = new InputSeparator(); break;
				case "splitButton": component = new InputSplitButton(); break;
				case "textBox": component = new InputTextBox(); break;
				case "timePicker": component = new InputTimePicker(); break;
				case "trackBar": component = new InputTrackBar(); break;
                default:
                    // An unknown name with no panel, or one no handler resolves, throws
                    // ArgumentException, so component is never null past the switch.
                    bool handled = false;
                    if (ip != null)
                    {
                        ControlHostFromXmlNodeEventArgs args = new ControlHostFromXmlNodeEventArgs(node);
                        ip.OnControlHostFromXmlNode(args);
                        component = args.ControlHost;
                        handled = component != null;
                    }

                    if (!handled)
                        throw new System.ArgumentException(string.Format(Strings.Misc.UnknownComponentType, node.Name));
                    break;
			}

			// Only the name is read here. The caller must still call Load or LoadCommonProperties
			// for the remaining attributes.
			component.Name = InputUtil.Read(node, "name", string.Empty);
			return component;
		}

		/// <summary>
		/// Reads the attributes that SaveCommonProperties writes. An absent attribute resets its
		/// property to the default rather than leaving it alone, because Save omits default values.
		/// Each ExcludedProperties flag skips a whole group, both reading and resetting.
		/// </summary>
		internal void LoadCommonProperties(XmlNode node, ExcludedProperties exclusions)
		{
			// first load all common properties:
			string attVal = InputUtil.Read(node, "tag", string.Empty);
			if (attVal.Length > 0)
			{
				this.Tag = attVal;
			}

			// The base Text setter always throws NotSupportedException. A subclass that does not
			// override Text must pass ExcludedProperties.Text.
			if ((exclusions & ExcludedProperties.Text) == 0)
			{
				this.Text = InputUtil.Read(node, "text", string.Empty);
			}
			if ((exclusions & ExcludedProperties.Data) == 0)
			{
				this.DisableOnNoData = InputUtil.Read(node, "disableOnNoData", true);
			}

			if ((exclusions & ExcludedProperties.Font) == 0)
			{
				attVal = InputUtil.Read(node, "font", string.Empty);
				if (attVal.Length > 0)
				{
					TypeConverter converter = TypeDescriptor.GetConverter(typeof(Font));
					this.Font = (Font)converter.ConvertFromString(null, CultureInfo.InvariantCulture, attVal);
				}
				else
				{
					this.Font = null;
				}

				this.FontPadding = InputUtil.Read(node, "fontPadding", false);

				// foreColor0x is the format Save writes, and it is tried first. It holds eight hex
				// digits of the ARGB value, for example "FFFF0000" parses to -65536, which is
				// opaque red. The decimal foreColor attribute is only a fallback, for example
				// "-16776961" for opaque blue.
				attVal = InputUtil.Read(node, "foreColor0x", string.Empty);
				if (attVal.Length > 0)
				{
					this.ForeColor = System.Drawing.Color.FromArgb(int.Parse(attVal, NumberStyles.AllowHexSpecifier));
				}
				else
				{
					attVal = InputUtil.Read(node, "foreColor", string.Empty);
					if (attVal.Length > 0)
					{
						this.ForeColor = System.Drawing.Color.FromArgb(int.Parse(attVal));
					}
					else
					{
						this.ResetForeColor();
					}
				}
			}

			this.Enabled = InputUtil.Read(node, "enabled", true);

			// Enum.Parse is case-sensitive here and throws on an unknown name. A malformed value
			// stops the whole load.
			attVal = InputUtil.Read(node, "visibility", string.Empty);
			if (attVal.Length > 0)
			{
				this.Visibility = (Visibility)Enum.Parse(typeof(Visibility), attVal);
			}
			else
			{
				this.Visibility = Visibility.Visible;
			}

			this.ToolTipText = InputUtil.Read(node, "toolTipText", string.Empty);
			this.ErrorText = InputUtil.Read(node, "errorText", string.Empty);

			if ((exclusions & ExcludedProperties.TabStop) == 0)
			{
				this.TabStop = InputUtil.Read(node, "tabStop", false);
			}
			if ((exclusions & ExcludedProperties.Break) == 0)
			{
				attVal = InputUtil.Read(node, "break", string.Empty);
				if (attVal.Length > 0)
				{
					this.Break = (BreakType)Enum.Parse(typeof(BreakType), attVal);
				}
				else
				{
					this.Break = BreakType.None;
				}
			}

			if ((exclusions & ExcludedProperties.Height) == 0)
			{
				// The element size is read before the outer size. When not initializing, the
				// Height setter may reset ElementHeight if the sign of Height flips while the
				// alignment is Spread.
				attVal = InputUtil.Read(node, "elementHeight", string.Empty);
				if (attVal.Length > 0)
				{
					this.ElementHeight = int.Parse(attVal);
				}
				else
				{
					// With ExcludedProperties.Reset, a missing elementHeight keeps whatever the
					// subclass already set instead of restoring the default.
					if ((exclusions & ExcludedProperties.Reset) == 0)
					{
						this.ResetElementHeight();
					}
				}

				attVal = InputUtil.Read(node, "height", string.Empty);
				if (attVal.Length > 0)
				{
					this.Height = int.Parse(attVal);
				}
				else
				{
					this.ResetHeight();
				}

				attVal = InputUtil.Read(node, "verticalAlign", string.Empty);
				if (attVal.Length > 0)
				{
					this.VerticalAlign = (InputContentAlignment)Enum.Parse(typeof(InputContentAlignment), attVal);
				}
				else
				{
					this.VerticalAlign = InputContentAlignment.NotSet;
				}
			}

			if ((exclusions & ExcludedProperties.Width) == 0)
			{
				// This mirrors the height group. ElementWidth comes before Width, which can reset
				// it on a sign change under Spread.
				attVal = InputUtil.Read(node, "elementWidth", string.Empty);
				if (attVal.Length > 0)
				{
					this.ElementWidth = int.Parse(attVal);
				}
				else
				{
					if ((exclusions & ExcludedProperties.Reset) == 0)
					{
						this.ResetElementWidth();
					}
				}

				attVal = InputUtil.Read(node, "width", string.Empty);
				if (attVal.Length > 0)
				{
					this.Width = int.Parse(attVal);
				}
				else
				{
					this.ResetWidth();
				}

				attVal = InputUtil.Read(node, "horizontalAlign", string.Empty);
				if (attVal.Length > 0)
				{
					this.HorizontalAlign = (InputContentAlignment)Enum.Parse(typeof(InputContentAlignment), attVal);
				}
				else
				{
					this.HorizontalAlign = InputContentAlignment.NotSet;
				}
			}

			if ((exclusions & ExcludedProperties.Padding) == 0)
			{
				// Padding uses the invariant culture, so a string saved on one machine parses the
				// same way under any current culture.
				attVal = InputUtil.Read(node, "padding", string.Empty);
				if (attVal.Length > 0)
				{
					TypeConverter converter = TypeDescriptor.GetConverter(typeof(Padding));
					this.Padding = (Padding)converter.ConvertFromString(null, CultureInfo.InvariantCulture, attVal);
				}
				else
				{
					this.ResetPadding();
				}
			}
		}

		/// <summary>
		/// Writes only values that differ from their defaults, so a default component produces
		/// almost no attributes. The load side depends on this by resetting absent attributes.
		/// </summary>
		internal void SaveCommonProperties(XmlWriter writer, ExcludedProperties exclusions)
		{
			if ((exclusions & ExcludedProperties.Name) == 0)
			{
				InputUtil.Write(writer, "name", this.Name, string.Empty);
			}

			// Only a string Tag is written. Other Tag types are silently lost in a save/load round
			// trip.
			if (this.Tag is string)
			{
				InputUtil.Write(writer, "tag", (string)this.Tag, string.Empty);
			}

			if ((exclusions & ExcludedProperties.Text) == 0)
			{
				InputUtil.Write(writer, "text", this.Text, string.Empty);
			}
			if ((exclusions & ExcludedProperties.Data) == 0)
			{
				InputUtil.Write(writer, "disableOnNoData", this.DisableOnNoData, true);
			}

			if ((exclusions & ExcludedProperties.Font) == 0)
			{
				if (this.Font != null)
				{
					TypeConverter converter = TypeDescriptor.GetConverter(typeof(Font));
					string fontString = converter.ConvertToString(null, CultureInfo.InvariantCulture, this.Font);
					writer.WriteAttributeString("font", fontString);
				}

				InputUtil.Write(writer, "fontPadding", this.FontPadding, false);

				// Color is written as ToArgb in eight uppercase hex digits, for example opaque red
				// becomes "FFFF0000". An empty color writes nothing and loads back as Empty.
				if (this.ShouldSerializeForeColor())
				{
					writer.WriteAttributeString("foreColor0x", this.ForeColor.ToArgb().ToString("X8"));
				}
			}

			InputUtil.Write(writer, "enabled", this.Enabled, true);

			if (this.Visibility != Visibility.Visible)
			{
				writer.WriteAttributeString("visibility", this.Visibility.ToString());
			}

			InputUtil.Write(writer, "toolTipText", this.ToolTipText, string.Empty);
			InputUtil.Write(writer, "errorText", this.ErrorText, string.Empty);

			if ((exclusions & ExcludedProperties.TabStop) == 0)
			{
				InputUtil.Write(writer, "tabStop", this.TabStop, false);
			}
			if ((exclusions & ExcludedProperties.Break) == 0)
			{
				if (this.Break != BreakType.None)
				{
					writer.WriteAttributeString("break", this.Break.ToString());
				}
			}

			if ((exclusions & ExcludedProperties.Height) == 0)
			{
				// ShouldSerializeElementHeight skips the value when Spread with a fixed Height
				// would reject it on load anyway.
				if (this.ShouldSerializeElementHeight())
				{
					writer.WriteAttributeString("elementHeight", this.ElementHeight.ToString());
				}
				if (this.ShouldSerializeHeight())
				{
					writer.WriteAttributeString("height", this.Height.ToString());
				}
				if (this.VerticalAlign != InputContentAlignment.NotSet)
				{
					writer.WriteAttributeString("verticalAlign", this.VerticalAlign.ToString());
				}
			}

			if ((exclusions & ExcludedProperties.Width) == 0)
			{
				if (this.ShouldSerializeElementWidth())
				{
					writer.WriteAttributeString("elementWidth", this.ElementWidth.ToString());
				}
				if (this.ShouldSerializeWidth())
				{
					writer.WriteAttributeString("width", this.Width.ToString());
				}
				if (this.HorizontalAlign != InputContentAlignment.NotSet)
				{
					writer.WriteAttributeString("horizontalAlign", this.HorizontalAlign.ToString());
				}
			}

			if ((exclusions & ExcludedProperties.Padding) == 0)
			{
				if (this.ShouldSerializePadding())
				{
					TypeConverter converter = TypeDescriptor.GetConverter(typeof(Padding));
					string paddingString = converter.ConvertToString(null, CultureInfo.InvariantCulture, this.Padding);
					writer.WriteAttributeString("padding", paddingString);
				}
			}
		}

		internal virtual void Load(XmlNode node)
		{
		}

		internal virtual void Save(XmlWriter writer)
		{
		}

		#endregion

		#region D A T A B I N D I N G

		#region IBindableComponent Members

		/// <summary>
		/// Only a real change notifies, because OnBindingContextChanged rebinds every binding and
		/// recurses into children.
		/// </summary>
		BindingContext IBindableComponent.BindingContext
		{
			get { return this.BindingContext; }
			set
			{
				if (_bindingContext != value)
				{
					_bindingContext = value;
					this.OnBindingContextChanged();
				}
			}			
		}

		ControlBindingsCollection IBindableComponent.DataBindings
		{
			get { return this.DataBindings; }
		}

		#endregion

		#region D A T A B I N D I N G   C O L L E C T I O N

		/// <summary>
		/// Gets a reference to the collection of data bindings for the component.
		/// </summary>
		[C1Category("Data")]
		[C1Description("InputComponent.DataBindings", "Gets a reference to the collection of data bindings for the component.")]
		[ParenthesizePropertyName(true)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public ControlBindingsCollection DataBindings
		{
			// Created lazily. The change handler is attached once at creation, so it is missing
			// for subclasses whose ShouldAttachBindingEvents is false at that moment.
			get
			{
				if (_dataBindings == null)
				{
					_dataBindings = new ControlBindingsCollection(this);

					if (this.ShouldAttachBindingEvents)
					{
						_dataBindings.CollectionChanged += new CollectionChangeEventHandler(OnDataBindingsCollectionChanged);
					}
				}
				return _dataBindings;
			}
		}

		#endregion

		#region D A T A B I N D I N G   P R O P E R T I E S

		/// <summary>
		/// Gets or sets the bound data value associated with this component.
		/// </summary>
		[C1Category("Data")]
		[C1Description("InputComponent.BoundValue", "Gets or sets the bound data value associated with this component.")]
		[Bindable(true)]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public virtual object BoundValue
		{
			get { return this.Text; }
			// Null is normalized to DBNull so that a cleared data value compares equal to an
			// unbound one and no redundant Text write happens.
			set
			{
				if (value == null)
				{
					value = DBNull.Value;
				}

				if (!Object.Equals(this.BoundValue, value))
				{
					// Non-string values are formatted with the current culture, for example 3.5
					// becomes "3,5" under a German culture. DBNull is IConvertible and formats to
					// an empty string. Non-convertible objects also clear the text.
					if (value is string)
					{
						this.Text = (string)value;
					}
					else if (value is IConvertible)
					{
						this.Text = ((IConvertible)value).ToString(CultureInfo.CurrentCulture);
					}
					else
					{
						this.Text = string.Empty;
					}
				}
			}
		}

		/// <summary>
		/// The data source object for this input component.
		/// </summary>
		[C1Category("Data")]
		[C1Description("InputComponent.DataSource", "The data source object for this input component.")]
		[AttributeProvider(typeof(IListSource))]
		[RefreshProperties(RefreshProperties.Repaint)]
		[MergableProperty(false)]
		[DefaultValue(null)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public virtual object DataSource
		{
			get { return _dataSource; }
			set
			{
				// If binding with the current member throws, for example because the new source
				// lacks that field, the source is rebound with no member, which leaves it stored
				// but unbound.
				if (_dataSource != value)
				{
					try
					{
						this.UpdateDataBinding(value, _dataMember);
					}
					catch
					{
						this.UpdateDataBinding(value, string.Empty);
					}
				}
			}
		}

		/// <summary>
		/// The field of the data source to which this component is bound.
		/// </summary>
		[C1Category("Data")]
		[C1Description("InputComponent.DataField", "The field of the data source to which this component is bound.")]
		[DefaultValue("")]
		[Editor("System.Windows.Forms.Design.DataMemberFieldEditor, System.Design", typeof(UITypeEditor))]
		[MergableProperty(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public virtual string DataField
		{
			get { return _dataMember; }
			set
			{
				if (value == null)
				{
					value = string.Empty;
				}

				// With no source set, the member is only remembered. It takes effect when
				// DataSource is assigned later.
				if (_dataMember != value)
				{
					if (_dataSource != null)
					{
						try
						{
							this.UpdateDataBinding(_dataSource, value);
						}
						catch
						{
							this.UpdateDataBinding(_dataSource, string.Empty);
						}
					}
					else
					{
						_dataMember = value;
					}
				}
			}
		}

		/// <summary>
		/// Indicates whether the component should be disabled when it is bound to an empty data source, i.e. when CurrencyManager.Count = 0.
		/// </summary>
		[C1Category("Behavior")]
		[C1Description("InputComponent.DisableOnNoData", "Indicates whether the component should be disabled when it is bound to an empty data source, i.e. when CurrencyManager.Count = 0.")]
		[DefaultValue(true)]
		public virtual bool DisableOnNoData
		{
			get { return this.XInputElement.DisableOnNoData; }
			set
			{
				if (this.XInputElement.DisableOnNoData != value)
				{
					this.XInputElement.DisableOnNoData = value;
					this.EnforceDisableOnNoData();
				}
			}
		}

		internal ControlBindingsCollection DataBindingsInner
		{
			get { return _dataBindings; }
		}

		/// <summary>
		/// True only when the property binding returned by GetDataBinding exists and is currently
		/// active. An added but unresolved binding does not count.
		/// </summary>
		internal bool HasActiveBinding
		{
			get
			{
				if (_dataBindings != null)
				{
					Binding boundValue = this.GetDataBinding(_dataBindings);
					if (boundValue != null && boundValue.IsBinding)
					{
						return true;
					}
				}

				return false;
			}
		}

		#endregion

		#region binding context

		internal BindingContext BindingContextInner
		{
			get { return _bindingContext; }
		}

		/// <summary>
		/// A locally assigned context takes precedence over the panel's context. Without either it
		/// is null, and bindings cannot resolve.
		/// </summary>
		internal BindingContext BindingContext
		{
			get
			{
				if (_bindingContext != null)
				{
					return _bindingContext;
				}

				if (_ip != null)
				{
					return ((Control)_ip).BindingContext;
				}

				return null;
			}
		}

		/// <summary>
		/// Rebinds this component's bindings to the current context, then pushes the change to
		/// children that have no context of their own. Children with a local context keep it.
		/// </summary>
		internal virtual void OnBindingContextChanged()
		{
			// updating the context of the bindings:
			if (_dataBindings != null)
			{
				for (int i = 0; i < _dataBindings.Count; i++)
				{
					Binding binding = _dataBindings[i];

					// skip bindings to a binding source that has no data source of its own:
					BindingSource bs = binding.DataSource as BindingSource;
					if (bs == null || bs.DataSource != null)
					{
						// other bindings are updated either from our own local binding context or from the parent component:
						BindingContext.UpdateBinding(this.BindingContext, binding);
					}
				}
			}

			InputComponentCollection comps = this.GetComponents();
			if (comps != null)
			{
				foreach (InputComponent comp in comps)
				{
					if (comp.BindingContextInner == null)
					{
						comp.OnBindingContextChanged();
					}
				}
			}
		}

		#endregion

		#region virtual binding helpers

		/// <summary>
		/// Subclasses override this when a property other than BoundValue carries the primary
		/// binding. Disable-on-no-data and the DataSource/DataField sync both follow that choice.
		/// </summary>
		internal virtual Binding GetDataBinding(ControlBindingsCollection dataBindings)
		{
			return dataBindings["BoundValue"];
		}

		/// <summary>
		/// Replaces every binding that pointed at prevDataSource with an equivalent binding to
		/// dataSource. Property name and member are kept.
		/// </summary>
		internal virtual void UpdateDataSource(object dataSource, object prevDataSource)
		{
			// rebinding all bindings of the previous data source to the new one:
			if (_dataBindings != null)
			{
				// The loop walks backwards because each match is removed and a new binding is
				// appended at the end. That way the new bindings lie past the cursor and are never
				// revisited.
				for (int i = _dataBindings.Count - 1; i >= 0; i--)
				{
					Binding oldBinding = _dataBindings[i];
					if (oldBinding.DataSource == prevDataSource)
					{
						_dataBindings.RemoveAt(i);
						_dataBindings.Add(new Binding(oldBinding.PropertyName, dataSource, oldBinding.BindingMemberInfo.BindingMember));
					}
				}
			}
		}

		#endregion

		#region data binding "privates"

		/// <summary>
		/// At most one BoundValue binding exists, so the old one is removed first. Adding a second
		/// binding for the same property would throw.
		/// </summary>
		private void UpdateDataBinding(object dataSource, string dataMember)
		{
			// removing any "BoundValue" binding;
			if (_dataBindings != null)
			{
				Binding binding = _dataBindings["BoundValue"];
				if (binding != null)
				{
					_dataBindings.Remove(binding);
				}
			}

			// adding new "BoundValue" binding if the element becomes bound to the selected datasource/datamember:
			if (dataSource != null && dataMember.Length > 0)
			{
				this.DataBindings.Add(new Binding("BoundValue", dataSource, dataMember));
			}
			else
			{
				// no binding needed; just update the members with no side-effects:
				_dataSource = dataSource;
				_dataMember = dataMember;
			}
		}

		/// <summary>
		/// This is the same check as EnforceDisableOnNoData, but it also subscribes to currency
		/// events and recurses through the child tree. Children are visited even when this
		/// component has no binding.
		/// </summary>
		internal void EnforceComponentsToDisableOnNoData()
		{
			if (!this.IsDisposed && _dataBindings != null)
			{
				Binding binding = this.GetDataBinding(_dataBindings);
				if (binding != null)
				{
					BindingManagerBase bmb = binding.BindingManagerBase;
					if (bmb != null && !this.DesignMode)
					{
						this.UpdateElements(bmb);
						if (this.ShouldAttachBindingEvents)
						{
							this.AttachBindingEvents(bmb);
						}
					}
				}
			}

			InputComponentCollection comps = this.GetComponents();
			if (comps != null)
			{
				foreach (Object comp in comps)
				{
					((InputComponent)comp).EnforceComponentsToDisableOnNoData();
				}
			}
		}

		internal void EnforceDisableOnNoData()
		{
			if (!this.IsDisposed && _dataBindings != null)
			{
				Binding binding = this.GetDataBinding(_dataBindings);
				if (binding != null)
				{
					BindingManagerBase bmb = binding.BindingManagerBase;
					if (bmb != null && !this.DesignMode)
					{
						this.UpdateElements(bmb);
					}
				}
			}
		}

		/// <summary>
		/// Disables the element while the bound list is empty or has no current row, that is, Count
		/// 0 or Position -1. It re-enables it once data returns.
		/// </summary>
		private void UpdateElements(BindingManagerBase bmb)
		{
			if (this.XInputElement.DisableOnNoData && bmb != null &&
				(bmb.Count == 0 || bmb.Position == -1))
			{
				// WasEnabled is captured only on the first transition. Repeated empty
				// notifications therefore cannot overwrite the user's setting with the forced
				// false.
				if (!this.XInputElement.DisabledAfterBinding)
				{
					this.XInputElement.DisabledAfterBinding = true;
					this.XInputElement.WasEnabled = this.XInputElement.Enabled;
					this.XInputElement.Enabled = false;
				}
			}
			else
			{
				if (this.XInputElement.DisabledAfterBinding)
				{
					this.XInputElement.DisabledAfterBinding = false;
					// Restores the user's setting, which the Enabled setter may have changed
					// meanwhile, rather than forcing true.
					this.XInputElement.Enabled = this.XInputElement.WasEnabled;
				}
			}
		}

		#endregion

		#region attaching to binding events

		/// <summary>
		/// Unsubscribing before subscribing keeps exactly one handler, however often this is called
		/// for the same manager. A CurrencyManager is watched through ItemChanged, and any other
		/// manager through PositionChanged.
		/// </summary>
		private void AttachBindingEvents(BindingManagerBase bmb)
		{
			if (bmb is CurrencyManager)
			{
				((CurrencyManager)bmb).ItemChanged -= new ItemChangedEventHandler(OnItemChanged);
				((CurrencyManager)bmb).ItemChanged += new ItemChangedEventHandler(OnItemChanged);
			}
			else
			{
				bmb.PositionChanged -= new EventHandler(OnPositionChanged);
				bmb.PositionChanged += new EventHandler(OnPositionChanged);
			}
		}

		/// <summary>
		/// Keeps DataSource, DataField, event subscriptions and the disabled state in step with the
		/// bindings collection, whether it was changed through these properties or directly through
		/// DataBindings.
		/// </summary>
		private void OnDataBindingsCollectionChanged(object sender, CollectionChangeEventArgs e)
		{
			Binding removing = e.Element as Binding;

			if (e.Action == CollectionChangeAction.Remove && removing != null)
			{
				// Handlers are detached from the removed binding's manager so a discarded manager
				// no longer drives this component.
				BindingManagerBase bmb = removing.BindingManagerBase;
				if (bmb != null && !this.DesignMode)
				{
					if (bmb is CurrencyManager)
					{
						((CurrencyManager)bmb).ItemChanged -= new ItemChangedEventHandler(OnItemChanged);
					}
					else
					{
						bmb.PositionChanged -= new EventHandler(OnPositionChanged);
					}
				}
			}

			Binding boundValue = this.GetDataBinding(this.DataBindings);
			if (boundValue != null)
			{
				// finding out whether there has been a change in the boundValue binding:
				if (removing == null || boundValue == removing)
				{
					if (this.ShouldUpdateDataSource)
					{
						// in reality, we can't have multiple bindings for one property;
						// if this.GetDataBinding() returned an existing binding, it is
						// in fact the binding that triggered the event:
						this._dataSource = boundValue.DataSource;
						this._dataMember = boundValue.BindingMemberInfo.BindingMember;
					}

					BindingManagerBase bmb = boundValue.BindingManagerBase;
					if (bmb != null && !this.DesignMode)
					{
						// only attach binding events:
						this.AttachBindingEvents(bmb);

						// also, check conditions:
						this.UpdateElements(bmb);

						// Returning early skips nothing else. It only avoids the fallthrough at
						// the end of the method.
						return;
					}
				}
			}
			else
			{
				// checking, if the dataSource and dataField properties should
				// change because the boundValue binding has been deleted:
				if (this.ShouldUpdateDataSource)
				{
					this._dataSource = null;
					this._dataMember = "";
				}

				// re-enabling the element if the binding disabled it:
				this.UpdateElements(null);
			}
		}

		private void OnPositionChanged(object sender, EventArgs e)
		{
			this.EnforceDisableOnNoData();
		}

		private void OnItemChanged(object sender, ItemChangedEventArgs e)
		{
			this.EnforceDisableOnNoData();
		}

		#endregion

		#endregion

		#region Core properties

		/// <summary>
		/// Gets a value indicating whether the component is being disposed or has been disposed.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool IsDisposed
		{
			get { return _disposed; }
		}

		/// <summary>
		/// Gets the parent <see cref="C1InputPanel"/> component.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public C1InputPanel InputPanel
		{
			get { return _ip; }
			// A null assignment is ignored, so a component cannot be detached from its panel
			// through this setter.
			internal set
			{
				if (value != null)
				{
					this.SetInputPanel(value);
				}
			}
		}

		/// <summary>
		/// Gets the parent <see cref="InputComponent"/> of this component.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public Object Parent
		{
			get { return _owner; }
		}

		/// <summary>
		/// Gets a value indicating whether the component has input focus.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public virtual bool Focused
		{
			get { return _xInputElement.IsFocused; }
		}

		/// <summary>
		/// Gets or sets the name of the component.
		/// </summary>
		[Browsable(false)]
		public string Name
		{
			get
			{
				// A sited component reports its designer site name. ID always returns the locally
				// stored name, which is what Create fills from XML.
				if (this.Site != null)
				{
					return this.Site.Name;
				}
				return _name;
			}
			set
			{
				_name = value != null ? value : string.Empty;
			}
		}

		internal string ID
		{
			get { return _name; }
		}

		#endregion

		#region Layout properties
	
		/// <summary>
		/// The height of the inner element.
		/// </summary>
		[Localizable(true)]
		[C1Category("Layout")]
		[C1Description("InputComponent.ElementHeight", "The height of the inner element.")]
		public virtual int ElementHeight
		{
			get { return _elementHeight; }
			set
			{
				// A non-negative element height is rejected without an error while a fixed Height
				// is spread vertically, since Spread sizes the element itself. During
				// initialization any value is accepted so that load order does not matter.
				if (!this.Initializing && 
					value >= 0 && this.Height >= 0 && 
					this.EffectiveVerticalAlign == InputContentAlignment.Spread)
				{
					// illegal mode, return
					return;
				}

				_elementHeight = value;

				// Any negative value means automatic and is passed on as exactly -1.
				if (value < 0)
				{
					this.XInputElement.ElementHeight = -1;
				}
				else
				{
					this.XInputElement.ReapplyTheme();
					this.XInputElement.SetDirty();
				}
			}
		}

		/// <summary>
		/// Indicates whether the ElementHeight property should be serialized.
		/// </summary>
		protected virtual bool ShouldSerializeElementHeight()
		{
			// Matches the setter's rule. A value the setter would refuse is not persisted.
			return this.ElementHeight != this.DefaultElementHeight &&
				(this.Height == -1 || this.EffectiveVerticalAlign != InputContentAlignment.Spread);
		}

		/// <summary>
		/// Resets the ElementHeight property to its default value.
		/// </summary>
		protected virtual void ResetElementHeight()
		{
			this.ElementHeight = this.DefaultElementHeight;
		}

		/// <summary>
		/// Denotes the reset value of the ElementHeight property.
		/// </summary>
		protected virtual int DefaultElementHeight
		{
			get { return -1; }
		}

		/// <summary>
		/// The width of the inner element.
		/// </summary>
		[Localizable(true)]
		[C1Category("Layout")]
		[C1Description("InputComponent.ElementWidth", "The width of the inner element.")]
		public virtual int ElementWidth
		{
			get { return _elementWidth; }
			set
			{
				// Same rule as ElementHeight, applied to width and horizontal Spread.
				if (!this.Initializing && 
					value >= 0 && this.Width >= 0 && 
					this.EffectiveHorizontalAlign == InputContentAlignment.Spread)
				{
					// illegal mode, return;
					return;
				}

				_elementWidth = value;
				
				if (value < 0)
				{
					this.XInputElement.ElementWidth = -1;
				}
				else
				{
					this.XInputElement.ReapplyTheme();
					this.XInputElement.SetDirty();
				}
			}
		}

		/// <summary>
		/// Indicates whether the ElementWidth property should be serialized.
		/// </summary>
		protected virtual bool ShouldSerializeElementWidth()
		{
			return this.ElementWidth != this.DefaultElementWidth &&
				(this.Width == -1 || this.EffectiveHorizontalAlign != InputContentAlignment.Spread);
		}

		/// <summary>
		/// Resets the ElementWidth property to its default value.
		/// </summary>
		protected virtual void ResetElementWidth()
		{
			this.ElementWidth = this.DefaultElementWidth;
		}

		/// <summary>
		/// Denotes the reset value of the ElementWidth property.
		/// </summary>
		protected virtual int DefaultElementWidth
		{
			get { return -1; }
		}

		/// <summary>
		/// The height of the component.
		/// </summary>
		/// <remarks>
		/// Set to -1 to let the component calculate it automatically.
		/// </remarks>
		[Localizable(true)]
		[RefreshProperties(RefreshProperties.Repaint)]
		[C1Category("Layout")]
		[C1Description("InputComponent.Height", "The height of the component. Set to -1 to let the component calculate it automatically.")]
		public virtual int Height
		{
			get { return _height; }
			set
			{
				// find out whether the VerticalAlign element may be affected:
				bool old = false;
				// Only a sign change of Height, between automatic and fixed, can make the current
				// ElementHeight invalid. For example, going from -1 to 30 under Spread resets
				// ElementHeight after the new height is stored.
				if (!this.Initializing && this.Height < 0 ^ value < 0)
				{
					old = (this.EffectiveVerticalAlign == InputContentAlignment.Spread);
				}

				_height = value;
				if (value < 0)
				{
					this.XInputElement.Height = -1;
				}
				else
				{
					this.XInputElement.ReapplyTheme();
					this.XInputElement.SetDirty();
				}

				// The reset must come after _height is assigned, so the ElementHeight setter sees
				// the new Height.
				if (old)
				{
					this.ResetElementHeight();
				}
			}
		}

		/// <summary>
		/// Indicates whether the Height property should be serialized.
		/// </summary>
		protected virtual bool ShouldSerializeHeight()
		{
			return this.Height != this.DefaultHeight;
		}

		/// <summary>
		/// Resets the Height property to its default value.
		/// </summary>
		protected virtual void ResetHeight()
		{
			this.Height = this.DefaultHeight;
		}

		/// <summary>
		/// Denotes the reset value of the Height property.
		/// </summary>
		protected virtual int DefaultHeight
		{
			get { return -1; }
		}

		/// <summary>
		/// The width of the component.
		/// </summary>
		/// <remarks>
		/// Set to -1 to have the component calculate it automatically.
		/// </remarks>
		[Localizable(true)]
		[RefreshProperties(RefreshProperties.Repaint)]
		[C1Category("Layout")]
		[C1Description("InputComponent.Width", "The width of the component. Set to -1 to have the component calculate it automatically.")]
		public virtual int Width
		{
			get { return _width; }
			set
			{
				// find out whether the EffectiveHorizontalAlign element may be affected:
				bool old = false;
				// Mirrors Height. A switch between automatic (negative) and fixed width under
				// horizontal Spread resets ElementWidth.
				if (!this.Initializing && this.Width < 0 ^ value < 0)
				{
					old = (this.EffectiveHorizontalAlign == InputContentAlignment.Spread);
				}

				_width = value;
				if (value < 0)
				{
					this.XInputElement.Width = -1;
				}
				else
				{
					this.XInputElement.ReapplyTheme();
					this.XInputElement.SetDirty();
				}

				if (old)
				{
					this.ResetElementWidth();
				}
			}
		}

		/// <summary>
		/// Indicates whether the Width property should be serialized.
		/// </summary>
		protected virtual bool ShouldSerializeWidth()
		{
			return this.Width != this.DefaultWidth;
		}

		/// <summary>
		/// Resets the Width property to its default value.
		/// </summary>
		protected virtual void ResetWidth()
		{
			this.Width = this.DefaultWidth;
		}

		/// <summary>
		/// Denotes the reset value of the Width property.
		/// </summary>
		protected virtual int DefaultWidth
		{
			get { return -1; }
		}

		/// <summary>
		/// Gets or sets how content is horizontally aligned within the InputComponent.
		/// </summary>
		[Localizable(true)]
		[DefaultValue(InputContentAlignment.NotSet)]
		[C1Category("Layout")]
		[C1Description("InputComponent.HorizontalAlign", "Gets or sets how content is horizontally aligned within the InputComponent.")]
		[RefreshProperties(RefreshProperties.Repaint)]
		public virtual InputContentAlignment HorizontalAlign
		{
			get { return _style.HorizontalAlign; }
			set
			{
				if (this.Initializing)
				{
					_style.HorizontalAlign = value;
				}
				else
				{
					// When not initializing, ElementWidth is reset whenever the effective
					// alignment enters or leaves Spread, so a width that is invalid under Spread
					// does not persist.
					bool old = (this.EffectiveHorizontalAlign == InputContentAlignment.Spread);
					_style.HorizontalAlign = value;
					if (old ^ (this.EffectiveHorizontalAlign == InputContentAlignment.Spread))
					{
						this.ResetElementWidth();
					}
				}
			}
		}

		/// <summary>
		/// Gets the content horizontal alignment "in an non-aligned state."
		/// </summary>
		protected virtual InputContentAlignment NotSetHorizontalAlign
		{
			get { return InputContentAlignment.Spread; }
		}

		/// <summary>
		/// NotSet resolves to the subclass's NotSetHorizontalAlign, which defaults to Spread. The
		/// sizing rules always test this resolved value, not HorizontalAlign itself.
		/// </summary>
		internal InputContentAlignment EffectiveHorizontalAlign
		{
			get
			{
				InputContentAlignment align = this.HorizontalAlign;
				if (align == InputContentAlignment.NotSet)
				{
					align = this.NotSetHorizontalAlign;
				}

				return align;
			}
		}
		
		/// <summary>
		/// Gets or sets the horizontal alignment of the contents in the component
		/// </summary>
		/// <remarks>
		/// Please note, that the horizontal alignment settings influence only the
		/// inner element of the component, not the surrounding borders and/or decorations.
		/// </remarks>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Obsolete("Use the InputComponent.HorizontalAlign property instead.")]
		public ContentAlignment HorizontalAlignment
		{
			get { return (ContentAlignment)this.HorizontalAlign; }
			set { this.HorizontalAlign = (InputContentAlignment)value; }
		}

		/// <summary>
		/// Gets or sets how content is vertically aligned within the InputComponent.
		/// </summary>
		[Localizable(true)]
		[DefaultValue(InputContentAlignment.NotSet)]
		[C1Category("Layout")]
		[C1Description("InputComponent.VerticalAlign", "Gets or sets how content is vertically aligned within the InputComponent.")]
		[RefreshProperties(RefreshProperties.Repaint)]
		public virtual InputContentAlignment VerticalAlign
		{
			get { return _style.VerticalAlign; }
			set
			{
				if (this.Initializing)
				{
					_style.VerticalAlign = value;
				}
				else
				{
                    // Same flip rule as HorizontalAlign, resetting ElementHeight.
                    bool old = (this.EffectiveVerticalAlign == InputContentAlignment.Spread);
					_style.VerticalAlign = value;
					if (old ^ (this.EffectiveVerticalAlign == InputContentAlignment.Spread))
					{
						this.ResetElementHeight();
					}
				}
			}
		}

		/// <summary>
		/// Gets the content vertical alignment "in an non-aligned state."
		/// </summary>
		protected virtual InputContentAlignment NotSetVerticalAlign
		{
			get { return InputContentAlignment.Spread; }
		}

		internal InputContentAlignment EffectiveVerticalAlign
		{
			get
			{
				InputContentAlignment align = this.VerticalAlign;
				if (align == InputContentAlignment.NotSet)
				{
					align = this.NotSetVerticalAlign;
				}

				return align;
			}
		}

		/// <summary>
		/// Gets or sets the vertical alignment of the contents in the InputComponent.
		/// </summary>
		/// <remarks>
		/// Please note, that the vertical alignment settings influence only the
		/// inner element of the component, not the surrounding borders and/or decorations.
		/// </remarks>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Obsolete("Use the InputComponent.VerticalAlign property instead.")]
		public ContentAlignment VerticalAlignment
		{
			get { return (ContentAlignment)this.VerticalAlign; }
			set { this.VerticalAlign = (InputContentAlignment)value; }
		}

		/// <summary>
		/// Specifies padding within the input component.
		/// </summary>
		[Localizable(true)]
		[C1Category("Layout")]
		[C1Description("InputComponent.Padding", "Specifies padding within the input component.")]
		public virtual Padding Padding
		{
			get { return _padding; }
			set
			{
				// Unchanged values are skipped to avoid a theme reapply and relayout.
				if (_padding != value)
				{
					_padding = value;
					this.XInputElement.ReapplyTheme();
					this.XInputElement.SetDirty();
				}
			}
		}

		/// <summary>
		/// Indicates whether the Padding property should be serialized.
		/// </summary>
		protected bool ShouldSerializePadding()
		{
			return this.Padding != this.DefaultPadding;
		}

		/// <summary>
		/// Resets the Padding property to its default value.
		/// </summary>
		protected void ResetPadding()
		{
			this.Padding = this.DefaultPadding;
		}

		/// <summary>
		/// Denotes the reset value of the Padding property.
		/// </summary>
		protected virtual Padding DefaultPadding
		{
			get { return new Padding(0); }
		}

		#endregion

		#region Behavior

		/// <summary>
		/// Indicates whether the component can respond to user interaction.
		/// </summary>
		[C1Category("Behavior")]
		[C1Description("InputComponent.Enabled", "Indicates whether the component can respond to user interaction.")]
		[DefaultValue(true)]
		public virtual bool Enabled
		{
			get
			{
				// While the element is force-disabled by an empty data source, Enabled reports and
				// stores the user's setting in WasEnabled. This way the forced state is never
				// persisted or mistaken for user intent.
				if (!this.XInputElement.DisabledAfterBinding)
				{
					return this.XInputElement.Enabled;
				}
				else
				{
					return this.XInputElement.WasEnabled;
				}
			}
			set
			{
				if (this.XInputElement.DisabledAfterBinding)
				{
					this.XInputElement.WasEnabled = value;
				}
				else
				{
					this.XInputElement.Enabled = value;
				}
			}
		}
		
		/// <summary>
		/// The display state of the component.
		/// </summary>
		[C1Category("Behavior")]
		[C1Description("InputComponent.Visibility", "The display state of the component.")]
		[DefaultValue(Visibility.Visible)]
		public virtual Visibility Visibility
		{
			get { return _visibility; }
			set
			{
				if (_visibility != value)
				{
					_visibility = value;
					// In design mode, or with no panel, the element stays visible so that hidden
					// components remain selectable on the design surface. Only the stored
					// Visibility changes.
					this.XInputElement.Visible = (_ip != null && !_ip.InDesignMode) ? value == Visibility.Visible : true;
					this.XInputElement.SetDirty();
				}
			}
		}

        /// <summary>
        /// Indicates whether the user can give the focus to this component using the TAB key.
        /// </summary>
        [C1Category("Behavior")]
		[C1Description("InputComponent.TabStop", "Indicates whether the user can give the focus to this component using the TAB key.")]
		[DefaultValue(true)]
		public virtual bool TabStop
		{
			get { return this.XInputElement.TabStop; }
			set { this.XInputElement.TabStop = value; }
		}

		/// <summary>
		/// Specifies how the layout should break the flow after the component.
		/// </summary>
		[C1Category("Layout")]
		[C1Description("InputComponent.Break", "Specifies how the layout should break the flow after the component.")]
		[DefaultValue(BreakType.Row)]
		[Localizable(true)]
		public virtual BreakType Break
		{
			get { return this.XInputElement.Break; }
			set { this.XInputElement.Break = value; }
		}

		/// <summary>
		/// The text that appears as a ToolTip for this component (may include HTML tags).
		/// </summary>
		[C1Category("Behavior")]
		[C1Description("InputComponent.ToolTip", "The text that appears as a ToolTip for this component (may include HTML tags).")]
		[DefaultValue("")]
		[Editor("C1.Win.C1InputPanel.Design.ToolTipEditor, C1.Win.C1InputPanel.4.Design, Version=4.0.20191.359", typeof(UITypeEditor))]
		[Localizable(true)]
		public virtual string ToolTipText
		{
			get { return this.XInputElement.ToolTipText; }
			set
			{
				if (value == null)
				{
					value = string.Empty;
				}

				// Changing the tooltip refreshes the panel's tooltip, which may show ErrorText
				// instead when that is non-empty.
				if (value != this.ToolTipText)
				{
					this.XInputElement.ToolTipText = value;
					this.UpdateToolTip();
				}
			}
		}

		/// <summary>
		/// Error description string with optional HTML tags.
		/// </summary>
		[C1Category("Behavior")]
		[C1Description("InputComponent.ErrorText", "Error description string with optional HTML tags.")]
		[DefaultValue("")]
		[Editor("C1.Win.C1InputPanel.Design.ToolTipEditor, C1.Win.C1InputPanel.4.Design, Version=4.0.20191.359", typeof(UITypeEditor))]
		[Localizable(true)]
		public virtual string ErrorText
		{
			get { return this.XInputElement.ErrorText; }
			set
			{
				if (value == null)
				{
					value = string.Empty;
				}

				if (value != this.ErrorText)
				{
					this.XInputElement.ErrorText = value;
					this.UpdateToolTip();
				}
			}
		}

		/// <summary>
		/// User-defined data associated with the object.
		/// </summary>
		[C1Category("Data")]
		[C1Description("InputComponent.Tag", "User-defined data associated with the object.")]
		[DefaultValue(null)]
		[Bindable(true)]
		[Localizable(false)]
		[TypeConverter(typeof(StringConverter))]
		public object Tag
		{
			get { return this.XInputElement.Tag; }
			set { this.XInputElement.Tag = value; }
		}

		#endregion

		#region control surface properties

		/// <summary>
		/// The text associated with this component.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("InputComponent.Text", "The text associated with this component.")]
		[DefaultValue("")]
		[Localizable(true)]
		[Bindable(true)]
		public virtual string Text
		{
			// The base class has no text. Subclasses that hold text override both accessors, and
			// the setter throws here.
			get { return string.Empty; }
			set
			{
				throw new NotSupportedException(Strings.Misc.SettingTextNotSupported);
			}
		}

		/// <summary>
		/// Gets the position of the component within its parent.
		/// </summary>
		[Browsable(false)]
		[C1Description("InputComponent.Bounds", "Gets the position of the component within its parent.")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public Rectangle Bounds
		{
			get { return this.XInputElement.Bounds; }
		}

		#endregion

		#region Style

		/// <summary>
		/// The Font used by the InputComponent.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("InputComponent.Font", "The Font used by the InputComponent.")]
		[Localizable(true)]
		[DefaultValue(null)]
		public Font Font
		{
			get { return _style.Font; }
			set { _style.Font = value; }
		}

		/// <summary>
		/// Indicates whether the InputComponent should use padding to avoid text clipping.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("InputComponent.FontPadding", "Indicates whether the InputComponent should use padding to avoid text clipping.")]
		[Localizable(true)]
		[DefaultValue(false)]
		public virtual bool FontPadding
		{
			get { return _style.FontPadding; }
			set { _style.FontPadding = value; }
		}

		/// <summary>
		/// The Color used to display text in the InputComponent.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("InputComponent.ForeColor", "The Color used to display text in the InputComponent.")]
		public Color ForeColor
		{
			get { return _style.ForeColor; }
			set { _style.ForeColor = value; }
		}

		/// <summary>
		/// Indicates whether the ForeColor property should be serialized.
		/// </summary>
		protected bool ShouldSerializeForeColor()
		{
			return !this.ForeColor.IsEmpty;
		}

		/// <summary>
		/// Resets the ForeColor property to its default value.
		/// </summary>
		protected void ResetForeColor()
		{
			this.ForeColor = System.Drawing.Color.Empty;
		}

		#endregion

		#region Focus Events

		/// <summary>
		/// Fires to validate the contents of a component before it loses focus.
		/// </summary>
		[C1Category("Focus")]
		[C1Description("InputComponent.Validating", "Fires to validate the contents of a component before it loses focus.")]
		public event CancelEventHandler Validating;

		/// <summary>
		/// Fires the <b>Validating</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the Validating event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnValidating(CancelEventArgs e)
		{
			if (this.Validating != null)
			{
				this.Validating(this, e);
			}
		}

		/// <summary>
		/// InValidating is set around the handlers so the element can tell re-entrant work caused
		/// by validation apart from normal input.
		/// </summary>
		internal void RaiseValidating(CancelEventArgs e)
		{
			if (!this.IsDisposed && _xInputElement != null)
			{
				_xInputElement.InValidating = true;
				this.OnValidating(e);
				_xInputElement.InValidating = false;
			}
		}

		/// <summary>
		/// Fires after the contents of a component have been validated.
		/// </summary>
		[C1Category("Focus")]
		[C1Description("InputComponent.Validated", "Fires after the contents of a component have been validated.")]
		public event EventHandler Validated;

		/// <summary>
		/// Fires the <b>Validated</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the Validated event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnValidated(EventArgs e)
		{
			if (this.Validated != null)
			{
				this.Validated(this, e);
			}
		}

		internal void RaiseValidated(EventArgs e)
		{
			if (!this.IsDisposed)
			{
				this.OnValidated(e);
			}
		}

		/// <summary>
		/// Fires when the component receives the focus.
		/// </summary>
		[C1Category("Focus")]
		[C1Description("InputComponent.GotFocus", "Fires when the component receives the focus.")]
		public event EventHandler GotFocus;

		/// <summary>
		/// Fires the <b>GotFocus</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the GotFocus event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnGotFocus(EventArgs e)
		{
			if (this.GotFocus != null)
			{
				this.GotFocus(this, e);
			}
		}

		internal void RaiseGotFocus()
		{
			if (!this.IsDisposed)
			{
				this.OnGotFocus(EventArgs.Empty);
			}
		}

		/// <summary>
		/// Fires when the component loses the focus.
		/// </summary>
		[C1Category("Focus")]
		[C1Description("InputComponent.LostFocus", "Fires when the component loses the focus.")]
		public event EventHandler LostFocus;

		/// <summary>
		/// Fires the <b>LostFocus</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the LostFocus event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnLostFocus(EventArgs e)
		{
			if (this.LostFocus != null)
			{
				this.LostFocus(this, e);
			}
		}

		internal void RaiseLostFocus()
		{
			if (!this.IsDisposed)
			{
				this.OnLostFocus(EventArgs.Empty);
			}
		}

		/// <summary>
		/// Fires when the component is clicked.
		/// </summary>
		[C1Category("Action")]
		[C1Description("InputComponent.Click", "Fires when the component is clicked.")]
		public event EventHandler Click;

		/// <summary>
		/// Fires the <b>Click</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the Click event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnClick(EventArgs e)
		{
			if (this.Click != null)
			{
				this.Click(this, e);
			}
		}

		/// <summary>
		/// Releasing mouse capture before raising the event lets a handler open dialogs or move
		/// focus without the element keeping the mouse.
		/// </summary>
		internal void RaiseClick(bool releaseCapture)
		{
			if (!this.IsDisposed)
			{
				if (releaseCapture)
				{
					NativeMethods.ReleaseCapture();
				}

				this.OnClick(EventArgs.Empty);
			}
		}

		/// <summary>
		/// Fires when the component is double-clicked.
		/// </summary>
		[C1Category("Action")]
		[C1Description("InputComponent.DoubleClick", "Fires when the component is double-clicked.")]
		public event EventHandler DoubleClick;

		/// <summary>
		/// Fires the <b>DoubleClick</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the DoubleClick event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnDoubleClick(EventArgs e)
		{
			if (this.DoubleClick != null)
			{
				this.DoubleClick(this, e);
			}
		}

		internal void RaiseDoubleClick(bool releaseCapture)
		{
			if (!this.IsDisposed)
			{
				if (releaseCapture)
				{
					NativeMethods.ReleaseCapture();
				}

				this.OnDoubleClick(EventArgs.Empty);
			}
		}

		#endregion

		#region Behavior Events

		/// <summary>
		/// Fires when the context menu should appear.
		/// </summary>
		[C1Category("Behavior")]
		[C1Description("InputComponent.ContextMenuShowing", "Fires when the context menu should appear.")]
		public event ContextMenuShowingEventHandler ContextMenuShowing;

		/// <summary>
		/// Fires the <b>ContextMenuShowing</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the ContextMenuShowing event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnContextMenuShowing(ContextMenuShowingEventArgs e)
		{
			if (this.ContextMenuShowing != null)
			{
				this.ContextMenuShowing(this, e);
			}
		}

		internal void RaiseContextMenuShowing(ContextMenuShowingEventArgs e)
		{
			if (!this.IsDisposed)
			{
				this.OnContextMenuShowing(e);
			}
		}

		#endregion

		#region Property Changed Events

		/// <summary>
		/// Fires when the value of the Text property changes.
		/// </summary>
		[C1Category("PropertyChanged", "Property Changed")]
		[C1Description("InputComponent.TextChanged", "Fires when the value of the Text property changes.")]
		public event EventHandler TextChanged;

		/// <summary>
		/// Fires the <b>TextChanged</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the TextChanged event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnTextChanged(EventArgs e)
		{
			if (this.TextChanged != null)
			{
				this.TextChanged(this, e);
			}
		}

		/// <summary>
		/// Every text change also raises BoundValueChanged, because the base BoundValue is the
		/// text. Bindings listening for that event then push the new value.
		/// </summary>
		internal virtual void RaiseTextChanged()
		{
			if (!this.IsDisposed)
			{
				this.OnTextChanged(EventArgs.Empty);
				this.RaiseBoundValueChanged(EventArgs.Empty);
			}
		}

		/// <summary>
		/// Fires when the value of the BoundValue property changes.
		/// </summary>
		[C1Category("PropertyChanged", "Property Changed")]
		[C1Description("InputComponent.BoundValueChanged", "Fires when the value of the BoundValue property changes.")]
		public event EventHandler BoundValueChanged;

		/// <summary>
		/// Fires the <b>BoundValueChanged</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the BoundValueChanged event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnBoundValueChanged(EventArgs e)
		{
			if (this.BoundValueChanged != null)
			{
				this.BoundValueChanged(this, e);
			}
		}

		internal void RaiseBoundValueChanged(EventArgs e)
		{
			if (!this.IsDisposed)
			{
				this.OnBoundValueChanged(EventArgs.Empty);
			}
		}

		/// <summary>
		/// Fires when the user commits changes to the component contents.
		/// </summary>
		[C1Category("Behavior")]
		[C1Description("InputComponent.ChangeCommitted", "Fires when the user commits changes to the component contents.")]
		public event EventHandler ChangeCommitted;

		/// <summary>
		/// Fires the <b>ChangeCommitted</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the ChangeCommitted event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnChangeCommitted(EventArgs e)
		{
			if (this.ChangeCommitted != null)
			{
				this.ChangeCommitted(this, e);
			}
		}

		internal void RaiseChangeCommitted()
		{
			if (!this.IsDisposed)
			{
				this.OnChangeCommitted(EventArgs.Empty);
			}
		}

		/// <summary>
		/// Fires when the user cancels changes to the component contents.
		/// </summary>
		[C1Category("Behavior")]
		[C1Description("InputComponent.ChangeCanceled", "Fires when the user cancels changes to the component contents.")]
		public event EventHandler ChangeCanceled;

		/// <summary>
		/// Fires the <b>ChangeCanceled</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the ChangeCanceled event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnChangeCanceled(EventArgs e)
		{
			if (this.ChangeCanceled != null)
			{
				this.ChangeCanceled(this, e);
			}
		}

		internal void RaiseChangeCanceled()
		{
			if (!this.IsDisposed)
			{
				this.OnChangeCanceled(EventArgs.Empty);
			}
		}

		#endregion

		#region key events

		/// <summary>
		/// Fires when a key is pressed while the component has focus.
		/// </summary>
		[C1Category("Key")]
		[C1Description("InputComponent.KeyDown", "Fires when a key is pressed while the component has focus.")]
		public event KeyEventHandler KeyDown;

		/// <summary>
		/// Fires the <b>KeyDown</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the KeyDown event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnKeyDown(KeyEventArgs e)
		{
			if (this.KeyDown != null)
			{
				this.KeyDown(this, e);
			}
		}

		internal void RaiseKeyDown(KeyEventArgs e)
		{
			if (!this.IsDisposed)
			{
				this.OnKeyDown(e);
			}
		}

		/// <summary>
		/// Fires when a key is pressed while the component has focus.
		/// </summary>
		[C1Category("Key")]
		[C1Description("InputComponent.KeyPress", "Fires when a key is pressed while the component has focus.")]
		public event KeyPressEventHandler KeyPress;

		/// <summary>
		/// Fires the <b>KeyPress</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the KeyPress event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnKeyPress(KeyPressEventArgs e)
		{
			if (this.KeyPress != null)
			{
				this.KeyPress(this, e);
			}
		}

		internal void RaiseKeyPress(KeyPressEventArgs e)
		{
			if (!this.IsDisposed)
			{
				this.OnKeyPress(e);
			}
		}

		/// <summary>
		/// Fires when a key is released while the component has focus.
		/// </summary>
		[C1Category("Key")]
		[C1Description("InputComponent.KeyUp", "Fires when a key is released while the component has focus.")]
		public event KeyEventHandler KeyUp;

		/// <summary>
		/// Fires the <b>KeyUp</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the KeyUp event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnKeyUp(KeyEventArgs e)
		{
			if (this.KeyUp != null)
			{
				this.KeyUp(this, e);
			}
		}

		internal void RaiseKeyUp(KeyEventArgs e)
		{
			if (!this.IsDisposed)
			{
				this.OnKeyUp(e);
			}
		}

		#endregion

		#region mouse events

		/// <summary>
		/// Fires when the mouse enters the bounds of a component.
		/// </summary>
		[C1Category("Mouse")]
		[C1Description("InputComponent.MouseEnter", "Fires when the mouse enters the bounds of a component.")]
		public event EventHandler MouseEnter;

		/// <summary>
		/// Fires the <b>MouseEnter</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the MouseEnter event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnMouseEnter(EventArgs e)
		{
			if (this.MouseEnter != null)
			{
				this.MouseEnter(this, e);
			}
		}

		internal void RaiseMouseEnter(EventArgs e)
		{
			if (!this.IsDisposed)
			{
				this.OnMouseEnter(e);
			}
		}

		/// <summary>
		/// Fires when the mouse leaves the bounds of a component.
		/// </summary>
		[C1Category("Mouse")]
		[C1Description("InputComponent.MouseLeave", "Fires when the mouse leaves the bounds of a component.")]
		public event EventHandler MouseLeave;

		/// <summary>
		/// Fires the <b>MouseLeave</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the MouseLeave event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnMouseLeave(EventArgs e)
		{
			if (this.MouseLeave != null)
			{
				this.MouseLeave(this, e);
			}
		}

		internal void RaiseMouseLeave(EventArgs e)
		{
			if (!this.IsDisposed)
			{
				this.OnMouseLeave(e);
			}
		}

		/// <summary>
		/// Fires when the user presses a mouse button on the component.
		/// </summary>
		[C1Category("Mouse")]
		[C1Description("InputComponent.MouseDown", "Fires when the user presses a mouse button on the component.")]
		public event MouseEventHandler MouseDown;

		/// <summary>
		/// Fires the <b>MouseDown</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the MouseDown event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnMouseDown(MouseEventArgs e)
		{
			if (this.MouseDown != null)
			{
				this.MouseDown(this, e);
			}
		}

		internal virtual void RaiseMouseDown(MouseEventArgs e)
		{
			if (!this.IsDisposed)
			{
				this.OnMouseDown(e);
			}
		}

		/// <summary>
		/// Fires when the user moves the mouse over the component.
		/// </summary>
		[C1Category("Mouse")]
		[C1Description("InputComponent.MouseMove", "Fires when the user moves the mouse over the component.")]
		public event MouseEventHandler MouseMove;

		/// <summary>
		/// Fires the <b>MouseMove</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the MouseMove event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnMouseMove(MouseEventArgs e)
		{
			if (this.MouseMove != null)
			{
				this.MouseMove(this, e);
			}
		}

		internal void RaiseMouseMove(MouseEventArgs e)
		{
			if (!this.IsDisposed)
			{
				this.OnMouseMove(e);
			}
		}

		/// <summary>
		/// Fires when the user releases a mouse button over the component.
		/// </summary>
		[C1Category("Mouse")]
		[C1Description("InputComponent.MouseUp", "Fires when the user releases a mouse button over the component.")]
		public event MouseEventHandler MouseUp;

		/// <summary>
		/// Fires the <b>MouseUp</b> event. Inheritors of the component should use this
		/// method instead of attaching to the event to assure correct raising of the MouseUp event.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnMouseUp(MouseEventArgs e)
		{
			if (this.MouseUp != null)
			{
				this.MouseUp(this, e);
			}
		}

		internal void RaiseMouseUp(MouseEventArgs e)
		{
			if (!this.IsDisposed)
			{
				this.OnMouseUp(e);
			}
		}

		#endregion

		#region Public Methods

		/// <summary>
		/// Sets the input focus to the component.
		/// </summary>
		/// <returns><b>true</b> if the input focus request was successful; otherwise <b>false</b></returns>
		public virtual bool Focus()
		{
			return this.XInputElement.FocusIfAvailable(false);
		}

		#endregion

		#region Misc

		/// <summary>
		/// Sizes are reset before alignments and element sizes. Resetting the alignments can reset
		/// element sizes again, so the element sizes are reset last to be sure they end at their
		/// defaults.
		/// </summary>
		internal void ResetSize()
		{
			this.ResetWidth();
			this.ResetHeight();
			this.HorizontalAlign = InputContentAlignment.NotSet;
			this.VerticalAlign = InputContentAlignment.NotSet;
			this.ResetElementWidth();
			this.ResetElementHeight();
			this.XInputElement.ReapplyTheme();
		}

		internal virtual Control ContainedControl
		{
			get { return null; }
		}

		internal virtual bool ShouldAttachBindingEvents
		{
			get { return true; }
		}

		internal virtual bool ShouldUpdateDataSource
		{
			get { return true; }
		}

		internal virtual bool SupportDoubleClick
		{
			get { return true; }
		}

		internal virtual bool SupportMouseEvents
		{
			get { return true; }
		}

		internal virtual bool HorizontallySizable
		{
			get { return true; }
		}

		internal virtual bool VerticallySizable
		{
			get { return true; }
		}

		internal virtual void UpdateReadOnly()
		{
		}

		/// <summary>
		/// The panel's ReadOnly overrides the element's own flag. Without a panel only the element
		/// flag applies.
		/// </summary>
		internal bool IsReadOnly
		{
			get
			{
				bool readOnly = _ip != null ? _ip.ReadOnly : false;
				if (!readOnly)
				{
					readOnly = this.XInputElement.ElementReadOnly;
				}

				return readOnly;
			}
		}

		internal CustomStyle Style
		{
			get { return _style; }
		}

		/// <summary>
		/// A component without a panel counts as initializing. Layout validation rules, such as the
		/// Spread checks, are therefore skipped until it is attached.
		/// </summary>
		internal bool Initializing
		{
			get { return _ip == null || _ip.Initializing; }
		}

		/// <summary>
		/// Nothing happens without a panel or when ShowToolTips is off. A hosted control shows
		/// ErrorText in preference to ToolTipText.
		/// </summary>
		internal void UpdateToolTip()
		{
			if (_ip != null && _ip.ShowToolTips)
			{
				if (this.ContainedControl != null)
				{
					string tip = this.ErrorText.Length > 0 ? this.ErrorText : this.ToolTipText;
					_ip.SetToolTip(this.ContainedControl, tip);
				}

				_ip.UpdateToolTip();
			}
		}

		#endregion

		internal XInputElement XInputElement
		{
			get { return _xInputElement; }
			set { _xInputElement = value; }
		}
	}
}
