using System;
using System.Xml;
using System.Drawing;
using System.ComponentModel;
using C1.Win.C1SuperTooltip;
using C1.Win.C1InputPanel.Localization;

namespace C1.Win.C1InputPanel {

	/// <summary>
	/// Represents the settings of the extended tooltips that may be shown when the mouse pointer hovers over a control.
	/// </summary>
	[TypeConverter(typeof(Design.GenericExpandableConverter))]
	public class ToolTipSettings
	{
		/// <summary>
		/// The wrapped tooltip holds every live value; this class keeps only the defaults and the
		/// flags that say whether a value was set explicitly.
		/// </summary>
		C1SuperTooltipBase _toolTip;
		Font _defaultFont;
		ToolTipGradient _defaultGradient = ToolTipGradient.Blue;
		Color _defaultBorderColor = Color.Gray;
		Color _defaultForeColor = SystemColors.InfoText;
		Color _defaultBackColor = SystemColors.Info;
		bool _defaultBorder = true;
		bool _defaultShadow = true;
		bool _defaultRoundedCorners = true;
		bool _defaultUseFading = true;

		/// <summary>
		/// These flags track whether a value was set explicitly, even when it equals the default.
		/// That lets a default change at runtime reach only the properties left at their default.
		/// </summary>
		bool _backgroundGradientSet = false;
		bool _shadowSet = false;
		bool _borderSet = false;
		bool _roundedCornersSet = false;
		bool _useFadeSet = false;

		/// <summary>
		/// The delays set here match the defaults that Load and Save use, so a freshly built
		/// instance writes no delay attributes.
		/// </summary>
		internal ToolTipSettings(C1SuperTooltipBase toolTip, Font defaultFont)
		{
			_toolTip = toolTip;
			_toolTip.AutomaticDelay = 500;
			_toolTip.AutoPopDelay = 5000;
			_toolTip.BorderColor = _defaultBorderColor;
			_toolTip.BackgroundGradient = _defaultGradient;
			_toolTip.Font = _defaultFont = defaultFont;
		}

