using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using C1.Framework;
using C1.Win.C1InputPanel.Util;

namespace C1.Win.C1InputPanel
{
	/// <summary>
	/// Helpers shared by the components: XML reading and writing of properties, range checks,
	/// image helpers, keyboard accelerators and a few UI tests.
	/// </summary>
	internal static class InputUtil
	{
		#region constants

		/// <summary>
		/// A size whose negative dimensions mean "not set": the size is taken from the image.
		/// </summary>
		internal static readonly Size NotSetSize = new Size(-1, -1);

		private static readonly ElementList _emptyElementList = new ElementList(null);

		/// <summary>
		/// An element list that stays empty, for owners that show no child components.
		/// </summary>
		internal static ElementList EmptyElementList
		{
			get { return _emptyElementList; }
		}

		/// <summary>
		/// The current time of day on the base date 0001-01-01, where the time picker keeps its
		/// values.
		/// </summary>
		internal static DateTime TimeAsDateTime
		{
			get { return DateTime.MinValue.Add(DateTime.Now.TimeOfDay); }
		}

		/// <summary>
		/// True on Windows XP (NT 5.1) and later, where popup windows can have a drop shadow.
		/// </summary>
		internal static bool IsWinXPOrBetter
		{
			get
			{
				OperatingSystem os = Environment.OSVersion;
				return os.Platform == PlatformID.Win32NT && os.Version >= new Version(5, 1);
			}
		}

		#endregion

		#region licensing

		/// <summary>
		/// Public key tokens of the assemblies that may create the panel without the licence
		/// check. This build knows none, so every caller goes through the check.
		/// </summary>
		private static readonly byte[][] _knownTokens = new byte[0][];

		/// <summary>
		/// Whether the assembly is signed with one of the known keys.
		/// </summary>
		internal static bool CheckKnownSignatures(Assembly assembly)
		{
			if (assembly == null)
				return false;
			byte[] token = assembly.GetName().GetPublicKeyToken();
			if (token == null || token.Length == 0)
				return false;
			foreach (byte[] known in _knownTokens)
			{
				if (known.Length == token.Length)
				{
					bool same = true;
					for (int i = 0; i < known.Length && same; i++)
						same = known[i] == token[i];
					if (same)
						return true;
				}
			}
			return false;
		}

		#endregion

		#region XML

		/// <summary>
		/// The value of the attribute, or def when the node has no such attribute.
		/// </summary>
		internal static string Read(XmlNode node, string name, string def)
		{
			XmlAttribute a = node.Attributes != null ? node.Attributes[name] : null;
			return a != null ? a.Value : def;
		}

		internal static bool Read(XmlNode node, string name, bool def)
		{
			string s = Read(node, name, (string)null);
			return s != null ? bool.Parse(s) : def;
		}

		internal static int Read(XmlNode node, string name, int def)
		{
			string s = Read(node, name, (string)null);
			return s != null ? int.Parse(s, CultureInfo.InvariantCulture) : def;
		}

		internal static double Read(XmlNode node, string name, double def)
		{
			string s = Read(node, name, (string)null);
			return s != null ? double.Parse(s, CultureInfo.InvariantCulture) : def;
		}

		/// <summary>
		/// Writes the attribute only when the value differs from its default, so a missing
		/// attribute reads back as the default.
		/// </summary>
		internal static void Write(XmlWriter writer, string name, string value, string def)
		{
			if (!string.Equals(value ?? string.Empty, def ?? string.Empty, StringComparison.Ordinal))
				writer.WriteAttributeString(name, value ?? string.Empty);
		}

		internal static void Write(XmlWriter writer, string name, bool value, bool def)
		{
			if (value != def)
				writer.WriteAttributeString(name, value.ToString());
		}

		internal static void Write(XmlWriter writer, string name, int value, int def)
		{
			if (value != def)
				writer.WriteAttributeString(name, value.ToString(CultureInfo.InvariantCulture));
		}

		internal static void Write(XmlWriter writer, string name, double value, double def)
		{
			if (value != def)
				writer.WriteAttributeString(name, value.ToString("R", CultureInfo.InvariantCulture));
		}

