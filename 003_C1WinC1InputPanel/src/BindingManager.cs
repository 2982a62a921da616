/*
 * Keeps a data source and data member for a C1InputPanel and uses them either to rebind the
 * panel's existing input components or to generate a new set of bound components. Setting either
 * property, or calling SetDataBinding, stores both values. When the panel is not initializing,
 * existing items at run time are only repointed to the new source, while an empty panel, or any
 * call in the designer, gets a generated layout. Generation asks the panel's BindingContext for a
 * CurrencyManager and adds a header, a navigator and a separator. It then adds one editor per
 * bindable property, chosen by the property's type, and finally assigns accelerator keys and
 * equalizes label widths. In design mode the purge and the regeneration run inside one designer
 * transaction.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using C1.Win.C1InputPanel.Localization;

namespace C1.Win.C1InputPanel
{
    internal class BindingManager
    {
        #region ** constants

        /// <summary>
        /// Width given to generated text boxes.
        /// </summary>
        const int MAX_ITEM_WIDTH = 200;
        /// <summary>
        /// Width of the generated separator line.
        /// </summary>
        const int MAX_WIDTH = 333;
        const int BUTTON_WIDTH = 100;

        /// <summary>
        /// Width shared by generated numeric boxes and date pickers.
        /// </summary>
        const int NUMERIC_WIDTH = 100;
        /// <summary>
        /// Width, and on the next line height, of generated image boxes.
        /// </summary>
        const int IMAGE_WIDTH = 90;
        const int IMAGE_HEIGHT = 90;

        #endregion

        #region ** fields

        /// <summary>
        /// The panel whose Items collection, binding context and designer site are read and changed
        /// here.
        /// </summary>
        C1InputPanel _ob;
        object _ds;        
        /// <summary>
        /// Starts empty; the DataMember setter turns null into empty, but SetDataBindingDirect and
        /// SetDataBinding store whatever member they receive.
        /// </summary>
        string _dm = string.Empty;

        #endregion

        #region ** ctor

        internal BindingManager(C1InputPanel owner)
        {
            _ob = owner;
        }
        #endregion

        #region ** object model
        internal object DataSource
        {
            get
            {
                return _ds;
            }
            set
            {
                if (_ds != value)
                {
                    // Replacing a non-null source drops the old member path, since it belonged to
                    // the old source; when the previous source was null, a member assigned earlier
                    // through DataMember is kept and used with the new source.
                    if (_ds != null)
                        _dm = string.Empty;

                    SetDataBinding(value, _dm);
                }
            }
        }

        internal string DataMember
        {
            get
            {
                return _dm;
            }
            set
            {
                if (value == null)
                    value = string.Empty;

                if (_dm != value)
                {
                    // With a source already present, the new member needs a rebind or a
                    // regeneration, and SetDataBinding does that and stores the member; without a
                    // source the member is only remembered until one arrives.
                    if (_ds != null)
                    {
                        SetDataBinding(_ds, value);
                        return;
                    }

                    _dm = value;
                }
            }
        }

        /// <summary>
        /// Stores source and member regardless of initialization or design mode and never generates
        /// components; when the pair changed and the panel has items, those items are repointed
        /// from the previous source.
        /// </summary>
        internal void SetDataBindingDirect(object dataSource, string dataMember)
        {
            if (_ds != dataSource || _dm != dataMember)
            {
                // The old source must be captured before it is overwritten, because EnsureBindings
                // passes it to each component as the source it was bound to.
                object savedDS = _ds;
                _ds = dataSource;
                _dm = dataMember;

                if (_ob.Items.Count > 0)
                {
                    EnsureBindings(savedDS);
                }
            }
        }

        /// <summary>
        /// Discards every item and, for a non-null source, builds a fresh generated layout; unlike
        /// SetDataBinding it does this even when items exist or the panel is initializing, and it
        /// opens no designer transaction.
        /// </summary>
        internal void PopulateWithBoundComponents(object dataSource, string dataMember)
        {
            _ds = dataSource;
            _dm = dataMember;

            _ob.Items.Clear(true);

            if (_ds != null)
                UpdateUI();
        }

        /// <summary>
        /// Stores the pair and then, unless the panel is initializing, takes one of two paths: at
        /// run time with existing items it only repoints them; otherwise (an empty panel, or any
        /// design-time call) it purges and regenerates.
        /// </summary>
        internal void SetDataBinding(object dataSource, string dataMember)
        {
            object prevSource = _ds;
            _ds = dataSource;
            _dm = dataMember;

            // During initialization only the values are stored, so components loaded with the form
            // are left untouched.
            if (!_ob.Initializing)
            {
                bool hasItems = _ob.Items.Count > 0;
                bool inDesignMode = _ob.InDesignMode;

                if (hasItems && !inDesignMode)
                {
                    EnsureBindings(prevSource);
                    return;
                }

                // auto-generate components according to the type of the binded object
                System.ComponentModel.Design.DesignerTransaction transaction = null;
                // The transaction groups the purge and the added components into a single designer
                // undo unit; it is opened only when there is something to remove or a source to
                // generate from, and only when the panel is sited with a designer host.
                if (inDesignMode)
                {
                    if (hasItems || _ds != null)
                    {
                        System.ComponentModel.ISite site = _ob.Site;
                        if (site != null)
                        {
                            System.ComponentModel.Design.IDesignerHost host = (System.ComponentModel.Design.IDesignerHost)site.GetService(typeof(System.ComponentModel.Design.IDesignerHost));
                            if (host != null)
                            {
                                transaction = host.CreateTransaction(string.Format(Strings.Misc.PopulateWithComponents, site.Name));
                            }
                        }
                    }
                }
                try
                {
                    bool itemsRemoved = false;
                    if (hasItems)
                    {
                        // If the purge reports true, no components are generated in this call.
                        itemsRemoved = _ob.PurgeItemsAtDesignTime(true);
                    }

                    if (!itemsRemoved && _ds != null)
                    {
                        UpdateUI();
                    }

                    // Committing and then clearing the reference makes the finally block cancel
                    // only when an exception skipped the commit.
                    if (transaction != null)
                    {
                        transaction.Commit();
                        transaction = null;
                    }
                }
                finally
                {
                    if (transaction != null)
                    {
                        transaction.Cancel();
                    }
                }
            }
        }

        #endregion

        #region ** implementation

        void EnsureBindings(object prevSource)
        {
            // Rebinding happens only when the old and new sources are both non-null and differ; a
            // switch to or from null leaves component bindings as they are.
            if (prevSource != _ds && prevSource != null && _ds != null)
            {
                foreach (InputComponent comp in _ob.Items)
                {
                    comp.UpdateDataSource(_ds, prevSource);
                }
            }
        }

        void UpdateUI()
        {
            // When the binding context returns something other than a CurrencyManager (it returns
            // a PropertyManager for a non-list source), no components are generated.
            System.Windows.Forms.CurrencyManager cm = _ob.BindingContext[_ds, _dm] as System.Windows.Forms.CurrencyManager;
            if (cm != null)
            {
                PropertyDescriptorCollection pdc;
                string type = null;
                // An ITypedList supplies both the list name used as header text and its item
                // properties; otherwise the properties come from the currency manager.
                ITypedList tl = cm.List as ITypedList;
                if (tl != null)
                {
                    type = tl.GetListName(null);
                    pdc = tl.GetItemProperties(null);
                }
                else
                {
                    pdc = cm.GetItemProperties();
                }

                // Fallback header text, for example a List<Customer> source with no list name
                // gives the type name "List`1".
                if (string.IsNullOrEmpty(type))
                {
                    type = _ds.GetType().Name;
                }

                // BeginUpdate and EndUpdate bracket generation in try/finally, so the panel leaves
                // update mode even if generating throws.
                _ob.BeginUpdate();
                try
                {
                    FillInUI(type, pdc);
                }
                finally
                {
                    _ob.EndUpdate();
                }

                // Accelerators are assigned before label widths are measured, so any text they
                // change is measured in its final form.
                ProcessAccelerators();

                AdjustPromptWidth();
            }
        }

        /// <summary>
        /// Appends a header, a navigator bound to the same source and member, and a separator, then
        /// for each property a label and an editor chosen by its type; properties of other types,
        /// such as Char, Byte or SByte, get nothing.
        /// </summary>
        void FillInUI(string type, PropertyDescriptorCollection pdc)
        {
            InputGroupHeader hdr = new InputGroupHeader();
            hdr.Text = type;
            _ob.Items.Add(hdr);
            AutoName(hdr, "hdr", type);

            InputDataNavigator nav = new InputDataNavigator();
            nav.InitializeNewItem(_ob.Items);
            nav.Padding = new System.Windows.Forms.Padding(0,5,0,0);
            _ob.Items.Add(nav);
            AutoName(nav, "nav", type);
            nav.SetDataBinding(_ds, _dm);

            InputSeparator sep = new InputSeparator();
            sep.Width = MAX_WIDTH;
            sep.Height = 11;
            _ob.Items.Add(sep);
            AutoName(sep, "sep", "Line");

            foreach (PropertyDescriptor pd in pdc)
            {
                string name = pd.Name;
                string prompt = SeparateWords(name);

                Type propertyType = pd.PropertyType;

                // Nullable<T> is unwrapped, so an int? property gets the same integer box as int.
                if (propertyType.IsGenericType &&
                    propertyType.GetGenericTypeDefinition() == typeof(Nullable<>))
                {
                    propertyType = Nullable.GetUnderlyingType(propertyType);
                }
                
                // choices?
                if (propertyType.IsEnum)
                {
                    InputLabel lbl = new InputLabel();
                    lbl.Text = string.Format("{0}:", prompt);
                    _ob.Items.Add(lbl);

                    InputComboBox cmb = new InputComboBox();
                    // The drop-down list only allows picking one of the options, which are the
                    // enum's names; the combo is bound through Text rather than BoundValue, so the
                    // displayed name is what is exchanged with the source.
                    cmb.DropDownStyle = InputComboBoxStyle.DropDownList;
                    _ob.Items.Add(cmb);
                    foreach (object o in Enum.GetValues(propertyType))
                    {
                        var opt = new InputOption() { Text = o.ToString() };
                        cmb.Items.Add(opt);
                    }

                    if (pd.IsReadOnly)
                    {
                        cmb.ReadOnly = true;
                    }
                    AddBinding(cmb, "Text", name);

                    AutoName(lbl, "lbl", name);
                    AutoName(cmb, "cmb", name);
                }
                else
                {
                    // The remaining types are chosen by TypeCode; a code with no case adds neither
                    // a label nor an editor.
                    TypeCode code = Type.GetTypeCode(propertyType);

                    switch (code)
                    {
                        // text box
                        case TypeCode.String:
                            InputLabel lbl = new InputLabel();
                            lbl.Text = string.Format("{0}:", prompt);
                            _ob.Items.Add(lbl);

                            InputTextBox txt = new InputTextBox();
                            txt.Width = MAX_ITEM_WIDTH;
                            if (pd.IsReadOnly)
                            {
                                txt.ReadOnly = true;
                            }
                            _ob.Items.Add(txt);
                            AddBinding(txt, "BoundValue", name);

                            AutoName(lbl, "lbl", name);
                            AutoName(txt, "txt", name);
                            break;

                        // check box
                        case TypeCode.Boolean:
                            // A check box carries the prompt as its own text, so no separate label
                            // is added; a read-only property disables the box instead of setting
                            // ReadOnly.
                            InputCheckBox chk = new InputCheckBox();
                            if (pd.IsReadOnly)
                            {
                                chk.Enabled = false;
                            }
                            chk.Text = prompt;
                            _ob.Items.Add(chk);
                            AddBinding(chk, "BoundValue", name);

                            AutoName(chk, "chk", name);
                            break;

                        // numeric box currencies
                        case TypeCode.Single:
                        case TypeCode.Double:
                        case TypeCode.Decimal:
                            lbl = new InputLabel();
                            lbl.Text = string.Format("{0}:", prompt);
                            _ob.Items.Add(lbl);

                            InputNumericBox num = new InputNumericBox();
                            // Only Decimal gets the two-decimal "N2" format; Single and Double
                            // keep the box's default format.
                            if (code == TypeCode.Decimal)
                            {
                                num.Format = "N2";
                            }
                            num.Width = NUMERIC_WIDTH;
                            if (pd.IsReadOnly)
                            {
                                num.ReadOnly = true;
                            }
                            _ob.Items.Add(num);
                            AddBinding(num, "BoundValue", name);

                            AutoName(lbl, "lbl", name);
                            AutoName(num, "num", name);
                            break;

                        // numeric box integers
                        case TypeCode.Int16:
                        case TypeCode.UInt16:
                        case TypeCode.Int32:
                        case TypeCode.UInt32:
                        case TypeCode.Int64:
                        case TypeCode.UInt64:
                            lbl = new InputLabel();
                            lbl.Text = string.Format("{0}:", prompt);
                            _ob.Items.Add(lbl);

                            InputNumericBox integerNum = new InputNumericBox();
                            // Integer boxes show no decimals and are limited to the exact range of
                            // the property type, e.g. Int16 gives -32768 to 32767; UInt64's
                            // maximum 18446744073709551615 still fits in decimal.
                            integerNum.Format = "0";
                            integerNum.Width = NUMERIC_WIDTH;
                            if (pd.IsReadOnly)
                            {
                                integerNum.ReadOnly = true;
                            }
                            switch (code)
                            {
                                case TypeCode.Int16:
                                    integerNum.Minimum = Convert.ToDecimal(Int16.MinValue);
                                    integerNum.Maximum = Convert.ToDecimal(Int16.MaxValue);
                                    break;
                                case TypeCode.Int32:
                                    integerNum.Minimum = Convert.ToDecimal(Int32.MinValue);
                                    integerNum.Maximum = Convert.ToDecimal(Int32.MaxValue);
                                    break;
                                case TypeCode.Int64:
                                    integerNum.Minimum = Convert.ToDecimal(Int64.MinValue);
                                    integerNum.Maximum = Convert.ToDecimal(Int64.MaxValue);
                                    break;
                                case TypeCode.UInt16:
                                    integerNum.Minimum = Convert.ToDecimal(UInt16.MinValue);
                                    integerNum.Maximum = Convert.ToDecimal(UInt16.MaxValue);
                                    break;
                                case TypeCode.UInt32:
                                    integerNum.Minimum = Convert.ToDecimal(UInt32.MinValue);
                                    integerNum.Maximum = Convert.ToDecimal(UInt32.MaxValue);
                                    break;
                                case TypeCode.UInt64:
                                    integerNum.Minimum = Convert.ToDecimal(UInt64.MinValue);
                                    integerNum.Maximum = Convert.ToDecimal(UInt64.MaxValue);
                                    break;
                            }
                            _ob.Items.Add(integerNum);
                            AddBinding(integerNum, "BoundValue", name);

                            AutoName(lbl, "lbl", name);
                            AutoName(integerNum, "num", name);
                            break;

                        // date time picker
                        case TypeCode.DateTime:
                            lbl = new InputLabel();
                            lbl.Text = string.Format("{0}:", prompt);
                            _ob.Items.Add(lbl);

                            InputDatePicker dtp = new InputDatePicker();
                            dtp.Width = NUMERIC_WIDTH;
                            if (pd.IsReadOnly)
                            {
                                // A read-only date disables the picker.
                                dtp.Enabled = false;
                            }
                            _ob.Items.Add(dtp);
                            AddBinding(dtp, "BoundValue", name);

                            AutoName(lbl, "lbl", name);
                            AutoName(dtp, "dtp", name);
                            break;

                        // picture box
                        case TypeCode.Object:
                            // Only byte[] or object-typed properties become image boxes, and every
                            // other TypeCode.Object type is skipped; the image box is never made
                            // read-only here.
                            if (propertyType == typeof(byte[]) ||
                                propertyType == typeof(object))
                            {
                                lbl = new InputLabel();
                                lbl.Text = string.Format("{0}:", prompt);
                                _ob.Items.Add(lbl);

                                InputImage img = new InputImage();
                                img.Width = IMAGE_WIDTH;
                                img.Height = IMAGE_HEIGHT;
                                _ob.Items.Add(img);
                                AddBinding(img, "BoundValue", name);

                                AutoName(lbl, "lbl", name);
                                AutoName(img, "img", name);
                            }
                            break;

                    }
                }
            }
        }

        /// <summary>
        /// Builds the source path from the panel's own DataMember property rather than the field:
        /// member "Orders" and property "Price" give "Orders.Price", which is bound to the panel's
        /// DataSource with formatting enabled.
        /// </summary>
        void AddBinding(InputComponent comp, string trgProp, string src)
        {
            string dm = _ob.DataMember;
            if(!string.IsNullOrEmpty(dm))
            {
                src = dm + "." + src;
            }
            comp.DataBindings.Add(new System.Windows.Forms.Binding(trgProp, _ob.DataSource, src, true));
        }

        /// <summary>
        /// Turns a property name into a prompt: a space goes between a lowercase letter and a
        /// following uppercase one, and each underscore becomes a space. "FirstName" gives "First
        /// Name", "last_name" gives "last name" and "CustomerID" gives "Customer ID", while
        /// "XMLFile" stays unchanged; an empty name comes back empty.
        /// </summary>
        static string SeparateWords(string text)
        {
            // text.Length is read on every pass, so the loop keeps up with the string as inserted
            // spaces lengthen it.
            for (int i = 0; i < text.Length - 1; ++i)
            {
                if (char.IsLower(text[i]) && char.IsUpper(text[i + 1]))
                {
                    text = string.Format("{0} {1}", text.Substring(0, i + 1), text.Substring(i + 1));

                }
                else if (text[i] == '_')
                {
                   text = string.Format("{0} {1}", text.Substring(0, i), text.Substring(i + 1));
                }
            }

            return text;
        }

        /// <summary>
        /// Names only sited components, as the prefix plus the data with spaces turned into
        /// underscores; when that name is taken in the container it appends 1, 2 and so on until a
        /// name is free, so a second "txtName" becomes "txtName1".
        /// </summary>
        void AutoName(InputComponent comp, string prefix, string data)
        {
            System.ComponentModel.ISite site = comp.Site;
            if (site != null)
            {
                data = data.Replace(' ', '_'); // VB.NET identifiers cannot contain whitespaces

                string newName = prefix + data;
                if (site.Container.Components[newName] == null)
                {
                    site.Name = newName;
                }
                else
                {
                    int i = 1;
                    while (true)
                    {
                        newName = string.Format("{0}{1}{2}", prefix, data, i);
                        if (site.Container.Components[newName] == null)
                        {
                            site.Name = newName;
                            break;
                        }

                        ++i;
                    }
                }
            }
        }

        /// <summary>
        /// Starts from the accelerators already used on the form and gives each accelerator-capable
        /// item one through AddAccelerator; each result is recorded so that later items cannot
        /// reuse that key.
        /// </summary>
        void ProcessAccelerators()
        {
            InputUtil.AcceleratorTable accTable = InputUtil.GetFormAccelerators(_ob, false);
            foreach (InputComponent comp in _ob.Items)
            {
                if (comp is ISupportAccelerator)
                {
                    bool checkHtmlElem = comp is InputHtmlLabel;
                    comp.Text = InputUtil.AddAccelerator(comp.Text, checkHtmlElem, accTable);
                    char ch = InputUtil.GetAccelerator(comp.Text);
                    // char.MinValue means the text carries no accelerator, so nothing is recorded.
                    if(ch != char.MinValue)
                    {
                        accTable[ch] = comp;
                    }
                }
            }
        }

        /// <summary>
        /// Lays out every InputLabel in the panel to measure it, then gives all of them the widest
        /// measured width plus 5; for example, labels measuring 60 and 84 both become 89. With no
        /// labels w stays -1 and nothing changes.
        /// </summary>
        void AdjustPromptWidth()
        {
            int w = -1;
            foreach (InputComponent inputComp in _ob.Items)
            {
                var comp = inputComp as InputLabel;
                if (comp != null)
                {
                    comp.XInputElement.Layout();

                    w = Math.Max(w, comp.XInputElement.Width + 5);
                }
            }

            if (w > -1)
            {
                foreach (InputComponent inputComp in _ob.Items)
                {
                    var comp = inputComp as InputLabel;
                    if (comp != null)
                    {
                        comp.Width = w;
                        comp.XInputElement.SetDirty(true, false);
                    }
                }
            }
        }
        #endregion
    }
}