		/// <summary>
		/// Every attribute that is absent from the node is reset to its default, so loading fully
		/// replaces the current state rather than merging into it.
		/// </summary>
		internal void Load(XmlNode node)
		{
			Active = InputUtil.Read(node, "active", true);
			// AutomaticDelay must be applied before AutoPopDelay, because its setter resets
			// AutoPopDelay to 5000. It must also come before the initial and reshow delays, whose
			// defaults are derived from it.
			AutomaticDelay = InputUtil.Read(node, "automaticDelay", 500);
			AutoPopDelay = InputUtil.Read(node, "autoPopDelay", 5000);
			ShowAlways = InputUtil.Read(node, "showAlways", false);

			// An empty string means the attribute is absent, so the delay is derived from
			// AutomaticDelay. A non-numeric value makes int.Parse throw.
			string val = InputUtil.Read(node, "initialDelay", string.Empty);
			if (val.Length > 0)
				InitialDelay = int.Parse(val);
			else
				ResetInitialDelay();
			val = InputUtil.Read(node, "reshowDelay", string.Empty);
			if (val.Length > 0)
				ReshowDelay = int.Parse(val);
			else
				ResetReshowDelay();

			val = InputUtil.Read(node, "backgroundGradient", string.Empty);
			if (val.Length > 0)
				BackgroundGradient = (ToolTipGradient)Enum.Parse(typeof(ToolTipGradient), val);
			else
				ResetBackgroundGradient();
			// The hex form written by Save is read first, and the decimal form is the fallback.
			// For example, "FF0000FF" parsed as hex is opaque blue. A value that has its top bit
			// set, such as FF..., parses to a negative int, which Color.FromArgb accepts.
			val = InputUtil.Read(node, "backColor0x", string.Empty);
			if (val.Length > 0)
				BackColor = Color.FromArgb(int.Parse(val, System.Globalization.NumberStyles.AllowHexSpecifier));
			else
			{
				val = InputUtil.Read(node, "backColor", string.Empty);
				if (val.Length > 0)
					BackColor = Color.FromArgb(int.Parse(val));
				else
					ResetBackColor();
			}
			val = InputUtil.Read(node, "foreColor0x", string.Empty);
			if (val.Length > 0)
				ForeColor = Color.FromArgb(int.Parse(val, System.Globalization.NumberStyles.AllowHexSpecifier));
			else
			{
				val = InputUtil.Read(node, "foreColor", string.Empty);
				if (val.Length > 0)
					ForeColor = Color.FromArgb(int.Parse(val));
				else
					ResetForeColor();
			}

			// The invariant culture must match the one Save uses, or font sizes with a decimal
			// separator would not round-trip.
			val = InputUtil.Read(node, "font", string.Empty);
			if (val.Length > 0)
			{
				TypeConverter c = TypeDescriptor.GetConverter(typeof(Font));
				Font = (Font)c.ConvertFromString(null, System.Globalization.CultureInfo.InvariantCulture, val);
			}
			else
				ResetFont();
			// For these flag-backed properties, the presence of the attribute decides whether the
			// value is marked as explicitly set. An attribute that holds the default value still
			// marks it as set. bool.Parse throws on any text other than true or false.
			XmlAttribute attr = node.Attributes["shadow"];
			if (attr != null)
				Shadow = bool.Parse(attr.Value);
			else
				ResetShadow();
			attr = node.Attributes["border"];
			if (attr != null)
				Border = bool.Parse(attr.Value);
			else
				ResetBorder();
			val = InputUtil.Read(node, "borderColor0x", string.Empty);
			if (val.Length > 0)
				BorderColor = Color.FromArgb(int.Parse(val, System.Globalization.NumberStyles.AllowHexSpecifier));
			else
			{
				val = InputUtil.Read(node, "borderColor", string.Empty);
				if (val.Length > 0)
					BorderColor = Color.FromArgb(int.Parse(val));
				else
					ResetBorderColor();
			}
			BackgroundImage = InputUtil.ReadImage(node, "backgroundImage");
			val = InputUtil.Read(node, "backgroundImageLayout", string.Empty);
			// When the attribute is absent, TileStretch is restored, because Save omits that
			// value.
			if (val.Length > 0)
				BackgroundImageLayout = (InputImageLayout)Enum.Parse(typeof(InputImageLayout), val);
			else
				BackgroundImageLayout = InputImageLayout.TileStretch;
			IsBalloon = InputUtil.Read(node, "isBalloon", false);
			attr = node.Attributes["roundedCorners"];
			if (attr != null)
				RoundedCorners = bool.Parse(attr.Value);
			else
				ResetRoundedCorners();
			StripAmpersands = InputUtil.Read(node, "stripAmpersands", false);
			attr = node.Attributes["useFading"];
			if (attr != null)
				UseFading = bool.Parse(attr.Value);
			else
				ResetUseFading();
			Opacity = InputUtil.Read(node, "opacity", 1.0);
			HitTestVisible = InputUtil.Read(node, "hitTestVisible", false);
			MaximumWidth = InputUtil.Read(node, "maximumWidth", 0);
			// The collection is cleared before reading, so images from an earlier state do not
			// survive a load.
			Images.Clear();
			// The node variable is reused for the images child. All attribute reads must happen
			// above this line.
			node = node.SelectSingleNode("images");
			if (node != null)
			{
				foreach (XmlNode n in node.ChildNodes)
				{
					// Text and comment nodes are skipped. Entries with an empty key or without an
					// image are dropped, just as Save skips them.
					if (n.NodeType != XmlNodeType.Element) continue;
					ImageEntry entry = new ImageEntry();
					entry.Key = InputUtil.Read(n, "key", string.Empty);
					entry.Image = InputUtil.ReadImage(n, "image");
					if (entry.Key.Length > 0 && entry.Image != null)
						Images.Add(entry);
				}
			}
		}

