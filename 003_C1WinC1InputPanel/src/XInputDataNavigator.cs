/*
 * Builds and drives a record navigator bar for a data-bound input panel: move, add, delete, edit,
 * apply, cancel, save and reload buttons around a text box that shows the current one-based
 * position and a label that shows the record count. Initialize builds the element tree once and
 * also lists the elements in left-to-right order in navigatorElements. Separators read that list
 * in every style pass, and buttons read it in theme passes, to pick their width or rounded-end
 * style from their visible neighbours. Each style pass restyles every child and then calls
 * UpdateButtons and UpdateCountLabel, which read the owning component's CurrencyManager to enable
 * buttons and fill in the count. The OnMove..., OnAddNew and related methods do the
 * CurrencyManager work and route failures through an error event that rethrows unless a handler
 * marks it handled. A typed position is checked on Enter or on validation and committed through
 * the component's Position.
 */
#pragma warning disable 1591

using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
	internal class XInputDataNavigator : XInputElement, IImageHolder
	{
		/// <summary>
		/// Sole child of the navigator. The button row is docked left and positionPanel fills the
		/// remaining width.
		/// </summary>
		private DockPanel topPanel;
		private RowPanel navigatorPanel;
		private RowPanel positionPanel;
		/// <summary>
		/// Groups the position text box, the count label and the separators around them, and sits
		/// between the previous and next buttons in navigatorPanel.
		/// </summary>
		private RowPanel centerPanel;

		private NavigatorButtonElement moveFirstButton;
		private NavigatorRepeatButtonElement movePreviousButton;
		private NavigatorSeparatorElement buttonPositionSeparator;
		private InputTextBoxElement positionValueTextBox;
		private NavigatorSeparatorElement positionValueSeparator;
		private TextElement countLabelElement;
		private NavigatorSeparatorElement labelDataSeparator;
		private NavigatorRepeatButtonElement moveNextButton;
		private NavigatorButtonElement moveLastButton;
		private NavigatorSeparatorElement moveDataButtonSeparator;
		private NavigatorButtonElement addNewButton;
		private NavigatorButtonElement deleteButton;
		private NavigatorButtonElement editButton;
		private NavigatorSeparatorElement dataSeparator;
		private NavigatorButtonElement applyButton;
		private NavigatorButtonElement cancelButton;
		private NavigatorSeparatorElement buttonManageSeparator;
		private NavigatorButtonElement saveButton;
		private NavigatorButtonElement reloadButton;

		private ButtonImageElement moveFirstImageElement;
		private ButtonImageElement movePreviousImageElement;
		private ButtonImageElement moveNextImageElement;
		private ButtonImageElement moveLastImageElement;
		private ButtonImageElement addNewImageElement;
		private ButtonImageElement deleteImageElement;
		private ButtonImageElement editImageElement;
		private ButtonImageElement applyImageElement;
		private ButtonImageElement cancelImageElement;
		private ButtonImageElement saveImageElement;
		private ButtonImageElement reloadImageElement;

		/// <summary>
		/// Tooltip texts indexed by (int)InputNavigatorButton. The array is sized to the enum's
		/// value count, so every button value must fall in 0..count-1.
		/// </summary>
		private string[] buttonTips;
		private HorizontalAlignment textAlign;
		private string positionErrorText;
		private bool showEditButton;
		private bool showSaveButton;
		private bool showReloadButton;
		/// <summary>
		/// Flag set of visible items. The setter only acts on a change, so the default All leaves
		/// the elements' initial visibility as Initialize set it.
		/// </summary>
		private InputNavigatorItems navigatorItems = InputNavigatorItems.All;
		/// <summary>
		/// Flat list of the bar's elements in visual order, including centerPanel's children but
		/// not centerPanel itself. Separator widths and button end styles are decided from each
		/// element's visible neighbours in this list, so its order must match the layout.
		/// </summary>
		private ArrayList navigatorElements = new ArrayList();
		/// <summary>
		/// Starts at the InputUtil.NotSetSize marker, and IImageHolder.ImageSize hands that marker
		/// to the image elements until a size is set.
		/// </summary>
		private Size imageSize = InputUtil.NotSetSize;
		private InputImageAlignment imageAlign = InputImageAlignment.MiddleCenter;
		private InputImageScaling imageScaling = InputImageScaling.Scale;
		/// <summary>
		/// Width of the position box before zoom. ApplyStyleSet and ApplyTheme scale it by the
		/// style set's zoom.
		/// </summary>
		private int positionWidth = 50;

		internal XInputDataNavigator(InputDataNavigator inputDataNavigator)
			: base(inputDataNavigator)
		{
		}

		protected override void Initialize()
		{
			base.Initialize();

			// The whole bar is laid out horizontally, and the navigator starts non-focusable.
			// UpdateButtons makes it focusable only when there is a current record and the
			// position box is visible.
			Orientation = Orientation.Horizontal;

			Focusable = false;

			topPanel = new DockPanel();
			navigatorPanel = new RowPanel();
			positionPanel = new RowPanel();
			centerPanel = new RowPanel();

			moveFirstButton = new NavigatorButtonElement(this, InputNavigatorButton.MoveFirst);
			movePreviousButton = new NavigatorRepeatButtonElement(this, InputNavigatorButton.MovePrevious);
			buttonPositionSeparator = new NavigatorSeparatorElement(this);
			positionValueTextBox = new InputTextBoxElement(this);
			positionValueSeparator = new NavigatorSeparatorElement(this);
			countLabelElement = new TextElement();
			labelDataSeparator = new NavigatorSeparatorElement(this);
			moveNextButton = new NavigatorRepeatButtonElement(this, InputNavigatorButton.MoveNext);
			moveLastButton = new NavigatorButtonElement(this, InputNavigatorButton.MoveLast);
			moveDataButtonSeparator = new NavigatorSeparatorElement(this);
			addNewButton = new NavigatorButtonElement(this, InputNavigatorButton.AddNew);
			deleteButton = new NavigatorButtonElement(this, InputNavigatorButton.Delete);
			editButton = new NavigatorButtonElement(this, InputNavigatorButton.Edit);
			dataSeparator = new NavigatorSeparatorElement(this);
			applyButton = new NavigatorButtonElement(this, InputNavigatorButton.Apply);
			cancelButton = new NavigatorButtonElement(this, InputNavigatorButton.Cancel);
			buttonManageSeparator = new NavigatorSeparatorElement(this);
			saveButton = new NavigatorButtonElement(this, InputNavigatorButton.Save);
			reloadButton = new NavigatorButtonElement(this, InputNavigatorButton.Reload);

			// Hidden by default to match the false defaults of showEditButton, showSaveButton and
			// showReloadButton. Setting one of those properties to true is then a real change, and
			// its setter shows the button.
			editButton.Visible = false;
			saveButton.Visible = false;
			reloadButton.Visible = false;

			moveFirstImageElement = new ButtonImageElement(this, true);
			movePreviousImageElement = new ButtonImageElement(this, true);
			moveNextImageElement = new ButtonImageElement(this, true);
			moveLastImageElement = new ButtonImageElement(this, true);
			addNewImageElement = new ButtonImageElement(this, false);
			deleteImageElement = new ButtonImageElement(this, false);
			editImageElement = new ButtonImageElement(this, false);
			applyImageElement = new ButtonImageElement(this, false);
			cancelImageElement = new ButtonImageElement(this, false);
			saveImageElement = new ButtonImageElement(this, false);
			reloadImageElement = new ButtonImageElement(this, false);

			moveFirstButton.Children.Add(moveFirstImageElement);
			movePreviousButton.Children.Add(movePreviousImageElement);
			moveNextButton.Children.Add(moveNextImageElement);
			moveLastButton.Children.Add(moveLastImageElement);
			addNewButton.Children.Add(addNewImageElement);
			deleteButton.Children.Add(deleteImageElement);
			editButton.Children.Add(editImageElement);
			applyButton.Children.Add(applyImageElement);
			cancelButton.Children.Add(cancelImageElement);
			saveButton.Children.Add(saveImageElement);
			reloadButton.Children.Add(reloadImageElement);

			// The previous and next buttons sit on either side of centerPanel, so the position box
			// and count label appear between them.
			navigatorPanel.Children.Add(moveFirstButton);
			navigatorPanel.Children.Add(movePreviousButton);
			centerPanel.Children.Add(buttonPositionSeparator);
			centerPanel.Children.Add(positionValueTextBox);
			centerPanel.Children.Add(positionValueSeparator);
			centerPanel.Children.Add(countLabelElement);
			centerPanel.Children.Add(labelDataSeparator);
			navigatorPanel.Children.Add(centerPanel);
			navigatorPanel.Children.Add(moveNextButton);
			navigatorPanel.Children.Add(moveLastButton);
			navigatorPanel.Children.Add(moveDataButtonSeparator);
			navigatorPanel.Children.Add(addNewButton);
			navigatorPanel.Children.Add(deleteButton);
			navigatorPanel.Children.Add(editButton);
			navigatorPanel.Children.Add(dataSeparator);
			navigatorPanel.Children.Add(applyButton);
			navigatorPanel.Children.Add(cancelButton);
			navigatorPanel.Children.Add(buttonManageSeparator);
			navigatorPanel.Children.Add(saveButton);
			navigatorPanel.Children.Add(reloadButton);

			// Docking the button row left keeps it at its natural width, while positionPanel takes
			// whatever space is left.
			topPanel.AddChild(navigatorPanel, DockStyle.Left);
			topPanel.AddChild(positionPanel, DockStyle.Fill);

			Children.Add(topPanel);

			// This must repeat the visual order above, with centerPanel flattened into its
			// children. CheckButtonPlace and the separators look at neighbours by index in this
			// list.
			navigatorElements.Add(moveFirstButton);
			navigatorElements.Add(movePreviousButton);
			navigatorElements.Add(buttonPositionSeparator);
			navigatorElements.Add(positionValueTextBox);
			navigatorElements.Add(positionValueSeparator);
			navigatorElements.Add(countLabelElement);
			navigatorElements.Add(labelDataSeparator);
			navigatorElements.Add(moveNextButton);
			navigatorElements.Add(moveLastButton);
			navigatorElements.Add(moveDataButtonSeparator);
			navigatorElements.Add(addNewButton);
			navigatorElements.Add(deleteButton);
			navigatorElements.Add(editButton);
			navigatorElements.Add(dataSeparator);
			navigatorElements.Add(applyButton);
			navigatorElements.Add(cancelButton);
			navigatorElements.Add(buttonManageSeparator);
			navigatorElements.Add(saveButton);
			navigatorElements.Add(reloadButton);

			// Each click only reports its button to the component through RaiseButtonClick.
			// Nothing in these handlers moves the record or edits data directly.
			moveFirstButton.Click += new EventHandler(onMoveFirstButtonClick);
			movePreviousButton.Click += new EventHandler(onMovePreviousButtonClick);
			moveNextButton.Click += new EventHandler(onMoveNextButtonClick);
			moveLastButton.Click += new EventHandler(onMoveLastButtonClick);
			addNewButton.Click += new EventHandler(onAddNewButtonClick);
			deleteButton.Click += new EventHandler(onDeleteButtonClick);
			editButton.Click += new EventHandler(onEditButtonClick);
			applyButton.Click += new EventHandler(onApplyButtonClick);
			cancelButton.Click += new EventHandler(onCancelButtonClick);
			saveButton.Click += new EventHandler(onSaveButtonClick);
			reloadButton.Click += new EventHandler(onReloadButtonClick);

			// One empty string per InputNavigatorButton value, so GetButtonToolTip never returns
			// null even for buttons whose tip was never set.
			buttonTips = new String[Enum.GetValues(typeof(InputNavigatorButton)).Length];

			for (int i = 0; i < buttonTips.Length; i++)
			{
				buttonTips[i] = string.Empty;
			}

			// Default message for an invalid typed position. CheckPosition formats it with the
			// typed text as the only argument.
			positionErrorText = InputConst.DataNavigator_WrongPositionText;

			// A single-line box that takes no Tab or Return. Enter and Escape then reach
			// OnKeyDownHandler, which commits or cancels the typed position.
			TextBox textBox = positionValueTextBox.TextBox;
			textBox.AcceptsTab = false;
			textBox.TabStop = false;
			textBox.AcceptsReturn = false;
			textBox.Multiline = false;
			// The hosted TextBox's events are wired here so focus, key and mouse activity in the
			// position box reaches the component and the panel.
			textBox.TextChanged += new EventHandler(OnTextChangedHandler);
			textBox.GotFocus += new EventHandler(OnGotFocusHandler);
			textBox.LostFocus += new EventHandler(OnLostFocusHandler);
			textBox.KeyDown += new KeyEventHandler(OnKeyDownHandler);
			textBox.KeyUp += new KeyEventHandler(OnKeyUpHandler);
			textBox.KeyPress += new KeyPressEventHandler(OnKeyPressHandler);
			textBox.MouseDown += new MouseEventHandler(OnMouseDownHandler);
			textBox.MouseMove += new MouseEventHandler(OnMouseMoveHandler);
			textBox.MouseUp += new MouseEventHandler(OnMouseUpHandler);

			// WasEnabled holds the navigator's own enabled state. UpdateButtons copies it to
			// Enabled and uses it to gate the position box, Save and Reload.
			WasEnabled = true;
		}

		#region Public Properties

		/// <summary>
		/// The button image elements are constructed with this navigator. Through IImageHolder it
		/// supplies one size, alignment and scaling shared by all eleven images.
		/// </summary>
		Size IImageHolder.ImageSize
		{
			get { return ImageSize; }
		}

		InputImageAlignment IImageHolder.ImageAlign
		{
			get { return ImageAlign; }
		}

		InputImageScaling IImageHolder.ImageScaling
		{
			get { return ImageScaling; }
		}

		#endregion

		#region Internal Properties

		internal ArrayList Elements
		{
			get { return navigatorElements; }
		}

		internal InputNavigatorItems NavigatorItems
		{
			get { return navigatorItems; }

			// Only the items in InputNavigatorItems are toggled here. Edit, Save and Reload follow
			// their own Show... properties, and separators keep their visibility and are resized
			// in the next style pass instead.
			set
			{
				if (navigatorItems != value)
				{
					navigatorItems = value;

					moveFirstButton.Visible = ItemVisible(InputNavigatorItems.MoveFirstButton);
					movePreviousButton.Visible = ItemVisible(InputNavigatorItems.MovePreviousButton);
					positionValueTextBox.Visible = ItemVisible(InputNavigatorItems.PositionInputBox);
					countLabelElement.Visible = ItemVisible(InputNavigatorItems.CountLabel);
					moveNextButton.Visible = ItemVisible(InputNavigatorItems.MoveNextButton);
					moveLastButton.Visible = ItemVisible(InputNavigatorItems.MoveLastButton);
					addNewButton.Visible = ItemVisible(InputNavigatorItems.AddNewButton);
					deleteButton.Visible = ItemVisible(InputNavigatorItems.DeleteButton);
					applyButton.Visible = ItemVisible(InputNavigatorItems.ApplyButton);
					cancelButton.Visible = ItemVisible(InputNavigatorItems.CancelButton);

					// Restyling is needed because separator widths and button end styles depend on
					// which neighbours are now visible.
					ReapplyTheme();
				}
			}
		}

		internal bool ShowEditButton
		{
			get { return showEditButton; }

			set
			{
				if (showEditButton != value)
				{
					showEditButton = value;

					editButton.Visible = value;

					ReapplyTheme();
				}
			}
		}

		internal bool ShowSaveButton
		{
			get { return showSaveButton; }
			set
			{
				if (showSaveButton != value)
				{
					showSaveButton = value;

					saveButton.Visible = value;

					ReapplyTheme();
				}
			}
		}

		internal bool ShowReloadButton
		{
			get { return showReloadButton; }

			set
			{
				if (showReloadButton != value)
				{
					showReloadButton = value;

					reloadButton.Visible = value;

					ReapplyTheme();
				}
			}
		}

		internal Size ImageSize
		{
			get { return imageSize; }

			set
			{
				// Width and height are compared separately, so a change to either one triggers a
				// restyle.
				if (imageSize.Width != value.Width || imageSize.Height != value.Height)
				{
					imageSize = value;

					ReapplyTheme();
				}
			}
		}

		internal InputImageAlignment ImageAlign
		{
			get { return imageAlign; }

			set
			{
				if (imageAlign != value)
				{
					imageAlign = value;

					ReapplyTheme();
				}
			}
		}

		internal InputImageScaling ImageScaling
		{
			get { return imageScaling; }

			set
			{
				if (imageScaling != value)
				{
					imageScaling = value;

					ReapplyTheme();
				}
			}
		}

		internal int PositionWidth
		{
			get { return positionWidth; }

			set
			{
				// Zero, negative and unchanged widths are ignored without any error, so the
				// position box can never be sized to zero or below.
				if (positionWidth != value && value > 0)
				{
					positionWidth = value;

					ReapplyTheme();
				}
			}
		}

		internal Image MoveFirstImage
		{
			get { return moveFirstImageElement.Image; }
			set { moveFirstImageElement.Image = value; }
		}

		internal Image MovePreviousImage
		{
			get { return movePreviousImageElement.Image; }
			set { movePreviousImageElement.Image = value; }
		}

		internal Image MoveNextImage
		{
			get { return moveNextImageElement.Image; }
			set { moveNextImageElement.Image = value; }
		}

		internal Image MoveLastImage
		{
			get { return moveLastImageElement.Image; }
			set { moveLastImageElement.Image = value; }
		}

		internal Image AddNewImage
		{
			get { return addNewImageElement.Image; }
			set { addNewImageElement.Image = value; }
		}

		internal Image DeleteImage
		{
			get { return deleteImageElement.Image; }
			set { deleteImageElement.Image = value; }
		}

		internal Image EditImage
		{
			get { return editImageElement.Image; }
			set { editImageElement.Image = value; }
		}

		internal Image ApplyImage
		{
			get { return applyImageElement.Image; }
			set { applyImageElement.Image = value; }
		}

		internal Image CancelImage
		{
			get { return cancelImageElement.Image; }
			set { cancelImageElement.Image = value; }
		}

		internal Image SaveImage
		{
			get { return saveImageElement.Image; }
			set { saveImageElement.Image = value; }
		}

		internal Image ReloadImage
		{
			get { return reloadImageElement.Image; }
			set { reloadImageElement.Image = value; }
		}

		internal int MoveButtonPressDelay
		{
			// Reads only the next button. The setter writes both repeat buttons, so they stay
			// equal as long as they are set through this property.
			get
			{
				return moveNextButton.Delay;
			}

			set
			{
				movePreviousButton.Delay = value;
				moveNextButton.Delay = value;
			}
		}

		/// <summary>
		/// Like MoveButtonPressDelay, the getter reads the next button and the setter keeps both
		/// repeat buttons in step.
		/// </summary>
		internal int MoveButtonPressInterval
		{
			get { return moveNextButton.Interval; }
			set
			{
				movePreviousButton.Interval = value;
				moveNextButton.Interval = value;
			}
		}

		internal HorizontalAlignment TextAlign
		{
			get { return textAlign; }

			set
			{
				if (textAlign != value)
				{
					textAlign = value;

					ReapplyTheme();
				}
			}
		}

		internal string WrongPositionErrorText
		{
			get { return positionErrorText; }
			set { positionErrorText = value; }
		}

		internal TextBox TextBoxControl
		{
			get { return positionValueTextBox.TextBox; }
		}

		/// <summary>
		/// -1 reports that topPanel sizes its width automatically. Any other value is topPanel's
		/// fixed width.
		/// </summary>
		internal override int ElementWidth
		{
			get
			{
				if (!topPanel.AutoWidth)
					return topPanel.Width;
				return -1;
			}

			set { topPanel.Width = value; }
		}

		internal override int ElementHeight
		{
			get
			{
				if (!topPanel.AutoHeight)
					return topPanel.Height;
				return -1;
			}

			set { topPanel.Height = value; }
		}

		/// <summary>
		/// The position text box is the content element, which is what focus and content styling
		/// target.
		/// </summary>
		internal override Element ContentElement
		{
			get { return positionValueTextBox; }
		}

		#endregion

		#region Private Properties

		private InputDataNavigator InputDataNavigator
		{
			get { return (InputDataNavigator)InputComponent; }
		}

		#endregion

		#region XInputDataNavigator Overrides

		/// <summary>
		/// Dynamic style hook. Returning true means the named style was filled in for element te,
		/// and false leaves unknown names to the caller.
		/// </summary>
		protected override bool UpdateStyle(DynamicStyle ds, Element te)
		{
			InputStyle style = ((XStyleSet)ds.Owner).InputStyle;
			StyleColorSet cs = style.ColorSet;

			switch (ds.Name)
			{
				case "NavigatorButton":
					{
						ButtonElement be = (ButtonElement)te;
						// Pressed is checked before hot, so a pressed button keeps the pressed
						// brush while the mouse is still over it. A button that is neither keeps
						// its existing back brush.
						if (be.IsPressed)
							ds.BackBrushProvider = style.BrushSet.GetBrushProvider(StyleBrush.ButtonPressed);
						else if (be.IsHot)
							ds.BackBrushProvider = style.BrushSet.GetBrushProvider(StyleBrush.ButtonHot);
						return true;
					}
				case "TextBoxElement":
					{
						ds.Border = new Thickness(1, 1, 1, 1);
						if (!IsEnabled)
						{
							ds.ForeColor = cs[StyleColor.BoxDisabledText];
							ds.BorderBrush = cs.GetBrush(StyleColor.BoxDisabledBorder);
							ds.BackBrushProvider = cs.GetBrushProvider(StyleColor.BoxDisabledBackground);
						}
						else
						{
							ds.ForeColor = InputComponent.Style.GetForeColor(cs[StyleColor.BoxText]);
							// The border uses the hot colour while the navigator has focus or is
							// under the mouse, and the normal colour otherwise.
							ds.BorderBrush = cs.GetBrush((HasFocus || IsHot) ? StyleColor.BoxHotBorder : StyleColor.BoxNormalBorder);
							ds.BackBrushProvider = cs.GetBrushProvider(StyleColor.BoxBackground);
						}
						return true;
					}
				case "NormalText":
					{
						if (!te.IsEnabled)
							ds.ForeColor = cs[StyleColor.DisabledText];
						else
							ds.ForeColor = InputComponent.Style.GetForeColor(cs[StyleColor.Text]);
						return true;
					}
				default:
					return false;
			}
		}

		internal override void ApplyStyleSet(XStyleSet xss)
		{
			// Legacy style-set pass. Element styles are assigned first, then UpdateButtons and
			// UpdateCountLabel refresh enabled states and the count text from the current data.
			UpdateHW();

			CustomStyle customStyle = InputComponent.Style;

			Style elementStyle = customStyle.GetElementStyle(this, xss[XCoreStyles.TopAlignedContents]);
			this.Style = elementStyle;

			topPanel.Style = xss[XCoreStyles.SpreadContents];
			navigatorPanel.Style = xss[XCoreStyles.SpreadContents];
			centerPanel.Style = xss[XCoreStyles.MiddleAlignedContents];

			// Only separators and buttons implement INavigatorElement. The text box and count
			// label fail the cast and are styled separately below.
			for (int i = 0; i < navigatorElements.Count; i++)
			{
				INavigatorElement e = navigatorElements[i] as INavigatorElement;
				if (e != null)
					e.ApplyStyleSet(xss);
			}

			moveFirstImageElement.ApplyStyleSet(xss);
			movePreviousImageElement.ApplyStyleSet(xss);
			moveNextImageElement.ApplyStyleSet(xss);
			moveLastImageElement.ApplyStyleSet(xss);
			addNewImageElement.ApplyStyleSet(xss);
			deleteImageElement.ApplyStyleSet(xss);
			editImageElement.ApplyStyleSet(xss);
			applyImageElement.ApplyStyleSet(xss);
			cancelImageElement.ApplyStyleSet(xss);
			saveImageElement.ApplyStyleSet(xss);
			reloadImageElement.ApplyStyleSet(xss);

			Style textStyle = customStyle.GetTextStyle(xss[XElementStyles.TextBoxElement], true);

			// Maps the WinForms alignment to the framework's Near, Center or Far for the position
			// text.
			switch (textAlign)
			{
				case HorizontalAlignment.Left:
					textStyle.HorizontalAlignment = C1.Framework.Alignment.Near;
					break;
				case HorizontalAlignment.Center:
					textStyle.HorizontalAlignment = C1.Framework.Alignment.Center;
					break;
				case HorizontalAlignment.Right:
					textStyle.HorizontalAlignment = C1.Framework.Alignment.Far;
					break;
			}

			positionValueTextBox.Style = textStyle;
			positionValueTextBox.Width = xss.Zoom(positionWidth);
			countLabelElement.Style = customStyle.GetTextStyle(xss[XCoreStyles.NormalText], false);

			UpdateButtons();
			UpdateCountLabel();
		}

		/// <summary>
		/// Theme pass that parallels ApplyStyleSet. Each separator and button chooses its style
		/// from the visibility of its neighbours, which is why visibility changes call
		/// ReapplyTheme.
		/// </summary>
		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			UpdateHW();

			CustomStyle customStyle = InputComponent.Style;
			this.Style = customStyle.CustomizeStyle(tss[NavigatorStyles.Navigator]);
			UpdatePadding();

			topPanel.Style = tss[CoreStyles.OuterElement];
			navigatorPanel.Style = tss[CoreStyles.OuterElement];
			centerPanel.Style = tss[NavigatorStyles.CenterPanel];

			for (int i = 0; i < navigatorElements.Count; i++)
			{
				INavigatorElement e = navigatorElements[i] as INavigatorElement;
				if (e != null)
					e.ApplyTheme(tss);
			}

			moveFirstImageElement.ApplyTheme(tss);
			movePreviousImageElement.ApplyTheme(tss);
			moveNextImageElement.ApplyTheme(tss);
			moveLastImageElement.ApplyTheme(tss);
			addNewImageElement.ApplyTheme(tss);
			deleteImageElement.ApplyTheme(tss);
			editImageElement.ApplyTheme(tss);
			applyImageElement.ApplyTheme(tss);
			cancelImageElement.ApplyTheme(tss);
			saveImageElement.ApplyTheme(tss);
			reloadImageElement.ApplyTheme(tss);

			// Vertical and horizontal alignment are set on a clone of the component's style, not
			// on InputComponent.Style itself, and only the position box's style is built from the
			// clone.
			CustomStyle cs = customStyle.Clone();
			cs.VerticalAlign = InputContentAlignment.Near;

			switch (textAlign)
			{
				case HorizontalAlignment.Left:
					cs.HorizontalAlign = InputContentAlignment.Near;
					break;
				case HorizontalAlignment.Center:
					cs.HorizontalAlign = InputContentAlignment.Center;
					break;
				case HorizontalAlignment.Right:
					cs.HorizontalAlign = InputContentAlignment.Far;
					break;
			}

			positionValueTextBox.Style = cs.CustomizeStyle(tss[CoreStyles.TextBoxElement]);
			positionValueTextBox.Width = tss.Zoom(positionWidth);
			countLabelElement.Style = customStyle.CustomizeTextStyle(tss, this, true);

			UpdateButtons();
			UpdateCountLabel();
		}

		#endregion

		#region Event Handlers

		protected override void OnStateChanged(ElementFlags oldFlags)
		{
			// XOR is true only when the hot flag actually flipped between the old flags and the
			// current state. The null check covers state changes that happen before Initialize has
			// created the text box.
			if (positionValueTextBox != null && IsHot ^ ((oldFlags & ElementFlags.Hot) == ElementFlags.Hot))
				OnHotChanged();
		}

		internal override void OnHotChanged()
		{
			// With a custom style, a repaint is enough. Otherwise the hot or normal background
			// from the theme's TextBoxElement style is copied into the position box's current
			// style object.
			if (CustomStyle)
			{
				Invalidate();
				return;
			}

			Style style = positionValueTextBox.Style;
			C1InputPanel inputPanel = InputComponent.InputPanel;

			if (null != inputPanel && null != style)
			{
				Style tbe = inputPanel.ThemeStyleSet[CoreStyles.TextBoxElement];

				// Focus keeps the hot background even after the mouse leaves, matching the hot
				// border chosen in UpdateStyle.
				if (IsHot || HasFocus)
				{
					style.BackImage = tbe.Hot.BackImage;
					style.BackBrush = tbe.Hot.BackBrush;
				}
				else
				{
					style.BackImage = tbe.BackImage;
					style.BackBrush = tbe.BackBrush;
				}

				Invalidate();
			}
		}

		public override void OnValidating(System.ComponentModel.CancelEventArgs e)
		{
			// Moving focus away is blocked while an edited position fails CheckPosition, so the
			// error text stays visible until the user corrects the entry or presses Escape.
			if (TextChanged && !CheckPosition())
				e.Cancel = true;
		}

		public override void OnValidated(EventArgs e)
		{
			if (TextChanged)
				CommitTextChange();
		}

		public override bool IsInputKey(Keys keyData)
		{
			// While the position text is being edited, Return and Escape are claimed as input
			// keys. WinForms then passes them to the control instead of treating them as dialog
			// keys, so OnKeyDownHandler can commit or cancel.
			if (TextChanged)
				if (keyData == Keys.Return || keyData == Keys.Escape)
					return true;
			return base.IsInputKey(keyData);
		}

		public override void OnGotFocus(EventArgs e)
		{
			base.OnGotFocus(e);
			// Focus on the navigator is passed straight to the hosted TextBox, where all key
			// handling lives.
			positionValueTextBox.TextBox.Focus();
		}

		public override void OnMouseEnter(EventArgs e)
		{
			IsHot = true;
		}

		internal override bool HandleMouseWheel(MouseEventArgs e)
		{
			// A negative delta moves forward and a positive one moves back. Holding only Ctrl
			// jumps 10 records. The wheel is consumed even when the matching button is disabled,
			// and a zero delta is passed on.
			if (e.Delta < 0)
			{
				if (moveNextButton.Enabled)
					OnMoveNext(Control.ModifierKeys == Keys.Control);

				return true;
			}
			if (e.Delta > 0)
			{
				if (movePreviousButton.Enabled)
					OnMovePrevious(Control.ModifierKeys == Keys.Control);

				return true;
			}
			return false;
		}
		#endregion

		#region Internal Methods

		/// <summary>
		/// True only when every bit of item is set in navigatorItems.
		/// </summary>
		bool ItemVisible(InputNavigatorItems item)
		{
			return (navigatorItems & item) == item;
		}

		/// <summary>
		/// Reports whether the nearest visible element on each side exists and is not a separator.
		/// With the default order, movePrevious at index 1 has moveFirst before it and
		/// buttonPositionSeparator after it, so the result is before = true and after = false. If
		/// moveFirst is hidden, the search runs past index 0 and before becomes false.
		/// </summary>
		internal void CheckButtonPlace(int index, out bool isButtonBefore, out bool isButtonAfter)
		{
			int prevVisIndex = index - 1;       // Get previous visible element index.
			int nextVisIndex = index + 1;       // Get next visible element index.

			while (prevVisIndex >= 0 && !((Element)navigatorElements[prevVisIndex]).Visible)
				prevVisIndex--;
			while (nextVisIndex < navigatorElements.Count && !((Element)navigatorElements[nextVisIndex]).Visible)
				nextVisIndex++;

			// The text box and count label count as neighbours here, because only separators end a
			// button group.
			isButtonBefore = prevVisIndex >= 0 && !(navigatorElements[prevVisIndex] is NavigatorSeparatorElement);
			isButtonAfter = nextVisIndex < navigatorElements.Count && !(navigatorElements[nextVisIndex] is NavigatorSeparatorElement);
		}

		internal string GetButtonToolTip(InputNavigatorButton button)
		{
			return buttonTips[(int)button];
		}

		internal void SetButtonToolTip(InputNavigatorButton button, string text)
		{
			// Null is stored as an empty string, which keeps the tooltip getter from returning
			// null.
			buttonTips[(int)button] = (text != null) ? text : string.Empty;
		}

		internal bool IsButtonEnabled(InputNavigatorButton button)
		{
			switch (button)
			{
				case InputNavigatorButton.MoveFirst:
					return moveFirstButton.Enabled;
				case InputNavigatorButton.MovePrevious:
					return movePreviousButton.Enabled;
				case InputNavigatorButton.MoveNext:
					return moveNextButton.Enabled;
				case InputNavigatorButton.MoveLast:
					return moveLastButton.Enabled;
				case InputNavigatorButton.AddNew:
					return addNewButton.Enabled;
				case InputNavigatorButton.Delete:
					return deleteButton.Enabled;
				case InputNavigatorButton.Edit:
					return editButton.Enabled;
				case InputNavigatorButton.Apply:
					return applyButton.Enabled;
				case InputNavigatorButton.Cancel:
					return cancelButton.Enabled;
				// Save, Reload and any other value report true whatever their button's Enabled
				// state is.
				default:
					return true;
			}
		}

		internal void UpdateButtons()
		{
			// In the designer, no data is read and only the navigator's own enabled state is
			// applied.
			if (InDesignMode)
			{
				Enabled = WasEnabled;
				return;
			}

			CurrencyManager manager = InputDataNavigator.CurrencyManager;

			if (null == manager)
			{
				// Without a CurrencyManager the whole navigator is disabled and the individual
				// buttons keep their previous states.
				Enabled = false;
				Invalidate();
				return;
			}

			// With Count 5 and Position 4, isLastItem is true, so Next and Last are disabled while
			// First and Previous stay enabled. With Count 0, hasPosition is false and all four
			// move buttons are disabled.
			bool hasPosition = manager.Count > 0 && manager.Position >= 0;     // Is there a data item?

			bool isFirstItem = hasPosition && manager.Position == 0;           // Is this the first data item?
			bool isLastItem = hasPosition && manager.Position == manager.Count - 1; // Is this the last data item?

			bool readOnly = InputComponent.IsReadOnly;                          // Is panel read-only?

			Enabled = WasEnabled;                                               // Enable/Disable whole navigator.
			// The navigator is focusable only when there is a record to show and the box that
			// takes focus is visible.
			Focusable = hasPosition && positionValueTextBox.Visible;            // Make Focusable;

			positionValueTextBox.Enabled = WasEnabled && hasPosition;
			positionValueTextBox.Invalidate();

			moveFirstButton.Enabled = !isFirstItem && hasPosition;              // Update MoveFirst button
			movePreviousButton.Enabled = !isFirstItem && hasPosition;           // Update MovePrev button
			moveNextButton.Enabled = !isLastItem && hasPosition;                // Update MoveNext button
			moveLastButton.Enabled = !isLastItem && hasPosition;                // Update MoveLast button

			IBindingList bindingList = manager.List as IBindingList;            // Get associated BindingList

			if (null != bindingList)
			{
				// AddNew does not need a current record, so it stays available on an empty list
				// that allows new items.
				addNewButton.Enabled = bindingList.AllowNew && !readOnly;        // Update AddNew button
				deleteButton.Enabled = hasPosition && bindingList.AllowRemove && !readOnly; // Update Delete button

				// Edit, Apply and Cancel share one condition: a current record, a list that allows
				// edits, and a panel that is not read-only.
				bool canEdit = hasPosition && bindingList.AllowEdit && !readOnly;

				editButton.Enabled = canEdit;     // Update Edit button
				applyButton.Enabled = canEdit;    // Update Apply button
				cancelButton.Enabled = canEdit;   // Update Cancel button
			}
			else
			{
				addNewButton.Enabled = false;                       // Disable (AddNew) button
				deleteButton.Enabled = false;                       // Disable (Delete) button
				editButton.Enabled = false;                         // Disable (Edit) button
				applyButton.Enabled = false;                        // Disable (Apply) button
				cancelButton.Enabled = false;                       // Disable (Cancel) button
			}

			// Save and Reload depend only on the navigator's own enabled state, not on the list or
			// on read-only mode.
			saveButton.Enabled = WasEnabled;                         // Update Save button
			reloadButton.Enabled = WasEnabled;                       // Update Reload button
		}

		internal void UpdatePositionText()
		{
			// Any error shown from a rejected typed position is cleared before the text is
			// replaced.
			ClearErrorText();

			if (InDesignMode)
			{
				positionValueTextBox.Text = string.Empty;
			}
			else
			{
				CurrencyManager manager = InputDataNavigator.CurrencyManager;

				if (null == manager)
				{
					positionValueTextBox.Text = "0";
				}
				else
				{
					// The display is one-based: Position 0 shows "1". A position of -1 would show
					// "0", the same value shown when there is no manager.
					int pos = manager.Position + 1;
					positionValueTextBox.Text = pos.ToString();
				}
			}

			// Setting Text raises the TextChanged handler, which flags an edit. The flag is reset
			// last, so the programmatic update is not treated as user input.
			TextChanged = false;
		}

		internal void UpdateCountLabel()
		{
			if (InDesignMode)
			{
				// The designer shows the raw format string, because there is no count to put into
				// it.
				countLabelElement.Text = InputDataNavigator.CountLabelFormat;
				return;
			}

			CurrencyManager manager = InputDataNavigator.CurrencyManager;

			// CountLabelFormat is a composite format with the record count as its only argument,
			// and 0 is used when there is no manager.
			countLabelElement.Text = String.Format(InputDataNavigator.CountLabelFormat, (manager != null) ? manager.Count : 0);
		}

		/// <summary>
		/// The error goes to the component's error event first. If no handler sets Handled, the
		/// original exception is thrown again to the caller.
		/// </summary>
		private void RaiseError(InputNavigatorButton button, Exception exception)
		{
			InputNavigatorErrorEventArgs e = new InputNavigatorErrorEventArgs(button, exception);
			InputDataNavigator.RaiseError(e);

			if (!e.Handled)
				throw exception;
		}

		internal void OnMoveFirst()
		{
			CurrencyManager manager = InputDataNavigator.CurrencyManager;

			if (null != manager && manager.Count > 0)
			{
				try
				{
					manager.Position = 0;
				}
				catch (Exception ex)
				{
					RaiseError(InputNavigatorButton.MoveFirst, ex);
				}
			}
		}

		internal void OnMovePrevious(bool fast)
		{
			CurrencyManager manager = InputDataNavigator.CurrencyManager;

			if (null != manager && manager.Count > 0)
			{
				// The move is clamped at the start. From Position 3, a fast move gives -7, which
				// becomes 0.
				int pos = manager.Position - (fast ? 10 : 1);
				if (pos < 0) pos = 0;

				try
				{
					manager.Position = pos;
				}
				catch (Exception ex)
				{
					RaiseError(InputNavigatorButton.MovePrevious, ex);
				}
			}
		}

		internal void OnMoveNext(bool fast)
		{
			CurrencyManager manager = InputDataNavigator.CurrencyManager;

			if (null != manager && manager.Count > 0)
			{
				// The move is clamped at the end. With Count 8 and Position 5, a fast move gives
				// 15, which becomes 7.
				int pos = manager.Position + (fast ? 10 : 1);
				if (pos >= manager.Count) pos = manager.Count - 1;

				try
				{
					manager.Position = pos;
				}
				catch (Exception ex)
				{
					RaiseError(InputNavigatorButton.MoveNext, ex);
				}
			}
		}

		internal void OnMoveLast()
		{
			CurrencyManager manager = InputDataNavigator.CurrencyManager;

			if (null != manager && manager.Count > 0)
			{
				try
				{
					manager.Position = manager.Count - 1;
				}
				catch (Exception ex)
				{
					RaiseError(InputNavigatorButton.MoveLast, ex);
				}
			}
		}

		internal void OnAddNew()
		{
			CurrencyManager manager = InputDataNavigator.CurrencyManager;

			// Unlike the move methods, adding does not need existing records, only a binding list
			// that allows new items.
			if (null != manager)
			{
				IBindingList bindingList = manager.List as IBindingList;

				if (null != bindingList && bindingList.AllowNew)
				{
					try
					{
						manager.AddNew();
					}
					catch (Exception ex)
					{
						RaiseError(InputNavigatorButton.AddNew, ex);
					}
				}
			}
		}

		internal void OnDelete()
		{
			CurrencyManager manager = InputDataNavigator.CurrencyManager;

			if (null != manager && manager.Count > 0)
			{
				IBindingList bindingList = manager.List as IBindingList;

				if (null != bindingList && bindingList.AllowRemove)
				{
					// The current index is checked before the confirmation is raised, so there is
					// always a record for the handler to confirm.
					int pos = manager.Position;

					if (pos >= 0 && pos < manager.Count)
					{
						CancelEventArgs e = new CancelEventArgs();
						// A ConfirmDelete handler that sets Cancel stops the removal, and no error
						// is raised in that case.
						InputDataNavigator.RaiseConfirmDelete(e);

						if (!e.Cancel)
						{
							try
							{
								manager.RemoveAt(pos);
							}
							catch (Exception ex)
							{
								RaiseError(InputNavigatorButton.Delete, ex);
							}
						}
					}
				}
			}
		}

		internal void OnEdit()
		{
			CurrencyManager manager = InputDataNavigator.CurrencyManager;

			if (null != manager && manager.Count > 0)
			{
				IBindingList bindingList = manager.List as IBindingList;

				if (null != bindingList && bindingList.AllowEdit)
				{
					int pos = manager.Position;

					if (pos >= 0 && pos < manager.Count)
					{
						try
						{
							// Edit changes no data here. It only raises the component's Editing
							// notification with the zero-based index of the current record.
							InputDataNavigator.RaiseEditing(pos);
						}
						catch (Exception ex)
						{
							RaiseError(InputNavigatorButton.Edit, ex);
						}
					}
				}
			}
		}

		internal void OnApply()
		{
			CurrencyManager manager = InputDataNavigator.CurrencyManager;

			if (null != manager)
			{
				IBindingList bindingList = manager.List as IBindingList;

				if (null != bindingList && bindingList.AllowEdit)
				{
					try
					{
						// EndCurrentEdit pushes pending values into the current record.
						// CancelCurrentEdit below discards them. Both run only when the list
						// allows edits.
						manager.EndCurrentEdit();
					}
					catch (Exception ex)
					{
						RaiseError(InputNavigatorButton.Apply, ex);
					}
				}
			}
		}

		internal void OnCancel()
		{
			CurrencyManager manager = InputDataNavigator.CurrencyManager;

			if (null != manager)
			{
				IBindingList bindingList = manager.List as IBindingList;

				if (null != bindingList && bindingList.AllowEdit)
				{
					try
					{
						manager.CancelCurrentEdit();
					}
					catch (Exception ex)
					{
						RaiseError(InputNavigatorButton.Cancel, ex);
					}
				}
			}
		}

		internal void OnSave()
		{
			// Pending edits are applied before the save notification. If the apply error is
			// handled, the save still goes ahead.
			OnApply();

			try
			{
				InputDataNavigator.RaiseSaveData();
			}
			catch (Exception ex)
			{
				RaiseError(InputNavigatorButton.Save, ex);
			}

			// Focus goes back to the position box only when it is enabled, which requires a
			// current record.
			if (positionValueTextBox.IsEnabled)
				FocusIfAvailable(false);
		}

		internal void OnReload()
		{
			// Pending edits are discarded before the reload notification, so the reload handler
			// does not see half-edited values.
			OnCancel();

			try
			{
				InputDataNavigator.RaiseReloadData();
			}
			catch (Exception ex)
			{
				RaiseError(InputNavigatorButton.Reload, ex);
			}

			if (positionValueTextBox.IsEnabled)
				FocusIfAvailable(false);
		}

		private void ClearErrorText()
		{
			if (ErrorTextShowing)
				ErrorText = string.Empty;
		}

		/// <summary>
		/// Valid input is an integer from 1 to Count. With Count 10, "0", "11" and "abc" are
		/// rejected and "10" is accepted. With no manager or an empty list, every entry passes.
		/// </summary>
		private bool CheckPosition()
		{
			ClearErrorText();

			bool res = true;

			CurrencyManager manager = InputDataNavigator.CurrencyManager;

			if (null != manager && manager.Count > 0)
			{
				int pos;

				if ((!int.TryParse(positionValueTextBox.Text, out pos))
				   || (pos <= 0) || (pos > manager.Count))
				{
					// The message is formatted with the current culture and the text the user
					// typed.
					ErrorText = String.Format(System.Globalization.CultureInfo.CurrentCulture, positionErrorText, positionValueTextBox.Text);
					ErrorTextShowing = true;
					res = false;
				}
			}

			return res;
		}

		private void CommitTextChange()
		{
			CurrencyManager manager = InputDataNavigator.CurrencyManager;

			int pos;

			if (null != manager && int.TryParse(positionValueTextBox.Text, out pos))
			{
				// The typed position is one-based and the manager's is zero-based, so "3" moves to
				// index 2. A number out of range is ignored without an error.
				pos--;
				if (pos >= 0 && pos < manager.Count)
				{
					// The direction is recorded before the move, so that a failure is reported as
					// MovePrevious or MoveNext depending on where the user was heading.
					bool isMovePrevious = pos < manager.Position;

					try
					{
						InputDataNavigator.Position = pos;
						InputComponent.RaiseChangeCommitted();
					}
					catch (Exception ex)
					{
						RaiseError(isMovePrevious ? InputNavigatorButton.MovePrevious : InputNavigatorButton.MoveNext, ex);
					}

					// Selecting the text lets the user type the next position straight over the
					// old one.
					TextBoxControl.SelectAll();
				}
			}
		}

		private void CancelTextChange()
		{
			// The text goes back to the manager's current position and the edit flag is cleared,
			// then the component reports the change as canceled.
			UpdatePositionText();
			InputComponent.RaiseChangeCanceled();
			TextBoxControl.SelectAll();
		}
		#endregion

		#region Event Handlers

		private void onMoveFirstButtonClick(object sender, EventArgs e)
		{
			InputDataNavigator.RaiseButtonClick(InputNavigatorButton.MoveFirst);
		}

		private void onMovePreviousButtonClick(object sender, EventArgs e)
		{
			InputDataNavigator.RaiseButtonClick(InputNavigatorButton.MovePrevious);
		}

		private void onMoveNextButtonClick(object sender, EventArgs e)
		{
			InputDataNavigator.RaiseButtonClick(InputNavigatorButton.MoveNext);
		}

		private void onMoveLastButtonClick(object sender, EventArgs e)
		{
			InputDataNavigator.RaiseButtonClick(InputNavigatorButton.MoveLast);
		}

		private void onAddNewButtonClick(object sender, EventArgs e)
		{
			InputDataNavigator.RaiseButtonClick(InputNavigatorButton.AddNew);
		}

		private void onDeleteButtonClick(object sender, EventArgs e)
		{
			InputDataNavigator.RaiseButtonClick(InputNavigatorButton.Delete);
		}

		private void onEditButtonClick(object sender, EventArgs e)
		{
			InputDataNavigator.RaiseButtonClick(InputNavigatorButton.Edit);
		}

		private void onApplyButtonClick(object sender, EventArgs e)
		{
			InputDataNavigator.RaiseButtonClick(InputNavigatorButton.Apply);
		}

		private void onCancelButtonClick(object sender, EventArgs e)
		{
			InputDataNavigator.RaiseButtonClick(InputNavigatorButton.Cancel);
		}

		private void onSaveButtonClick(object sender, EventArgs e)
		{
			InputDataNavigator.RaiseButtonClick(InputNavigatorButton.Save);
		}

		private void onReloadButtonClick(object sender, EventArgs e)
		{
			InputDataNavigator.RaiseButtonClick(InputNavigatorButton.Reload);
		}

		// TextBox notifications

		private void OnTextChangedHandler(object sender, System.EventArgs e)
		{
			// Every change, whether typed or set in code, marks the text as edited.
			// UpdatePositionText clears the mark after its own change.
			TextChanged = true;
			InputComponent.RaiseTextChanged();
		}

		private void OnKeyDownHandler(object sender, KeyEventArgs e)
		{
			// The component's KeyDown subscribers run first, and setting Handled there skips all
			// the handling below.
			InputComponent.RaiseKeyDown(e);

			if (!e.Handled)
			{
				if (e.KeyData == Keys.Return)
				{
					// Enter commits only a valid edited position. When the position is invalid,
					// CheckPosition shows the error and the key is still consumed.
					if (TextChanged && CheckPosition())
						CommitTextChange();

					e.Handled = true;
				}
				else if (e.KeyData == Keys.Escape)
				{
					if (TextChanged)
						CancelTextChange();

					e.Handled = true;
				}
				else
				{
					// Up and Down move one record, PageUp and PageDown (Prior and Next) move ten,
					// and Home and End go to the ends. Each key works only while its button is
					// enabled.
					if (e.KeyData == Keys.Up)
					{
						if (movePreviousButton.Enabled)
							OnMovePrevious(false);
					}
					else if (e.KeyData == Keys.Prior)
					{
						if (movePreviousButton.Enabled)
							OnMovePrevious(true);
					}
					else if (e.KeyData == Keys.Down)
					{
						if (moveNextButton.Enabled)
							OnMoveNext(false);
					}
					else if (e.KeyData == Keys.Next)
					{
						if (moveNextButton.Enabled)
							OnMoveNext(true);
					}
					else if (e.KeyData == Keys.Home)
					{
						if (moveFirstButton.Enabled)
							OnMoveFirst();
					}
					else if (e.KeyData == Keys.End)
					{
						if (moveLastButton.Enabled)
							OnMoveLast();
					}
					else
						return;

					// After keyboard navigation the new position is selected, ready to be typed
					// over.
					positionValueTextBox.SelectAll();
					e.Handled = true;
				}
			}
		}

		private void OnKeyPressHandler(object sender, KeyPressEventArgs e)
		{
			InputComponent.RaiseKeyPress(e);

			if (!e.Handled)
			{
				// Return and Escape characters are swallowed, because OnKeyDownHandler has already
				// acted on those keys.
				if (e.KeyChar == '\r' || e.KeyChar == '\x1b')       // (VK_RETURN || VK_ESCAPE)
					e.Handled = true;
			}
		}

		private void OnKeyUpHandler(object sender, KeyEventArgs e)
		{
			InputComponent.RaiseKeyUp(e);
		}

		private void OnGotFocusHandler(object sender, EventArgs e)
		{
			// Re-entry during focus handling is ignored. Focus is also dropped here when
			// FocusNotValidatedElementIfNecessary reports that it sent focus to another element
			// still awaiting validation.
			if (InGotFocus || FocusNotValidatedElementIfNecessary())
				return;

			if (!HasFocus)
			{
				HasFocus = true;
				OnHotChanged();
				InputComponent.RaiseGotFocus();
			}

			// Keyboard focus selects the whole position at once. Mouse focus only sets
			// JustFocused, and OnMouseUpHandler selects the text after the click, so the caret
			// placement from the click cannot undo the selection.
			if (!InputUtil.IsMouseDownInControl(positionValueTextBox.TextBox))
				positionValueTextBox.TextBox.SelectAll();
			else
				JustFocused = true;
		}

		private void OnLostFocusHandler(object sender, EventArgs e)
		{
			// The selection is collapsed on leaving, so a later keyboard focus starts from the
			// select-all in OnGotFocusHandler.
			TextBoxControl.Select(0, 0);

			if (HasFocus)
			{
				HasFocus = false;
				OnHotChanged();
				InputComponent.RaiseLostFocus();
			}
		}

		private void OnMouseDownHandler(object sender, MouseEventArgs e)
		{
			RaisePanelMouseDown(e, TextBoxControl);
		}

		private void OnMouseMoveHandler(object sender, MouseEventArgs e)
		{
			RaisePanelMouseMove(e, TextBoxControl);
		}

		private void OnMouseUpHandler(object sender, MouseEventArgs e)
		{
			RaisePanelMouseUp(e, TextBoxControl);

			// This completes the select-all deferred by a mouse-initiated focus. The flag is
			// cleared after any button, so only the first left release after focus selects
			// everything.
			if (e.Button == MouseButtons.Left && JustFocused)
				positionValueTextBox.TextBox.SelectAll();

			JustFocused = false;
		}

		#endregion

		#region XInputDataNavigator.INavigatorElement Class

		/// <summary>
		/// Implemented by separators and buttons so the navigator's style passes can restyle them
		/// in one loop over navigatorElements.
		/// </summary>
		private interface INavigatorElement
		{
			void ApplyStyleSet(XStyleSet xss);
			void ApplyTheme(InputTheme.StyleSet tss);
		}

		#endregion

		#region XInputDataNavigator.NavigatorSeparatorElement Class

		/// <summary>
		/// A gap between button groups. Its width is recalculated in every style pass from the
		/// visibility of its neighbours, instead of hiding it.
		/// </summary>
		internal class NavigatorSeparatorElement : RowPanel, INavigatorElement
		{
			#region Private Variables

			XInputDataNavigator owner;

			#endregion

			#region Construction/Destruction

			internal NavigatorSeparatorElement(XInputDataNavigator owner)
			{
				this.owner = owner;
			}

			#endregion

			#region INavigatorElement Members

			void INavigatorElement.ApplyStyleSet(XStyleSet xss)
			{
				InputStyle style = xss.InputStyle;

				InputTheme.GetTheme(VisualStyle.System);

				// Get Elements collection and the current index.
				ArrayList elms = owner.Elements;
				// The separator looks up its own position in the owner's flat element list.
				int i = elms.IndexOf(this);

				// Get index of previous visible element.
				int prevVisIndex = i - 1;
				while ((prevVisIndex >= 0) && !((Element)elms[prevVisIndex]).Visible)
					prevVisIndex--;

				// Get index of next visible element.
				int nextVisIndex = i + 1;
				while ((nextVisIndex < elms.Count) && !((Element)elms[nextVisIndex]).Visible)
					nextVisIndex++;


				int width = 0;
				// A gap is given only when there are visible elements on both sides and the
				// previous one is not a separator. With AddNew, Delete and Edit hidden,
				// moveDataButtonSeparator follows moveLast and gets width, while dataSeparator
				// follows that separator and gets 0, so two adjacent gaps collapse into one.
				if (prevVisIndex >= 0 && nextVisIndex < elms.Count
					&& !(elms[prevVisIndex] is NavigatorSeparatorElement))
				{
					width = style.ConstSet[StyleConst.NavigatorSeparatorWidth];
				}

				// The height is fixed at 4 before zoom, and a width of 0 makes the separator take
				// no space although it stays visible.
				Size = xss.ZoomSize(width, 4);

				Style = null;
			}

			void INavigatorElement.ApplyTheme(InputTheme.StyleSet tss)
			{
				// Get Elements collection and the current index.
				ArrayList elms = owner.Elements;
				int i = elms.IndexOf(this);

				// Get index of previous visible element.
				int prevVisIndex = i - 1;
				while ((prevVisIndex >= 0) && !((Element)elms[prevVisIndex]).Visible)
					prevVisIndex--;

				// Get index of next visible element.
				int nextVisIndex = i + 1;
				while ((nextVisIndex < elms.Count) && !((Element)elms[nextVisIndex]).Visible)
					nextVisIndex++;

				int width = 0;
				if (prevVisIndex >= 0 && nextVisIndex < elms.Count
					&& !(elms[prevVisIndex] is NavigatorSeparatorElement))
				{
					// The theme pass uses the same neighbour rule with a fixed width of 4 before
					// zoom, where the style-set pass reads the width from the style constants.
					width = 4;
				}

				Size = tss.ZoomSize(width, 4);

				Style = null;
			}
			#endregion
		}
		#endregion

		#region XInputDataNavigator.NavigatorButtonElement Class

		/// <summary>
		/// A plain button of the bar that knows which InputNavigatorButton it stands for, so it can
		/// fetch its tooltip from the owner.
		/// </summary>
		internal class NavigatorButtonElement : ButtonElement, IToolTipElement, INavigatorElement
		{
			#region Private Variables

			XInputDataNavigator owner;
			InputNavigatorButton button;

			#endregion

			#region Construction/Destruction

			internal NavigatorButtonElement(XInputDataNavigator owner, InputNavigatorButton button)
			{
				this.owner = owner;
				this.button = button;
			}

			#endregion

			#region IToolTipElement Members

			string IToolTipElement.ToolTipText
			{
				get
				{
					// The tooltip is looked up from the owner each time it is requested, so
					// SetButtonToolTip takes effect without restyling.
					return owner.GetButtonToolTip(button);
				}
			}

			#endregion

			#region INavigatorElement Members

			void INavigatorElement.ApplyStyleSet(XStyleSet xss)
			{
				// Style-set passes give every button the same style, whatever its neighbours.
				this.Style = xss[XElementStyles.NavigatorButton];
			}

			void INavigatorElement.ApplyTheme(InputTheme.StyleSet tss)
			{
				// Check whether buttons are placed before and after this one.
				bool prevVisible, nextVisible;
				owner.CheckButtonPlace(owner.Elements.IndexOf(this), out prevVisible, out nextVisible);

				// A run of adjacent buttons gets Left, Center and Right end styles, and a lone
				// button gets Button. By default, moveFirst gets ButtonLeft and movePrevious gets
				// ButtonRight, because a separator follows movePrevious.
				if (prevVisible)
				{
					if (nextVisible)
						Style = tss[NavigatorStyles.ButtonCenter];
					else
						Style = tss[NavigatorStyles.ButtonRight];
				}
				else
				{
					if (nextVisible)
						Style = tss[NavigatorStyles.ButtonLeft];
					else
						Style = tss[NavigatorStyles.Button];
				}
			}

			#endregion

			// Event Handlers

			public override void OnMouseEnter(EventArgs e)
			{
				IsHot = true;
			}
		}
		#endregion

		#region XInputDataNavigator.NavigatorRepeatButtonElement Class

		/// <summary>
		/// The repeat-button version used for Previous and Next, with the same tooltip and styling
		/// rules as NavigatorButtonElement. Its Delay and Interval are set through the owner's
		/// MoveButtonPress... properties.
		/// </summary>
		internal class NavigatorRepeatButtonElement : InputRepeatButtonElement, IToolTipElement, INavigatorElement
		{
			#region Private Variables

			XInputDataNavigator owner;
			InputNavigatorButton button;

			#endregion

			#region Construction/Destruction

			internal NavigatorRepeatButtonElement(XInputDataNavigator owner, InputNavigatorButton button)
			{
				this.owner = owner;
				this.button = button;
			}
			#endregion

			#region IToolTipElement Members

			string IToolTipElement.ToolTipText
			{
				get { return owner.GetButtonToolTip(button); }
			}

			#endregion

			#region INavigatorElement Members

			void INavigatorElement.ApplyStyleSet(XStyleSet xss)
			{
				this.Style = xss[XElementStyles.NavigatorButton];
			}

			void INavigatorElement.ApplyTheme(InputTheme.StyleSet tss)
			{
				// Check whether buttons are placed before and after this one.
				bool prevVisible, nextVisible;
				// The same neighbour test as NavigatorButtonElement, so repeat buttons join button
				// groups seamlessly.
				owner.CheckButtonPlace(owner.Elements.IndexOf(this), out prevVisible, out nextVisible);

				if (prevVisible)
				{
					if (nextVisible)
						Style = tss[NavigatorStyles.ButtonCenter];
					else
						Style = tss[NavigatorStyles.ButtonRight];
				}
				else
				{
					if (nextVisible)
						Style = tss[NavigatorStyles.ButtonLeft];
					else
						Style = tss[NavigatorStyles.Button];
				}
			}
			#endregion
		}
		#endregion
	}
}