		/// <summary>
		/// Reads an image written by WriteImage (PNG, base64), or null when there is none.
		/// </summary>
		internal static Image ReadImage(XmlNode node, string name)
		{
			string s = Read(node, name, (string)null);
			if (string.IsNullOrEmpty(s))
				return null;
			using (MemoryStream ms = new MemoryStream(Convert.FromBase64String(s)))
			using (Image img = Image.FromStream(ms))
			{
				// The copy no longer needs the stream.
				return new Bitmap(img);
			}
		}

		/// <summary>
		/// Writes an image as base64 PNG; nothing is written for no image.
		/// </summary>
		internal static void WriteImage(XmlWriter writer, string name, Image img)
		{
			if (img == null)
				return;
			using (MemoryStream ms = new MemoryStream())
			{
				img.Save(ms, ImageFormat.Png);
				writer.WriteAttributeString(name, Convert.ToBase64String(ms.ToArray()));
			}
		}

		/// <summary>
		/// Whether any property of the object would be serialized (differs from its default).
		/// </summary>
		internal static bool ShouldSerializeObject(object o)
		{
			if (o == null)
				return false;
			foreach (PropertyDescriptor pd in TypeDescriptor.GetProperties(o))
			{
				if (pd.SerializationVisibility != DesignerSerializationVisibility.Hidden && pd.ShouldSerializeValue(o))
					return true;
			}
			return false;
		}

		#endregion

		#region range checks

		internal static void ConstraintGE(int value, int min, string name)
		{
			if (value < min)
				throw new ArgumentOutOfRangeException(name, value, string.Format(CultureInfo.CurrentCulture, "{0} must be greater than or equal to {1}.", name, min));
		}

		internal static void ConstraintGE(decimal value, decimal min, string name)
		{
			if (value < min)
				throw new ArgumentOutOfRangeException(name, value, string.Format(CultureInfo.CurrentCulture, "{0} must be greater than or equal to {1}.", name, min));
		}

		internal static void ConstraintLE(int value, int max, string name)
		{
			if (value > max)
				throw new ArgumentOutOfRangeException(name, value, string.Format(CultureInfo.CurrentCulture, "{0} must be less than or equal to {1}.", name, max));
		}

		internal static void ConstraintLE(decimal value, decimal max, string name)
		{
			if (value > max)
				throw new ArgumentOutOfRangeException(name, value, string.Format(CultureInfo.CurrentCulture, "{0} must be less than or equal to {1}.", name, max));
		}

		/// <summary>
		/// Called when a value that must be positive is not.
		/// </summary>
		internal static void ConstraintPositive(string name)
		{
			throw new ArgumentOutOfRangeException(name, string.Format(CultureInfo.CurrentCulture, "{0} must be greater than zero.", name));
		}

		#endregion

		#region components and elements

		/// <summary>
		/// Whether the user may click the component now: it is enabled, not read-only and the
		/// panel is not being designed.
		/// </summary>
		internal static bool CanClick(InputComponent component)
		{
			if (component == null || !component.Enabled || component.IsReadOnly)
				return false;
			C1InputPanel panel = component.InputPanel;
			return panel == null || !panel.InDesignMode;
		}

		/// <summary>
		/// Whether the mouse pointer is over the element now.
		/// </summary>
		internal static bool IsElementHot(Element e)
		{
			if (e == null || !e.IsVisible)
				return false;
			Control host = e.HostControl;
			if (host == null || !host.IsHandleCreated)
				return false;
			Point pt = host.PointToClient(Control.MousePosition);
			return host.ClientRectangle.Contains(pt) && e.GetBounds(null).Contains(pt);
		}

		/// <summary>
		/// Whether a mouse button is down with the pointer over the control, i.e. the control is
		/// getting focus from a click.
		/// </summary>
		internal static bool IsMouseDownInControl(Control c)
		{
			if (c == null || Control.MouseButtons == MouseButtons.None || !c.IsHandleCreated)
				return false;
			return c.ClientRectangle.Contains(c.PointToClient(Control.MousePosition));
		}