		/// <summary>
		/// Each attribute is written only when it differs from what Load would restore on its own,
		/// so an untouched instance writes an empty element.
		/// </summary>
		internal void Save(XmlWriter writer)
		{
			writer.WriteStartElement("toolTipSettings");
			InputUtil.Write(writer, "active", Active, true);
			InputUtil.Write(writer, "automaticDelay", AutomaticDelay, 500);
			InputUtil.Write(writer, "autoPopDelay", AutoPopDelay, 5000);
			InputUtil.Write(writer, "showAlways", ShowAlways, false);
			if (ShouldSerializeInitialDelay())
				writer.WriteAttributeString("initialDelay", InitialDelay.ToString());
			if (ShouldSerializeReshowDelay())
				writer.WriteAttributeString("reshowDelay", ReshowDelay.ToString());
			if (ShouldSerializeBackgroundGradient())
				writer.WriteAttributeString("backgroundGradient", BackgroundGradient.ToString());
			if (ShouldSerializeBackColor())
				writer.WriteAttributeString("backColor0x", BackColor.ToArgb().ToString("X8"));
			if (ShouldSerializeForeColor())
				writer.WriteAttributeString("foreColor0x", ForeColor.ToArgb().ToString("X8"));
			if (ShouldSerializeFont())
			{
				string fnt = TypeDescriptor.GetConverter(typeof(Font)).ConvertToString(null, System.Globalization.CultureInfo.InvariantCulture, Font);
				writer.WriteAttributeString("font", fnt);
			}
			if (ShouldSerializeShadow())
				writer.WriteAttributeString("shadow", Shadow.ToString());
			if (ShouldSerializeBorder())
				writer.WriteAttributeString("border", Border.ToString());
			if (ShouldSerializeBorderColor())
				writer.WriteAttributeString("borderColor0x", BorderColor.ToArgb().ToString("X8"));
			if (BackgroundImage != null)
				InputUtil.WriteImage(writer, "backgroundImage", BackgroundImage);
			if (BackgroundImageLayout != InputImageLayout.TileStretch)
				writer.WriteAttributeString("backgroundImageLayout", BackgroundImageLayout.ToString());
			InputUtil.Write(writer, "isBalloon", IsBalloon, false);
			if (ShouldSerializeRoundedCorners())
				writer.WriteAttributeString("roundedCorners", RoundedCorners.ToString());
			InputUtil.Write(writer, "stripAmpersands", StripAmpersands, false);
			if (ShouldSerializeUseFading())
				writer.WriteAttributeString("useFading", UseFading.ToString());
			InputUtil.Write(writer, "opacity", Opacity, 1.0);
			InputUtil.Write(writer, "hitTestVisible", HitTestVisible, false);
			InputUtil.Write(writer, "maximumWidth", MaximumWidth, 0);
			// The images element may end up empty if every entry is skipped below. Load then reads
			// it as having no images.
			if (Images.Count > 0)
			{
				writer.WriteStartElement("images");
				foreach (ImageEntry entry in Images)
				{
					if (string.IsNullOrEmpty(entry.Key) || entry.Image == null)
						continue;
					writer.WriteStartElement("imageEntry");
					writer.WriteAttributeString("key", entry.Key);
					InputUtil.WriteImage(writer, "image", entry.Image);
					writer.WriteEndElement();
				}
				writer.WriteEndElement();
			}
			writer.WriteEndElement();
		}
		#region attr defaults

		/// <summary>
		/// Changing a default updates the tooltip only while the property still equals the old
		/// default, so an explicit user value is kept.
		/// </summary>
		internal Font DefaultFont
		{
			get { return _defaultFont; }
			set
			{
				if (!ShouldSerializeFont())
					_toolTip.Font = value;
				_defaultFont = value;
			}
		}
		/// <summary>
		/// These default setters test the explicit-set flag rather than comparing values, because a
		/// flag property can be set explicitly to a value equal to its default.
		/// </summary>
		internal ToolTipGradient DefaultGradient
		{
			get { return _defaultGradient; }
			set
			{
				if (!_backgroundGradientSet)
					_toolTip.BackgroundGradient = value;
				_defaultGradient = value;
			}
		}
		internal Color DefaultBackColor
		{
			get { return _defaultBackColor; }
			set
			{
				if (!ShouldSerializeBackColor())
					_toolTip.BackColor = value;
				_defaultBackColor = value;
			}
		}
		internal void ResetDefaultBackColor()
		{
			DefaultBackColor = SystemColors.Info;
		}
		internal Color DefaultForeColor
		{
			get { return _defaultForeColor; }
			set
			{
				if (!ShouldSerializeForeColor())
					_toolTip.ForeColor = value;
				_defaultForeColor = value;
			}
		}
		internal void ResetDefaultForeColor()
		{
			DefaultForeColor = SystemColors.InfoText;
		}
		internal Color DefaultBorderColor
		{
			get { return _defaultBorderColor; }
			set
			{
				if (!ShouldSerializeBorderColor())
					_toolTip.BorderColor = value;
				_defaultBorderColor = value;
			}
		}
		internal void ResetDefaultBorderColor()
		{
			DefaultBorderColor = Color.Gray;
		}

