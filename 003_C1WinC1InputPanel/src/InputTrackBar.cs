using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Xml;
using C1.Win.C1InputPanel.Localization;
using System.Globalization; 

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// A value picker component with a slider.
	/// </summary>
	[DefaultEvent ( "ValueChanged" )]
	public class InputTrackBar : InputComponent
	{
		#region Constructors and initialization code

		/// <summary>
		/// Initializes a new instance of the <see cref="InputTrackBar"/> class.
		/// </summary>
		public InputTrackBar ()
		{
		}

		internal override void CreateElement ()
		{
			XInputElement = new XInputTrackBar ( this );
			((C1.Framework.Element)XInputElement).Height = DefaultHeight;
			((C1.Framework.Element)XInputElement).Width = DefaultWidth;
		}

		#endregion

		#region Load and Save

		internal override void Load ( XmlNode node )
		{
			LoadCommonProperties ( node, ExcludedProperties.Text | ExcludedProperties.Font );

			string s = InputUtil.Read ( node, "orientation", string.Empty );
			if ( s.Length > 0 )
				Orientation = (Orientation) Enum.Parse ( typeof ( Orientation ), s );
			else
				Orientation = Orientation.Horizontal;

			Minimum = InputUtil.Read ( node, "minimum", 0 );
			Maximum = InputUtil.Read ( node, "maximum", 10 );
			Value = InputUtil.Read ( node, "value", 0 );

			ButtonPressDelay = InputUtil.Read ( node, "buttonPressDelay", 500 );
			ButtonPressInterval = InputUtil.Read ( node, "buttonPressInterval", 150 );
			StepFrequency = InputUtil.Read ( node, "stepFrequency", 1 );
			TickFrequency = InputUtil.Read ( node, "tickFrequency", 5 );
		}

		internal override void Save ( XmlWriter writer )
		{
			writer.WriteStartElement ( "trackBar" );
			SaveCommonProperties ( writer, ExcludedProperties.Text | ExcludedProperties.Font );

			if ( Orientation != Orientation.Horizontal )
				writer.WriteAttributeString ( "orientation", Orientation.ToString () );
			InputUtil.Write ( writer, "minimum", Minimum, 0 );
			InputUtil.Write ( writer, "maximum", Maximum, 10 );
			InputUtil.Write ( writer, "value", Value, 0 );
			InputUtil.Write ( writer, "buttonPressDelay", ButtonPressDelay, 500 );
			InputUtil.Write ( writer, "buttonPressInterval", ButtonPressInterval, 150 );
			InputUtil.Write ( writer, "stepFrequency", StepFrequency, 1 );
			InputUtil.Write ( writer, "tickFrequency", TickFrequency, 5 );

			writer.WriteEndElement ();
		}

		#endregion

		#region Size overrides

		/// <summary>
		/// Gets or sets the height of the element in pixels.
		/// </summary>
		/// <value>The height.</value>
		/// <remarks>
		/// Note that for <b>InputTrackBar</b> this property is useful only for vertical track bars.
		/// </remarks>
		[Localizable ( false )]
		public override int Height
		{
			get
			{
				return base.Height;
			}
			set
			{
				base.Height = value;
			}
		}

		/// <summary>
		/// Gets or sets the width of the element in pixels.
		/// </summary>
		/// <value>The width.</value>
		/// <remarks>
		/// Note that for <b>InputTrackBar</b> this property is useful only for horizontal track bars.
		/// </remarks>
		[Localizable ( false )]
		public override int Width
		{
			get
			{
				return base.Width;
			}
			set
			{
				base.Width = value;
			}
		}

		#endregion

		#region Public TrackBar properties

		/// <summary>
		/// Gets or sets a value indicating the horizontal or vertical orientation of the <b>InputTrackBar</b>.
		/// </summary>
		/// <value>One of the <see cref="Orientation"/> values. The default value is <b>Horizontal</b>.</value>
		[C1Category("Appearance")]
		[C1Description("InputTrackBar.Orientation", "Specifies a value indicating the horizontal or vertical orientation of the InputTrackBar.")]
		[DefaultValue(Orientation.Horizontal)]
#if !MODERNUI
        [RefreshProperties(RefreshProperties.Repaint)]
#endif
		public Orientation Orientation
		{
			get { return XInputTrackBar.BarOrientation; }
			set { XInputTrackBar.BarOrientation = value; }
		}
		
		/// <summary>
		/// Gets or sets the current value of the <see cref="InputTrackBar"/>.
		/// </summary>
		/// <remarks>Note that the actual set value is restricted to the specified <see cref="Minimum"/> and <see cref="Maximum"/>.</remarks>
		/// <value>An int containing the thumb position of the <see cref="InputTrackBar"/>. The default value is 0.</value>
		[C1Category("Behavior")]
		[C1Description("InputTrackBar.Value", "The current value of the InputTrackBar.")]
		[DefaultValue(0)]
		[Bindable(true)]
		public int Value
		{
			get { return XInputTrackBar.Value; }
			set { XInputTrackBar.Value = value; }
		}

		/// <summary>
		/// Gets or sets the minimum value of the <b>InputTrackBar</b> range.
		/// </summary>
		/// <value>An integer value specifying the minimum value of the track bar. The default value is 0.</value>
		[C1Category("Behavior")]
		[C1Description("InputTrackBar.Minimum", "The minimum value of the track bar range.")]
		[DefaultValue(0)]
#if !MODERNUI
        [RefreshProperties(RefreshProperties.Repaint)]
#endif
		public int Minimum
		{
			get { return XInputTrackBar.Minimum; }
			set { XInputTrackBar.Minimum = value; }
		}

		/// <summary>
		/// Gets or sets the maximum value of the <b>InputTrackBar</b> range.
		/// </summary>
		/// <value>An integer value specifying the maximum value of the track bar. The default value is 10.</value>
		[C1Category("Behavior")]
		[C1Description("InputTrackBar.Maximum", "The maximum value of the track bar range.")]
		[DefaultValue(10)]
#if !MODERNUI
        [RefreshProperties(RefreshProperties.Repaint)]
#endif
		public int Maximum
		{
			get { return XInputTrackBar.Maximum; }
			set { XInputTrackBar.Maximum = value; }
		}

		/// <summary>
		/// Gets or sets the delta between thumb positions on the <b>InputTrackBar</b>. This is the distance the thumb
		/// will travel for a keyboard action.
		/// </summary>
		/// <value>The step frequency. The default value is 1.</value>
		[C1Category ( "Behavior" )]
		[C1Description ( "InputTrackBar.StepFrequency", "Specifies the delta between thumb positions on the InputTrackBar." )]
		[DefaultValue ( 1 )]
		public int StepFrequency
		{
			get { return XInputTrackBar.StepFrequency; }
			set { XInputTrackBar.StepFrequency = value; }
		}

		/// <summary>
		/// Gets or sets the delta between ticks drawn on the <b>InputTrackBar</b>.
		/// </summary>
		/// <value>The tick frequency. The default value is 5.</value>
		[C1Category ( "Appearance" )]
		[C1Description ( "InputTrackBar.TickFrequency", "Specifies the delta between ticks drawn on the InputTrackBar." )]
		[DefaultValue ( 5 )]
		public int TickFrequency
		{
			get { return XInputTrackBar.TickFrequency; }
			set { XInputTrackBar.TickFrequency = value; }
		}

		/// <summary>
		/// Gets or sets the interval before the '+' and '-' buttons start firing click events, in milliseconds.
		/// </summary>
		/// <value>The button press delay. The default value is 500.</value>
		[C1Category ( "Behavior" )]
		[C1Description ( "InputTrackBar.ButtonPressDelay", "The interval before the '+' and '-' buttons start firing click events, in milliseconds." )]
		[DefaultValue ( 500 )]
		public int ButtonPressDelay
		{
			get { return XInputTrackBar.ButtonPressDelay; }
			set { XInputTrackBar.ButtonPressDelay = value; }
		}

		/// <summary>
		/// Gets or sets the interval between clicks when the '+' or '-' buttons are kept pressed,
		/// in milliseconds.
		/// </summary>
		/// <value>The button press interval. The default value is 150.</value>
		[C1Category ( "Behavior" )]
		[C1Description ( "InputTrackBar.ButtonPressInterval", "The interval between clicks when the '+' or '-' buttons are kept pressed, in milliseconds." )]
		[DefaultValue ( 150 )]
		public int ButtonPressInterval
		{
			get { return XInputTrackBar.ButtonPressInterval; }
			set { XInputTrackBar.ButtonPressInterval = value; }
		}

		#endregion

		#region Unavailable properties

		#region Data binding

		/// <summary>
		/// See <see cref="Element.BoundValue"/>.
		/// </summary>
		public override object BoundValue
		{
			get
			{
				return Value;
			}
			set
			{
				if ( value == null )
					value = DBNull.Value;
				
				if( value is int )
					Value = (int)value; 
				else
				{
					if ( !(value is DBNull) )
					{
						if( value is System.IConvertible )
							Value = ((System.IConvertible)value).ToInt32( System.Globalization.CultureInfo.CurrentCulture );
					}
				}
			}
		}

		#endregion

		#region Text

		/// <summary>
		/// This member is not meaningful for this control.
		/// </summary>
		[Browsable ( false )]
		[Bindable ( false )]
		[Localizable ( false )]
		[EditorBrowsable ( EditorBrowsableState.Never )]
		[DesignerSerializationVisibility ( DesignerSerializationVisibility.Hidden )]
		public override string Text
		{
			get
			{
				return base.Text;
			}
			set
			{
			}
		}

		#endregion

		#region Font

		/// <summary>
		/// This member is not meaningful for this component.
		/// </summary>
		[EditorBrowsable ( EditorBrowsableState.Never )]
		[DesignerSerializationVisibility ( DesignerSerializationVisibility.Hidden )]
		[Browsable ( false )]
		[Localizable ( false )]
		public new System.Drawing.Font Font
		{
			get
			{
				return base.Font;
			}
			set
			{
			}
		}
		
		/// <summary>
		/// This member is not meaningful for this component.
		/// </summary>
		[DesignerSerializationVisibility ( DesignerSerializationVisibility.Hidden )]
		[EditorBrowsable ( EditorBrowsableState.Never )]
		[Browsable ( false )]
		[Localizable ( false )]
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

		#region ForeColor

		/// <summary>
		/// This member is not meaningful for this component.
		/// </summary>
		[DesignerSerializationVisibility ( DesignerSerializationVisibility.Hidden )]
		[EditorBrowsable ( EditorBrowsableState.Never )]
		[Browsable ( false )]
		public new System.Drawing.Color ForeColor
		{
			get
			{
				return base.ForeColor;
			}
			set
			{
			}
		}
		
		#endregion
		#endregion

		#region Events

		/// <summary>
		/// Fires when the <see cref="Value"/> property changes.
		/// </summary>
		[C1Category("Action")]
		[C1Description("InputTrackBar.ValueChanged", "Fires when the Value property changes.")]
		public event EventHandler ValueChanged;

		/// <summary>
		/// Raises the <see cref="ValueChanged"/> event.
		/// </summary>
		/// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
		protected virtual void OnValueChanged(EventArgs e)
		{
			if (ValueChanged != null)
				ValueChanged(this, e);
		}

		internal void RaiseValueChanged ()
		{
			if ( IsDisposed ) return;

			OnValueChanged ( EventArgs.Empty );
			RaiseBoundValueChanged(EventArgs.Empty);
		}

		/// <summary>
		/// Fires when either a mouse or keyboard action moves the thumb.
		/// </summary>
		[C1Category("Behavior")]
		[C1Description("InputTrackBar.Scroll", "Fires when either a mouse or keyboard action moves the thumb.")]
		public event EventHandler Scroll;

		/// <summary>
		/// Raises the <see cref="Scroll"/> event.
		/// </summary>
		/// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
		protected virtual void OnScroll(EventArgs e)
		{
			if (Scroll != null)
				Scroll(this, e);
		}

		internal void RaiseScroll ()
		{
			if ( IsDisposed ) return;
			OnScroll ( EventArgs.Empty );
		}

		/// <summary>
		/// This event is not meaningful for this component.
		/// </summary>
		[Browsable ( false )]
		[EditorBrowsable ( EditorBrowsableState.Never )]
		public new event EventHandler DoubleClick;

		/// <summary>
		/// This event is not meaningful for this component.
		/// </summary>
		[Browsable ( false )]
		[EditorBrowsable ( EditorBrowsableState.Never )]
		public new event EventHandler TextChanged;

		/// <summary>
		/// This event is not meaningful for this component. 
		/// </summary>
		[Browsable ( false )]
		[EditorBrowsable ( EditorBrowsableState.Never )]
		public event EventHandler ChangeCommitted;

		/// <summary>
		/// This event is not meaningful for this component.
		/// </summary>
		[Browsable ( false )]
		[EditorBrowsable ( EditorBrowsableState.Never )]
		public event EventHandler ChangeCanceled;	

		#endregion

		#region Layout overrides

		internal override NewItemType GetItemType ()
		{
			return NewItemType.InputTrackBar;
		}

		protected override void ResetHeight ()
		{
			if ( Orientation == Orientation.Horizontal )
				base.ResetHeight ();
		}

		protected override void ResetWidth ()
		{
			if ( Orientation == Orientation.Horizontal )
				base.ResetWidth ();
		}

		protected override int DefaultHeight
		{
			get
			{
				return 22;
			}
		}

		protected override int DefaultWidth
		{
			get
			{
				return 120;
			}
		}

		protected override InputContentAlignment NotSetHorizontalAlign
		{
			get
			{
				return Orientation == Orientation.Horizontal ? InputContentAlignment.Spread : InputContentAlignment.Center;
			}
		}

		protected override InputContentAlignment NotSetVerticalAlign
		{
			get
			{
				return Orientation == Orientation.Vertical ? InputContentAlignment.Spread : InputContentAlignment.Center;
			}
		}

		protected override System.Windows.Forms.Padding DefaultPadding
		{
			get { return new System.Windows.Forms.Padding ( 2 ); }
		}

		#endregion

		#region Misc

		internal override bool SupportDoubleClick { get { return false; } }

		/// <summary>
		/// Gets the underlying element.
		/// </summary>
		internal XInputTrackBar XInputTrackBar { get { return (XInputTrackBar)XInputElement; } }

		#endregion
    }
}
