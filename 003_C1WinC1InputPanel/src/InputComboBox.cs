/*
 * A combo-box input component that either holds its own list of options or mirrors a bound list
 * obtained as a CurrencyManager from the panel's BindingContext. Setting DataSource, DisplayMember
 * or ValueMember leads into UpdateBindings, which resolves the manager and the display and value
 * property descriptors, moves the list and position handlers, and then re-checks the items.
 * RefreshItemsFromList compares the bound list with the items by count and text and only marks
 * them out of date; UpdateItems later rebuilds them and restores the selection from
 * prevSelectedValue. The selection itself lives in the underlying element, and SelectedValue,
 * SelectedItem and Text map the selected index back to list rows. Load and Save use the same XML
 * attributes and the same defaults, so a saved combo box loads back unchanged.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Design;
using System.Data;
using System.Windows.Forms;
using System.Xml;
using System.Globalization;

using C1.Win.C1InputPanel.Localization;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Represents a Windows InputComboBox control.
	/// </summary>
	[DefaultEvent("ChangeCommitted")]
	public class InputComboBox : InputDropDown
	{
		/// <summary>
		/// Initializes a new instance of the InputComboBox class.
		/// </summary>
		public InputComboBox()
		{
		}

		//------------------------------------------------------------------------------
		internal override void CreateElement()
		{
			// The properties below reach this element through the XInputComboBox cast, so the
			// element created here has to be an XInputComboBox.
			XInputElement = new XInputComboBox(this);
		}

		//------------------------------------------------------------------------------
		internal override void CreateCollection()
		{
			// One collection serves both modes: it holds hand-made options when unbound and is
			// rebuilt from the bound list by UpdateItems when bound.
			this.items = new InputComboBoxItemCollection(this);
		}

		//------------------------------------------------------------------------------
		internal override void ClearCollection()
		{
			this.items.Clear(true);
		}

		//------------------------------------------------------------------------------
		internal override void ClearCollectionOnDesignSurface(IComponentChangeService changeService)
		{
			// Child components clear their own collections first, then the Items change is wrapped
			// in OnComponentChanging and OnComponentChanged so the designer sees the Items
			// property change.
			foreach (InputComponent inputComponent in this.items)
			{
				inputComponent.ClearCollectionOnDesignSurface(changeService);
			}

			PropertyDescriptor descriptor = TypeDescriptor.GetProperties(this).Find("Items", false);
			changeService.OnComponentChanging(this, descriptor);
			this.items.Clear(true);
			changeService.OnComponentChanged(this, descriptor, null, null);
		}

		//------------------------------------------------------------------------------
		internal override InputComponentCollection GetComponents()
		{
			return this.items;
		}

		//------------------------------------------------------------------------------
		internal override C1.Framework.ElementList GetElements()
		{
			// Elements are taken from the drop-down pane rather than from the item collection, so
			// they are the ones currently laid out in the list.
			return this.XInputComboBox.DropDownPane.GetElements();
		}

		//------------------------------------------------------------------------------
		internal override NewItemType[] GetEditorNewTypes()
		{
			// Only group headers and options can be added in the collection editor;
			// GetDefaultNewTypeIndex returns 1, which picks InputOption in this array.
			return new NewItemType[] {
										 NewItemType.InputGroupHeader,
										 NewItemType.InputOption };
		}

		//------------------------------------------------------------------------------
		internal override int GetDefaultNewTypeIndex()
		{
			return 1;
		}

		//------------------------------------------------------------------------------
		internal override string GetEditorCaption()
		{
			return Strings.Misc.ComboBoxCollectionEditor;
		}

		//------------------------------------------------------------------------------
		internal override void Load(XmlNode node)
		{
			// Existing items are removed first, so loading replaces the collection instead of
			// appending the stored items to it.
			this.items.Clear(true);

			// InputComboBox properties :

			LoadCommonProperties(node, ExcludedProperties.None);

			// A missing attribute falls back to the same default that Save leaves out; for
			// example, no dropDownStyle attribute gives DropDown, and an attribute value that is
			// not a member name makes Enum.Parse throw ArgumentException.
			string val = InputUtil.Read(node, "dropDownStyle", string.Empty);
			if (val.Length > 0)
			{
				DropDownStyle = (InputComboBoxStyle)Enum.Parse(typeof(InputComboBoxStyle), val);
			}
			else
			{
				DropDownStyle = InputComboBoxStyle.DropDown;
			}

			val = InputUtil.Read(node, "autoCompleteMode", string.Empty);
			if (val.Length > 0)
			{
				AutoCompleteMode = (InputAutoCompleteMode)Enum.Parse(typeof(InputAutoCompleteMode), val);
			}
			else
			{
				AutoCompleteMode = InputAutoCompleteMode.Append;
			}
			// These defaults (true, 250, 8, false, false, true, false) match the DefaultValue
			// attributes of the properties and the defaults passed to InputUtil.Write in Save.
			AutoEllipsis = InputUtil.Read(node, "autoEllipsis", true);
			MaxLength = InputUtil.Read(node, "maxLength", 250);
			MaxDropDownItems = InputUtil.Read(node, "maxDropDownItems", 8);
			GripHandleVisible = InputUtil.Read(node, "gripHandleVisible", false);
			FormattingEnabled = InputUtil.Read(node, "formattingEnabled", false);
			UpdateListPosition = InputUtil.Read(node, "updateListPosition", true);
			ReadOnly = InputUtil.Read(node, "readOnly", false);
			val = InputUtil.Read(node, "textAlign", string.Empty);
			if (val.Length > 0)
			{
				TextAlign = (HorizontalAlignment)Enum.Parse(typeof(HorizontalAlignment), val);
			}
			else
			{
				TextAlign = System.Windows.Forms.HorizontalAlignment.Left;
			}
			CueBanner = InputUtil.Read(node, "cueBanner", string.Empty);
			val = InputUtil.Read(node, "mismatchValueErrorText", string.Empty);
			if (val.Length > 0)
			{
				MismatchValueErrorText = val;
			}
			else
			{
				// A missing attribute restores the built-in text, which is exactly what
				// ShouldSerializeMismatchValueErrorText treats as the default.
				ResetMismatchValueErrorText();
			}

			// Read items :
			foreach (XmlNode child in node.ChildNodes)
			{
				// Only element nodes become items; whitespace, comments and other node types
				// between them are skipped.
				if (child.NodeType == XmlNodeType.Element)
				{
					// The component is added to the collection before its own Load runs, so it
					// already belongs to this combo box while its properties are read.
					InputComponent inputComp = InputComponent.Create(child, null);
					this.items.Add(inputComp);
					inputComp.Load(child);
				}
			}
		}
		
		//------------------------------------------------------------------------------
		internal override void Save(XmlWriter writer)
		{
			// Write element : 
			writer.WriteStartElement("comboBox");

			// Write InputComboBox properties : 
			SaveCommonProperties(writer, ExcludedProperties.None);
			// Enum-valued attributes are written only when they differ from the defaults Load
			// assumes, which keeps the XML free of default values.
			if (DropDownStyle != InputComboBoxStyle.DropDown)
				writer.WriteAttributeString("dropDownStyle", DropDownStyle.ToString());
			if (AutoCompleteMode != InputAutoCompleteMode.Append)
				writer.WriteAttributeString("autoCompleteMode", AutoCompleteMode.ToString());
			InputUtil.Write(writer, "autoEllipsis", AutoEllipsis, true);
			InputUtil.Write(writer, "maxLength", MaxLength, 250);
			InputUtil.Write(writer, "maxDropDownItems", MaxDropDownItems, 8);
			InputUtil.Write(writer, "gripHandleVisible", GripHandleVisible, false);
			InputUtil.Write(writer, "formattingEnabled", FormattingEnabled, false);
			InputUtil.Write(writer, "updateListPosition", UpdateListPosition, true);
			InputUtil.Write(writer, "readOnly", ReadOnly, false);
			if (TextAlign != System.Windows.Forms.HorizontalAlignment.Left)
				writer.WriteAttributeString("textAlign", TextAlign.ToString());
			InputUtil.Write(writer, "cueBanner", CueBanner, string.Empty);
			if (ShouldSerializeMismatchValueErrorText())
				writer.WriteAttributeString("mismatchValueErrorText", MismatchValueErrorText);

			// Write items :
			foreach (InputComponent item in this.items)
			{
				// Items are written as child elements after every attribute, since an XmlWriter
				// cannot add attributes to an element once child content has been written.
				item.Save(writer);
			}

			// End element : 
			writer.WriteEndElement();
		}

		#region Data

		//------------------------------------------------------------------------------
		[
			C1Description("InputComboBox.DataSource", "The data source object for the InputComboBox."),
			DesignerSerializationVisibility(DesignerSerializationVisibility.Visible),
		]
		public override object DataSource
		{
			get
			{
				return _dataSource;
			}
			set
			{
				// Only IList or IListSource sources are accepted; null is allowed and unbinds the
				// control.
				if (value != null && 
					!(value is IList) && 
					!(value is IListSource))
				{
					throw new ApplicationException(Strings.Misc.UnsupportedDataSource);
				}
				// Assigning an equal source does nothing; otherwise UpdateBindings stores it and
				// rebuilds the binding with the current display member.
				if (!object.Equals(_dataSource, value))
				{
					UpdateBindings(value, this.displayMember, false);
				}
			}
		}

		//------------------------------------------------------------------------------
		[
			C1Category("Data"),
			C1Description("InputComboBox.DisplayMember", "The property to display for this InputComboBox."),
			DefaultValue(""),
			Editor("System.Windows.Forms.Design.DataMemberFieldEditor, System.Design",
			typeof(UITypeEditor))
		]
		public string DisplayMember
		{
			get
			{
				return this.displayMember.BindingMember;
			}
			set
			{
				// Null is normalised to an empty string, so the comparison and BindingMemberInfo
				// always see a string.
				if (value == null)
				{
					value = string.Empty;
				}
				if (this.displayMember.BindingMember != value)
				{
					// UpdateBindings stores the new member and raises DisplayMemberChanged; the
					// member may read back as empty if it cannot be resolved against the source.
					UpdateBindings(_dataSource, new BindingMemberInfo(value), false);
				}
			}
		}

		//------------------------------------------------------------------------------
		[
			C1Category("Data"),
			C1Description("InputComboBox.ValueMember", "The property to use as the actual value for the items in the InputComboBox."),
			DefaultValue(""),
			Editor("System.Windows.Forms.Design.DataMemberFieldEditor, System.Design",
			typeof(UITypeEditor))
		]
		public string ValueMember
		{
			get
			{
				return this.valueMember.BindingMember;
			}
			set
			{
				if (value == null)
				{
					value = string.Empty;
				}
				if (this.valueMember.BindingMember != value)
				{
					// The new member is stored before it is resolved; if resolution fails it is
					// reset to empty below, so ValueMember can read back as empty right after
					// being set to an unknown field.
					this.valueMember = new BindingMemberInfo(value);
					PropertyDescriptor prevValueProperty = this.valuePropertyDesc;
					this.valuePropertyDesc = null;
					// With no display member, the value member is passed to UpdateBindings as the
					// display member, so the same field is both shown and used as the value.
					if (this.displayMember.BindingMember.Length == 0)
					{
						UpdateBindings(_dataSource, this.valueMember, false);
					}
					else if (this.displayManager != null && value.Length > 0)
					{
						// The value field is looked up only on the display member's binding path;
						// list-typed properties are skipped so a nested list cannot become the
						// value.
						if (this.valueMember.BindingPath == this.displayMember.BindingPath)
						{
							foreach (PropertyDescriptor property in this.displayManager.GetItemProperties())
							{
								if (!typeof(IList).IsAssignableFrom(property.PropertyType) &&
									property.Name == this.valueMember.BindingField)
								{
									this.valuePropertyDesc = property;
									break;
								}
							}
						}
						// An unresolved value member is cleared; for example, ValueMember "Id"
						// against rows without an Id property reads back as empty.
						if (this.valuePropertyDesc == null)
						{
							this.valueMember = new BindingMemberInfo("");
						}
					}
					// Listeners are told only when the resolved descriptor changed;
					// RaiseValueMemberChanged resets prevSelectedValue, which is then set to the
					// current value so later comparisons start from it.
					if (this.valuePropertyDesc != prevValueProperty)
					{
						RaiseValueMemberChanged();
						this.prevSelectedValue = SelectedValue;
						RaiseSelectedValueChangedDirect();
					}
				}
			}
		}

		//------------------------------------------------------------------------------
		[
			Bindable(true),
			Browsable(false),
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)
		]
		public object SelectedValue
		{
			get
			{
				// dataValue is non-null only while RaiseSelectedValueChanged writes to the
				// SelectedValue binding, so the binding reads back exactly the value being pushed.
				if (this.dataValue != null)
				{
					return this.dataValue;
				}

				object val = null;
				// Unbound controls return null; bound controls with no selection return
				// DBNull.Value, which SelectValue and UpdateItems treat as no selection.
				if (HasDataManager)
				{
					int index = this.SelectedIndex;
					if (index >= 0)
					{
						// Without a value descriptor the whole list row is the value.
						val = this.displayManager.List[index];
						if (this.valuePropertyDesc != null)
						{
							val = this.valuePropertyDesc.GetValue(val);
						}
					}
					else
					{
						val = DBNull.Value;
					}
				}
				return val;
			}
			set
			{
				// While this flag is set, RaiseSelectedValueChanged does not write the value back
				// to the SelectedValue binding it came from.
				this.selectingValue = true;
				SelectValue(value);
				this.selectingValue = false;
			}
		}

		//------------------------------------------------------------------------------
		[
			Bindable(true),
			Browsable(false),
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)
		]
		public object SelectedItem
		{
			get
			{
				object val = null;
				// Unbound, the selected InputOption is the item; bound, it is the list row at the
				// selected index, or null when nothing is selected.
				if (!HasDataManager)
				{
					val = SelectedOption;
				}
				else
				{
					int index = this.SelectedIndex;
					if (index >= 0)
					{
						val = this.displayManager.List[index];
					}
				}
				return val;
			}
			set
			{
				// Assigning null clears the selection in both modes.
				if (value == null)
				{
					SelectedIndex = -1;
					return;
				}
				if (!HasDataManager)
				{
					// A value that is not an InputOption, or a row that is not in the bound list,
					// is ignored without error.
					InputOption inputOption = value as InputOption;
					if (inputOption != null)
					{
						SelectedOption = inputOption;
					}
				}
				else
				{
					int index = this.displayManager.List.IndexOf(value);
					if (index >= 0)
					{
						SelectedIndex = index;
					}
				}
			}
		}

		//------------------------------------------------------------------------------
		[
			DefaultValue(false),
			C1Category("Data"),
			C1Description("InputComboBox.FormattingEnabled", "Indicates whether formatting is applied to the DisplayMember property of the InputComboBox.")
		]
		public bool FormattingEnabled
		{
			get
			{
				return XInputElement.FormattingEnabled;
			}
			set
			{
				if (XInputElement.FormattingEnabled != value)
				{
					XInputElement.FormattingEnabled = value;
					// GetItemText applies formatting, so the bound texts are compared again and
					// the items flagged out of date if any text changed.
					RefreshItemsFromList();
					RaiseFormattingEnabledChanged();
				}
			}
		}

		//------------------------------------------------------------------------------
		[
			C1Category("Data"),
			DefaultValue(true),
			C1Description("InputComboBox.UpdateListPosition", "Indicates whether the Position property of the underlying CurrencyManager " +
				"should be updated when the SelectedIndex changes.")
		]
		public bool UpdateListPosition
		{
			get
			{
				return XInputElement.UpdateListPosition;
			}
			set
			{
				if (XInputElement.UpdateListPosition != value)
				{
					XInputElement.UpdateListPosition = value;
					// Turning syncing on pushes the current selection into the manager's Position
					// straight away.
					UpdateManagerPosition();
				}
			}
		}

		//------------------------------------------------------------------------------
		internal bool HasDataManager
		{
			get
			{
				return this.displayManager != null;
			}
		}

		//------------------------------------------------------------------------------
		internal bool UseDataMapping
		{
			get
			{
				// True only when both the display and value fields resolved; Text then reads the
				// selected row instead of the element's text.
				return HasDataManager && this.valuePropertyDesc != null && this.displayPropertyDesc != null;
			}
		}

		//------------------------------------------------------------------------------
		internal override void OnBindingContextChanged()
		{
			base.OnBindingContextChanged();
			// A new binding context hands out a different CurrencyManager, so the binding is
			// rebuilt with force even though source and member are unchanged.
			UpdateBindings(_dataSource, this.displayMember, true);
		}

		//------------------------------------------------------------------------------
		internal override void UpdateDataSource(object dataSource, object prevDataSource)
		{
			// The panel's new source is taken only when this combo box was using the previous one;
			// a DataSource assigned separately is kept.
			if (_dataSource == prevDataSource)
			{
				DataSource = dataSource;
			}
			base.UpdateDataSource(dataSource, prevDataSource);
		}

		//------------------------------------------------------------------------------
		internal override Binding GetDataBinding(ControlBindingsCollection dataBindings)
		{
			// Try to extract first 'Text', then 'SelectedValue', then 'SelectedIndex' binding

			Binding binding = dataBindings["Text"];
			if (binding == null)
			{
				binding = dataBindings["SelectedValue"];
			}
			if (binding == null)
			{
				binding = dataBindings["SelectedIndex"];
			}
			return binding;
		}

		//------------------------------------------------------------------------------
		private void UpdateBindings(object newDataSource, System.Windows.Forms.BindingMemberInfo newDisplayMember, bool force)
		{
			// Re-entrant calls return at once; handlers of the events raised below may set
			// DataSource or DisplayMember again.
			if (this.internalUpdate)
			{
				return;
			}
			// The change flags are worked out before the fields are overwritten, because they
			// decide which events fire at the end; force lets the rebuild run when neither
			// changed.
			bool updateDataSourceEvent = !object.Equals(newDataSource, _dataSource);
			bool updateDisplayMemberEvent = newDisplayMember.BindingMember != this.displayMember.BindingMember;
			if (!force && !updateDataSourceEvent && !updateDisplayMemberEvent)
			{
				return;
			}

			try
			{
				this.internalUpdate = true;

				// Handlers move from the old source to the new one; SubscribeSourceEvents also
				// sets initialized, which is false while the new source reports it is still
				// initializing.
				UnsubscribeSourceEvents();

				// Save new properties
				_dataSource = newDataSource;
				this.displayMember = newDisplayMember;

				SubscribeSourceEvents();

				// Until the source has initialized no manager is resolved; dataSource_Initialized
				// later runs this method again with force.
				if (this.initialized)
				{
					CurrencyManager newDisplayManager = null;
					BindingContext bindingContext = null;
					// Without a panel there is no binding context, so no manager is created and
					// the control stays unbound.
					C1InputPanel inputPanel = InputPanel;
					if (inputPanel != null)
					{
						bindingContext = inputPanel.BindingContext;
					}

					PropertyDescriptor prevDisplayPropertyDesc = this.displayPropertyDesc;
					PropertyDescriptor prevValuePropertyDesc = this.valuePropertyDesc;
					this.displayPropertyDesc = null;
					this.valuePropertyDesc = null;

					// isItemsArray decides whether a source may be bound without a display member:
					// an array that is empty or whose first element is a string or value type is
					// bound directly, any other source needs a DisplayMember; e.g. new[] { "a",
					// "b" } binds with an empty DisplayMember, while a DataTable does not.
					bool isItemsArray = true;
					Array dataArray = newDataSource as Array;
					if (dataArray != null)
					{
						if (dataArray.Length == 0)
						{
							isItemsArray = false;
						}
						else
						{
							object val = dataArray.GetValue(0);
							// Only the first element is inspected to classify the array.
							if (val is string || val.GetType().IsValueType)
							{
								isItemsArray = false;
							}
						}
					}

					if (newDataSource != null && bindingContext != null &&
						(!isItemsArray || newDisplayMember.BindingMember.Length > 0))
					{
						try
						{
							// BindingContext returns the CurrencyManager it keeps for this source
							// and path; an exception from an invalid path is swallowed and handled
							// by the null checks that follow.
							newDisplayManager = (CurrencyManager)bindingContext[newDataSource, newDisplayMember.BindingPath];
							foreach (PropertyDescriptor property in newDisplayManager.GetItemProperties())
							{
								// List-typed properties are skipped, so the display field can only
								// match a property that is not a nested list.
								if (!typeof(IList).IsAssignableFrom(property.PropertyType) &&
									property.Name == newDisplayMember.BindingField)
								{
									this.displayPropertyDesc = property;
									break;
								}
							}
						}
						catch { /* control it later */}

						// An unresolved display field clears both members; a scalar array keeps
						// its manager and shows its elements as they are, while any other source
						// loses the manager.
						if (newDisplayManager == null || this.displayPropertyDesc == null)
						{
							this.displayMember = new BindingMemberInfo("");
							this.valueMember = new BindingMemberInfo("");
							if (isItemsArray)
							{
								newDisplayManager = null;
							}
						}
						else if (this.valueMember.BindingMember.Length > 0)
						{
							// A value member on a different path from the display member is not
							// resolved and is cleared below.
							if (this.valueMember.BindingPath == this.displayMember.BindingPath)
							{
								foreach (PropertyDescriptor property in newDisplayManager.GetItemProperties())
								{
									if (!typeof(IList).IsAssignableFrom(property.PropertyType) &&
										property.Name == this.valueMember.BindingField)
									{
										this.valuePropertyDesc = property;
										break;
									}
								}
							}
							if (this.valuePropertyDesc == null)
							{
								this.valueMember = new BindingMemberInfo("");
							}
						}
					}
					bool updateItems = false;
					// Handlers are moved only when the manager instance changes, so this method
					// does not subscribe ListChanged and PositionChanged twice on the same
					// manager.
					if (!object.Equals(this.displayManager, newDisplayManager))
					{
						if (this.displayManager != null)
						{
							this.displayManager.ListChanged -= new ListChangedEventHandler(displayManager_ListChanged);
							this.displayManager.PositionChanged -= new EventHandler(displayManager_PositionChanged);
						}
						this.displayManager = newDisplayManager;
						if (this.displayManager != null)
						{
							this.displayManager.ListChanged += new ListChangedEventHandler(displayManager_ListChanged);
							this.displayManager.PositionChanged += new EventHandler(displayManager_PositionChanged);
						}
						updateItems = true;
					}
					// ValueMemberChanged and SelectedValueChanged fire only when the resolved
					// value descriptor differs from the one before the rebuild.
					if (this.valuePropertyDesc != prevValuePropertyDesc)
					{
						RaiseValueMemberChanged();
						this.prevSelectedValue = SelectedValue;
						RaiseSelectedValueChangedDirect();
					}
					// Items are re-checked when the manager or the display field changed;
					// RefreshItemsFromList flags them only if count or text actually differ.
					if (updateItems || this.displayPropertyDesc != prevDisplayPropertyDesc)
					{
						RefreshItemsFromList();
					}
				}

				// These events depend only on the requested properties, so they fire whether or
				// not the binding could be resolved; RaiseDataSourceChanged also resets
				// prevSelectedValue.
				if (updateDataSourceEvent)
				{
					RaiseDataSourceChanged();
				}
				if (updateDisplayMemberEvent)
				{
					RaiseDisplayMemberChanged();
				}
			}
			finally
			{
				// The guard is cleared in finally, so an exception during the rebuild does not
				// block every later update.
				this.internalUpdate = false;
			}
		}

		//------------------------------------------------------------------------------
		private void SubscribeSourceEvents()
		{
			// Disposal of a component source unbinds the control through dataSource_Disposed.
			if (_dataSource is IComponent)
			{
				((IComponent)_dataSource).Disposed += new EventHandler(dataSource_Disposed);
			}
			ISupportInitializeNotification dsInitNotification = _dataSource as ISupportInitializeNotification;
			// A source still initializing defers binding: initialized stays false until its
			// Initialized event triggers a forced UpdateBindings, and notifySubscribed records the
			// subscription so it is removed once.
			if (dsInitNotification != null && !dsInitNotification.IsInitialized)
			{
				dsInitNotification.Initialized += new EventHandler(dataSource_Initialized);
				this.notifySubscribed = true;
				this.initialized = false;
			}
			else
			{
				this.initialized = true;
			}
		}

		//------------------------------------------------------------------------------
		private void UnsubscribeSourceEvents()
		{
			if (_dataSource is IComponent)
			{
				((IComponent)_dataSource).Disposed -= new EventHandler(dataSource_Disposed);
			}
			ISupportInitializeNotification dsInitNotification = _dataSource as ISupportInitializeNotification;
			// The Initialized handler is removed only if SubscribeSourceEvents added it, as
			// recorded by notifySubscribed.
			if (dsInitNotification != null && this.notifySubscribed)
			{
				dsInitNotification.Initialized -= new EventHandler(dataSource_Initialized);
				this.notifySubscribed = false;
			}
		}

		//------------------------------------------------------------------------------
		private int GetIndexByValue(object val)
		{
			// Requires a data manager, and val must be non-null because val.Equals is called on
			// it; since Equals is called on val, an int 5 does not match a long 5 stored in the
			// row.
			IList items = this.displayManager.List;
			if (this.valuePropertyDesc == null)
			{
				// Without a value field the rows themselves are compared, and the first equal row
				// wins.
				for (int i = 0; i < items.Count; i++)
				{
					if (val.Equals(items[i]))
					{
						return i;
					}
				}
			}
			else
			{
				IBindingList bindingList = items as IBindingList;
				// A searchable IBindingList, such as a DataView, finds the row itself; Find
				// returns -1 when nothing matches.
				if (bindingList != null && bindingList.SupportsSearching)
				{
					return bindingList.Find(this.valuePropertyDesc, val);
				}
				else
				{
					for (int i = 0; i < items.Count; i++)
					{
						if (val.Equals(
							this.valuePropertyDesc.GetValue(items[i])))
						{
							return i;
						}
					}
				}
			}
			return -1;
		}

		//------------------------------------------------------------------------------
		private void SelectValue(object val)
		{
			// Unbound controls ignore the value; null or DBNull clears the selection, and a value
			// not found is kept in prevSelectedValue so UpdateItems can select it after the list
			// is rebuilt.
			if (HasDataManager)
			{
				if (val == null || val is DBNull)
				{
					SelectedIndex = -1;
				}
				else
				{
					int index = GetIndexByValue(val);
					if (index < 0)
					{
						// Will be handled later
						this.prevSelectedValue = val;
					}
					else
					{
						SelectedIndex = index;
					}
				}
			}
		}

		//------------------------------------------------------------------------------
		private bool RefreshItemsFromList()
		{
			// Returns whether the bound list differs from the items; e.g. 3 rows against 3 items
			// whose second text differs counts as changed. It does not rebuild anything: it flags
			// the items out of date and clears the highlight, leaving the rebuild to UpdateItems.
			bool changed = false;
			if (HasDataManager)
			{
				IList sourceList = this.displayManager.List;
				changed = (sourceList.Count != this.items.Count);
				// Just check the texts :
				if (!changed)
				{
					for (int i = 0; i < sourceList.Count; i++)
					{
						if (GetItemText(sourceList[i]) != this.items[i].Text)
						{
							changed = true;
							break;
						}
					}
				}

				if (changed)
				{
					int prevIndex = -1;
					// The selected index is read before the element is flagged, so it reflects the
					// selection as it stood.
					if (UpdateListPosition)
					{
						prevIndex = SelectedIndex;
					}
					XInputComboBox element = XInputComboBox;
					element.ItemsOutDated = true;
					element.OptionsRefreshed = false;
					element.HighlightOption(null, false);
					// Without list-position syncing the selection is dropped; with it, the
					// manager's Position is reapplied when a row was selected or no binding is
					// active.
					if (!UpdateListPosition)
					{
						element.SelectedOption = null;
					}
					else if (prevIndex >= 0 || !HasActiveBinding)
					{
						SelectedIndex = this.displayManager.Position;
					}
				}
			}
			return changed;
		}

		//------------------------------------------------------------------------------
		internal void UpdateItems()
		{
			// Runs only when flagged out of date and bound; it creates one InputOption per row,
			// with GetItemText as its text and in list order, so item index equals list index.
			if (XInputElement.ItemsOutDated && HasDataManager)
			{
				this.items.Clear();
				IList itemsList = this.displayManager.List;
				for (int i = 0; i < itemsList.Count; i++)
				{
					this.items.Add(new InputOption(GetItemText(itemsList[i])));
				}
				XInputElement.ItemsOutDated = false;

				XInputComboBox.RefreshOptions();

				// With a value field the selection is restored from prevSelectedValue: DBNull
				// clears it, otherwise the row holding that value is selected, or -1 is set when
				// no row holds it.
				if (this.valuePropertyDesc != null)
				{
					if (this.prevSelectedValue is DBNull)
					{
						SelectedIndex = -1;
					}
					else
					{
						SelectedIndex = GetIndexByValue(this.prevSelectedValue);
					}
				}
			}
		}

		#region Private methods

		//------------------------------------------------------------------------------
		internal void UpdatePreviousValue()
		{
			// Takes a snapshot of the current value that RestorePreviousValue selects again by
			// value; savedValue starts as DBNull, which restores to no selection.
			this.savedValue = SelectedValue;
		}

		//------------------------------------------------------------------------------
		internal void RestorePreviousValue()
		{
			SelectValue(this.savedValue);
		}

		//---------------------------------------------------------------------
		private void dataSource_Initialized(object sender, EventArgs e)
		{
			UpdateBindings(_dataSource, this.displayMember, true);
		}

		//---------------------------------------------------------------------
		private void dataSource_Disposed(object sender, EventArgs e)
		{
			// The disposed source is dropped together with the display member; force makes sure
			// the manager is detached even if nothing else changed.
			UpdateBindings(null, new BindingMemberInfo(""), true);
		}

		//------------------------------------------------------------------------
		private void displayManager_ListChanged(object sender, ListChangedEventArgs e)
		{
			// Any list change re-checks count and texts; unchanged lists leave the items alone.
			RefreshItemsFromList();
		}

		//------------------------------------------------------------------------------
		private void displayManager_PositionChanged(object sender, EventArgs e)
		{
			// When the items were flagged, RefreshItemsFromList already reapplied the position
			// under the same condition; otherwise the manager's Position becomes the selection
			// when syncing is on and a row is selected or no binding is active.
			if (!RefreshItemsFromList())
			{
				if (HasDataManager && UpdateListPosition)
				{
					int selIndex = SelectedIndex;
					if (selIndex >= 0 || !HasActiveBinding)
					{
						SelectedIndex = this.displayManager.Position;
					}
				}
			}
		}
		#endregion Private methods
		#endregion Data

		//------------------------------------------------------------------------------
		[
			DefaultValue(InputComboBoxStyle.DropDown),
			C1Description("InputComboBox.DropDownStyle", "Specifies the style of the InputComboBox."),
			C1Category("Appearance"),
		]
		public InputComboBoxStyle DropDownStyle
		{
			get
			{
				// The style is not stored but derived from whether the element is editable, so
				// DropDownList means not editable and any other style means editable and reads
				// back as DropDown.
				if (XInputComboBox.Editable)
				{
					return InputComboBoxStyle.DropDown;
				}
				else
				{
					return InputComboBoxStyle.DropDownList;
				}
			}
			set
			{
				XInputComboBox.SetEditable(!(value == InputComboBoxStyle.DropDownList));
			}
		}

		//------------------------------------------------------------------------------
		[
			DefaultValue(InputAutoCompleteMode.Append),
			C1Description("InputComboBox.AutoCompleteMode", "An option that controls how automatic completion works for the InputComboBox."),
			C1Category("Behavior"),
		]
		public InputAutoCompleteMode AutoCompleteMode
		{
			get
			{
				return XInputComboBox.AutoCompleteMode;
			}
			set
			{
				XInputComboBox.AutoCompleteMode = value;
			}
		}

		//------------------------------------------------------------------------------
		[
			DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
			C1Category("Behavior"),
			C1Description("InputComboBox.Items", "Collection of items in this InputComboBox.")
		]
		public InputComboBoxItemCollection Items
		{
			get
			{
				// When bound, the element is asked to refresh its options before the collection is
				// returned, so the items reflect the list.
				if (HasDataManager)
				{
					XInputComboBox.EnsureOptionsRefreshed(false);
				}
				return this.items;
			}
		}

		//------------------------------------------------------------------------------
		protected bool ShouldSerializeItems()
		{
			// Bound items are rebuilt from the list, so the designer serializes the collection
			// only when unbound and not empty.
			return (!HasDataManager && this.items.Count > 0);
		}

		//------------------------------------------------------------------------------
		/// <include file='C1Input.doc.xml' path='//Control[@name="InputComboBox"]/AutoComplete/Property[@name="Text"]/*' />
		public override string Text
		{
			get
			{
				string val = string.Empty;
				// With both fields mapped, Text is the selected row's display text rather than the
				// editor's text, and empty with no selection.
				if (UseDataMapping)
				{
					int index = SelectedIndex;
					if (index >= 0)
					{
						val = GetItemText(this.displayManager.List[index]);
					}
				}
				else
				{
					val = XInputComboBox.Text;
				}
				return val;
			}
			set
			{
				// Null is normalised to an empty string before it reaches the element.
				if (value == null)
				{
					value = string.Empty;
				}
				XInputComboBox.Text = value;
			}
		}

		//------------------------------------------------------------------------------
		[
			DefaultValue(true),
			C1Category("Behavior"),
			C1Description("InputComboBox.AutoEllipsis", "Enables the automatic handling of text that extends beyond the width of the component.")
		]
		public bool AutoEllipsis
		{
			get
			{
				return XInputComboBox.AutoEllipsis;
			}
			set
			{
				if (AutoEllipsis != value)
				{
					XInputComboBox.AutoEllipsis = value;
					// The owning panel is invalidated so the changed text clipping is repainted.
					C1InputPanel panel = InputPanel;
					if (panel != null)
					{
						((Control)panel).Invalidate();
					}
				}
			}
		}

		//------------------------------------------------------------------------------
		/// <include file='C1Input.doc.xml' path='//Control[@name="InputComboBox"]/DataBinding/Property[@name="MaxLength"]/*' />
		[
			Localizable(true),
			C1Description("InputComboBox.MaxLength", "The maximum length of the string in the Text property in this InputComboBox."),
			DefaultValue(250),
			C1Category("Behavior")
		]
		public int MaxLength
		{
			get
			{
				// The limit lives on the inner TextBox, which the user types into.
				return XInputComboBox.TextBoxControl.MaxLength;
			}
			set
			{
				XInputComboBox.TextBoxControl.MaxLength = value;
			}
		}

		//------------------------------------------------------------------------------
		[
			C1Description("InputComboBox.TextAlign", "Specifies how text is aligned in the InputComboBox."),
			DefaultValue(System.Windows.Forms.HorizontalAlignment.Left),
			Localizable(true),
			C1Category("Appearance"),
		]
		public HorizontalAlignment TextAlign
		{
			get
			{
				return XInputComboBox.TextAlign;
			}
			set
			{
				XInputComboBox.TextAlign = value;
			}
		}

		//------------------------------------------------------------------------------
		[
			C1Description("InputComboBox.CueBanner", "Textual cue, or tip, to prompt the user for information."),
			DefaultValue(""),
			Localizable(true),
			C1Category("Appearance")
		]
		public string CueBanner
		{
			get
			{
				return XInputComboBox.CueBanner;
			}
			set
			{
				XInputComboBox.CueBanner = value;
			}
		}

		//------------------------------------------------------------------------------
		[
			C1Description("InputComboBox.MaxDropDownItems", "The maximum number of entries to display in the drop-down list."),
			DefaultValue(8),
			C1Category("Behavior")
		]
		public int MaxDropDownItems
		{
			get
			{
				return XInputComboBox.MaxDropDownItems;
			}
			set
			{
				// The accepted range is 1 to 100; the InputUtil constraint helpers are called only
				// for values outside it, such as 0 or 101.
				if (value < 1)
				{
					InputUtil.ConstraintGE(value, 1, "MaxDropDownItems");
				}
				if (value > 100)
				{
					InputUtil.ConstraintLE(value, 100, "MaxDropDownItems");
				}
				XInputComboBox.MaxDropDownItems = value;
			}
		}

		//------------------------------------------------------------------------------
		[
			C1Category("Appearance"),
			DefaultValue(false),
			C1Description("InputComboBox.GripHandleVisible", "Indicates whether the drop-down list can be resized.")
		]
		public bool GripHandleVisible
		{
			get
			{
				return XInputComboBox.GripHandleVisible;
			}
			set
			{
				XInputComboBox.GripHandleVisible = value;
			}
		}

		//------------------------------------------------------------------------------
		/// <include file='C1Input.doc.xml' path='//Control[@name="InputComboBox"]/DataBinding/Property[@name="MismatchValueErrorText"]/*' />
		[
		C1Description("InputComboBox.MismatchValueErrorText", "Error message that appears if the typed text doesn't match any row in the lookup table."),
		C1Category("Localization"),
		Localizable(true)
		]
		public string MismatchValueErrorText
		{
			get
			{
				return XInputComboBox.MismatchValueErrorText;
			}
			set
			{
				// Null is stored as an empty string.
				if (value == null)
				{
					value = string.Empty;
				}
				XInputComboBox.MismatchValueErrorText = value;
			}
		}

		//------------------------------------------------------------------------------
		protected bool ShouldSerializeMismatchValueErrorText()
		{
			// Serialized only when it differs from the built-in text that
			// ResetMismatchValueErrorText restores.
			return (MismatchValueErrorText != InputConst.ComboBox_MismatchValueText);
		}

		//------------------------------------------------------------------------------
		protected void ResetMismatchValueErrorText()
		{
			MismatchValueErrorText = InputConst.ComboBox_MismatchValueText;
		}

		//------------------------------------------------------------------------------
		[
			DefaultValue(false),
			C1Description("InputComboBox.ReadOnly", "Indicates whether the contents of the component can be changed."),
			C1Category("Behavior")
		]
		public bool ReadOnly
		{
			get
			{
				return XInputElement.ElementReadOnly;
			}
			set
			{
				if (XInputElement.ElementReadOnly != value)
				{
					XInputElement.ElementReadOnly = value;
					// UpdateReadOnly passes IsReadOnly to the element rather than this raw flag.
					UpdateReadOnly();
				}
			}
		}

		//------------------------------------------------------------------------------
		[
			Bindable(true),
			Browsable(false),
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)
		]
		public int SelectedIndex
		{
			get
			{
				// While a set is in progress suspendSelectedIndex holds the requested index
				// (int.MaxValue means none), so code reading SelectedIndex during the change sees
				// the new value.
				if (suspendSelectedIndex != int.MaxValue)
				{
					return suspendSelectedIndex;
				}
				return XInputComboBox.SelectedIndex;
			}
			set
			{
				// A nested set made while an outer set is running is ignored.
				if (suspendSelectedIndex == int.MaxValue)
				{
					try
					{
						suspendSelectedIndex = value;
						XInputComboBox.EnsureOptionsRefreshed(false);
						// -1 clears the selection; any other index outside 0 to Count-1 throws,
						// e.g. 5 with 3 items. A valid index that points at a non-option item,
						// such as a group header, leaves the selection as it was.
						if (value < 0 || value >= this.items.Count)
						{
							if (value != -1)
							{
								throw new IndexOutOfRangeException("The value of the SelectedIndex property is out of range.");
							}
							XInputComboBox.SetSelectedOption(null, true);
						}
						else
						{
							InputOption inputOption = this.items[value] as InputOption;
							if (inputOption != null)
							{
								XInputComboBox.SetSelectedOption(inputOption.XInputOption, true);
							}
						}
					}
					finally
					{
						// The sentinel is restored in finally, so an exception does not leave the
						// getter stuck on the requested index.
						suspendSelectedIndex = int.MaxValue;
					}
				}
			}
		}

		//------------------------------------------------------------------------------
		[
			Browsable(false),
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)
		]
		public InputOption SelectedOption
		{
			get
			{
				XInputOption ctrl = XInputComboBox.SelectedOption;
				if (ctrl != null)
				{
					return (InputOption)ctrl.InputComponent;
				}
				return null;
			}
			set
			{
				XInputComboBox.EnsureOptionsRefreshed(false);
				if (value == null)
				{
					XInputComboBox.SetSelectedOption(null, true);
				}
				else
				{
					// Options that do not belong to this collection are ignored.
					if (this.items.IndexOf(value) >= 0)
					{
						XInputComboBox.SetSelectedOption(value.XInputOption, true);
					}
				}
			}
		}

		//------------------------------------------------------------------------------
		[
			Browsable(false),
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)
		]
		public int HighlightedIndex
		{
			get
			{
				return XInputComboBox.HighlightedIndex;
			}
			set
			{
				XInputComboBox.EnsureOptionsRefreshed(false);
				// Same range rule as SelectedIndex: -1 clears the highlight, other out-of-range
				// indexes throw, and non-option items are skipped.
				if (value < 0 || value >= this.items.Count)
				{
					if (value == -1)
					{
						XInputComboBox.HighlightedOption = null;
					}
					else
					{
						throw new IndexOutOfRangeException("The value of the HighlightedIndex property is out of range.");
					}
				}
				else
				{
					InputOption inputOption = this.items[value] as InputOption;
					if (inputOption != null)
					{
						XInputComboBox.HighlightedOption = inputOption.XInputOption;
					}
				}
			}
		}

		//------------------------------------------------------------------------------
		[
			Browsable(false),
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)
		]
		public InputOption HighlightedOption
		{
			get
			{
				XInputOption ctrl = XInputComboBox.HighlightedOption;
				if (ctrl != null)
				{
					return (InputOption)ctrl.InputComponent;
				}
				return null;
			}
			set
			{
				XInputComboBox.EnsureOptionsRefreshed(false);
				if (value == null)
				{
					XInputComboBox.HighlightedOption = null;
				}
				else
				{
					// Options that do not belong to this collection are ignored.
					if (this.items.IndexOf(value) >= 0)
					{
						XInputComboBox.HighlightedOption = value.XInputOption;
					}
				}
			}
		}

		//------------------------------------------------------------------------------
		[
		Browsable(false),
		EditorBrowsable(EditorBrowsableState.Advanced),
		DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)
		]
		public ContextMenu ContextMenu
		{
			get
			{
				return XInputComboBox.TextBoxControl.ContextMenu;
			}
			set
			{
				XInputComboBox.TextBoxControl.ContextMenu = value;
			}
		}

		//------------------------------------------------------------------------------
		[
			Browsable(false),
			EditorBrowsable(EditorBrowsableState.Advanced),
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)
		]
		public TextBox TextBox
		{
			get
			{
				return XInputComboBox.TextBoxControl;
			}
		}

		#region Property Shadows

		//---------------------------------------------------------------------
		/// <summary>
		/// Gets or sets a value that is bound to this InputComboBox's display. 
		/// </summary>
		[
			Bindable(false),
			DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),
			EditorBrowsable(EditorBrowsableState.Never),
			Browsable(false),
		]
		public override object BoundValue
		{
			get
			{
				return base.BoundValue;
			}
			// The setter is empty, so values assigned to BoundValue are discarded; GetDataBinding
			// binds Text, SelectedValue or SelectedIndex instead.
			set
			{
			}
		}

		//---------------------------------------------------------------------
		/// <summary>
		/// Gets or sets the expression that determines how the BoundValue property is extracted
		/// from a DataRow object in the data source.
		/// </summary>
		[
			Browsable(false),
			EditorBrowsable(EditorBrowsableState.Never)
		]
		public override string DataField
		{
			get
			{
				return base.DataField;
			}
			// The setter is empty, so assigned values are discarded and the base value is always
			// returned.
			set
			{
			}
		}
		#endregion

		//------------------------------------------------------------------------------
		#region Events

		#region PropertyChanged

		//------------------------------------------------------------------------------
		[
			C1Category("PropertyChanged", "Property Changed"),
			C1Description("InputComboBox.DataSourceChanged", "Fires when the DataSource property changes.")
		]
		public event EventHandler DataSourceChanged;

		//------------------------------------------------------------------------------
		protected virtual void OnDataSourceChanged(EventArgs e)
		{
			if (DataSourceChanged != null)
			{
				DataSourceChanged(this, e);
			}
		}

		//------------------------------------------------------------------------------
		internal void RaiseDataSourceChanged()
		{
			// prevSelectedValue is reset to DBNull, so the next RaiseSelectedValueChanged compares
			// against no selection.
			this.prevSelectedValue = DBNull.Value;
			if (!IsDisposed)
			{
				OnDataSourceChanged(EventArgs.Empty);
			}
		}

		//------------------------------------------------------------------------------
		[
			C1Category("PropertyChanged", "Property Changed"),
			C1Description("InputComboBox.DisplayMemberChanged", "Fires when the DisplayMember property changes.")
		]
		public event EventHandler DisplayMemberChanged;

		//------------------------------------------------------------------------------
		protected virtual void OnDisplayMemberChanged(EventArgs e)
		{
			if (DisplayMemberChanged != null)
			{
				DisplayMemberChanged(this, e);
			}
		}

		//------------------------------------------------------------------------------
		internal void RaiseDisplayMemberChanged()
		{
			if (!IsDisposed)
			{
				OnDisplayMemberChanged(EventArgs.Empty);
			}
		}

		//------------------------------------------------------------------------------
		[
			C1Category("PropertyChanged", "Property Changed"),
			C1Description("InputComboBox.ValueMemberChanged", "Fires when the ValueMember property changes.")
		]
		public event EventHandler ValueMemberChanged;

		//------------------------------------------------------------------------------
		protected virtual void OnValueMemberChanged(EventArgs e)
		{
			if (ValueMemberChanged != null)
			{
				ValueMemberChanged(this, e);
			}
		}

		//------------------------------------------------------------------------------
		internal void RaiseValueMemberChanged()
		{
			// prevSelectedValue is reset for the same reason as in RaiseDataSourceChanged.
			this.prevSelectedValue = DBNull.Value;
			if (!IsDisposed)
			{
				OnValueMemberChanged(EventArgs.Empty);
			}
		}

		//------------------------------------------------------------------------------
		[
			C1Category("PropertyChanged", "Property Changed"),
			C1Description("InputComboBox.SelectedValueChanged", "Fires when the SelectedValue property changes.")
		]
		public event EventHandler SelectedValueChanged;
		
		//------------------------------------------------------------------------------
		protected virtual void OnSelectedValueChanged(EventArgs e)
		{
			if (SelectedValueChanged != null)
			{
				SelectedValueChanged(this, e);
			}
		}

		//------------------------------------------------------------------------------
		internal void RaiseSelectedValueChangedDirect()
		{
			if (!IsDisposed)
			{
				OnSelectedValueChanged(EventArgs.Empty);
			}
		}

		//------------------------------------------------------------------------------
		internal void RaiseSelectedValueChanged()
		{
			if (!IsDisposed)
			{
				// Only bound controls raise the event, and only when the value differs from
				// prevSelectedValue, so repeated calls with the same selection fire once.
				if (HasDataManager)
				{
					object val = SelectedValue;
					if (!object.Equals(this.prevSelectedValue, val))
					{
						this.prevSelectedValue = val;
						// Unless the change came through the SelectedValue setter, the value is
						// written to an active SelectedValue binding; dataValue makes the getter
						// return exactly that value during WriteValue and is cleared straight
						// after.
						if (!this.selectingValue && DataBindingsInner != null)
						{
							Binding valBinding = DataBindings["SelectedValue"];
							if (valBinding != null && valBinding.IsBinding)
							{
								this.dataValue = val;
								valBinding.WriteValue();
								this.dataValue = null;
							}
						}
						RaiseSelectedValueChangedDirect();
					}
				}
			}
		}

		//------------------------------------------------------------------------------
		[
			C1Category("PropertyChanged", "Property Changed"),
			C1Description("InputComboBox.FormattingEnabledChanged", "Fires when the FormattingEnabled property changes.")
		]
		public event EventHandler FormattingEnabledChanged;

		//------------------------------------------------------------------------------
		protected virtual void OnFormattingEnabledChanged(EventArgs e)
		{
			if (FormattingEnabledChanged != null)
			{
				FormattingEnabledChanged(this, e);
			}
		}

		//------------------------------------------------------------------------------
		internal void RaiseFormattingEnabledChanged()
		{
			if (!IsDisposed)
			{
				OnFormattingEnabledChanged(EventArgs.Empty);
			}
		}

		//------------------------------------------------------------------------------
		[
			C1Description("InputComboBox.Format", "Formats a display value in the InputComboBox that is bound to a data source."),
			C1Category("Data")
		]
		public event ListControlConvertEventHandler Format;

		//------------------------------------------------------------------------------
		protected virtual void OnFormat(ListControlConvertEventArgs e)
		{
			if (Format != null)
			{
				Format(this, e);
			}
		}

		//------------------------------------------------------------------------------
		internal void RaiseFormat(ListControlConvertEventArgs e)
		{
			if (!IsDisposed)
			{
				OnFormat(e);
			}
		}

		//------------------------------------------------------------------------------
		[
			C1Category("Behavior"),
			C1Description("InputComboBox.SelectedIndexChanged", "Fires when the value of the SelectedIndex property changes.")
		]
		public event EventHandler SelectedIndexChanged;

		//------------------------------------------------------------------------------
		protected virtual void OnSelectedIndexChanged(EventArgs e)
		{
			if (SelectedIndexChanged != null)
			{
				SelectedIndexChanged(this, e);
			}
		}

		//------------------------------------------------------------------------------
		internal void RaiseSelectedIndexChanged()
		{
			if (!IsDisposed)
			{
				OnSelectedIndexChanged(EventArgs.Empty);
			}
		}

		//------------------------------------------------------------------------------
		[
			C1Description("InputComboBox.HighlightedIndexChanged", "Fires when the value of the HighlightedIndex property changes."),
			C1Category("Behavior"),
		]
		public event EventHandler HighlightedIndexChanged;

		//------------------------------------------------------------------------------
		protected virtual void OnHighlightedIndexChanged(EventArgs e)
		{
			if (HighlightedIndexChanged != null)
			{
				HighlightedIndexChanged(this, e);
			}
		}

		//------------------------------------------------------------------------------
		internal void RaiseHighlightedIndexChanged()
		{
			if (!IsDisposed)
			{
				OnHighlightedIndexChanged(EventArgs.Empty);
			}
		}

		#endregion PropertyChanged

		#region Misc

		//------------------------------------------------------------------------------
		[
			EditorBrowsable(EditorBrowsableState.Never),
			Browsable(false)
		]
		new public event EventHandler BoundValueChanged;

		#endregion Misc

		#endregion Events

		//------------------------------------------------------------------------------
		public string GetItemText(object item)
		{
			object val;
			// The text is the display field's value, or the row itself without one; with
			// formatting enabled the Format event may replace it.
			if (this.displayPropertyDesc != null)
			{
				val = this.displayPropertyDesc.GetValue(item);
			}
			else
			{
				val = item;
			}
			if (XInputElement.FormattingEnabled)
			{
				// The event receives the raw value, the wanted type string and the list row, and
				// whatever the handler leaves in Value is used.
				ListControlConvertEventArgs e = new ListControlConvertEventArgs(val, typeof(string), item);
				RaiseFormat(e);
				val = e.Value;
			}
			// Null becomes empty, strings pass through, and anything else uses the current
			// culture, e.g. 1.5 shows as "1,5" under a culture with a comma decimal separator.
			if (val == null)
			{
				return string.Empty;
			}
			if (val is string)
			{
				return (string)val;
			}
			return Convert.ToString(val, CultureInfo.CurrentCulture);
		}

		//------------------------------------------------------------------------------
		#region Internal methods

		//------------------------------------------------------------------------------
		internal override NewItemType GetItemType()
		{
			return NewItemType.InputComboBox;
		}

		//------------------------------------------------------------------------------
		protected override int DefaultElementWidth
		{
			get
			{
				return 100;
			}
		}
		//------------------------------------------------------------------------------
		protected override int DefaultWidth
		{
			get
			{
				return 100;
			}
		}
		//------------------------------------------------------------------------------
		protected override InputContentAlignment NotSetVerticalAlign
		{
			get
			{
				return InputContentAlignment.Near;
			}
		}
		//------------------------------------------------------------------------------
		internal override Control ContainedControl
		{
			get
			{
				// The inner TextBox is the hosted control, the same one MaxLength and ContextMenu
				// act on.
				return TextBox;
			}
		}
		//------------------------------------------------------------------------------
		internal override bool ShouldUpdateDataSource
		{
			get
			{
				return false;
			}
		}
		//------------------------------------------------------------------------------
		internal override void UpdateReadOnly()
		{
			// IsReadOnly is passed rather than the ReadOnly flag, so the element gets the
			// effective read-only state.
			XInputComboBox.ReadOnly = IsReadOnly;
		}

		//------------------------------------------------------------------------------
		internal XInputComboBox XInputComboBox
		{
			get
			{
				return (XInputComboBox)XInputElement;
			}
		}
		#endregion

		//------------------------------------------------------------------------
		internal void UpdateManagerPosition()
		{
			if (UpdateListPosition && HasDataManager)
			{
				int selIndex = SelectedIndex;
				// Position is written only when it differs from the selection; a SelectedIndex of
				// -1 is passed to the manager as it is.
				if (this.displayManager.Position != selIndex)
				{
					this.displayManager.Position = selIndex;
				}
			}
		}

		#region Private data

		//------------------------------------------------------------------------------
		private InputComboBoxItemCollection items;
		/// <summary>
		/// The requested display member; UpdateBindings clears it to empty when it cannot be
		/// resolved.
		/// </summary>
		private BindingMemberInfo displayMember = new BindingMemberInfo("");
		/// <summary>
		/// Null when unbound, which is what HasDataManager tests.
		/// </summary>
		private System.Windows.Forms.CurrencyManager displayManager;
		/// <summary>
		/// Resolved display field; null means rows are shown as they are.
		/// </summary>
		private PropertyDescriptor displayPropertyDesc;
		private BindingMemberInfo valueMember = new BindingMemberInfo("");
		/// <summary>
		/// Resolved value field; null means whole rows serve as values.
		/// </summary>
		private PropertyDescriptor valuePropertyDesc;
		/// <summary>
		/// Non-null only while a SelectedValue binding write is in progress.
		/// </summary>
		private object dataValue;
		private object savedValue = DBNull.Value;
		/// <summary>
		/// Last value reported through SelectedValueChanged, or a value waiting to be selected once
		/// the items are rebuilt; DBNull means no selection.
		/// </summary>
		private object prevSelectedValue = DBNull.Value;
		/// <summary>
		/// int.MaxValue marks that no SelectedIndex set is in progress.
		/// </summary>
		private int suspendSelectedIndex = int.MaxValue;
		/// <summary>
		/// Re-entrancy guard for UpdateBindings.
		/// </summary>
		private bool internalUpdate;
		private bool notifySubscribed;
		/// <summary>
		/// False while the data source is still initializing; no manager is resolved until it turns
		/// true.
		/// </summary>
		private bool initialized;
		private bool selectingValue;
		#endregion Private data
	}
}
