/*
 * Builds a track bar element from a dock panel that holds a minus repeat button, a plus repeat
 * button and a slider panel containing the thumb. Keyboard keys, the mouse wheel, button clicks
 * and clicks or drags on the slider all change Value, either through the step, page and home/end
 * helpers or through SliderPanel.UpdateValue. Each of these raises Scroll on the owning
 * InputTrackBar only when Value really changed, while the Value setter itself raises ValueChanged.
 * Render places the thumb by rewriting the slider's left or top padding from Value, lays out the
 * whole element tree again when that padding changes, and then draws tick marks. Styles come
 * either from a custom style set (ApplyStyleSet) or from a theme (ApplyTheme), and changing the
 * orientation rebuilds the dock order.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using C1.Framework;

namespace C1.Win.C1InputPanel
{
	internal class XInputTrackBar : XInputElement
	{
		#region Embedded Classes

		/// <summary>
		/// The thumb button. While the left button is held it drags the value, and it suppresses
		/// its own hover look while a press on the slider track is in progress.
		/// </summary>
		internal class ThumbButtonElement : ButtonElement
		{
			private XInputTrackBar _trackBar;
			/// <summary>
			/// Set by SliderPanel while the left button is down on the track, so the thumb does not
			/// take on its hover state in the meantime.
			/// </summary>
			private bool _sliderClicked;

			internal ThumbButtonElement( XInputTrackBar trackBar )
			{
				_trackBar = trackBar;
			}

			internal void SetSliderClicked( bool value )
			{
				_sliderClicked = value;
			}

			public override void OnMouseEnterHover( EventArgs e )
			{
				if ( !(_sliderClicked) )
					base.OnMouseEnterHover( e );
			}

			/// <summary>
			/// A left press focuses the track bar and marks the thumb pressed so UpdateStyle picks
			/// the pressed color.
			/// </summary>
			public override void OnMouseDown( MouseEventArgs e )
			{
				base.OnMouseDown( e );
				if ( e.Button == MouseButtons.Left )
				{
					_trackBar.FocusIfAvailable( true );
					IsPressed = true;
				}	
			}

			public override void OnMouseUp( MouseEventArgs e )
			{
				base.OnMouseUp( e );
				if ( e.Button == MouseButtons.Left )
					IsPressed = false;
			}

			/// <summary>
			/// While the left button is held, every move maps the mouse point to a value through
			/// the slider, but only when the track bar is not a tab stop or this thumb has focus.
			/// </summary>
			public override void OnMouseMove( MouseEventArgs e )
			{
				base.OnMouseMove( e );
				if ( e.Button == MouseButtons.Left )
				{
					if ( !(_trackBar.TabStop) || Focused )
						_trackBar.Slider.UpdateValue( e.X, e.Y);
				}
			}

			public override void OnMouseEnter( EventArgs e )
			{
				IsHot = true;
			}

			/// <summary>
			/// The thumb stays hot on leave while it is focused, matching OnGotFocus, which sets it
			/// hot for the whole time the bar has focus.
			/// </summary>
			public override void OnMouseLeave( EventArgs e )
			{
				if ( !(Focused) )
					IsHot = false;
			}
		}

		/// <summary>
		/// The track area. Clicking it jumps the value to the clicked point and marks the thumb as
		/// slider-clicked until the left button is released.
		/// </summary>
		internal class SliderPanel : RowPanel
		{
			private XInputTrackBar _trackBar;

			internal SliderPanel( XInputTrackBar trackBar )
				: base()
			{
				_trackBar = trackBar;
				HitTestable = true;
			}

			public override void OnMouseDown( MouseEventArgs e )
			{
				base.OnMouseDown (e);
				if ( e.Button == MouseButtons.Left )
				{
					// When the bar is a tab stop, the click only counts if focus could be taken.
					if ( !( _trackBar.TabStop) || ( _trackBar.FocusIfAvailable( true ) ) )
					{
						_trackBar.Thumb.SetSliderClicked ( true );
						UpdateValue( e.X, e.Y );
					}
				}
			}

			public override void OnMouseUp( MouseEventArgs e )
			{
				if ( e.Button == MouseButtons.Left )
					_trackBar.Thumb.SetSliderClicked ( false );
				base.OnMouseUp (e);
			}

			/// <summary>
			/// The XOR is true only when the Hot flag actually changed. The slider's hot state is
			/// then copied to the thumb, unless the bar is focused, in which case the focus
			/// handlers own the thumb's hot state.
			/// </summary>
			protected override void OnStateChanged( ElementFlags oldFlags )
			{
				if ( ( IsHot ^ ( (oldFlags & ElementFlags.Hot) == ElementFlags.Hot )) && ( ! ( _trackBar.Focused ) ) )
					_trackBar.Thumb.IsHot = this.IsHot;
			}

			/// <summary>
			/// Clears the layout flag for the cross axis while the base layout runs and restores
			/// its earlier value afterwards. For a horizontal bar this is VerticalLayout, and for a
			/// vertical bar it is HorizontalLayout.
			/// </summary>
			protected override void LayoutChildren( Graphics g )
			{
				bool isVertical = ( _trackBar.Orientation == Orientation.Vertical );
				bool verticalLayout;
				if ( ! (isVertical ) )
				{
					verticalLayout = this.GetFlags( ElementFlags.VerticalLayout );
					SetFlags( ElementFlags.VerticalLayout, false );
				}
				else
				{
					verticalLayout = this.GetFlags( ElementFlags.HorizontalLayout );
					SetFlags( ElementFlags.HorizontalLayout, false );
				}

				base.LayoutChildren (g);

				if ( ! (isVertical ) )
					SetFlags( ElementFlags.VerticalLayout, verticalLayout );
				else
					SetFlags( ElementFlags.HorizontalLayout, verticalLayout );
			}

			#region Update Value

			/// <summary>
			/// Maps a point to a value along the usable track, which is the slider length minus
			/// half a thumb at each end. Example (horizontal): the slider has r.X 0 and width 110,
			/// the thumb is 10 wide so half is 5, and x is 55. Then mul = (55-0-5)/(110-10) = 0.5,
			/// and with a range of 0..10, v = round(5) = 5. Points within half a thumb of an end
			/// give a mul below 0 or above 1, which the clamps below absorb.
			/// </summary>
			internal void UpdateValue( int x, int y )
			{
				C1InputPanel inputPanel = _trackBar.InputComponent.InputPanel;
				if ( inputPanel == null || inputPanel.ReadOnly )
					return;

				// check where the click occurred				
				Rectangle r = inputPanel.GetBounds( this );
				// Points outside the slider rectangle are ignored, so a thumb drag that leaves the
				// slider stops changing the value.
				if ( ! ( r.Contains ( x, y ) ) )
					return;

				// find thumb element				
				Rectangle bounds = inputPanel.GetBounds( _trackBar.Thumb );
				double mul;

				// vertical, horizontal
				if ( _trackBar.Orientation == Orientation.Horizontal )
				{
					int half = bounds.Width / 2;
					mul = (double)( x - r.X - half ) / (double)( r.Width - half - half );
					// In right-to-left layout the minimum sits at the right end.
					if ( RightToLeft )
						mul = 1d - mul;
				}
				else
				{
					int half = bounds.Height / 2;
					mul = (double)( y - r.Y - half ) / (double)( r.Height - half - half );
					// On a vertical bar the top end is Maximum.
					mul = 1d - mul;	// inverted for vertical slider
				}
				int v = (int)Math.Round( mul * ( _trackBar.Maximum - _trackBar.Minimum ));
				v += _trackBar.Minimum;
				if ( v < _trackBar.Minimum )
					v = _trackBar.Minimum;
				if ( v > _trackBar.Maximum )
					v = _trackBar.Maximum;
				
				// Scroll is raised only on a real change. The Value setter has already raised
				// ValueChanged by this point.
				if ( _trackBar.Value != v)
				{
					_trackBar.Value = v;
					_trackBar.InputTrackBar.RaiseScroll();
				}
			}

			#endregion Update Value
		}

		#endregion Embedded Classes

		#region Ctors and Inits

		internal XInputTrackBar( InputTrackBar inputTrackBar )
			: base( inputTrackBar )
		{ }

		// initialize elements and sub-elements
		protected override void Initialize()
		{
			// Creates all sub-elements, so it must run before any other member is used. The dock
			// is the only direct child, the thumb lives inside the slider, and BuildHierarchy
			// places the buttons and the slider in the dock according to orientation.
			base.Initialize ();

			_dock = new C1.Framework.DockPanel();

			_buttonMinus = new InputRepeatButtonElement();
			_buttonMinus.Click += new EventHandler( OnMinusButtonClick );
			_buttonMinus.Delay = 500;
			_buttonMinus.Interval = 150;

			_buttonPlus = new InputRepeatButtonElement();
			_buttonPlus.Click += new EventHandler( OnPlusButtonClick );
			_buttonPlus.Delay = 500;
			_buttonPlus.Interval = 150;

			_slider = new SliderPanel( this );
			_thumb = new ThumbButtonElement( this );

			Children.Add( _dock );
			_slider.Children.Add( _thumb );

			BuildHierarchy();
		}

		#endregion Ctor and Inits

		#region Public and Internal Properties

		internal ThumbButtonElement Thumb 
		{
			get { return _thumb; }
		}

		internal SliderPanel Slider
		{
			get { return _slider; }
		}

		/// <summary>
		/// Reports false when the element is not hosted in an input panel.
		/// </summary>
		internal bool ReadOnly
		{
			get 
			{ 
				C1InputPanel inputPanel = this.InputComponent.InputPanel;
				if ( inputPanel == null )
					return false;
				return inputPanel.ReadOnly;
			}
		}

		/// <summary>
		/// Outside design mode, or with no panel, or while updating is suppressed, only the
		/// orientation changes. In design mode the horizontal and vertical alignments and the width
		/// and height values are also swapped, so the bar keeps its size turned by 90 degrees.
		/// Either way the dock order is rebuilt and the theme is reapplied.
		/// </summary>
		internal Orientation BarOrientation
		{
			get { return base.Orientation; }
			set
			{
				if ( base.Orientation != value )
				{
					// check designmode
					C1InputPanel inputPanel = this.InputComponent.InputPanel;
					if ( inputPanel == null || inputPanel.UpdatingSuppressed || ( ! inputPanel.InDesignMode ) )
					{
						base.Orientation = value;
					}
					else
					{
						// swap styles
						CustomStyle style = this.InputTrackBar.Style;
						InputContentAlignment ha = style.HorizontalAlign;
						InputContentAlignment va = style.VerticalAlign;

						int ew = ElementWidth;
						int eh = ElementHeight;
						int ow = Width;
						int oh = Height;

						base.Orientation = value;

						style.HorizontalAlign = va;
						style.VerticalAlign = ha;
						
						ElementWidth = eh;
						ElementHeight = ew;
						Width = oh;
						Height = ow;
					}

					BuildHierarchy();

					ReapplyTheme();
				}
			}
		}

		/// <summary>
		/// The getter reads the plus button only, and the setter keeps both buttons in step.
		/// ButtonPressInterval below works the same way.
		/// </summary>
		internal int ButtonPressDelay
		{
			get { return _buttonPlus.Delay; }
			set
			{
				_buttonMinus.Delay = value;
				_buttonPlus.Delay = value;
			}
		}

		internal int ButtonPressInterval
		{
			get { return _buttonPlus.Interval; }
			set
			{
				_buttonMinus.Interval = value;
				_buttonPlus.Interval = value;
			}
		}

		/// <summary>
		/// Setting the same value does nothing and raises no event. A value outside
		/// Minimum..Maximum is first passed to the InputUtil constraint checks. After the value is
		/// stored, the element is marked dirty and ValueChanged is raised.
		/// </summary>
		internal int Value
		{
			get { return _value; }
			set
			{
				if ( _value != value )
				{
					if ( value < _minimum )
						InputUtil.ConstraintGE( value, _minimum, "InputTrackBar.Value" );
					if ( value > _maximum )
						InputUtil.ConstraintLE( value, _maximum, "InputTrackBar.Value" );

					_value = value;
					SetDirty();
					this.InputTrackBar.RaiseValueChanged();
				}
			}
		}

		/// <summary>
		/// Raising Minimum above Maximum pulls Maximum up with it. Both bounds are stored before
		/// Value is assigned, so the Value setter's range check sees the new bounds. Example: with
		/// 0..10 and a value of 3, setting Minimum to 12 gives 12..12 with a value of 12.
		/// </summary>
		internal int Minimum
		{
			get { return _minimum; }
			set
			{
				if ( _minimum != value )
				{
					_minimum = value;
					if ( _maximum < value )
						_maximum = value;
					if ( _value < value )
						Value = value;
					else
						SetDirty();
				}
			}
		}

		/// <summary>
		/// This mirrors Minimum. Lowering Maximum below Minimum pulls Minimum down, and a value
		/// above the new maximum is lowered through the Value setter.
		/// </summary>
		internal int Maximum
		{
			get { return _maximum; }
			set
			{
				if ( _maximum != value )
				{
					_maximum = value;
					if ( _minimum > value )
						_minimum = value;
					if ( _value > value )
						Value = value;
					else
						SetDirty();
				}
			}
		}

		/// <summary>
		/// Must be positive because the step and page helpers divide by it.
		/// </summary>
		internal int StepFrequency
		{
			get { return _stepFrequency; }
			set
			{
				if ( _stepFrequency != value )
				{
					if ( value <= 0 )
						InputUtil.ConstraintPositive( "InputTrackBar.StepFrequency");
					_stepFrequency = value;
				}
			}
		}

		/// <summary>
		/// Zero is accepted and turns tick drawing off in Render.
		/// </summary>
		internal int TickFrequency
		{
			get { return _tickFrequency; }
			set
			{
				if ( _tickFrequency != value )
				{
					if ( value < 0 )
						InputUtil.ConstraintGE( value, 0, "InputTrackBar.TickFrequency" );
					_tickFrequency = value;
					SetDirty();
				}
			}
		}

		/// <summary>
		/// Returns -1 while the dock sizes itself automatically. ElementHeight below does the same.
		/// </summary>
		internal override int ElementWidth
		{
			get { return _dock.AutoWidth ? -1 : _dock.Width; }
			set { _dock.Width = value; }
		}

		internal override int ElementHeight
		{
			get { return _dock.AutoHeight ? -1 : _dock.Height; }
			set { _dock.Height = value; }
		}

		internal override Element ContentElement
		{
			get { return _thumb; }
		}

		internal override Element ToolTippedElement
		{
			get { return _slider; }
		}

		#endregion PublicProperties

		#region InputElement

		/// <summary>
		/// Fills the dynamic styles by name and returns true only for the names it handles.
		/// </summary>
		protected override bool UpdateStyle( DynamicStyle ds, Element te )
		{
			XStyleSet xss = (XStyleSet)( ds.Owner );
			InputStyle style = xss.InputStyle;
			StyleColor sc;

			switch ( ds.Name )
			{
				case "TrackBarButton":
					if ( ! te.IsEnabled ) 
					{ 
						sc = StyleColor.TrackBarGlyphDisabled; 
					}
					else
					{
						if ( te.IsPressed ) 
							sc = StyleColor.TrackBarGlyphPressed;
						else
							if ( te.IsHot) 
								sc = StyleColor.TrackBarGlyphHot;
							else
								sc = StyleColor.TrackBarGlyph;
					}

					// Picks the minus or plus glyph by checking which button te is, colors it by
					// state, and mirrors it for right-to-left layout.
					ds.BackImage = style.GlyphSet.GetColored( (bool)( te == _buttonMinus ) ? StyleGlyph.MinusButton : StyleGlyph.PlusButton, style.ColorSet[sc], ds.RightToLeft );

					return true;

				case "TrackBarSliderHorizontal":
				{
					// The border trims the slider's background brush to a line one zoomed pixel
					// thick, centered across the track. Example: with h 9 and zv 1, equi is 4, so
					// the top and bottom borders are 4 each and a 1-pixel line is left.
					int h = _slider.Height, zv = xss.Zoom( 1 ), equi = ( h - zv ) >> 1;
					ds.Border = new Thickness( 0, equi, 0, h - equi - zv );

					if ( _slider.IsEnabled ) 
						sc = StyleColor.TrackBarSlider; 
					else 
						sc = StyleColor.TrackBarSliderDisabled; 
					ds.BackBrushProvider = style.ColorSet.GetBrushProvider(sc);
					return true;
				}

				case "TrackBarSliderVertical":
				{
					int w = _slider.Width, zv = xss.Zoom( 1 ), equi = ( w - zv ) >> 1;
					ds.Border = new Thickness( equi, 0, w - equi - zv, 0 );

					if ( _slider.IsEnabled ) 
						sc = StyleColor.TrackBarSlider; 
					else 
						sc = StyleColor.TrackBarSliderDisabled; 
					ds.BackBrushProvider = style.ColorSet.GetBrushProvider(sc);
					return true;
				}

				case "TrackBarThumb":
					// The disabled color follows the whole bar's IsEnabled, while the pressed and
					// hot colors follow te.
					if ( ! IsEnabled) 
					{
						sc = StyleColor.TrackBarGlyphDisabled; 
					}
					else
					{
						if ( te.IsPressed ) 
							sc = StyleColor.TrackBarGlyphPressed;
						else
							if ( te.IsHot) 
								sc = StyleColor.TrackBarGlyphHot;
							else
								sc = StyleColor.TrackBarGlyph;
					}
					ds.BackBrushProvider = style.ColorSet.GetBrushProvider(sc);
					return true;
			}

			return false;
		}

		/// <summary>
		/// Button sizes are the glyph sizes scaled by zoom and then inflated by the button style. A
		/// vertical bar swaps the thumb width and height constants so the thumb is rotated. The
		/// slider style is cloned because Render writes Padding into it.
		/// </summary>
		internal override void ApplyStyleSet( XStyleSet xss )
		{
			UpdateHW();
			InputStyle style = xss.InputStyle;
			CustomStyle customStyle = this.InputComponent.Style;

			// buttons
			_buttonMinus.Style = xss[XElementStyles.TrackBarButton];
			Size size = xss.ZoomSize( style.GlyphSet.GetSize( StyleGlyph.MinusButton ) );
			_buttonMinus.Size = _buttonMinus.Style.Inflate( size );
			
			_buttonPlus.Style = xss[XElementStyles.TrackBarButton];
			size = xss.ZoomSize( style.GlyphSet.GetSize( StyleGlyph.PlusButton ) );
			_buttonPlus.Size = _buttonPlus.Style.Inflate( size );

			// main styles
			Size thumbSize;
			if ( this.Orientation == Orientation.Horizontal)
			{
				Style = customStyle.GetElementStyle( this, xss[ XElementStyles.TrackBarHorizontal ] );
				_dock.Style =  xss[ XElementStyles.TrackBarDockHorizontal ] ;
				_slider.Style =  xss[ XElementStyles.TrackBarSliderHorizontal ].Clone() ;
				_slider.SetFlags( ElementFlags.HorizontalLayout, true );	// faster layout
				thumbSize = xss.ZoomSize( style.ConstSet[StyleConst.TrackBarThumbWidth], style.ConstSet[StyleConst.TrackBarThumbHeight] );
			}
			else
			{
				Style = customStyle.GetElementStyle( this, xss[ XElementStyles.TrackBarVertical ] );
				_dock.Style =  xss[ XElementStyles.TrackBarDockVertical ] ;
				_slider.Style =  xss[ XElementStyles.TrackBarSliderVertical ].Clone() ;
				_slider.SetFlags( ElementFlags.VerticalLayout, true );		// faster layout
				thumbSize = xss.ZoomSize( style.ConstSet[StyleConst.TrackBarThumbHeight], style.ConstSet[StyleConst.TrackBarThumbWidth] );
			}

			// Thumb ( themed )
			_thumb.Style = xss[ XElementStyles.TrackBarThumb ];
			_thumb.Size = thumbSize;
		}

		/// <summary>
		/// Both buttons take the size of the zoomed minus-button image. The slider's thickness
		/// comes from its background image, the thumb's size from its own image, and padding is
		/// updated last.
		/// </summary>
		internal override void ApplyTheme( InputTheme.StyleSet tss )
		{
			UpdateHW();
			CustomStyle customStyle = this.InputComponent.Style; 
			C1InputPanel inputPanel = tss.InputPanel;

			// buttons
			Style st = tss[ TrackBarStyles.MinusButton ];
			_buttonMinus.Style = st;
			Size szBtn = st.Inflate( tss.ZoomSize( _buttonMinus.Style.BackImage.Size ));
			_buttonMinus.Size = szBtn;
			
			st = tss[ TrackBarStyles.PlusButton ];
			_buttonPlus.Style = st;
			_buttonPlus.Size = szBtn;

			// main styles
			if ( this.Orientation == Orientation.Horizontal)
			{
				Style = customStyle.CustomizeStyle( tss[ TrackBarStyles.HorizontalBar ] );
				_dock.Style = tss[ TrackBarStyles.HorizontalDockPanel ];
				_slider.Style = tss[ TrackBarStyles.HorizontalSlider ].Clone();
				_slider.Height = tss.Zoom( _slider.Style.BackImage.Height );
				_thumb.Style = tss[ TrackBarStyles.HorizontalThumb ];
			}
			else
			{
				Style = customStyle.CustomizeStyle( tss[ TrackBarStyles.VerticalBar ] );
				_dock.Style = tss[ TrackBarStyles.VerticalDockPanel ];
				_slider.Style = tss[ TrackBarStyles.VerticalSlider ].Clone() ;
				_slider.Width = tss.Zoom( _slider.Style.BackImage.Width );
				_thumb.Style = tss[ TrackBarStyles.VerticalThumb ];
			}

			// Thumb ( themed )
			_thumb.Size = tss.ZoomSize( _thumb.Style.BackImage.Size );

			// Layout Padding
			UpdatePadding( );
		}			

		#endregion InputElement

		#region Rendering

		/// <summary>
		/// Converts Value into a padding offset for the thumb. Example (horizontal): dock width
		/// 200, no margins, buttons 20 wide each and a thumb 10 wide give mul 150. With range 0..10
		/// and a value of 4, pos is 4*150/10 = 60. On a vertical bar the offset counts from
		/// Maximum, so Maximum is at the top. When the padding changes, the whole tree is laid out
		/// again from the root before drawing, so the thumb appears at its new place in this same
		/// pass.
		/// </summary>
		public override void Render( Graphics g, Rectangle r )
		{
			C1InputPanel inputPanel = InputComponent.InputPanel;

			if ( inputPanel == null )
				return;

			// update slider padding
			double range = _maximum - _minimum;
			double mul;
			Thickness padding;
			if ( Orientation == Orientation.Horizontal)
			{
				int w = _thumb.Width;
				mul = _dock.Width - _dock.Style.Margins.Width - _buttonMinus.Width - _buttonPlus.Width - w;
				int pos = (int)( ( _value - _minimum ) * mul / range );
				padding = new Thickness(pos, 0, 0, 0);
			}
			else
			{
				int h = _thumb.Height;
				mul = _dock.Height - _dock.Style.Margins.Height - _buttonMinus.Height - _buttonPlus.Height - h;
				int pos = (int)( ( _maximum - _value ) * mul / range );
				padding = new Thickness(0, pos, 0, 0);
			}

			if ( _slider.Style != null && _slider.Style.Padding != padding )
			{
				_slider.Style.Padding = padding;
				SetDirty();
				Element root = this;
				while (root.Parent != null)
					root = root.Parent;
				root.Layout (g);
			}
			
			base.Render(g, r);

			// ticks
			if ( _tickFrequency <= 0 || _tickFrequency >= range )
				return;

			// - layout
			bool isRTL = Rtl;
			Rectangle sliderBounds = inputPanel.GetBounds( _slider );
			Rectangle thumbBounds = inputPanel.GetBounds( _thumb );

			double	v = 0;
			
			// - horizontal and Vertical layout of tick mark
			if ( Orientation == Orientation.Horizontal )
			{
				// Ticks use the same track as UpdateValue, inset by half a thumb at each end, so a
				// tick lines up with the thumb center at that value. th is the thumb's vertical
				// middle line, used for the overlap test.
				int hsp = thumbBounds.Width / 2;

				int th = thumbBounds.Height / 2 + thumbBounds.Y;

				// - step size
				mul = (double)( sliderBounds.Width - hsp - hsp );
				mul /= range;

				if ( CustomStyle )
				{
					InputStyle style = this.InputStyle;
					int tw = inputPanel.Zoom( style.ConstSet[StyleConst.TrackBarTickWidth] );
					int th2 = inputPanel.Zoom( style.ConstSet[StyleConst.TrackBarTickHeight] );
					int ty = ( sliderBounds.Height - th2 ) / 2 + sliderBounds.Y;

					// Ticks are drawn only if their pixel spacing exceeds the tick width, so they
					// never touch. The loop walks v = 0, f, 2f and so on while v <= range. For
					// example, a range of 10 with a frequency of 5 draws ticks at 0, 5 and 10.
					if  ( (int)(_tickFrequency * mul) > tw )
						while ( (int)(range - v) >= 0 )
						{
							int tsp = hsp + (int)( mul * v );
							// In right-to-left layout the position is measured from the right
							// edge. The tick is then centered on that point by subtracting half
							// its width.
							tsp = isRTL ? sliderBounds.Right - tsp : sliderBounds.X + tsp;
							tsp -= tw >> 1;

							// do not show ticks over the thumb
							if ( !( thumbBounds.Contains( tsp, th ) || thumbBounds.Contains( tsp + tw - 1, th ) ) )
							{
								// draw tick
								StyleColor sc = _slider.IsEnabled ? StyleColor.TrackBarTick : StyleColor.TrackBarTickDisabled;
								g.FillRectangle( style.ColorSet.GetBrush( sc ), tsp, ty, tw, th2);
							}

							v += _tickFrequency;
						}
				}
				else
				{
					Image tick = inputPanel.ThemeStyleSet.Theme.SliderHorizontalTick;
					int tw = inputPanel.Zoom( tick.Width );
					int th2 = inputPanel.Zoom( tick.Height );
					int ty = ( sliderBounds.Height - th2 ) / 2 + sliderBounds.Y;

					if  ( (int)(_tickFrequency * mul) > tw )
						while ( (int)(range - v) >= 0 )
						{
							int tsp = hsp + (int)( mul * v );
							tsp = isRTL ? sliderBounds.Right - tsp : sliderBounds.X + tsp;
							tsp -= tw >> 1;

							// do not show ticks over the thumb
							if ( !( thumbBounds.Contains( tsp, th ) || thumbBounds.Contains( tsp + tw - 1, th ) ) )
							{
								// draw tick
								g.DrawImage( tick, tsp, ty, tw, th2);
							}

							v += _tickFrequency;
						}
				}
			}
			else
			{
				// tsp is the thumb's horizontal center, fixed for every tick, and ticks are spaced
				// downward from the top of the track.
				int hsp = thumbBounds.Height / 2;

				int tsp = thumbBounds.Width / 2 + thumbBounds.X;

				// - step size
				mul = (double)( sliderBounds.Height - hsp - hsp );
				mul /= range;

				if ( CustomStyle )
				{
					InputStyle style = this.InputStyle;
					int th = inputPanel.Zoom( style.ConstSet[StyleConst.TrackBarTickHeight] );
					int tw = inputPanel.Zoom( style.ConstSet[StyleConst.TrackBarTickWidth] );
					// The tick constants are swapped here: th becomes the drawn width and tw the
					// drawn height, so a vertical bar gets rotated ticks centered across the
					// slider.
					int tw2 = ( sliderBounds.Width - th ) / 2 + sliderBounds.X;

					if  ( (int)(_tickFrequency * mul) > tw )
						while ( (int)(range - v) >= 0 )
						{
							int thsp = hsp + (int)( mul * v );
							thsp = sliderBounds.Y + thsp;
							thsp -= tw >> 1;

							// do not show ticks over the thumb
							if ( !( thumbBounds.Contains( tsp, thsp ) || thumbBounds.Contains( tsp, thsp + tw - 1 ) ) )
							{
								// draw tick
								StyleColor sc = _slider.IsEnabled ? StyleColor.TrackBarTick : StyleColor.TrackBarTickDisabled;
								g.FillRectangle( style.ColorSet.GetBrush( sc ), tw2, thsp, th, tw);
							}

							v += _tickFrequency;
						}
				}
				else
				{
					Image tick = inputPanel.ThemeStyleSet.Theme.SliderVerticalTick;
					int th = inputPanel.Zoom( tick.Width );
					int tw = inputPanel.Zoom( tick.Height );
					int tw2 = ( sliderBounds.Width - th ) / 2 + sliderBounds.X;

					if  ( (int)(_tickFrequency * mul) > tw )
						while ( (int)(range - v) >= 0 )
						{
							// This computes the same position as the custom branch, in one
							// expression. The overlap test checks only the tick's top edge.
							int thsp = sliderBounds.Y + hsp + (int)( v * mul ) - ( tw >> 1 );

							// do not show ticks over the thumb
							if ( !( thumbBounds.Contains( tsp, thsp ) ) )
							{
								// draw tick
								g.DrawImage( tick, tw2, thsp, th, tw);
							}

							v += _tickFrequency;
						}
				}
			}
		}

		/// <summary>
		/// Draws the focus frame 2 pixels outside the dock, in text and background colors taken
		/// from the custom style or the theme. OnLostFocus invalidates the same rectangle.
		/// </summary>
		internal override void DrawFocusRectangle( Graphics g, C1InputPanel panel )
		{
			Color fc, bc;
			if ( panel.CustomStyle )
			{
				InputStyle style = panel.InputStyle;
				fc = style.ColorSet[StyleColor.Text];		
				bc = style.BrushSet.GetBrushProvider( StyleBrush.Panel ).GetBrushColor();
			}
			else
			{
				InputTheme.StyleSet tss = panel.ThemeStyleSet;
				fc = tss[CoreStyles.OuterText].ForeColor;
				bc = tss[CoreStyles.InputPanel].BackColor;
			}

			Rectangle r = panel.GetBounds( _dock );
			r.Inflate( 2, 2);
			ControlPaint.DrawFocusRectangle( g, r, fc, bc ); 
 		}

		#endregion Rendering

		#region Handles

		/// <summary>
		/// Claims the arrow, Home, End, Page Up and Page Down keys so they reach OnKeyDown instead
		/// of moving focus.
		/// </summary>
		public override bool IsInputKey ( Keys keyData )
		{
			switch (keyData)
			{
				case Keys.Left:
				case Keys.Right:
				case Keys.Up:
				case Keys.Down:
				case Keys.Home:
				case Keys.End:
				case Keys.Prior:
				case Keys.Next:
					return true;
			}

			return  base.IsInputKey ( keyData );
		}

		/// <summary>
		/// The thumb looks hot for as long as the bar has focus. GotFocus is not raised while the
		/// host panel has a focus change pending.
		/// </summary>
		public override void OnGotFocus( EventArgs e )
		{
			_thumb.IsHot = true;
			base.OnGotFocus (e);

			// focus events come first, pending focus is ok
			C1InputPanel panel = HostControl as C1InputPanel;
			if ( panel == null || ! panel.PendingFocus )
				InputComponent.RaiseGotFocus ();
		}

		/// <summary>
		/// Invalidates the dock area inflated by 2 pixels, which is the area DrawFocusRectangle
		/// painted, so the focus frame is erased.
		/// </summary>
		public override void OnLostFocus( EventArgs e )
		{
			_thumb.IsHot = false;
			C1InputPanel panel = this.InputComponent.InputPanel;
			if ( panel != null )
			{
				// invalidate focus rect
				Rectangle bounds = panel.GetBounds( _dock );
				bounds.Inflate( 2, 2);
				((Control)panel).Invalidate( bounds );
			}
			InputComponent.RaiseLostFocus ();
		}

		/// <summary>
		/// User handlers run first, and setting Handled skips the built-in keys. KeyData includes
		/// modifiers, so combinations such as Shift+Left match no case. Up raises the value, which
		/// fits a vertical bar with Maximum at the top.
		/// </summary>
		public override void OnKeyDown( KeyEventArgs e )
		{
			// raise the event before style processing
			InputComponent.RaiseKeyDown (e);

			if ( e.Handled )
				return;

			switch (e.KeyData)
			{
				case Keys.Left:
				case Keys.Down:
					StepDown ();
					e.Handled = true;
					break;
				case Keys.Right:
				case Keys.Up:
					StepUp ();
					e.Handled = true;
					break;
				case Keys.Next:
					PageDown ();
					e.Handled = true;
					break;
				case Keys.Prior:
					PageUp ();
					e.Handled = true;
					break;
				case Keys.Home:
					MoveHome ();
					e.Handled = true;
					break;
				case Keys.End:
					MoveEnd ();
					e.Handled = true;
					break;
			}
		}

		public override void OnKeyUp( KeyEventArgs e )
		{
			// raise the event before style processing
			InputComponent.RaiseKeyUp (e);
		}

		public override void OnKeyPress( KeyPressEventArgs e )
		{
			// raise the event before style processing
			InputComponent.RaiseKeyPress (e);
		}

		/// <summary>
		/// A negative delta lowers the value and a positive delta raises it. Paging happens only
		/// when Control is the sole modifier, and a zero delta returns false. The result reports
		/// whether the wheel was handled.
		/// </summary>
		internal override bool HandleMouseWheel ( MouseEventArgs e )
		{
			if ( e.Delta < 0 )
				if ( Control.ModifierKeys == Keys.Control )
					return PageDown ();
				else
					return StepDown();
			else if ( e.Delta > 0 )
				if ( Control.ModifierKeys == Keys.Control )
					return PageUp();
				else
					return StepUp();	// up

			return false;
		}

		#endregion Handles

		#region Misc

		internal InputTrackBar InputTrackBar
		{
			get { return (InputTrackBar)(this.InputComponent); }
		}

		/// <summary>
		/// Clears and refills the dock. A vertical bar puts plus at the top and minus at the
		/// bottom, matching Maximum at the top.
		/// </summary>
		private void BuildHierarchy()
		{
			_dock.Children.Clear();

			if ( this.Orientation == Orientation.Horizontal)
			{
				_dock.AddChild( _buttonMinus, DockStyle.Left );
				_dock.AddChild( _buttonPlus, DockStyle.Right );
				_dock.AddChild( _slider, DockStyle.Fill );
			}
			else
			{
				_dock.AddChild( _buttonMinus, DockStyle.Bottom );
				_dock.AddChild( _buttonPlus, DockStyle.Top );
				_dock.AddChild( _slider, DockStyle.Fill );
			}
		}

		/// <summary>
		/// A click steps only when the bar is not a tab stop or focus could be taken.
		/// OnMinusButtonClick below follows the same rule.
		/// </summary>
		private void OnPlusButtonClick( object sender, EventArgs e )
		{
			if ( ( ! ( TabStop ) ) || FocusIfAvailable( false ) )
				StepUp();
		}

		private void OnMinusButtonClick( object sender, EventArgs e )
		{
			if ( ( ! ( TabStop) ) || FocusIfAvailable( false ) )
				StepDown();
		}

		/// <summary>
		/// Moves up to the next grid point, where the grid is Minimum plus multiples of
		/// StepFrequency, clamped to Maximum. Example: with Minimum 0 and step 3, a value of 4
		/// gives (1+1)*3 = 6, and 6 gives 9. Returns true whenever the bar is not read-only, even
		/// if the value did not change.
		/// </summary>
		private bool StepUp()
		{
			bool handled = false;
			// increase value
			if ( ! ReadOnly )
			{
				int v = ( ( Value - _minimum ) / _stepFrequency + 1 ) * _stepFrequency + _minimum;
				if ( v > _maximum )
					v = _maximum;
				if ( Value != v ) 
				{
					Value = v;
					this.InputTrackBar.RaiseScroll();
				}
				handled = true;
			}
			return handled;
		}

		/// <summary>
		/// Moves down to the grid point below the value. Example: with step 3, a value of 4 gives v
		/// 1, and since 3 is not 4 the result is 3. A value of 6 gives 2, which is on the grid, so
		/// v drops to 1 and the result is 3. At Minimum the result would fall below it, so nothing
		/// changes; there is no clamping.
		/// </summary>
		private bool StepDown()
		{
			bool handled = false;

			// decrease value
			if ( ! ReadOnly )
			{
				int v = ( ( Value - _minimum ) / _stepFrequency );
				if ( v * _stepFrequency + _minimum == Value )
					v -= 1;
				v = v * _stepFrequency + _minimum;
				if ( v >= _minimum && Value != v)
				{
					Value = v;
					this.InputTrackBar.RaiseScroll();
				}
				handled = true;
			}

			return handled;
		}

		/// <summary>
		/// Moves five grid steps past the grid point at or below the value, clamped to Maximum.
		/// Example: with step 3, a value of 4 becomes (1+5)*3 = 15.
		/// </summary>
		private bool PageUp()
		{
			bool handled = false;
			// increase value
			if ( ! ReadOnly )
			{
				int v = ( ( Value - _minimum ) / _stepFrequency + 5 ) * _stepFrequency + _minimum;
				if ( v > _maximum )
					v = _maximum;
				if ( Value != v ) 
				{
					Value = v;
					this.InputTrackBar.RaiseScroll();
				}
				handled = true;
			}
			return handled;
		}

		/// <summary>
		/// Moves five grid points down, counting the first grid point below the value, and clamps
		/// to Minimum. Example: with step 3, a value of 20 gives v 6; 18 is not 20, so v becomes
		/// 6-4 = 2, and the result is 6.
		/// </summary>
		private bool PageDown()
		{
			bool handled = false;

			// decrease value
			if ( ! ReadOnly )
			{
				int v = ( ( Value - _minimum ) / _stepFrequency );
				if ( v * _stepFrequency + _minimum == Value )
					v -= 1;
				v -= 4;
				v = v * _stepFrequency + _minimum;
				if ( v < _minimum )
					v = _minimum;
				if ( Value != v)
				{
					Value = v;
					this.InputTrackBar.RaiseScroll();
				}
				handled = true;
			}
			return handled;
		}

		/// <summary>
		/// Jumps to Minimum and raises Scroll only if the value moved. MoveEnd does the same for
		/// Maximum.
		/// </summary>
		private void MoveHome()
		{
			// decrease value
			if ( ! ReadOnly && Value != Minimum )
			{
				Value = Minimum;
				this.InputTrackBar.RaiseScroll();
			}
		}

		private void MoveEnd()
		{
			// increase value
			if ( ! ReadOnly && Value != Maximum ) 
			{
				Value = Maximum;
				this.InputTrackBar.RaiseScroll();
			}
		}

		#endregion Misc

		#region Fields

		private C1.Framework.DockPanel _dock;
		private InputRepeatButtonElement _buttonMinus;
		private InputRepeatButtonElement _buttonPlus;
		private SliderPanel _slider;
		private ThumbButtonElement _thumb;
		private int _value;
		private int _minimum;
		/// <summary>
		/// The defaults give a range of 0..10 with single steps and ticks at 0, 5 and 10.
		/// </summary>
		private int _maximum = 10;
		private int _stepFrequency = 1;
		private int _tickFrequency = 5;
		
		#endregion Fields
	}
}
