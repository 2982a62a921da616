/*
 * Places the panel's input elements in a flow of rows, columns and groups, then vertically centres
 * elements that share a row, and paints error frames around elements that have error text. Layout
 * runs only while the panel is dirty: LayoutChildren positions the children and sizes the panel,
 * LayoutBreaks then adjusts their tops, and finally the dirty flag is cleared. Group headers
 * restart the flow at the left edge, and a header that follows an element forces a row break after
 * that element. Header widths are set after a first auto-size so they can span the final content
 * width, and in right-to-left mode all positions are mirrored. Outside design mode, collapsed
 * components are skipped throughout.
 */
namespace C1.Win.C1InputPanel
{
	using System;
	using System.Drawing;
	using C1.Framework;

	/// <summary>
	/// Layout manager panel responsible for positioning and rendering all visible
	/// input elements.
	/// </summary>
	internal class XInputLayoutPanel : BasePanel
	{
		private XInputPanel _inputPanel;
		/// <summary>
		/// Style reused for every error frame; its colour and corners are reset from the panel's
		/// settings on each render.
		/// </summary>
		private Style _breakStyle;

		#region Construction

		internal XInputLayoutPanel(XInputPanel panel)
		{
			this._inputPanel = panel;
			this._breakStyle = new Style();
			this._breakStyle.GradientMode = GradientMode.Horizontal;
			this.HitTestable = true;
		}
		#endregion
		
		#region Layout

		public override void Layout(Graphics g)
		{
			if (this.IsDirty)
			{
				// The order matters: LayoutBreaks reads the Top and Height values that
				// LayoutChildren has just set.
				this.LayoutChildren(g);
				this.LayoutBreaks();
				this.SetDirty(false);
			}
		}
		#endregion
		
		#region Renderig

		public override void RenderContent(Graphics g, Rectangle r)
		{
			base.RenderContent(g, r);

			C1InputPanel panel = this._inputPanel.InputPanel;
			int errorFrameThickness = panel._errorFrameThickness;
			// Frames are not drawn in design mode, when the panel is hidden, or when the thickness
			// is zero.
			if (panel.Visible && !panel.InDesignMode && errorFrameThickness != 0)
			{
				this._breakStyle.BackColor = panel._errorFrameColor;
				// Panels with a custom style get square corners; otherwise the corner radius
				// equals the frame thickness.
				this._breakStyle.Corners = panel.CustomStyle ? Corners.Empty : new Corners(errorFrameThickness);

				foreach (Element e in Children)
				{
					XInputElement xe = e as XInputElement;
					if (xe != null && xe.Visible && xe.ErrorText.Length > 0)
					{
						// The frame is the content bounds grown on every side; thickness 2 on a
						// 100x20 box at (10,10) gives 104x24 at (8,8).
						Rectangle r2 = xe.ContentElement.GetBounds(null);
						r2.Inflate(errorFrameThickness, errorFrameThickness);
						xe.RenderContent(this._breakStyle, g, null, r2);
					}
				}
			}
		}

		#endregion

		#region Layout helper

		#region LayoutChildren

