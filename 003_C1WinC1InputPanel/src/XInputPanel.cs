/*
 * XInputPanel is the scrollable root element of an input panel: it holds the layout panel with the
 * items, both scroll bars with their arrow images, and the background, border and colour settings.
 * Each property setter stores its value and calls ReapplyTheme on the owning C1InputPanel.
 * ApplyTheme() chooses ApplyStyleSet for the Custom visual style and the theme overload otherwise.
 * Both style the panel and scroll bars, then pass the same set to every item. Style sets are
 * created lazily and refreshed when the owner's StyleSetNeedsRefresh flag is up. Layout runs up to
 * two passes and then, in theme mode, fits gripper images onto the scroll thumbs.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	///  Logical InputPanel level class, inherited from ScrollBarPanel.
	/// </summary>
	internal class XInputPanel : ScrollBarPanel, IToolTipElement, IBrushProvider
	{
		private C1InputPanel _inputPanel;

		/// <summary>
		/// Starts as System; changing it disposes _tss so the next ThemeStyleSet read builds a set
		/// for the new theme.
		/// </summary>
		private VisualStyle _visualStyle;
		private InputTheme.StyleSet _tss;
		/// <summary>
		/// Created on the first XStyleSet read and kept for the panel's life; Dispose leaves it in
		/// place.
		/// </summary>
		private XStyleSet _xss;

		private string _toolTipText = string.Empty;

		private XInputLayoutPanel _layoutPanel;

		private ImageElement _upArrow;
		private ImageElement _downArrow;
		private ImageElement _leftArrow;
		private ImageElement _rightArrow;

		/// <summary>
		/// Solid brush for _backColor, or null while the colour is empty. It is handed out through
		/// IBrushProvider with DisposeBrushAfterUse false, so this class alone disposes it.
		/// </summary>
		private Brush _backBrush;
		private Image _backgroundImage;
		private ImageLayout _imageLayout = ImageLayout.Tile;
		private Color _backColor = Color.Empty;
		private Color _foreColor = Color.Empty;


		/// <summary>
		/// Zero or negative means no border, since every check uses &gt; 0.
		/// </summary>
		private int _borderThickness;
		private Brush _borderBrush;
		private Color _borderColor = InputTheme.BorderDefaultColor;

		/// <summary>
		/// Scaled copies of the theme gripper images, made only when zoom changes their size; owned
		/// and disposed here, unlike the theme's own images.
		/// </summary>
		private Image _vGripper;
		private Image _hGripper;

		/// <summary>
		///  Initializes a new XInputPanel instance.
		/// </summary>
		/// <param name="inputPanel">Owner object <see cref="C1InputPanel"/>.</param>
		internal XInputPanel(C1InputPanel inputPanel)
		{
			_inputPanel = inputPanel;
			_visualStyle = VisualStyle.System;
			_imageLayout = ImageLayout.Tile;
			_borderColor = InputTheme.BorderDefaultColor;
			_borderBrush = new SolidBrush(_borderColor);

			HitTestable = true;
			ScrollBars = ScrollBars.Both;

			// Arrow images are placed inside the line buttons of each bar; the HotChanged handlers
			// swap button and thumb images in theme mode.
			_upArrow = new ImageElement();
			_downArrow = new ImageElement();
            var vert = ScrollBarVertical;
            vert.LineUpButton.Children.Add(_upArrow);
            vert.LineDownButton.Children.Add(_downArrow);
			vert.HotChanged += new EventHandler(VScrollBarHotChanged);
			
			_leftArrow = new ImageElement();
			_rightArrow = new ImageElement();
            var horz = ScrollBarHorizontal;
            horz.LineUpButton.Children.Add(_leftArrow);
            horz.LineDownButton.Children.Add(_rightArrow);
			horz.HotChanged += new EventHandler(HScrollBarHotChanged);

			// The layout panel becomes the scrolled content, so the items inside it move with the
			// scroll bars.
			_layoutPanel = new XInputLayoutPanel(this);
			ContentElement = _layoutPanel;
		}



		/// <summary>
		///  Gets the ToolTip text.
		/// </summary>
		internal string ToolTipText
		{
			get { return _toolTipText; }
			set { _toolTipText = value ?? string.Empty; }
		}


		/// <summary>
		///  Gets or sets the background image to be shown on input panel.
		/// </summary>
		internal System.Drawing.Image BackgroundImage
		{
			get
			{
				return _backgroundImage;
			}
			set
			{
				// Comparing first means reassigning the same image neither reapplies the theme nor
				// raises the changed event; the other setters follow the same rule.
				if (_backgroundImage != value)
				{
					_backgroundImage = value;
					_inputPanel.ReapplyTheme();

					_inputPanel.RaiseBackgroundImageChanged();
				}
			}
		}

		/// <summary>
		///  Gets or sets the way to render background image.
		/// </summary>
		internal System.Windows.Forms.ImageLayout BackgroundImageLayout
		{
			get
			{
				return _imageLayout;
			}
			set
			{
				if (_imageLayout != value)
				{
					_imageLayout = value;
					_inputPanel.ReapplyTheme();

					_inputPanel.RaiseBackgroundImageLayoutChanged();
				}
			}
		}

		internal Color BackColor
		{
			get
			{
				return _backColor;
			}
			set
			{
				if (_backColor != value)
				{
					// The old brush is disposed before replacement. Color.Empty leaves _backBrush
					// null, so UpdateStyle falls back to the theme panel brush and the theme path
					// keeps the theme's back colour.
					if (_backBrush != null)
					{
						_backBrush.Dispose();
						_backBrush = null;
					}
					_backColor = value;
					if (!value.IsEmpty)
						_backBrush = new SolidBrush(value);
					_inputPanel.ReapplyTheme();
					_inputPanel.RaiseBackColorChanged();
				}
			}
		}

		/// <summary>
		///  Gets or sets the default foreground color of the items within the input panel.
		/// </summary>
		internal Color ForeColor
		{
			get
			{
				return _foreColor;
			}
			set
			{
				if (_foreColor != value)
				{
					_foreColor = value;
					_inputPanel.ReapplyTheme();

					_inputPanel.RaiseForeColorChanged();
				}
			}
		}


		/// <summary>
		///  Gets or sets the width of the border around the input panel.
		/// </summary>
		internal int BorderThickness
		{
			get { return _borderThickness; }
			set
			{
				if (_borderThickness != value)
				{
					// No range check; the value is zoomed when styles are applied.
					_borderThickness = value;
					_inputPanel.ReapplyTheme();
				}
			}
		}


		/// <summary>
		///  Gets or sets the color of the border around the input panel.
		/// </summary>
		internal Color BorderColor
		{
			get { return _borderColor; }
			set
			{
				if (_borderColor != value)
				{
					// Same brush handling as BackColor. With an empty colour the brush stays null,
					// and custom mode then draws no border even if the thickness is positive.
					if (_borderBrush != null)
					{
						_borderBrush.Dispose();
						_borderBrush = null;
					}
					_borderColor = value;
					if (!value.IsEmpty)
						_borderBrush = new SolidBrush(value);
					_inputPanel.ReapplyTheme();
				}
			}
		}



		/// <summary>
		///  Gets the current <see cref="XStyleSet"/>.
		/// </summary>
		internal XStyleSet XStyleSet
		{
			get
			{
				// Whichever of XStyleSet and ThemeStyleSet is read first after the owner raises
				// StyleSetNeedsRefresh updates its set and lowers the shared flag.
				if (_xss == null)
				{
					_xss = new XStyleSet(_inputPanel);
				}
                if (_inputPanel.StyleSetNeedsRefresh)
				{
					_xss.UpdateStyles();
                    _inputPanel.StyleSetNeedsRefresh = false;
				}
				return _xss;
			}
		}


		/// <summary>
		///  Gets the current <see cref="InputTheme"/> <see cref="C1.Framework.StyleSet"/>.
		/// </summary>
		internal InputTheme.StyleSet ThemeStyleSet
		{
			get
			{
				if (_tss == null)
				{
					// The theme is chosen from _visualStyle when the set is built; only the
					// VisualStyle setter and Dispose drop it so that it can be rebuilt.
					_tss = new InputTheme.StyleSet(_inputPanel, InputTheme.GetTheme(_visualStyle));
				}
                if (_inputPanel.StyleSetNeedsRefresh)
				{
					_tss.UpdateStyles();
                    _inputPanel.StyleSetNeedsRefresh = false;
				}
				return _tss;
			}
		}


		/// <summary>
		///  Gets or sets the <see cref="VisualStyle"/> enumeration value.
		/// </summary>
		internal VisualStyle VisualStyle
		{
			get
			{
				return _visualStyle;
			}
			set
			{
				if (_visualStyle != value)
				{
					_visualStyle = value;
					if (_tss != null)
					{
						_tss.Dispose();
						_tss = null;
					}
                    // The flag is raised before ReapplyTheme so the style set read during
                    // reapplication is updated first.
                    _inputPanel.StyleSetNeedsRefresh = true;
                    _inputPanel.ReapplyTheme();
				}
			}
		}

		/// <summary>
		///  Gets the current custom state.
		/// </summary>
		internal bool CustomStyle
		{
			get
			{
				return _visualStyle == C1.Win.C1InputPanel.VisualStyle.Custom;
			}
		}

		/// <summary>
		///  Gets the owner object <see cref="C1InputPanel"/>.
		/// </summary>
		internal C1InputPanel InputPanel
		{
			get
			{
				return _inputPanel;
			}
		}

		/// <summary>
		///  Gets inner panel that contains items.
		/// </summary>
		internal XInputLayoutPanel InnerPanel
		{
			get
			{
				return _layoutPanel;
			}
		}

		#region Implementation

		/// <summary>
		///  Disposes favorite StyleSet but leaves local StyleSets.
		/// </summary>
		internal void Dispose()
		{
			// Releases the brushes, the scaled gripper bitmaps and the theme style set; fields are
			// nulled so a second call does nothing.
			if (_backBrush != null)
			{
				_backBrush.Dispose();
				_backBrush = null;
			}
			if (_borderBrush != null)
			{
				_borderBrush.Dispose();
				_borderBrush = null;
			}
			if (_vGripper != null)
			{
				_vGripper.Dispose();
				_vGripper = null;
			}
			if (_hGripper != null)
			{
				_hGripper.Dispose();
				_hGripper = null;
			}
			if (_tss != null)
			{
				_tss.Dispose();
				_tss = null;
			}
		}

		/// <summary>
		///  Applies current VisualStyle.
		/// </summary>
		internal void ApplyTheme()
		{
			if (CustomStyle)
			{
				ApplyStyleSet(XStyleSet);
			}
			else
			{
				ApplyTheme(ThemeStyleSet);
			}
		}


		/// <summary>
		/// Fills dynamic styles by name for the custom style set; unknown names return false and
		/// are left unchanged here.
		/// </summary>
		protected override bool UpdateStyle(DynamicStyle ds, Element te)
		{
			var xss = (XStyleSet)ds.Owner;
			var iss = xss.InputStyle;
			var cs = iss.ColorSet;
			string name = ds.Name;
			switch (name)
			{
				case XElementStyles.InputPanel:
					// With a back colour set the panel supplies its own brush through
					// IBrushProvider; otherwise the style set's panel brush is used.
					if (_backBrush != null)
						ds.BackBrushProvider = this;
					else
						ds.BackBrushProvider = iss.BrushSet.GetBrushProvider(StyleBrush.Panel);
					// A border is drawn only when the thickness is positive and a border brush
					// exists; the thickness is zoomed by the style set.
					if (((int)_borderThickness > 0) && _borderBrush != null)
					{
						ds.Border = xss.ZoomThick(_borderThickness);
						ds.BorderBrush = _borderBrush;
					}
					ds.BackImage = _backgroundImage;
					return true;
	
				case XDropDownStyles.VScrollArrow:
					// One style name serves both vertical arrows, so the element being styled
					// picks the glyph; disabled arrows use the disabled arrow colour.
					var g = (te == _upArrow) ? StyleGlyph.ArrowUp : StyleGlyph.ArrowDown;
					if (te.IsEnabled)
					{
                        ds.BackImage = iss.GlyphSet.GetColored(g, iss.ColorSet[StyleColor.ScrollBarArrow], ds.RightToLeft);
					}
					else
					{
                        ds.BackImage = iss.GlyphSet.GetColored(g, iss.ColorSet[StyleColor.ScrollBarArrowDisabled], ds.RightToLeft);
					}
					break;

				case XDropDownStyles.HScrollArrow:
					var gu = (te == _leftArrow) ? StyleGlyph.ArrowLeft : StyleGlyph.ArrowRight;
					if (te.IsEnabled)
					{
                        ds.BackImage = iss.GlyphSet.GetColored(gu, iss.ColorSet[StyleColor.ScrollBarArrow], ds.RightToLeft);
					}
					else
					{
                        ds.BackImage = iss.GlyphSet.GetColored(gu, iss.ColorSet[StyleColor.ScrollBarArrowDisabled], ds.RightToLeft);
					}
					break;

				case XDropDownStyles.VScrollBarButton:
				case XDropDownStyles.HScrollBarButton:
					ds.Border = new Thickness(1);
					StyleColor sc;
					// State order is disabled, then pressed, then hot, then normal; a button that
					// is both pressed and hot gets the pressed colours.
					if (!te.IsEnabled)
					{
						sc = StyleColor.ScrollBarButtonDisabledBorder;
						ds.BackBrushProvider = iss.BrushSet.GetBrushProvider(StyleBrush.ScrollBarButtonDisabled);
					}
					else if (te.IsPressed)
					{
						sc = StyleColor.ScrollBarButtonPressedBorder;
						ds.BackBrushProvider = iss.BrushSet.GetBrushProvider(StyleBrush.ScrollBarButtonPressed);
					}
					else if (te.IsHot)
					{
						sc = StyleColor.ScrollBarButtonHotBorder;
						ds.BackBrushProvider = iss.BrushSet.GetBrushProvider(StyleBrush.ScrollBarButtonHot);
					}
					else
					{
						sc = StyleColor.ScrollBarButtonBorder;
						ds.BackBrushProvider = iss.BrushSet.GetBrushProvider(StyleBrush.ScrollBarButton);
					}
					ds.BorderBrush = cs.GetBrush(sc);
					break;

				case XDropDownStyles.VScrollBarThumb:
				case XDropDownStyles.HScrollBarThumb:
					// A disabled thumb gets no border or brush here.
					if (te.IsEnabled)
					{
						ds.Border = new Thickness(1);
						StyleColor light;
						if (te.IsPressed)
						{
							light = StyleColor.ScrollBarThumbPressedBorder;
							ds.BackBrushProvider = iss.BrushSet.GetBrushProvider(StyleBrush.ScrollBarThumbPressed);
						}
						else if (te.IsHot)
						{
							light = StyleColor.ScrollBarThumbHotBorder;
							ds.BackBrushProvider = iss.BrushSet.GetBrushProvider(StyleBrush.ScrollBarThumbHot);
						}
						else
						{
							light = StyleColor.ScrollBarThumbBorder;
							ds.BackBrushProvider = iss.BrushSet.GetBrushProvider(StyleBrush.ScrollBarThumb);
						}
						ds.BorderBrush = cs.GetBrush(light);
					}
					break;

				case XDropDownStyles.VScrollBarPage:
					ds.BackBrushProvider = iss.BrushSet.GetBrushProvider(StyleBrush.ScrollBarTrack);
					break;

				case XDropDownStyles.HScrollBarPage:
					ds.BackBrushProvider = iss.BrushSet.GetBrushProvider(StyleBrush.ScrollBarTrack);
					break;

				default:
					return false;
			}
			return true;
		}

		internal void ApplyStyleSet(XStyleSet xss)
		{
			var iss = xss.InputStyle;
			// Styles are cloned before zoomed spacing and padding are written, so the shared
			// entries in the style set keep their defaults.
			_layoutPanel.Style = xss[XElementStyles.InnerPanel].Clone();

            _layoutPanel.Style.ChildSpacing = xss.ZoomSize(_inputPanel.ChildSpacing);

			var style = xss[XElementStyles.InputPanel].Clone();
				// do not change default style - just to have possibility to revert to default

			style.Padding = xss.ZoomThick(_inputPanel.Padding);
			// Padding grows by the zoomed border thickness so items sit inside the border that
			// UpdateStyle draws.
			if (_borderThickness > 0)
				style.Padding = style.Padding.Inflate(xss.Zoom(_borderThickness));

			// Maps the WinForms layout onto ImageScaling; None and Center also set the alignment,
			// and the other layouts keep the style's alignment.
			switch (_imageLayout)
			{
				case ImageLayout.None:
					style.BackImageScaling = ImageScaling.None;
					style.BackImageAlignment = ImageAlignment.TopLeft;
					break;
				case ImageLayout.Tile:
					style.BackImageScaling = ImageScaling.Tile;
					break;
				case ImageLayout.Center:
					style.BackImageScaling = ImageScaling.None;
					style.BackImageAlignment = ImageAlignment.Center;
					break;
				case ImageLayout.Stretch:
					style.BackImageScaling = ImageScaling.StretchToFill;
					break;
				case ImageLayout.Zoom:
					style.BackImageScaling = ImageScaling.KeepAspectRatio;
					break;
			}

			style.Font = _inputPanel.Font;
			Style = style;

			var vsb = ScrollBarVertical;
			vsb.ProportionalThumb = true;
			vsb.ZoomFactor = xss.FontZoomFactor;
            vsb.Style = xss[XDropDownStyles.VScrollBar];
			_upArrow.Style = xss[XDropDownStyles.VScrollArrow];
            _upArrow.Size = xss.ZoomSize(iss.GlyphSet.GetSize(StyleGlyph.ArrowUp));
			_downArrow.Style = xss[XDropDownStyles.VScrollArrow];
            _downArrow.Size = xss.ZoomSize(iss.GlyphSet.GetSize(StyleGlyph.ArrowDown));
            vsb.LineUpButton.Style = xss[XDropDownStyles.VScrollBarButton];
			vsb.LineDownButton.Style = xss[XDropDownStyles.VScrollBarButton];
			vsb.PageUpButton.Style = xss[XDropDownStyles.VScrollBarPage];
			vsb.PageDownButton.Style = xss[XDropDownStyles.VScrollBarPage];
			vsb.Thumb.Style = xss[XDropDownStyles.VScrollBarThumb];
			// The thumb image is cleared because Layout fits gripper images only in theme mode;
			// otherwise one left from an earlier theme would stay.
			vsb.Thumb.Image = null;

			var hsb = ScrollBarHorizontal;
			hsb.ProportionalThumb = true;
			hsb.ZoomFactor = xss.FontZoomFactor;
            hsb.Style = xss[XDropDownStyles.HScrollBar];
			_leftArrow.Style = xss[XDropDownStyles.HScrollArrow];
            _leftArrow.Size = xss.ZoomSize(iss.GlyphSet.GetSize(StyleGlyph.ArrowLeft));
			_rightArrow.Style = xss[XDropDownStyles.HScrollArrow];
            _rightArrow.Size = xss.ZoomSize(iss.GlyphSet.GetSize(StyleGlyph.ArrowRight));
			hsb.LineUpButton.Style = xss[XDropDownStyles.HScrollBarButton];
			hsb.LineDownButton.Style = xss[XDropDownStyles.HScrollBarButton];
			hsb.PageUpButton.Style = xss[XDropDownStyles.HScrollBarPage];
			hsb.PageDownButton.Style = xss[XDropDownStyles.HScrollBarPage];
			hsb.Thumb.Style = xss[XDropDownStyles.HScrollBarThumb];
			hsb.Thumb.Image = null;

			// apply for each item
			foreach(InputComponent ic in _inputPanel.Items)
			{
				ic.XInputElement.ApplyStyleSet(xss);
			}
		}

		/// <summary>
		/// Theme path: unlike custom mode, back image, back colour and border are written straight
		/// into the cloned panel style. The back image is used only when one is set, and the border
		/// does not enlarge the padding.
		/// </summary>
		internal void ApplyTheme(InputTheme.StyleSet tss)
		{
			_layoutPanel.Style = tss[CoreStyles.InnerPanel].Clone();
            _layoutPanel.Style.ChildSpacing = tss.ZoomSize(_inputPanel.ChildSpacing);

			var style = tss[CoreStyles.InputPanel].Clone();
				// do not change default sStyle - just to have possibility to revert to default

			style.Padding = tss.ZoomThick(_inputPanel.Padding);

			if (_backgroundImage != null)
			{
				style.BackImage = _backgroundImage;
				switch (_imageLayout)
				{
					case ImageLayout.None:
						style.BackImageScaling = ImageScaling.None;
						style.BackImageAlignment = ImageAlignment.TopLeft;
						break;
					case ImageLayout.Tile:
						style.BackImageScaling = ImageScaling.Tile;
						break;
					case ImageLayout.Center:
						style.BackImageScaling = ImageScaling.None;
						style.BackImageAlignment = ImageAlignment.Center;
						break;
					case ImageLayout.Stretch:
						style.BackImageScaling = ImageScaling.StretchToFill;
						break;
					case ImageLayout.Zoom:
						style.BackImageScaling = ImageScaling.KeepAspectRatio;
						break;
				}
			}

			if (!_backColor.IsEmpty)
				style.BackColor = _backColor;

			if (_borderThickness > 0)
			{
				style.Border = tss.ZoomThick(_borderThickness);
				style.BorderColor = _borderColor;
			}

			style.Font = _inputPanel.Font;
			Style = style;


			var sbv = ScrollBarVertical;
			sbv.ProportionalThumb = true;
			sbv.ZoomFactor = tss.FontZoomFactor;
			_upArrow.Style = tss[ScrollBarStyles.ArrowUp];
			// The up and left arrows are sized from their zoomed glyph image alone; the down and
			// right arrows also pass through the style's Inflate.
			_upArrow.Size = tss.ZoomSize(_upArrow.Style.BackImage.Size);
			_downArrow.Style = tss[ScrollBarStyles.ArrowDown];
			_downArrow.Size = _downArrow.Style.Inflate(
				tss.ZoomSize(_downArrow.Style.BackImage.Size));
			// Line buttons and thumbs get their own clones because the HotChanged handlers write
			// BackImage into them; page buttons share the set's style because nothing here
			// modifies it.
			style = tss[ScrollBarStyles.VScrollButton];
			sbv.LineUpButton.Style = style.Clone();
			sbv.LineDownButton.Style = style.Clone();
			style = tss[ScrollBarStyles.VScrollPage];
			sbv.PageUpButton.Style = style;
			sbv.PageDownButton.Style = style;
			sbv.Thumb.Style = tss[ScrollBarStyles.VScrollThumb].Clone();


			var sbh = ScrollBarHorizontal;
			sbh.ProportionalThumb = true;
			sbh.ZoomFactor = tss.FontZoomFactor;
			_leftArrow.Style = tss[ScrollBarStyles.ArrowLeft];
			_leftArrow.Size = tss.ZoomSize(_leftArrow.Style.BackImage.Size);
			_rightArrow.Style = tss[ScrollBarStyles.ArrowRight];
			_rightArrow.Size = _rightArrow.Style.Inflate(
				tss.ZoomSize(_rightArrow.Style.BackImage.Size));
			style = tss[ScrollBarStyles.HScrollButton];
			sbh.LineUpButton.Style = style.Clone();
			sbh.LineDownButton.Style = style.Clone();
			style = tss[ScrollBarStyles.HScrollPage];
			sbh.PageUpButton.Style = style;
			sbh.PageDownButton.Style = style;
			sbh.Thumb.Style = tss[ScrollBarStyles.HScrollThumb].Clone();

			// apply for each item
			foreach(InputComponent ic in _inputPanel.Items)
			{
				ic.XInputElement.ApplyTheme(tss);
			}
		}

		private void VScrollBarHotChanged(object sender, EventArgs e)
		{
			// Theme mode only: swaps the line-button and thumb images between the hot and normal
			// theme images when the bar's hot state changes. The handler returns early while any
			// of those styles is still unset.
			if (!CustomStyle)
			{
                var vsb = ScrollBarVertical;
				Style upStyle = vsb.LineUpButton.Style;
				Style downStyle = vsb.LineDownButton.Style;
				Style thumbStyle = vsb.Thumb.Style;
				InputTheme it = ThemeStyleSet.Theme;
				if (upStyle == null || downStyle == null || thumbStyle == null)
				{
					// invalid notification
					return;
				}

				if (vsb.IsHot)
				{
					upStyle.BackImage = it.VScrollButtonScHot;
					downStyle.BackImage = it.VScrollButtonScHot;
					thumbStyle.BackImage = it.VScrollThumbScHot;
				}
				else
				{
					upStyle.BackImage = it.VScrollButtonNormal;
					downStyle.BackImage = it.VScrollButtonNormal;
					thumbStyle.BackImage = it.VScrollThumbNormal;
				}
                vsb.Invalidate();
			}
		}

		private void HScrollBarHotChanged(object sender, EventArgs e)
		{
			// Horizontal counterpart of VScrollBarHotChanged, using the theme's horizontal images.
			if (!CustomStyle)
			{
                var hsb = ScrollBarHorizontal;
				Style upStyle = hsb.LineUpButton.Style;
				Style downStyle = hsb.LineDownButton.Style;
				Style thumbStyle = hsb.Thumb.Style;
				InputTheme it = ThemeStyleSet.Theme;
				if (upStyle == null || downStyle == null || thumbStyle == null)
				{
					// invalid notification
					return;
				}

                if (hsb.IsHot)
                {
                    upStyle.BackImage = it.HScrollButtonScHot;
                    downStyle.BackImage = it.HScrollButtonScHot;
                    thumbStyle.BackImage = it.HScrollThumbScHot;
                }
				else
				{
					upStyle.BackImage = it.HScrollButtonNormal;
					downStyle.BackImage = it.HScrollButtonNormal;
					thumbStyle.BackImage = it.HScrollThumbNormal;
				}
                hsb.Invalidate();
			}
		}



		// it is okay to both recalculate and reapply style in layout
		// because we provide 2 passes for layout and only the last recalculation is valid
		public override void Layout(System.Drawing.Graphics g)
		{
			// OnLayoutCompleted runs between the passes; the second pass runs only when the first
			// left the element dirty.
			base.Layout(g);
			_inputPanel.OnLayoutCompleted();

			// single pass gives incorrect scroll metrics
			if (IsDirty)
				base.Layout(g);

			if (!CustomStyle)
			{
				// NOTE: this is OK only if we do not customize vertical scroll bar
				C1InputPanel panel = _inputPanel;
                var tu = base.ScrollBarVertical.Thumb;
				// The gripper is shown only on an enabled bar whose thumb is at least 14 pixels
				// long, with that limit scaled by the panel's Zoom.
				if (base.ScrollBarVertical.IsEnabled && tu.Height >= panel.Zoom(14))
				{
					// check gripper image of 14 pixel should be displayed; otherwise do not display it
					if (_vGripper != null)
					{
						_vGripper.Dispose();
						_vGripper = null;
					}
					Image image = ThemeStyleSet.Theme.VThumbGripperNormal;
					Size sz = panel.ZoomSize(image.Size);
					if (sz == image.Size)
					{
                        tu.Image = image;
					}
					else
					{
						_vGripper = new Bitmap(image, sz);
                        tu.Image = _vGripper;
					}
				}
				else
				{
					// remove image
					tu.Image = null;
				}

				tu = base.ScrollBarHorizontal.Thumb;
				// Same rule as the vertical thumb, measured on the thumb's width.
				if (base.ScrollBarHorizontal.IsEnabled && tu.Width >= panel.Zoom(14))
				{
					// check gripper image of 14 pixel should be displayed; otherwise do not display it
					if (_hGripper != null)
					{
						_hGripper.Dispose();
						_hGripper = null;
					}
					Image image = ThemeStyleSet.Theme.HThumbGripperNormal;
					Size sz = panel.ZoomSize(image.Size);
					if (sz == image.Size)
					{
                        tu.Image = image;
					}
					else
					{
						_hGripper = new Bitmap(image, sz);
                        tu.Image = _hGripper;
					}
				}
				else
				{
					// remove image
					tu.Image = null;
				}
			}
		}
		#endregion

        Brush IBrushProvider.GetBrush(Rectangle brushRect)
        {
            // Always returns the same panel-owned brush, which may be null when no back colour is
            // set.
            return _backBrush;
        }

        bool IBrushProvider.DisposeBrushAfterUse
        {
            // False because the brush belongs to this panel and is disposed in Dispose or when the
            // colour changes.
            get { return false; }
        }

        Color IBrushProvider.GetBrushColor()
        {
            return _backColor;
        }

        string IToolTipElement.ToolTipText
        {
            // Never null, because the setter maps null to an empty string.
            get { return _toolTipText; }
        }
	}
}