		/// <summary>
		/// Marks the element and all its descendants for a new layout.
		/// </summary>
		internal static void SetElementDirty(Element e)
		{
			if (e == null)
				return;
			foreach (Element child in e.Children)
				SetElementDirty(child);
			e.SetDirty();
		}

		/// <summary>
		/// The first of name1, name2, ... that no component of the container has.
		/// </summary>
		internal static string CreateUniqueName(IContainer container, string name)
		{
			if (string.IsNullOrEmpty(name))
				name = "inputComponent";
			for (int i = 1; ; i++)
			{
				string candidate = name + i.ToString(CultureInfo.InvariantCulture);
				if (container.Components[candidate] == null)
					return candidate;
			}
		}

		/// <summary>
		/// The text as shown in a tooltip: mnemonic ampersands removed, "&amp;&amp;" shown as one.
		/// </summary>
		internal static string StringToToolTip(string s)
		{
			if (string.IsNullOrEmpty(s) || s.IndexOf('&') < 0)
				return s;
			StringBuilder sb = new StringBuilder(s.Length);
			for (int i = 0; i < s.Length; i++)
			{
				if (s[i] == '&')
				{
					if (i + 1 < s.Length && s[i + 1] == '&')
					{
						sb.Append('&');
						i++;
					}
					continue;
				}
				sb.Append(s[i]);
			}
			return sb.ToString();
		}

		#endregion

		#region accelerators

		/// <summary>
		/// The accelerator keys in use, each with the component that owns it (null for another
		/// control of the form). Keys are kept upper case.
		/// </summary>
		internal class AcceleratorTable
		{
			private readonly Dictionary<char, InputComponent> _table = new Dictionary<char, InputComponent>();

			internal InputComponent this[char c]
			{
				get
				{
					InputComponent comp;
					_table.TryGetValue(char.ToUpper(c, CultureInfo.CurrentCulture), out comp);
					return comp;
				}
				set { _table[char.ToUpper(c, CultureInfo.CurrentCulture)] = value; }
			}

			internal bool Contains(char c)
			{
				return _table.ContainsKey(char.ToUpper(c, CultureInfo.CurrentCulture));
			}
		}

		/// <summary>
		/// Collects the accelerators already used on the panel's form: those of mnemonic-showing
		/// controls (labels, buttons, group boxes), of the accelerator components of other input
		/// panels, and, with includeOwnItems, of this panel's own components.
		/// </summary>
		internal static AcceleratorTable GetFormAccelerators(C1InputPanel panel, bool includeOwnItems)
		{
			AcceleratorTable table = new AcceleratorTable();
			Control root = panel;
			while (root.Parent != null)
				root = root.Parent;
			CollectAccelerators(root, panel, includeOwnItems, table);
			return table;
		}

		private static void CollectAccelerators(Control c, C1InputPanel panel, bool includeOwnItems, AcceleratorTable table)
		{
			C1InputPanel ip = c as C1InputPanel;
			if (ip != null)
			{
				if (ip != panel || includeOwnItems)
				{
					foreach (InputComponent comp in ip.Items)
					{
						if (comp is ISupportAccelerator)
						{
							char ch = GetAccelerator(comp.Text);
							if (ch != char.MinValue)
								table[ch] = comp;
						}
					}
				}
				return;
			}
			if (c is Label || c is ButtonBase || c is GroupBox)
			{
				char ch = GetAccelerator(c.Text);
				if (ch != char.MinValue && !table.Contains(ch))
					table[ch] = null;
			}
			foreach (Control child in c.Controls)
				CollectAccelerators(child, panel, includeOwnItems, table);
		}

		/// <summary>
		/// The accelerator of a text: the character after a single '&amp;' ("&amp;&amp;" is a
		/// literal ampersand), upper case; char.MinValue when there is none.
		/// </summary>
		internal static char GetAccelerator(string text)
		{
			if (string.IsNullOrEmpty(text))
				return char.MinValue;
			for (int i = 0; i < text.Length - 1; i++)
			{
				if (text[i] == '&')
				{
					if (text[i + 1] == '&')
					{
						i++;
						continue;
					}
					return char.ToUpper(text[i + 1], CultureInfo.CurrentCulture);
				}
			}
			return char.MinValue;
		}