		protected override void LayoutChildren(Graphics g)
		{
			Size spacing = RenderStyle.ChildSpacing;
			C1InputPanel panel = this._inputPanel.InputPanel;
			// The zoomed indent shifts non-header elements right, and half of it separates one
			// group from the next.
			int indent = panel.Zoom(panel.GroupIndent);
			bool inDesignMode = panel.InDesignMode;

			// x and originalX hold the current column's left edge and the rightmost extent
			// reached; originalY is the top of the current column; y is the lowest bottom in the
			// group; maxY is the bottom of the current row.
			Rectangle draw = this.ContentBounds;
			int x = draw.X;
			int originalX = x;
			int y = draw.Y;
			int originalY = y;
			int maxY = y;
			bool firstGroup = true;
			bool collapsed = false;

			ElementList elements = this.Children;
			// Non-header elements start one indent to the right of the column edge.
			Point next = new Point(x + indent, draw.Y);
			for (int i = 0; i < elements.Count; i++)
			{
				XInputElement e = (XInputElement)elements[i];
				Visibility vis = Visibility.Visible;
				if (!inDesignMode)
				{
					vis = e.InputComponent.Visibility;
				}

				if (vis != Visibility.Collapsed)
				{
					bool isHeader = false;
					if (e is XInputGroupHeader)
					{
						isHeader = true;
						e.Width = -1;	// Don't inherit size from previous docker
						next.X = draw.X;
						next.Y = y;
						if (!firstGroup)
						{
							// Every header except the first placed element gets a gap of half an
							// indent above it.
							next.Y += indent / 2;
						}
						originalY = y = next.Y;
						maxY = originalY;
						x = draw.X;
						originalX = x;
						collapsed = ((XInputGroupHeader)e).Collapsed;
					}
					else
					{
						// Elements under a collapsed header are hidden and do not advance next, so
						// they take up no space.
						if (collapsed)
						{
							e.Visible = false;
							continue;
						}
						// Hidden components are made invisible but still placed, so they keep
						// their slot.
						e.Visible = vis == Visibility.Visible;
					}
					// Any placed element clears firstGroup, so a header that follows ungrouped
					// elements also gets the gap.
					firstGroup = false;

					if (e.IsDirty)
					{
						e.Layout(g);
					}

					e.Location = next;
					y = Math.Max(y, next.Y + e.Height);
					maxY = Math.Max(maxY, next.Y + e.Height);
					BreakType breakType = e.Break;
					if (!isHeader)
					{
						originalX = Math.Max(originalX, next.X + e.Width);
						// The last element before a visible group header always ends its row.
						if (AutoLineBreak(elements, i, inDesignMode))
						{
							breakType = BreakType.Row;
						}
					}

					switch (breakType)
					{
						// Example: an element at X 10, 80 wide, with spacing 5 puts the next
						// element at X 95 on the same row.
						case BreakType.None:
							next.X += e.Width + spacing.Width;
							break;
						case BreakType.Row:
							if (!isHeader)
							{
								originalX = Math.Max(originalX, next.X + e.Width);
							}
							// Row break: back to the column edge plus indent, just below the
							// tallest element of the row.
							next.X = x + indent;
							next.Y = maxY + spacing.Height;
							y = Math.Max(y, next.Y);
							break;
						case BreakType.Column:
							// Column break: the new column starts right of the widest element so
							// far, at the current column top.
							x = originalX + spacing.Width;
							y = Math.Max(y, maxY + spacing.Height);
							next = new Point(x + indent, originalY);
							maxY = next.Y;
							break;
						case BreakType.Group:
							// Group break: restart at the panel's left edge below everything
							// placed so far.
							x = draw.X;
							originalX = x;
							next.X = x + indent;
							next.Y = y;
							originalY = y;
							maxY = next.Y;
							break;
					}

					if (isHeader)
					{
						// After a header, the column top moves below it so later columns in the
						// group start beneath the header.
						originalY = next.Y;
					}
				}
			}
			// First size pass, measured from the child bounds placed above.
			SizeToContent(g, false);

			// Autosize considering caption
			draw = this.ContentBounds;

			Rectangle viewPort = panel.ClientRectangle;
			Rectangle callDisplayBounds = this._inputPanel.RenderStyle.Deflate(viewPort);
			int minWidth = callDisplayBounds.Width;
			int layoutWidth = draw.Width;
			if (this._inputPanel.ScrollBarVertical.Visible)
			{
				// A visible vertical scrollbar reduces the minimum by its width plus 2 and the
				// content width by 2.
				minWidth -= this._inputPanel.ScrollBarVertical.Width + 2;
				layoutWidth -= 2;
			}
			// Headers span whichever is wider, the content or the visible client area.
			draw.Width = Math.Max(layoutWidth, minWidth);

			// Set Width for Group Header after autosize because it could be used as basis for some widths
			int headerWidth = -1;
			foreach (XInputElement e in elements)
			{
				if (e is XInputGroupHeader)
				{
					if (inDesignMode || e.InputComponent.Visibility != Visibility.Collapsed)
					{
						// Computed once, so all headers share the same width.
						if (headerWidth < 0)
						{
							headerWidth = draw.Width;
						}
						e.Width = headerWidth;
						e.Layout(g);
					}
				}
			}

			// Sized again, since the headers may now be wider than the content.
			SizeToContent(g, false);

			if (panel.Rtl)
			{
				Rectangle childrenBounds = this.Bounds;
				// Mirroring uses Left = offset - Left - Width; with offset 300, an element at Left
				// 10 and 80 wide moves to 210.
				int offset = childrenBounds.Width + (this._inputPanel.ScrollBarVertical.Visible ? 2 : 0);
				foreach (XInputElement element in elements)
				{
					if (inDesignMode || element.InputComponent.Visibility != Visibility.Collapsed)
					{
						element.Left = offset - element.Left - element.Width;
					}
				}
			}

			// Each child is laid out once more now that its position and width are final.
			foreach (Element child in Children)
			{
				child.Layout(g);
			}
		}
		#endregion

