using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.Globalization;
using System.Windows.Forms;
using System.Xml;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Represents a record navigator for a data source: move buttons, a position box, a record
	/// count and buttons that add, delete, edit, apply, cancel, save and reload records.
	/// </summary>
	[DefaultEvent("ButtonClick")]
	[DefaultProperty("DataSource")]
	public class InputDataNavigator : InputComponent
	{
		private object _navDataSource;
		private string _navDataMember = string.Empty;
		private CurrencyManager _currencyManager;
		private string _countLabelFormat = DefaultCountLabelFormat;

		private const string DefaultCountLabelFormat = "of {0}";

		/// <summary>
		/// Initializes a new instance of the <see cref="InputDataNavigator"/> class.
		/// </summary>
		public InputDataNavigator()
		{
			// The repeat buttons start with the library's default press timing.
			XInputDataNavigator.MoveButtonPressDelay = InputConst.Navigator_DefaultPressDelay;
			XInputDataNavigator.MoveButtonPressInterval = InputConst.Navigator_DefaultPressInterval;
		}

		internal override void CreateElement()
		{
			XInputElement = new XInputDataNavigator(this);
		}

		#region Serialization

		internal override void Load(XmlNode node)
		{
			LoadCommonProperties(node, ExcludedProperties.Text | ExcludedProperties.Data);
			// Each missing attribute restores the default that Save leaves out.
			string s = InputUtil.Read(node, "navigatorItems", string.Empty);
			NavigatorItems = s.Length > 0 ? (InputNavigatorItems)Enum.Parse(typeof(InputNavigatorItems), s) : InputNavigatorItems.All;
			ShowEditButton = InputUtil.Read(node, "showEditButton", false);
			ShowSaveButton = InputUtil.Read(node, "showSaveButton", false);
			ShowReloadButton = InputUtil.Read(node, "showReloadButton", false);
			CountLabelFormat = InputUtil.Read(node, "countLabelFormat", DefaultCountLabelFormat);
			WrongPositionErrorText = InputUtil.Read(node, "wrongPositionErrorText", InputConst.DataNavigator_WrongPositionText);
			PositionWidth = InputUtil.Read(node, "positionWidth", InputConst.Navigator_DefaultPositionWidth);
			MoveButtonPressDelay = InputUtil.Read(node, "moveButtonPressDelay", InputConst.Navigator_DefaultPressDelay);
			MoveButtonPressInterval = InputUtil.Read(node, "moveButtonPressInterval", InputConst.Navigator_DefaultPressInterval);
			s = InputUtil.Read(node, "textAlign", string.Empty);
			TextAlign = s.Length > 0 ? (HorizontalAlignment)Enum.Parse(typeof(HorizontalAlignment), s) : System.Windows.Forms.HorizontalAlignment.Left;
			// The size is read with the invariant culture, as Save writes it.
			s = InputUtil.Read(node, "imageSize", "-1, -1");
			ImageSize = (Size)TypeDescriptor.GetConverter(typeof(Size)).ConvertFromString(null, CultureInfo.InvariantCulture, s);
			s = InputUtil.Read(node, "imageAlign", string.Empty);
			ImageAlign = s.Length > 0 ? (InputImageAlignment)Enum.Parse(typeof(InputImageAlignment), s) : InputImageAlignment.MiddleCenter;
			s = InputUtil.Read(node, "imageScaling", string.Empty);
			ImageScaling = s.Length > 0 ? (InputImageScaling)Enum.Parse(typeof(InputImageScaling), s) : InputImageScaling.Scale;
			MoveFirstImage = InputUtil.ReadImage(node, "moveFirstImage");
			MovePreviousImage = InputUtil.ReadImage(node, "movePreviousImage");
			MoveNextImage = InputUtil.ReadImage(node, "moveNextImage");
			MoveLastImage = InputUtil.ReadImage(node, "moveLastImage");
			AddNewImage = InputUtil.ReadImage(node, "addNewImage");
			DeleteImage = InputUtil.ReadImage(node, "deleteImage");
			EditImage = InputUtil.ReadImage(node, "editImage");
			ApplyImage = InputUtil.ReadImage(node, "applyImage");
			CancelImage = InputUtil.ReadImage(node, "cancelImage");
			SaveImage = InputUtil.ReadImage(node, "saveImage");
			ReloadImage = InputUtil.ReadImage(node, "reloadImage");
		}

		internal override void Save(XmlWriter writer)
		{
			writer.WriteStartElement("dataNavigator");
			SaveCommonProperties(writer, ExcludedProperties.Text | ExcludedProperties.Data);
			if (NavigatorItems != InputNavigatorItems.All)
				writer.WriteAttributeString("navigatorItems", NavigatorItems.ToString());
			InputUtil.Write(writer, "showEditButton", ShowEditButton, false);
			InputUtil.Write(writer, "showSaveButton", ShowSaveButton, false);
			InputUtil.Write(writer, "showReloadButton", ShowReloadButton, false);
			InputUtil.Write(writer, "countLabelFormat", CountLabelFormat, DefaultCountLabelFormat);
			InputUtil.Write(writer, "wrongPositionErrorText", WrongPositionErrorText, InputConst.DataNavigator_WrongPositionText);
			InputUtil.Write(writer, "positionWidth", PositionWidth, InputConst.Navigator_DefaultPositionWidth);
			InputUtil.Write(writer, "moveButtonPressDelay", MoveButtonPressDelay, InputConst.Navigator_DefaultPressDelay);
			InputUtil.Write(writer, "moveButtonPressInterval", MoveButtonPressInterval, InputConst.Navigator_DefaultPressInterval);
			if (TextAlign != System.Windows.Forms.HorizontalAlignment.Left)
				writer.WriteAttributeString("textAlign", TextAlign.ToString());
			string s = TypeDescriptor.GetConverter(typeof(Size)).ConvertToString(null, CultureInfo.InvariantCulture, ImageSize);
			InputUtil.Write(writer, "imageSize", s, "-1, -1");
			if (ImageAlign != InputImageAlignment.MiddleCenter)
				writer.WriteAttributeString("imageAlign", ImageAlign.ToString());
			if (ImageScaling != InputImageScaling.Scale)
				writer.WriteAttributeString("imageScaling", ImageScaling.ToString());
			InputUtil.WriteImage(writer, "moveFirstImage", MoveFirstImage);
			InputUtil.WriteImage(writer, "movePreviousImage", MovePreviousImage);
			InputUtil.WriteImage(writer, "moveNextImage", MoveNextImage);
			InputUtil.WriteImage(writer, "moveLastImage", MoveLastImage);
			InputUtil.WriteImage(writer, "addNewImage", AddNewImage);
			InputUtil.WriteImage(writer, "deleteImage", DeleteImage);
			InputUtil.WriteImage(writer, "editImage", EditImage);
			InputUtil.WriteImage(writer, "applyImage", ApplyImage);
			InputUtil.WriteImage(writer, "cancelImage", CancelImage);
			InputUtil.WriteImage(writer, "saveImage", SaveImage);
			InputUtil.WriteImage(writer, "reloadImage", ReloadImage);
			writer.WriteEndElement();
		}

		#endregion

		#region Data source

		/// <summary>
		/// Gets or sets the data source whose records are navigated.
		/// </summary>
		[C1Description("InputDataNavigator.DataSource", "The data source whose records are navigated.")]
		[AttributeProvider(typeof(IListSource))]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		public override object DataSource
		{
			get { return _navDataSource; }
			set { SetDataBinding(value, _navDataMember); }
		}

		/// <summary>
		/// Gets or sets the list within <see cref="DataSource"/> whose records are navigated.
		/// </summary>
		[C1Category("Data")]
		[C1Description("InputDataNavigator.DataMember", "The list within the data source whose records are navigated.")]
		[DefaultValue("")]
		[Editor("System.Windows.Forms.Design.DataMemberListEditor, System.Design", typeof(UITypeEditor))]
		public string DataMember
		{
			get { return _navDataMember; }
			set { SetDataBinding(_navDataSource, value); }
		}

		/// <summary>
		/// A navigator is not bound to a field; use <see cref="DataMember"/>.
		/// </summary>
		[Browsable(false)]
		[EditorBrowsable(EditorBrowsableState.Never)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public override string DataField
		{
			get { return base.DataField; }
			set { }
		}

		/// <summary>
		/// A navigator has no bound value.
		/// </summary>
		[Browsable(false)]
		[EditorBrowsable(EditorBrowsableState.Never)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Bindable(false)]
		public override object BoundValue
		{
			get { return base.BoundValue; }
			set { }
		}

		/// <summary>
		/// The navigator disables itself when it has no data, whatever this value is.
		/// </summary>
		[Browsable(false)]
		[EditorBrowsable(EditorBrowsableState.Never)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public override bool DisableOnNoData
		{
			get { return base.DisableOnNoData; }
			set { }
		}

		/// <summary>
		/// Sets the data source and the data member at once.
		/// </summary>
		/// <param name="dataSource">The data source whose records are navigated.</param>
		/// <param name="dataMember">The list within the data source, or an empty string.</param>
		public void SetDataBinding(object dataSource, string dataMember)
		{
			if (dataMember == null)
				dataMember = string.Empty;
			_navDataSource = dataSource;
			_navDataMember = dataMember;
			UpdateCurrencyManager();
		}

		/// <summary>
		/// The currency manager of the navigated list, from the component's binding context; null
		/// without a data source or a binding context.
		/// </summary>
		internal CurrencyManager CurrencyManager
		{
			get { return _currencyManager; }
		}

		/// <summary>
		/// Gets or sets the zero-based position of the current record; -1 when there is none.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int Position
		{
			get { return _currencyManager != null ? _currencyManager.Position : -1; }
			set
			{
				if (_currencyManager != null)
					_currencyManager.Position = value;
			}
		}

		internal override bool SetInputPanel(C1InputPanel inputPanel)
		{
			// The binding context comes from the panel, so the manager is looked up again.
			bool changed = base.SetInputPanel(inputPanel);
			if (changed)
				UpdateCurrencyManager();
			return changed;
		}

		internal override void OnBindingContextChanged()
		{
			base.OnBindingContextChanged();
			UpdateCurrencyManager();
		}

		/// <summary>
		/// Moves the list and position handlers to the manager of the current source, member and
		/// binding context, then refreshes the buttons, the position box and the count label.
		/// </summary>
		private void UpdateCurrencyManager()
		{
			CurrencyManager manager = null;
			BindingContext context = BindingContext;
			if (_navDataSource != null && context != null)
			{
				// A member that the source lacks leaves the navigator without a manager, which
				// disables it, instead of throwing from a property setter.
				try
				{
					manager = context[_navDataSource, _navDataMember] as CurrencyManager;
				}
				catch (ArgumentException)
				{
					manager = null;
				}
			}

			if (manager != _currencyManager)
			{
				if (_currencyManager != null)
				{
					_currencyManager.PositionChanged -= new EventHandler(OnManagerPositionChanged);
					_currencyManager.ListChanged -= new ListChangedEventHandler(OnManagerListChanged);
				}
				_currencyManager = manager;
				if (_currencyManager != null)
				{
					_currencyManager.PositionChanged += new EventHandler(OnManagerPositionChanged);
					_currencyManager.ListChanged += new ListChangedEventHandler(OnManagerListChanged);
				}
			}
			RefreshNavigator();
		}

		private void OnManagerPositionChanged(object sender, EventArgs e)
		{
			XInputDataNavigator.UpdatePositionText();
			XInputDataNavigator.UpdateButtons();
		}

		private void OnManagerListChanged(object sender, ListChangedEventArgs e)
		{
			RefreshNavigator();
		}

		private void RefreshNavigator()
		{
			XInputDataNavigator.UpdateButtons();
			XInputDataNavigator.UpdatePositionText();
			XInputDataNavigator.UpdateCountLabel();
		}

		#endregion

		#region Properties

		/// <summary>
		/// Gets or sets whether the navigator can be used. It is disabled anyway while it has no data.
		/// </summary>
		public override bool Enabled
		{
			// The user's setting is kept in WasEnabled; UpdateButtons applies it together with the
			// state of the data.
			get { return XInputDataNavigator.WasEnabled; }
			set
			{
				XInputDataNavigator.WasEnabled = value;
				XInputDataNavigator.UpdateButtons();
			}
		}

		/// <summary>
		/// Gets or sets the format of the record count label; {0} stands for the number of records.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.CountLabelFormat", "The format of the record count label; {0} stands for the number of records.")]
		[DefaultValue(DefaultCountLabelFormat)]
		[Localizable(true)]
		public string CountLabelFormat
		{
			get { return _countLabelFormat; }
			set
			{
				if (value == null)
					value = string.Empty;
				if (_countLabelFormat != value)
				{
					_countLabelFormat = value;
					XInputDataNavigator.UpdateCountLabel();
				}
			}
		}

		/// <summary>
		/// Gets or sets the error text shown for a position that is not a record number; {0} stands
		/// for the text typed.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.WrongPositionErrorText", "The error text shown when the typed position is not a valid record number.")]
		[Localizable(true)]
		public string WrongPositionErrorText
		{
			get { return XInputDataNavigator.WrongPositionErrorText; }
			set { XInputDataNavigator.WrongPositionErrorText = value != null ? value : string.Empty; }
		}

		/// <summary>
		/// The designer persists the error text only when it differs from the localized default.
		/// </summary>
		protected bool ShouldSerializeWrongPositionErrorText()
		{
			return WrongPositionErrorText != InputConst.DataNavigator_WrongPositionText;
		}

		/// <summary>
		/// Restores the localized default error text.
		/// </summary>
		protected void ResetWrongPositionErrorText()
		{
			WrongPositionErrorText = InputConst.DataNavigator_WrongPositionText;
		}

		/// <summary>
		/// Gets or sets which of the move buttons, position box, count label and data buttons are shown.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.NavigatorItems", "The items shown by the navigator.")]
		[DefaultValue(InputNavigatorItems.All)]
		public InputNavigatorItems NavigatorItems
		{
			get { return XInputDataNavigator.NavigatorItems; }
			set { XInputDataNavigator.NavigatorItems = value; }
		}

		/// <summary>
		/// Gets or sets whether the Edit button is shown.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.ShowEditButton", "Indicates whether the Edit button is shown.")]
		[DefaultValue(false)]
		public bool ShowEditButton
		{
			get { return XInputDataNavigator.ShowEditButton; }
			set { XInputDataNavigator.ShowEditButton = value; }
		}

		/// <summary>
		/// Gets or sets whether the Save button is shown.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.ShowSaveButton", "Indicates whether the Save button is shown.")]
		[DefaultValue(false)]
		public bool ShowSaveButton
		{
			get { return XInputDataNavigator.ShowSaveButton; }
			set { XInputDataNavigator.ShowSaveButton = value; }
		}

		/// <summary>
		/// Gets or sets whether the Reload button is shown.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.ShowReloadButton", "Indicates whether the Reload button is shown.")]
		[DefaultValue(false)]
		public bool ShowReloadButton
		{
			get { return XInputDataNavigator.ShowReloadButton; }
			set { XInputDataNavigator.ShowReloadButton = value; }
		}

		/// <summary>
		/// Gets or sets the width of the position box before zooming. Values below 1 are ignored.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.PositionWidth", "The width of the position box.")]
		[DefaultValue(InputConst.Navigator_DefaultPositionWidth)]
		public int PositionWidth
		{
			get { return XInputDataNavigator.PositionWidth; }
			set { XInputDataNavigator.PositionWidth = value; }
		}

		/// <summary>
		/// Gets or sets the alignment of the text in the position box.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.TextAlign", "The alignment of the text in the position box.")]
		[DefaultValue(System.Windows.Forms.HorizontalAlignment.Left)]
		[Localizable(true)]
		public HorizontalAlignment TextAlign
		{
			get { return XInputDataNavigator.TextAlign; }
			set { XInputDataNavigator.TextAlign = value; }
		}

		/// <summary>
		/// Gets or sets the delay in milliseconds before a held Previous or Next button repeats.
		/// </summary>
		[C1Category("Behavior")]
		[C1Description("InputDataNavigator.MoveButtonPressDelay", "The delay, in milliseconds, before a pressed move button starts repeating.")]
		[DefaultValue(InputConst.Navigator_DefaultPressDelay)]
		public int MoveButtonPressDelay
		{
			get { return XInputDataNavigator.MoveButtonPressDelay; }
			set
			{
				if (value < 0)
					InputUtil.ConstraintGE(value, 0, "MoveButtonPressDelay");
				XInputDataNavigator.MoveButtonPressDelay = value;
			}
		}

		/// <summary>
		/// Gets or sets the interval in milliseconds between repeats of a held Previous or Next button.
		/// </summary>
		[C1Category("Behavior")]
		[C1Description("InputDataNavigator.MoveButtonPressInterval", "The interval, in milliseconds, between repeats of a pressed move button.")]
		[DefaultValue(InputConst.Navigator_DefaultPressInterval)]
		public int MoveButtonPressInterval
		{
			get { return XInputDataNavigator.MoveButtonPressInterval; }
			set
			{
				if (value < 0)
					InputUtil.ConstraintGE(value, 0, "MoveButtonPressInterval");
				XInputDataNavigator.MoveButtonPressInterval = value;
			}
		}

		/// <summary>
		/// Gets or sets the size of the button images; -1 takes the size from the image.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.ImageSize", "The size of the images displayed on the buttons.")]
		[DefaultValue(typeof(Size), "-1, -1")]
		public Size ImageSize
		{
			get { return XInputDataNavigator.ImageSize; }
			set { XInputDataNavigator.ImageSize = value; }
		}

		/// <summary>
		/// Gets or sets the alignment of the button images within <see cref="ImageSize"/>.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.ImageAlign", "The alignment of the button images within the bounds specified by the ImageSize property.")]
		[DefaultValue(InputImageAlignment.MiddleCenter)]
		public InputImageAlignment ImageAlign
		{
			get { return XInputDataNavigator.ImageAlign; }
			set { XInputDataNavigator.ImageAlign = value; }
		}

		/// <summary>
		/// Gets or sets how the button images are scaled to fit <see cref="ImageSize"/>.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.ImageScaling", "Specifies how the button images will be scaled to fit within 'ImageSize'.")]
		[DefaultValue(InputImageScaling.Scale)]
		public InputImageScaling ImageScaling
		{
			get { return XInputDataNavigator.ImageScaling; }
			set { XInputDataNavigator.ImageScaling = value; }
		}

		/// <summary>Gets or sets the image of the MoveFirst button.</summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.MoveFirstImage", "The image of the MoveFirst button.")]
		[DefaultValue(null)]
		public Image MoveFirstImage
		{
			get { return XInputDataNavigator.MoveFirstImage; }
			set { XInputDataNavigator.MoveFirstImage = value; ReapplyImages(); }
		}

		/// <summary>Gets or sets the image of the MovePrevious button.</summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.MovePreviousImage", "The image of the MovePrevious button.")]
		[DefaultValue(null)]
		public Image MovePreviousImage
		{
			get { return XInputDataNavigator.MovePreviousImage; }
			set { XInputDataNavigator.MovePreviousImage = value; ReapplyImages(); }
		}

		/// <summary>Gets or sets the image of the MoveNext button.</summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.MoveNextImage", "The image of the MoveNext button.")]
		[DefaultValue(null)]
		public Image MoveNextImage
		{
			get { return XInputDataNavigator.MoveNextImage; }
			set { XInputDataNavigator.MoveNextImage = value; ReapplyImages(); }
		}

		/// <summary>Gets or sets the image of the MoveLast button.</summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.MoveLastImage", "The image of the MoveLast button.")]
		[DefaultValue(null)]
		public Image MoveLastImage
		{
			get { return XInputDataNavigator.MoveLastImage; }
			set { XInputDataNavigator.MoveLastImage = value; ReapplyImages(); }
		}

		/// <summary>Gets or sets the image of the AddNew button.</summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.AddNewImage", "The image of the AddNew button.")]
		[DefaultValue(null)]
		public Image AddNewImage
		{
			get { return XInputDataNavigator.AddNewImage; }
			set { XInputDataNavigator.AddNewImage = value; ReapplyImages(); }
		}

		/// <summary>Gets or sets the image of the Delete button.</summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.DeleteImage", "The image of the Delete button.")]
		[DefaultValue(null)]
		public Image DeleteImage
		{
			get { return XInputDataNavigator.DeleteImage; }
			set { XInputDataNavigator.DeleteImage = value; ReapplyImages(); }
		}

		/// <summary>Gets or sets the image of the Edit button.</summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.EditImage", "The image of the Edit button.")]
		[DefaultValue(null)]
		public Image EditImage
		{
			get { return XInputDataNavigator.EditImage; }
			set { XInputDataNavigator.EditImage = value; ReapplyImages(); }
		}

		/// <summary>Gets or sets the image of the Apply button.</summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.ApplyImage", "The image of the Apply button.")]
		[DefaultValue(null)]
		public Image ApplyImage
		{
			get { return XInputDataNavigator.ApplyImage; }
			set { XInputDataNavigator.ApplyImage = value; ReapplyImages(); }
		}

		/// <summary>Gets or sets the image of the Cancel button.</summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.CancelImage", "The image of the Cancel button.")]
		[DefaultValue(null)]
		public Image CancelImage
		{
			get { return XInputDataNavigator.CancelImage; }
			set { XInputDataNavigator.CancelImage = value; ReapplyImages(); }
		}

		/// <summary>Gets or sets the image of the Save button.</summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.SaveImage", "The image of the Save button.")]
		[DefaultValue(null)]
		public Image SaveImage
		{
			get { return XInputDataNavigator.SaveImage; }
			set { XInputDataNavigator.SaveImage = value; ReapplyImages(); }
		}

		/// <summary>Gets or sets the image of the Reload button.</summary>
		[C1Category("Appearance")]
		[C1Description("InputDataNavigator.ReloadImage", "The image of the Reload button.")]
		[DefaultValue(null)]
		public Image ReloadImage
		{
			get { return XInputDataNavigator.ReloadImage; }
			set { XInputDataNavigator.ReloadImage = value; ReapplyImages(); }
		}

		/// <summary>
		/// The image elements size themselves from the image when styles are applied, so a new
		/// image needs the styles applied again.
		/// </summary>
		private void ReapplyImages()
		{
			XInputDataNavigator.ReapplyTheme();
		}

		#endregion

		#region Methods

		/// <summary>
		/// Returns the tooltip text of a navigator button.
		/// </summary>
		public string GetButtonToolTip(InputNavigatorButton button)
		{
			return XInputDataNavigator.GetButtonToolTip(button);
		}

		/// <summary>
		/// Sets the tooltip text of a navigator button; null clears it.
		/// </summary>
		public void SetButtonToolTip(InputNavigatorButton button, string text)
		{
			XInputDataNavigator.SetButtonToolTip(button, text);
		}

		/// <summary>
		/// Returns whether a navigator button is enabled for the current record and list.
		/// </summary>
		public bool IsButtonEnabled(InputNavigatorButton button)
		{
			return XInputDataNavigator.IsButtonEnabled(button);
		}

		#endregion

		#region Events

		/// <summary>
		/// Occurs when a navigator button is clicked, before its action runs. Setting
		/// <see cref="InputNavigatorClickEventArgs.Handled"/> skips the action.
		/// </summary>
		[C1Category("Action")]
		[C1Description("InputDataNavigator.ButtonClick", "Fires when a navigator button is clicked.")]
		public event EventHandler<InputNavigatorClickEventArgs> ButtonClick;

		/// <summary>
		/// Occurs before the current record is deleted; setting Cancel keeps it.
		/// </summary>
		[C1Category("Action")]
		[C1Description("InputDataNavigator.ConfirmDelete", "Fires before the current record is deleted.")]
		public event CancelEventHandler ConfirmDelete;

		/// <summary>
		/// Occurs when the Edit button asks for the current record to be edited.
		/// </summary>
		[C1Category("Action")]
		[C1Description("InputDataNavigator.Editing", "Fires when the Edit button is clicked.")]
		public event EventHandler<InputNavigatorEditingEventArgs> Editing;

		/// <summary>
		/// Occurs when a navigator action throws. An unhandled error is thrown on.
		/// </summary>
		[C1Category("Action")]
		[C1Description("InputDataNavigator.Error", "Fires when a navigator action fails.")]
		public event EventHandler<InputNavigatorErrorEventArgs> Error;

		/// <summary>
		/// Occurs when the Save button asks for the data to be saved.
		/// </summary>
		[C1Category("Action")]
		[C1Description("InputDataNavigator.SaveData", "Fires when the Save button is clicked.")]
		public event EventHandler SaveData;

		/// <summary>
		/// Occurs when the Reload button asks for the data to be reloaded.
		/// </summary>
		[C1Category("Action")]
		[C1Description("InputDataNavigator.ReloadData", "Fires when the Reload button is clicked.")]
		public event EventHandler ReloadData;

		/// <summary>Raises the <see cref="ButtonClick"/> event.</summary>
		protected virtual void OnButtonClick(InputNavigatorClickEventArgs e)
		{
			if (ButtonClick != null)
				ButtonClick(this, e);
		}

		/// <summary>Raises the <see cref="ConfirmDelete"/> event.</summary>
		protected virtual void OnConfirmDelete(CancelEventArgs e)
		{
			if (ConfirmDelete != null)
				ConfirmDelete(this, e);
		}

		/// <summary>Raises the <see cref="Editing"/> event.</summary>
		protected virtual void OnEditing(InputNavigatorEditingEventArgs e)
		{
			if (Editing != null)
				Editing(this, e);
		}

		/// <summary>Raises the <see cref="Error"/> event.</summary>
		protected virtual void OnError(InputNavigatorErrorEventArgs e)
		{
			if (Error != null)
				Error(this, e);
		}

		/// <summary>Raises the <see cref="SaveData"/> event.</summary>
		protected virtual void OnSaveData(EventArgs e)
		{
			if (SaveData != null)
				SaveData(this, e);
		}

		/// <summary>Raises the <see cref="ReloadData"/> event.</summary>
		protected virtual void OnReloadData(EventArgs e)
		{
			if (ReloadData != null)
				ReloadData(this, e);
		}

		/// <summary>
		/// Raises ButtonClick and, unless a handler marked it handled, runs the button's action.
		/// </summary>
		internal void RaiseButtonClick(InputNavigatorButton button)
		{
			if (IsDisposed)
				return;
			InputNavigatorClickEventArgs e = new InputNavigatorClickEventArgs(button);
			OnButtonClick(e);
			if (e.Handled)
				return;

			XInputDataNavigator nav = XInputDataNavigator;
			switch (button)
			{
				case InputNavigatorButton.MoveFirst: nav.OnMoveFirst(); break;
				case InputNavigatorButton.MovePrevious: nav.OnMovePrevious(false); break;
				case InputNavigatorButton.MoveNext: nav.OnMoveNext(false); break;
				case InputNavigatorButton.MoveLast: nav.OnMoveLast(); break;
				case InputNavigatorButton.AddNew: nav.OnAddNew(); break;
				case InputNavigatorButton.Delete: nav.OnDelete(); break;
				case InputNavigatorButton.Edit: nav.OnEdit(); break;
				case InputNavigatorButton.Apply: nav.OnApply(); break;
				case InputNavigatorButton.Cancel: nav.OnCancel(); break;
				case InputNavigatorButton.Save: nav.OnSave(); break;
				case InputNavigatorButton.Reload: nav.OnReload(); break;
			}
		}

		internal void RaiseConfirmDelete(CancelEventArgs e)
		{
			if (!IsDisposed)
				OnConfirmDelete(e);
		}

		internal void RaiseEditing(int position)
		{
			if (!IsDisposed)
				OnEditing(new InputNavigatorEditingEventArgs(position));
		}

		internal void RaiseError(InputNavigatorErrorEventArgs e)
		{
			if (!IsDisposed)
				OnError(e);
		}

		internal void RaiseSaveData()
		{
			if (!IsDisposed)
				OnSaveData(EventArgs.Empty);
		}

		internal void RaiseReloadData()
		{
			if (!IsDisposed)
				OnReloadData(EventArgs.Empty);
		}

		#endregion

		#region Overrides

		internal override NewItemType GetItemType()
		{
			return NewItemType.InputDataNavigator;
		}

		internal override bool ShouldAttachBindingEvents
		{
			get { return false; }
		}

		internal override bool SupportDoubleClick
		{
			get { return false; }
		}

		internal override Control ContainedControl
		{
			get { return XInputDataNavigator.TextBoxControl; }
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && _currencyManager != null)
			{
				_currencyManager.PositionChanged -= new EventHandler(OnManagerPositionChanged);
				_currencyManager.ListChanged -= new ListChangedEventHandler(OnManagerListChanged);
				_currencyManager = null;
			}
			base.Dispose(disposing);
		}

		#endregion

		internal XInputDataNavigator XInputDataNavigator
		{
			get { return (XInputDataNavigator)XInputElement; }
		}
	}
}