		/// <summary>
		/// Gives a text without an accelerator one that the table does not use yet: '&amp;' is put
		/// before the first free letter or digit that starts a word, else before the first free
		/// letter or digit. With checkHtml, tags and character entities of HTML text are skipped.
		/// The text is returned unchanged when it has an accelerator or no free character.
		/// </summary>
		internal static string AddAccelerator(string text, bool checkHtml, AcceleratorTable table)
		{
			if (string.IsNullOrEmpty(text))
				return text;
			bool[] candidate = new bool[text.Length];
			bool hasAccelerator = false;
			bool wordStart = true;
			for (int i = 0; i < text.Length; i++)
			{
				char c = text[i];
				if (checkHtml && c == '<')
				{
					int end = text.IndexOf('>', i);
					i = end < 0 ? text.Length : end;
					wordStart = true;
					continue;
				}
				if (c == '&')
				{
					int entityEnd = checkHtml ? HtmlEntityEnd(text, i) : -1;
					if (entityEnd > 0)
					{
						i = entityEnd;
						wordStart = false;
					}
					else if (i + 1 < text.Length && text[i + 1] == '&')
					{
						i++;
						wordStart = true;
					}
					else if (i + 1 < text.Length)
					{
						hasAccelerator = true;
					}
					continue;
				}
				candidate[i] = char.IsLetterOrDigit(c) && !table.Contains(c);
				if (candidate[i] && !wordStart)
					candidate[i] = false;
				wordStart = !char.IsLetterOrDigit(c);
			}
			if (hasAccelerator)
				return text;

			int pos = Array.IndexOf(candidate, true);
			if (pos < 0)
			{
				// No free word start: any free letter or digit outside markup.
				for (int i = 0; i < text.Length && pos < 0; i++)
				{
					char c = text[i];
					if (checkHtml && c == '<')
					{
						int end = text.IndexOf('>', i);
						i = end < 0 ? text.Length : end;
					}
					else if (c == '&')
					{
						int entityEnd = checkHtml ? HtmlEntityEnd(text, i) : -1;
						i = entityEnd > 0 ? entityEnd : i + 1;
					}
					else if (char.IsLetterOrDigit(c) && !table.Contains(c))
					{
						pos = i;
					}
				}
			}
			return pos < 0 ? text : text.Insert(pos, "&");
		}

		/// <summary>
		/// The index of the ';' closing an HTML character entity (&amp;name; or &amp;#n;) that
		/// starts at i, or -1.
		/// </summary>
		private static int HtmlEntityEnd(string text, int i)
		{
			int j = i + 1;
			if (j < text.Length && text[j] == '#')
				j++;
			int start = j;
			while (j < text.Length && char.IsLetterOrDigit(text[j]))
				j++;
			return (j > start && j < text.Length && text[j] == ';') ? j : -1;
		}

		#endregion

		#region images

		private static readonly Dictionary<string, Image> _frames = new Dictionary<string, Image>();

		/// <summary>
		/// Frame index of a strip of count frames laid side by side; null for no image or a
		/// frame outside the strip. Frames are cached: the strips live as long as the process.
		/// </summary>
		internal static Image ExtractImageH(Image img, int index, int count)
		{
			return ExtractFrame(img, index, count, false);
		}

		/// <summary>
		/// Frame index of a strip of count frames stacked top to bottom.
		/// </summary>
		internal static Image ExtractImageV(Image img, int index, int count)
		{
			return ExtractFrame(img, index, count, true);
		}

		private static Image ExtractFrame(Image img, int index, int count, bool vertical)
		{
			if (img == null || count <= 0 || index < 0 || index >= count)
				return null;
			string key = string.Format(CultureInfo.InvariantCulture, "{0}|{1}|{2}|{3}",
				System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(img), index, count, vertical);
			Image frame;
			lock (_frames)
			{
				if (_frames.TryGetValue(key, out frame))
					return frame;
				int w = vertical ? img.Width : img.Width / count;
				int h = vertical ? img.Height / count : img.Height;
				if (w <= 0 || h <= 0)
					return null;
				Rectangle src = vertical ? new Rectangle(0, index * h, w, h) : new Rectangle(index * w, 0, w, h);
				Bitmap bmp = new Bitmap(w, h, PixelFormat.Format32bppArgb);
				using (Graphics g = Graphics.FromImage(bmp))
					g.DrawImage(img, new Rectangle(0, 0, w, h), src, GraphicsUnit.Pixel);
				_frames[key] = bmp;
				return bmp;
			}
		}