		#region SizeToContent
		protected override void SizeToContent(Graphics g, bool updateChildren)
		{
			if (AutoSize)
			{
				Size newSize = Size.Empty;
				bool any = false;
				foreach (XInputElement child in Children)
				{
					// Hidden components count toward the size even though they are not visible, so
					// their space is kept; collapsed ones do not.
					if (child.Visible || child.InputComponent.Visibility == Visibility.Hidden)
					{
						Rectangle bounds = child.Bounds;
						newSize.Width = Math.Max(newSize.Width, bounds.Right);
						newSize.Height = Math.Max(newSize.Height, bounds.Bottom);
						any = true;
					}
				}

				if (any)
				{
					// Don't consider left & top margin (X & Y) for size (See RenderStyle)
					Rectangle content = this.ContentBounds;
					newSize.Width -= content.X;
					newSize.Height -= content.Y;
				}

				// If no child counted, the size passed on is empty.
				base.SizeToContent(g, updateChildren, newSize);
			}
		}
		#endregion

		#region LayoutBreaks

		private void LayoutBreaks()
		{
			bool inDesignMode = this._inputPanel.InputPanel.InDesignMode;
			ElementList elements = this.Children;
			for (int i = 0; i < elements.Count - 1; i++)
			{
				XInputElement e = (XInputElement)elements[i];
				if (inDesignMode || e.InputComponent.Visibility != Visibility.Collapsed)
				{
					BreakType breakType = e.Break;
					if (breakType != BreakType.Row)
					{
						if (AutoLineBreak(elements, i, inDesignMode))
						{
							breakType = BreakType.Row;
						}
					}

					// An element with no break starts a row that continues onto later elements;
					// the scan below finds where that row ends.
					if (breakType == BreakType.None)
					{
						// Determine line start
						int lineStart = i + 1;
						// The scan stops at the last element, so lineStart ends up as the index of
						// the row's final element.
						while (lineStart < elements.Count - 1)
						{
							e = (XInputElement)elements[lineStart];
							if (inDesignMode || e.InputComponent.Visibility != Visibility.Collapsed)
							{
								breakType = e.Break;
								if (breakType != BreakType.Row)
								{
									if (AutoLineBreak(elements, lineStart, inDesignMode))
									{
										breakType = BreakType.Row;
									}
								}

								if (breakType != BreakType.None)
								{
									break;
								}
							}
							lineStart++;
						}

						// min and max become the vertical extent of the whole row.
						int min = elements[i].Top;
						int max = min + elements[i].Height;
						for (int j = i + 1; j <= lineStart; j++)
						{
							e = (XInputElement)elements[j];
							if (inDesignMode || e.InputComponent.Visibility != Visibility.Collapsed)
							{
								min = Math.Min(min, e.Top);
								max = Math.Max(max, e.Top + e.Height);
							}
						}

						for (int j = i; j <= lineStart; j++)
						{
							e = (XInputElement)elements[j];
							if (inDesignMode || e.InputComponent.Visibility != Visibility.Collapsed)
							{
								// Example: a row from 10 to 40 with a 20-high element gives Top 10
								// + (30 - 20) / 2 = 15.
								e.Top = min + ((max - min) - e.Height) / 2;
							}
						}
						// Skips the elements just centred; the loop's increment moves on to the
						// next row.
						i = lineStart;
					}
				}
			}
		}

		/// <summary>
		/// Returns true only when the first non-collapsed element after index is a group header,
		/// and false when there is none; in design mode collapsed elements count as well.
		/// </summary>
		private static bool AutoLineBreak(ElementList elements, int index, bool inDesignMode)
		{
			// Test to break the line automatically when the next element is a group header
			// Called by LayoutBreaks & Layout
			for (int i = index + 1; i < elements.Count; i++)
			{
				XInputElement e = (XInputElement)elements[i];
				if (!inDesignMode && e.InputComponent.Visibility == Visibility.Collapsed)
				{
					continue;
				}

				return e is XInputGroupHeader;
			}
			return false;
		}
		#endregion	// LayoutBreaks
		
		#endregion	// Layout helper
	}
}
