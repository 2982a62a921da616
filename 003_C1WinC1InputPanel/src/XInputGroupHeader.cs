/*
 * Header row for an input group: a collapse glyph, an optional image and the caption text, each in
 * its own RowPanel inside _headerParts. Property setters store values and call ReapplyTheme.
 * ReapplyTheme then leads to ApplyStyleSet (custom style set) or ApplyTheme (theme), which rebuild
 * styles, the inner image and glyph sizes. Clicks and double-clicks on the collapse area toggle
 * Collapsed, which makes the owning panel re-theme. A mnemonic on the caption moves focus to the
 * next focusable sibling below the header.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Text;

using C1.Framework;

namespace C1.Win.C1InputPanel
{
	#region XInputGroupHeader

	internal class XInputGroupHeader : XInputElement, IImageHolder, IBrushProvider
	{
		#region Implementation

		#region Fields

		/// <summary>
		/// _header holds _headerParts, which holds the collapse, image and text panels; TextAlign
		/// reorders these three.
		/// </summary>
		private RowPanel _header, _headerParts, _panelCollapse, _panelImage, _panelText;
		private ImageElement _ebCollapseGlyph;
		private ButtonImageElement _ebInnerImage;
		private TextElement _ebText;

		private Color _backColor = Color.Empty;
		private Brush _backBrush;

		/// <summary>
		/// Where the last press happened; OnMouseUp toggles only if press and release both fall
		/// inside the collapse panel.
		/// </summary>
		private Point _downPoint;

		private HotkeyPrefix _hotkeyPrefix = HotkeyPrefix.Show;
		private HorizontalAlignment _textAlignment = HorizontalAlignment.Left;

		private Image _image;
		/// <summary>
		/// Image size, alignment and scaling are exposed through IImageHolder, so the inner image
		/// element reads them from this header.
		/// </summary>
		private Size _imageSize = InputUtil.NotSetSize;
		private InputImageAlignment _imageAlignment = InputImageAlignment.MiddleCenter;
		private InputImageScaling _imageScaling = InputImageScaling.Scale;
		/// <summary>
		/// Index and key are exclusive: choosing either one resets the other to its unset value (-1
		/// or empty).
		/// </summary>
		private int _imageIndex = -1;
		private string _imageKey = string.Empty;

		private bool _collapsable;
		private bool _collapsed;

		#endregion

		#region Init / Dispose

		internal XInputGroupHeader(InputGroupHeader inputGroupHeader) : base(inputGroupHeader)
		{
		}

		protected override void Initialize()
		{
			base.Initialize();
			// The header itself never takes focus; mnemonics pass focus on to later siblings
			// instead.
			Focusable = false;

			_header = new RowPanel();
			_headerParts = new RowPanel();
			_panelCollapse = new RowPanel();
			_ebCollapseGlyph = new ImageElement();
			_panelImage = new RowPanel();
			_ebInnerImage = new ButtonImageElement(this, false);
			_panelText = new RowPanel();
			_ebText = new TextElement();
			_ebText.Text = string.Empty;

			_panelCollapse.Children.Add(_ebCollapseGlyph);
			_panelImage.Children.Add(_ebInnerImage);
			_panelText.Children.Add(_ebText);

			_headerParts.Children.Add(_panelCollapse);
			_headerParts.Children.Add(_panelImage);
			_headerParts.Children.Add(_panelText);

			_header.Children.Add(_headerParts);
			Children.Add(_header);

			// The collapse and image panels start hidden; Collapsible and InnerImage show them
			// when needed.
			_panelCollapse.Visible = false;
			_panelImage.Visible = false;
		}

		internal override void Dispose()
		{
			if (_backBrush != null)
			{
				_backBrush.Dispose(); _backBrush = null;
			}
		}

		#endregion

		#region IBrushProvider interface

		/// <summary>
		/// The brush is owned by this header and freed in Dispose or when BackColor changes, so
		/// users must not dispose it.
		/// </summary>
		bool IBrushProvider.DisposeBrushAfterUse
		{
			get { return false; }
		}

		Brush IBrushProvider.GetBrush(Rectangle brushRect)
		{
			return _backBrush;
		}

		Color IBrushProvider.GetBrushColor()
		{
			return _backColor;
		}

		#endregion

		#region IImageHolder interface

		Size IImageHolder.ImageSize
		{
			get { return this.ImageSize; }
		}

		InputImageAlignment IImageHolder.ImageAlign
		{
			get { return this.ImageAlign; }
		}

		InputImageScaling IImageHolder.ImageScaling
		{
			get { return this.ImageScaling; }
		}
		#endregion
		#region Public

		#region InputGroupHeader

		internal string Text
		{
			get { return _ebText.Text; }
			set { _ebText.Text = value; }
		}

		internal HotkeyPrefix HotkeyPrefix
		{
			get { return _hotkeyPrefix; }
			set
			{
				if (_hotkeyPrefix != value)
				{
					_hotkeyPrefix = value;
					ReapplyTheme();
				}
			}
		}

		internal HorizontalAlignment TextAlign
		{
			get { return this._textAlignment; }
			set
			{
				if (this._textAlignment != value)
				{
					_textAlignment = value;
					// Right alignment puts the collapse glyph last, for example image, text,
					// glyph. Any other value gives glyph, image, text.
					_headerParts.Children.Clear();

					if (value == HorizontalAlignment.Right)
					{
						_headerParts.Children.Add(_panelImage);
						_headerParts.Children.Add(_panelText);
						_headerParts.Children.Add(_panelCollapse);
					}
					else
					{
						_headerParts.Children.Add(_panelCollapse);
						_headerParts.Children.Add(_panelImage);
						_headerParts.Children.Add(_panelText);
					}

					ReapplyTheme();
				}
			}
		}

		#endregion

		#region BuiltIn Image

		internal Image InnerImage
		{
			get { return _ebInnerImage.Image; }
			set
			{
				_ebInnerImage.Image = value;
				// The image panel is visible only while an image is set, so a null image takes up
				// no space.
				_panelImage.Visible = value != null;
			}
		}

		#endregion
		#region BuiltIn GroupHeader

		internal Image Image
		{
			get { return _image; }
			set
			{
				if (_image != value)
				{
					_image = value;
					ReapplyTheme();
				}
			}
		}

		internal int ImageIndex
		{
			get { return _imageIndex; }
			set
			{
				if (value != _imageIndex)
				{
					// For example, setting ImageIndex to 2 clears ImageKey, but setting it back to
					// -1 leaves the key unchanged.
					if (value >= 0) _imageKey = string.Empty;
					_imageIndex = value;
					ReapplyTheme();
				}
			}
		}

		internal string ImageKey
		{
			get { return _imageKey; }
			set
			{
				if (value != _imageKey)
				{
					// An empty key leaves the index as it is; any non-empty key resets it to -1.
					if (value.Length > 0) _imageIndex = -1;
					_imageKey = value;
					ReapplyTheme();
				}
			}
		}

		internal Size ImageSize
		{
			get { return _imageSize; }
			set
			{
				if (_imageSize.Width != value.Width || _imageSize.Height != value.Height)
				{
					_imageSize = value;
					ReapplyTheme();
				}
			}
		}

		internal InputImageAlignment ImageAlign
		{
			get { return _imageAlignment; }
			set
			{
				if (_imageAlignment != value)
				{
					_imageAlignment = value;
					ReapplyTheme();
				}
			}
		}

		internal InputImageScaling ImageScaling
		{
			get { return _imageScaling; }
			set
			{
				if (_imageScaling != value)
				{
					_imageScaling = value;
					ReapplyTheme();
				}
			}
		}

		internal Color BackColor
		{
			get { return this._backColor; }
			set
			{
				if (this._backColor != value)
				{
					// The old brush is disposed before it is replaced. Color.Empty leaves
					// _backBrush null, so UpdateStyle falls back to the style set's brush.
					if (this._backBrush != null)
					{
						this._backBrush.Dispose();
						this._backBrush = null;
					}
					this._backColor = value;
					if (!value.IsEmpty) this._backBrush = new SolidBrush(value);
					ReapplyTheme();
					InputGroupHeader.RaiseBackColorChanged();
				}
			}
		}

		internal bool Collapsible
		{
			get { return _collapsable; }
			set
			{
				if (_collapsable != value)
				{
					_collapsable = value;
					_panelCollapse.Visible = value;
					ReapplyTheme();
				}
			}
		}

		internal bool Collapsed
		{
			get { return _collapsed; }
			set
			{
				if (_collapsed != value)
				{
					_collapsed = value;
					// Collapsing calls panel.Focus(null) before the panel re-themes. Without a
					// panel, only the event is raised.
					C1InputPanel panel = InputComponent.InputPanel;
					if (panel != null)
					{
						if (value)
							panel.Focus(null);
						panel.ReapplyTheme();
					}
					InputGroupHeader.RaiseCollapsedChanged();
				}
			}
		}
 
		#endregion
		#region XInputElement Overrides

		internal override int ElementHeight
		{
			// -1 signals automatic height to callers.
			get { return _header.AutoHeight ? -1 : _header.Height; }
			set { _header.Height = value; }
		}

		internal override Framework.Element ContentElement
		{
			get { return _header; }
		}

		#endregion
		#region Style

		protected override bool UpdateStyle(DynamicStyle ds, Framework.Element te)
		{
			InputStyle inputStyle = ((XStyleSet) ds.Owner).InputStyle;

			StyleColorSet cs = inputStyle.ColorSet;
			switch (ds.Name)
			{
				case "CollapsingGlyph":
					// The glyph image comes from the current collapsed state and enabled state, so
					// toggling Collapsed only needs a style refresh.
					StyleGlyph sg = _collapsed ? StyleGlyph.CollapsedFull : StyleGlyph.ExpandedFull;
					StyleColor sc = (this.IsEnabled) ? StyleColor.Background : StyleColor.DisabledBackground;
					ds.BackImage = inputStyle.GlyphSet.GetColored(sg, cs[sc], ds.RightToLeft);
					return true;
				case "HeaderText":
					if (!this.IsEnabled)
						ds.ForeColor = cs[StyleColor.HeaderDisabledText];
					else
						ds.ForeColor = InputComponent.Style.GetForeColor(cs[StyleColor.HeaderText]);
					return true;
				case "MenuHeaderText":
					if (!this.IsEnabled)
						ds.ForeColor = cs[StyleColor.MenuDisabledText];
					else
						ds.ForeColor = InputComponent.Style.GetForeColor(cs[StyleColor.MenuHeaderText]);
					return true;
				case "GroupHeaderOuter":
					// A custom back color wins; otherwise the brush depends on whether the header
					// shows in a menu or on the panel.
					if (_backBrush != null)
					{
						ds.BackBrushProvider = this;
						return true;
					}
					ds.BackBrushProvider = inputStyle.BrushSet.GetBrushProvider(
						this.MenuItemMode ? StyleBrush.MenuSelector : StyleBrush.AlternateHeader);
					return true;
			}
			return false;
		}

		#endregion
		#region ApplyStyleSet

		internal override void ApplyStyleSet(XStyleSet xss)
		{
			// ApplyStyleSet and ApplyTheme flip CustomMode. In this mode the glyph has no image of
			// its own, because UpdateStyle draws it as a BackImage.
			if (!CustomMode)
			{
				CustomMode = true;
				this._ebCollapseGlyph.Image = null;
			}

			UpdateHW();

			InputStyle inputStyle = xss.InputStyle;
			InnerImage = GetInnerImage(Image, ImageIndex, ImageKey);

			CustomStyle style = InputComponent.Style;
			Framework.Style gheStyle;
			// Inside a combo box or menu the header can never collapse; this path forces
			// _collapsable to false without raising any event.
			if (IsHostedInComboBox || IsHostedInMenu)
			{
				MenuItemMode = true;
				_panelCollapse.Visible = false; _collapsable = false;
				base.Style = xss[XMenuStyles.GroupHeader];
				_headerParts.Style = xss[XMenuStyles.GroupHeaderInner];
				_panelText.Style = xss[XMenuStyles.HeaderTextCell];
				Framework.Style textStyle = style.GetTextStyle(xss[XCoreStyles.MenuHeaderText], true);
				textStyle.HotkeyPrefix = _hotkeyPrefix;
				_ebText.Style = textStyle;
				gheStyle = xss[XMenuStyles.GroupHeaderOuter];
			}
			else
			{
				MenuItemMode = false;
				base.Style = style.GetElementStyle(this, xss[XCoreStyles.TopAlignedContents]);
				_headerParts.Style = xss[XElementStyles.GroupHeaderInner];
				_panelText.Style = xss[XElementStyles.HeaderTextCell];
				Framework.Style textStyle = style.GetTextStyle(xss[XCoreStyles.HeaderText], true);
				textStyle.HotkeyPrefix = _hotkeyPrefix;
				_ebText.Style = textStyle;
				gheStyle = xss[XElementStyles.GroupHeaderOuter];
			}
			if (_textAlignment != HorizontalAlignment.Left)
			{
				// Only non-left alignment clones the style, so the change does not alter the style
				// held by xss.
				gheStyle = gheStyle.Clone();
				gheStyle.HorizontalAlignment = _textAlignment == HorizontalAlignment.Right ? Alignment.Far : Alignment.Center;
			}
			_header.Style = gheStyle;
			if (_collapsable)
			{
				_panelCollapse.Style = xss[XElementStyles.CollapsingCell];
				_ebCollapseGlyph.Style = xss[XElementStyles.CollapsingGlyph];
				// The glyph size is the zoomed glyph-set size, inflated by the glyph style.
				_ebCollapseGlyph.Size = _ebCollapseGlyph.Style.Inflate(xss.ZoomSize(inputStyle.GlyphSet.GetSize(StyleGlyph.CollapseGroup)));
			}
			_panelImage.Style = xss[XCoreStyles.ImageCell];

			_ebInnerImage.ApplyStyleSet(xss);
		}

		#endregion
		#region ApplyTheme

		internal override void ApplyTheme(InputTheme.StyleSet tss)
		{
			if (CustomMode)
			{
				CustomMode = false;
				// Coming back from custom mode, the glyph gets back its preferred-size flags and
				// loses its custom style before theme styles apply.
				_ebCollapseGlyph.SetFlags(ElementFlags.PreferredHeight, true);
				_ebCollapseGlyph.SetFlags(ElementFlags.PreferredWidth, true);
				_ebCollapseGlyph.Style = null;
			}

			UpdateHW();

			InnerImage = GetInnerImage(Image, ImageIndex, ImageKey);

			CustomStyle style = InputComponent.Style;
			base.Style = style.CustomizeStyle(tss[CoreStyles.TopAlignedElement]);
			bool isInCombo = IsHostedInComboBox || IsHostedInMenu;
			Framework.Style gheStyle;
			if (isInCombo)
				gheStyle = tss[GroupStyles.MenuGroupHeader].Clone();
			else
				gheStyle = tss[GroupStyles.GroupHeader].Clone();
			// gheStyle is already a clone, so the back color and alignment set below still change
			// the header's style.
			_header.Style = gheStyle;
			if (!_backColor.IsEmpty) gheStyle.BackColor = _backColor;

 
			switch (_textAlignment)
			{
				case HorizontalAlignment.Left: gheStyle.HorizontalAlignment = Alignment.Near; break;
				case HorizontalAlignment.Center: gheStyle.HorizontalAlignment = Alignment.Center; break;
				case HorizontalAlignment.Right: gheStyle.HorizontalAlignment = Alignment.Far; break;
			}

			if (isInCombo)
			{
				// As in ApplyStyleSet, hosting in a combo box or menu turns off collapsing.
				_collapsable = false; _panelCollapse.Visible = false;
			}
			else
				UpdatePadding();

			_headerParts.Style = tss[CoreStyles.CenterAlignedElement];
			_panelText.Style = tss[GroupStyles.TextCell];
			// gheStyle is reused here for the text style; the HotkeyPrefix and font settings below
			// apply to the text, including its Disabled sub-style when one exists.
			gheStyle = style.CustomizeTextStyle(tss, this, false);
			_ebText.Style = gheStyle;
			gheStyle.HotkeyPrefix = _hotkeyPrefix;
			if (gheStyle.Disabled != null) gheStyle.Disabled.HotkeyPrefix = _hotkeyPrefix;

			if (style.Font == null)
			{
				// When no font is set on the component, the caption uses the inherited font in
				// bold.
				Font newFont = GetFont(this);
				newFont = new Font(newFont, newFont.Style | FontStyle.Bold);
				gheStyle.Font = newFont;
				if (gheStyle.Disabled != null) gheStyle.Disabled.Font = newFont;
			}

			if (!_collapsable)
				_panelImage.Style = tss[GroupStyles.ImageCell];
			else
			{
				_panelCollapse.Style = tss[GroupStyles.CollapseCell];
				_ebCollapseGlyph.Style = tss[GroupStyles.CollapseElement];
				_ebCollapseGlyph.Image = _collapsed ? tss.Theme.GroupCollapsed : tss.Theme.GroupExpanded;
				// The glyph takes the zoomed size of the theme image that matches the collapsed
				// state.
				_ebCollapseGlyph.Size = tss.ZoomSize(_ebCollapseGlyph.Image.Size);
				_panelImage.Style = tss[GroupStyles.ImageCellCollapsible];
			}

			_ebInnerImage.ApplyTheme(tss);
		}

		#endregion
		#region Mouse Events

		public override void OnMouseDown(MouseEventArgs e)
		{
			base.OnMouseDown(e);
			_downPoint = e.Location;
		}

		public override void OnMouseUp(MouseEventArgs e)
		{
			base.OnMouseUp(e);
			if (Collapsible)
			{
				C1InputPanel panel = InputComponent.InputPanel;
				if (panel != null)
				{
					// Bounds are in panel coordinates, the same as the mouse locations, so a press
					// that is dragged off the glyph does not toggle.
					Rectangle r = panel.GetBounds(_panelCollapse);
					if (r.Contains(_downPoint) && r.Contains(e.Location))
						Collapsed = !Collapsed;
				}
			}
			_downPoint = Point.Empty;
		}

		public override void OnClick(EventArgs e)
		{
			InputComponent.RaiseClick(true);
		}

		public override void OnDoubleClick(EventArgs e)
		{
			// A double-click anywhere on a collapsible header toggles it, not only on the glyph.
			if (Collapsible)
				Collapsed = !Collapsed;
		}

		#endregion
		#region Mnemonic Processing

		internal override bool WantsMnemonic(char charCode)
		{
			// A collapsed header ignores its mnemonic.
			if (!IsEnabled || !IsVisible || Collapsed)
				return false;
			return Control.IsMnemonic(charCode, Text);
		}

		/// <summary>
		/// Steps forward from this header's position and focuses the first XInputElement sibling
		/// that accepts focus. It returns false if none does or the header is last.
		/// </summary>
		internal override bool ProcessMnemonic(char charCode)
		{			
			ElementList children = Parent.Children;
			int index = children.IndexOf(this);
			if (index >= 0)
			{
				index++;
				while (index < children.Count)
				{
					XInputElement e = children[index] as XInputElement;
					if (e != null && e.FocusIfAvailable(false))
						return true;
					index++;
				}
			}
			return false;
		}

		#endregion
		
		#endregion
		#region Helpers

		private InputGroupHeader InputGroupHeader
		{
			get { return (InputGroupHeader)this.InputComponent; }
		}

		#endregion

		#endregion
	}

	#endregion
}