		/// <summary>
		/// An image of the library's resources ("VisualStyle.Item.png"). The theme art is not
		/// shipped with this build: a missing image is replaced by a blank strip with the frame
		/// count and direction the theme slices it by (see ThemeImages).
		/// </summary>
		internal static Image GetImageFromResource(string name)
		{
			Assembly asm = typeof(InputUtil).Assembly;
			foreach (string res in asm.GetManifestResourceNames())
			{
				if (res.EndsWith("." + name, StringComparison.OrdinalIgnoreCase) || res == name)
				{
					using (Stream s = asm.GetManifestResourceStream(res))
					using (Image img = Image.FromStream(s))
						return new Bitmap(img);
				}
			}
			return PlaceholderImages.CreateThemeStrip(name);
		}

		/// <summary>
		/// The image a new button or menu starts with (a blank 16x16 placeholder; no art ships
		/// with this build).
		/// </summary>
		internal static Image GetDefaultImage()
		{
			return PlaceholderImages.CreateBlank(16, 16);
		}

		/// <summary>
		/// The image scaled to 16x16 for a menu item; an image of that size is returned as is.
		/// </summary>
		internal static Image ScaleImageTo16x16(Image img)
		{
			if (img == null || (img.Width == 16 && img.Height == 16))
				return img;
			Bitmap bmp = new Bitmap(16, 16, PixelFormat.Format32bppArgb);
			using (Graphics g = Graphics.FromImage(bmp))
			{
				g.InterpolationMode = InterpolationMode.HighQualityBicubic;
				g.DrawImage(img, new Rectangle(0, 0, 16, 16));
			}
			return bmp;
		}

		/// <summary>
		/// Draws the image over the rectangle keeping its borders: the corners (a third of the
		/// image each way) are drawn as they are, the edges are stretched along their length and
		/// the middle both ways.
		/// </summary>
		internal static void TileStretchImage(Graphics g, Image img, int x, int y, int width, int height)
		{
			if (img == null || width <= 0 || height <= 0)
				return;
			int iw = img.Width, ih = img.Height;
			int bw = Math.Min(iw / 3, width / 2), bh = Math.Min(ih / 3, height / 2);
			int[] sx = { 0, bw, iw - bw, iw }, sy = { 0, bh, ih - bh, ih };
			int[] dx = { x, x + bw, x + width - bw, x + width }, dy = { y, y + bh, y + height - bh, y + height };
			for (int row = 0; row < 3; row++)
			{
				for (int col = 0; col < 3; col++)
				{
					Rectangle dst = Rectangle.FromLTRB(dx[col], dy[row], dx[col + 1], dy[row + 1]);
					Rectangle src = Rectangle.FromLTRB(sx[col], sy[row], sx[col + 1], sy[row + 1]);
					if (dst.Width > 0 && dst.Height > 0 && src.Width > 0 && src.Height > 0)
						g.DrawImage(img, dst, src, GraphicsUnit.Pixel);
				}
			}
		}

		/// <summary>
		/// The color with full alpha.
		/// </summary>
		internal static Color MakeOpaque(Color c)
		{
			return c.A == 255 ? c : Color.FromArgb(255, c.R, c.G, c.B);
		}

		/// <summary>
		/// The window region of a popup with rounded corners: each corner is cut by two pixels.
		/// </summary>
		internal static Region CreatePopupRegion(int width, int height)
		{
			Point[] pts =
			{
				new Point(2, 0), new Point(width - 2, 0), new Point(width, 2), new Point(width, height - 2),
				new Point(width - 2, height), new Point(2, height), new Point(0, height - 2), new Point(0, 2)
			};
			using (GraphicsPath path = new GraphicsPath())
			{
				path.AddPolygon(pts);
				return new Region(path);
			}
		}

		#endregion
	}
}