		internal bool DefaultBorder
		{
			get { return _defaultBorder; }
			set
			{
				if (!_borderSet)
					_toolTip.Border = value;
				_defaultBorder = value;
			}
		}
		internal void ResetDefaultBorder()
		{
			DefaultBorder = true;
		}

		internal bool DefaultShadow
		{
			get { return _defaultShadow; }
			set
			{
				if (!_shadowSet)
					_toolTip.Shadow = value;
				_defaultShadow = value;
			}
		}
		internal void ResetDefaultShadow()
		{
			DefaultShadow = true;
		}

		internal bool DefaultRoundedCorners
		{
			get { return _defaultRoundedCorners; }
			set
			{
				if (!_roundedCornersSet)
					_toolTip.RoundedCorners = value;
				_defaultRoundedCorners = value;
			}
		}
		internal void ResetDefaultRoundedCorners()
		{
			DefaultRoundedCorners = true;
		}
		internal bool DefaultUseFading
		{
			get { return _defaultUseFading; }
			set
			{
				if (!_useFadeSet)
					_toolTip.UseFading = value;
				_defaultUseFading = value;
			}
		}
		internal void ResetDefaultUseFading()
		{
			DefaultUseFading = true;
		}

		#endregion

		#region public

		/// <summary>
		/// Gets or sets a value indicating whether the tooltip is currently active.
		/// </summary>
		[C1Description("ToolTipSettings.Active", "Gets or sets a value indicating whether the tooltip is currently active.")]
		[DefaultValue(true)]
		[C1Category("Behavior")]
		public bool Active
		{
			get { return _toolTip.Active; }
			set
			{
				_toolTip.Active = value;
			}
		}

		/// <summary>
		/// The automatic delay for the tooltip.
		/// </summary>
		[DefaultValue(500)]
		[C1Description("ToolTipSettings.AutomaticDelay", "The automatic delay for the rich tooltip.")]
		[RefreshProperties(RefreshProperties.Repaint)]
		[C1Category("Behavior")]
		public int AutomaticDelay
		{
			get { return _toolTip.AutomaticDelay; }
			set
			{
				// A negative value falls back to 500. Setting AutomaticDelay also resets
				// AutoPopDelay to its 5000 default, because -1 goes through the negative branch of
				// that setter.
				if (value < 0)
					value = 500;
				_toolTip.AutomaticDelay = value;
				AutoPopDelay = -1;
			}
		}
		/// <summary>
		/// The period of time (in milliseconds) the tooltip remains visible if the mouse pointer is stationary within a control.
		/// </summary>
		[C1Description("ToolTipSettings.AutoPopDelay", "The period of time (in milliseconds) the tooltip remains visible if the mouse pointer is stationary within a control.")]
		[DefaultValue(5000)]
		[C1Category("Behavior")]
		public int AutoPopDelay
		{
			get { return _toolTip.AutoPopDelay; }
			set
			{
				// A negative value, including the -1 passed by AutomaticDelay, means the default
				// of 5000.
				if (value < 0)
					value = 5000;
				_toolTip.AutoPopDelay = value;
			}
		}
		/// <summary>
		/// Indicates whether a tooltip window is displayed even when its parent control is not active.
		/// </summary>
		[C1Category("Behavior")]
		[DefaultValue(false)]
		[C1Description("ToolTipSettings.ShowAlways", "Indicates whether a tooltip window is displayed even when its parent control is not active.")]
		public bool ShowAlways
		{
			get { return _toolTip.ShowAlways; }
			set { _toolTip.ShowAlways = value; }
		}
		/// <summary>
		/// The time that passes before the tooltip appears.
		/// </summary>
		[C1Description("ToolTipSettings.InitialDelay", "The time that passes before the tooltip appears.")]
		[C1Category("Behavior")]
		public int InitialDelay
		{
			get { return _toolTip.InitialDelay; }
			set
			{
				// A negative value means "follow AutomaticDelay" rather than being stored.
				if (value < 0)
					ResetInitialDelay();
				else
					_toolTip.InitialDelay = value;
			}
		}
		/// <summary>
		/// Gets a value indicating whether the InitialDelay property should be serialized.
		/// </summary>
		protected bool ShouldSerializeInitialDelay()
		{
			// The default is not a constant, so it is compared against the current AutomaticDelay.
			// For example, with AutomaticDelay at 500, an InitialDelay of 500 is not saved.
			return InitialDelay != AutomaticDelay;
		}
		/// <summary>
		/// Resets InitialDelay property to the Automatic value.
		/// </summary>
		protected void ResetInitialDelay()
		{
			InitialDelay = AutomaticDelay;
		}
		/// <summary>
		/// The length of time that must transpire before subsequent tooltip windows appear as the mouse pointer moves from one control to another.
		/// </summary>
		[C1Description("ToolTipSettings.ReshowDelay", "The length of time that must transpire before subsequent tooltip windows appear as the mouse pointer moves from one control to another.")]
		[C1Category("Behavior")]
		public int ReshowDelay
		{
			get { return _toolTip.ReshowDelay; }
			set
			{
				// A negative value means "derive from AutomaticDelay".
				if (value < 0)
					ResetReshowDelay();
				else
					_toolTip.ReshowDelay = value;
			}
		}
		/// <summary>
		/// Gets a value indicating whether the ReshowDelay property should be serialized.
		/// </summary>
		protected bool ShouldSerializeReshowDelay()
		{
			// The default is one fifth of AutomaticDelay, using integer division. For example, 500
			// gives 100 and 503 also gives 100.
			return ReshowDelay != AutomaticDelay / 5;
		}
		/// <summary>
		/// Resets ReshowDelay property to the Automatic value.
		/// </summary>
		protected void ResetReshowDelay()
		{
			ReshowDelay = AutomaticDelay / 5;
		}
		/// <summary>
		/// Specifies a background gradient for the tooltips.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("ToolTipSettings.BackgroundGradient", "Specifies a background gradient for the tooltips.")]
		public ToolTipGradient BackgroundGradient
		{
			get { return _toolTip.BackgroundGradient; }
			set
			{
				// Any assignment, including one equal to the default, marks the gradient as
				// explicitly set and so saved.
				_toolTip.BackgroundGradient = value;
				_backgroundGradientSet = true;
			}
		}
		/// <summary>
		/// Gets a value indicating whether the BackgroundGradient property should be serialized.
		/// </summary>
		protected bool ShouldSerializeBackgroundGradient()
		{
			return _backgroundGradientSet;
		}
		/// <summary>
		/// Resets BackgroundGradient property to the default value.
		/// </summary>
		protected void ResetBackgroundGradient()
		{
			// Reset bypasses the property setter so that the explicit-set flag is cleared.
			_toolTip.BackgroundGradient = _defaultGradient;
			_backgroundGradientSet = false;
		}
		/// <summary>
		/// The background color of the tooltip window.
		/// </summary>
		[C1Description("ToolTipSettings.BackColor", "The background color of the tooltip window.")]
		[C1Category("Appearance")]
		public Color BackColor
		{
			get { return _toolTip.BackColor; }
			set 
			{
				// Colours that are not fully opaque are replaced with the current default back
				// colour, so a translucent value can never be stored.
				if (value.A < 255)
					value = _defaultBackColor;
				_toolTip.BackColor = value;
			}
		}
		/// <summary>
		/// Gets a value indicating whether the BackColor property should be serialized.
		/// </summary>
		protected bool ShouldSerializeBackColor()
		{
			// Value comparison is used here, so a colour equal to the default is neither saved nor
			// protected from later default changes.
			return BackColor != _defaultBackColor;
		}
		/// <summary>
		/// Resets BackColor property to the default value.
		/// </summary>
		protected void ResetBackColor()
		{
			BackColor = _defaultBackColor;
		}
		/// <summary>
		/// The foreground color of the tooltip window.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("ToolTipSettings.ForeColor", "The foreground color of the tooltip window.")]
		public Color ForeColor
		{
			get { return _toolTip.ForeColor; }
			set { _toolTip.ForeColor = value; }
		}
		/// <summary>
		/// Gets a value indicating whether the ForeColor property should be serialized.
		/// </summary>
		protected bool ShouldSerializeForeColor()
		{
			return ForeColor != _defaultForeColor;
		}
		/// <summary>
		/// Resets ForeColor property to the default value.
		/// </summary>
		protected void ResetForeColor()
		{
			ForeColor = _defaultForeColor;
		}
		/// <summary>
		/// The default font used to display the tooltip.
		/// </summary>
		[C1Description("ToolTipSettings.Font", "The default font used to display the tooltip.")]
		[C1Category("Appearance")]
		public Font Font
		{
			get { return _toolTip.Font; }
			set { _toolTip.Font = value; }
		}
		/// <summary>
		/// Gets a value indicating whether the Font property should be serialized.
		/// </summary>
		protected bool ShouldSerializeFont()
		{
			// Font.Equals compares the font's values, so an equal font built separately also
			// counts as the default.
			return !_defaultFont.Equals(Font);
		}
		/// <summary>
		/// Resets Font property to the default value.
		/// </summary>
		protected void ResetFont()
		{
			Font = _defaultFont;
		}
		/// <summary>
		/// Indicates whether the tooltip window should display a shadow.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("ToolTipSettings.Shadow", "Indicates whether the tooltip window should display a shadow.")]
		public bool Shadow
		{
			get { return _toolTip.Shadow; }
			set
			{
				_toolTip.Shadow = value;
				_shadowSet = true;
			}
		}
		/// <summary>
		/// Gets a value indicating whether the Shadow property should be serialized.
		/// </summary>
		protected bool ShouldSerializeShadow()
		{
			return _shadowSet;
		}
		/// <summary>
		/// Resets Shadow property to the default value.
		/// </summary>
		protected void ResetShadow()
		{
			// The default is written directly to the tooltip, because going through Shadow would
			// set the flag again.
			_toolTip.Shadow = _defaultShadow;
			_shadowSet = false;
		}
		/// <summary>
		/// Indicates whether the tooltip window should display a solid border.
		/// </summary>
		[C1Description("ToolTipSettings.Border", "Indicates whether the tooltip window should display a solid border.")]
		[C1Category("Appearance")]
		public bool Border
		{
			get { return _toolTip.Border; }
			set
			{
				_toolTip.Border = value;
				_borderSet = true;
			}
		}
		/// <summary>
		/// Gets a value indicating whether the Border property should be serialized.
		/// </summary>
		protected bool ShouldSerializeBorder()
		{
			return _borderSet;
		}
		/// <summary>
		/// Resets Border property to the default value.
		/// </summary>
		protected void ResetBorder()
		{
			_toolTip.Border = _defaultBorder;
			_borderSet = false;
		}
		/// <summary>
		/// The color of the border drawn around the tooltip when the Border property is set to true.
		/// </summary>
		[C1Description("ToolTipSettings.BorderColor", "The color of the border drawn around the tooltip when the Border property is set to true.")]
		[C1Category("Appearance")]
		public Color BorderColor
		{
			get { return _toolTip.BorderColor; }
			set { _toolTip.BorderColor = value; }
		}
		/// <summary>
		/// Gets a value indicating whether the BorderColor property should be serialized.
		/// </summary>
		protected bool ShouldSerializeBorderColor()
		{
			// As with BackColor, a value equal to the default is treated as unset.
			return BorderColor != _defaultBorderColor;
		}
		/// <summary>
		/// Resets BorderColor property to the default value.
		/// </summary>
		protected void ResetBorderColor()
		{
			BorderColor = _defaultBorderColor;
		}
		/// <summary>
		/// The background image displayed in tooltip window.
		/// </summary>
		[C1Description("ToolTipSettings.BackgroundImage", "The background image displayed in tooltip window.")]
		[DefaultValue(null)]
		[C1Category("Appearance")]
		public Image BackgroundImage
		{
			get { return _toolTip.BackgroundImage; }
			set { _toolTip.BackgroundImage = value; }
		}
		/// <summary>
		/// The background image layout as defined in the InputImageLayout enumeration.
		/// </summary>
		[C1Description("ToolTipSettings.BackgroundImageLayout", "The background image layout as defined in the InputImageLayout enumeration.")]
		[C1Category("Appearance")]
		[DefaultValue(InputImageLayout.TileStretch)]
		public InputImageLayout BackgroundImageLayout
		{
			get { return _toolTip.BackgroundImageLayout; }
			set { _toolTip.BackgroundImageLayout = value; }
		}
		/// <summary>
		/// Indicates whether the tooltip is shown in a balloon shape.
		/// </summary>
		[C1Description("ToolTipSettings.IsBalloon", "Indicates whether the tooltip is shown in a balloon shape.")]
		[C1Category("Appearance")]
		[DefaultValue(false)]
		public bool IsBalloon
		{
			get { return _toolTip.IsBalloon; }
			set { _toolTip.IsBalloon = value; }
		}
		/// <summary>
		/// Indicates whether the tooltip window has rounded corners.
		/// </summary>
		[C1Description("ToolTipSettings.RoundedCorners", "Indicates whether the tooltip window has rounded corners.")]
		[C1Category("Appearance")]
		public bool RoundedCorners
		{
			get { return _toolTip.RoundedCorners; }
			set 
			{
				_toolTip.RoundedCorners = value;
				_roundedCornersSet = true;
			}
		}
		/// <summary>
		/// Gets a value indicating whether the RoundedCorners property should be serialized.
		/// </summary>
		protected bool ShouldSerializeRoundedCorners()
		{
			return _roundedCornersSet;
		}
		/// <summary>
		/// Resets RoundedCorners property to the default value.
		/// </summary>
		protected void ResetRoundedCorners()
		{
			_toolTip.RoundedCorners = _defaultRoundedCorners;
			_roundedCornersSet = false;
		}
		/// <summary>
		/// Indicates whether ampersands in the text should be hidden.
		/// </summary>
		[C1Category("Appearance")]
		[C1Description("ToolTipSettings.StripAmpersands", "Indicates whether ampersands in the text should be hidden.")]
		[DefaultValue(false)]
		public bool StripAmpersands
		{
			get { return _toolTip.StripAmpersands; }
			set { _toolTip.StripAmpersands = value; }
		}
		/// <summary>
		/// Indicates whether a fade effect should be used when displaying the tooltip.
		/// </summary>
		[C1Description("ToolTipSettings.UseFading", "Indicates whether a fade effect should be used when displaying the tooltip.")]
		[C1Category("Appearance")]
		public bool UseFading
		{
			get { return _toolTip.UseFading; }
			set
			{
				_toolTip.UseFading = value;
				_useFadeSet = true;
			}
		}
		/// <summary>
		/// Gets a value indicating whether the UseFading property should be serialized.
		/// </summary>
		protected bool ShouldSerializeUseFading()
		{
			return _useFadeSet;
		}
		/// <summary>
		/// Resets UseFading property to the default value.
		/// </summary>
		protected void ResetUseFading()
		{
			_toolTip.UseFading = _defaultUseFading;
			_useFadeSet = false;
		}
		/// <summary>
		/// Gets or sets the opacity of the tooltips.
		/// </summary>
		[DefaultValue(1.0)]
		[C1Category("Behavior")]
		[TypeConverter(typeof(System.Windows.Forms.OpacityConverter))]
		[C1Description("ToolTipSettings.Opacity", "Gets or sets the opacity of the tooltips.")]
		public double Opacity
		{
			get { return _toolTip.Opacity; }
			set { _toolTip.Opacity = value; }
		}
		/// <summary>
		/// Specifies whether the tooltip is visible to the mouse.
		/// </summary>
		[C1Category("Behavior")]
		[DefaultValue(false)]
		[C1Description("ToolTipSettings.HitTestVisible", "Specifies whether the tooltip is visible to the mouse.")]
		public bool HitTestVisible
		{
			get { return _toolTip.HitTestVisible; }
			set { _toolTip.HitTestVisible = value; }
		}
		/// <summary>
		/// The maximum width of the tooltips.
		/// </summary>
		[C1Category("Behavior")]
		[DefaultValue(0)]
		[C1Description("ToolTipSettings.MaximumWidth", "The maximum width of the tooltips.")]
		public int MaximumWidth
		{
			get { return _toolTip.MaximumWidth; }
			set { _toolTip.MaximumWidth = value; }
		}
		/// <summary>
		/// Collection of images that may be shown in the tooltips.
		/// </summary>
		[C1Category("Appearance")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[C1Description("ToolTipSettings.Images", "Collection of images that may be shown in the tooltips.")]
		public ImageCollection Images
		{
			get { return _toolTip.Images; }
		}
		/// <summary>
		/// Gets a value indicating whether the Images property should be serialized.
		/// </summary>
		protected bool ShouldSerializeImages()
		{
			// Images is read-only, and Load refills the collection in place rather than replacing
			// it.
			return Images.Count > 0;
		}
		#endregion		
	}
}
